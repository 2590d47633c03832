' Takes or releases a lock by inserting or deleting a Semafori row keyed by the given code,
' opening the shared connection first if it is closed, and returns 1 on completion or 0 after an
' exception or an unrecognised op.
Imports System.Data.SqlClient


Partial Public Class clsWebClass

    ''' <summary>
    ''' op 1 requests the lock and op 0 returns it; any other value leaves iCheck at 0, so the
    ''' function returns 0.
    ''' </summary>
    Private Function Semaphore(ByRef SuffissoTabellaSemaforo As Object, ByRef op As Object) As Short

        Dim bGetSemaforo As Short
        Dim iCount As Short
        Dim iCheck As Short
        Dim sSQL As String

        Dim PROC_NAME As String = "Semaphore"

        Try
            iCount = 0
            iCheck = 0
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            Select Case op
                Case 1
                    'richiesta Semaforo(1)
                    Do While iCheck = 0
                        ' The flag is set before the command runs, so the loop runs once; an error
                        ' jumps to Catch rather than retrying.
                        iCheck = 1
                        sSQL = "INSERT INTO Semafori (Cd_Semaforo, UserName, HostName)  VALUES(" & CLng(SuffissoTabellaSemaforo) & ",'WEB','SERVER WEB')"
                        RunCommandFromSQL(sSQL, Nothing, 30)
                        iCount = iCount + 1
                        If iCount > 8 Then iCount = 0
                    Loop
                Case 0
                    'ritorno semaforo
                    Do While iCheck = 0
                        iCheck = 1
                        sSQL = "DELETE FROM Semafori  WHERE Cd_Semaforo = " & CLng(SuffissoTabellaSemaforo)
                        RunCommandFromSQL(sSQL, Nothing, 30)
                    Loop
            End Select
            bGetSemaforo = iCheck
            Semaphore = bGetSemaforo
        Catch ex As Exception
            ' The failure is recorded in the shared TuttoOK and MsgErrore fields and written to
            ' the log, and the function then returns 0.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString

            Dim WRITINGSQL As String = "Funzione: " & PROC_NAME & " " & "Numero errore: " & Err.Number & " " & "Messaggio errore: " & MsgErrore
            WriteLog(WRITINGSQL)
            Semaphore = 0
        End Try

    End Function

End Class
