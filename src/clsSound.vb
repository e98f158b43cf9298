' Holds one sound setting: an identifier, an on or off flag and a file path, with nothing more
' than storing and returning these three values.
Option Strict Off
Option Explicit On

Public NotInheritable Class clsSound
    Private sSoundID As String
    Private bEnable As Boolean
    Private sPath As String

    Public Property [SoundID]() As String
        Get
            Return sSoundID
        End Get
        Set(ByVal Value As String)
            sSoundID = Value
        End Set
    End Property
    Public Property [Enable]() As Boolean
        Get
            Return bEnable
        End Get
        Set(ByVal Value As Boolean)
            bEnable = Value
        End Set
    End Property
    Public Property [Path]() As String
        Get
            Return sPath
        End Get
        Set(ByVal Value As String)
            sPath = Value
        End Set
    End Property
End Class
