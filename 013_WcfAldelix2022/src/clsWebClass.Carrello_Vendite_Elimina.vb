Partial Public Class clsWebClass


    '*****************************************************************************************************************
    '*****************************************************************************************************************
    '*****************************************************************************************************************
    '*****************************************************************************************************************
    '*****************************************************************************************************************
    '*****************************************************************************************************************
    '*****************************************************************************************************************
    Public Function Carrello_Vendite_Elimina(ByRef Cliente As String, ByRef Tipo As String, ByRef ID As String, ByRef Codice As String) As String
        ' MyFun is used only to build the error text in the Catch block, so the log line names the
        ' routine by this string rather than by the method itself; renaming the function without
        ' updating it would make the log point to a name that no longer exists.
        Dim MyFun As String = "Carrello_Vendite_Elimina"
        ' strXMLRet is assigned only in the Finally block and copied into the function result
        ' after End Try, so the caller gets the same XML shape whether the work completed or an
        ' exception was caught.
        Dim strXMLRet As String
        ' sSQL is reused for every statement in every branch; each branch overwrites it just
        ' before running it, so no text from an earlier query carries over.
        Dim sSQL As String
        ' One reader variable serves every lookup, and each reader is closed before the next
        ' statement runs on the same connection. A new query added inside a Do loop would run
        ' while that reader is still open.
        Dim rsTemp As SqlClient.SqlDataReader
        ' ValCampo first holds the customer's Email for the emptiness test. After that, each trio
        ' holds the field, the table and the condition passed to DLookUpQ.
        Dim ValCampo, ValCampo2, ValCampo3 As Object
        ' RecDescr collects the description of whatever line is being removed. It fills the
        ' Descrizi column of Log_Operatore, the text of the points log, and the DESVENDITA element
        ' of the reply. If the lookup finds no row, it stays Nothing.
        Dim RecDescr As Object
        ' RecPunti is read only in Tipo 1, 3 and 4. If no row was read it stays Nothing, which the
        ' late-bound "> 0" comparison treats as zero, so no points entry is written.
        Dim RecPunti As Object
        ' Both flags start at 0. AbbIns becomes 1 only in Tipo 1 and PackIns only in Tipo 3 and 4,
        ' and together they decide whether the customer's status is recomputed after the Select.
        Dim AbbIns, PackIns As Object
        ' Date and time are captured once, so every log row written by this call, in Log_Operatore
        ' and in Log_Punti_Clienti, carries the same timestamp.
        Dim rDataVendita, rOraVendita As String
        ' Holds "Cognome Nome" of the customer and is written as Dati_Cliente in every log insert,
        ' whatever the Tipo.
        Dim vDescrizioneOggetto As Object
        Dim vDescrizionePunti As Object
        ' RecEmail is set only when Nullo_Vuoto returns False for the Email column; otherwise it
        ' stays Nothing and the EMAILCLIENTE element is built from Nothing.
        Dim RecEmail As Object
        ' Filled from Impostazioni_Palestra and only returned to the caller in EMAILCENTRO;
        ' nothing in this function writes it to the database.
        Dim RecEmailCentro As Object
        ' MyConta is set to 1 before the Select and never changed. If an exception occurs before
        ' that assignment, FLAGEMAIL is built from Nothing.
        Dim MyConta As Object
        ' sTipologia, sCodice and the three sSingola values are filled only in the Tipo 5, 6 and 7
        ' path, from one Gestione_Aggiunte row. They drive both the description lookup and which
        ' booking table is cleaned.
        Dim sTipologia As Object
        Dim sCodice As Object
        Dim sSingola As Object
        Dim sSingolaC As Object
        Dim sSingolaS As Object

        ' Every database step sits inside this Try. A failure anywhere jumps to Catch, which sets
        ' TuttoOK to 0, while Finally still builds the XML and closes the shared connection.
        Try
            'Parte la connessione
            If cnGlob.State <> ConnectionState.Open Then
                ' cnGlob is a class-level connection reopened on every call, because the Finally
                ' block closes it at the end of each call. strConnection is reapplied before each
                ' open.
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            'Controlla se lo stato della connessione e' aperto
            If cnGlob.State = ConnectionState.Open Then
            Else
                '--------------------------------------
                cnGlob.ConnectionString = strConnection
                ' This second block runs Open again only if the state is still not Open after the
                ' first attempt. If Open throws, control goes straight to Catch and no later
                ' statement runs.
                cnGlob.Open()
                '--------------------------------------
            End If

            ' The "dd/MM/yyyy" pattern gives a two-digit day, a two-digit month and a four-digit
            ' year separated by slashes. The string reaches SQL only through Data_SqlQ.
            rDataVendita = Format(Today, "dd/MM/yyyy")
            ' "HH:mm" is a 24-hour clock with no seconds, so a quarter past two in the afternoon
            ' gives "14:15". It reaches SQL only through Ora_SqlQ.
            rOraVendita = Format(Now, "HH:mm")

            ' MsgErrore and TuttoOK are class-level fields reset here, so the reply reports ESITO
            ' 1 and an empty ERRMSG unless the Catch block overwrites them during this call.
            MsgErrore = Nothing
            TuttoOK = 1

            ' Both flags are reset on every call, so a status refresh happens only when this call
            ' itself reaches Tipo 1, 3 or 4.
            AbbIns = 0
            PackIns = 0
            '********************************************************************************************************
            sSQL = "SELECT TOP 1 Cognome, Nome, Email " & _
                    " FROM Anagrafica_Clienti " & _
                    " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "'"

            '-----------------------------------
            rsTemp = GetReaderFromSQL(sSQL, , 30)
            '-----------------------------------
            If rsTemp.HasRows Then
                ' Both branches of the inner If end with Exit Do, so at most one row is read even
                ' if several matched. Only that row's name and email are used.
                Do While rsTemp.Read
                    'Descrizione
                    vDescrizioneOggetto = rsTemp("Cognome") + " " + rsTemp("Nome")
                    ' ValCampo holds the raw column value so it can be tested before being copied.
                    ' RecEmail is filled only when the test passes.
                    ValCampo = rsTemp("Email")
                    '----------------------------------------------
                    If Not Nullo_Vuoto(ValCampo) Then
                        ' The value is read again from the reader rather than copied from
                        ' ValCampo. Both come from the same column of the same row.
                        RecEmail = rsTemp("Email")
                        Exit Do
                        '----------------------------------------------
                    Else
                        ' An empty email still ends the loop, so vDescrizioneOggetto is kept and
                        ' RecEmail stays Nothing.
                        Exit Do
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                Loop
                '----------------------------------------------
            End If
            '----------------------------------------------
            rsTemp.Close()

            ' FLAGEMAIL always carries this value once execution gets past the customer lookup.
            MyConta = 1

            ' DLookUpQ takes field, table and condition as three separate values; here they read
            ' Email from Impostazioni_Palestra.
            ValCampo = "Email"
            ValCampo2 = "Impostazioni_Palestra"
            ' The condition (1=1) puts no filter on the table, so the value returned does not
            ' depend on the customer or on Tipo.
            ValCampo3 = "(1=1)"
            '------------------------------------------------------
            RecEmailCentro = DLookUpQ(ValCampo, ValCampo2, ValCampo3)
            '------------------------------------------------------

            Select Case Tipo

                ' There is no Case Else, so any Tipo other than "1" to "9" deletes and logs
                ' nothing, yet the reply still reports ESITO 1. For a subscription, ID is
                ' Cd_Iscrizione. CLng("12.6") gives 13, while a non-numeric ID such as "12a"
                ' raises an exception and ends in Catch before anything is deleted.
                Case "1" 'Abbonamento
                    ' Description and points are read before the DELETE because the row is gone
                    ' afterwards, and both log inserts need them. The SELECT and the DELETE filter
                    ' on the same ID and customer, so the logged text belongs to the removed row.
                    sSQL = "SELECT TOP 1 Descrizione, Punti " & _
                            " FROM Gestione_Iscrizioni " & _
                            " WHERE Cd_Iscrizione=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-----------------------------------
                    rsTemp = GetReaderFromSQL(sSQL, , 30)
                    '-----------------------------------

                    If rsTemp.HasRows Then
                        ' The loop always exits after its first Read, so only one row's
                        ' Descrizione and Punti are kept.
                        Do While rsTemp.Read
                            'Descrizione
                            RecDescr = rsTemp("Descrizione")
                            ' Punti decides whether a Log_Punti_Clienti row is written and is
                            ' concatenated into it as its string form. For example, 15 points put
                            ' 15 in the Punti column with op 1003.
                            RecPunti = rsTemp("Punti")
                            '----------------------------------------------
                            Exit Do
                            '----------------------------------------------
                        Loop
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                    rsTemp.Close()
                    '****************************************************
                    'Cancella l'abbonamento dalla tabella di appoggio
                    '****************************************************
                    sSQL = "DELETE FROM Gestione_Iscrizioni " & _
                            " WHERE Cd_Iscrizione=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '-------------------------------------
                    AbbIns = 1
                    '-------------------------------------
                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                            " VALUES (" & _
                            "'WEB', " & _
                            "'SERVER WEB', " & _
                            "'" & Replace(Cliente, "'", "''") & "', " & _
                            CChrQ(vDescrizioneOggetto) & ", " & _
                            "8, " & _
                            CChrQ(RecDescr) & ", " & _
                            Data_SqlQ(rDataVendita) & ", " & _
                            Ora_SqlQ(rOraVendita) & _
                            ")"
                    'Esegue il Comando
                    '---------------------------------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '----------------------------------------------------------------

                    If RecPunti > 0 Then
                        '----------------------------------------------------------
                        vDescrizionePunti = "Cancellazione abbonamento : " & RecDescr
                        '--------------------------------------------------------------
                        sSQL = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Operatore, Dati_Operatore, Codice_Iscrizione) " & _
                                " VALUES (" & _
                                "1003, " & _
                                "'" & Replace(Cliente, "'", "''") & "', " & _
                                CChrQ(vDescrizioneOggetto) & ", " & _
                                Data_SqlQ(rDataVendita) & ", " & _
                                Ora_SqlQ(rOraVendita) & ", " & _
                                RecPunti & ", " & _
                                CChrQ(vDescrizionePunti) & ", " & _
                                "'WEB', " & _
                                "'SERVER WEB', " & _
                                "'" & Replace(Codice, "'", "''") & "'" & _
                                ")"
                        'Esegue il Comando
                        '-------------------------------------
                        RunCommandFromSQL(sSQL, , 30)
                        '-------------------------------------
                    End If

                ' For an article, Codice selects the description in Anagrafica_Articoli while ID
                ' and customer select the Gestione_Bar row to delete. The logged description
                ' therefore comes from the catalogue even when no matching row was deleted. This
                ' branch sets neither flag, so the customer status is not recomputed.
                Case "2" 'Articolo
                    sSQL = "SELECT TOP 1 Descrizione " & _
                            " FROM Anagrafica_Articoli " & _
                            " WHERE Codice_Articolo='" & Replace(Codice, "'", "''") & "'"

                    '-----------------------------------
                    rsTemp = GetReaderFromSQL(sSQL, , 30)
                    '-----------------------------------

                    If rsTemp.HasRows Then
                        ' Reads only the first row's Descrizione, then leaves the loop.
                        Do While rsTemp.Read
                            'Descrizione
                            RecDescr = rsTemp("Descrizione")
                            '----------------------------------------------
                            Exit Do
                            '----------------------------------------------
                        Loop
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                    rsTemp.Close()
                    '****************************************************
                    'Cancella il prodotto dalla tabella di appoggio
                    '****************************************************
                    sSQL = "DELETE FROM Gestione_Bar " & _
                            " WHERE ID=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '-------------------------------------

                    '-------------------------------------
                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                            " VALUES (" & _
                            "'WEB', " & _
                            "'SERVER WEB', " & _
                            "'" & Replace(Cliente, "'", "''") & "', " & _
                            CChrQ(vDescrizioneOggetto) & ", " & _
                            "13, " & _
                            CChrQ(RecDescr) & ", " & _
                            Data_SqlQ(rDataVendita) & ", " & _
                            Ora_SqlQ(rOraVendita) & _
                            ")"
                    'Esegue il Comando
                    '------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '------------------------------------

                Case "3" 'Pacchetto Integrativo
                    ' No TOP 1 here, but the loop still stops after the first joined row. The
                    ' ID_Pacchetto>0 test appears in both the SELECT and the DELETE, so an ID of
                    ' "0" or a negative one matches and deletes nothing. The log insert still
                    ' runs, and PackIns is still set.
                    sSQL = "SELECT Gestione_Aggiunte.Punti, Anagrafica_Pacchetti.Descrizione " & " " & _
                            "FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " & _
                            " WHERE Gestione_Aggiunte.ID_Pacchetto>0" & _
                            " AND Gestione_Aggiunte.ID_Pacchetto=" & CLng(ID) & _
                            " AND Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente)

                    '-----------------------------------
                    rsTemp = GetReaderFromSQL(sSQL, , 30)
                    '-----------------------------------

                    If rsTemp.HasRows Then
                        ' Description comes from Anagrafica_Pacchetti and points from
                        ' Gestione_Aggiunte, both taken from the same joined row.
                        Do While rsTemp.Read
                            'Descrizione
                            RecDescr = rsTemp("Descrizione")
                            ' These points feed the Log_Punti_Clienti row, which here stores
                            ' CLng(ID) in ID_Pacchetto instead of Codice in Codice_Iscrizione.
                            RecPunti = rsTemp("Punti")
                            '----------------------------------------------
                            Exit Do
                            '----------------------------------------------
                        Loop
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                    rsTemp.Close()
                    '****************************************************
                    'Cancella il pacchetto dalla tabella di appoggio
                    '****************************************************
                    sSQL = "DELETE FROM Gestione_Aggiunte " & _
                            " WHERE ID_Pacchetto>0" & _
                            " AND ID_Pacchetto=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '-------------------------------------

                    'Loggo cancellazione Pacchetto Integrativo generico cliente
                    '08/05/2015 
                    '-------------------------------------
                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                            " VALUES (" & _
                            "'WEB', " & _
                            "'SERVER WEB', " & _
                            "'" & Replace(Cliente, "'", "''") & "', " & _
                            CChrQ(vDescrizioneOggetto) & ", " & _
                            "19, " & _
                            CChrQ(RecDescr) & ", " & _
                            Data_SqlQ(rDataVendita) & ", " & _
                            Ora_SqlQ(rOraVendita) & _
                            ")"
                    'Esegue il Comando
                    '------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '------------------------------------

                    If RecPunti > 0 Then
                        '----------------------------------------------------------
                        vDescrizionePunti = "Cancellazione pacchetto integrativo : " & RecDescr
                        '--------------------------------------------------------------
                        sSQL = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Operatore, Dati_Operatore, ID_Pacchetto) " & _
                                " VALUES (" & _
                                "1003, " & _
                                "'" & Replace(Cliente, "'", "''") & "', " & _
                                CChrQ(vDescrizioneOggetto) & ", " & _
                                Data_SqlQ(rDataVendita) & ", " & _
                                Ora_SqlQ(rOraVendita) & ", " & _
                                RecPunti & ", " & _
                                CChrQ(vDescrizionePunti) & ", " & _
                                "'WEB', " & _
                                "'SERVER WEB', " & _
                                CLng(ID) & _
                                ")"
                        'Esegue il Comando
                        '-------------------------------------
                        RunCommandFromSQL(sSQL, , 30)
                        '-------------------------------------
                    End If
                    ' PackIns is set whether or not the DELETE removed a row, because its outcome
                    ' is not checked. Aggiorna_Stato_Cliente therefore runs for any Tipo "3" call
                    ' that reaches this line.
                    PackIns = 1

                ' Same steps as Tipo "3", except that the description comes from
                ' Anagrafica_Pacchetti_Multipli through Codice_PacchettoM. The DELETE, the op 19
                ' log entry and the points text are identical, so the logs do not tell the two
                ' Tipo values apart.
                Case "4" 'Pacchetto Integrativo (Multiplo)
                    sSQL = "SELECT Gestione_Aggiunte.Punti, Anagrafica_Pacchetti_Multipli.Descrizione " & " " & _
                            "FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                            " WHERE Gestione_Aggiunte.ID_Pacchetto>0" & _
                            " AND Gestione_Aggiunte.ID_Pacchetto=" & CLng(ID) & _
                            " AND Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente)

                    '-----------------------------------
                    rsTemp = GetReaderFromSQL(sSQL, , 30)
                    '-----------------------------------

                    If rsTemp.HasRows Then
                        ' Only the first joined row is read before Exit Do.
                        Do While rsTemp.Read
                            'Descrizione
                            RecDescr = rsTemp("Descrizione")
                            ' As in Tipo "3", points greater than zero produce a Log_Punti_Clienti
                            ' row with op 1003 and ID_Pacchetto.
                            RecPunti = rsTemp("Punti")
                            '----------------------------------------------
                            Exit Do
                            '----------------------------------------------
                        Loop
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                    rsTemp.Close()
                    '****************************************************
                    'Cancella il pacchetto dalla tabella di appoggio
                    '****************************************************
                    sSQL = "DELETE FROM Gestione_Aggiunte " & _
                            " WHERE ID_Pacchetto>0" & _
                            " AND ID_Pacchetto=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '-------------------------------------

                    'Loggo cancellazione Pacchetto Integrativo generico cliente
                    '08/05/2015 
                    '-------------------------------------
                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                            " VALUES (" & _
                            "'WEB', " & _
                            "'SERVER WEB', " & _
                            "'" & Replace(Cliente, "'", "''") & "', " & _
                            CChrQ(vDescrizioneOggetto) & ", " & _
                            "19, " & _
                            CChrQ(RecDescr) & ", " & _
                            Data_SqlQ(rDataVendita) & ", " & _
                            Ora_SqlQ(rOraVendita) & _
                            ")"
                    'Esegue il Comando
                    '------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '------------------------------------

                    If RecPunti > 0 Then
                        '----------------------------------------------------------
                        vDescrizionePunti = "Cancellazione pacchetto integrativo : " & RecDescr
                        '--------------------------------------------------------------
                        sSQL = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Operatore, Dati_Operatore, ID_Pacchetto) " & _
                                " VALUES (" & _
                                "1003, " & _
                                "'" & Replace(Cliente, "'", "''") & "', " & _
                                CChrQ(vDescrizioneOggetto) & ", " & _
                                Data_SqlQ(rDataVendita) & ", " & _
                                Ora_SqlQ(rOraVendita) & ", " & _
                                RecPunti & ", " & _
                                CChrQ(vDescrizionePunti) & ", " & _
                                "'WEB', " & _
                                "'SERVER WEB', " & _
                                CLng(ID) & _
                                ")"
                        'Esegue il Comando
                        '-------------------------------------
                        RunCommandFromSQL(sSQL, , 30)
                        '-------------------------------------
                    End If
                    ' Set unconditionally, as in Tipo "3", so the status refresh follows even when
                    ' no package row matched.
                    PackIns = 1

                ' Tipo "5", "6" and "7" share one path: read the Gestione_Aggiunte row, describe
                ' it, delete at most one linked booking, delete the row itself, and log op 10. The
                ' row is read with Num_SqlQ(ID), while its final DELETE uses CLng(ID).
                Case "5", "6", "7" 'Corso, Servizio, Prenotazione, Prenot. Servizi

                    ' If no row matches, sTipologia and the three sSingola values stay Nothing, so
                    ' no description is found and no booking table is touched. The final DELETE
                    ' and the log insert still run.
                    sSQL = "SELECT TOP 1 Tipologia, Codice_Struttura, Singola, Singola_Corsi, Singola_Servizi " & _
                            " FROM Gestione_Aggiunte " & _
                            " WHERE ID=" & Num_SqlQ(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-----------------------------------
                    rsTemp = GetReaderFromSQL(sSQL, , 30)
                    '-----------------------------------

                    If rsTemp.HasRows Then
                        ' The five columns are copied from the first row only, and the loop ends
                        ' after one pass.
                        Do While rsTemp.Read
                            '****************************************
                            '1. Tipo Prodotto 
                            '2. Codice Prodotto
                            '3. Singola
                            '4. Singola Corsi
                            '5. Singola Servizi
                            '****************************************
                            'Tipologia
                            sTipologia = rsTemp("Tipologia")
                            'Codice
                            sCodice = rsTemp("Codice_Struttura")
                            'Singola
                            sSingola = rsTemp("Singola")
                            'Singola Corsi
                            sSingolaC = rsTemp("Singola_Corsi")
                            'Singola Servizi
                            sSingolaS = rsTemp("Singola_Servizi")
                            '----------------------------------------------
                            Exit Do
                            '----------------------------------------------
                        Loop
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                    rsTemp.Close()
                    '---------------------------------------------------------------------------------------------------
                    'Tipologia : 1 Struttura, 2 Corso, 3 Servizio
                    '---------------------------------------------------------------------------------------------------
                    Select Case sTipologia

                        ' Each Case reads Descrizione through DLookUpQ but from a different table
                        ' and key column, all keyed on the same sCodice. A Tipologia other than 1,
                        ' 2 or 3 leaves RecDescr as Nothing.
                        Case 1  'Struttura
                            ' For Tipologia 1 the key is matched against Codice_Struttura in
                            ' Anagrafica_Strutture.
                            ValCampo = "Descrizione"
                            ValCampo2 = "Anagrafica_Strutture"
                            ValCampo3 = "Codice_Struttura=" & CChrQ(sCodice)
                            '------------------------------------------------------
                            RecDescr = DLookUpQ(ValCampo, ValCampo2, ValCampo3)
                            '------------------------------------------------------

                        Case 2 'Corso
                            ' For Tipologia 2 the same sCodice is matched against Codice_Corso,
                            ' even though the Gestione_Aggiunte column it came from is
                            ' Codice_Struttura.
                            ValCampo = "Descrizione"
                            ValCampo2 = "Anagrafica_Corsi"
                            ValCampo3 = "Codice_Corso=" & CChrQ(sCodice)
                            '------------------------------------------------------
                            RecDescr = DLookUpQ(ValCampo, ValCampo2, ValCampo3)
                            '------------------------------------------------------

                        Case 3 'Servizio
                            ' For Tipologia 3 the same sCodice is matched against Codice_Servizio
                            ' in Anagrafica_Servizi.
                            ValCampo = "Descrizione"
                            ValCampo2 = "Anagrafica_Servizi"
                            ValCampo3 = "Codice_Servizio=" & CChrQ(sCodice)
                            '------------------------------------------------------
                            RecDescr = DLookUpQ(ValCampo, ValCampo2, ValCampo3)
                            '------------------------------------------------------

                    End Select

                    ' The ElseIf chain handles at most one booking kind: Singola first, then
                    ' Singola_Corsi, then Singola_Servizi. If Singola is above zero, the other two
                    ' are ignored even when they are set.
                    If sSingola > 0 Then
                        ' The customer's own Booking_Clienti row must be deleted before the count
                        ' that follows. Otherwise the count would include that row, and the parent
                        ' booking would never be removed.
                        sSQL = "DELETE FROM Booking_Clienti " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND ID_PivotPrenotazione=" & Num_SqlQ(sSingola)

                        '-----------------------------------------
                        RunCommandFromSQL(sSQL, , 30)
                        '-----------------------------------------
                        If DCountQ("*", "Booking_Clienti", "ID_PivotPrenotazione=" & Num_SqlQ(sSingola), 0) = 0 Then
                            ' The shared Gestione_Prenotazioni row is removed only once no
                            ' customer booking points to it. For example, if three customers share
                            ' a pivot and one cancels, two rows remain and the parent is kept;
                            ' when the last one cancels, the count is 0 and the parent is deleted.
                            sSQL = "DELETE FROM Gestione_Prenotazioni " & _
                                    " WHERE ID=" & Num_SqlQ(sSingola)
                            '-----------------------------------------
                            RunCommandFromSQL(sSQL, , 30)
                            '-----------------------------------------
                        End If
                        '-----------------------------------------

                    ElseIf sSingolaC > 0 Then
                        ' Course bookings are deleted by their own ID together with the customer.
                        ' No parent row is checked or removed afterwards.
                        sSQL = "DELETE FROM Gestione_Prenotazioni_Corsi " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND ID=" & Num_SqlQ(sSingolaC)
                        '-----------------------------------------
                        RunCommandFromSQL(sSQL, , 30)
                        '-----------------------------------------

                    ElseIf sSingolaS > 0 Then
                        ' Service bookings follow the same rule as course bookings: a single row
                        ' is deleted by ID and customer, with no follow-up cleanup.
                        sSQL = "DELETE FROM Gestione_Prenotazioni_Servizi " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND ID=" & Num_SqlQ(sSingolaS)
                        '-----------------------------------------
                        RunCommandFromSQL(sSQL, , 30)
                        '------------------------------------------

                    End If

                    '**********************************************************************************
                    'Cancella la scadenza dalla tabella di appoggio
                    '**********************************************************************************
                    sSQL = "DELETE FROM Gestione_Aggiunte " & _
                            " WHERE ID=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-----------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '------------------------------------------

                    '-------------------------------------
                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                            " VALUES (" & _
                            "'WEB', " & _
                            "'SERVER WEB', " & _
                            "'" & Replace(Cliente, "'", "''") & "', " & _
                            CChrQ(vDescrizioneOggetto) & ", " & _
                            "10, " & _
                            CChrQ(RecDescr) & ", " & _
                            Data_SqlQ(rDataVendita) & ", " & _
                            Ora_SqlQ(rOraVendita) & _
                            ")"
                    'Esegue il Comando
                    '------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '------------------------------------


                Case "8" 'Scadenza fissa

                    ' For a fixed deadline, Codice is the ID_Scadenza. It selects the Scadenza
                    ' text used as the description and also narrows the DELETE, so a row is
                    ' removed only when ID, customer and ID_Scadenza all match.
                    sSQL = "SELECT TOP 1 Scadenza " & _
                            " FROM ScadenzeFisse_Dettaglio " & _
                            " WHERE ID_Scadenza=" & Num_SqlQ(Codice)
                    '-------------------------------------
                    rsTemp = GetReaderFromSQL(sSQL, , 30)
                    '-------------------------------------
                    If rsTemp.HasRows Then
                        ' Only the first Scadenza value is kept as RecDescr, and op 5 is used for
                        ' the log entry.
                        Do While rsTemp.Read
                            'Descrizione
                            RecDescr = rsTemp("Scadenza")
                            '----------------------------------------------
                            Exit Do
                            '----------------------------------------------
                        Loop
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                    rsTemp.Close()
                    '*****************************************************************
                    '22-06-2014 Non disimpelgo piu' le ore del corso
                    '*****************************************************************
                    sSQL = "DELETE FROM AnagraficaC_Clienti " & _
                            " WHERE ID=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND ID_Scadenza=" & Num_SqlQ(Codice)
                    '-----------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '-----------------------------------------

                    '-------------------------------------
                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                           " VALUES (" & _
                           "'WEB', " & _
                           "'SERVER WEB', " & _
                           "'" & Replace(Cliente, "'", "''") & "', " & _
                           CChrQ(vDescrizioneOggetto) & ", " & _
                           "5, " & _
                           CChrQ(RecDescr) & ", " & _
                           Data_SqlQ(rDataVendita) & ", " & _
                           Ora_SqlQ(rOraVendita) & _
                           ")"
                    'Esegue il Comando
                    '------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '------------------------------------

                Case "9" 'Ricarica MoneyCard

                    ' For a MoneyCard top-up, Codice selects the description in Tabella_MoneyCard
                    ' by ID_TipoMC, while ID and customer select the Gestione_MoneyCard_Ricarica
                    ' row to delete. The entry is logged with op 16.
                    sSQL = "SELECT TOP 1 Descrizi " & _
                            " FROM Tabella_MoneyCard " & _
                            " WHERE ID_TipoMC=" & Num_SqlQ(Codice)
                    '-------------------------------------
                    rsTemp = GetReaderFromSQL(sSQL, , 30)
                    '-------------------------------------
                    If rsTemp.HasRows Then
                        ' Takes Descrizi from the first row and stops reading.
                        Do While rsTemp.Read
                            'Descrizione
                            RecDescr = rsTemp("Descrizi")
                            '----------------------------------------------
                            Exit Do
                            '----------------------------------------------
                        Loop
                        '----------------------------------------------
                    End If
                    '----------------------------------------------
                    rsTemp.Close()
                    '****************************************************
                    'Cancella la ricarica MoneyCard dalla tabella
                    '****************************************************
                    sSQL = "DELETE FROM Gestione_MoneyCard_Ricarica " & _
                            " WHERE ID=" & CLng(ID) & _
                            " AND Codice_Cliente=" & CChrQ(Cliente)

                    '-------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '-------------------------------------

                    '-------------------------------------
                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                            " VALUES (" & _
                            "'WEB', " & _
                            "'SERVER WEB', " & _
                            "'" & Replace(Cliente, "'", "''") & "', " & _
                            CChrQ(vDescrizioneOggetto) & ", " & _
                            "16, " & _
                            CChrQ(RecDescr) & ", " & _
                            Data_SqlQ(rDataVendita) & ", " & _
                            Ora_SqlQ(rOraVendita) & _
                            ")"
                    'Esegue il Comando
                    '------------------------------------
                    RunCommandFromSQL(sSQL, , 30)
                    '------------------------------------

            End Select

            ' The flags are Object values holding 0 or 1, so the late-bound Or yields a nonzero
            ' value only when Tipo was "1", "3" or "4". Only then is Aggiorna_Stato_Cliente
            ' called.
            If AbbIns Or PackIns Then
                ' The Short result is stored in the class-level Ritorno field. It does not appear
                ' in the XML reply, so callers see it only through that field.
                Dim ris As Short
                '-------------------------------
                '19/12/06 Aggiorno lo Stato del Cliente
                ris = Aggiorna_Stato_Cliente(Cliente)
                '-------------------------------
                Ritorno = ris
                '------------------------------------------------------------------------------------------------------
            End If


        Catch ex As Exception
            ' ESITO becomes 0 and ERRMSG carries the exception text, but no deletion or log insert
            ' that already ran is reversed here.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            '----------------------------------------------------------
            Dim MioErr As String
            ' Inside a Catch, the VB Err object reflects the caught exception. For example, a CLng
            ' on "abc" gives Err.Number 13 next to the cast message in the log line.
            MioErr = "Funzione: " & MyFun & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            '----------------------------------------------------------
            WriteLog(MioErr)
            '----------------------------------------------------------
        Finally
            ' Built in Finally, so it runs after success or after Catch. Text values are placed in
            ' CDATA sections, ESITO, TIPOVENDITA and FLAGEMAIL go through BW_CStr, and callers
            ' read the result by these element names.
            strXMLRet = "<CANCELLAZIONE>" & _
                        "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" & _
                        "<TIPOVENDITA>" & BW_CStr(Tipo) & "</TIPOVENDITA>" & _
                        "<DESVENDITA><![CDATA[" & StringaZeroSeNullo(RecDescr) & "]]></DESVENDITA>" & _
                        "<EMAILCLIENTE><![CDATA[" & StringaZeroSeNullo(RecEmail) & "]]></EMAILCLIENTE>" & _
                        "<EMAILCENTRO><![CDATA[" & StringaZeroSeNullo(RecEmailCentro) & "]]></EMAILCENTRO>" & _
                        "<FLAGEMAIL>" & BW_CStr(MyConta) & "</FLAGEMAIL>" & _
                        "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" & _
                        "</CANCELLAZIONE>"

            ' Clearing the variable only drops the reference. Readers are closed explicitly after
            ' each lookup in the Try block.
            rsTemp = Nothing

            ' The shared connection is closed at the end of every call, which is why the opening
            ' checks reconnect using strConnection each time.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
        '----------------------------------------------------------
        Carrello_Vendite_Elimina = strXMLRet
        '----------------------------------------------------------
    End Function


End Class
