' Under Mono (6.8) NotifyIcon's constructor does not add the icon to the form's components (on Windows it does), so neither
' closing the form nor End disposes it. Mono finalizes it at exit instead, after the message loop has ended, and the
' finalizer asks that loop's thread to take the icon out of the system tray (XplatUIX11.SystrayRemove): with a tray the
' program then stays up for Mono's 40 s wait for finalizers, or ends with an unhandled ObjectDisposedException. The icon is
' disposed on the form's thread as the program ends, whichever thread ends it.
Partial Class frmAvvio

    Public Sub New()
        InitializeComponent()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If InvokeRequired Then Invoke(New MethodInvoker(AddressOf BWPopupAccessiNotifyIcon.Dispose)) Else BWPopupAccessiNotifyIcon.Dispose()
    End Sub

    ' Under Mono (6.8) Application.Run raises Load while it makes the main form visible, and a Close() in Load disposes the
    ' form right there: Run then goes on with the disposed form (a minimised one ends in an ObjectDisposedException) or, when a
    ' message box follows the Close(), waits for the quit message that the box's own loop took (the process never ends). On
    ' Windows the program ends once Load returns; here too, with the exit code the code set.
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If IsDisposed Then Environment.Exit(Environment.ExitCode)
    End Sub

End Class
