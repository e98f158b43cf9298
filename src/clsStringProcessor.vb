Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility

''' <summary>
''' Reads fields from a reply held in a string, one character per byte, through a 1-based index as
''' Mid and InStr use.
''' </summary>
Public Class clsStringProcessor

    Private sBUFFER As String
    Private lIndex As Integer = 1
    Private BC As BitConverter

    Public ReadOnly Property [EOF]() As Boolean
        Get
            ' Buffer must be set before this is read. With 5 characters, EOF is true once lIndex
            ' passes 5, after the last character was read.
            Return lIndex > sBUFFER.Length
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer As String)
        sBUFFER = Buffer
    End Sub


    Public Property [Buffer]() As String
        Get
            Return sBUFFER
        End Get
        Set(ByVal Value As String)
            sBUFFER = Value
        End Set
    End Property

    Public Function ReadString() As String
        Dim l As Integer
        Dim Temp As String
        ' InStr returns an absolute position. Example: for "ab" & vbNullChar & "cd" at index 1, l is
        ' 3, the field is "ab" and the index moves to 4.
        l = InStr(lIndex, sBUFFER, vbNullChar)
        If l = 1 Then
            'First character is an empty string terminator
            lIndex += 1
            Temp = ""
        ElseIf l > 0 Then
            'Return string minus empty terminator
            Temp = Mid(sBUFFER, lIndex, l - lIndex)
            lIndex = l + 1
        Else
            'Must be the last field and there is no end terminator
            Temp = Mid(sBUFFER, lIndex)
            'Set index to end
            lIndex += Len(Temp) + 1
        End If
        Return Temp
    End Function

    Public Function ReadByte() As Byte
        Dim Temp As Byte

        ' Past the end, Asc throws on the empty string, so 0 is returned and the index does not
        ' move.
        Try
            Temp = CByte(Asc(Mid(sBUFFER, lIndex, 1)))
            lIndex += 1
        Catch ex As Exception
        End Try
        Return Temp
    End Function

    Public Function ReadInt() As Integer
        Dim B(4) As Byte

        Try
            B(0) = CByte(Asc(Mid(sBUFFER, lIndex, 1)))
            B(1) = CByte(Asc(Mid(sBUFFER, lIndex + 1, 1)))
            B(2) = CByte(Asc(Mid(sBUFFER, lIndex + 2, 1)))
            B(3) = CByte(Asc(Mid(sBUFFER, lIndex + 3, 1)))
        Catch ex As Exception
        End Try

        ' Moves 4 places even when the buffer ran short, and missing bytes stay 0. BitConverter
        ' uses the machine byte order, so on little-endian hardware the bytes 1,0,0,0 read as 1.
        lIndex += 4
        Return BitConverter.ToInt32(B, 0)
    End Function

    Public Function ReadShort() As Short
        Dim B(2) As Byte

        Try
            B(0) = CByte(Asc(Mid(sBUFFER, lIndex, 1)))
            B(1) = CByte(Asc(Mid(sBUFFER, lIndex + 1, 1)))
        Catch ex As Exception
        End Try

        ' Likewise moves 2 places even if the bytes ran out.
        lIndex += 2
        Return BitConverter.ToInt16(B, 0)
    End Function

    Public Sub Reset()
        lIndex = 1
    End Sub

    Public Sub IndexAdd()
        lIndex += 1
    End Sub

    Public Sub IndexSubtract()
        lIndex -= 1
    End Sub
End Class
