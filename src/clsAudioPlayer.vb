''' <summary>
''' Plays sound files queued from any thread on one background thread started by the constructor,
''' which polls a synchronized queue, takes one file per pass and plays it through PlaySoundW if it
''' exists, until bExit is set.
''' </summary>
Public NotInheritable Class clsAudioPlayer
    Private colQueue As Queue = Queue.Synchronized(New Queue)
    Private LastPlayed As Long
    Private LastFile As String = "none"
    Private TH As New Threading.Thread(AddressOf CheckQueue)

    Public Sub QueueSound(ByVal file As String)
        colQueue.Enqueue(file)
    End Sub
    Public Sub CheckQueue()
        Dim FILE As String
        Dim bSkip As Boolean
        Do
            If colQueue.Count > 0 Then
                FILE = colQueue.Dequeue


                ' A file equal to the last one dequeued within 10 s is skipped; LastPlayed resets
                ' even on a skip, so a file queued every few seconds stays silent.
                If FILE.Equals(LastFile) Then
                    If Environment.TickCount < (LastPlayed + 10000) Then
                        bSkip = True
                    End If
                End If

                If Not bSkip Then
                    If IO.File.Exists(FILE) Then
                        PlaySoundW(FILE)
                    End If
                End If
                bSkip = False
                LastFile = FILE
                LastPlayed = Environment.TickCount
                Threading.Thread.Sleep(200)
            End If
            Threading.Thread.Sleep(200)
        Loop Until bExit
    End Sub

    Public Sub New()
        LastPlayed = Environment.TickCount
        TH.Start()
    End Sub
End Class
