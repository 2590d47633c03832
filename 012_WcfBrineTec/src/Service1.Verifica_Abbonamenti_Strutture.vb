' Decides whether a scanned code may pass an access terminal and records the outcome. The code's
' two-letter prefix sends staff codes down a short path that logs attendance in Gestione_Personale
' and Log_Entrate. Client codes go through a long pipeline: their active subscriptions and
' additions are copied into the work table wTmp_Presenze_Strutture, a series of UPDATE and DELETE
' statements marks or drops rows, and the rows still confirmed, together with Giornale
' irregularities, decide the verdict. Both paths end at LabelVisualizza, which hands every flag to
' VisualizzaDatiForm and may stamp Stato_Terminali. The work tables are emptied at the start of
' each client check, so the steps must run in the order written. Much of the state used here
' (nTerm, TipoTerminale, FuoriOrario, EntrateIrr, SQL, Ritorno) is declared outside this method.
Imports RestSharp
Imports System.ServiceModel.Activation
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel.Channels
Imports Wcf_BrineTec.Service1

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' The function never assigns its own name, so it returns Nothing; callers see its result only
    ''' through side effects: database rows, relay and display calls on the terminal, and the
    ''' VisualizzaDatiForm call. Codice is the scanned code and is upper-cased before the prefix
    ''' test, so "co12" and "CO12" behave alike. IndTerminale is used by the client path for
    ''' terminal messages, money card and presence saving, while the staff path and the final
    ''' display use nTerm, which is set outside this method.
    ''' </summary>
    Private Function Verifica_Abbonamenti_Strutture(Codice, IndTerminale)
        ' These untyped locals hold values read from the staff or client record; any that no query
        ' fills stay Nothing and reach VisualizzaDatiForm unchanged at the end.
        Dim PrimaEntrata, pCodCons, CtrlGlo, NoteCliente, ScadTessera
        Dim TipoCli As Integer, ContaEntrateSedeM As Integer, NotificaCliente As Integer
        Dim LungoDegente As Integer, FuoriOrarioFlag As Integer, StopFlag As Integer
        Dim NoteAccessi As String, TipoAccesso As String, DummyString As String
        Dim UltimaData_Presenza, ModAccesso, NomeFoto, CognomeCliente, NomeCliente, SubSede, StatoCliente
        Dim CodProdotto, CSosp, ScadenzaPren, CodConsulente, DataRegistrazione, MonitorFid, DesTipoCli, Us_Sospeso

        'INIZIALIZZAZIONE VARIABILI DI SISTEMA
        Dim cont As Integer
        Dim dbSelect_StoredSQL As New Data.SqlClient.SqlCommand
        Dim rsS As Data.SqlClient.SqlDataReader, rs As Data.SqlClient.SqlDataReader
        ' ds receives the grouping query near the end whose row count becomes ContaRighe in the
        ' entrance-choice rule.
        Dim ds As New DataSet

        ' Any exception is caught at the bottom and only appended to sError_Glo, so a failure part
        ' way through leaves earlier inserts, updates and deletes in place and the caller still
        ' gets a normal return.
        Try

            Dim ContinuaAccesso As Boolean, ConsentiIngresso As Boolean, VerificaNotifica As Boolean, VerificaBloccante As Boolean, FacoltaScelta As Boolean
            Dim TimeFin
            Dim Attendere As Integer, NumIll As Integer, NumCliFuturi As Integer
            Dim DataOggi, DataOra_Registrazione, MaxData, MaxID, OraEntrata, OraUscita
            Dim DataOggi_Orario, Temp_GioSett, Temp_Festivo, DataIn_Pren, DataFin_Pren, OraUscitaApp
            Dim ModUscita As String
            Dim rNumGiorDD, rIDIntervallo, rTempoIng, Tessere_Marketing, UV_CondCtrlGlo, ContaAddestratore
            Dim EntrataFuoriOrario, EntrataSospesa, Conta_Presenze_Abb, Consentire
            Dim CreditoImportoD, CreditoResiduo
            Dim ClientIDG As String, AccessTokenG As String, IDENTIFIEDP As String, IDGymass As String
            Dim SedeDiIngresso, ContaIrregolari

            '------------------------------------------------------------------------------------------
            'VERIFICA ESISTENZA CONSULENTE BRAND GLO
            '------------------------------------------------------------------------------------------
            Codice = UCase(Codice)
            ' Each staff prefix maps to its own registry table and a TipoCli code from 1 to 6,
            ' which is later written as Tipologia in Gestione_Personale. "CL" copies the code into
            ' pCodCons so the client path runs; any other prefix leaves pCodCons unset, and the
            ' block below is skipped with no display and no logging.
            Select Case Left(Codice, 2)
                Case "CO"
                    TipoCli = 1
                    ' TOP 1 means the loop reads at most one row. If no staff record matches,
                    ' pCodCons stays unset and the scan is treated like an unknown prefix. The
                    ' Ingresso column feeds PrimaEntrata, which must be nonzero for the staff
                    ' member to be let through.
                    SQL = "SELECT TOP 1 Codice_Consulente, Cognome, Nome, Ingresso, Foto "
                    SQL = SQL & " FROM Anagrafica_Consulenti "
                    SQL = SQL & " WHERE Codice_Consulente=" & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read
                            pCodCons = rs("Codice_Consulente")
                            CognomeCliente = rs("Cognome")
                            NomeCliente = rs("Nome")
                            PrimaEntrata = rs("Ingresso")
                            NomeFoto = rs("Foto")
                        Loop
                    End If
                    rs.Close()

                Case "IS"
                    TipoCli = 2
                    SQL = "SELECT TOP 1 Codice_Istruttore, Cognome, Nome, Ingresso, Foto "
                    SQL = SQL & " FROM Anagrafica_Istruttori "
                    SQL = SQL & " WHERE Codice_Istruttore=" & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read
                            pCodCons = rs("Codice_Istruttore")
                            CognomeCliente = rs("Cognome")
                            NomeCliente = rs("Nome")
                            PrimaEntrata = rs("Ingresso")
                            NomeFoto = rs("Foto")
                        Loop
                    End If
                    rs.Close()

                Case "ME"
                    TipoCli = 3
                    SQL = "SELECT TOP 1 Codice_Medico, Cognome, Nome, Ingresso, Foto "
                    SQL = SQL & " FROM Anagrafica_Medici "
                    SQL = SQL & " WHERE Codice_Medico=" & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read
                            pCodCons = rs("Codice_Medico")
                            CognomeCliente = rs("Cognome")
                            NomeCliente = rs("Nome")
                            PrimaEntrata = rs("Ingresso")
                            NomeFoto = rs("Foto")
                        Loop
                    End If
                    rs.Close()

                Case "FI"
                    TipoCli = 4
                    SQL = "SELECT TOP 1 Codice_Fisioterapista, Cognome, Nome, Ingresso, Foto "
                    SQL = SQL & " FROM Anagrafica_Fisioterapisti "
                    SQL = SQL & " WHERE Codice_Fisioterapista=" & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read
                            pCodCons = rs("Codice_Fisioterapista")
                            CognomeCliente = rs("Cognome")
                            NomeCliente = rs("Nome")
                            PrimaEntrata = rs("Ingresso")
                            NomeFoto = rs("Foto")
                        Loop
                    End If
                    rs.Close()

                Case "OP"
                    TipoCli = 5
                    SQL = "SELECT TOP 1 Codice_Operatore, Cognome, Nome, Ingresso, Foto "
                    SQL = SQL & " FROM Anagrafica_Operatori "
                    SQL = SQL & " WHERE Codice_Operatore=" & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read
                            pCodCons = rs("Codice_Operatore")
                            CognomeCliente = rs("Cognome")
                            NomeCliente = rs("Nome")
                            PrimaEntrata = rs("Ingresso")
                            NomeFoto = rs("Foto")
                        Loop
                    End If
                    rs.Close()

                Case "ET"
                    TipoCli = 6
                    SQL = "SELECT TOP 1 Codice_Estetista, Cognome, Nome, Ingresso, Foto "
                    SQL = SQL & " FROM Anagrafica_Estetisti "
                    SQL = SQL & " WHERE Codice_Estetista=" & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read
                            pCodCons = rs("Codice_Estetista")
                            CognomeCliente = rs("Cognome")
                            NomeCliente = rs("Nome")
                            PrimaEntrata = rs("Ingresso")
                            NomeFoto = rs("Foto")
                        Loop
                    End If
                    rs.Close()
                ' For a client code nothing is read here; the client record is loaded later in the
                ' client section, after the staff branch has been ruled out.
                Case "CL"
                    pCodCons = Codice
            End Select

            '------------------------------------------------------------------------------------------

            DataOggi = Today
            ' DataOra_Registrazione is the moment used by every time-slot comparison and exit-time
            ' calculation below; it is taken once so that all checks see the same instant.
            DataOra_Registrazione = TimeBW()
            ModUscita = ""
            Tessere_Marketing = ""
            ' TWait is the number of seconds added to the current time when the Stato_Terminali
            ' row is written at the end. An empty setting falls back to 2, so a scan at 10:15:30
            ' stores 10:15:32.
            TWait = Impostazioni(17)
            If Nullo_Vuoto(TWait) Then TWait = 2
            ' Only a code resolved above reaches this block. The inner Select repeats the prefix
            ' test to split staff codes, which finish here and jump to the display, from "CL"
            ' codes, which fall through to the client checks.
            If Not Nullo_Vuoto(pCodCons) Then
                Select Case Left(Codice, 2)
                    Case "CO", "IS", "ME", "FI", "OP", "ET"
                        '------------------------------------------------------------------------------------------
                        'CONSULENTE
                        '------------------------------------------------------------------------------------------
                        DummyString = "ENTRATA PERSONALE INTERNO"
                        ' A staff code is processed only when nTerm is nonzero; otherwise the code
                        ' is blanked and the function exits with no display. SedeDiIngresso, the
                        ' description of the terminal at address nTerm, is stored as
                        ' Struttura_Ingresso in Log_Entrate.
                        If nTerm <> 0 Then
                            'SEDE DI INGRESSO
                            SedeDiIngresso = DLookupQ("Descrizione", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(nTerm), Nothing)
                            ' With PersonaleTerm nonzero, the scan also counts as a clock-in or
                            ' clock-out in Gestione_Personale. With it zero, only the
                            ' ticket-to-terminal pass check in the outer Else runs.
                            If PersonaleTerm <> 0 Then
                                'MEMORIZZA TIPO ENTRATA/USCITA - SOLO SE TERMINALE ESTERNO
                                MaxData = Nothing
                                MaxID = Nothing
                                ' Max(ID) and Max(Data_EntrataUscita) are taken separately over
                                ' all of this person's rows. MaxID picks the row whose exit time
                                ' is tested below, and MaxData decides whether anything was
                                ' recorded today.
                                SQL = "SELECT Max(ID) AS MaxID, Max(Data_EntrataUscita) AS MaxData "
                                SQL = SQL & " FROM Gestione_Personale "
                                SQL = SQL & " WHERE Codice=" & CChrQ(pCodCons)
                                rs = GetReaderFromSQL(SQL, 30)
                                If rs.HasRows Then
                                    Do While rs.Read
                                        MaxData = rs("MaxData")
                                        MaxID = rs("MaxID")
                                    Loop
                                End If
                                rs.Close()
                                ' When the person has no rows, MaxData becomes the TimeSerial
                                ' midnight value, whose date part is never today. The first branch
                                ' therefore inserts a new entry, while a row dated today leads to
                                ' the exit-or-reentry logic in the Else part.
                                If Nullo_Vuoto(MaxData) Then MaxData = TimeSerial(0, 0, 0)
                                If Nullo_Vuoto(MaxData) Or MaxData <> Date.Today Then
                                    ModUscita = "ENTRATA PERSONALE INTERNO"
                                    SQL = "INSERT INTO Gestione_Personale(Codice,Tipologia,Data_EntrataUscita,Ora_EntrataUscita,IndTerminale_E) "
                                    ' Tipologia receives TipoCli, so a row for an "IS" code stores
                                    ' 2. The entry time is TimeOfDay at the moment of the insert,
                                    ' not DataOra_Registrazione.
                                    SQL = SQL & "VALUES (" & CChrQ(pCodCons) & "," & TipoCli & "," & Data_SqlQ(Today) & "," & Ora_SqlG(TimeOfDay) & "," & nTerm & ")"
                                    RunCommandFromSQL(SQL, 30)

                                    'PER TERMINALI OCR, RFID E BRT STAMPA IL MESSAGGIO DI BENVENUTO
                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                        'BUFFER TERMINALI
                                        Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "ENTRATA|REGISTRATA", 2, Nothing, 0, 0)
                                    End If

                                    ' A nonzero Ingresso flag is required to open the gate. The
                                    ' attendance row above has already been inserted, so it stays
                                    ' even when the person is then refused.
                                    If PrimaEntrata <> 0 Then
                                        ' Consentire starts True, so a code with no rows in
                                        ' Biglietti_Terminali may pass on any terminal. Once rows
                                        ' exist it becomes False, and it turns True only when a
                                        ' row's Indirizzo equals nTerm. Example: rows for
                                        ' addresses 3 and 5 allow the pass with nTerm 5 and refuse
                                        ' it with nTerm 4.
                                        Consentire = True
                                        SQL = "SELECT Dettaglio_Terminali.Indirizzo "
                                        SQL = SQL & " FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID "
                                        SQL = SQL & " WHERE Biglietti_Terminali.Codice_Biglietto=" & CChrQ(Codice)
                                        rs = GetReaderFromSQL(SQL, 30)
                                        If rs.HasRows Then
                                            Consentire = False
                                            ' The loop ends as soon as a matching terminal is
                                            ' found, because the Not Consentire part then becomes
                                            ' False.
                                            Do While rs.Read And Not Consentire
                                                If nTerm = rs("Indirizzo") Then
                                                    Consentire = True
                                                End If
                                            Loop
                                        End If
                                        rs.Close()

                                        ' Only an allowed pass is written to Log_Entrate. A
                                        ' refusal instead sets StopFlag and the refusal text in
                                        ' ModUscita, which the display step shows.
                                        If Consentire Then
                                            ''BUFFER TERMINALI
                                            If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                ' Messages go to the terminal buffer only for
                                                ' TipoTerminale 1, 2 or 6. The text starts with
                                                ' Chr(12), the form-feed character, and holds two
                                                ' parts split by a pipe.
                                                Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "OK|ABILITATO", 2, Nothing, 0, 0)
                                            End If
                                            ' The relay is pulsed in mode 1 only when SegnaleVai
                                            ' is set, so a terminal without that flag shows the
                                            ' message but does not open.
                                            If SegnaleVai Then
                                                Ritorno = Attiva_Rele(1, TipoTerminale)
                                            End If
                                            ' DesTipoCli turns the prefix into the role text
                                            ' stored in the DesIrregolari column; for example "OP"
                                            ' gives OPERATORE.
                                            Select Case Left(Codice, 2)
                                                Case "CO"
                                                    DesTipoCli = "VENDITORE"
                                                Case "IS"
                                                    DesTipoCli = "ISTRUTTORE"
                                                Case "ME"
                                                    DesTipoCli = "MEDICO"
                                                Case "FI"
                                                    DesTipoCli = "FISIOTERAPISTA"
                                                Case "OP"
                                                    DesTipoCli = "OPERATORE"
                                                Case "ET"
                                                    DesTipoCli = "ESTETISTA"
                                            End Select
                                            SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) "
                                            SQL = SQL & " VALUES (" & CChrQ(Codice) & "," & CChrQ(CognomeCliente) & "," & CChrQ(NomeCliente) & "," & Data_SqlQ(Date.Today) & "," & Ora_SqlG(TimeOfDay) & "," & CChrQ(DesTipoCli) & "," & Num_SqlQ(nTerm) & "," & CChrQ(SedeDiIngresso) & ")"
                                            RunCommandFromSQL(SQL, 30)
                                        Else
                                            ''BUFFER TERMINALI
                                            If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                            End If
                                            ' StopFlag 1 and this ModUscita text are what
                                            ' VisualizzaDatiForm receives to show the refusal.
                                            StopFlag = 1
                                            ModUscita = "INGRESSO NON CONSENTITO"
                                        End If
                                    Else
                                        ''BUFFER TERMINALI
                                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                            Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                        End If
                                        StopFlag = 1
                                        ModUscita = "INGRESSO NON CONSENTITO"
                                    End If
                                Else
                                    ' This branch is reached when today already has a row; MaxID
                                    ' from the query above selects the row to inspect.
                                    OraEntrata = Nothing
                                    OraUscita = Nothing
                                    SQL = "SELECT Ora_EntrataUscita, Ora_UscitaEntrata " & _
                                          " FROM Gestione_Personale " & _
                                          " WHERE ID=" & MaxID
                                    rs = GetReaderFromSQL(SQL, 30)
                                    If rs.HasRows Then
                                        Do While rs.Read
                                            OraEntrata = rs("Ora_EntrataUscita")
                                            OraUscita = rs("Ora_UscitaEntrata")
                                        Loop
                                    End If
                                    rs.Close()
                                    ' An empty exit time means the person is still inside. Without
                                    ' GestioneUscitaPers, the scan closes that row with the exit
                                    ' time and terminal. With GestioneUscitaPers, it is treated as
                                    ' a fresh entry and a new row is inserted instead.
                                    If Nullo_Vuoto(OraUscita) Then
                                        If Not GestioneUscitaPers Then
                                            ModUscita = "USCITA PERSONALE INTERNO"
                                            SQL = "UPDATE Gestione_Personale "
                                            ' IndTerminale_U records where the exit happened,
                                            ' alongside IndTerminale_E written on entry.
                                            SQL = SQL & " SET Ora_UscitaEntrata=" & Ora_SqlG(TimeOfDay) & ", IndTerminale_U=" & nTerm
                                            SQL = SQL & " WHERE ID=" & MaxID
                                            RunCommandFromSQL(SQL, 30)

                                            'PER TERMINALI OCR, RFID E BRT STAMPA IL MESSAGGIO DI BENVENUTO
                                            If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                'BUFFER TERMINALI
                                                Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "USCITA|REGISTRATA", 2, Nothing, 0, 0)
                                            End If

                                            ' An exit opens the relay without the
                                            ' Biglietti_Terminali check; only PrimaEntrata and
                                            ' SegnaleVai matter here.
                                            If PrimaEntrata <> 0 AndAlso SegnaleVai = True Then
                                                Ritorno = Attiva_Rele(1, TipoTerminale)
                                            End If
                                        Else
                                            ' This entry branch repeats the insert, the welcome
                                            ' message and the ticket-to-terminal check of the
                                            ' first-entry branch. A change to one of these copies
                                            ' has to be made in every copy to keep the paths
                                            ' consistent.
                                            ModUscita = "ENTRATA PERSONALE INTERNO"
                                            SQL = "INSERT INTO Gestione_Personale(Codice,Tipologia,Data_EntrataUscita,Ora_EntrataUscita,IndTerminale_E) "
                                            SQL = SQL & "VALUES (" & CChrQ(pCodCons) & "," & TipoCli & "," & Data_SqlQ(Today) & "," & Ora_SqlG(TimeOfDay) & "," & nTerm & ")"
                                            RunCommandFromSQL(SQL, 30)

                                            'PER TERMINALI OCR, RFID E BRT STAMPA IL MESSAGGIO DI BENVENUTO
                                            If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                'BUFFER TERMINALI
                                                Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "ENTRATA|REGISTRATA", 2, Nothing, 0, 0)
                                            End If

                                            If PrimaEntrata <> 0 Then
                                                Consentire = True
                                                SQL = "SELECT Dettaglio_Terminali.Indirizzo "
                                                SQL = SQL & " FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID "
                                                SQL = SQL & " WHERE Biglietti_Terminali.Codice_Biglietto=" & CChrQ(Codice)
                                                rs = GetReaderFromSQL(SQL, 30)
                                                If rs.HasRows Then
                                                    Consentire = False
                                                    Do While rs.Read And Not Consentire
                                                        If nTerm = rs("Indirizzo") Then
                                                            Consentire = True
                                                        End If
                                                    Loop
                                                End If
                                                rs.Close()

                                                If Consentire Then
                                                    ''BUFFER TERMINALI
                                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                        Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "OK|ABILITATO", 2, Nothing, 0, 0)
                                                    End If
                                                    If SegnaleVai Then
                                                        Ritorno = Attiva_Rele(1, TipoTerminale)
                                                    End If
                                                    Select Case Left(Codice, 2)
                                                        Case "CO"
                                                            DesTipoCli = "VENDITORE"
                                                        Case "IS"
                                                            DesTipoCli = "ISTRUTTORE"
                                                        Case "ME"
                                                            DesTipoCli = "MEDICO"
                                                        Case "FI"
                                                            DesTipoCli = "FISIOTERAPISTA"
                                                        Case "OP"
                                                            DesTipoCli = "OPERATORE"
                                                        Case "ET"
                                                            DesTipoCli = "ESTETISTA"
                                                    End Select
                                                    SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) "
                                                    SQL = SQL & " VALUES (" & CChrQ(Codice) & "," & CChrQ(CognomeCliente) & "," & CChrQ(NomeCliente) & "," & Data_SqlQ(Date.Today) & "," & Ora_SqlG(TimeOfDay) & "," & CChrQ(DesTipoCli) & "," & Num_SqlQ(nTerm) & "," & CChrQ(SedeDiIngresso) & ")"
                                                    RunCommandFromSQL(SQL, 30)
                                                Else
                                                    ''BUFFER TERMINALI
                                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                        Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                                    End If
                                                    StopFlag = 1
                                                    ModUscita = "INGRESSO NON CONSENTITO"
                                                End If
                                            Else
                                                ''BUFFER TERMINALI
                                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                    Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                                End If
                                                StopFlag = 1
                                                ModUscita = "INGRESSO NON CONSENTITO"
                                            End If
                                        End If
                                    Else
                                        ' Today's last row already has an exit time, so the scan
                                        ' starts a new stay with another entry row and then runs
                                        ' the same pass check.
                                        ModUscita = "ENTRATA PERSONALE INTERNO"
                                        SQL = "INSERT INTO Gestione_Personale(Codice,Tipologia,Data_EntrataUscita,Ora_EntrataUscita,IndTerminale_E) "
                                        SQL = SQL & "VALUES (" & CChrQ(pCodCons) & "," & TipoCli & "," & Data_SqlQ(Today) & "," & Ora_SqlG(TimeOfDay) & "," & nTerm & ")"
                                        RunCommandFromSQL(SQL, 30)

                                        'PER TERMINALI OCR, RFID E BRT STAMPA IL MESSAGGIO DI BENVENUTO
                                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                            'BUFFER TERMINALI
                                            Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "ENTRATA|REGISTRATA", 2, Nothing, 0, 0)
                                        End If

                                        If PrimaEntrata <> 0 Then
                                            Consentire = True
                                            SQL = "SELECT Dettaglio_Terminali.Indirizzo "
                                            SQL = SQL & " FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID "
                                            SQL = SQL & " WHERE Biglietti_Terminali.Codice_Biglietto=" & CChrQ(Codice)
                                            rs = GetReaderFromSQL(SQL, 30)
                                            If rs.HasRows Then
                                                Consentire = False
                                                Do While rs.Read And Not Consentire
                                                    If nTerm = rs("Indirizzo") Then
                                                        Consentire = True
                                                    End If
                                                Loop
                                            End If
                                            rs.Close()

                                            If Consentire Then
                                                ''BUFFER TERMINALI
                                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                    Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "OK|ABILITATO", 2, Nothing, 0, 0)
                                                End If
                                                If SegnaleVai Then
                                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                                End If
                                                Select Case Left(Codice, 2)
                                                    Case "CO"
                                                        DesTipoCli = "VENDITORE"
                                                    Case "IS"
                                                        DesTipoCli = "ISTRUTTORE"
                                                    Case "ME"
                                                        DesTipoCli = "MEDICO"
                                                    Case "FI"
                                                        DesTipoCli = "FISIOTERAPISTA"
                                                    Case "OP"
                                                        DesTipoCli = "OPERATORE"
                                                    Case "ET"
                                                        DesTipoCli = "ESTETISTA"
                                                End Select
                                                SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) "
                                                SQL = SQL & " VALUES (" & CChrQ(Codice) & "," & CChrQ(CognomeCliente) & "," & CChrQ(NomeCliente) & "," & Data_SqlQ(Date.Today) & "," & Ora_SqlG(TimeOfDay) & "," & CChrQ(DesTipoCli) & "," & Num_SqlQ(nTerm) & "," & CChrQ(SedeDiIngresso) & ")"
                                                RunCommandFromSQL(SQL, 30)
                                            Else
                                                ''BUFFER TERMINALI
                                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                    Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                                End If
                                                StopFlag = 1
                                                ModUscita = "INGRESSO NON CONSENTITO"
                                            End If
                                        Else
                                            ''BUFFER TERMINALI
                                            If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                                Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                            End If
                                            StopFlag = 1
                                            ModUscita = "INGRESSO NON CONSENTITO"
                                        End If
                                    End If
                                End If
                            Else
                                'PER TERMINALI OCR, RFID E BRT STAMPA IL MESSAGGIO DI BENVENUTO
                                If PrimaEntrata <> 0 Then
                                    ' Without attendance tracking, the same ticket-to-terminal
                                    ' rule decides the pass, and nothing is written to
                                    ' Gestione_Personale.
                                    Consentire = True
                                    SQL = "SELECT Dettaglio_Terminali.Indirizzo "
                                    SQL = SQL & " FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID "
                                    SQL = SQL & " WHERE Biglietti_Terminali.Codice_Biglietto=" & CChrQ(Codice)
                                    rs = GetReaderFromSQL(SQL, 30)
                                    If rs.HasRows Then
                                        Consentire = False
                                        Do While rs.Read And Not Consentire
                                            If nTerm = rs("Indirizzo") Then
                                                Consentire = True
                                            End If
                                        Loop
                                    End If
                                    rs.Close()

                                    If Consentire Then
                                        ''BUFFER TERMINALI
                                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                            Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "OK|ABILITATO", 2, Nothing, 0, 0)
                                        End If
                                        If SegnaleVai Then
                                            Ritorno = Attiva_Rele(1, TipoTerminale)
                                        End If
                                        Select Case Left(Codice, 2)
                                            Case "CO"
                                                DesTipoCli = "VENDITORE"
                                            Case "IS"
                                                DesTipoCli = "ISTRUTTORE"
                                            Case "ME"
                                                DesTipoCli = "MEDICO"
                                            Case "FI"
                                                DesTipoCli = "FISIOTERAPISTA"
                                            Case "OP"
                                                DesTipoCli = "OPERATORE"
                                            Case "ET"
                                                DesTipoCli = "ESTETISTA"
                                        End Select
                                        SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) "
                                        SQL = SQL & " VALUES (" & CChrQ(Codice) & "," & CChrQ(CognomeCliente) & "," & CChrQ(NomeCliente) & "," & Data_SqlQ(Date.Today) & "," & Ora_SqlG(TimeOfDay) & "," & CChrQ(DesTipoCli) & "," & Num_SqlQ(nTerm) & "," & CChrQ(SedeDiIngresso) & ")"
                                        RunCommandFromSQL(SQL, 30)
                                    Else
                                        ''BUFFER TERMINALI
                                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                            Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                        End If
                                        StopFlag = 1
                                        ModUscita = "INGRESSO NON CONSENTITO"
                                    End If
                                Else
                                    ''BUFFER TERMINALI
                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                        Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                    End If
                                    StopFlag = 1
                                    ModUscita = "INGRESSO NON CONSENTITO"
                                End If
                            End If

                            ' ContinuaAccesso True makes the display step write the
                            ' Stato_Terminali timing row. The jump skips every client check and
                            ' lands on LabelVisualizza.
                            ContinuaAccesso = True
                            GoTo LabelVisualizza
                        Else
                            ' A staff scan with nTerm zero is discarded here: Codice is cleared
                            ' and the function returns before any display.
                            Codice = ""
                        End If
                        ' This exit is reached only from the Else branch above, because the staff
                        ' branch always jumps to LabelVisualizza first.
                        Exit Function
                End Select

                '------------------------------------------------------------------------------------------
                'VERIFICA ESISTENZA CLIENTE
                '------------------------------------------------------------------------------------------
                ConsentiIngresso = False
                ' These flags are declared outside this method, so they are reset here to keep a
                ' previous call's verdict from leaking into this client's check.
                FuoriOrario = False
                EntrataFuoriOrario = False
                IngressiScaduti = False
                ClienteIll = False
                ClienteSosp = False
                EntrataSospesa = False
                VerificaNotifica = False
                VerificaBloccante = False


                'VERIFICA PARAMETRI PER LA FASCIA ORARIA
                Attendere = Impostazioni(16)
                ' Attendere, from Impostazioni(16), chooses what happens on a refusal in the
                ' Select near the end. An empty setting falls back to case 1, which signals stop
                ' and skips the terminal timing row.
                If Nullo_Vuoto(Attendere) Then Attendere = 1
                ' DataOggi_Orario is the registration moment shifted by Impostazioni(37) minutes
                ' through DateAddBW with the "n" interval. It is passed to the opening-hour checks
                ' for structures, courses and services.
                DataOggi_Orario = DateAddBW("n", Impostazioni(37), DataOra_Registrazione)
                ' With Monday as the first day, Weekday returns 1 for Monday up to 7 for Sunday.
                ' These are the DDSettimana values looked up in Giorni_DD_Fasce_Abbonamenti, where
                ' 8 is used for holidays.
                Temp_GioSett = Weekday(Date.Today, FirstDayOfWeek.Monday)
                ' A true Temp_Festivo marks every subscription out of hours in the validity loop
                ' further down.
                Temp_Festivo = Giorno_Festivo(0, Date.Today, Nothing, Nothing)
                '------------------------------------------------------------------------------------------

                UltimaData_Presenza = Nothing
                ModAccesso = Nothing
                rNumGiorDD = Nothing
                rIDIntervallo = Nothing
                'CODICE ABBONAMENTO
                SQL = "SELECT TOP 1 Data_Presenza, Ora_Presenza "
                SQL = SQL & " FROM Presenze "
                SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(Codice)
                SQL = SQL & " ORDER BY Data_Presenza DESC"
                ' The newest presence by date is shown as the last visit, with ModAccesso taking
                ' its Ora_Presenza; with no presence both stay Nothing.
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read
                        UltimaData_Presenza = rs("Data_Presenza")
                        ModAccesso = rs("Ora_Presenza")
                    Loop
                End If
                rs.Close()

                ' For a code missing from Anagrafica_Clienti every field stays Nothing. The work
                ' tables then receive no rows, IngressiScaduti becomes True, and the refusal
                ' branch is taken unless a money card covers the entrance.
                SQL = "SELECT Cognome, Nome, Indirizzo, Stato, Foto, Codice_Consulente, Data_Registrazione, Fido_Cliente, Controlli_Cliente, Note_Accessi "
                SQL = SQL & " FROM Anagrafica_Clienti "
                SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(Codice)
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read
                        CognomeCliente = rs("Cognome")
                        NomeCliente = rs("Nome")
                        SubSede = rs("Indirizzo")
                        StatoCliente = rs("Stato")
                        NomeFoto = rs("Foto")
                        CodConsulente = rs("Codice_Consulente")
                        DataRegistrazione = rs("Data_Registrazione")
                        ' MonitorFid (Fido_Cliente) is the credit limit used in the irregularity
                        ' test below. CtrlGlo (Controlli_Cliente) selects the override applied
                        ' after the entrance-choice rule, and NoteCliente may replace the refusal
                        ' text.
                        MonitorFid = rs("Fido_Cliente")
                        CtrlGlo = rs("Controlli_Cliente")
                        NoteCliente = rs("Note_Accessi")
                    Loop
                End If
                rs.Close()

                'VERIFICA PRESENZA CLIENTE TRAMITE IL QUERY
                If DExistsQ("*", "Q_ClientiFuturi", "Codice_Cliente=" & CChrQ(Codice)) > 0 Then
                    ' NumCliFuturi is passed to every Salva_Presenza call; it is 1 when the client
                    ' appears in Q_ClientiFuturi.
                    NumCliFuturi = 1
                Else
                    NumCliFuturi = 0
                End If

                'INIZIALIZZAZIONE TABELLE TEMPORANEE SQL PER PRESENZE - ABBONAMENTI/STRUTTURE
                SQL = "DELETE FROM wTmp_Presenze_Strutture"
                ' Both work tables are emptied without a client filter. Most later statements
                ' filter on flags rather than on Codice_Cliente, so each of them relies on this
                ' clearing having run first.
                RunCommandFromSQL(SQL, 30)
                SQL = "DELETE FROM wTmp_OrarioUscita"
                RunCommandFromSQL(SQL, 30)

                'PRENDE I DATI RELATIVI ALLE SINGOLE STRUTTURE ASSOCIATE ALL'ABBONAMENTO
                'ABBONAMENTI IN STRUTTURE O SENZA STRUTTURA
                SQL = "INSERT INTO wTmp_Presenze_Strutture_SQL (Codice_Abbonamento,Codice_Cliente,Codice_Iscrizione,Codice_Struttura,Tipologia,Sedute,Sedute_Fatte,Pagato,Conferma,Data_Scadenza,Scaduta,Data_Fine,Origine,Prog_Riga,Giornaliero,ID_Iscrizione,GiornalieroT,Tempo_Permanenza) "
                SQL = SQL & " SELECT Iscrizioni_Strutture.Codice_Abbonamento,Iscrizioni_Strutture.Codice_Cliente,Iscrizioni_Strutture.Codice_Iscrizione,Iscrizioni_Strutture.Codice_Struttura,Iscrizioni_Strutture.Tipologia,Iscrizioni_Strutture.Sedute,Iscrizioni_Strutture.SeduteFatte,1,1,Iscrizioni_Strutture.Data_Scadenza,Iscrizioni_Strutture.Scaduta,Data_Fine,'Abbonamento',Iscrizioni_Strutture.Prog_Riga,Iscrizioni_Strutture.Giornaliero,Iscrizioni_Strutture.ID, Anagrafica_Abbonamenti.Giornaliero, Anagrafica_Abbonamenti.Tempo_Permanenza "
                SQL = SQL & " FROM Iscrizioni_Strutture INNER JOIN Anagrafica_Abbonamenti ON Iscrizioni_Strutture.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento "
                SQL = SQL & " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Codice) & " AND Iscrizioni_Strutture.Data_Inizio<=" & Data_SqlQ(Date.Today)
                SQL = SQL & " AND Iscrizioni_Strutture.Chiusa=0 AND Iscrizioni_Strutture.Scaduta=0 "
                SQL = SQL & " AND Iscrizioni_Strutture.Codice_Struttura IN "
                ' With Impostazioni(100) set, only entry-enabled structures, courses and services
                ' that belong to that center or to no center qualify. Without it, every
                ' entry-enabled structure and every course and service qualifies. The same filter
                ' is repeated for additions below.
                If Not Nullo_Vuoto(Impostazioni(100)) Then
                    SQL = SQL & " (SELECT Codice_Struttura FROM Anagrafica_Strutture WHERE Abilita_Ingresso<>0 AND (Codice_Centro Is Null OR Codice_Centro=" & CChrQ(Impostazioni(100)) & ") UNION ALL "
                    SQL = SQL & "SELECT Codice_Corso FROM Anagrafica_Corsi WHERE (Codice_Centro Is Null OR Codice_Centro=" & CChrQ(Impostazioni(100)) & ") UNION ALL "
                    SQL = SQL & "SELECT Codice_Servizio FROM Anagrafica_Servizi WHERE (Codice_Centro Is Null OR Codice_Centro=" & CChrQ(Impostazioni(100)) & "))"
                Else
                    SQL = SQL & " (SELECT Codice_Struttura FROM Anagrafica_Strutture WHERE Abilita_Ingresso<>0 " & _
                                " UNION ALL" & _
                                " SELECT Codice_Corso FROM Anagrafica_Corsi " & _
                                " UNION ALL" & _
                                " SELECT Codice_Servizio FROM Anagrafica_Servizi)"
                End If
                RunCommandFromSQL(SQL, 30)

                'PRENOTAZIONI CHON AGGIUNTA
                SQL = "INSERT INTO wTmp_Presenze_Strutture_SQL (ID_Prenotazione,Codice_Cliente,Codice_Struttura,Tipologia,Sedute,Sedute_Fatte,Pagato,Conferma,Data_Scadenza,Scaduta,Data_Fine,Origine,Pren_DaOre,Pren_AOre,Singola,Prog_Riga,Giornaliero,Codice_Pacchetto,Codice_PacchettoM,Data_Inizio,Pass,ID_Pacchetto, Tipo_Pren) "
                SQL = SQL & " SELECT Gestione_Aggiunte.ID,Gestione_Aggiunte.Codice_Cliente,Gestione_Aggiunte.Codice_Struttura,Gestione_Aggiunte.Tipologia,Gestione_Aggiunte.Sedute,Gestione_Aggiunte.SeduteFatte,1 AS E0,1 AS E1,Gestione_Aggiunte.Data_Scadenza,Gestione_Aggiunte.Scaduta,Gestione_Aggiunte.Data_Fine,'Aggiunta' AS E2,Gestione_Aggiunte.Pren_DaOre,Gestione_Aggiunte.Pren_AOre,(Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi) AS Singola, Gestione_Aggiunte.Prog_Riga, Gestione_Aggiunte.Giornaliero,Gestione_Aggiunte.Codice_Pacchetto,Gestione_Aggiunte.Codice_PacchettoM,Gestione_Aggiunte.Data_Inizio,1,Gestione_Aggiunte.ID_Pacchetto, CASE WHEN Singola<>0 THEN 1 WHEN Singola_Corsi<>0 THEN 2 WHEN Singola_Servizi<>0 THEN 3 ELSE 0 END " & _
                " FROM Gestione_Aggiunte " & _
                " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Codice) & " AND Gestione_Aggiunte.Data_Inizio<=" & Data_SqlQ(Date.Today) & _
                " AND Gestione_Aggiunte.Scaduta=0 " & _
                " AND Gestione_Aggiunte.Codice_Struttura IN "
                If Not Nullo_Vuoto(Impostazioni(100)) Then
                    SQL = SQL & " (SELECT Codice_Struttura FROM Anagrafica_Strutture WHERE Abilita_Ingresso<>0 AND (Codice_Centro Is Null OR Codice_Centro=" & CChrQ(Impostazioni(100)) & ") UNION ALL "
                    SQL = SQL & "SELECT Codice_Corso FROM Anagrafica_Corsi WHERE (Codice_Centro Is Null OR Codice_Centro=" & CChrQ(Impostazioni(100)) & ") UNION ALL "
                    SQL = SQL & "SELECT Codice_Servizio FROM Anagrafica_Servizi WHERE (Codice_Centro Is Null OR Codice_Centro=" & CChrQ(Impostazioni(100)) & "))"
                Else
                    SQL = SQL & " (SELECT Codice_Struttura FROM Anagrafica_Strutture WHERE Abilita_Ingresso<>0 " & _
                                " UNION ALL" & _
                                " SELECT Codice_Corso FROM Anagrafica_Corsi " & _
                                " UNION ALL" & _
                                " SELECT Codice_Servizio FROM Anagrafica_Servizi)"
                End If
                RunCommandFromSQL(SQL, 30)

                'VERIFICA GYMASS
                If Not Nullo_Vuoto(Impostazioni(234)) And Not Nullo_Vuoto(Impostazioni(235)) Then
                    ' The Gympass step runs only when Impostazioni(234) and (235) are both filled
                    ' and the client has an ID_Gympass. It copies the Gympass flag and gym ID from
                    ' the product behind each row: for 'Abbonamento' rows through the
                    ' subscription, and for additions through the booking table that matches
                    ' Tipo_Pren.
                    IDGymass = DLookupQ("ID_Gympass", "Anagrafica_Clienti", "Codice_Cliente=" & CChrQ(Codice), Nothing)
                    If Not Nullo_Vuoto(IDGymass) Then
                        'IMPOSTAZIONE PER ACCEDERE ALLE STRUTTURE SU GYMASS
                        ClientIDG = Impostazioni(234)
                        AccessTokenG = Impostazioni(235)
                        IDENTIFIEDP = Impostazioni(236)

                        'PRESENZE DA ABBONAMENTI
                        SQL = "UPDATE wTmp_Presenze_Strutture " & _
                              " SET wTmp_Presenze_Strutture.Gympass=Anagrafica_Abbonamenti.Gympass, wTmp_Presenze_Strutture.IDGym_Gympass=Anagrafica_Abbonamenti.IDGym_Gympass " & _
                              " FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Abbonamenti On wTmp_Presenze_Strutture.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                              " WHERE wTmp_Presenze_Strutture.Origine='Abbonamento'"
                        RunCommandFromSQL(SQL, 30)
                        'PRESENZE DAL CORSO AGGIUNTO TRAMITE PRENOTAZIONI
                        SQL = "UPDATE wTmp_Presenze_Strutture " & _
                              " SET wTmp_Presenze_Strutture.Gympass=Anagrafica_Abbonamenti.Gympass, wTmp_Presenze_Strutture.IDGym_Gympass=Anagrafica_Abbonamenti.IDGym_Gympass " & _
                              " FROM wTmp_Presenze_Strutture INNER JOIN Booking_Clienti On wTmp_Presenze_Strutture.Singola=Booking_Clienti.ID_PivotPrenotazione" & _
                              " INNER JOIN Anagrafica_Abbonamenti On Booking_Clienti.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                              " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND wTmp_Presenze_Strutture.Tipologia In (1,2,3) AND wTmp_Presenze_Strutture.Tipo_Pren=1"
                        RunCommandFromSQL(SQL, 30)

                        'PRESENZE DAL CORSO AGGIUNTO TRAMITE PRENOTAZIONE CORSI
                        SQL = "UPDATE wTmp_Presenze_Strutture " & _
                              " SET wTmp_Presenze_Strutture.Gympass=Anagrafica_Abbonamenti.Gympass, wTmp_Presenze_Strutture.IDGym_Gympass=Anagrafica_Abbonamenti.IDGym_Gympass " & _
                              " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Prenotazioni_Corsi On wTmp_Presenze_Strutture.Singola=Gestione_Prenotazioni_Corsi.ID" & _
                              " INNER JOIN Anagrafica_Abbonamenti On Gestione_Prenotazioni_Corsi.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                              " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND wTmp_Presenze_Strutture.Tipologia=2 AND wTmp_Presenze_Strutture.Tipo_Pren=2"
                        RunCommandFromSQL(SQL, 30)
                        'PRESENZE DAL CORSO AGGIUNTO TRAMITE PRENOTAZIONE SERVIZI
                        SQL = "UPDATE wTmp_Presenze_Strutture " & _
                              " SET wTmp_Presenze_Strutture.Gympass=Anagrafica_Abbonamenti.Gympass, wTmp_Presenze_Strutture.IDGym_Gympass=Anagrafica_Abbonamenti.IDGym_Gympass " & _
                              " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Prenotazioni_Servizi On wTmp_Presenze_Strutture.Singola=Gestione_Prenotazioni_Servizi.ID" & _
                              " INNER JOIN Anagrafica_Abbonamenti On Gestione_Prenotazioni_Servizi.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                              " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND wTmp_Presenze_Strutture.Tipologia=3 AND wTmp_Presenze_Strutture.Tipo_Pren=3"
                        RunCommandFromSQL(SQL, 30)

                        If DExistsQ("*", "wTmp_Presenze_Strutture", "Gympass<>0") > 0 Then
                            Dim IDGym_Gympass As Object

                            ' A gym ID found on a flagged row replaces the default IDENTIFIEDP
                            ' taken from Impostazioni(236).
                            IDGym_Gympass = DLookupQ("IDGym_Gympass", "wTmp_Presenze_Strutture", "Gympass<>0 AND Not IDGym_Gympass Is Null AND IDGym_Gympass<>''", Nothing)

                            If Not Nullo_Vuoto(IDGym_Gympass) Then
                                IDENTIFIEDP = IDGym_Gympass
                            End If

                            If Not Nullo_Vuoto(IDENTIFIEDP) Then
                                Ritorno = Gestione_Gympass(Codice, ClientIDG, AccessTokenG, IDENTIFIEDP, IDGymass)
                                ' When Gestione_Gympass returns zero or less, all Gympass rows are
                                ' removed so they cannot confirm the entrance; the other rows are
                                ' kept.
                                If Ritorno <= 0 Then
                                    SQL = "DELETE FROM wTmp_Presenze_Strutture " & _
                                      " WHERE Gympass<>0"
                                    RunCommandFromSQL(SQL, 30)
                                End If
                            End If
                        End If
                    End If
                End If


                'CONFERME DALLE SINGOLE SEDUTE ASSOCIATE ALL'ABBONAMENTO (SOLO PER STRUTTURE GRATIS)
                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                      " SET wTmp_Presenze_Strutture.Origine='Abbonamento', wTmp_Presenze_Strutture.Codice_Abbonamento=Iscrizioni_Strutture.Codice_Abbonamento, wTmp_Presenze_Strutture.Codice_Iscrizione=Clienti_Recuperi_Corsi.Codice_Iscrizione, wTmp_Presenze_Strutture.ID_Iscrizione=Iscrizioni_Strutture.ID, wTmp_Presenze_Strutture.Prog_Riga=Iscrizioni_Strutture.Prog_Riga, wTmp_Presenze_Strutture.ID_Pacchetto=0, wTmp_Presenze_Strutture.ID_Prenotazione=0 " & _
                      " FROM wTmp_Presenze_Strutture, Clienti_Recuperi_Corsi, Iscrizioni_Strutture " & _
                      " WHERE wTmp_Presenze_Strutture.Codice_Cliente=Clienti_Recuperi_Corsi.Codice_Cliente AND wTmp_Presenze_Strutture.ID_Prenotazione=Clienti_Recuperi_Corsi.ID_Aggiunta2 AND Clienti_Recuperi_Corsi.ID_Iscrizione=Iscrizioni_Strutture.ID " & _
                      " AND Clienti_Recuperi_Corsi.ID_Iscrizione>0 AND wTmp_Presenze_Strutture.NoVerifica=0 AND wTmp_Presenze_Strutture.Terminale=0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Ingresso_Scalato=0 " & _
                      " AND Clienti_Recuperi_Corsi.Data_Inizio<=" & Data_SqlQ(Date.Today) & " AND Clienti_Recuperi_Corsi.Data_Fine>=" & Data_SqlQ(Date.Today)
                ' Recovery sessions in Clienti_Recuperi_Corsi that are active today are linked
                ' through ID_Aggiunta2. This statement re-points the matching addition row to the
                ' subscription given by ID_Iscrizione, and the next one re-points it to the
                ' addition given by ID_Aggiunta. Because both run before the Terminale, Esterna
                ' and NoVerifica markings below, those filters here see the values the rows were
                ' inserted with.
                RunCommandFromSQL(SQL, 30)
                'CONFERME DALLE SINGOLE SEDUTE ASSOCIATE ALL'AGGIUNTA (SOLO PER STRUTTURE GRATIS)
                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                      " SET wTmp_Presenze_Strutture.Origine='Aggiunta', wTmp_Presenze_Strutture.ID_Pacchetto=Gestione_Aggiunte.ID_Pacchetto, wTmp_Presenze_Strutture.ID_Prenotazione=Clienti_Recuperi_Corsi.ID_Aggiunta, wTmp_Presenze_Strutture.Prog_Riga=Gestione_Aggiunte.Prog_Riga, wTmp_Presenze_Strutture.Codice_Abbonamento=Null, wTmp_Presenze_Strutture.Codice_Iscrizione=Null, wTmp_Presenze_Strutture.ID_Iscrizione=0 " & _
                      " FROM wTmp_Presenze_Strutture, Clienti_Recuperi_Corsi, Gestione_Aggiunte " & _
                      " WHERE wTmp_Presenze_Strutture.Codice_Cliente=Clienti_Recuperi_Corsi.Codice_Cliente AND wTmp_Presenze_Strutture.ID_Prenotazione=Clienti_Recuperi_Corsi.ID_Aggiunta2 AND Clienti_Recuperi_Corsi.ID_Aggiunta=Gestione_Aggiunte.ID " & _
                      " AND Clienti_Recuperi_Corsi.ID_Aggiunta>0 AND wTmp_Presenze_Strutture.NoVerifica=0 AND wTmp_Presenze_Strutture.Terminale=0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Ingresso_Scalato=0 " & _
                      " AND Clienti_Recuperi_Corsi.Data_Inizio<=" & Data_SqlQ(Date.Today) & " AND Clienti_Recuperi_Corsi.Data_Fine>=" & Data_SqlQ(Date.Today)
                RunCommandFromSQL(SQL, 30)

                'AGGIORNO I DATI PER I PACCHETTI MULTIPLI
                SQL = "UPDATE wTmp_Presenze_Strutture "
                ' Rows from a multi-package take the Giornaliero and Tempo_Permanenza of that
                ' package, which the additions insert does not fill.
                SQL = SQL & "SET wTmp_Presenze_Strutture.GiornalieroT=Anagrafica_Pacchetti_Multipli.Giornaliero, wTmp_Presenze_Strutture.Tempo_Permanenza=Anagrafica_Pacchetti_Multipli.Tempo_Permanenza "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Pacchetti_Multipli "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM AND Not wTmp_Presenze_Strutture.Codice_PacchettoM Is Null"
                RunCommandFromSQL(SQL, 30)

                '-------------------------------------------------------------------------------------

                'ASSOCIA IL PDR AL TERMINALE IN IGRESSO PER LA STRUTTURA
                SQL = "UPDATE wTmp_Presenze_Strutture "
                ' Terminale=-1 marks rows whose activity has at least one terminal in
                ' Dettaglio_Terminali, not necessarily the scanning one. Structures match on their
                ' own code, courses through Orario_Istruttori_Corsi and services through
                ' Orario_Servizi. A marked row is exempt from the single-booking rule and is left
                ' out of ContaEntrateSede.
                SQL = SQL & "SET wTmp_Presenze_Strutture.Terminale=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Dettaglio_Terminali "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura AND wTmp_Presenze_Strutture.Tipologia=1"
                RunCommandFromSQL(SQL, 30)
                'ASSOCIA IL PDR AL TERMINALE IN IGRESSO PER LA STRUTTURE ASSOCIATA AL TERMINALE
                SQL = "UPDATE wTmp_Presenze_Strutture SET wTmp_Presenze_Strutture.Terminale=-1" & _
                      " FROM wTmp_Presenze_Strutture WHERE wTmp_Presenze_Strutture.Codice_Struttura IN" & _
                      " (SELECT DISTINCT Codice_Struttura_Associata FROM Strutture_Associate INNER JOIN Dettaglio_Terminali ON Strutture_Associate.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura)" & _
                      " AND wTmp_Presenze_Strutture.Tipologia=1"
                ' Strutture_Associate extends the marking to structures listed as associated with
                ' a structure that has a terminal.
                RunCommandFromSQL(SQL, 30)

                'ASSOCIA IL PDR AL TERMINALE IN IGRESSO PER LA SUBSTRUTTURE ASSOCIATA AL TERMINALE
                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                      " SET wTmp_Presenze_Strutture.Terminale=-1 " & _
                      " FROM wTmp_Presenze_Strutture, Dettaglio_Terminali_Sub, Anagrafica_SubStrutture " & _
                      " WHERE Dettaglio_Terminali_Sub.Cd_SubStruttura = Anagrafica_SubStrutture.Cd_SubStruttura" & _
                      " AND wTmp_Presenze_Strutture.Codice_Struttura = Anagrafica_SubStrutture.Codice_Struttura" & _
                      " AND wTmp_Presenze_Strutture.Tipologia=1 "
                ' A structure with a substructure listed in Dettaglio_Terminali_Sub is marked the
                ' same way; only Tipologia 1 rows are affected.
                RunCommandFromSQL(SQL, 30)


                'ASSOCIA IL PDR AL TERMINALE IN IGRESSO PER IL CORSO (ORIGINE ABBONAMENTO)
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.Terminale=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Orario_Istruttori_Corsi, Dettaglio_Terminali "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Orario_Istruttori_Corsi.Codice_Corso AND Orario_Istruttori_Corsi.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura AND wTmp_Presenze_Strutture.Tipologia=2"
                ' For courses the link to a terminal goes through the structure where
                ' Orario_Istruttori_Corsi schedules the course, here directly and in the next
                ' statement through associated structures.
                RunCommandFromSQL(SQL, 30)

                'ASSOCIA IL PDR AL TERMINALE IN IGRESSO PER IL CORSO (ORIGINE ABBONAMENTO) ASSOCIATO AL TERMINALE
                SQL = "UPDATE wTmp_Presenze_Strutture SET wTmp_Presenze_Strutture.Terminale=-1" & _
                      " FROM wTmp_Presenze_Strutture, Orario_Istruttori_Corsi WHERE wTmp_Presenze_Strutture.Codice_Struttura=Orario_Istruttori_Corsi.Codice_Corso AND Orario_Istruttori_Corsi.Codice_Struttura IN" & _
                      " (SELECT DISTINCT Codice_Struttura_Associata FROM Strutture_Associate INNER JOIN Dettaglio_Terminali ON Strutture_Associate.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura)" & _
                      " AND wTmp_Presenze_Strutture.Tipologia=2"
                RunCommandFromSQL(SQL, 30)

                'ASSOCIA IL PDR AL TERMINALE IN IGRESSO PER IL SERVIZIO
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.Terminale=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Orario_Servizi, Dettaglio_Terminali "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Orario_Servizi.Codice_Servizio AND Orario_Servizi.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura AND wTmp_Presenze_Strutture.Tipologia=3"
                ' Services follow the same pattern through Orario_Servizi, first directly and then
                ' through associated structures.
                RunCommandFromSQL(SQL, 30)

                'ASSOCIA IL PDR AL TERMINALE IN IGRESSO PER IL SERVIZIO ASSOCIATO AL TERMINALE
                SQL = "UPDATE wTmp_Presenze_Strutture SET wTmp_Presenze_Strutture.Terminale=-1" & _
                      " FROM wTmp_Presenze_Strutture, Orario_Servizi WHERE wTmp_Presenze_Strutture.Codice_Struttura=Orario_Servizi.Codice_Servizio AND Orario_Servizi.Codice_Struttura IN" & _
                      " (SELECT DISTINCT Codice_Struttura_Associata FROM Strutture_Associate INNER JOIN Dettaglio_Terminali ON Strutture_Associate.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura)" & _
                      " AND wTmp_Presenze_Strutture.Tipologia=3"
                RunCommandFromSQL(SQL, 30)
                '------------------------------------------------------------------------------------------------------

                'VERIFICA SE LA STRUTTURA E' ESTERNA CONFERMANDO IL PASSAGGIO
                SQL = "UPDATE wTmp_Presenze_Strutture "
                ' Rows marked Esterna=1 drop out of every later check filtered on Esterna=0,
                ' including the expired test, the suspension scan and the entrance counts.
                SQL = SQL & "SET wTmp_Presenze_Strutture.Esterna=1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Strutture "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura AND Anagrafica_Strutture.Esterna=-1"
                RunCommandFromSQL(SQL, 30)

                'VERIFICA SE IL CORSO E' IN UNA STRUTTURA ESTERNA CONFERMANDO IL PASSAGGIO
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.Esterna=1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Orario_Istruttori_Corsi, Dettaglio_Terminali, Anagrafica_Strutture "
                SQL = SQL & "WHERE Dettaglio_Terminali.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura" & _
                              " AND Orario_Istruttori_Corsi.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura" & _
                              " AND wTmp_Presenze_Strutture.Codice_Struttura=Orario_Istruttori_Corsi.Codice_Corso" & _
                              " AND wTmp_Presenze_Strutture.Tipologia=2 AND Anagrafica_Strutture.Esterna=-1"
                ' A course counts as external when its scheduled structure both has a terminal and
                ' is flagged external in Anagrafica_Strutture.
                RunCommandFromSQL(SQL, 30)

                'VERIFICA SE IL SERVIZIO E' ESTERNO CONFERMANDO IL PASSAGGIO
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.Esterna=1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Orario_Servizi, Dettaglio_Terminali, Anagrafica_Strutture "
                SQL = SQL & "WHERE Dettaglio_Terminali.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura" & _
                          " AND Orario_Servizi.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura" & _
                          " AND wTmp_Presenze_Strutture.Codice_Struttura=Orario_Servizi.Codice_Servizio AND wTmp_Presenze_Strutture.Tipologia=3" & _
                          " AND Anagrafica_Strutture.Esterna=-1"
                RunCommandFromSQL(SQL, 30)

                'VERIFICA SE LA STRUTTURA RICHIEDA L'ASSENZA DELLA VERIFICA INGRESSO CONFERMANDO IL CODICE
                SQL = "UPDATE wTmp_Presenze_Strutture "
                ' NoVerifica=-1 keeps the row out of ContaRighe and ContaEntrateSede, so such
                ' activities never force a choice between entrances.
                SQL = SQL & "SET wTmp_Presenze_Strutture.NoVerifica=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Strutture "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura AND Anagrafica_Strutture.NoVerifica_Ingresso<>0"
                RunCommandFromSQL(SQL, 30)
                'VERIFICA SE IL CORSO RICHIEDE L'ASSENZA DELLA VERIFICA INGRESSO CONFERMANDO IL CODICE
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.NoVerifica=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Corsi "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso AND Anagrafica_Corsi.NoVerifica_Ingresso<>0"
                RunCommandFromSQL(SQL, 30)
                'VERIFICA SE IL SERVIZIO RICHIEDE L'ASSENZA DELLA VERIFICA INGRESSO CONFERMANDO IL CODICE
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.NoVerifica=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Servizi "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio AND Anagrafica_Servizi.NoVerifica_Ingresso<>0"
                RunCommandFromSQL(SQL, 30)

                'VERIFICA SE LA STRUTTURA RICHIEDA L'ACCOMPAGNATORE CONFERMANDO IL CODICE
                SQL = "UPDATE wTmp_Presenze_Strutture "
                ' Con_Accompagnatore is set here for structures, courses and services; nothing
                ' else in this method reads it.
                SQL = SQL & "SET wTmp_Presenze_Strutture.Con_Accompagnatore=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Strutture "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura AND Anagrafica_Strutture.Con_Accompagnatore<>0"
                RunCommandFromSQL(SQL, 30)
                'VERIFICA SE IL CORSO RICHIEDE L'ACCOMPAGNATORE CONFERMANDO IL CODICE
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.Con_Accompagnatore=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Corsi "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso AND Anagrafica_Corsi.Con_Accompagnatore<>0"
                RunCommandFromSQL(SQL, 30)
                'VERIFICA SE IL SERVIZIO RICHIEDE L'ACCOMPAGNATORE CONFERMANDO IL CODICE
                SQL = "UPDATE wTmp_Presenze_Strutture "
                SQL = SQL & "SET wTmp_Presenze_Strutture.Con_Accompagnatore=-1 "
                SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Servizi "
                SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio AND Anagrafica_Servizi.Con_Accompagnatore<>0"
                RunCommandFromSQL(SQL, 30)

                'VERIFICA SE LE COMPONENTI DELLE ATTIVITA 3in1 SI TROVANO IN STRUTTURE ESTERNE CONFERMANDO IL PASSAGGIO
                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                      " SET wTmp_Presenze_Strutture.Esterna=1 " & _
                      " WHERE wTmp_Presenze_Strutture.Tipologia=3" & _
                      " AND wTmp_Presenze_Strutture.Codice_Struttura IN " & _
                      " (SELECT Gestione_Prenotazioni.Codice2 " & _
                      " FROM Gestione_Prenotazioni INNER JOIN Anagrafica_SubStrutture ON Gestione_Prenotazioni.Cd_SubStruttura = Anagrafica_SubStrutture.Cd_SubStruttura" & _
                      " INNER JOIN Anagrafica_Strutture ON Anagrafica_SubStrutture.Codice_Struttura = Anagrafica_Strutture.Codice_Struttura" & _
                      " INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID = Booking_Clienti.ID_PivotPrenotazione " & _
                      " WHERE Anagrafica_Strutture.Esterna <> 0" & _
                      " AND Booking_Clienti.Codice_Cliente=" & CChrQ(Codice) & _
                      " AND Gestione_Prenotazioni.Data_Prenotazione=dbo.Set_Data(GETDATE()))"
                ' For services (Tipologia 3) that are components of the client's bookings for the
                ' day given by dbo.Set_Data(GETDATE()), the booked substructure decides the flags.
                ' This statement sets Esterna when the substructure's structure is external; the
                ' next two set Terminale when it has a terminal or is associated with one.
                RunCommandFromSQL(SQL, 30)

                'AGGIORNA I DATI RELATIVI ALLA VERIFICA TERMINALE PER LE COMPONENTI DI 3in1 AGGIUNTE A PRENOTAZIONI
                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                      " SET wTmp_Presenze_Strutture.Terminale=-1 " & _
                      " WHERE wTmp_Presenze_Strutture.Tipologia=3" & _
                      " AND wTmp_Presenze_Strutture.Codice_Struttura IN " & _
                      " (SELECT Gestione_Prenotazioni.Codice2 " & _
                      " FROM Gestione_Prenotazioni INNER JOIN Anagrafica_SubStrutture ON Gestione_Prenotazioni.Cd_SubStruttura = Anagrafica_SubStrutture.Cd_SubStruttura" & _
                      " INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID = Booking_Clienti.ID_PivotPrenotazione" & _
                      " INNER JOIN Dettaglio_Terminali ON Anagrafica_SubStrutture.Codice_Struttura = Dettaglio_Terminali.Codice_Struttura " & _
                      " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Codice) & _
                      " AND Gestione_Prenotazioni.Data_Prenotazione=dbo.Set_Data(GETDATE()))"
                RunCommandFromSQL(SQL, 30)

                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                      " SET wTmp_Presenze_Strutture.Terminale=-1 " & _
                      " WHERE wTmp_Presenze_Strutture.Tipologia=3" & _
                      " AND wTmp_Presenze_Strutture.Codice_Struttura IN " & _
                      " (SELECT Gestione_Prenotazioni.Codice2 " & _
                      " FROM Gestione_Prenotazioni INNER JOIN Anagrafica_SubStrutture ON Gestione_Prenotazioni.Cd_SubStruttura = Anagrafica_SubStrutture.Cd_SubStruttura" & _
                      " INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID = Booking_Clienti.ID_PivotPrenotazione " & _
                      " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Codice) & _
                      " AND Gestione_Prenotazioni.Data_Prenotazione=dbo.Set_Data(GETDATE()) " & _
                      " AND Anagrafica_SubStrutture.Codice_Struttura IN (SELECT DISTINCT Codice_Struttura_Associata FROM Strutture_Associate INNER JOIN Dettaglio_Terminali ON Strutture_Associate.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura))"
                RunCommandFromSQL(SQL, 30)

                ' UV_CondCtrlGlo joins two condition fragments built outside this method and
                ' serves as the WHERE clause of the irregularity queries below.
                UV_CondCtrlGlo = CondFissaGlo & CondGlo
                ContaAddestratore = 0
                NumIll = 0
                ' EntrateIrr holds one flag per modality from 1 to 22. It is cleared here before
                ' the Giornale scan sets the flags for this client.
                For cont = 1 To 22
                    'INIZIALIZZAZIONE VETTORI
                    EntrateIrr(cont) = 0
                Next cont

                'CONTROLLO ADDESTRATORE MODALITA' 1 = DA SBLOCCARE SUL TERMINALE
                SQL = "SELECT TOP 1 Modalita " & _
                      " FROM Giornale " & _
                      " WHERE " & CondFissaGlo_NoTolleranza & " And Codice_Cliente = " & CChrQ(Codice)
                ' Any Giornale row matching CondFissaGlo_NoTolleranza sets ContaAddestratore. That
                ' value later sets ClienteIll and the LungoDegente display flag.
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    ContaAddestratore = 1
                End If
                rs.Close()

                'CONTROLLA SE SCADUTO PER PAGAMENTO FINITO IL CREDITO
                If MonitorFid > 0 Then
                    ' With a positive credit limit, a row with modality 2, 3, 5, 14, 19, 20 or 21
                    ' already counts as an irregularity.
                    SQL = "SELECT TOP 1 Modalita " & _
                          " FROM Giornale " & _
                          " WHERE " & UV_CondCtrlGlo & " And Modalita In (2,3,5,14,19,20,21) AND Codice_Cliente = " & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        NumIll = 1
                    End If
                    rs.Close()
                    If NumIll = 0 Then
                        ' Otherwise the client is flagged only when the summed Importo_DaPagare of
                        ' modalities 4, 6, 7, 8, 9, 11, 15, 17 and 18 exceeds the limit. Example:
                        ' a limit of 100 and an unpaid total of 120 set NumIll, while 80 does not.
                        SQL = "SELECT Sum(Importo_DaPagare) AS FidoUti " & _
                              " FROM Giornale " & _
                              " WHERE Modalita In (4,6,7,8,9,11,15,17,18) AND Codice_Cliente = " & CChrQ(Codice)
                        rs = GetReaderFromSQL(SQL, 30)
                        If rs.HasRows Then
                            Do While rs.Read
                                If Not Nullo_Vuoto(rs("FidoUti")) Then
                                    If rs("FidoUti") > 0 And rs("FidoUti") > MonitorFid Then
                                        NumIll = 1
                                    End If
                                End If
                            Loop
                        End If
                        rs.Close()
                    End If
                Else
                    ' Without a positive limit, any Giornale row matching UV_CondCtrlGlo flags the
                    ' client.
                    SQL = "SELECT TOP 1 Modalita " & _
                          " FROM Giornale " & _
                          " WHERE " & UV_CondCtrlGlo & " And Codice_Cliente = " & CChrQ(Codice)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        NumIll = 1
                    End If
                    rs.Close()
                End If

                'PER CONTROLLARE LE IRREGOLARITA' - SOLO IRREGOLARITA RAPPORTATE A STRUTTURE IN CUI E' AUTORIZZATO
                SQL = "SELECT DISTINCT Modalita " & _
                      " FROM Giornale " & _
                      " WHERE Codice_Cliente = " & CChrQ(Codice) & " AND Modalita Not In (10,12,13) " & _
                      " AND ((Modalita In (2,3,11,14,19,20,21)) OR (Modalita Not In (2,3,11,14,19,20,21) " & CondCentroGiornale & "))"
                ' Modalities 10, 12 and 13 are skipped. Modalities 2, 3, 11, 14, 19, 20 and 21
                ' count wherever they were recorded, while the others count only when they also
                ' satisfy CondCentroGiornale. Each distinct modality sets its own EntrateIrr slot.
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read
                        EntrateIrr(rs("Modalita")) = 1
                    Loop
                End If
                rs.Close()


                'VERIFICA PER PRENOTAZIONI
                SQL = "SELECT wTmp_Presenze_Strutture.Codice_Abbonamento, Anagrafica_Abbonamenti.Descrizione, wTmp_Presenze_Strutture.Codice_Iscrizione, MAX(wTmp_Presenze_Strutture.Data_Fine) AS Scadenza " & _
                      " FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Abbonamenti ON wTmp_Presenze_Strutture.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                      " WHERE wTmp_Presenze_Strutture.Origine='Abbonamento'" & _
                      " GROUP BY wTmp_Presenze_Strutture.Codice_Abbonamento, Anagrafica_Abbonamenti.Descrizione, wTmp_Presenze_Strutture.Codice_Iscrizione"

                ' Each subscription adds its description to Tessere_Marketing, then " scadenza "
                ' and its latest Data_Fine as dd/MM/yyyy when present, then CR LF. CodProdotto,
                ' CSosp and ScadenzaPren keep the values of the last row read.
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read
                        CodProdotto = rs("Codice_Abbonamento")
                        CSosp = rs("Codice_Iscrizione")
                        ScadenzaPren = rs("Scadenza")
                        Tessere_Marketing = Tessere_Marketing & rs("Descrizione")
                        If Not Nullo_Vuoto(rs("Scadenza")) Then
                            Tessere_Marketing = Tessere_Marketing & " scadenza " & Format(rs("Scadenza"), "dd/MM/yyyy") & Chr(13) & Chr(10)
                        Else
                            Tessere_Marketing = Tessere_Marketing & Chr(13) & Chr(10)
                        End If
                    Loop
                End If
                rs.Close()

                SQL = "SELECT wTmp_Presenze_Strutture.Codice_Pacchetto, Anagrafica_Pacchetti.Descrizione, wTmp_Presenze_Strutture.ID_Pacchetto, MAX(wTmp_Presenze_Strutture.Data_Fine) AS Scadenza " & _
                      " FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Pacchetti ON wTmp_Presenze_Strutture.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " & _
                      " WHERE wTmp_Presenze_Strutture.ID_Pacchetto>0 AND wTmp_Presenze_Strutture.Origine='Aggiunta'" & _
                      " GROUP BY wTmp_Presenze_Strutture.Codice_Pacchetto, Anagrafica_Pacchetti.Descrizione, wTmp_Presenze_Strutture.ID_Pacchetto"
                ' Single packages and multi-packages follow the same pattern, restricted to
                ' addition rows with ID_Pacchetto above zero. When they return rows, they
                ' overwrite CodProdotto and ScadenzaPren set by the subscriptions.
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read
                        CodProdotto = rs("Codice_Pacchetto")
                        ScadenzaPren = rs("Scadenza")
                        Tessere_Marketing = Tessere_Marketing & rs("Descrizione")
                        If Not Nullo_Vuoto(rs("Scadenza")) Then
                            Tessere_Marketing = Tessere_Marketing & " scadenza " & Format(rs("Scadenza"), "dd/MM/yyyy") & Chr(13) & Chr(10)
                        Else
                            Tessere_Marketing = Tessere_Marketing & Chr(13) & Chr(10)
                        End If
                    Loop
                End If
                rs.Close()

                SQL = "SELECT wTmp_Presenze_Strutture.Codice_PacchettoM, Anagrafica_Pacchetti_Multipli.Descrizione, wTmp_Presenze_Strutture.ID_Pacchetto, MAX(wTmp_Presenze_Strutture.Data_Fine) AS Scadenza " & _
                      " FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_Presenze_Strutture.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                      " WHERE wTmp_Presenze_Strutture.ID_Pacchetto>0 AND wTmp_Presenze_Strutture.Origine='Aggiunta'" & _
                      " GROUP BY wTmp_Presenze_Strutture.Codice_PacchettoM, Anagrafica_Pacchetti_Multipli.Descrizione, wTmp_Presenze_Strutture.ID_Pacchetto"
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read
                        CodProdotto = rs("Codice_PacchettoM")
                        ScadenzaPren = rs("Scadenza")
                        Tessere_Marketing = Tessere_Marketing & rs("Descrizione")
                        If Not Nullo_Vuoto(rs("Scadenza")) Then
                            Tessere_Marketing = Tessere_Marketing & " scadenza " & Format(rs("Scadenza"), "dd/MM/yyyy") & Chr(13) & Chr(10)
                        Else
                            Tessere_Marketing = Tessere_Marketing & Chr(13) & Chr(10)
                        End If
                    Loop
                End If
                rs.Close()
                '------------------------------------------------------------------------------------------
                'VERFICA ESISTENZA CONFERME DI INGRESSO
                '------------------------------------------------------------------------------------------
                If DExistsQ("*", "wTmp_Presenze_Strutture", "Esterna=0 And Conferma<>0") > 0 Then
                    'VERIFICA VALIDITA ABBONAMENTI SECONDO GLI ORARI DI INGRESSO
                    SQL = "SELECT Codice_Abbonamento, Codice_Iscrizione, MAX(Data_Fine) AS Scadenza " & _
                          " FROM wTmp_Presenze_Strutture " & _
                          " WHERE Origine='Abbonamento' AND Esterna=0 And Conferma<>0" & _
                          " GROUP BY Codice_Abbonamento, Codice_Iscrizione"
                    ' The validity checks below run only while some internal row is still
                    ' confirmed. Each subscription is tested on its own. A failure unconfirms that
                    ' subscription's rows and any addition booked against the same
                    ' Codice_Iscrizione.
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        'VERIFICA PER CLIENTE ASSOCIATO
                        Do While rs.Read
                            ' FuoriOrario is reset for each subscription, so one failing
                            ' subscription does not unconfirm the next.
                            FuoriOrario = False
                            SQL = "SELECT Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza " & _
                                  " FROM Anagrafica_Abbonamenti " & _
                                  " WHERE Codice_Abbonamento=" & CChrQ(rs("Codice_Abbonamento"))
                            rsS = GetReaderFromSQL(SQL, 30)
                            If rsS.HasRows Then
                                Do While rsS.Read
                                    rNumGiorDD = rsS("FrequenzaDD")
                                    rIDIntervallo = rsS("ID_Intervallo")
                                    rTempoIng = rsS("Tempo_Permanenza")

                                    ' A frequency limit applies only when both FrequenzaDD and
                                    ' ID_Intervallo are positive. The presences counted between
                                    ' the interval's start and end dates, including bookings when
                                    ' Impostazioni(188) is set, are compared with the limit. With
                                    ' FrequenzaDD 3, three presences already counted put the
                                    ' subscription out of hours, while two let it pass.
                                    If rNumGiorDD > 0 And rIDIntervallo > 0 Then
                                        'SELEZIONA LE DATE INIZIO E FINE PER IL PERIODO IN CUI SI VERIFICANO GIORNI DD
                                        DataIn_Pren = Cerca_Data_Inizio(rIDIntervallo)
                                        DataFin_Pren = Cerca_Data_Fine(rIDIntervallo)

                                        'CONTROLLO PRESENZE CONSENTITE PER ACCEDERE NEL PERIODO DI ACCESSO
                                        If Impostazioni(188) Then
                                            'CONTEGGIA ANCHE LA PRENOTAZIONE ATTUALE
                                            Conta_Presenze_Abb = Conta_Presenze_Prenotazioni_Periodo(Codice, rIDIntervallo, DataIn_Pren, DataFin_Pren, rs("Codice_Iscrizione"), 0, Nothing, 0)
                                        Else
                                            Conta_Presenze_Abb = Conta_Presenze_Periodo(Codice, rIDIntervallo, DataIn_Pren, DataFin_Pren, rs("Codice_Iscrizione"), 0, Nothing, 0)
                                        End If
                                        If Conta_Presenze_Abb >= rNumGiorDD Then
                                            FuoriOrario = True
                                        End If
                                    End If
                                Loop
                                'CONTROLLO FESTIVO PAGANTE
                                If Temp_Festivo Then
                                    ' On a day Temp_Festivo reports as a holiday, every
                                    ' subscription is treated as out of hours, whatever its slots.
                                    FuoriOrario = True
                                End If
                                'CONTROLLO GIORNI MOTIVO DD (PER FASCE ORARIE)
                                If Not FuoriOrario Then
                                    'Caso Anagrafica
                                    If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" & CChrQ(rs("Codice_Abbonamento"))) > 0 Then
                                        ' When the subscription has day slots, today's weekday
                                        ' must have a slot containing the registration time, with
                                        ' the slot start moved earlier by Impostazioni(37)
                                        ' minutes. Example: a 09:00-12:00 slot with a setting of
                                        ' 15 accepts 08:45 to 12:00. On a day Giorno_Festivo(2,
                                        ' ...) reports as a holiday, a slot with DDSettimana 8 is
                                        ' also accepted.
                                        If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" & CChrQ(rs("Codice_Abbonamento")) & " And DDSettimana=" & Temp_GioSett & " And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(DataOra_Registrazione) & " And Fascia_Fin>=" & Ora_SqlG(DataOra_Registrazione)) = 0 Then
                                            If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                                If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" & CChrQ(rs("Codice_Abbonamento")) & " And DDSettimana=8 And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(DataOra_Registrazione) & " And Fascia_Fin>=" & Ora_SqlG(DataOra_Registrazione)) = 0 Then FuoriOrario = True
                                            Else
                                                FuoriOrario = True
                                            End If
                                        End If
                                    End If
                                End If
                                'CONTROLLO FASCE ORARIE (PER GIORNI MOTIVO DD)
                                If Not FuoriOrario Then
                                    'Caso Anagrafica
                                    If DExistsQ("*", "FasceOrarie_Abbonamenti", "Codice_Abbonamento=" & CChrQ(rs("Codice_Abbonamento"))) > 0 Then
                                        ' Plain time slots apply every day with the same early
                                        ' margin. A subscription with no rows in
                                        ' FasceOrarie_Abbonamenti is not limited by time of day.
                                        If DExistsQ("*", "FasceOrarie_Abbonamenti", "Codice_Abbonamento=" & CChrQ(rs("Codice_Abbonamento")) & " And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(DataOra_Registrazione) & " And Fascia_Fin>=" & Ora_SqlG(DataOra_Registrazione)) = 0 Then FuoriOrario = True
                                    End If
                                End If
                                'SE VERIFICA FUORI ORARIO DISATTIVA I VARI INGRESSI
                                If FuoriOrario Then
                                    'VERIFICA ENTRATE
                                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                          " SET Conferma=0 " & _
                                          " WHERE Origine='Abbonamento' AND Codice_Iscrizione=" & CChrQ(rs("Codice_Iscrizione")) & " AND Esterna=0 AND Conferma<>0"
                                    ' The subscription's own rows are unconfirmed through
                                    ' Codice_Iscrizione. The three statements that follow do the
                                    ' same for additions tied to it through Booking_Clienti,
                                    ' Gestione_Prenotazioni_Corsi or
                                    ' Gestione_Prenotazioni_Servizi, so a booking made on an
                                    ' out-of-hours subscription cannot open the gate.
                                    RunCommandFromSQL(SQL, 30)

                                    'PRENDO ANCHE L'INGRESSO DIRETTAMENTE COLLEGATO ALL'INTERVENTO E VERIFICO SE CORRISPONDE LA STRUTTURA - PER LE PRENOTAZIONI DA ABBONAMENTO TRAMITE AGGIUNTA
                                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                          " SET wTmp_Presenze_Strutture.Conferma=0 " & _
                                          " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Aggiunte ON wTmp_Presenze_Strutture.ID_Prenotazione=Gestione_Aggiunte.ID INNER JOIN Booking_Clienti ON Gestione_Aggiunte.Codice_Cliente=Booking_Clienti.Codice_Cliente AND Gestione_Aggiunte.Singola=Booking_Clienti.ID_PivotPrenotazione " & _
                                          " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND Booking_Clienti.Codice_Iscrizione=" & CChrQ(rs("Codice_Iscrizione")) & " AND wTmp_Presenze_Strutture.ID_Prenotazione>0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Singola>0"
                                    RunCommandFromSQL(SQL, 30)

                                    'PRENDO ANCHE L'INGRESSO DIRETTAMENTE COLLEGATO ALL'INTERVENTO E VERIFICO SE CORRISPONDE LA STRUTTURA - PER I CORSI DA ABBONAMENTO TRAMITE AGGIUNTA
                                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                          " SET wTmp_Presenze_Strutture.Conferma=0 " & _
                                          " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Aggiunte ON wTmp_Presenze_Strutture.ID_Prenotazione=Gestione_Aggiunte.ID INNER JOIN Gestione_Prenotazioni_Corsi ON Gestione_Aggiunte.Singola_Corsi=Gestione_Prenotazioni_Corsi.ID " & _
                                          " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND Gestione_Prenotazioni_Corsi.Codice_Iscrizione=" & CChrQ(rs("Codice_Iscrizione")) & " AND wTmp_Presenze_Strutture.ID_Prenotazione>0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Singola>0"
                                    RunCommandFromSQL(SQL, 30)

                                    'PRENDO ANCHE L'INGRESSO DIRETTAMENTE COLLEGATO ALL'INTERVENTO E VERIFICO SE CORRISPONDE LA STRUTTURA - PER I SERVIZI DA ABBONAMENTO TRAMITE AGGIUNTA
                                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                          " SET wTmp_Presenze_Strutture.Conferma=0 " & _
                                          " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Aggiunte ON wTmp_Presenze_Strutture.ID_Prenotazione=Gestione_Aggiunte.ID INNER JOIN Gestione_Prenotazioni_Servizi ON Gestione_Aggiunte.Singola_Servizi=Gestione_Prenotazioni_Servizi.ID " & _
                                          " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND Gestione_Prenotazioni_Servizi.Codice_Iscrizione=" & CChrQ(rs("Codice_Iscrizione")) & " AND wTmp_Presenze_Strutture.ID_Prenotazione>0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Singola>0"
                                    RunCommandFromSQL(SQL, 30)
                                End If

                            End If
                            rsS.Close()
                        Loop
                    End If
                    rs.Close()

                    'VERIFICA VALIDITA PACCHETTI SECONDO GLI ORARI DI INGRESSO
                    SQL = "SELECT Codice_PacchettoM, ID_Pacchetto, MAX(Data_Fine) AS Scadenza " & _
                          " FROM wTmp_Presenze_Strutture " & _
                          " WHERE Origine='Aggiunta' AND Esterna=0 And Conferma<>0 AND Codice_PacchettoM Is Not Null AND ID_Pacchetto>0" & _
                          " GROUP BY Codice_PacchettoM, ID_Pacchetto"
                    ' Multi-packages get the same frequency test, keyed by ID_Pacchetto, but no
                    ' holiday or slot checks. A failure unconfirms the package's rows and the
                    ' bookings made with that ID_Pacchetto.
                    rs = GetReaderFromSQL(SQL, 30)
                    'VERIFICA PER CLIENTE ASSOCIATO
                    Do While rs.Read
                        FuoriOrario = False
                        SQL = "SELECT Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza " & _
                              " FROM Anagrafica_Pacchetti_Multipli " & _
                              " WHERE Codice_PacchettoM=" & CChrQ(rs("Codice_PacchettoM"))
                        rsS = GetReaderFromSQL(SQL, 30)
                        If rsS.HasRows Then
                            Do While rsS.Read
                                rNumGiorDD = rsS("FrequenzaDD")
                                rIDIntervallo = rsS("ID_Intervallo")
                                rTempoIng = rsS("Tempo_Permanenza")

                                If rNumGiorDD > 0 And rIDIntervallo > 0 Then
                                    'SELEZIONA LE DATE INIZIO E FINE PER IL PERIODO IN CUI SI VERIFICANO GIORNI DD
                                    DataIn_Pren = Cerca_Data_Inizio(rIDIntervallo)
                                    DataFin_Pren = Cerca_Data_Fine(rIDIntervallo)

                                    'CONTROLLO PRESENZE CONSENTITE PER ACCEDERE NEL PERIODO DI ACCESSO
                                    If Impostazioni(188) Then
                                        'CONTEGGIA ANCHE LA PRENOTAZIONE ATTUALE
                                        Conta_Presenze_Abb = Conta_Presenze_Prenotazioni_Periodo(Codice, rIDIntervallo, DataIn_Pren, DataFin_Pren, Nothing, 0, Nothing, rs("ID_Pacchetto"))
                                    Else
                                        Conta_Presenze_Abb = Conta_Presenze_Periodo(Codice, rIDIntervallo, DataIn_Pren, DataFin_Pren, Nothing, 0, Nothing, rs("ID_Pacchetto"))
                                    End If
                                    If Conta_Presenze_Abb >= rNumGiorDD Then
                                        FuoriOrario = True
                                    End If
                                End If
                            Loop

                            'SE VERIFICA FUORI ORARIO DISATTIVA I VARI INGRESSI
                            If FuoriOrario Then
                                'VERIFICA ENTRATE
                                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                      " SET Conferma=0 " & _
                                      " WHERE Origine='Aggiunta' AND Codice_PacchettoM=" & CChrQ(rs("Codice_PacchettoM")) & " AND ID_Pacchetto=" & rs("ID_Pacchetto") & " AND Esterna=0 AND Conferma<>0"
                                RunCommandFromSQL(SQL, 30)

                                'PRENDO ANCHE L'INGRESSO DIRETTAMENTE COLLEGATO ALL'INTERVENTO E VERIFICO SE CORRISPONDE LA STRUTTURA - PER LE PRENOTAZIONI DA ABBONAMENTO TRAMITE AGGIUNTA
                                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                      " SET wTmp_Presenze_Strutture.Conferma=0 " & _
                                      " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Aggiunte ON wTmp_Presenze_Strutture.ID_Prenotazione=Gestione_Aggiunte.ID INNER JOIN Booking_Clienti ON Gestione_Aggiunte.Codice_Cliente=Booking_Clienti.Codice_Cliente AND Gestione_Aggiunte.Singola=Booking_Clienti.ID_PivotPrenotazione " & _
                                      " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND Booking_Clienti.ID_Pacchetto=" & rs("ID_Pacchetto") & " AND wTmp_Presenze_Strutture.ID_Prenotazione>0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Singola>0"
                                RunCommandFromSQL(SQL, 30)

                                'PRENDO ANCHE L'INGRESSO DIRETTAMENTE COLLEGATO ALL'INTERVENTO E VERIFICO SE CORRISPONDE LA STRUTTURA - PER I CORSI DA PACCHETTO TRAMITE AGGIUNTA
                                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                      " SET wTmp_Presenze_Strutture.Conferma=0 " & _
                                      " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Aggiunte ON wTmp_Presenze_Strutture.ID_Prenotazione=Gestione_Aggiunte.ID INNER JOIN Gestione_Prenotazioni_Corsi ON Gestione_Aggiunte.Singola_Corsi=Gestione_Prenotazioni_Corsi.ID " & _
                                      " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND Gestione_Prenotazioni_Corsi.ID_Pacchetto=" & rs("ID_Pacchetto") & " AND wTmp_Presenze_Strutture.ID_Prenotazione>0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Singola>0"
                                RunCommandFromSQL(SQL, 30)

                                'PRENDO ANCHE L'INGRESSO DIRETTAMENTE COLLEGATO ALL'INTERVENTO E VERIFICO SE CORRISPONDE LA STRUTTURA - PER I SERVIZI DA PACCHETTO TRAMITE AGGIUNTA
                                SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                      " SET wTmp_Presenze_Strutture.Conferma=0 " & _
                                      " FROM wTmp_Presenze_Strutture INNER JOIN Gestione_Aggiunte ON wTmp_Presenze_Strutture.ID_Prenotazione=Gestione_Aggiunte.ID INNER JOIN Gestione_Prenotazioni_Servizi ON Gestione_Aggiunte.Singola_Servizi=Gestione_Prenotazioni_Servizi.ID " & _
                                      " WHERE wTmp_Presenze_Strutture.Origine='Aggiunta' AND Gestione_Prenotazioni_Servizi.ID_Pacchetto=" & rs("ID_Pacchetto") & " AND wTmp_Presenze_Strutture.ID_Prenotazione>0 AND wTmp_Presenze_Strutture.Esterna=0 AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Singola>0"
                                RunCommandFromSQL(SQL, 30)
                            End If
                        End If
                        rsS.Close()
                    Loop
                    rs.Close()

                    'VERIFICA ORARIO ATTIVITA AGGIUNTE AL PACCHETTO
                    Ritorno = Orario_Strutture_Ingresso(Codice, Temp_GioSett, DataOggi_Orario, DataOra_Registrazione)
                    ' Opening hours for additions are checked by Orario_Strutture_Ingresso, and
                    ' for courses and services only when Impostazioni(46) is set. Their return
                    ' values are not used here; any effect reaches this method only through the
                    ' work table.
                    If Impostazioni(46) Then
                        Ritorno = Orario_Corsi_Ingresso(Codice, Temp_GioSett, DataOggi_Orario, DataOra_Registrazione)
                        Ritorno = Orario_Servizi_Ingresso(Codice, Temp_GioSett, DataOggi_Orario, DataOra_Registrazione)
                    End If

                    'CONTROLLO A PRENOTAZIONE PER STRUTTURE
                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                          " SET wTmp_Presenze_Strutture.APrenotazione=1 " & _
                          " FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Strutture ON wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                          " WHERE wTmp_Presenze_Strutture.Codice_Cliente=" & CChrQ(Codice) & " AND wTmp_Presenze_Strutture.Tipologia=1 AND Anagrafica_Strutture.APrenotazione=-1"
                    ' APrenotazione=1 marks rows whose activity requires a booking: structures
                    ' flagged -1, courses flagged -1 or 0, and every service.
                    RunCommandFromSQL(SQL, 30)
                    'CONTROLLO A PRENOTAZIONE PER CORSI
                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                          " SET wTmp_Presenze_Strutture.APrenotazione=1 " & _
                          " FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Corsi ON wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso " & _
                          " WHERE wTmp_Presenze_Strutture.Codice_Cliente=" & CChrQ(Codice) & " AND wTmp_Presenze_Strutture.Tipologia=2 AND Anagrafica_Corsi.APrenotazione In (-1,0)"
                    RunCommandFromSQL(SQL, 30)
                    'CONTROLLO A PRENOTAZIONE PER SERVIZI
                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                          " SET wTmp_Presenze_Strutture.APrenotazione=1 " & _
                          " FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Servizi ON wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio " & _
                          " WHERE wTmp_Presenze_Strutture.Codice_Cliente=" & CChrQ(Codice) & " AND wTmp_Presenze_Strutture.Tipologia=3"
                    RunCommandFromSQL(SQL, 30)

                    'VERIFICA CONFERMA A PRENOTAZIONE
                    If DExistsQ("*", "wTmp_Presenze_Strutture", "Codice_Cliente=" & CChrQ(Codice) & " And Conferma<>0 And APrenotazione=1") > 0 Then
                        'AGOGNO PRENOTAZIONE SENZA PRENOTARE L'ATTIVITA
                        SQL = "UPDATE wTmp_Presenze_Strutture " & _
                              " SET wTmp_Presenze_Strutture.Conferma=0 " & _
                              " WHERE wTmp_Presenze_Strutture.Codice_Cliente=" & CChrQ(Codice) & " AND wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.APrenotazione=0"
                        ' When at least one confirmed row needs a booking, every confirmed row
                        ' that does not need one is unconfirmed, so the entrance is decided by the
                        ' booked activity alone.
                        RunCommandFromSQL(SQL, 30)
                    End If

                    'ELIMINA PACCHETTO MULTIPLO DUPLICAZIONI
                    SQL = "SELECT Count(Codice_Struttura) AS ContaStruttura, Codice_Struttura " & _
                          " FROM wTmp_Presenze_Strutture " & _
                          " WHERE Codice_Cliente=" & CChrQ(Codice) & " AND Pass<>0 AND Conferma<>0 " & _
                          " GROUP BY Codice_Struttura "
                    ' For each structure reached by more than one confirmed Pass row, the row with
                    ' the oldest Data_Inizio has Pass cleared, for every row sharing its
                    ' ID_Prenotazione. The remaining Pass rows for that structure are then
                    ' deleted. Example: when two packages cover the same structure, the older one
                    ' survives and the newer one is removed.
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read
                            If rs("ContaStruttura") > 1 Then
                                SQL = "SELECT TOP 1 ID_Prenotazione " & _
                                      " FROM wTmp_Presenze_Strutture " & _
                                      " WHERE Codice_Cliente=" & CChrQ(Codice) & " AND Pass<>0 AND Conferma<>0 AND Codice_Struttura=" & CChrQ(rs("Codice_Struttura")) & _
                                      " ORDER BY Data_Inizio"
                                rsS = GetReaderFromSQL(SQL, 30)
                                If rsS.HasRows Then
                                    Do While rsS.Read
                                        SQL = "UPDATE wTmp_Presenze_Strutture " & _
                                              " SET Pass=0 " & _
                                              " WHERE ID_Prenotazione=" & rsS("ID_Prenotazione") & " AND Pass<>0 "
                                        RunCommandFromSQL(SQL, 30)
                                    Loop
                                End If
                                rsS.Close()
                                SQL = "DELETE FROM wTmp_Presenze_Strutture " & _
                                      " WHERE Pass<>0 AND Conferma<>0 AND Codice_Struttura=" & CChrQ(rs("Codice_Struttura"))
                                RunCommandFromSQL(SQL, 30)
                            End If
                        Loop
                    End If
                    rs.Close()


                    ' If any confirmed internal row has Singola exactly 1, confirmed rows with
                    ' Singola 0 lose their confirmation unless they are marked with a terminal.
                    If DExistsQ("*", "wTmp_Presenze_Strutture", "Esterna=0 And Conferma<>0 And Singola=1") > 0 Then
                        SQL = "UPDATE wTmp_Presenze_Strutture "
                        SQL = SQL & "SET Conferma=0 "
                        SQL = SQL & "WHERE Esterna=0 AND Conferma<>0 AND Singola=0 AND Terminale=0"
                        RunCommandFromSQL(SQL, 30)
                    End If
                End If

                'ESCLUDE DALLE VERIFICHE LE STRUTTURE GIA AMMESSE PERCHE IN CORSO DI AGGIOAMENTO CICLICO (ESTERNE) OPPURE PERCHE DOPPIONE NELLE PRENOTAZIONI (LIVELLO ERRORE MINORE)
                SQL = "DELETE FROM wTmp_Strutture"
                ' wTmp_Strutture records the activities already seen. Reading in Codice_Struttura
                ' and Data_Inizio order keeps the first confirmed row for each activity and
                ' deletes later ones by IDK. Example: three confirmed rows for one structure leave
                ' only the one with the earliest start.
                RunCommandFromSQL(SQL, 30)
                SQL = "SELECT IDK, Codice_Struttura " & _
                      " FROM wTmp_Presenze_Strutture " & _
                      " WHERE Conferma<>0 " & _
                      " ORDER BY Codice_Struttura, Data_Inizio "
                rs = GetReaderFromSQL(SQL, 30)
                Do While rs.Read
                    If DExistsQ("*", "wTmp_Strutture", "Codice_Attivita=" & CChrQ(rs("Codice_Struttura"))) = 0 Then
                        SQL = "INSERT INTO wTmp_Strutture_SQL (Codice_Attivita) " & _
                              " VALUES (" & CChrQ(rs("Codice_Struttura")) & ")"
                        RunCommandFromSQL(SQL, 30)
                    Else
                        SQL = "DELETE FROM wTmp_Presenze_Strutture " & _
                              " WHERE IDK=" & Num_SqlQ(rs("IDK"))
                        RunCommandFromSQL(SQL, 30)
                    End If
                Loop
                rs.Close()

                'VERIFICA CONFERMA INGRESSI
                If DExistsQ("*", "wTmp_Presenze_Strutture", "Conferma<>0") > 0 Then
                    'CONFERMA INGRESSI
                    FuoriOrario = False
                Else
                    'DISCONFERMA INGRESSI
                    FuoriOrario = True
                End If

                'VERIFICA SE CLIENTE SOSPESO
                ClienteSosp = False
                ' FuoriOrario has just been recomputed over the whole table: it is True only when
                ' no row remains confirmed, replacing the per-product values. Each confirmed
                ' internal row is now checked against Gestione_Sospensioni for today: an addition
                ' by its ID_Prenotazione, or by ID_Pacchetto when it belongs to a package, and a
                ' subscription by Codice_Iscrizione. A null end date means the suspension is still
                ' open.
                SQL = "SELECT Origine, ID_Prenotazione, Codice_Iscrizione, Tipologia, Codice_Struttura, Codice_Cliente, ID_Pacchetto " & _
                      " FROM wTmp_Presenze_Strutture " & _
                      " WHERE Esterna=0 And Conferma<>0"
                rs = GetReaderFromSQL(SQL, 30)
                Do While rs.Read
                    Select Case rs("Origine")
                        Case "Aggiunta"
                            If rs("ID_Pacchetto") = 0 Then
                                If DExistsQ("*", "Gestione_Sospensioni", "ID_Aggiunta=" & rs("ID_Prenotazione") & " And Data_Inizio_Sospensione<=" & Data_SqlQ(Date.Today) & " And (Data_Fine_Sospensione>=" & Data_SqlQ(Date.Today) & " Or Data_Fine_Sospensione Is Null)") > 0 Then
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    SQL = SQL & "SET Conferma=0 "
                                    SQL = SQL & "WHERE Esterna=0 AND Conferma<>0 AND ID_Prenotazione=" & Num_SqlQ(rs("ID_Prenotazione")) & " AND Origine='Aggiunta'"
                                    RunCommandFromSQL(SQL, 30)
                                    ClienteSosp = True
                                End If
                            Else
                                If DExistsQ("*", "Gestione_Sospensioni", "ID_Pacchetto=" & rs("ID_Pacchetto") & " And Data_Inizio_Sospensione<=" & Data_SqlQ(Date.Today) & " And (Data_Fine_Sospensione>=" & Data_SqlQ(Date.Today) & " Or Data_Fine_Sospensione Is Null)") > 0 Then
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    SQL = SQL & "SET Conferma=0 "
                                    SQL = SQL & "WHERE Esterna=0 AND Conferma<>0 AND ID_Prenotazione=" & Num_SqlQ(rs("ID_Prenotazione")) & " AND Origine='Aggiunta'"
                                    RunCommandFromSQL(SQL, 30)
                                    ClienteSosp = True
                                End If
                            End If
                        Case "Abbonamento"
                            If DExistsQ("*", "Gestione_Sospensioni", "Codice_Iscrizione=" & CChrQ(rs("Codice_Iscrizione")) & " And Data_Inizio_Sospensione<=" & Data_SqlQ(Date.Today) & " And (Data_Fine_Sospensione>=" & Data_SqlQ(Date.Today) & " Or Data_Fine_Sospensione Is Null)") > 0 Then
                                SQL = "UPDATE wTmp_Presenze_Strutture "
                                SQL = SQL & "SET Conferma=0 "
                                SQL = SQL & "WHERE Esterna=0 AND Conferma<>0 AND Codice_Iscrizione=" & CChrQ(rs("Codice_Iscrizione")) & "  AND Codice_Struttura=" & CChrQ(rs("Codice_Struttura")) & " AND Origine='Abbonamento'"
                                RunCommandFromSQL(SQL, 30)
                                ClienteSosp = True
                            End If
                    End Select
                Loop
                rs.Close()
                ' The client counts as suspended only when some suspension was found and nothing
                ' is left confirmed. A suspension on one subscription while another is still valid
                ' leaves ClienteSosp False.
                If ClienteSosp And DExistsQ("*", "wTmp_Presenze_Strutture", "Conferma<>0") = 0 Then
                    'CLIENTE SOSPESO
                    ClienteSosp = True
                Else
                    'CLIENTE NON SOSPESO
                    ClienteSosp = False
                End If

                'VERIFICA ORARIO USCITE
                If GestioneUscita Then
                    'VERIFICA DATA SCADENZA USCITE CON ABBONAMENTO
                    If Not Nullo_Vuoto(CodProdotto) Then
                        ' With GestioneUscita set, the latest exit time among confirmed
                        ' subscription rows is computed by Calcola_Ora_Uscita. A single empty
                        ' result clears ScadTessera and stops the scan. Example: results of 19:30
                        ' and 21:00 give 21:00.
                        SQL = "SELECT Codice_Abbonamento, Codice_Struttura, Tempo_Permanenza, AOre " & _
                              " FROM wTmp_Presenze_Strutture " & _
                              " WHERE Codice_Cliente=" & CChrQ(Codice) & " AND Conferma<>0 AND Codice_Abbonamento IS Not Null "
                        rs = GetReaderFromSQL(SQL, 30)
                        If rs.HasRows Then
                            ScadTessera = Nothing
                            Do While rs.Read
                                OraUscitaApp = Calcola_Ora_Uscita(Codice, rs("Codice_Abbonamento"), Nothing, Nothing, Nothing, Temp_GioSett, DataOra_Registrazione, rs("Tempo_Permanenza"), Nothing, rs("AOre"))
                                If Not Nullo_Vuoto(OraUscitaApp) Then
                                    If OraUscitaApp > ScadTessera Or Nullo_Vuoto(ScadTessera) Then
                                        ScadTessera = OraUscitaApp
                                    End If
                                Else
                                    ScadTessera = Nothing
                                    Exit Do
                                End If
                            Loop
                        End If
                        rs.Close()
                    End If

                    'ADEGUAMENTO ORARIO TESSERA GLO
                    SQL = "UPDATE wTmp_Presenze_Strutture " & _
                          " SET wTmp_Presenze_Strutture.Tempo_Permanenza=Anagrafica_Pacchetti.Tempo_Permanenza " & _
                          " FROM wTmp_Presenze_Strutture, Anagrafica_Pacchetti " & _
                          " WHERE wTmp_Presenze_Strutture.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto AND Not wTmp_Presenze_Strutture.Codice_Pacchetto Is Null"
                    ' Package rows take Tempo_Permanenza from Anagrafica_Pacchetti, and
                    ' multi-package rows take the per-structure value in
                    ' Strutture_Pacchetti_Multipli, before the exit time for addition rows is
                    ' computed.
                    SQL = "UPDATE wTmp_Presenze_Strutture "
                    SQL = SQL & "SET wTmp_Presenze_Strutture.Tempo_Permanenza=Anagrafica_Pacchetti.Tempo_Permanenza "
                    SQL = SQL & "FROM wTmp_Presenze_Strutture, Anagrafica_Pacchetti "
                    SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto AND Not wTmp_Presenze_Strutture.Codice_Pacchetto Is Null"
                    RunCommandFromSQL(SQL, 30)
                    SQL = "UPDATE wTmp_Presenze_Strutture "
                    SQL = SQL & "SET wTmp_Presenze_Strutture.Tempo_Permanenza=Strutture_Pacchetti_Multipli.Tempo_Permanenza "
                    SQL = SQL & "FROM wTmp_Presenze_Strutture, Strutture_Pacchetti_Multipli "
                    SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_PacchettoM=Strutture_Pacchetti_Multipli.Codice_PacchettoM AND wTmp_Presenze_Strutture.Codice_Struttura=Strutture_Pacchetti_Multipli.Codice_Struttura AND Not wTmp_Presenze_Strutture.Codice_PacchettoM Is Null"
                    RunCommandFromSQL(SQL, 30)
                    'VERIFICA DATA SCADENZA USCITE CON PACCHETTO
                    SQL = "SELECT Codice_Abbonamento, Codice_Struttura, ID_Prenotazione, CASE WHEN Codice_Pacchetto Is Not Null THEN Codice_Pacchetto ELSE Codice_PacchettoM END AS Codice_Pacchetto, Tempo_Permanenza, AOre " & _
                          " FROM wTmp_Presenze_Strutture " & _
                          " WHERE Codice_Cliente=" & CChrQ(Codice) & " AND Conferma<>0 AND Codice_Abbonamento Is Null "
                    ' When addition rows exist, ScadTessera is reset first, so the value written
                    ' below comes from those rows alone; when there are none, the subscription
                    ' result stays.
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        ScadTessera = Nothing
                        Do While rs.Read
                            OraUscitaApp = Calcola_Ora_Uscita(Codice, Nothing, rs("Codice_Pacchetto"), Nothing, rs("ID_Prenotazione"), Temp_GioSett, DataOra_Registrazione, rs("Tempo_Permanenza"), Nothing, rs("AOre"))
                            If Not Nullo_Vuoto(OraUscitaApp) Then
                                If OraUscitaApp > ScadTessera Or Nullo_Vuoto(ScadTessera) Then
                                    ScadTessera = OraUscitaApp
                                End If
                            Else
                                ScadTessera = Nothing
                                Exit Do
                            End If
                        Loop
                    End If
                    rs.Close()

                    ' One row with the client, today's date and the computed exit time goes into
                    ' wTmp_OrarioUscita; a ScadTessera of Nothing is passed to Ora_SqlG as it is.
                    SQL = "INSERT INTO wTmp_OrarioUscita_SQL (Codice_Cliente, Data_Presenza, AOre) " & _
                          " SELECT " & CChrQ(Codice) & " AS E1, " & Data_SqlQ(Date.Today) & " AS E2, " & Ora_SqlG(ScadTessera)
                    RunCommandFromSQL(SQL, 30)
                End If

                'VERIFICA CLIENTE BLOCCANTE
                SQL = "SELECT TOP 1 ID " & _
                      " FROM Messaggi_Clienti " & _
                      " WHERE Codice_Cliente=" & CChrQ(Codice) & " And Bloccante<>0 And Ricevuto=0 And Data_Messaggio<=" & Data_SqlQ(Date.Today)
                ' An unread blocking message dated today or earlier sets VerificaBloccante, which
                ' refuses the entrance. Only when there is none is a non-blocking message looked
                ' for, to raise NotificaCliente.
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    VerificaBloccante = True
                End If
                rs.Close()
                If Not VerificaBloccante Then
                    'VERIFICA CLIENTE NON BLOCCANTE
                    SQL = "SELECT TOP 1 ID " & _
                          " FROM Messaggi_Clienti " & _
                          " WHERE Codice_Cliente=" & CChrQ(Codice) & " And Bloccante=0 And Ricevuto=0 And Data_Messaggio<=" & Data_SqlQ(Date.Today)
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        VerificaNotifica = True
                    End If
                    rs.Close()
                End If

                'CLIENTE MALATO
                If NumIll > 0 Then
                    ' ClienteIll from NumIll is what the refusal test below uses. It is later
                    ' replaced by the ContaAddestratore result, before the money-card gate reads
                    ' it.
                    ClienteIll = True
                End If

                FacoltaScelta = False

                'INSERISCE I DATI IN UNA TABELLA PER POI ESTRARLI IN UN FORM
                SQL = "SELECT Origine, Prog_Riga " & _
                      " FROM wTmp_Presenze_Strutture " & _
                      " WHERE Esterna=0 AND Conferma<>0 AND NoVerifica=0 AND Singola=0 " & _
                      " GROUP BY Origine, Prog_Riga"
                ' ContaRighe counts the distinct Origine and Prog_Riga pairs among confirmed
                ' internal rows that need verification and are not single bookings, that is, how
                ' many separate products offer an entrance.
                Dim ad As New Data.SqlClient.SqlDataAdapter(SQL, dbConnection)
                ad.Fill(ds)
                Dim ContaRighe As Integer = ds.Tables(0).Rows.Count

                ' ContaEntrateSede counts those rows that also have sessions left and no terminal
                ' mark, while ContaEntrateSedeS counts every confirmed internal row.
                Dim ContaEntrateSede As Integer = DCountQ("*", "wTmp_Presenze_Strutture", "Sedute>0 And Terminale=0 And Esterna=0 And Conferma<>0 And NoVerifica=0 And Singola=0", 0)
                Dim ContaEntrateSedeS As Integer = DCountQ("*", "wTmp_Presenze_Strutture", "Esterna=0 And Conferma<>0", 0)

                ' Expired means no internal row at all, confirmed or not. Rows unconfirmed for
                ' hours, booking or suspension still make the client count as not expired.
                If DCountQ("*", "wTmp_Presenze_Strutture", "Esterna=0", 0) > 0 Then
                    'CLIENTE NON SCADUTO
                    IngressiScaduti = False
                Else
                    'CLIENTE SCADUTO
                    IngressiScaduti = True
                End If
                ' Out-of-hours and suspension refuse the entrance only when BloccaEntrate_Val
                ' enables blocking for modality 10 or 12 respectively.
                If FuoriOrario Then
                    If BloccaEntrate_Val(10) Then
                        'FUORI ORARIO NON CONSENTITO
                        EntrataFuoriOrario = True
                    Else
                        'FUORI ORARIO CONSENTITO
                        EntrataFuoriOrario = False
                    End If
                Else
                    'FUORI ORARIO CONSENTITO
                    EntrataFuoriOrario = False
                End If
                If ClienteSosp Then
                    If BloccaEntrate_Val(12) Then
                        'SOSPESO NON CONSENTITO
                        EntrataSospesa = True
                    Else
                        'SOSPESO CONSENTITO
                        EntrataSospesa = False
                    End If
                Else
                    'SOSPESO CONSENTITO
                    EntrataSospesa = False
                End If
                ' ConsentiIngresso True marks the entrance as refused: the If further down sends
                ' True to the money-card and refusal path and False to the allowed branch. Any one
                ' of these conditions is enough.
                If EntrataFuoriOrario Or IngressiScaduti Or ClienteIll Or EntrataSospesa Or VerificaBloccante Then
                    'CLIENTE BLOCCATO PER VARIE IRREGOLARITA - ESISTENZA DI U NA MESSAGGIO BLOCCANTE
                    ConsentiIngresso = True
                End If
                ' EntrateIrr(10), (12) and (16) are overwritten here from this check's own
                ' results, whatever the Giornale scan set for them.
                If FuoriOrario Then
                    EntrateIrr(10) = 1
                Else
                    EntrateIrr(10) = 0
                End If
                If ClienteSosp Then
                    Us_Sospeso = 1
                    EntrateIrr(12) = 1
                Else
                    Us_Sospeso = 0
                    EntrateIrr(12) = 0
                End If

                'VERIFICA STRUTTURA IN CUI ENTRARE
                EntrateIrr(16) = 0
                ' With no confirmed row, the entrance is refused and slot 16 is set. One row
                ' passes, and so do several rows of which none counts in ContaEntrateSede, or
                ' several that come from a single product group. Otherwise the client must choose:
                ' for example 3 confirmed rows, 2 counted and 2 product groups set
                ' ContaEntrateSedeM and FacoltaScelta and refuse.
                If ContaEntrateSedeS = 0 Then
                    'CLIENTE INSERITO IN UN CORSO - CONTROLLO MEDICO ETC.. NON PERMESSO
                    ConsentiIngresso = True
                    EntrateIrr(16) = 1 'STRUTTURA NON INSERITA
                ElseIf ContaEntrateSedeS = 1 Or (ContaEntrateSedeS > 1 And ContaEntrateSede = 0) Then
                    'CONSENTIRE!!!
                    ContaEntrateSedeM = 0
                ElseIf ContaEntrateSedeS > 1 And ContaEntrateSede > 0 And ContaRighe = 1 Then
                    'CONSENTIRE!!!
                    ContaEntrateSedeM = 0
                ElseIf ContaEntrateSedeS > 1 And ContaEntrateSede > 0 Then
                    ContaEntrateSedeM = 1
                    'NON CONSENTIRE!!!  ' DEVE SCEGLIERE (CASO DELL'AGGIUNTA)
                    ConsentiIngresso = True
                    FacoltaScelta = True
                End If

                ' Controlli_Cliente overrides the verdict: 2 lets the client through whatever was
                ' found, 3 refuses and also sets ContaAddestratore, and 1 or any other value
                ' changes nothing.
                Select Case CtrlGlo
                    Case 1
                        'CONSENTI LA DUPLICAZIONE MA VERIFICA I GIORNALIERI
                    Case 2
                        'NON CONSENTIRE LA DUPLICAZIONE (CONTROLLO PER IDENTIFICAZIONE CLIENTE)
                        ConsentiIngresso = False
                    Case 3
                        'VERIFICA IL DUPLICATO PER IL GIORNALIERO - CONTROLLO PER PRESENZE
                        ContaAddestratore = 1
                        ConsentiIngresso = True
                End Select

                ' With photos configured and Impostazioni(68) set, a client without a photo is
                ' refused unless registered today.
                If Path_FotoOK AndAlso Nullo_Vuoto(NomeFoto) AndAlso Impostazioni(68) Then
                    If DataRegistrazione <> Date.Today Then ConsentiIngresso = True
                End If

                ' StatoCliente values 1 to 5 map to display labels; any other value leaves
                ' TipoAccesso empty.
                Select Case StatoCliente
                    Case 1
                        TipoAccesso = "ABBONATO"
                    Case 2
                        TipoAccesso = "OCCASIONALE"
                    Case 3
                        TipoAccesso = "EX CLIENTE"
                    Case 4
                        TipoAccesso = "PROSPECT"
                    Case 5
                        TipoAccesso = "IN RINNOVO"
                End Select
                ' NotificaCliente is raised for blocking and non-blocking messages alike, so the
                ' display always signals a pending message.
                If VerificaNotifica Or VerificaBloccante Then
                    'MESSAGGIO DI NOTIFICA PER IL CLIENTE IN ENTRATA
                    NotificaCliente = 1
                Else
                    NotificaCliente = 0
                End If

                ' From here on ClienteIll follows ContaAddestratore only; it feeds LungoDegente,
                ' the money-card gate and the display.
                If ContaAddestratore > 0 Then
                    ClienteIll = True
                Else
                    ClienteIll = False
                End If
                'CLIENTE LUNGODEGENTE
                If ClienteIll Then
                    LungoDegente = 1
                Else
                    LungoDegente = 0
                End If

                'VERIFICA ORARI DI ENTRATA
                If FuoriOrario Then
                    FuoriOrarioFlag = 1
                Else
                    FuoriOrarioFlag = 0
                End If

                'VERIFICA SE UTILIZZA GLI INGRESSI DISPONIBILI
                If IngressiScaduti Then
                    ' StopFlag follows the expired test only; FuoriOrarioFlag and Us_Sospeso carry
                    ' the other refusal reasons to the display.
                    StopFlag = 1
                Else
                    StopFlag = 0
                End If

                'ACCESSO AUTORIZZATO
                TimeIni = Now
                ContinuaAccesso = True

                'CONTROLLO TUTTE LE ENTRATE IRREGOLARI NEL GIORNALE
                SQL = "DELETE FROM wTmp_Presenze_Irregolarita"
                RunCommandFromSQL(SQL, 30)
                ' Every qualifying Giornale row is copied to wTmp_Presenze_Irregolarita with Check
                ' 0, using the same modality filter as the EntrateIrr scan.
                SQL = "INSERT INTO wTmp_Presenze_Irregolarita_SQL (ID,Codice_Cliente,Modalita,CodiceS,CodiceN,Data_Scadenza,[Check]) "
                SQL = SQL & " SELECT ID,Codice_Cliente,Modalita,Codice1_S,Codice1_N,Data_Scadenza,0 "
                SQL = SQL & " FROM Giornale "
                SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(Codice) & " AND Modalita Not In (10,12,13) "
                SQL = SQL & " AND ((Modalita In (2,3,11,14,19,20,21)) OR (Modalita Not In (2,3,11,14,19,20,21) " & CondCentroGiornale & "))"
                ' The return value of RunCommandFromSQL is treated as the number of rows copied;
                ' zero skips the message building and leaves ModUscita and NoteAccessi empty.
                ContaIrregolari = RunCommandFromSQL(SQL, 30)
                ModUscita = ""
                NoteAccessi = ""
                If ContaIrregolari > 0 Then
                    'CONTROLLO SOLO SE CI SONO ENTRATE IRREGOLARI
                    SQL = "SELECT DISTINCT Modalita " & _
                          " FROM wTmp_Presenze_Irregolarita"
                    rs = GetReaderFromSQL(SQL, 30)
                    ' Each distinct modality adds its DesIrregolarita text as a line of ModUscita
                    ' and as a lower-cased " - " item of NoteAccessi. Example: modalities 4 and 7
                    ' give two lines in ModUscita and two dash-prefixed items in NoteAccessi.
                    ' Modality 1 has no case and adds nothing.
                    Do While rs.Read
                        Select Case rs("Modalita")
                            Case 2
                                ModUscita = ModUscita & DesIrregolarita(2) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(2))
                            Case 3
                                ModUscita = ModUscita & DesIrregolarita(3) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(3))
                            Case 4
                                ModUscita = ModUscita & DesIrregolarita(4) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(4))
                            Case 5
                                ModUscita = ModUscita & DesIrregolarita(5) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(5))
                            Case 6
                                ModUscita = ModUscita & DesIrregolarita(6) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(6))
                            Case 7
                                ModUscita = ModUscita & DesIrregolarita(7) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(7))
                            Case 8
                                ModUscita = ModUscita & DesIrregolarita(8) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(8))
                            Case 9
                                ModUscita = ModUscita & DesIrregolarita(9) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(9))
                            Case 11
                                ModUscita = ModUscita & DesIrregolarita(11) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(11))
                            Case 14
                                ModUscita = ModUscita & DesIrregolarita(14) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(14))
                            ' KEEPALIVEPERIOD is used as the modality value for this case, as
                            ' written.
                            Case KEEPALIVEPERIOD
                                ModUscita = ModUscita & DesIrregolarita(KEEPALIVEPERIOD) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(KEEPALIVEPERIOD))
                            Case 17
                                ModUscita = ModUscita & DesIrregolarita(17) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(17))
                            Case 18
                                ModUscita = ModUscita & DesIrregolarita(18) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(18))
                            Case 19
                                ModUscita = ModUscita & DesIrregolarita(19) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(19))
                            Case 20
                                ModUscita = ModUscita & DesIrregolarita(20) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(20))
                            Case 21
                                ModUscita = ModUscita & DesIrregolarita(21) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(21))
                            Case 22
                                ModUscita = ModUscita & DesIrregolarita(22) & Chr(13) & Chr(10)
                                NoteAccessi = NoteAccessi & " - " & LCase(DesIrregolarita(22))
                        End Select
                    Loop
                    rs.Close()
                End If

                ' A refused entrance that is not due to ClienteIll or a blocking message may still
                ' be paid by money card.
                If ConsentiIngresso Then
                    If Not ClienteIll And Not VerificaBloccante Then
                        CreditoImportoD = 0
                        CreditoResiduo = 0
                        ' Mode 0 gives an amount. When it is zero or more, mode 1 gives the
                        ' residual credit, and a positive residual leads to mode 2, the OK
                        ' message, the remaining credit and a saved presence. A residual of zero
                        ' or less jumps to the refusal handling without trying mode 3.
                        CreditoImportoD = Credito_MoneyCard(0, Codice, Nothing, 0, IndTerminale, DataOra_Registrazione)
                        If CreditoImportoD >= 0 Then
                            CreditoResiduo = Credito_MoneyCard(1, Codice, Nothing, CreditoImportoD, Nothing, Nothing)
                            If CreditoResiduo > 0 Then
                                Ritorno = Credito_MoneyCard(2, Codice, Nothing, CreditoImportoD, Nothing, Nothing)
                                'BUFFER TERMINALI
                                Ritorno = Buffer_Terminali(1, IndTerminale, Chr(12) & "OK|ABILITATO", 2, Nothing, 0, 0)
                                'STAMPA CREDITO RESIDUO
                                Dim VisualizzaC2 As Object = "CREDITO RESIDUO:|  € " & Format(CreditoResiduo - CreditoImportoD, "#,##0.00")
                                ' The display shows the residual minus the amount: a residual of
                                ' 20 and an amount of 5 give 15.00, formatted with the "#,##0.00"
                                ' pattern.
                                Ritorno = Buffer_Terminali(1, IndTerminale, Chr(12) & VisualizzaC2, 2, Nothing, 0, 0)
                                If SegnaleVai = True Then
                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                End If

                                Ritorno = Salva_Presenza(Codice, DataOggi, DataOra_Registrazione, IndTerminale, StatoCliente, CSosp, Tessere_Marketing, ScadenzaPren, CognomeCliente, NomeCliente, NumCliFuturi, 0)
                                ' Clearing these flags makes the display show a normal entrance
                                ' marked INGRESSO CON MONEY CARD, and the jump skips the refusal
                                ' handling.
                                ConsentiIngresso = False
                                LungoDegente = 0
                                FuoriOrarioFlag = 0
                                StopFlag = 0
                                Us_Sospeso = 0
                                ModUscita = "INGRESSO CON MONEY CARD"
                                GoTo LabelVisualizza
                            Else
                                GoTo LabelContinuaAccesso
                            End If
                        End If

                        ' When mode 0 returned a negative amount, mode 3 is tried with the same
                        ' residual test. On success the relay opens and the presence is saved,
                        ' without a terminal message. On failure, control falls through to the
                        ' refusal handling.
                        CreditoImportoD = Credito_MoneyCard(3, Codice, Nothing, 0, IndTerminale, DataOra_Registrazione)
                        If CreditoImportoD >= 0 Then
                            CreditoResiduo = Credito_MoneyCard(1, Codice, Nothing, CreditoImportoD, Nothing, Nothing)
                            If CreditoResiduo > 0 Then
                                'SEGNALA LE VARIE CONDIZIONI DI VERIFICA
                                If SegnaleVai = True Then
                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                End If

                                Ritorno = Salva_Presenza(Codice, DataOggi, DataOra_Registrazione, IndTerminale, StatoCliente, CSosp, Tessere_Marketing, ScadenzaPren, CognomeCliente, NomeCliente, NumCliFuturi, 0)
                                ConsentiIngresso = False
                                LungoDegente = 0
                                FuoriOrarioFlag = 0
                                StopFlag = 0
                                Us_Sospeso = 0
                                ModUscita = "INGRESSO CON MONEY CARD"
                                GoTo LabelVisualizza
                            End If
                        End If
                    End If

LabelContinuaAccesso:

                    ' With CtrlGlo 3, the client's access note replaces the irregularity text
                    ' built above, or clears it when there is no note.
                    If CtrlGlo = 3 Then
                        If Not Nullo_Vuoto(NoteCliente) Then
                            ModUscita = NoteCliente
                        Else
                            ModUscita = ""
                        End If
                    End If

                    DummyString = "INGRESSO NON CONSENTITO"
                    ' Attendere chooses the refusal behaviour. Case 1 signals stop and clears
                    ' ContinuaAccesso; case 2 only signals stop. Case 3 opens the gate and saves
                    ' the presence unless a choice is pending, and case 4 signals stop but saves
                    ' the presence with a last argument of 1. Stop signals need a nonzero nTerm
                    ' and SegnaleStop.
                    Select Case Attendere
                        Case 1
                            If nTerm <> 0 And SegnaleStop = True Then
                                Ritorno = Attiva_Rele(2, TipoTerminale)
                            End If
                            ContinuaAccesso = False
                        Case 2
                            If nTerm <> 0 And SegnaleStop = True Then
                                Ritorno = Attiva_Rele(2, TipoTerminale)
                            End If
                        Case 3
                            If Not FacoltaScelta Then
                                If SegnaleVai = True Then
                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                End If
                                Ritorno = Salva_Presenza(Codice, DataOggi, DataOra_Registrazione, IndTerminale, StatoCliente, CSosp, Tessere_Marketing, ScadenzaPren, CognomeCliente, NomeCliente, NumCliFuturi, 0)
                            End If
                        Case 4
                            If nTerm <> 0 And SegnaleStop = True Then
                                Ritorno = Attiva_Rele(2, TipoTerminale)
                            End If
                            If Not FacoltaScelta Then
                                Ritorno = Salva_Presenza(Codice, DataOggi, DataOra_Registrazione, IndTerminale, StatoCliente, CSosp, Tessere_Marketing, ScadenzaPren, CognomeCliente, NomeCliente, NumCliFuturi, 1)
                            End If
                    End Select

                    ' The STOP text is buffered for terminal types 1, 2 and 6 in every Attendere
                    ' case, including case 3 where the gate was opened.
                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                        'BUFFER TERMINALI
                        Ritorno = Buffer_Terminali(1, IndTerminale, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                    End If
                Else
                    ' Allowed entrance: the relay opens when SegnaleVai is set, the OK text is
                    ' buffered, and the presence is saved with a last argument of 0.
                    DummyString = "INGRESSO CONSENTITO"
                    If SegnaleVai = True Then
                        Ritorno = Attiva_Rele(1, TipoTerminale)
                    End If

                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                        'BUFFER TERMINALI
                        Ritorno = Buffer_Terminali(1, IndTerminale, Chr(12) & "OK|ABILITATO", 2, Nothing, 0, 0)
                    End If

                    Ritorno = Salva_Presenza(Codice, DataOggi, DataOra_Registrazione, IndTerminale, StatoCliente, CSosp, Tessere_Marketing, ScadenzaPren, CognomeCliente, NomeCliente, NumCliFuturi, 0)
                End If

LabelVisualizza:
                ' Both staff and client scans arrive here. SedeDiIngresso is looked up again from
                ' nTerm, and VisualizzaDatiForm receives every flag computed above; for staff
                ' scans most client fields are still Nothing.
                SedeDiIngresso = DLookupQ("Descrizione", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(nTerm), Nothing)

                'VISUALIZZO TUTTE LE ENTRATE CON MODALITA' ENTRATE IRREGOLARI
                Ritorno = VisualizzaDatiForm(1, Nothing, Codice, CognomeCliente, NomeCliente, SubSede, DataOggi, DataOra_Registrazione, UltimaData_Presenza, ModAccesso, CodProdotto, Tessere_Marketing, StatoCliente, NomeFoto, ScadenzaPren, TipoAccesso, CSosp, ModUscita, CodConsulente, LungoDegente, FuoriOrarioFlag, StopFlag, Us_Sospeso, NotificaCliente, ContaEntrateSedeM, SedeDiIngresso, DummyString, nTerm, 0, Monitor_Aggiuntivo, NoteAccessi)

                'CANCELLA SOLO I RECORDS PER IL TERMINALE DELLA TESTATA
                If ContinuaAccesso Then
                    ' When ContinuaAccesso is set, the single row with Indirizzo 0 in
                    ' Stato_Terminali is replaced by the time TWait seconds from now, computed
                    ' through DateAddBW with the "s" interval.
                    SQL = "DELETE FROM Stato_Terminali WHERE Indirizzo=0"
                    RunCommandFromSQL(SQL, 30)
                    TimeFin = DateAddBW("s", TWait, TimeOfDay)
                    SQL = "INSERT INTO Stato_Terminali (Indirizzo,Ora_Invio) " & _
                          " VALUES (0," & Ora_SqlG(TimeFin) & ")"
                    RunCommandFromSQL(SQL, 30)
                End If

                rs = Nothing
                rsS = Nothing
            End If

        Catch ex1 As Exception
            ' The error text is accumulated in sError_Glo and not rethrown; nothing done before
            ' the failure is undone.
            sError_Glo = sError_Glo + GetErrorLog(ex1)
        End Try
    End Function

End Class
