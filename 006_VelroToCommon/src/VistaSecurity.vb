' Provides Windows elevation helpers, and none of them keeps state. IsAdmin reports whether the
' current user counts as an administrator. AddShieldToButton puts the shield icon on a WinForms
' button. RestartElevated relaunches the running executable through the "runas" verb and then
' exits the current instance.
Imports System.Security.Principal
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms

Friend Enum DialogBoxResult
    Yes = 0
    No = 1
    Cancel = 2
    Notification = 3
    Confirmation = 4
    Warning = 5
End Enum


<CLSCompliant(False), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1060:MovePInvokesToNativeMethodsClass")> Public Class VistaSecurity
    <DllImport("user32")> Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As UInteger, ByVal lParam As UInteger) As UInteger
    End Function
    Private Const BCM_FIRST As Integer = 5632
    Private Const BCM_SETSHIELD As Integer = (BCM_FIRST + 12)

    ''' <summary>
    ''' Win9x-family platforms have no user roles, so they always count as admin. On NT,
    ''' Administrator role membership of the current identity decides. Any other platform yields
    ''' False.
    ''' </summary>
    Public Shared Function IsAdmin() As Boolean
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32Windows
                Return True
            Case PlatformID.Win32NT
                Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
                Dim principal As WindowsPrincipal = New WindowsPrincipal(identity)
                Return principal.IsInRole(WindowsBuiltInRole.Administrator)
            Case Else
                Return False
        End Select
    End Function

#Region "Custom Button"
    Public Shared Sub AddShieldToButton(ByVal b As Button)
        ' BCM_SETSHIELD only takes effect on a button drawn by the native control, which the
        ' System flat style provides.
        b.FlatStyle = FlatStyle.System
        ' A nonzero lParam turns the shield on. The return value is ignored.
        SendMessage(b.Handle, BCM_SETSHIELD, 0, &HFFFFFFFFUI)
    End Sub
#End Region

#Region "Process"
    Public Shared Sub RestartElevated()
        Dim startInfo As New ProcessStartInfo()
        ' Shell execution is required for the "runas" verb to raise the elevation prompt.
        startInfo.UseShellExecute = True
        startInfo.WorkingDirectory = Environment.CurrentDirectory
        startInfo.FileName = Application.ExecutablePath
        startInfo.Verb = "runas"

        Try
            Dim p As Process = Process.Start(startInfo)
        Catch ex As Win32Exception
            Exit Sub
        End Try
        ' The app exits only after the elevated copy has started, so a refused elevation never
        ' closes the app.
        Application.Exit()
    End Sub
#End Region

End Class
