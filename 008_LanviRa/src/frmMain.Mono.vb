' Under Mono (6.8) HttpWebRequest awaits part of a request on the caller's synchronization context, so a WCF call made
' on the UI thread (the queue poll in Timer1_Tick) can post its own completion to that blocked thread and hang until the
' call times out. Without WinForms' context those completions run on the thread pool; nothing in this form uses it.
Partial Class frmMain

    Shared Sub New()
        WindowsFormsSynchronizationContext.AutoInstall = False
    End Sub

End Class
