Imports System.Data.SqlClient
Imports System.ServiceModel
Imports MimeKit
Imports WcfAldelix2022.clsMail
Imports WcfAldelix2022.clsWeb

Partial Public Class clsWebClass


    ''' <summary>
    ''' Changes the web password of the account named by UserID and returns a CLIENTE fragment
    ''' carrying ESITO and ERRMSG. The user name is first looked up in six account tables, and then
    ''' only the table it was found in is updated. Both steps share TuttoOK and MsgErrore, which
    ''' also fill the reply.
    ''' </summary>
    Public Function Cambio_Pwd(ByRef UserID As String, ByRef Pwd_New As String) As String
        Dim xmlRet As String
        Dim xmlRow As String


        Dim Tipo As Int16

        Dim strSQL As String
        Dim rec As SqlClient.SqlDataReader
        Dim StrFunzione As String = "Cambio_Pwd"


        ' The opening tag is set before Try so that Finally can always close the fragment, even
        ' when opening the connection throws.
        xmlRow = "<CLIENTE>"
        Try
            ' The shared connection is reopened on demand and closed again in Finally, so each
            ' call leaves it closed.
            If cnGlob.State <> ConnectionState.Open Then

                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            'Verificare eventuali parametri di input
            MsgErrore = Nothing
            TuttoOK = 1



            ' A nonzero Nullo_Vuoto result rejects the new password, and TuttoOK 0 then skips both
            ' the lookup and the update.
            If Nullo_Vuoto(Pwd_New) <> 0 Then
                TuttoOK = 0
                MsgErrore = "PASSWORD NON CORRETTA!"
            End If

            ''''LETTURA DELL'UTENTE
            If TuttoOK = 1 Then

                ' Each UNION ALL branch tags its rows with a fixed Tipo from 1 to 6 that names the
                ' table it came from. Codice is selected but never read.
                strSQL = "SELECT 1 AS Tipo, Codice_Cliente AS Codice FROM Anagrafica_Clienti WHERE Cliente_User=" & CChrQ(UserID) & _
            " UNION ALL SELECT 2 AS Tipo, Codice_Consulente AS Codice FROM Anagrafica_Consulenti WHERE Web_User=" & CChrQ(UserID) & _
            " UNION ALL SELECT 3 AS Tipo, Codice_Istruttore AS Codice FROM Anagrafica_Istruttori WHERE Web_User=" & CChrQ(UserID) & _
            " UNION ALL SELECT 4 AS Tipo, Codice_Medico AS Codice FROM Anagrafica_Medici WHERE Web_User=" & CChrQ(UserID) & _
            " UNION ALL SELECT 5 AS Tipo, Codice_Fisioterapista AS Codice FROM Anagrafica_Fisioterapisti WHERE Web_User=" & CChrQ(UserID) & _
            " UNION ALL SELECT 6 AS Tipo, Codice_Estetista AS Codice FROM Anagrafica_Estetisti WHERE Web_User=" & CChrQ(UserID)

                rec = GetReaderFromSQL(strSQL, Nothing, 30)
                If rec.HasRows() = True Then
                    ' Only the first row is used. If the same user name exists in several tables,
                    ' the query has no ORDER BY, so SQL Server does not guarantee which table's
                    ' row comes first, and only that table is updated.
                    Do While rec.Read

                        Tipo = rec("Tipo")


                        Exit Do
                    Loop

                Else
                    TuttoOK = 0
                    MsgErrore = "UTENTE NON REGISTRATO!"
                End If

                rec.Close()

                ' Each case updates only the table that Tipo points to, matching on the user name
                ' again. Every row in that table with this user name gets the new password.
                If TuttoOK = 1 Then

                    Select Case Tipo
                        Case 1 'CLIENTE
                            strSQL = "UPDATE Anagrafica_Clienti " & _
                           " SET Cliente_Pwd=" & CChrQ(Pwd_New) & _
                           " WHERE Cliente_User=" & CChrQ(UserID)
                            RunCommandFromSQL(strSQL, Nothing, 30)
                        Case 2 'CONSULENTE
                            strSQL = "UPDATE Anagrafica_Consulenti " & _
                           " SET Web_Pwd=" & CChrQ(Pwd_New) & _
                           " WHERE Web_User=" & CChrQ(UserID)
                            RunCommandFromSQL(strSQL, Nothing, 30)
                        Case 3 'ISTRUTTORE
                            strSQL = "UPDATE Anagrafica_Istruttori " & _
                           " SET Web_Pwd=" & CChrQ(Pwd_New) & _
                           " WHERE Web_User=" & CChrQ(UserID)
                            RunCommandFromSQL(strSQL, Nothing, 30)
                        Case 4 'MEDICO
                            strSQL = "UPDATE Anagrafica_Medici " & _
                           " SET Web_Pwd=" & CChrQ(Pwd_New) & _
                           " WHERE Web_User=" & CChrQ(UserID)
                            RunCommandFromSQL(strSQL, Nothing, 30)
                        Case 5 'FISIOTERAPISTA
                            strSQL = "UPDATE Anagrafica_Fisioterapisti " & _
                           " SET Web_Pwd=" & CChrQ(Pwd_New) & _
                           " WHERE Web_User=" & CChrQ(UserID)
                            RunCommandFromSQL(strSQL, Nothing, 30)
                        Case 6 'ESTETISTA
                            strSQL = "UPDATE Anagrafica_Estetisti " & _
                           " SET Web_Pwd=" & CChrQ(Pwd_New) & _
                           " WHERE Web_User=" & CChrQ(UserID)
                            RunCommandFromSQL(strSQL, Nothing, 30)
                    End Select


                End If

            End If


        Catch ex As Exception

            ' TuttoOK 0 and the exception text become ESITO and ERRMSG, so the caller sees the
            ' failure in the reply as well as in the log.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & StrFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            'ESITO
            xmlRow = xmlRow & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            'MESSAGGIO DI ERRORE
            xmlRow = xmlRow & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            xmlRow = xmlRow & "</CLIENTE>"
            xmlRet = xmlRow


            rec = Nothing

            'chiudo la connessione al database
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try


        Return xmlRet

    End Function
    ''' <summary>
    ''' Writes today's date into PrimoAcc_Web for the record whose code is Codice and returns a
    ''' PRIMOACC fragment with ESITO and ERRMSG. The first two characters of the code choose the
    ''' table and its key column.
    ''' </summary>
    Public Function Registra_Primo_Accesso(ByRef Codice As String) As String
        Dim xmlRet As String
        Dim xmlRow As String


        Dim TableName As String
        Dim FieldName As String

        Dim Prefix As String

        Dim strSQL As String
        Dim StrFunzione As String = "Registra_Primo_Accesso"
        Dim dataPrimoAcc As Date


        xmlRow = "<PRIMOACC>"
        Try
            If cnGlob.State <> ConnectionState.Open Then

                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Today has no time part, so only a date is stored.
            dataPrimoAcc = Today

            TableName = Nothing
            FieldName = Nothing

            'Verificare eventuali parametri di input
            MsgErrore = Nothing
            TuttoOK = 1



            ' An empty code stops here, and the prefix switch and UPDATE are skipped.
            If Nullo_Vuoto(Codice) <> 0 Then
                TuttoOK = 0
                MsgErrore = "Codice non specificato!"
            End If


            If TuttoOK = 1 Then

                ' For example, "CL00123" gives prefix "CL" and updates Anagrafica_Clienti on
                ' Codice_Cliente. A code shorter than two characters comes back whole from Left,
                ' matches no case and ends as "Codice non valido!".
                Prefix = Left(Codice, 2)
                Select Case Prefix
                    Case "CL"
                        TableName = "Anagrafica_Clienti"
                        FieldName = "Codice_Cliente"
                    Case "CO"
                        TableName = "Anagrafica_Consulenti"
                        FieldName = "Codice_Consulente"
                    Case "IS"
                        TableName = "Anagrafica_Istruttori"
                        FieldName = "Codice_Istruttore"
                    Case "ME"
                        TableName = "Anagrafica_Medici"
                        FieldName = "Codice_Medico"
                    Case "FI"
                        TableName = "Anagrafica_Fisioterapisti"
                        FieldName = "Codice_Fisioterapista"
                    Case "ET"
                        TableName = "Anagrafica_Estetisti"
                        FieldName = "Codice_Estetista"
                    ' Operators are handled here, although Cambio_Pwd has no operator branch.
                    Case "OP"
                        TableName = "Anagrafica_Operatori"
                        FieldName = "Codice_Operatore"
                    Case Else
                        TuttoOK = 0
                        MsgErrore = "Codice non valido!"
                End Select


                ' TableName and FieldName are set only when a prefix matched, and this check keeps
                ' them from being used when they are still Nothing.
                If TuttoOK = 1 Then
                    ' The WHERE clause does not test whether PrimoAcc_Web is already set, so every
                    ' call overwrites it with today's date. The affected row count is not checked,
                    ' so a code with a valid prefix but no matching record still reports ESITO
                    ' from TuttoOK 1.
                    strSQL = "UPDATE " & TableName & _
                                " SET PrimoAcc_Web=" & Data_SqlQ(dataPrimoAcc) & _
                                " WHERE " & FieldName & "=" & CChrQ(Codice)
                    RunCommandFromSQL(strSQL, Nothing, 30)
                End If


            End If


        Catch ex As Exception

            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & StrFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            'ESITO
            xmlRow = xmlRow & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            'MESSAGGIO DI ERRORE
            xmlRow = xmlRow & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            xmlRow = xmlRow & "</PRIMOACC>"
            xmlRet = xmlRow


            'chiudo la connessione al database
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

        ' The fragment is returned after Finally has run, so it always ends with the closing
        ' PRIMOACC tag.
        Return xmlRet

    End Function

End Class
