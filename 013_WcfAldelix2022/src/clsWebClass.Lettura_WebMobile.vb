' Marks a Clienti_WebCom row as read for one ID and returns the outcome as a small XML reply. It
' reopens the shared connection cnGlob if needed, runs the update for op "1" or "2", and logs any
' exception. In Finally it builds the LETTURAWEB reply and closes the connection.
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports MailKit
Imports MimeKit

Partial Public Class clsWebClass

#Region "web login"
    Function Lettura_WebMobile(ByRef op As String, ByRef ID As String) As String
        Dim sLMessage As String, strSQL As String, DataOggi As Date, sRec As String
        Dim myTimerout As Integer
        Dim strXML As String
        Dim sMethodName As String = "Lettura_WebMobile"

        Try

            If cnGlob.State <> ConnectionState.Open Then   ' è stata chiusa la connessione: si ricollega
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            DataOggi = Today
            '
            TuttoOK = 1
            MsgErrore = Nothing


            ' Any other op value runs no update, and the reply still carries ESITO 1.
            Select Case op

                Case "1" 'lettura web mobile id  
                    If TuttoOK = 0 Then Exit Select
                    ' Doubling single quotes keeps ID inside the SQL literal, so O'Brien becomes
                    ' O''Brien.
                    strSQL = "UPDATE Clienti_WebCom  SET Letto=1, Data_Lettura=" & Data_SqlQ(DataOggi) & " WHERE ID='" & Replace(ID, "'", "''") & "'"
                    RunCommandFromSQL(strSQL, Nothing, 30)

                Case "2" ' id , app owner  necessita modifiche

                    If TuttoOK <> 0 Then
                        strSQL = "UPDATE Clienti_WebCom  SET Letto=1, Data_Lettura=" & Data_SqlQ(DataOggi) & " WHERE ID='" & Replace(ID, "'", "''") & "'"
                        RunCommandFromSQL(strSQL, Nothing, 30)

                    End If

            End Select
            '
        Catch ex As Exception
            ' A failure turns ESITO to 0, and the exception text is sent back inside the ERRMSG
            ' CDATA section.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()
            sLMessage = "Funzione: " & sMethodName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            Call WriteLog(sLMessage)
        Finally
            '
            strXML = "<LETTURAWEB>" & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" & "</LETTURAWEB>"
            ' The connection is closed after every call, so the check at the start of the next
            ' call reopens it.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()         ' chiude la connessione
        End Try

        Return strXML
    End Function


#End Region

End Class
