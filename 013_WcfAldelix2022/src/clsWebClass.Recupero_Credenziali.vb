Imports WcfAldelix2022.modCommonFun
Imports System.Data.SqlClient

Partial Public Class clsWebClass

#Region "Funzioni Riuso Password"
    ''' <summary>
    ''' Looks up a person by tax code across seven registry tables and checks the email. If the
    ''' stored email matches, it replaces that person's password with a newly generated one and
    ''' returns it inside a RECCRED XML string. The outcome is also left in the shared TuttoOK and
    ''' MsgErrore fields. Both parameters are only read, despite being ByRef.
    ''' </summary>
    Public Function Recupero_Credenziali(ByRef EMail As String, ByRef CodFisc As String) As String
        Dim RecCred As String = "<RECCRED>"

        Dim myFunzione As String = "Recupero_Credenziali"
        Dim mySQL As String
        Dim myTipo As Integer
        Dim myCodice As String
        Dim myCognome As String
        Dim myNome As String
        Dim myEMail As String
        Dim myUserID As String
        Dim myPwd As String
        Dim newPWD As String
        Dim rd As SqlDataReader
        Dim myTrovato As Boolean = False

        Try
            ' The connection is shared by the class. It is opened here only when it is not already
            ' open, and the Finally block closes it on every outcome.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK starts at 1 for success and each failure branch sets it to 0. The loop below
            ' also checks it before producing credentials.
            TuttoOK = 1
            MsgErrore = Nothing

            myCodice = Nothing
            myCognome = Nothing
            myNome = Nothing
            myUserID = Nothing

            ' The centre's email from the settings table is written first, so it appears in every
            ' reply, failures included. A null value goes through StringaZeroSeNullo before
            ' concatenation.
            Dim myEMailCentro As Object = DLookUpQ("Email", "Impostazioni_Palestra", "(1=1)")

            RecCred = "<RECCRED>"
            RecCred = RecCred & "<EMAILCENTRO><![CDATA[" & StringaZeroSeNullo(myEMailCentro) & "]]></EMAILCENTRO>"

            ' Single quotes are doubled so that a tax code such as D'ANGELO stays inside the
            ' quoted literal, which is repeated in each of the seven SELECTs.
            Dim codFiscSql As String = Replace(CodFisc, "'", "''")

            ' Each branch tags its rows with a Tipo from 1 to 7 that names the source table. The
            ' Select Case below uses that number to choose which table and key column to update.
            mySQL = "SELECT 1 AS Tipo, Codice_Cliente AS Codice, Cognome, Nome, EMail, Cliente_User AS UserID, Cliente_Pwd AS Pwd FROM Anagrafica_Clienti WHERE Codice_Fisc='" & codFiscSql & "'" &
                    " UNION SELECT 2 AS Tipo, Codice_Consulente AS Codice, Cognome, Nome, EMail, Web_User AS UserID, Web_Pwd AS Pwd FROM Anagrafica_Consulenti WHERE Codice_Fisc='" & codFiscSql & "'" &
                    " UNION SELECT 3 AS Tipo, Codice_Istruttore AS Codice, Cognome, Nome, EMail, Web_User AS UserID, Web_Pwd AS Pwd FROM Anagrafica_Istruttori WHERE Codice_Fisc='" & codFiscSql & "'" &
                    " UNION SELECT 4 AS Tipo, Codice_Medico AS Codice, Cognome, Nome, EMail, Web_User AS UserID, Web_Pwd AS Pwd FROM Anagrafica_Medici WHERE Codice_Fisc='" & codFiscSql & "'" &
                    " UNION SELECT 5 AS Tipo, Codice_Fisioterapista AS Codice, Cognome, Nome, EMail, Web_User AS UserID, Web_Pwd AS Pwd FROM Anagrafica_Fisioterapisti WHERE Codice_Fisc='" & codFiscSql & "'" &
                    " UNION SELECT 6 AS Tipo, Codice_Estetista AS Codice, Cognome, Nome, EMail, Web_User AS UserID, Web_Pwd AS Pwd FROM Anagrafica_Estetisti WHERE Codice_Fisc='" & codFiscSql & "'" &
                    " UNION SELECT 7 AS Tipo, Codice_Operatore AS Codice, Cognome, Nome, EMail, Web_User AS UserID, Web_Pwd AS Pwd FROM Anagrafica_Operatori WHERE Codice_Fisc='" & codFiscSql & "'"

            rd = GetReaderFromSQL(mySQL, Nothing, 30)

            ' HasRows separates the "tax code unknown" case (the Else branch) from the "tax code
            ' found but email differs" case (myTrovato still False after the loop).
            If rd.HasRows Then
                Do While rd.Read()
                    myTipo = rd("Tipo")
                    myTipo = rd("Tipo")
                    myCodice = StringaZeroSeNullo(rd("Codice"))
                    myCognome = StringaZeroSeNullo(rd("Cognome"))
                    myNome = StringaZeroSeNullo(rd("Nome"))
                    myEMail = StringaZeroSeNullo(rd("EMail"))
                    myUserID = StringaZeroSeNullo(rd("UserID"))
                    myPwd = StringaZeroSeNullo(rd("Pwd"))
                    If Not String.Equals(Trim(myEMail), Trim(EMail), StringComparison.OrdinalIgnoreCase) Then
                        Continue Do
                    End If
                    ' Only the first row whose email matches is handled. Every path below ends
                    ' with Exit Do, so a person found in two tables with the same email gets only
                    ' one reset.
                    myTrovato = True

                    If TuttoOK <> 1 Then
                        Exit Do
                    End If

                    ' A matching record with no user ID produces ISAUTH 2 and empty credentials.
                    ' No password is generated or stored in this case.
                    If Nullo_Vuoto(myUserID) Then
                        TuttoOK = 0
                        MsgErrore = "Attenzione! L'utente risulta con credenziali non valide o mancanti."
                        RecCred = RecCred & "<ISAUTH>2</ISAUTH>"
                        RecCred = RecCred & "<CODICE><![CDATA[" & myCodice & "]]></CODICE>"
                        RecCred = RecCred & "<COGNOME><![CDATA[" & myCognome & "]]></COGNOME>"
                        RecCred = RecCred & "<NOME><![CDATA[" & myNome & "]]></NOME>"
                        RecCred = RecCred & "<USERID></USERID>"
                        RecCred = RecCred & "<PWD></PWD>"
                        Exit Do
                    End If

                    ' The new password is written to the table selected by Tipo, keyed by that
                    ' table's code column, with both values passed through CChrQ.
                    newPWD = Pwd_Casuale()
                    Select Case myTipo
                        Case 1
                            mySQL = "UPDATE Anagrafica_Clienti " &
                                    " SET Cliente_Pwd=" & CChrQ(newPWD) &
                                    " WHERE Codice_Cliente=" & CChrQ(myCodice)
                            RunCommandFromSQL(mySQL, Nothing, 30)
                        Case 2
                            mySQL = "UPDATE Anagrafica_Consulenti " &
                                    " SET Web_Pwd=" & CChrQ(newPWD) &
                                    " WHERE Codice_Consulente=" & CChrQ(myCodice)
                            RunCommandFromSQL(mySQL, Nothing, 30)
                        Case 3
                            mySQL = "UPDATE Anagrafica_Istruttori " &
                                    " SET Web_Pwd=" & CChrQ(newPWD) &
                                    " WHERE Codice_Istruttore=" & CChrQ(myCodice)
                            RunCommandFromSQL(mySQL, Nothing, 30)
                        Case 4
                            mySQL = "UPDATE Anagrafica_Medici " &
                                    " SET Web_Pwd=" & CChrQ(newPWD) &
                                    " WHERE Codice_Medico=" & CChrQ(myCodice)
                            RunCommandFromSQL(mySQL, Nothing, 30)
                        Case 5
                            mySQL = "UPDATE Anagrafica_Fisioterapisti " &
                                    " SET Web_Pwd=" & CChrQ(newPWD) &
                                    " WHERE Codice_Fisioterapista=" & CChrQ(myCodice)
                            RunCommandFromSQL(mySQL, Nothing, 30)
                        Case 6
                            mySQL = "UPDATE Anagrafica_Estetisti " &
                                    " SET Web_Pwd=" & CChrQ(newPWD) &
                                    " WHERE Codice_Estetista=" & CChrQ(myCodice)
                            RunCommandFromSQL(mySQL, Nothing, 30)
                        Case 7
                            mySQL = "UPDATE Anagrafica_Operatori " &
                                    " SET Web_Pwd=" & CChrQ(newPWD) &
                                    " WHERE Codice_Operatore=" & CChrQ(myCodice)
                            RunCommandFromSQL(mySQL, Nothing, 30)
                    End Select

                    ' ISAUTH 1 carries the existing user ID together with the newly stored
                    ' password in plain text.
                    RecCred = RecCred & "<ISAUTH>1</ISAUTH>"
                    RecCred = RecCred & "<CODICE><![CDATA[" & myCodice & "]]></CODICE>"
                    RecCred = RecCred & "<COGNOME><![CDATA[" & myCognome & "]]></COGNOME>"
                    RecCred = RecCred & "<NOME><![CDATA[" & myNome & "]]></NOME>"
                    RecCred = RecCred & "<USERID><![CDATA[" & myUserID & "]]></USERID>"
                    RecCred = RecCred & "<PWD><![CDATA[" & StringaZeroSeNullo(newPWD) & "]]></PWD>"
                    Exit Do
                Loop
                ' This is reached when rows exist but none had a matching email. The reply has the
                ' same empty shape and ISAUTH 0 as the unknown tax code case, with a different
                ' message.
                If Not myTrovato Then
                    TuttoOK = 0
                    MsgErrore = "Attenzione! Combinazione indirizzo email/codice fiscale errata. Verificare il corretto inserimento dei dati e tentare nuovamente. In caso di problemi, contattare la reception."

                    RecCred = RecCred & "<ISAUTH>0</ISAUTH>"
                    RecCred = RecCred & "<CODICE></CODICE>"
                    RecCred = RecCred & "<COGNOME></COGNOME>"
                    RecCred = RecCred & "<NOME></NOME>"
                    RecCred = RecCred & "<USERID></USERID>"
                    RecCred = RecCred & "<PWD></PWD>"
                End If
            Else
                TuttoOK = 0
                MsgErrore = "Attenzione! Il codice fiscale inserito non risulta registrato."

                RecCred = RecCred & "<ISAUTH>0</ISAUTH>"
                RecCred = RecCred & "<CODICE></CODICE>"
                RecCred = RecCred & "<COGNOME></COGNOME>"
                RecCred = RecCred & "<NOME></NOME>"
                RecCred = RecCred & "<USERID></USERID>"
                RecCred = RecCred & "<PWD></PWD>"
            End If
            rd.Close()

        Catch ex As Exception
            ' Any exception, including one from the database calls, becomes ESITO 0 with the
            ' exception text as ERRMSG, plus a log line. Any XML built before the exception is
            ' kept, so the reply may already hold some record tags.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & myFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally
            ' ESITO and ERRMSG are appended on every path, so the returned string is always a
            ' closed RECCRED element. On success ERRMSG is empty, because MsgErrore was reset to
            ' Nothing.
            RecCred = RecCred & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            RecCred = RecCred & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            RecCred = RecCred & "</RECCRED>"

            Recupero_Credenziali = RecCred

            rd = Nothing
            ' The shared connection is closed here whether or not this method was the one that
            ' opened it.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()

        End Try

    End Function
#End Region

End Class
