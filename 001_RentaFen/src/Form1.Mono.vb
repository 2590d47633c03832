' Under Mono (6.8) Application.Run raises Load while it makes the main form visible, and a Close() in Load disposes the
' form right there: Run then goes on with the disposed form (a minimised one ends in an ObjectDisposedException) or, when a
' message box follows the Close(), waits for the quit message that the box's own loop took (the process never ends). On
' Windows the program ends once Load returns; here too, with the exit code the code set.
Partial Class Form1

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If IsDisposed Then Environment.Exit(Environment.ExitCode)
    End Sub

End Class
