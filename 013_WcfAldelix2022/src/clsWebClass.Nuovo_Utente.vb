Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports MimeKit.MimeParser
Imports System.Xml
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Web

Partial Public Class clsWebClass


    Public Function Nuovo_Utente(ByRef ID As String, ByRef Cognome As String, ByRef Nome As String, ByRef Indirizzo As String, ByRef EMail As String, ByRef Cellulare As String, ByRef CodFisc As String, ByRef Citta As String, ByRef Provincia As String, ByRef Cap As String, ByRef NoteD As String, ByRef Sesso As String, ByRef Data_Nascita As String, ByRef Luogo_Nascita As String, ByRef IDUtente As String, ByRef PwdUtente As String, ByRef Tipo_Prov As String) As String
        Dim sSQL As String
        Dim WR_XML As String
        Dim myMaxID
        Dim myData As Date = Today
        Dim Cd_Cliente, Cd_Citta, EMailCliente, MyNoteD, CodCli
        Dim RS As SqlClient.SqlDataReader
        Dim Err_Verifica
        Dim MyPrivacy, MyCons, MyDataSc, MyNewData, MySesso, MyFonte, Cd_Azione_W, Cd_Azz_Succ, Cd_Q_W, MyNewID, MyTipoOp
        Dim Nome_Funzione As String = "Nuovo_Utente"

        WR_XML = "<NUOVOUT>"
        Try

            'Verifico se la connessione è attiva...
            If cnGlob.State <> ConnectionState.Open Then cnGlob.ConnectionString = strConnection : cnGlob.Open()

            TuttoOK = 1
            MsgErrore = Nothing


            '<newout><esito>0</esito><errmsg><![CDATA[errore 40]]></errmsg></newout>

            'Check codice.
            If Nullo_Vuoto(ID) Then

                'Tento una sola volta...
                Err_Verifica = 0

                'Controllo se il cliente già esiste...
                sSQL = "SELECT TOP 1 Codice_Cliente, Cliente_User, Codice_Fisc " _
                    & " FROM Anagrafica_Clienti " _
                    & " WHERE Codice_Fisc=" & CChrQ(CodFisc) & " OR Cliente_User=" & CChrQ(IDUtente)

                'Verifico nome utente già presente...
                RS = GetReaderFromSQL(sSQL, Nothing, 30)
                If RS.HasRows Then
                    Do While RS.Read()
                        'E' un eccezione, se entrambe le condizioni sono soddisfatte!
                        CodCli = RS("Codice_Cliente")
                        If Not IsDBNull(RS("Cliente_User")) AndAlso RS("Cliente_User") = IDUtente Then
                            Err_Verifica = 1
                            MsgErrore = "Attenzione! Nome utente già in uso, indicare un utente diverso."
                            TuttoOK = 0
                            Exit Do
                        ElseIf RS("Codice_Fisc") = CodFisc Then
                            If Nullo_Vuoto(RS("Cliente_User")) Then
                                Err_Verifica = 2
                                MsgErrore = "Attenzione! Il codice fiscale indicato risulta già presente. pertanto è possibile accedere utilizzando le credenziali indicate nel modulo di registrazione."
                            Else
                                Err_Verifica = 3
                                MsgErrore = "Attenzione! Nome utente già in uso. Procedere con il recupero delle credenziali di accesso o contattare la segreteria del centro."
                                TuttoOK = 0
                            End If
                            Exit Do
                        Else
                            'NB: caso impossibile da mettere diverso...
                            Exit Do
                        End If
                    Loop
                End If
                RS.Close()


                If TuttoOK = 1 Then

                    'Verifico se già inserita una riga con queste chiavi... 
                    'OVVIAMENTE E' UN SERVIZIO OFFERTO AL CLIENTE CHE NON DEVE TENERE TRACCIA DELLA REGISTRAZIONE E MANTIENE LA PRIVACY...!!!
                    'QUINDI POSSO CAMBIARE ANCHE I DATI CONSIDERAND CHE CI SIA UNA NUOVA REGISTRAZIONE...
                    If Err_Verifica = 0 Then

                        'L'utente potrebbe già aver tentato una nuova registrazione...
                        sSQL = "SELECT TOP 1 Cd_Cliente, Codice_Fisc, EMail " _
                                & " FROM Registrazioni_Web " _
                                & " WHERE TipoOp=1 AND (Codice_Fisc=" & CChrQ(CodFisc) & " OR EMail=" & CChrQ(EMail) & " OR Cliente_User=" & CChrQ(IDUtente) & ")"

                        'Verifico nuova registrazione in attesa conferma E-Mail...
                        RS = GetReaderFromSQL(sSQL, Nothing, 30)
                        If RS.HasRows Then
                            Do While RS.Read()
                                If CodFisc = RS("Codice_Fisc") Then
                                    MsgErrore = "Attenzione! Il codice fiscale indicato risulta utilizzato in una precedente registrazione in attesa di validazione. Verificare il recapito della mail di conferma e seguire le indicazioni per completare la procedura di registrazione."
                                ElseIf EMail = RS("EMail") Then
                                    MsgErrore = "Attenzione! L'indirizzo mail indicato risulta utilizzato in una precedente registrazione in attesa di validazione. Verificare il recapito della mail di conferma e seguire le indicazioni per completare la procedura di registrazione."
                                Else
                                    MsgErrore = "Attenzione! Il nome utente indicato risulta utilizzato in una precedente registrazione in attesa di validazione. Verificare il recapito della mail di conferma e seguire le indicazioni per completare la procedura di registrazione."
                                End If
                                TuttoOK = 0
                                Exit Do
                            Loop
                        End If
                        RS.Close()

                        If TuttoOK = 1 Then

                            'Recupero il codcice città italiano, se non c'è tengo per forza nel testo delle note...
                            MyNoteD = NoteD
                            If Not Nullo_Vuoto(Citta) Then
                                sSQL = "SELECT TOP 1 Codice_Citta " _
                                        & " FROM Anagrafica_Citta " _
                                        & " WHERE Descrizione=" & CChrQ(Citta)
                                RS = GetReaderFromSQL(sSQL, Nothing, 30)
                                If RS.HasRows Then
                                    Do While RS.Read()
                                        'Valori in uscita...
                                        Cd_Citta = RS("Codice_Citta")
                                        MyNoteD = NoteD
                                        Exit Do
                                    Loop
                                Else
                                    Cd_Citta = Nothing
                                    MyNoteD = NoteD & " Città indicata: '" & Citta & "'"
                                End If
                                RS.Close()
                            End If

                            'Idenfiticativo univoco nel web...
                            myMaxID = Genera_Random()

                            'Compatto il sesso sul DB dove è in tinyint...
                            If Sesso = "M" Then
                                MySesso = 1
                            Else
                                MySesso = 2
                            End If

                            sSQL = "INSERT INTO Registrazioni_Web (Cognome, Nome, Indirizzo, Citta, Provincia, Cap, EMail, Telefono, Data_Registrazione, Codice_Fisc, Cliente_User, Cliente_Pwd, TipoOp, Notes, ID_Web, Tipo_Prov, Sesso, Data_Nascita, Luogo_Nascita) " _
                                 & " VALUES (" & CChrQ(Cognome) & ", " & CChrQ(Nome) & ", " & CChrQ(Indirizzo) & ", " & CChrQ(Cd_Citta) & ", " & CChrQ(Provincia) & ", " & CChrQ(Cap) & ", " & CChrQ(EMail) & "," & CChrQ(Cellulare) & ", " & Data_SqlQ(myData) & ", " & CChrQ(CodFisc) & ", " & CChrQ(IDUtente) & ", " & CChrQ(PwdUtente) & ", 1, " & CChrQ(MyNoteD) & ", " & Num_SqlQ(myMaxID) & ", " & Num_SqlQ(Tipo_Prov) & ", " & Num_SqlQ(MySesso) & ", " & Data_SqlQ(Data_Nascita) & ", " & CChrQ(Luogo_Nascita) & ")"

                            'Imposto OK..."
                            RunCommandFromSQL(sSQL, Nothing, 30)

                            'Scrittura XML...
                            WR_XML = WR_XML & "<ATTIVAZ>1</ATTIVAZ>"
                        End If


                    ElseIf Err_Verifica = 2 Then

                        'Cambio le credenziali se l'utente modifica gli altri dati anagrafici SE HA CODICE FISCALE...
                        'Il cliente ha inserito le stesse chiave e dati?
                        'Invio conferma per E-mail; l'utente deve rispondere e a quel punto vengono segnalate eventuale incongruenze...!
                        sSQL = "UPDATE Anagrafica_Clienti " _
                                & " SET Cliente_User=" & CChrQ(IDUtente) & ", Cliente_Pwd=" & CChrQ(PwdUtente) _
                                & " WHERE Codice_Cliente=" & CChrQ(CodCli)

                        'Aggiorno nuovamente le credenziali di accesso Web...
                        RunCommandFromSQL(sSQL, Nothing, 30)

                        TuttoOK = 0

                    End If

                End If

            ElseIf ID = "0" Then

                'Registra il nuovo cliente direttamente sulle registrazioni Web...
                sSQL = "INSERT INTO Registrazioni_Web (Cognome, Nome, EMail, Telefono, Notes, Data_Registrazione, TipoOp, Tipo_Prov) " _
                     & " VALUES (" & CChrQ(Cognome) & ", " & CChrQ(Nome) & "," & CChrQ(EMail) & ", " & CChrQ(Cellulare) & ", " & CChrQ(NoteD) & ", " & Data_SqlQ(myData) & ", 3, " & Num_SqlQ(Tipo_Prov) & ")"

                RunCommandFromSQL(sSQL, Nothing, 30)

            Else

                '======================================================

                'Conferma della registrazione Web...

                sSQL = "SELECT Periodo_Privacy, Codice_Consulente_Web, Cd_Fonte_Web, Cd_Azione_Web " _
                     & " FROM Impostazioni_Funzionamento"

                RS = GetReaderFromSQL(sSQL, Nothing, 30)
                If RS.HasRows Then
                    Do While RS.Read()
                        'Risultato..
                        MyPrivacy = RS("Periodo_Privacy")
                        MyCons = RS("Codice_Consulente_Web")
                        MyFonte = RS("Cd_Fonte_Web")
                        Cd_Azione_W = RS("Cd_Azione_Web")
                        Exit Do
                    Loop
                End If
                RS.Close()

                sSQL = "SELECT TOP 1 Cd_Cliente, TipoOp, Codice_Cliente, EMail " _
                     & " FROM Registrazioni_Web " _
                     & " WHERE ID_Web=" & Num_SqlQ(ID)

                'Registrazione valida (anche al ritorno al browser..)
                RS = GetReaderFromSQL(sSQL, Nothing, 30)
                If RS.HasRows Then
                    Do While RS.Read()
                        'Lo prelevo per avere una verifica che la registrazione sia ancora in sospeso 
                        'e non sia stata eseguita da un altro utente...
                        Cd_Cliente = RS("Cd_Cliente")
                        CodCli = RS("Codice_Cliente")
                        MyTipoOp = RS("TipoOp")
                        EMailCliente = RS("EMail")
                        Exit Do
                    Loop
                Else
                    'Non ci sono più clienti da registrare...Errore...
                    '"RIPROPORRE LA REGISTRAZIONE"
                    TuttoOK = 0
                End If
                RS.Close()


                If TuttoOK = 1 Then

                    Select Case MyTipoOp

                        Case 1
                            MyNewID = Generazione_Codice_Singolo(1)

                            If Nullo_Vuoto(MyPrivacy) Then MyPrivacy = 1

                            'Imposto data attivazione Privacy come applicativo...
                            MyNewData = DateAdd("yyyy", MyPrivacy, myData)

                            'Metto tutto maiuscolo prima di inserire sull'archivio clienti...
                            sSQL = "UPDATE Registrazioni_Web " _
                                 & " SET Cognome=UPPER(Cognome), Nome=UPPER(Nome), Indirizzo=UPPER(Indirizzo), " _
                                    & "Provincia=UPPER(Provincia), Codice_Fisc=UPPER(Codice_Fisc) " _
                                 & " WHERE Cd_Cliente=" & Num_SqlQ(Cd_Cliente) & " AND TipoOp=1 AND ID_Web=" & Num_SqlQ(ID)

                            RunCommandFromSQL(sSQL, Nothing, 30)

                            'Inserisce un nuovo cliente (da regsitrazioni_Web)...
                            sSQL = "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Indirizzo, Codice_Citta, Provincia, Cap, EMail, Cellulare, Stato, Data_Registrazione, Codice_Fisc, Cliente_User, Cliente_Pwd, Web, [Note], Firma_Privacy, Data_Firma_Privacy_Ini, Data_Firma_Privacy, Privacy, Sesso, Data_Nascita, Luogo_Nascita, Codice_Consulente, Cd_Fonte)" _
                                & "  SELECT " & CChrQ(MyNewID) & ", Cognome, Nome, Indirizzo, Citta, Provincia, Cap, EMail, Telefono, 4, Data_Registrazione, Codice_Fisc, Cliente_User, Cliente_Pwd, Tipo_Prov, Notes, -1, " & Data_SqlQ(myData) & ", " & Data_SqlQ(MyNewData) & ", -1, Sesso, Data_Nascita, Luogo_Nascita, " & CChrQ(MyCons) & ", " & Num_SqlQ(MyFonte) & " FROM Registrazioni_Web " _
                                & " WHERE Cd_Cliente=" & Num_SqlQ(Cd_Cliente) & " AND TipoOp=1 AND ID_Web=" & Num_SqlQ(ID)

                            'Eseguo query...
                            RunCommandFromSQL(sSQL, Nothing, 30)

                            'Imposto un'azione principale assegnata al consulente e un appuntamento successivo.
                            If Not Nullo_Vuoto(MyCons) Then
                                If Not Nullo_Vuoto(Cd_Azione_W) AndAlso Cd_Azione_W > 0 Then
                                    'Risalgo alla successiva della registrazione se diversa... 
                                    'nel caso il catalogo sia tarato su registrazione tramite gruppo di fidelizzazione...
                                    sSQL = "SELECT TOP 1 Cd_Azione_Succ, Cd_Q " _
                                        & " FROM Anagrafica_Azioni " _
                                        & " WHERE Cd_Azione=" & Num_SqlQ(Cd_Azione_W)
                                    RS = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If RS.HasRows Then
                                        Do While RS.Read()
                                            Cd_Q_W = RS("Cd_Q")
                                            Cd_Azz_Succ = RS("Cd_Azione_Succ")
                                            Exit Do
                                        Loop
                                    End If
                                    RS.Close()

                                    'NB: configurara sempre la progressione nel caso di appuntamento obbligatorio al fine di non assegnare 
                                    'doppioni di nuove attività...
                                    MyDataSc = DateAdd("d", 1, myData)
                                    'Verificare se necessario recuperare la prima azione disponibile successiva dell'azienda.
                                    'Fare riferimento a 'Mailing list' qualora non impostata la successive nell'azione di attivazione web...
                                    sSQL = "INSERT INTO Gestione_Azioni_Clienti (Data_Azione, Tipo_Azione, Codice_Cliente, Codice_Consulente, Codice, Tipo_Azione_Succ, Notes, Priorita, Cd_Q) " _
                                        & " VALUES (" & Data_SqlQ(MyDataSc) & ", " & Num_SqlQ(Cd_Azione_W) & ", " & CChrQ(MyNewID) & ", " & CChrQ(MyCons) & ", " _
                                        & CChrQ(MyCons) & ", " & Num_SqlQ(Cd_Azz_Succ) & ", 'Nuova registrazione web', 3, " & Num_SqlQ(Cd_Q_W) & ")"

                                    'Imposto OK..."
                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                End If
                            End If

                        Case 2

                            'Bisognerebbe segnalare un problema...dopo aver controllato congruenza fra i nuovi valori e quelli già in archivio...
                            'Valuo il caso di recuperare le mail su un'azione di gestione srogli...
                            sSQL = "UPDATE Anagrafica_Clienti " _
                                & " SET EMail=" & CChrQ(EMailCliente) _
                                & " WHERE Codice_Cliente=" & CChrQ(CodCli)

                            'Recupero mail del cliente...
                            RunCommandFromSQL(sSQL, Nothing, 30)

                    End Select


                    'Tolgo dal canale (se presente)...
                    sSQL = "DELETE FROM Registrazioni_Web " _
                         & " WHERE Cd_Cliente=" & Num_SqlQ(Cd_Cliente) & " AND TipoOp=" & Num_SqlQ(MyTipoOp) & " AND ID_Web=" & Num_SqlQ(ID)


                    'Imposto OK..."
                    RunCommandFromSQL(sSQL, Nothing, 30)

                Else

                    MsgErrore = "Attenzione! Non è più possibile confermare la registrazione. Ripetere di nuovo l'operazione."

                End If

            End If

        Catch ex As Exception

            Ritorno = Semaphore(1, False)

            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & Nome_Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally

            WR_XML = WR_XML & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            WR_XML = WR_XML & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            WR_XML = WR_XML & "</NUOVOUT>"

            '<NUOVOUT><esito>0</esito><errmsg><![CDATA[errore 40]]></errmsg></NUOVOUT>
            Nuovo_Utente = WR_XML

            RS = Nothing

            'Riaggancio...
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()

        End Try

    End Function

    Public Function Registra_Note_Esercizio(ByRef ID_Esercizio As String, ByRef Note_Esercizio As String) As String
        Dim sSQL As String
        Dim WR_XML As String
        Dim Nome_Funzione As String = "Registra_Note_Esercizio"
        Dim myData = Format(Today, "dd/MM/yyyy")
        Dim MyNotes


        Try

            'Verifico se la connessione è attiva...
            If cnGlob.State <> ConnectionState.Open Then cnGlob.ConnectionString = strConnection : cnGlob.Open()

            TuttoOK = 1
            MsgErrore = Nothing

            If Not Nullo_Vuoto(Note_Esercizio) Then
                MyNotes = Replace(Note_Esercizio, "<br>", vbCrLf)
            Else
                MyNotes = Nothing
            End If

            sSQL = "UPDATE WO_Esercizi" _
                 & "  SET Note_Istruttore=" & CChrQ(MyNotes) _
                 & " WHERE ID_Esercizio=" & Num_SqlQ(ID_Esercizio)

            RunCommandFromSQL(sSQL, Nothing, 30)


        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & Nome_Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally

            WR_XML = "<NOTES>"
            WR_XML = WR_XML & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            WR_XML = WR_XML & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            WR_XML = WR_XML & "</NOTES>"

            Registra_Note_Esercizio = WR_XML

            'Riaggancio...
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()

        End Try

    End Function

End Class
