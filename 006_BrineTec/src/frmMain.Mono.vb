' Under Mono (6.8) HttpWebRequest awaits part of a request on the caller's synchronization context, so a WCF call made
' on the UI thread (the settings read at start, the polls in Timer1_Tick and Timer2_Tick) can post its own completion to
' that blocked thread and hang until the call times out. Without WinForms' context those completions run on the thread
' pool; nothing in this form uses it.
Partial Class frmMain

    Shared Sub New()
        WindowsFormsSynchronizationContext.AutoInstall = False
    End Sub

    ' Under Mono the tray icon is disposed on the form's thread as the program ends (004's frmAvvio.Mono.vb says why).
    Public Sub New()
        InitializeComponent()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If InvokeRequired Then Invoke(New MethodInvoker(AddressOf BrineTecNotifyIcon.Dispose)) Else BrineTecNotifyIcon.Dispose()
    End Sub

End Class
