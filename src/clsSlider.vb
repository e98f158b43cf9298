' Queues pop-up notifications and shows at most four at a time, each form on its own thread with
' its own message loop. The constructor starts a "Slider Main" thread that, every 200 ms, takes
' one queued message into the first free slot, S1 to S4. It builds a frmSlider for that slot and
' runs it on a new thread. When a form closes, its thread disposes it and sets the slot to
' Nothing, which frees the slot for the next message. The loop ends once bExit is true.
Imports System.Threading

Public NotInheritable Class clsSlider
    ''' <summary>
    ''' Holds one pending notification until Display takes it from the queue.
    ''' </summary>
    Private Class clsMessage
        Private sTitle As String
        Private sText As String
        Private cServer As clsServer

        Property [Title]() As String
            Get
                Return sTitle
            End Get
            Set(ByVal Value As String)
                sTitle = Value
            End Set
        End Property
        Property [Text]() As String
            Get
                Return sText
            End Get
            Set(ByVal Value As String)
                sText = Value
            End Set
        End Property
        Property [Server]() As clsServer
            Get
                Return cServer
            End Get
            Set(ByVal Value As clsServer)
                cServer = Value
            End Set
        End Property


    End Class

    ' Callers queue on their own threads while Display takes from it.
    Private msgQueue As Queue = System.Collections.Queue.Synchronized(New Queue)

    Public Sub Queue(ByVal title As String, ByVal text As String, Optional ByVal server As clsServer = Nothing)
        Dim msg As clsMessage = New clsMessage
        msg.Server = server
        If title.Length = 0 And Not IsNothing(server) Then
            If server.ServerName.Length = 0 Then
                msg.Title = server.ServerID
            Else
                msg.Title = server.ServerName
            End If
        Else
            msg.Title = title
        End If
        msg.Text = text

        msgQueue.Enqueue(msg)
    End Sub

    ''' <summary>
    ''' Field initialisers run before the constructor body, so New only names this thread and starts
    ''' it.
    ''' </summary>
    Private MainThread As Thread = New Thread(AddressOf Display)

    Private Sub Display()
        Dim msg As clsMessage
        Dim rt As Thread
        Do

            ' Only one message is shown per 200 ms pass. When all four slots are busy, messages
            ' wait in the queue.
            If msgQueue.Count > 0 Then
                'Display Slider msg
                If IsNothing(S1) Then
                    msg = CType(msgQueue.Dequeue, clsMessage)
                    S1 = New frmSlider
                    ' The slot number 1 to 4 is passed to Init along with the message.
                    S1.Init(msg.Title, msg.Text, msg.Server, 1)
                    rt = New Thread(AddressOf RunS1)
                    rt.Name = "Slider 1"
                    rt.Start()
                ElseIf IsNothing(S2) Then
                    msg = CType(msgQueue.Dequeue, clsMessage)
                    S2 = New frmSlider
                    S2.Init(msg.Title, msg.Text, msg.Server, 2)
                    rt = New Thread(AddressOf RunS2)
                    rt.Name = "Slider 2"
                    rt.Start()
                ElseIf IsNothing(S3) Then
                    msg = CType(msgQueue.Dequeue, clsMessage)
                    S3 = New frmSlider
                    S3.Init(msg.Title, msg.Text, msg.Server, 3)
                    rt = New Thread(AddressOf RunS3)
                    rt.Name = "Slider 3"
                    rt.Start()
                ElseIf IsNothing(S4) Then
                    msg = CType(msgQueue.Dequeue, clsMessage)
                    S4 = New frmSlider
                    S4.Init(msg.Title, msg.Text, msg.Server, 4)
                    rt = New Thread(AddressOf RunS4)
                    rt.Name = "Slider 4"
                    rt.Start()
                End If
            End If

            Thread.Sleep(200)
        Loop Until bExit

    End Sub

    ''' <summary>
    ''' A slot counts as free while it is Nothing; the matching RunS method resets it after its form
    ''' closes.
    ''' </summary>
    Private S1 As frmSlider
    Private S2 As frmSlider
    Private S3 As frmSlider
    Private S4 As frmSlider

    Private Sub RunS1()
        ' Application.Run blocks this thread until the form closes. Only then is the form disposed
        ' and its slot cleared.
        Application.Run(S1)
        S1.Dispose()
        S1 = Nothing
    End Sub
    Private Sub RunS2()
        Application.Run(S2)
        S2.Dispose()
        S2 = Nothing
    End Sub
    Private Sub RunS3()
        Application.Run(S3)
        S3.Dispose()
        S3 = Nothing
    End Sub
    Private Sub RunS4()
        Application.Run(S4)
        S4.Dispose()
        S4 = Nothing
    End Sub


    ''' <summary>
    ''' Each instance starts its own polling thread and has its own queue and four slots.
    ''' </summary>
    Public Sub New()

        MainThread.Name = "Slider Main"
        MainThread.Start()
    End Sub

End Class
