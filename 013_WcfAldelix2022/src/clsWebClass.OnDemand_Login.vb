Imports System.Data.SqlClient

Partial Public Class clsWebClass

#Region "OnDemand_Login"
    ''' <summary>
    ''' Authenticates UserID and Pwd and returns an ONDEMAND document. A client match in
    ''' Anagrafica_Clienti gives ISAUTH 1. Otherwise Registrazioni_Web is checked for a pending web
    ''' registration, and the call ends with TuttoOK 0 in both cases. Only for an authenticated
    ''' client does it go on to list one FOLDER per enabled structure with the client's first
    ''' matching entitlement, and then a VIDEOPERS link. Each stage runs only while TuttoOK is still
    ''' 1.
    ''' </summary>
    Public Function OnDemand_Login(ByRef UserID As String, ByRef Pwd As String, ByRef Token_Sessione As String) As String

        Dim strFunctionName As String = "OnDemand_Login"
        ' The function's own return variable is used as the accumulator, so the Finally block can
        ' append ESITO, ERRMSG and the closing tag to whatever was built.
        OnDemand_Login = "<ONDEMAND>"

        Dim rdTrovato As SqlDataReader
        Dim rd As SqlDataReader

        Try
            If Not cnGlob.State = ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            MsgErrore = vbNullString
            TuttoOK = 1
            ' LenMese is the value of 30 passed as the third argument of every GetReaderFromSQL
            ' call in this method.
            Dim LenMese As Integer = 30
            Dim myString As String = vbNullString
            ' UserTrovato stays 0 until a row from Anagrafica_Clienti is read, and it decides
            ' whether the Registrazioni_Web check runs.
            Dim UserTrovato As Object = 0
            Dim Codice_Cliente As Object = Nothing
            Dim Token_OnDemand As Object = Nothing

            Dim Link_Folder_Pers As Object

            Dim Codice_Struttura As Object
            Dim DesAbb As Object, DataIni As Object, DataFin As Object, Sedute As Object, SeduteF As Object
            Dim Trovato As Object

            ' xNowDate is the date used for the active-period check on Istruttori_OnDemand further
            ' down.
            Dim xNowDate As String = Format(Today, "dd/MM/yyyy")
            Dim xNowTime As String = Format(Now, "HH:mm")

            'TOKEN_ONDEMAND
            myString = "SELECT Token_OnDemand, Link_Folder_Pers " &
                " FROM Impostazioni_Funzionamento"

            ' Only the first row of Impostazioni_Funzionamento is read. Token_OnDemand and
            ' Link_Folder_Pers both come from it, and Link_Folder_Pers is reused for VIDEOPERS at
            ' the end.
            rdTrovato = GetReaderFromSQL(myString, Nothing, LenMese)
            If rdTrovato.HasRows Then
                While rdTrovato.Read
                    Token_OnDemand = rdTrovato("Token_OnDemand")
                    Link_Folder_Pers = rdTrovato("Link_Folder_Pers")
                    Exit While
                End While
            End If
            rdTrovato.Close()

            ' A token that Nullo_Vuoto treats as missing disables every later stage. The output is
            ' then just the envelope with ESITO 0 and this message.
            If Nullo_Vuoto(Token_OnDemand) Then
                TuttoOK = 0
                MsgErrore = "Attenzione! Accesso ai servizi video on demand non abilitato."
            End If

            OnDemand_Login = "<ONDEMAND>"

            If TuttoOK = 1 Then

                'USERID
                myString = "SELECT TOP 1 Anagrafica_Clienti.Codice_Cliente AS Codice, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome " &
                    " FROM Anagrafica_Clienti " &
                    " WHERE Anagrafica_Clienti.Cliente_User=@Cliente_User AND Anagrafica_Clienti.Cliente_Pwd=@Cliente_Pwd"

                ' If(UserID, String.Empty) makes sure a Nothing argument becomes an empty string.
                ' A parameter whose value is Nothing would otherwise not be sent to SQL Server at
                ' all.
                Using cmdLogin As New SqlCommand(myString, cnGlob)
                    cmdLogin.Parameters.AddWithValue("@Cliente_User", If(UserID, String.Empty))
                    cmdLogin.Parameters.AddWithValue("@Cliente_Pwd", If(Pwd, String.Empty))
                    rdTrovato = cmdLogin.ExecuteReader()
                End Using
                ' Only the first matching row is used, because of TOP 1 and Exit While. It emits
                ' ISAUTH 1, the token, the client code and the names, with EMAIL and ATTIVAZ left
                ' empty.
                If rdTrovato.HasRows Then
                    While rdTrovato.Read
                        UserTrovato = 1

                        Codice_Cliente = rdTrovato("Codice")

                        'USERID
                        OnDemand_Login = OnDemand_Login & "<ISAUTH>1</ISAUTH>"
                        OnDemand_Login = OnDemand_Login + "<TOKENOD>" + Token_OnDemand + "</TOKENOD>"
                        OnDemand_Login = OnDemand_Login + "<CODICE>" + Codice_Cliente + "</CODICE>"
                        OnDemand_Login = OnDemand_Login & "<COGNOME><![CDATA[" + StringaZeroSeNullo(rdTrovato("Cognome")) + "]]></COGNOME>"
                        OnDemand_Login = OnDemand_Login & "<NOME><![CDATA[" + StringaZeroSeNullo(rdTrovato("Nome")) + "]]></NOME>"
                        OnDemand_Login = OnDemand_Login & "<EMAIL></EMAIL>"
                        OnDemand_Login = OnDemand_Login & "<ATTIVAZ></ATTIVAZ>"

                        Exit While
                    End While
                End If
                rdTrovato.Close()

                'USERID WEB
                If UserTrovato = 0 Then
                    'USERID
                    myString = "SELECT TOP 1 Registrazioni_Web.EMail, Registrazioni_Web.ID_Web " &
                        " FROM Registrazioni_Web " &
                        " WHERE Registrazioni_Web.TipoOp=1 AND Registrazioni_Web.Cliente_User=@Cliente_User AND Registrazioni_Web.Cliente_Pwd=@Cliente_Pwd"

                    ' This fallback runs only when no client matched. It checks the same
                    ' credentials against web registrations with TipoOp=1.
                    Using cmdWeb As New SqlCommand(myString, cnGlob)
                        cmdWeb.Parameters.AddWithValue("@Cliente_User", If(UserID, String.Empty))
                        cmdWeb.Parameters.AddWithValue("@Cliente_Pwd", If(Pwd, String.Empty))
                        rdTrovato = cmdWeb.ExecuteReader()
                    End Using
                    ' A matching registration emits ISAUTH 0 and ATTIVAZ 1 with no TOKENOD, and
                    ' sets the awaiting-confirmation message. No match emits ISAUTH 0 with the
                    ' token and empty fields. Both set TuttoOK to 0, which skips every later
                    ' stage.
                    If rdTrovato.HasRows Then
                        While rdTrovato.Read
                            OnDemand_Login = OnDemand_Login & "<ISAUTH>0</ISAUTH>"
                            OnDemand_Login = OnDemand_Login & "<USERID></USERID>"
                            OnDemand_Login = OnDemand_Login & "<ADMIN>0</ADMIN>"
                            OnDemand_Login = OnDemand_Login & "<EMAIL><![CDATA[" + StringaZeroSeNullo(rdTrovato("EMail")) + "]]></EMAIL>"
                            OnDemand_Login = OnDemand_Login & "<ATTIVAZ>1</ATTIVAZ>"
                            TuttoOK = 0
                            MsgErrore = "Attenzione! Dati utente in attesa di conferma. Controllare nella posta in arrivo la ricezione della mail di conferma."

                            Exit While
                        End While
                    Else
                        OnDemand_Login = OnDemand_Login & "<ISAUTH>0</ISAUTH>"
                        OnDemand_Login = OnDemand_Login + "<TOKENOD>" + Token_OnDemand + "</TOKENOD>"
                        OnDemand_Login = OnDemand_Login & "<CODICE></CODICE>"
                        OnDemand_Login = OnDemand_Login & "<COGNOME></COGNOME>"
                        OnDemand_Login = OnDemand_Login & "<NOME></NOME>"
                        OnDemand_Login = OnDemand_Login & "<EMAIL></EMAIL>"
                        OnDemand_Login = OnDemand_Login & "<ATTIVAZ></ATTIVAZ>"
                        TuttoOK = 0
                        MsgErrore = "Attenzione! Utente non abilitato."
                    End If
                    rdTrovato.Close()
                End If

                'LINK_WEB
                If TuttoOK = 1 Then
                    ' Selects structures that are active, have Video_OnDemand set and have a
                    ' non-empty Link_Folder. Each one produces a FOLDER element. The client's
                    ' entitlement for that structure is searched in three tiers that stop at the
                    ' first hit: multiple-package add-ons, then single-package add-ons, then
                    ' subscriptions. Every tier requires Tipologia=1 and Scaduta=0.
                    myString = "SELECT Anagrafica_Strutture.Codice_Struttura, Anagrafica_Strutture.Link_Folder, Anagrafica_Strutture.Msg2_Web, Anagrafica_Strutture.SitoWeb, Anagrafica_Strutture.VideoLink " &
                            " FROM Anagrafica_Strutture " &
                            " WHERE Anagrafica_Strutture.Attivo<>0 AND Anagrafica_Strutture.Video_OnDemand<>0" & " AND " & "(Anagrafica_Strutture.Link_Folder Is Not Null AND Anagrafica_Strutture.Link_Folder<>'')"

                    rdTrovato = GetReaderFromSQL(myString, Nothing, LenMese)
                    If rdTrovato.HasRows Then
                        While rdTrovato.Read
                            Codice_Struttura = rdTrovato("Codice_Struttura")

                            OnDemand_Login = OnDemand_Login & "<FOLDER>"
                            OnDemand_Login = OnDemand_Login + "<CODICEFOLDER>" + rdTrovato("Codice_Struttura") + "</CODICEFOLDER>"

                            ' Trovato is reset for each structure, and it alone decides whether
                            ' the next tier or the empty-tag block runs.
                            Trovato = 0

                            'BONO M NEW
                            myString = "SELECT DISTINCT Gestione_Aggiunte.Codice_Cliente, Gestione_Aggiunte.Codice_Pacchetto, Anagrafica_Pacchetti_Multipli.Descrizione, " &
                                " Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.SeduteFatte " &
                                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " &
                                " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Gestione_Aggiunte.Tipologia=1 AND " &
                                " Gestione_Aggiunte.Codice_Struttura=" & CChrQ(Codice_Struttura) & " AND Gestione_Aggiunte.Scaduta=0 " &
                                " ORDER BY Gestione_Aggiunte.Data_Inizio"

                            ' This reader is nested inside the still-open structure reader. Only
                            ' the add-on with the earliest Data_Inizio is reported, because of the
                            ' ORDER BY followed by Exit While.
                            rd = GetReaderFromSQL(myString, Nothing, LenMese)
                            If rd.HasRows Then
                                While rd.Read
                                    Trovato = 1

                                    DesAbb = rd("Descrizione")

                                    DataIni = Format(rd("Data_Inizio"), "dd/MM/yyyy")

                                    ' A Data_Fine that Nullo_Vuoto treats as missing gives an
                                    ' empty DATAFIN, marking an open-ended entitlement.
                                    If Not Nullo_Vuoto(rd("Data_Fine")) Then
                                        DataFin = Format(rd("Data_Fine"), "dd/MM/yyyy")
                                    Else
                                        DataFin = vbNullString
                                    End If

                                    Sedute = rd("Sedute")
                                    SeduteF = rd("SeduteFatte")

                                    ' LINKFOLDER is taken from the structure row, not from the
                                    ' entitlement. The structure's folder link is therefore
                                    ' emitted only when some tier found an entitlement.
                                    OnDemand_Login = OnDemand_Login & "<LINKFOLDER><![CDATA[" & StringaZeroSeNullo(rdTrovato("Link_Folder")) & "]]></LINKFOLDER>"
                                    OnDemand_Login = OnDemand_Login & "<DESABB><![CDATA[" & StringaZeroSeNullo(DesAbb) & "]]></DESABB>"
                                    OnDemand_Login = OnDemand_Login & "<DATAINI><![CDATA[" & StringaZeroSeNullo(DataIni) & "]]></DATAINI>"
                                    OnDemand_Login = OnDemand_Login & "<DATAFIN><![CDATA[" & StringaZeroSeNullo(DataFin) & "]]></DATAFIN>"
                                    OnDemand_Login = OnDemand_Login & "<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>"
                                    OnDemand_Login = OnDemand_Login & "<SEDUTEF>" & BW_CStr(SeduteF) & "</SEDUTEF>"

                                    Exit While
                                End While
                            End If
                            rd.Close()

                            'BONO NEW
                            If Trovato = 0 Then
                                ' This is the second tier, reached only when no multiple-package
                                ' add-on matched. It joins on Codice_Pacchetto against
                                ' Anagrafica_Pacchetti instead of Codice_PacchettoM.
                                myString = "SELECT DISTINCT Gestione_Aggiunte.Codice_Cliente, Gestione_Aggiunte.Codice_Pacchetto, Anagrafica_Pacchetti.Descrizione, " &
                                    " Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.SeduteFatte " &
                                    " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " &
                                    " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Gestione_Aggiunte.Tipologia=1 AND " &
                                    " Gestione_Aggiunte.Codice_Struttura=" & CChrQ(Codice_Struttura) & " AND Gestione_Aggiunte.Scaduta=0 " &
                                    " ORDER BY Gestione_Aggiunte.Data_Inizio"

                                rd = GetReaderFromSQL(myString, Nothing, LenMese)
                                If rd.HasRows Then
                                    While rd.Read
                                        Trovato = 1

                                        DesAbb = rd("Descrizione")

                                        DataIni = Format(rd("Data_Inizio"), "dd/MM/yyyy")

                                        If Not Nullo_Vuoto(rd("Data_Fine")) Then
                                            DataFin = Format(rd("Data_Fine"), "dd/MM/yyyy")
                                        Else
                                            DataFin = vbNullString
                                        End If

                                        Sedute = rd("Sedute")
                                        SeduteF = rd("SeduteFatte")

                                        OnDemand_Login = OnDemand_Login & "<LINKFOLDER><![CDATA[" & StringaZeroSeNullo(rdTrovato("Link_Folder")) & "]]></LINKFOLDER>"
                                        OnDemand_Login = OnDemand_Login & "<DESABB><![CDATA[" & StringaZeroSeNullo(DesAbb) & "]]></DESABB>"
                                        OnDemand_Login = OnDemand_Login & "<DATAINI><![CDATA[" & StringaZeroSeNullo(DataIni) & "]]></DATAINI>"
                                        OnDemand_Login = OnDemand_Login & "<DATAFIN><![CDATA[" & StringaZeroSeNullo(DataFin) & "]]></DATAFIN>"
                                        OnDemand_Login = OnDemand_Login & "<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>"
                                        OnDemand_Login = OnDemand_Login & "<SEDUTEF>" & BW_CStr(SeduteF) & "</SEDUTEF>"

                                        Exit While
                                    End While
                                End If
                                rd.Close()
                            End If

                            'ISCRIZIONE
                            If Trovato = 0 Then
                                ' The subscription tier reads from Iscrizioni_Strutture and has no
                                ' ORDER BY, so which matching row is reported is not fixed by the
                                ' query.
                                myString = "SELECT DISTINCT Gestione_Iscrizioni.Codice_Cliente, Gestione_Iscrizioni.Codice_Abbonamento, Gestione_Iscrizioni.Codice_Iscrizione, Gestione_Iscrizioni.Descrizione, " &
                                    " Iscrizioni_Strutture.ID, Iscrizioni_Strutture.Codice_Struttura, Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Sedute, Iscrizioni_Strutture.SeduteFatte " &
                                    " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione " &
                                    " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Iscrizioni_Strutture.Tipologia=1 AND " &
                                    " Iscrizioni_Strutture.Codice_Struttura=" & CChrQ(Codice_Struttura) & " AND Iscrizioni_Strutture.Scaduta=0"

                                rd = GetReaderFromSQL(myString, Nothing, LenMese)
                                If rd.HasRows Then
                                    While rd.Read
                                        Trovato = 1

                                        DesAbb = rd("Descrizione")

                                        DataIni = Format(rd("Data_Inizio"), "dd/MM/yyyy")

                                        If Not Nullo_Vuoto(rd("Data_Fine")) Then
                                            DataFin = Format(rd("Data_Fine"), "dd/MM/yyyy")
                                        Else
                                            DataFin = vbNullString
                                        End If

                                        Sedute = rd("Sedute")
                                        SeduteF = rd("SeduteFatte")

                                        OnDemand_Login = OnDemand_Login & "<LINKFOLDER><![CDATA[" & StringaZeroSeNullo(rdTrovato("Link_Folder")) & "]]></LINKFOLDER>"
                                        OnDemand_Login = OnDemand_Login & "<DESABB><![CDATA[" & StringaZeroSeNullo(DesAbb) & "]]></DESABB>"
                                        OnDemand_Login = OnDemand_Login & "<DATAINI><![CDATA[" & StringaZeroSeNullo(DataIni) & "]]></DATAINI>"
                                        OnDemand_Login = OnDemand_Login & "<DATAFIN><![CDATA[" & StringaZeroSeNullo(DataFin) & "]]></DATAFIN>"
                                        OnDemand_Login = OnDemand_Login & "<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>"
                                        OnDemand_Login = OnDemand_Login & "<SEDUTEF>" & BW_CStr(SeduteF) & "</SEDUTEF>"

                                        Exit While
                                    End While
                                End If
                                rd.Close()
                            End If

                            ' When no tier matched, empty tags keep the same child set in every
                            ' FOLDER. A structure with a Link_Folder but no entitlement still
                            ' shows an empty LINKFOLDER.
                            If Trovato = 0 Then
                                OnDemand_Login = OnDemand_Login & "<LINKFOLDER></LINKFOLDER>"
                                OnDemand_Login = OnDemand_Login & "<DESABB></DESABB>"
                                OnDemand_Login = OnDemand_Login & "<DATAINI></DATAINI>"
                                OnDemand_Login = OnDemand_Login & "<DATAFIN></DATAFIN>"
                                OnDemand_Login = OnDemand_Login & "<SEDUTE></SEDUTE>"
                                OnDemand_Login = OnDemand_Login & "<SEDUTEF></SEDUTEF>"
                            End If

                            ' DESATTIVITA, LINKWEB and LINKVIDEO come from the structure row and
                            ' are emitted for every structure, whether or not an entitlement was
                            ' found.
                            OnDemand_Login = OnDemand_Login & "<DESATTIVITA><![CDATA[" & StringaZeroSeNullo(rdTrovato("Msg2_Web")) & "]]></DESATTIVITA>"
                            OnDemand_Login = OnDemand_Login & "<LINKWEB><![CDATA[" & StringaZeroSeNullo(rdTrovato("SitoWeb")) & "]]></LINKWEB>"
                            OnDemand_Login = OnDemand_Login & "<LINKVIDEO><![CDATA[" & StringaZeroSeNullo(rdTrovato("VideoLink")) & "]]></LINKVIDEO>"

                            OnDemand_Login = OnDemand_Login & "</FOLDER>"
                        End While
                    End If
                    ' The structure reader is closed only after all nested entitlement readers for
                    ' all structures have been closed.
                    rdTrovato.Close()

                    'IstruttoriPers
                    myString = "SELECT TOP 1 Link_Video " &
                            " FROM Istruttori_OnDemand " &
                            " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Inizio<=" & Data_SqlQ(xNowDate) & " AND (Data_Fine Is Null OR Data_Fine>=" & Data_SqlQ(xNowDate) & ")"

                    ' The client needs a row in Istruttori_OnDemand whose period covers today:
                    ' Data_Inizio on or before today, and Data_Fine null or on or after today.
                    ' When one exists, VIDEOPERS carries Link_Folder_Pers from the settings row,
                    ' not the row's Link_Video; otherwise the tag is empty.
                    rdTrovato = GetReaderFromSQL(myString, Nothing, LenMese)

                    If rdTrovato.HasRows Then
                        While rdTrovato.Read
                            OnDemand_Login = OnDemand_Login & "<VIDEOPERS><![CDATA[" & StringaZeroSeNullo(Link_Folder_Pers) & "]]></VIDEOPERS>"
                            Exit While
                        End While
                    Else
                        OnDemand_Login = OnDemand_Login & "<VIDEOPERS></VIDEOPERS>"
                    End If
                    rdTrovato.Close()
                End If
            End If
        Catch ex As Exception
            ' Markup built before the exception is kept, so the caller may receive partial FOLDER
            ' data followed by ESITO 0.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & strFunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' This runs on every path, including the early token and credential failures, and
            ' appends the outcome in the same shape each time.
            OnDemand_Login = OnDemand_Login & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            OnDemand_Login = OnDemand_Login & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            OnDemand_Login = OnDemand_Login & "</ONDEMAND>"

            rdTrovato = Nothing
            rd = Nothing

            ' The shared connection is closed here, matching the conditional open at the start, so
            ' the next method can open it again.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function
#End Region
End Class
