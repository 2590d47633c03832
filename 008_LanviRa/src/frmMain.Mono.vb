' Under Mono (6.8) HttpWebRequest awaits part of a request on the caller's synchronization context, so a WCF call made
' on the UI thread (the queue poll in Timer1_Tick) can post its own completion to that blocked thread and hang until the
' call times out. Without WinForms' context those completions run on the thread pool; nothing in this form uses it.
Partial Class frmMain

    Shared Sub New()
        WindowsFormsSynchronizationContext.AutoInstall = False
    End Sub

    ' Under Mono (6.8) NotifyIcon's constructor does not add the icon to the form's components (on Windows it does), so neither
    ' closing the form nor End disposes it. Mono finalizes it at exit instead, after the message loop has ended, and the
    ' finalizer asks that loop's thread to take the icon out of the system tray (XplatUIX11.SystrayRemove): with a tray the
    ' program then stays up for Mono's 40 s wait for finalizers, or ends with an unhandled ObjectDisposedException. The icon is
    ' disposed on the form's thread as the program ends, whichever thread ends it.
    Public Sub New()
        InitializeComponent()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If InvokeRequired Then Invoke(New MethodInvoker(AddressOf LanviRaNotifyIcon.Dispose)) Else LanviRaNotifyIcon.Dispose()
    End Sub

End Class
