Module modStart

    ''' <summary>
    ''' Command line: connection string, automatic send (1), ID_Task, Cd_Comunicazione. The exit code is the one Load sets.
    ''' </summary>
    Sub Main(ByVal args As String())
        If args.Length > 0 Then MainConnString = args(0)
        If args.Length > 1 Then IsAutomaticSend = (args(1) = "1")
        If args.Length > 2 Then ID_Task = CInt(args(2))
        If args.Length > 3 Then Cd_Comunicazione = CInt(args(3))
        Application.Run(My.Forms.frmMain)
    End Sub

End Module
