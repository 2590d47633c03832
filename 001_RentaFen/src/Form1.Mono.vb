' Under Mono (6.8) a Close() in Load ends the program once Load returns, with the exit code the code set, as on Windows
' (004_BWPopupAccessi/src/frmAvvio.Mono.vb says why).
Partial Class Form1

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If IsDisposed Then Environment.Exit(Environment.ExitCode)
    End Sub

End Class
