' Under Mono (6.8): the tray icon is disposed on the form's thread as the program ends, and a Close() in Load ends the
' program once Load returns, as on Windows (004_BWPopupAccessi/src/frmAvvio.Mono.vb says why).
Partial Class frmMain

    Public Sub New()
        InitializeComponent()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If InvokeRequired Then Invoke(New MethodInvoker(AddressOf RenbeTiaNotifyIcon.Dispose)) Else RenbeTiaNotifyIcon.Dispose()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If IsDisposed Then Environment.Exit(Environment.ExitCode)
    End Sub

End Class
