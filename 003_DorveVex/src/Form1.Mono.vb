' Under Mono (6.8) Load runs while the window is being created, before it is mapped, and the form counts as visible
' already, so Form1_Load's "Me.Visible = True" changed nothing and the status window stayed unmapped for the whole
' run. Hidden just before Load, the form is mapped and painted by that line, as on Windows.
Partial Class Form1

    Protected Overrides Sub OnLoad(e As EventArgs)
        Visible = False
        MyBase.OnLoad(e)
    End Sub

End Class
