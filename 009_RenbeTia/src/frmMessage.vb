''' <summary>
''' Reminder popup of TipoOp 1. frmMain shows it through its default instance and writes the
''' reminders into lblMessaggio, one per line.
''' </summary>
Public Class frmMessage

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

End Class
