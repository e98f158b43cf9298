' Shows a balloon tip on a WinForms NotifyIcon by calling the Windows shell directly instead of
' going through NotifyIcon's own members. DisplayBalloon reads the icon's non-public window and id
' fields by reflection. It fills a NOTIFYICONDATA with the title, text and icon kind, then sends
' that to Shell_NotifyIconA as a modify request. The structure's fixed-size string fields have to
' match the layout that the ANSI entry point expects.
Imports System
Imports System.Runtime.InteropServices
Public Class ClsNotifyBalloon

    Public Enum ToolTipIcon
        ''' <summary>
        ''' These values go straight into dwInfoFlags, where the shell reads 1, 2 and 3 as its info,
        ''' warning and error balloon icons.
        ''' </summary>
        TTI_INFO = 1
        TTI_WARNING = 2
        TTI_ERROR = 3
    End Enum

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure NOTIFYICONDATA
        Public cbSize As Integer
        Public hwnd As IntPtr
        Public uID As Integer
        Public uFlags As Integer
        Public uCallbackMessage As Integer
        Public hIcon As IntPtr
        ''' <summary>
        ''' ByValTStr with SizeConst marshals each string inline as a fixed-length character buffer,
        ''' so text longer than the buffer is cut to fit.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public szTip As String
        Public dwState As Integer
        Public dwStateMask As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public szInfo As String
        Public uTimeout As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public szInfoTitle As String
        Public dwInfoFlags As Integer
    End Structure

    <DllImport("Shell32", EntryPoint:="Shell_NotifyIconA")> _
    Private Shared Function Shell_NotifyIconA(ByVal Msg As Integer, ByRef Nd As NOTIFYICONDATA) As IntPtr

    End Function
    Public Sub DisplayBalloon(ByVal Caption As String, ByVal strText As String, ByVal Ni As NotifyIcon, ByVal ico As ToolTipIcon, Optional ByVal timeout As Integer = 1000)
        Dim NIData As NOTIFYICONDATA
        Dim ContWnd As NativeWindow
        Try

            ' The shell identifies an icon by its window handle and id, so both come from the
            ' NotifyIcon's hidden fields. If a field is absent, GetField returns Nothing and the
            ' call throws into the Catch.
            ContWnd = CType(Ni.GetType.GetField("window", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(Ni), NativeWindow)
            With NIData
                .cbSize = 0
                .dwInfoFlags = 0
                .dwState = 0
                .dwStateMask = 0
                .hIcon = New IntPtr(0)
                .szTip = String.Empty
                .uCallbackMessage = &H200 'WM_MOUSEMOVE
                .szInfoTitle = Caption
                .uTimeout = timeout
                .hwnd = ContWnd.Handle

                .uID = Convert.ToInt32(Ni.GetType.GetField("id", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(Ni))
                .dwInfoFlags = Convert.ToInt32(ico)
                .uTimeout = Environment.OSVersion.Version.Major
                .szInfo = strText
                ' Only the balloon fields are flagged as valid, so the shell leaves the icon image
                ' and tooltip as they are.
                .uFlags = &H10 'NIF_INFO
                .cbSize = Marshal.SizeOf(NIData)

            End With
            ' Message 1 is NIM_MODIFY, which updates the existing icon rather than adding a new
            ' one.
            Shell_NotifyIconA(1, NIData)
        Catch ex As Exception

        End Try
    End Sub

End Class
