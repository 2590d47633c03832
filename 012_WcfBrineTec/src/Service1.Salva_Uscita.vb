' Records an exit scan for a badge code read at a turnstile terminal and decides whether the exit
' relay opens. Codes starting with CO, IS, ME, FI, OP or ET take a staff path: it matches a
' pending exit marker, stamps Gestione_Personale, shows the data and logs to Log_Entrate. Every
' other code takes a client path: it finds the day's entry row in Controllo_Fascia_Oraria, applies
' time-band, money-card or points charges, logs the outcome and inserts or updates
' Gestione_Uscite. Both paths share class-level state such as SQL, Ritorno, nTerm, the relay flags
' and Codice_Tessera_Glo, and end by writing Stato_Terminali for the terminal address.
Imports System.Data.SqlClient

Partial Public Class Service1

    ''' <summary>
    ''' Returns 1 only when UscitaTerm is 1 and no exit marker exists for the day and terminal.
    ''' Every other outcome leaves the default 0, including an empty code and a caught exception.
    ''' Codice_Struttura is only forwarded to Credito_MoneyCard, and Ora_Uscita is the time written
    ''' to the logs and to Gestione_Uscite.
    ''' </summary>
    Private Function Salva_Uscita(ByVal Codice_Cliente As Object, ByVal Indirizzo As Integer, ByVal TipoTerminale As Integer, ByVal Data_Uscita As Object, ByVal Ora_Uscita As Object, Optional ByVal Codice_Struttura As Object = Nothing) As Integer
        ' Untyped locals are late-bound Object values. Many are filled on only one path and stay
        ' Nothing otherwise, so on the staff path VisualizzaDatiForm receives Nothing for most of
        ' them.
        Dim Data_Ingresso
        Dim Ora_Ingresso
        Dim Data_Attuale
        Dim Ora_Attuale

        Dim Cognome
        Dim Nome
        Dim IndirizzoCli

        Dim IngressoProf

        Dim Credito_LBT
        Dim FotoCli
        Dim StatoCli
        Dim FDStato

        Dim CodConsulente
        Dim CodiceIscrizione
        Dim CodiceAbbonamento

        Dim OraDa_Irr
        Dim OraoreInt

        Dim Scadenza

        Dim ArrDesArt
        Dim Descrizione
        Dim Descrizione_Sql
        Dim EsisteIrregolarita
        Dim CanconfirmOperator
        Dim IDAbbonamento
        Dim VerifyEntry

        ' IndTerminale, Punti and IDEntrata come from the matched exit-marker row. CodiciTerminali
        ' and CodiciTerminaliUscita hold SQL list fragments used with IN. ContinuaStr marks that a
        ' terminal grouping narrows the client queries.
        Dim IndTerminale As Integer
        Dim Punti As Integer
        Dim CodiciTerminali As String
        Dim CodiciTerminaliUscita As String
        Dim ContinuaStr As Boolean
        Dim EntrataOK As Boolean
        Dim IDEntrata As Long

        ' Tariff fields read from a Dettaglio_Terminali_Punti row of Tipo 3. They stay Nothing
        ' when no row matches, or when the matching row's weekday rule fails.
        Dim Imp_Orario
        Dim Unita_Minima
        Dim Importo_Frazionamento_Orario
        Dim Importo_Frazionamento
        Dim Tolleranza_Riscatto_Orario

        Try
            ' When Nullo_Vuoto holds for the code, the whole body is skipped, Stato_Terminali is
            ' not touched and the function returns 0.
            If Not Nullo_Vuoto(Codice_Cliente) Then

                Dim Rs As SqlDataReader
                Dim ExitCode As Integer
                Dim stato As Integer
                Dim DaOra
                Dim Tipo_Prof
                Dim CodicePersonale
                Dim DescrizioneFrase
                Dim Abilita_Uscita_Personale
                Dim IntervalloAggiornamentoTerm
                Dim ManagedBusy
                Dim ImportoDaScalare
                Dim NumMinuti
                Dim IDTerminaleEntrata
                Dim Data_Registrazione
                Dim RitornoMetodoStr As Integer
                Dim PuntiTolleranza As Integer
                Dim Num_Minuti As Integer
                Dim IDTerminale As Integer
                Dim ID_Presenza As Integer
                Dim PuntiImporto As Long
                Dim Nome_Funzione_Chiamata As String
                Dim DayWeek As Integer
                Dim QUnitaMinima
                Dim QFrazMin
                Dim DayHoliday

                '------------------------------------------------
                'cerco in quali tabelle trovare i nominativi standad
                '------------------------------------------------
                Dim GestionePuntiTerminali As Boolean = Gestione_PuntiTerm
                ' UscitaForzata is assigned only here. While it is False the client path runs the
                ' entry lookup and the checks, and the Else branch that forces ExitCode 0 does not
                ' run.
                Dim UscitaForzata As Boolean = False
                ' The upper-cased copy drives the prefix test, the registry lookups and every
                ' staff-path query. The client path uses Codice_Cliente as received, except in the
                ' marker clean-up at its end.
                Dim CodiceClienteMaiuscolo = UCase(Codice_Cliente)
                ' The two-letter prefix picks which staff registry to read and sets Tipo_Prof from
                ' 1 to 6. Any other prefix reads nothing here and is handled as a client further
                ' down. Example: 'is0042' becomes 'IS0042', selects Anagrafica_Istruttori and sets
                ' Tipo_Prof to 2.
                Select Case Left(CodiceClienteMaiuscolo, 2)
                    Case "CO"

                        Tipo_Prof = 1

                        SQL = "SELECT TOP 1 Codice_Consulente, Cognome, Nome, Ingresso "
                        SQL = SQL & " FROM Anagrafica_Consulenti "
                        SQL = SQL & " WHERE Codice_Consulente=" & CChrQ(CodiceClienteMaiuscolo)
                        Rs = GetReaderFromSQL(SQL, 30)
                        ' TOP 1 limits the loop to at most one row. When no registry row exists,
                        ' CodicePersonale, Cognome, Nome and IngressoProf keep Nothing, and the
                        ' staff path still runs with those values.
                        If Rs.HasRows Then
                            While Rs.Read
                                CodicePersonale = Rs.Item("Codice_Consulente")
                                Cognome = Rs.Item("Cognome")
                                Nome = Rs.Item("Nome")

                                ' Ingresso later decides whether a staff exit fires the go relay:
                                ' Attiva_Rele(1, ...) is called only when this value is nonzero
                                ' and SegnaleVai is set.
                                IngressoProf = Rs.Item("Ingresso")
                            End While
                        End If
                        ' Each reader is closed before the next query reuses Rs.
                        Rs.Close()

                    Case "IS"

                        Tipo_Prof = 2

                        ' Same lookup as the CO case, against the instructor registry. The
                        ' remaining cases differ only in table, key column and Tipo_Prof.
                        SQL = "SELECT TOP 1 Codice_Istruttore, Cognome, Nome, Ingresso "
                        SQL = SQL & " FROM Anagrafica_Istruttori "
                        SQL = SQL & " WHERE Codice_Istruttore=" & CChrQ(CodiceClienteMaiuscolo)
                        Rs = GetReaderFromSQL(SQL, 30)
                        If Rs.HasRows Then
                            While Rs.Read
                                CodicePersonale = Rs.Item("Codice_Istruttore")
                                Cognome = Rs.Item("Cognome")
                                Nome = Rs.Item("Nome")

                                IngressoProf = Rs.Item("Ingresso")
                            End While
                        End If
                        Rs.Close()

                    Case "ME"

                        Tipo_Prof = 3

                        SQL = "SELECT TOP 1 Codice_Medico, Cognome, Nome, Ingresso "
                        SQL = SQL & " FROM Anagrafica_Medici "
                        SQL = SQL & " WHERE Codice_Medico=" & CChrQ(CodiceClienteMaiuscolo)
                        Rs = GetReaderFromSQL(SQL, 30)
                        If Rs.HasRows Then
                            While Rs.Read
                                CodicePersonale = Rs.Item("Codice_Medico")
                                Cognome = Rs.Item("Cognome")
                                Nome = Rs.Item("Nome")

                                IngressoProf = Rs.Item("Ingresso")
                            End While
                        End If
                        Rs.Close()

                    Case "FI"

                        Tipo_Prof = 4

                        SQL = "SELECT TOP 1 Codice_Fisioterapista, Cognome, Nome, Ingresso "
                        SQL = SQL & " FROM Anagrafica_Fisioterapisti "
                        SQL = SQL & " WHERE Codice_Fisioterapista=" & CChrQ(CodiceClienteMaiuscolo)
                        Rs = GetReaderFromSQL(SQL, 30)
                        If Rs.HasRows Then
                            While Rs.Read
                                CodicePersonale = Rs.Item("Codice_Fisioterapista")
                                Cognome = Rs.Item("Cognome")
                                Nome = Rs.Item("Nome")

                                IngressoProf = Rs.Item("Ingresso")
                            End While
                        End If
                        Rs.Close()

                    Case "OP"

                        Tipo_Prof = 5

                        SQL = "SELECT TOP 1 Codice_Operatore, Cognome, Nome, Ingresso "
                        SQL = SQL & " FROM Anagrafica_Operatori "
                        SQL = SQL & " WHERE Codice_Operatore=" & CChrQ(CodiceClienteMaiuscolo)
                        Rs = GetReaderFromSQL(SQL, 30)
                        If Rs.HasRows Then
                            While Rs.Read
                                CodicePersonale = Rs.Item("Codice_Operatore")
                                Cognome = Rs.Item("Cognome")
                                Nome = Rs.Item("Nome")

                                IngressoProf = Rs.Item("Ingresso")
                            End While
                        End If
                        Rs.Close()

                    Case "ET"

                        Tipo_Prof = 6

                        SQL = "SELECT TOP 1 Codice_Estetista, Cognome, Nome, Ingresso "
                        SQL = SQL & " FROM Anagrafica_Estetisti "
                        SQL = SQL & " WHERE Codice_Estetista=" & CChrQ(CodiceClienteMaiuscolo)
                        Rs = GetReaderFromSQL(SQL, 30)
                        If Rs.HasRows Then
                            While Rs.Read
                                CodicePersonale = Rs.Item("Codice_Estetista")
                                Cognome = Rs.Item("Cognome")
                                Nome = Rs.Item("Nome")

                                IngressoProf = Rs.Item("Ingresso")
                            End While
                        End If
                        Rs.Close()

                End Select

                '------------------------------------------------

                IntervalloAggiornamentoTerm = Impostazioni(17)
                ' The value from setting 17 is added as seconds to the current time when the busy
                ' row in Stato_Terminali is rewritten; 2 is used when the setting is empty. The
                ' client path reads the same setting again.
                If Nullo_Vuoto(IntervalloAggiornamentoTerm) Then
                    IntervalloAggiornamentoTerm = 2
                End If

                Dim Demo As String = ""

                Demo = Format(Today, "ddd dd mmm") & " " & Format(Today, "h:mm")

                '-------------------------------------------------------
                Select Case Left(CodiceClienteMaiuscolo, 2)
                    ' Staff codes get an optional exit-marker check, Gestione_Personale stamping,
                    ' the display, a Log_Entrate row and a busy-row refresh. No charge or
                    ' time-band check applies to them.
                    Case "CO", "IS", "ME", "FI", "OP", "ET"

                        'Controllo se uscita è consentita.
                        If UscitaTerm = 1 Then
                            'Controllo Se Quell'utente ha effettuato una ENTRATA.
                            SQL = "SELECT TOP 1 Ora_Presenza "
                            ' With UscitaTerm = 1 a staff exit needs a Modalita 2 row for this
                            ' code, the exit date and this terminal address. The first scan finds
                            ' none, stores such a row and returns 1. A second scan on the same day
                            ' and terminal finds it, deletes it and carries on, so staff scans
                            ' alternate between storing a marker and completing.
                            SQL = SQL & " FROM Controllo_Fascia_Oraria "
                            SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(CodiceClienteMaiuscolo)
                            SQL = SQL & " AND Data_Presenza=" & Data_SqlQ(Data_Uscita)
                            SQL = SQL & " AND Modalita=2"
                            SQL = SQL & " AND IndTerminale=" & Num_SqlQ(Indirizzo)
                            SQL = SQL & " ORDER BY Ora_Presenza "
                            Rs = GetReaderFromSQL(SQL, 30)
                            If Rs.HasRows Then
                                EntrataOK = True
                                'Controllo se devo far lampeggiare il led luminoso
                                If NReleUscita > 0 Then
                                    ' NReleVai takes the configured exit relay number only when
                                    ' one is set, that is when NReleUscita is above 0.
                                    NReleVai = NReleUscita
                                End If
                                ' The delete has no date condition, so every Modalita 2 row for
                                ' this code and terminal is removed, not only today's.
                                SQL = "DELETE FROM Controllo_Fascia_Oraria "
                                SQL = SQL & " WHERE Codice_Cliente = " & CChrQ(CodiceClienteMaiuscolo)
                                SQL = SQL & " AND Modalita=2"
                                SQL = SQL & " AND IndTerminale=" & Num_SqlQ(Indirizzo)
                                Call RunCommandFromSQL(SQL, 30)
                            End If
                            Rs.Close()
                            ' EntrataOK is set only inside the marker check, so here it is False
                            ' exactly when the marker was missing.
                            If Not EntrataOK Then
                                'Non ci sono entrate, allora segnalo errore
                                SQL = "INSERT INTO Controllo_Fascia_Oraria (Modalita, Codice_Cliente, Data_Presenza, Ora_Presenza, IndTerminale) "
                                ' The stored marker carries the time from TimeBW rather than the
                                ' Ora_Uscita passed in.
                                SQL = SQL & " VALUES (2, " & CChrQ(CodiceClienteMaiuscolo) & ", " & Data_SqlQ(Data_Uscita) & ", " & Ora_SqlG(TimeBW()) & ", " & Num_SqlQ(Indirizzo) & ")"
                                Call RunCommandFromSQL(SQL, 30)
                                Salva_Uscita = 1
                                Exit Function
                            End If
                        End If

                        'Controllo i consulenti che hanno uscita tolleranza  -- 0 No / 1 Sì / 2 = tutti
                        '-------------------------------------------------------------------------------
                        If PersonaleTerm <> 0 Then
                            Dim Data_UscitaUPDATE = Nothing
                            Dim ID_CodicePersoanleUPDATE = Nothing
                            Dim Ora_EntrataUscita = Nothing
                            Dim Ora_UscitaEntrata = Nothing

                            ' With PersonaleTerm nonzero the staff record in Gestione_Personale is
                            ' stamped. The aggregate returns one row even for a code with no
                            ' history, so MaxID and MaxData then come back empty rather than
                            ' absent. The two maxima are computed independently of each other.
                            SQL = "SELECT Max(ID) AS MaxID, Max(Data_EntrataUscita) AS MaxData "
                            SQL = SQL & " FROM Gestione_Personale "
                            SQL = SQL & " WHERE Codice=" & CChrQ(CodiceClienteMaiuscolo)
                            Rs = GetReaderFromSQL(SQL, 30)
                            If Rs.HasRows Then
                                While Rs.Read
                                    Data_UscitaUPDATE = Rs.Item("MaxData")
                                    ID_CodicePersoanleUPDATE = Rs.Item("MaxID")
                                End While
                            End If
                            Rs.Close()

                            ' An empty latest date becomes Date.MinValue, which cannot equal
                            ' Today. A code with no Gestione_Personale row therefore takes the
                            ' first branch and only fires the relay.
                            If Nullo_Vuoto(Data_UscitaUPDATE) Then Data_UscitaUPDATE = Date.MinValue

                            ' When the latest record is not from today no row is updated. Only the
                            ' relay may open, and the text passed on is USCITA PERSONALE.
                            If Nullo_Vuoto(Data_UscitaUPDATE) Or (Data_UscitaUPDATE <> Today) Then

                                Descrizione_Sql = "USCITA PERSONALE"

                                If IngressoProf <> 0 Then
                                    If SegnaleVai = True Then
                                        Ritorno = Attiva_Rele(1, TipoTerminale)
                                    End If
                                End If

                            Else

                                '-------------------------
                                SQL = "SELECT TOP 1 Ora_EntrataUscita, Ora_UscitaEntrata "
                                ' Today's record is read again through MaxID to see whether its
                                ' exit time is already set.
                                SQL = SQL & " FROM Gestione_Personale "
                                SQL = SQL & " WHERE ID=" & Num_SqlQ(ID_CodicePersoanleUPDATE)
                                Rs = GetReaderFromSQL(SQL, 30)
                                If Rs.HasRows Then
                                    While Rs.Read
                                        Ora_EntrataUscita = Rs.Item("Ora_EntrataUscita")
                                        Ora_UscitaEntrata = Rs.Item("Ora_UscitaEntrata")
                                    End While
                                End If
                                Rs.Close()

                                ' Only the first exit of the day on that record is stamped. An
                                ' empty Ora_UscitaEntrata gets the current time and terminal
                                ' nTerm, and a later scan finds it filled and just opens the
                                ' relay. Example: a record with entry 08:00 and no exit, scanned
                                ' at 17:30, gets 17:30; a scan at 17:45 leaves 17:30 in place.
                                If Nullo_Vuoto(Ora_UscitaEntrata) Then
                                    '--------------
                                    Descrizione = "USCITA PERSONALE REGISTRATA"
                                    Descrizione_Sql = "USCITA PERSONALE"
                                    '---------------
                                    SQL = "UPDATE Gestione_Personale "
                                    SQL = SQL & " SET Ora_UscitaEntrata=" & Ora_SqlG(TimeOfDay) & ", IndTerminale_U=" & nTerm
                                    SQL = SQL & " WHERE ID=" & Num_SqlQ(ID_CodicePersoanleUPDATE)
                                    Call RunCommandFromSQL(SQL, 30)


                                    ' The USCITA / REGISTRATA text is queued only for terminal
                                    ' types 1, 2 and 6, led by vbFormFeed with '|' joining the
                                    ' parts.
                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                        Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "USCITA" & "|" & "REGISTRATA", 2, Nothing, 0, 0)
                                    End If

                                    If IngressoProf <> 0 Then
                                        If SegnaleVai = True Then
                                            Ritorno = Attiva_Rele(1, TipoTerminale)
                                        End If
                                    End If

                                Else

                                    Descrizione_Sql = "USCITA PERSONALE"

                                    If IngressoProf <> 0 Then
                                        If SegnaleVai = True Then
                                            Ritorno = Attiva_Rele(1, TipoTerminale)
                                        End If
                                    End If

                                End If

                            End If

                        Else
                            ' With PersonaleTerm at 0 Gestione_Personale is not touched. The relay
                            ' rule on IngressoProf and SegnaleVai is the same as in the other
                            ' staff branches.
                            If IngressoProf <> 0 Then
                                If SegnaleVai = True Then
                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                End If
                            End If
                            Descrizione_Sql = "USCITA PERSONALE"
                        End If

                        ' The staff path always refreshes the busy row below. On the client path
                        ' ManagedBusy depends on Abilita_Uscita_Personale and ExitCode.
                        ManagedBusy = True

                        '--------------------------------------------------------------
                        Nome_Funzione_Chiamata = DLookupQ("Descrizione", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(nTerm), Nothing)

                        ' VisualizzaDatiForm receives USCITA PERSONALE in Descrizione_Sql before
                        ' the role label below overwrites it, so the display and the log show
                        ' different texts. The terminal description looked up by nTerm feeds both
                        ' this call and the Struttura_Ingresso column.
                        Ritorno = VisualizzaDatiForm(1, Nothing, Codice_Cliente, Cognome, Nome, IndirizzoCli, Data_Attuale, Ora_Attuale, Data_Ingresso, Ora_Ingresso, CodiceAbbonamento, ArrDesArt, StatoCli, FotoCli, Scadenza, FDStato, CodiceIscrizione, Descrizione, CodConsulente, Credito_LBT, EsisteIrregolarita, OraoreInt, 0, IDAbbonamento, VerifyEntry, Nome_Funzione_Chiamata, Descrizione_Sql, nTerm, CanconfirmOperator, 0, "")

                        ' Descrizione_Sql is replaced by the role label for the prefix. Every
                        ' prefix that reaches this branch is in the list, so the earlier text is
                        ' never what gets logged.
                        If Left(CodiceClienteMaiuscolo, 2) = "CO" Then
                            Descrizione_Sql = "VENDITORE"
                        ElseIf Left(CodiceClienteMaiuscolo, 2) = "IS" Then
                            Descrizione_Sql = "ISTRUTTORE"
                        ElseIf Left(CodiceClienteMaiuscolo, 2) = "ME" Then
                            Descrizione_Sql = "MEDICO"
                        ElseIf Left(CodiceClienteMaiuscolo, 2) = "FI" Then
                            Descrizione_Sql = "FISIOTERAPISTA"
                        ElseIf Left(CodiceClienteMaiuscolo, 2) = "OP" Then
                            Descrizione_Sql = "OPERATORE"
                        ElseIf Left(CodiceClienteMaiuscolo, 2) = "ET" Then
                            Descrizione_Sql = "ESTETISTA"
                        End If
                        ' The staff log row stores the uppercase code, the registry names (Nothing
                        ' if the lookup failed), the exit date and time passed in, nTerm as
                        ' terminal and Uscita = 1.
                        SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Uscita,Struttura_Ingresso) "
                        SQL = SQL & " VALUES (" & CChrQ(CodiceClienteMaiuscolo) & "," & CChrQ(Cognome) & "," & CChrQ(Nome) & "," & Data_SqlQ(Data_Uscita) & "," & Ora_SqlG(Ora_Uscita) & "," & CChrQ(Descrizione_Sql) & "," & Num_SqlQ(nTerm) & ",1," & CChrQ(Nome_Funzione_Chiamata) & ")"
                        Call RunCommandFromSQL(SQL, 30)
                        '--------------------------------------------------------------

                        If ManagedBusy Then
                            ' Deleting before inserting leaves exactly one Stato_Terminali row at
                            ' Indirizzo 0, whose Ora_Invio is now plus the interval. Example: an
                            ' interval of 2 at 14:10:00 stores 14:10:02.
                            SQL = "DELETE FROM Stato_Terminali WHERE Indirizzo=0"
                            Call RunCommandFromSQL(SQL, 30)
                            Dim Ora_Invio = DateAddBW("s", IntervalloAggiornamentoTerm, TimeOfDay)
                            SQL = "INSERT INTO Stato_Terminali (Indirizzo,Ora_Invio) "
                            SQL = SQL & " VALUES (0," & Ora_SqlG(Ora_Invio) & ")"
                            Call RunCommandFromSQL(SQL, 30)
                        End If

                    ' Client codes are every code whose prefix is not one of the six staff
                    ' prefixes.
                    Case Else

                        'Controllo se uscita è consentita.
                        If UscitaTerm = 1 Then
                            'Controllo Se Quell'utente ha effettuato una ENTRATA.
                            SQL = "SELECT TOP 1 Ora_Presenza "
                            ' Same marker check as for staff, with the Codice_Bis filter added. A
                            ' missing marker returns 1 without storing anything, so a client needs
                            ' a Modalita 2 row that this method does not create.
                            SQL = SQL & " FROM Controllo_Fascia_Oraria "
                            SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                            SQL = SQL & " AND Data_Presenza=" & Data_SqlQ(Data_Uscita)
                            SQL = SQL & " AND Modalita=2"
                            SQL = SQL & " AND IndTerminale=" & Num_SqlQ(Indirizzo)
                            ' The Codice_Bis filter, repeated in every client query, accepts three
                            ' kinds of row: Codice_Bis at most 20 characters and equal to
                            ' Codice_Tessera_Glo, Codice_Bis longer than 20 characters, or
                            ' Codice_Bis equal to the client code. Example: with card 'A1' and
                            ' code 'C9', a row holding 'B2' is rejected, 'A1' or 'C9' passes, and
                            ' a 25-character value passes whatever it holds.
                            SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                            SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & ")) "
                            SQL = SQL & " ORDER BY Ora_Presenza "
                            Rs = GetReaderFromSQL(SQL, 30)
                            If Rs.HasRows Then
                                EntrataOK = True
                                'Controllo se devo far lampeggiare il led luminoso
                                If NReleUscita > 0 Then
                                    NReleVai = NReleUscita
                                End If
                            End If
                            Rs.Close()
                            If Not EntrataOK Then
                                Salva_Uscita = 1
                                Exit Function
                            End If
                        End If

                        ' Setting 16 defaults to 1 and setting 17 to 2. An
                        ' Abilita_Uscita_Personale of 3 lets the go relay fire on an out-of-band
                        ' exit when setting 103 is on. A value of 1 stops the busy-row refresh
                        ' when the exit is not clean.
                        Abilita_Uscita_Personale = Impostazioni(16)
                        If Nullo_Vuoto(Abilita_Uscita_Personale) Then Abilita_Uscita_Personale = 1
                        IntervalloAggiornamentoTerm = Impostazioni(17)
                        If Nullo_Vuoto(IntervalloAggiornamentoTerm) Then IntervalloAggiornamentoTerm = 2

                        '-----------------------------------------------------------------
                        '-----------------------------------------------------------------
                        'LE ENTRATE E LE USCITE AVVENGONO SULLO STESSO TERMINALE
                        ExitCode = 0
                        Demo = Format(Today, "ddd dd mmm") & " " & Format(TimeOfDay, "h:mm")
                        ' Weekday with vbMonday numbers Monday 1 through Sunday 7, the scale that
                        ' DDSettimana values 1 to 7 are compared with. A nonzero DayHoliday lets
                        ' DDSettimana 8 rows apply.
                        DayWeek = Weekday(Today, vbMonday)
                        DayHoliday = Giorno_Festivo(0, Today, Nothing, Nothing) 'cerco festività
                        ' Log_Terminali runs before any decision, so it is reached whatever the
                        ' later outcome of the exit.
                        Ritorno = Log_Terminali(Codice_Cliente, Indirizzo, Nothing, Codice_Tessera_Glo, 2, 0)
                        '-----------------------------------------------------------------
                        '-----------------------------------------------------------------
                        'cerco eventuale fascia raggruppamento relativa al terminale e al punto uscita selezionato
                        If Not UscitaForzata Then

                            ' RitornoMetodoStr picks how the entry row is matched. It is 2 when
                            ' UscitaTerm is 1 (only this terminal), and 1 when this terminal
                            ' appears as ID_Terminale in Dettaglio_Terminali_Uscita (its linked
                            ' entry terminals). Otherwise it is 0, with no terminal filter.
                            If UscitaTerm = 1 Then
                                RitornoMetodoStr = 2
                            Else
                                SQL = "SELECT TOP 1 Dettaglio_Terminali_Uscita.ID "
                                SQL = SQL & " FROM Dettaglio_Terminali_Uscita INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Uscita.ID_Terminale = Dettaglio_Terminali.ID "
                                SQL = SQL & " WHERE Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(Indirizzo)
                                Rs = GetReaderFromSQL(SQL, 30)
                                If Rs.HasRows Then
                                    RitornoMetodoStr = 1
                                Else
                                    RitornoMetodoStr = 0
                                End If
                                Rs.Close()
                            End If

                            Select Case RitornoMetodoStr

                                Case 0 'non c'è il metodo di raggruppamento delle fasce orarie, cerco i record di entrata più prossimi possibili a quello di uscita

                                    ContinuaStr = False
                                    ' TOP 1 with ascending Ora_Presenza takes the earliest
                                    ' Modalita 2 row of the exit date, on any terminal.
                                    SQL = "SELECT TOP 1 ID, AOre, ID_Presenza, Data_Presenza, Ora_Presenza, IndTerminale, Punti, ID_Entrata "
                                    SQL = SQL & " FROM Controllo_Fascia_Oraria "
                                    SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                                    SQL = SQL & " AND Data_Presenza=" & Data_SqlQ(Data_Uscita)
                                    SQL = SQL & " AND Modalita=2 "
                                    SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                    SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & ")) "
                                    SQL = SQL & " ORDER BY Ora_Presenza"

                                Case 1 'c'è il raggruppamento sul terminale, cerco il raggruppamento

                                    ContinuaStr = True
                                    ' IDTerminale is this terminal's ID. CodiciTerminali becomes a
                                    ' subquery listing the addresses of the entry terminals linked
                                    ' to it.
                                    IDTerminale = DLookupQ("ID", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(Indirizzo), Nothing)
                                    CodiciTerminali = "(" & "SELECT Indirizzo " &
                                                      " FROM Dettaglio_Terminali INNER JOIN Dettaglio_Terminali_Uscita ON Dettaglio_Terminali.ID = Dettaglio_Terminali_Uscita.ID_Terminale_Entrata " &
                                                      " WHERE Dettaglio_Terminali_Uscita.ID_Terminale=" & Num_SqlQ(IDTerminale) & ")"

                                    SQL = "SELECT TOP 1 ID, AOre, ID_Presenza, Data_Presenza, Ora_Presenza, IndTerminale, Punti, ID_Entrata "
                                    SQL = SQL & " FROM Controllo_Fascia_Oraria "
                                    SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                                    SQL = SQL & " AND Data_Presenza=" & Data_SqlQ(Data_Uscita)
                                    SQL = SQL & " AND Modalita=2 "
                                    SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                    SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & ")) "
                                    ' Rows with IndTerminale 0 match in every grouped query,
                                    ' alongside the listed addresses.
                                    SQL = SQL & " AND (IndTerminale IN " & CodiciTerminali & " OR IndTerminale=0)"
                                    SQL = SQL & " ORDER BY Ora_Presenza"

                                    ' CodiciTerminaliUscita lists the address of every exit
                                    ' terminal that shares an entry terminal with this one, this
                                    ' terminal included. It widens the existing-exit checks, so an
                                    ' exit already stored on a sibling terminal is updated rather
                                    ' than added again.
                                    CodiciTerminaliUscita = "(" & "SELECT Dettaglio_Terminali.Indirizzo " &
                                                            " FROM Dettaglio_Terminali_Uscita INNER JOIN Dettaglio_Terminali_Uscita AS Dettaglio_Terminali_Uscita_1 ON Dettaglio_Terminali_Uscita.ID_Terminale_Entrata=Dettaglio_Terminali_Uscita_1.ID_Terminale_Entrata " &
                                                            " INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Uscita_1.ID_Terminale=dbo.Dettaglio_Terminali.ID " &
                                                            " WHERE Dettaglio_Terminali_Uscita.ID_Terminale=" & Num_SqlQ(IDTerminale) & ")"

                                Case 2 'c'è il raggruppamento sulla struttura, cerco il raggruppamento

                                    ContinuaStr = True
                                    IDTerminale = DLookupQ("ID", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(Indirizzo), Nothing)
                                    ' With UscitaTerm = 1 both lists hold only this address, e.g.
                                    ' '(12)' for address 12.
                                    CodiciTerminali = "(" & Indirizzo & ")"

                                    SQL = "SELECT TOP 1 ID, AOre, ID_Presenza, Data_Presenza, Ora_Presenza, IndTerminale, Punti, ID_Entrata "
                                    SQL = SQL & " FROM Controllo_Fascia_Oraria "
                                    SQL = SQL & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                                    SQL = SQL & " AND Data_Presenza=" & Data_SqlQ(Data_Uscita)
                                    SQL = SQL & " AND Modalita=2 "
                                    SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                    SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & ")) "
                                    SQL = SQL & " AND (IndTerminale IN " & CodiciTerminali & " OR IndTerminale=0)"
                                    SQL = SQL & " ORDER BY Ora_Presenza"

                                    CodiciTerminaliUscita = "(" & Indirizzo & ")"

                            End Select

                            ' The matched row supplies the band end AOre, the entry date and time,
                            ' the entry terminal, the Punti flag and ID_Entrata; ID_Presenza takes
                            ' the row's ID column. No match sets ExitCode 2. That code later shows
                            ' ENTRATA NON REGISTRATA and blocks the Gestione_Uscite write.
                            Rs = GetReaderFromSQL(SQL, 30)
                            If Rs.HasRows Then
                                While Rs.Read

                                    OraDa_Irr = Rs.Item("AOre")
                                    ID_Presenza = Rs.Item("ID")
                                    Data_Ingresso = Rs.Item("Data_Presenza")
                                    Ora_Ingresso = Rs.Item("Ora_Presenza")
                                    IndTerminale = Rs.Item("IndTerminale")
                                    Punti = Rs.Item("Punti")
                                    IDEntrata = Rs.Item("ID_Entrata")

                                End While
                            Else
                                ExitCode = 2
                            End If
                            Rs.Close()

                            Select Case RitornoMetodoStr

                                Case 0 'non c'è il metodo di raggruppamento delle fasce orarie, cerco i record di entrata più prossimi possibili a quello di uscita

                                    'Controllo se il penultimo ingresso è effettivamente un'entrata in modo che sia valido
                                    'Senza questo controllo, nel batch ci sarebbe un tempo Ingresso e Uscita uguall
                                    SQL = "SELECT TOP 1 Controllo_Fascia_Oraria.ID_Entrata "
                                    SQL = SQL & " FROM Controllo_Fascia_Oraria "
                                    SQL = SQL & " WHERE Modalita=1 And Codice_Cliente=" & CChrQ(Codice_Cliente)
                                    SQL = SQL & " And Data_Presenza=" & Data_SqlQ(Today)
                                    SQL = SQL & " And ((DaOre Is Null) OR (DaOre<=" & Ora_SqlG(TimeOfDay)
                                    SQL = SQL & " And AOre>=" & Ora_SqlG(TimeOfDay) & ")) "
                                    SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                    SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & "))"

                                Case Else

                                    'Controllo se il penultimo ingresso è effettivamente un'entrata in modo che sia valido
                                    'Senza questo controllo, nel batch ci sarebbe un tempo Ingresso e Uscita uguall
                                    SQL = "SELECT TOP 1 Controllo_Fascia_Oraria.ID_Entrata "
                                    SQL = SQL & " FROM Controllo_Fascia_Oraria "
                                    SQL = SQL & " WHERE Modalita=1 And Codice_Cliente=" & CChrQ(Codice_Cliente)
                                    SQL = SQL & " And Data_Presenza=" & Data_SqlQ(Today)
                                    SQL = SQL & " And ((DaOre Is Null) OR (DaOre<=" & Ora_SqlG(TimeOfDay)
                                    SQL = SQL & " And AOre>=" & Ora_SqlG(TimeOfDay) & ")) "
                                    SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                    SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & ")) "
                                    SQL = SQL & " AND (IndTerminale IN " & CodiciTerminali & " OR IndTerminale=0)"

                            End Select

                            ' When such a row exists the exit is accepted at once: the go relay
                            ' fires, type 6 terminals show CONSENTITA, and Gestione_Uscite gets an
                            ' insert or update. The jump to Aggiorna_Stato then skips charges,
                            ' display, the Log_Entrate row and the marker clean-up.
                            Rs = GetReaderFromSQL(SQL, 30)
                            If Rs.HasRows Then
                                While Rs.Read
                                    If SegnaleVai = True Then
                                        Ritorno = Attiva_Rele(1, TipoTerminale)
                                    End If
                                    If TipoTerminale = 6 Then
                                        Call BWSendMsg(Indirizzo, vbFormFeed & "USCITA" & "|" & "CONSENTITA", 0)
                                    End If
                                    If ContinuaStr Then
                                        ' In grouped mode the existence check looks at exits
                                        ' stored on any sibling exit terminal, while the update
                                        ' itself matches only code, date and ID_Entrata. This
                                        ' short-path insert leaves Fuori_Orario out.
                                        If DExistsQ("*", "Gestione_Uscite", "Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(Rs.Item("ID_Entrata")) & " AND IndTerminale IN " & CodiciTerminaliUscita) = 0 Then
                                            SQL = "INSERT INTO Gestione_Uscite (Codice_Cliente, " &
                                                                              "                    Data_Uscita, " &
                                                                              "                  Ora_Uscita, " &
                                                                              "                      ID_Entrata, " &
                                                                              "Codice_Centro, " &
                                                                              "IndTerminale, " &
                                                                              "Codice_Tessera) " &
                                                  " VALUES (                " & CChrQ(Codice_Cliente) & ", " & Data_SqlQ(Data_Uscita) & ", " & Ora_SqlG(Ora_Uscita) & ", " & Num_SqlQ(Rs.Item("ID_Entrata")) & ", " & CChrQ(Codice_Centro_DB) & ", " & Num_SqlQ(Indirizzo) & ", " & CChrQ(Codice_Tessera_Glo) & ") "
                                            Call RunCommandFromSQL(SQL, 30)
                                        Else
                                            SQL = "UPDATE Gestione_Uscite " & " SET Ora_Uscita=" & Ora_SqlG(Ora_Uscita) & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(Rs.Item("ID_Entrata"))
                                            Call RunCommandFromSQL(SQL, 30)
                                        End If
                                    Else
                                        ' Ungrouped mode checks code, date and ID_Entrata with no
                                        ' terminal condition.
                                        If DExistsQ("*", "Gestione_Uscite", "Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(Rs.Item("ID_Entrata"))) = 0 Then
                                            SQL = "INSERT INTO Gestione_Uscite (Codice_Cliente, " &
                                                                              "                    Data_Uscita, " &
                                                                              "                  Ora_Uscita, " &
                                                                              "                      ID_Entrata, " &
                                                                              "Codice_Centro, " &
                                                                              "IndTerminale, " &
                                                                              "Codice_Tessera) " &
                                                  " VALUES (                " & CChrQ(Codice_Cliente) & ", " & Data_SqlQ(Data_Uscita) & ", " & Ora_SqlG(Ora_Uscita) & ", " & Num_SqlQ(Rs.Item("ID_Entrata")) & ", " & CChrQ(Codice_Centro_DB) & ", " & Num_SqlQ(Indirizzo) & ", " & CChrQ(Codice_Tessera_Glo) & ") "
                                            Call RunCommandFromSQL(SQL, 30)
                                        Else
                                            SQL = "UPDATE Gestione_Uscite " & " SET Ora_Uscita=" & Ora_SqlG(Ora_Uscita) & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(Rs.Item("ID_Entrata"))
                                            Call RunCommandFromSQL(SQL, 30)
                                        End If
                                    End If
                                End While
                                Rs.Close()
                                ' Rs is closed here because the jump bypasses the Close that
                                ' follows the If.
                                GoTo Aggiorna_Stato
                            End If
                            Rs.Close()
                            '-----------------------------------------------------------------
                            '-----------------------------------------------------------------

                            'CONTROLLO TEMPORALE
                            If ExitCode = 0 Then
                                ' Checks run only when an entry row was found (ExitCode 0).
                                ' Without Gestione_PuntiTerm the band end AOre decides. With it, a
                                ' row with Punti = 0 uses the same band rule and any other row is
                                ' charged in points.
                                If Not GestionePuntiTerminali Then

                                    'SEMAFORO VERDE - Non vengono scalati punti ma si lavora con una ora di fuori orario.
                                    If Nullo_Vuoto(OraDa_Irr) Then  'Se Fascia oraria non definita

                                        ' With no band end on the entry row, only method 1
                                        ' (grouped terminals) charges by time from the Tipo 3
                                        ' tariff. Methods 0 and 2 just open the relay.
                                        If RitornoMetodoStr = 1 Then

                                            IDTerminaleEntrata = DLookupQ("ID", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(IndTerminale), Nothing)

                                            ImportoDaScalare = 0

                                            'Calcolo il Numero di minuti di permanenza (in Fascia Oraria)
                                            NumMinuti = DateDiff("n", Ora_Ingresso, Ora_Uscita)
                                            ' Minutes of stay run from the entry time to the exit
                                            ' time passed in. The tariff row is the one for this
                                            ' exit terminal whose band holds the entry time and
                                            ' whose validity covers the entry date, newest
                                            ' validity first. No row sets NumMinuti to -1, so
                                            ' nothing is charged and the relay opens.
                                            SQL = "SELECT TOP 1 Dettaglio_Terminali_Punti.DDSettimana, Dettaglio_Terminali_Punti.Importo, Dettaglio_Terminali_Punti.Unita_Min, Dettaglio_Terminali_Punti.Fraz_Min, Dettaglio_Terminali_Punti.Importo_Fraz, Dettaglio_Terminali_Punti.Tolleranza "
                                            SQL = SQL & " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale=Dettaglio_Terminali.ID "
                                            SQL = SQL & " WHERE Dettaglio_Terminali_Punti.Tipo=3 AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(Indirizzo)
                                            SQL = SQL & " AND Dettaglio_Terminali_Punti.Fascia_Ini<=" & Ora_SqlG(Ora_Ingresso)
                                            SQL = SQL & " AND Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(Ora_Ingresso)
                                            SQL = SQL & " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Data_Ingresso)
                                            SQL = SQL & " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Data_Ingresso) & ") " & " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC"
                                            Rs = GetReaderFromSQL(SQL, 30)
                                            If Rs.HasRows Then
                                                While Rs.Read
                                                    Dim giorn = Rs.Item("DDSettimana")
                                                    ' DDSettimana 0 applies on any day, 1 to 7 only on
                                                    ' the matching weekday, and 8 only when
                                                    ' Giorno_Festivo returned nonzero. A row whose day
                                                    ' rule fails leaves every tariff field Nothing.
                                                    If giorn = 0 Then
                                                        '-----------------
                                                        Imp_Orario = Rs.Item("Importo")
                                                        Unita_Minima = Rs.Item("Unita_Min")
                                                        Importo_Frazionamento_Orario = Rs.Item("Fraz_Min")
                                                        Importo_Frazionamento = Rs.Item("Importo_Fraz")
                                                        Tolleranza_Riscatto_Orario = Rs.Item("Tolleranza")
                                                    ElseIf giorn = 1 OrElse giorn = 2 OrElse giorn = 3 OrElse giorn = 4 OrElse giorn = 5 OrElse giorn = 6 OrElse giorn = 7 Then
                                                        If Rs.Item("DDSettimana") = DayWeek Then
                                                            '-----------------
                                                            Imp_Orario = Rs.Item("Importo")
                                                            Unita_Minima = Rs.Item("Unita_Min")
                                                            Importo_Frazionamento_Orario = Rs.Item("Fraz_Min")
                                                            Importo_Frazionamento = Rs.Item("Importo_Fraz")
                                                            Tolleranza_Riscatto_Orario = Rs.Item("Tolleranza")
                                                        End If
                                                    ElseIf giorn = 8 Then
                                                        If DayHoliday <> 0 Then
                                                            '-----------------
                                                            Imp_Orario = Rs.Item("Importo")
                                                            Unita_Minima = Rs.Item("Unita_Min")
                                                            Importo_Frazionamento_Orario = Rs.Item("Fraz_Min")
                                                            Importo_Frazionamento = Rs.Item("Importo_Fraz")
                                                            Tolleranza_Riscatto_Orario = Rs.Item("Tolleranza")
                                                        End If
                                                    End If
                                                End While
                                            Else
                                                NumMinuti = -1
                                            End If
                                            Rs.Close()

                                            '------------------------------------------
                                            If NumMinuti > 0 Then
                                                'Controllo quanti punti gli devo scalare.
                                                If NumMinuti <= Tolleranza_Riscatto_Orario Then
                                                    'Se i minuti di ritardo sono minori della tolleranza in Minuti allora
                                                    'non scalare niente nemmeno i Fuori-orario
                                                    ImportoDaScalare = 0
                                                ElseIf Unita_Minima > 0 Then
                                                    ' Whole minimum units are charged at Importo, at
                                                    ' least one. The leftover minutes, negative when the
                                                    ' stay was shorter than one unit, are then charged
                                                    ' in Fraz_Min blocks at Importo_Fraz, at least one
                                                    ' block, plus one more block if minutes above the
                                                    ' tolerance still remain. Example: 130 minutes,
                                                    ' tolerance 5, unit 60 at 3, block 15 at 1: two
                                                    ' units give 6, 10 minutes are left above the
                                                    ' tolerance, one block makes 7, and the leftover -5
                                                    ' ends it.
                                                    QUnitaMinima = Int(NumMinuti / Unita_Minima)
                                                    If QUnitaMinima = 0 Then QUnitaMinima = 1
                                                    ImportoDaScalare = ImportoDaScalare + (Imp_Orario * QUnitaMinima)
                                                    NumMinuti = NumMinuti - (QUnitaMinima * Unita_Minima)
                                                    If NumMinuti > 0 Then
                                                        If NumMinuti <= Tolleranza_Riscatto_Orario Then
                                                            ImportoDaScalare = ImportoDaScalare
                                                        ElseIf Importo_Frazionamento_Orario > 0 Then
                                                            QFrazMin = Int(NumMinuti / Importo_Frazionamento_Orario)
                                                            If QFrazMin = 0 Then QFrazMin = 1
                                                            ImportoDaScalare = ImportoDaScalare + (Importo_Frazionamento * QFrazMin)
                                                            NumMinuti = NumMinuti - (QFrazMin * Importo_Frazionamento_Orario)
                                                            If NumMinuti > 0 Then
                                                                If NumMinuti <= Tolleranza_Riscatto_Orario Then
                                                                    ImportoDaScalare = ImportoDaScalare
                                                                Else
                                                                    ImportoDaScalare = ImportoDaScalare + Importo_Frazionamento
                                                                End If
                                                            End If
                                                        Else
                                                            ' With Fraz_Min not positive, a single Importo_Fraz
                                                            ' covers any leftover above the tolerance.
                                                            ImportoDaScalare = ImportoDaScalare + Importo_Frazionamento
                                                        End If
                                                    End If
                                                Else
                                                    ' With no minimum unit the flat Importo is charged
                                                    ' once, whatever the length of the stay beyond the
                                                    ' tolerance. A stay within Tolleranza charges 0 but
                                                    ' still goes through the credit check.
                                                    ImportoDaScalare = Imp_Orario
                                                End If
                                                '------------------------------------------
                                                'Controllo credito disponibile per scalare
                                                If ImportoDaScalare >= 0 Then

                                                    'Potrebbe non esserci credito, in tal caso devo cacciare il Cliente dal Tornello.
                                                    If Credito_MoneyCard(1, Codice_Cliente, Codice_Struttura, ImportoDaScalare, Nothing, Nothing) > 0 Then

                                                        ' Credito_MoneyCard is first called with 1 and the
                                                        ' amount. Only a result above zero leads to the call
                                                        ' with 2 for the same amount and to the go relay.
                                                        ' Otherwise the stop relay fires and ExitCode 3
                                                        ' refuses the exit, which also skips the
                                                        ' Gestione_Uscite write and the marker clean-up.
                                                        Ritorno = Credito_MoneyCard(2, Codice_Cliente, Codice_Struttura, ImportoDaScalare, Nothing, Nothing)
                                                        If SegnaleVai = True Then
                                                            Ritorno = Attiva_Rele(1, TipoTerminale)
                                                        End If

                                                    Else

                                                        'Il Cliente non ha Credito Disponibile... Devo cacciarlo dal Tornello.
                                                        If SegnaleStop = True Then
                                                            Ritorno = Attiva_Rele(2, TipoTerminale)
                                                        End If
                                                        'Non devo emettere beep verde.

                                                        'Uscita non consentita
                                                        ExitCode = 3
                                                    End If
                                                End If

                                            ElseIf SegnaleVai = True Then
                                                ' A stay of zero minutes or less, or a missing
                                                ' tariff row, charges nothing and opens the relay.
                                                Ritorno = Attiva_Rele(1, TipoTerminale)
                                            End If

                                        Else
                                            If SegnaleVai = True Then
                                                Ritorno = Attiva_Rele(1, TipoTerminale)
                                            End If
                                        End If

                                    Else

                                        'SEMAFORO VERDE - Non vengono scalati punti e lavora con ore fuori orario.
                                        If OraDa_Irr < Ora_Uscita Then

                                            'gestione fuori orario
                                            ExitCode = 1

                                            ' An exit later than the band end AOre sets ExitCode
                                            ' 1. When setting 103 is on, the stop relay fires, and
                                            ' the go relay follows only if
                                            ' Abilita_Uscita_Personale is 3. When the setting is
                                            ' off, the go relay fires as usual. Example: band end
                                            ' 20:00 and exit 20:15 give ExitCode 1; an exit at
                                            ' 19:50 opens normally.
                                            If Impostazioni(103) Then
                                                If SegnaleStop = True Then
                                                    Ritorno = Attiva_Rele(2, TipoTerminale)
                                                End If
                                                If SegnaleVai = True And Abilita_Uscita_Personale = 3 Then
                                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                                End If
                                            Else
                                                If SegnaleVai = True Then
                                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                                End If
                                            End If

                                        ElseIf SegnaleVai = True Then
                                            Ritorno = Attiva_Rele(1, TipoTerminale)
                                        End If

                                    End If

                                ElseIf Punti = 0 Then

                                    ' Same out-of-band rule as above, for terminals with points
                                    ' management whose entry row has Punti = 0.
                                    If OraDa_Irr < Ora_Uscita Then

                                        'gestione fuori orario
                                        ExitCode = 1

                                        If Impostazioni(103) Then
                                            If SegnaleStop = True Then
                                                Ritorno = Attiva_Rele(2, TipoTerminale)
                                            End If
                                            If SegnaleVai = True And Abilita_Uscita_Personale = 3 Then
                                                Ritorno = Attiva_Rele(1, TipoTerminale)
                                            End If
                                        Else
                                            If SegnaleVai = True Then
                                                Ritorno = Attiva_Rele(1, TipoTerminale)
                                            End If
                                        End If

                                    ElseIf SegnaleVai = True Then
                                        Ritorno = Attiva_Rele(1, TipoTerminale)
                                    End If

                                Else
                                    '-------------------------------------------------------------------------
                                    'GESTIONE PUNTI
                                    'gestione punti a validità
                                    Num_Minuti = 0
                                    ' Points mode reads the Tipo 1 row for the entry terminal
                                    ' whose band holds the entry time (lower bound exclusive) and
                                    ' that is valid today. Validita is the number of minutes the
                                    ' entry covers, chosen with the same DDSettimana rule as the
                                    ' tariff.
                                    SQL = "SELECT TOP 1 Dettaglio_Terminali_Punti.DDSettimana, Dettaglio_Terminali_Punti.Validita, Dettaglio_Terminali_Punti.Punti "
                                    SQL = SQL & " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale = Dettaglio_Terminali.ID "
                                    SQL = SQL & " WHERE Dettaglio_Terminali_Punti.Tipo=1 AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(IndTerminale)
                                    SQL = SQL & " And Dettaglio_Terminali_Punti.Fascia_Ini<" & Ora_SqlG(Ora_Ingresso)
                                    SQL = SQL & " And Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(Ora_Ingresso)
                                    SQL = SQL & " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Today)
                                    SQL = SQL & " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Today) & ") " & " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC "
                                    Rs = GetReaderFromSQL(SQL, 30)
                                    If Rs.HasRows Then
                                        While Rs.Read
                                            Dim giorn = Rs.Item("DDSettimana")
                                            If giorn = 0 Then
                                                Num_Minuti = Rs.Item("Validita")
                                            ElseIf giorn = 1 OrElse giorn = 2 OrElse giorn = 3 OrElse giorn = 4 OrElse giorn = 5 OrElse giorn = 6 OrElse giorn = 7 Then
                                                If Rs.Item("DDSettimana") = DayWeek Then
                                                    Num_Minuti = Rs.Item("Validita")
                                                End If
                                            ElseIf giorn = 8 Then
                                                If DayHoliday <> 0 Then
                                                    Num_Minuti = Rs.Item("Validita")
                                                End If
                                            End If
                                        End While
                                    End If
                                    Rs.Close()
                                    If Num_Minuti > 0 Then
                                        'Controllo i minuti di stazionamento
                                        If CInt(DateDiff("n", Ora_Ingresso, TimeBW())) > Num_Minuti Then
                                            'Devo Cacciare il consulente dal tornello
                                            PuntiTolleranza = 0
                                            ' Once the stay up to now exceeds Validita, points are
                                            ' charged band by band from the moment the validity
                                            ' ran out. Example: entry 09:00, Validita 60, now
                                            ' 11:30. DaOra starts at 10:00, and the band at 10:00
                                            ' charges its points and, with Validita 60, moves
                                            ' DaOra to 11:00. That is still before now, so the
                                            ' band at 11:00 is charged too, and DaOra 12:00 ends
                                            ' the loop.
                                            DaOra = DateAddBW("n", Num_Minuti, Ora_Ingresso)
                                            'Verifico se nella fascia di tempo successiva c'è qualche fascia per gestire l'uscita dei consulenti ancora all'interno dell'azienda
                                            While PuntiTolleranza = 0
                                                ' Each round sums the Punti of the matching band and
                                                ' resets Num_Minuti. A round with no matching band
                                                ' checks zero points and then ends the loop, because
                                                ' Num_Minuti stays 0.
                                                PuntiImporto = 0
                                                Num_Minuti = 0
                                                'Calcolo la nuova validità per uscire
                                                SQL = "SELECT TOP 1 Dettaglio_Terminali_Punti.DDSettimana, Dettaglio_Terminali_Punti.Fascia_Ini, Dettaglio_Terminali_Punti.Fascia_Fin, Dettaglio_Terminali_Punti.Punti, Dettaglio_Terminali_Punti.Validita "
                                                SQL = SQL & " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale = Dettaglio_Terminali.ID "
                                                SQL = SQL & " WHERE Dettaglio_Terminali_Punti.Tipo=1 AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(IndTerminale)
                                                SQL = SQL & " And Dettaglio_Terminali_Punti.Fascia_Ini<" & Ora_SqlG(DaOra)
                                                SQL = SQL & " And Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(DaOra)
                                                SQL = SQL & " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Today)
                                                SQL = SQL & " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Today) & ") " & " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC "
                                                Rs = GetReaderFromSQL(SQL, 30)
                                                If Rs.HasRows Then
                                                    While Rs.Read
                                                        Dim giorn = Rs.Item("DDSettimana")
                                                        If giorn = 0 Then
                                                            PuntiImporto = PuntiImporto + Rs.Item("Punti")
                                                            Num_Minuti = Rs.Item("Validita")
                                                        ElseIf giorn = 1 OrElse giorn = 2 OrElse giorn = 3 OrElse giorn = 4 OrElse giorn = 5 OrElse giorn = 6 OrElse giorn = 7 Then
                                                            If Rs.Item("DDSettimana") = DayWeek Then
                                                                PuntiImporto = PuntiImporto + Rs.Item("Punti")
                                                                Num_Minuti = Rs.Item("Validita")
                                                            End If
                                                        ElseIf giorn = 8 Then
                                                            If DayHoliday <> 0 Then
                                                                PuntiImporto = PuntiImporto + Rs.Item("Punti")
                                                                Num_Minuti = Rs.Item("Validita")
                                                            End If
                                                        End If
                                                    End While
                                                End If
                                                Rs.Close()
                                                ' Cliente_Credito_Punti with 1 is the availability
                                                ' check. Above zero, the go relay fires and the
                                                ' points are passed with 2 and then with 3.
                                                ' Otherwise the stop relay fires and ExitCode 3 is
                                                ' set, while the loop still continues over the
                                                ' remaining bands.
                                                If CInt(Cliente_Credito_Punti(1, Codice_Cliente, Nothing, PuntiImporto, Nothing)) > 0 Then
                                                    'Il cliente ha punti disponibili.
                                                    If SegnaleVai = True Then Ritorno = Attiva_Rele(1, TipoTerminale)
                                                    'Come comportamento default faccio lampeggiare il punto LUMINOSO (Verde,Rosso,Stop)
                                                    'di colore giallo a seconda se debba uscire o meno.
                                                    Ritorno = Cliente_Credito_Punti(2, Codice_Cliente, Nothing, PuntiImporto, Nothing)
                                                    Ritorno = Cliente_Credito_Punti(3, Codice_Cliente, Nothing, PuntiImporto, Nothing)
                                                Else
                                                    'NON HA PUNTI CON I QUALI RISCATTARE LA SUA PRESENZA IN AZIENDA
                                                    'DEVO CACCIARLO VIA.
                                                    If SegnaleStop = True Then
                                                        Ritorno = Attiva_Rele(2, TipoTerminale)
                                                    End If
                                                    'Uscita non consentita
                                                    ExitCode = 3
                                                End If
                                                If Num_Minuti > 0 Then
                                                    'Gestione di ore con più punti
                                                    DaOra = DateAddBW("n", Num_Minuti, DaOra)
                                                    ' A DateDiff in minutes from DaOra to now of zero or
                                                    ' less means the charged bands reach the current
                                                    ' time, so the loop ends.
                                                    If DateDiff("n", DaOra, TimeBW()) <= 0 Then
                                                        'Esco dal ciclo
                                                        PuntiTolleranza = 1
                                                    End If
                                                Else
                                                    'Non contine altri punti, esco dal ciclo
                                                    PuntiTolleranza = 1
                                                End If
                                            End While
                                        Else
                                            ' The stay is still within Validita: no points are
                                            ' taken and the relay opens.
                                            If SegnaleVai = True Then Ritorno = Attiva_Rele(1, TipoTerminale)
                                        End If

                                    Else
                                        'Consulente non ha validità sul terminale, concedi uscita.
                                        If SegnaleVai = True Then Ritorno = Attiva_Rele(1, TipoTerminale)

                                    End If

                                End If

                            End If

                        Else
                            ' Reached only when UscitaForzata is True: the entry lookup and all
                            ' checks are skipped and the exit counts as clean.
                            ExitCode = 0

                            If SegnaleVai = True Then
                                Ritorno = Attiva_Rele(1, TipoTerminale)
                            End If

                        End If

                        ' Only type 6 terminals get a text. ExitCode 0 shows CONSENTITA, 3 shows
                        ' CREDITO ESAURITO, and 1 or 2 show FUORI ORARIO, so a missing entry row
                        ' also appears as FUORI ORARIO there. stato is 2 in every case and is set
                        ' again at Aggiorna_Stato.
                        Select Case TipoTerminale
                            Case 6
                                Select Case ExitCode
                                    Case 0 'uscita OK
                                        Call BWSendMsg(Indirizzo, vbFormFeed & "USCITA" & "|" & "CONSENTITA", 0)
                                    Case 3 'Uscita non consentita per insufficiente credito
                                        Call BWSendMsg(Indirizzo, vbFormFeed & "USCITA" & "|" & "NON CONSENTITA" & "|" & "CREDITO ESAURITO", 0)
                                    Case Else
                                        Call BWSendMsg(Indirizzo, vbFormFeed & "USCITA" & "|" & "FUORI ORARIO", 0)
                                End Select
                                stato = 2
                            Case Else
                                stato = 2
                        End Select

                        'PER VISUALIZZARE FOTO E NOMINATIVO CONSULENTE SUL TERMINALE
                        SQL = "SELECT Anagrafica_Clienti.Cognome, "
                        ' Client master data for the display. A missing client leaves these fields
                        ' Nothing.
                        SQL = SQL & " Anagrafica_Clienti.Nome, "
                        SQL = SQL & " Anagrafica_Clienti.Indirizzo, "
                        SQL = SQL & " Anagrafica_Clienti.Stato, "
                        SQL = SQL & " Anagrafica_Clienti.Foto, "
                        SQL = SQL & " Anagrafica_Clienti.Codice_Consulente, "
                        SQL = SQL & " Anagrafica_Clienti.Data_Registrazione "
                        SQL = SQL & " FROM Anagrafica_Clienti "
                        SQL = SQL & " WHERE Anagrafica_Clienti.Codice_Cliente=" & CChrQ(Codice_Cliente)
                        Rs = GetReaderFromSQL(SQL, 30)
                        If Rs.HasRows Then
                            While Rs.Read
                                FotoCli = Rs.Item("Foto")
                                Cognome = Rs.Item("Cognome")
                                Nome = Rs.Item("Nome")
                                IndirizzoCli = Rs.Item("Indirizzo")
                                StatoCli = Rs.Item("Stato")
                                CodConsulente = Rs.Item("Codice_Consulente")
                                Data_Registrazione = Rs.Item("Data_Registrazione")
                            End While
                        End If
                        Rs.Close()


                        Data_Attuale = Today
                        Ora_Attuale = TimeBW()

                        ' Every active subscription (started by today and not flagged Scaduta)
                        ' adds its description to ArrDesArt, with ' scadenza dd/MM/yyyy' when
                        ' Data_Fine is set, each ending in CR LF. The code, registration and
                        ' expiry fields keep the values of the last row by Data_Inizio. Example:
                        ' two subscriptions give two lines, and the codes of the later-started
                        ' one.
                        ArrDesArt = ""
                        SQL = "SELECT Gestione_Iscrizioni.Codice_Abbonamento, Gestione_Iscrizioni.Descrizione, Gestione_Iscrizioni.Codice_Iscrizione, Gestione_Iscrizioni.Data_Fine AS Scadenza "
                        SQL = SQL & " FROM Anagrafica_Clienti INNER JOIN Gestione_Iscrizioni ON Anagrafica_Clienti.Codice_Cliente=Gestione_Iscrizioni.Codice_Cliente "
                        SQL = SQL & " WHERE Anagrafica_Clienti.Codice_Cliente=" & CChrQ(Codice_Cliente)
                        SQL = SQL & " AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(Data_Attuale)
                        SQL = SQL & " AND Gestione_Iscrizioni.Scaduta=0 "
                        SQL = SQL & " ORDER BY Gestione_Iscrizioni.Data_Inizio"
                        Rs = GetReaderFromSQL(SQL, 30)
                        If Rs.HasRows Then
                            While Rs.Read()
                                CodiceAbbonamento = Rs.Item("Codice_Abbonamento")
                                CodiceIscrizione = Rs.Item("Codice_Iscrizione")
                                Scadenza = Rs.Item("Scadenza")

                                ArrDesArt = ArrDesArt & Rs.Item("Descrizione")
                                If Not Nullo_Vuoto(Rs.Item("Scadenza")) Then
                                    ArrDesArt = ArrDesArt & " scadenza " & Format(Rs.Item("Scadenza"), "dd/MM/yyyy") & Chr(13) & Chr(10)
                                Else
                                    ArrDesArt = ArrDesArt & Chr(13) & Chr(10)
                                End If

                            End While
                        End If
                        Rs.Close()

                        ' Stato values 1 to 5 map to labels. Any other value leaves FDStato
                        ' Nothing.
                        Select Case StatoCli
                            Case 1
                                FDStato = "ABBONATO"
                            Case 2
                                FDStato = "OCCASIONALE"
                            Case 3
                                FDStato = "EX CLIENTE"
                            Case 4
                                FDStato = "PROSPECT"
                            Case 5
                                FDStato = "IN RINNOVO"
                        End Select

                        'UPDATE DATI UTENTE CHE USCENDO HA GARANTITO L'ADERENZA A TUTTE LE CONDIZIONI FUORI ORARIO
                        If ExitCode Then
                            ' Any nonzero ExitCode marks an irregularity. An IDEntrata of 0 takes
                            ' priority: with no matched entry row (ExitCode 2) it is still 0, so
                            ' ENTRATA NON REGISTRATA is shown. Otherwise ExitCode 3 gives the
                            ' credit text and 1 gives the band end as HH:mm.
                            EsisteIrregolarita = 1
                            If IDEntrata = 0 Then
                                Descrizione = "ENTRATA NON REGISTRATA"
                            ElseIf ExitCode = 3 Then
                                Descrizione = "USCITA NON CONSENTITA. CREDITO ESAURITO"
                            Else
                                Descrizione = "USCITA CONSENTITA ORE: " & Format(OraDa_Irr, "HH:mm")
                            End If
                        End If

                        Credito_LBT = 0
                        OraoreInt = 0

                        ' EntrateIrr(12) is cleared before it is passed to VisualizzaDatiForm.
                        EntrateIrr(12) = 0

                        IDAbbonamento = 0

                        VerifyEntry = 0

                        DescrizioneFrase = ""

                        ' CanconfirmOperator is 0 only when no entry row was found.
                        If ExitCode = 2 Then
                            CanconfirmOperator = 0
                        Else
                            CanconfirmOperator = 1
                        End If

                        ' Unlike the staff path, the terminal description is looked up by
                        ' Indirizzo, while the display call and the log still pass nTerm.
                        Nome_Funzione_Chiamata = DLookupQ("Descrizione", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(Indirizzo), Nothing)
                        Ritorno = VisualizzaDatiForm(1, Nothing, Codice_Cliente, Cognome, Nome, IndirizzoCli, Data_Attuale, Ora_Attuale, Data_Ingresso, Ora_Ingresso, CodiceAbbonamento, ArrDesArt, StatoCli, FotoCli, Scadenza, FDStato, CodiceIscrizione, Descrizione, CodConsulente, Credito_LBT, EsisteIrregolarita, OraoreInt, EntrateIrr(12), IDAbbonamento, VerifyEntry, Nome_Funzione_Chiamata, DescrizioneFrase, nTerm, CanconfirmOperator, 0, "")

                        ' With Abilita_Uscita_Personale at 1, a refused or out-of-band exit does
                        ' not refresh the Indirizzo 0 row. Any other setting refreshes it whatever
                        ' the outcome.
                        If Abilita_Uscita_Personale = 1 And ExitCode <> 0 Then
                            ManagedBusy = False
                        Else
                            ManagedBusy = True
                        End If

                        ' An empty text is logged as OK, so a clean exit stores OK in
                        ' DesIrregolari.
                        If Nullo_Vuoto(Descrizione) Then Descrizione = "OK"

                        Descrizione_Sql = "USCITA"

                        ' The client log row stores the exit date and time passed in, Semaforo3
                        ' from EsisteIrregolarita, the outcome text in DesIrregolari, USCITA in
                        ' DesIrregolari_Att, nTerm as terminal and Uscita = 1.
                        SQL = "INSERT INTO Log_Entrate (Codice_Cliente," &
                                                       "Cognome," &
                                                       "Nome," &
                                                       "Data_Presenza," &
                                                       "Ora_Presenza," &
                                                       "Semaforo1," & "Semaforo2," & "Semaforo3," &
                                                       "ID_Presenza," &
                                                       "DesIrregolari," &
                                                       "DesIrregolari_Att," &
                                                       "IndTerminale," &
                                                       "Uscita," &
                                                       "Struttura_Ingresso) " &
                                                       " VALUES (" & CChrQ(Codice_Cliente) & "," & CChrQ(Cognome) & "," & CChrQ(Nome) & "," &
                                                                     Data_SqlQ(Data_Uscita) & "," & Ora_SqlG(Ora_Uscita) & ",0," & "        0," & Num_SqlQ(EsisteIrregolarita) & ",0," & CChrQ(Descrizione) & "," & CChrQ(Descrizione_Sql) & "," & Num_SqlQ(nTerm) & ",  1, " & CChrQ(Nome_Funzione_Chiamata) & ")"
                        Call RunCommandFromSQL(SQL, 30)


                        If ManagedBusy Then
                            SQL = "DELETE FROM Stato_Terminali WHERE Indirizzo=0"
                            Call RunCommandFromSQL(SQL, 30)
                            Dim Ora_Invio = DateAddBW("s", IntervalloAggiornamentoTerm, TimeOfDay)
                            SQL = "INSERT INTO Stato_Terminali (Indirizzo,Ora_Invio) "
                            SQL = SQL & " VALUES (0," & Ora_SqlG(Ora_Invio) & ")"
                            Call RunCommandFromSQL(SQL, 30)
                        End If

                        ' The exit is stored and the markers cleaned up only for ExitCode 0 or 1.
                        ' Fuori_Orario takes that code, so an out-of-band exit is saved with 1.
                        If Not UscitaForzata AndAlso (ExitCode <> 2 And ExitCode <> 3) Then

                            ' ContinuaStr is True for methods 1 and 2, so the sibling-terminal
                            ' check applies whenever terminals are grouped. In either branch the
                            ' update matches code, date and ID_Entrata without a terminal
                            ' condition.
                            If ContinuaStr Then


                                'UPDATE IN GESTIONE_USCITE
                                If DExistsQ("*", "Gestione_Uscite", "Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(IDEntrata) & " AND IndTerminale IN " & CodiciTerminaliUscita) = 0 Then
                                    ' In grouped mode, an exit already stored today for the same
                                    ' entry on any sibling exit terminal counts as recorded.
                                    SQL = "INSERT INTO Gestione_Uscite (Codice_Cliente, " &
                                                                      "                    Data_Uscita, " &
                                                                      "                  Ora_Uscita, " &
                                                                      "                  Fuori_Orario, " &
                                                                      "Codice_Centro, " &
                                                                      "IndTerminale, " &
                                                                      "ID_Entrata, " &
                                                                      "Codice_Tessera) " &
                                          " VALUES (                " & CChrQ(Codice_Cliente) & ", " & Data_SqlQ(Data_Uscita) & ", " & Ora_SqlG(Ora_Uscita) & ", " & Num_SqlQ(ExitCode) & ", " & CChrQ(Codice_Centro_DB) & ", " & Num_SqlQ(Indirizzo) & ", " & Num_SqlQ(IDEntrata) & ", " & CChrQ(Codice_Tessera_Glo) & ") "
                                    Call RunCommandFromSQL(SQL, 30)
                                Else
                                    SQL = "UPDATE Gestione_Uscite " & " SET Ora_Uscita=" & Ora_SqlG(Ora_Uscita) & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(IDEntrata)
                                    Call RunCommandFromSQL(SQL, 30)
                                End If

                            Else


                                'UPDATE IN GESTIONE_USCITE
                                If DExistsQ("*", "Gestione_Uscite", "Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(IDEntrata)) = 0 Then
                                    SQL = "INSERT INTO Gestione_Uscite (Codice_Cliente, " &
                                                                      "                    Data_Uscita, " &
                                                                      "                  Ora_Uscita, " &
                                                                      "                  Fuori_Orario, " &
                                                                      "Codice_Centro, " &
                                                                      "IndTerminale, " &
                                                                      "ID_Entrata, " &
                                                                      "Codice_Tessera) " &
                                          " VALUES (                " & CChrQ(Codice_Cliente) & ", " & Data_SqlQ(Data_Uscita) & ", " & Ora_SqlG(Ora_Uscita) & ", " & Num_SqlQ(ExitCode) & ", " & CChrQ(Codice_Centro_DB) & ", " & Num_SqlQ(Indirizzo) & ", " & Num_SqlQ(IDEntrata) & ", " & CChrQ(Codice_Tessera_Glo) & ") "
                                    Call RunCommandFromSQL(SQL, 30)
                                Else
                                    SQL = "UPDATE Gestione_Uscite " & " SET Ora_Uscita=" & Ora_SqlG(Ora_Uscita) & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Data_Uscita=" & Data_SqlQ(Data_Uscita) & " AND ID_Entrata=" & Num_SqlQ(IDEntrata)
                                    Call RunCommandFromSQL(SQL, 30)
                                End If

                            End If

                            'Rimozione del riferimento dell'entrata da confermare uscita
                            If Not ContinuaStr Then
                                ' Ungrouped mode removes today's Modalita 2 rows for the code on
                                ' every terminal, then sets AOre on today's Modalita 1 rows to
                                ' five minutes after now. That opens the short path for a rescan
                                ' within those five minutes. Example: an exit at 18:00 stores AOre
                                ' 18:05.
                                SQL = "DELETE FROM Controllo_Fascia_Oraria  WHERE Codice_Cliente = " & CChrQ(CodiceClienteMaiuscolo) & " AND Modalita=2 AND Data_Presenza=" & Data_SqlQ(Today) & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & "))"
                                Call RunCommandFromSQL(SQL, 30)
                                'Creazione del riferimento per un eventuale uscita successiva
                                SQL = "UPDATE Controllo_Fascia_Oraria " & " SET AOre=DATEADD(minute, 5, " & Ora_SqlG(TimeOfDay) & ") "
                                SQL = SQL & " WHERE Codice_Cliente = " & CChrQ(CodiceClienteMaiuscolo) & " AND Modalita=1 AND Data_Presenza=" & Data_SqlQ(Today)
                                SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & "))"
                                Call RunCommandFromSQL(SQL, 30)
                            Else
                                ' Grouped mode does the same clean-up, limited to the linked entry
                                ' terminals and address 0.
                                SQL = "DELETE FROM Controllo_Fascia_Oraria  WHERE Codice_Cliente = " & CChrQ(CodiceClienteMaiuscolo) & " AND Modalita=2 AND Data_Presenza=" & Data_SqlQ(Today)
                                SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & ")) "
                                SQL = SQL & " AND (IndTerminale IN " & CodiciTerminali & " OR IndTerminale=0)"
                                Call RunCommandFromSQL(SQL, 30)
                                'Creazione del riferimento per un eventuale uscita successiva
                                SQL = "UPDATE Controllo_Fascia_Oraria " & " SET AOre=DATEADD(minute, 5, " & Ora_SqlG(TimeOfDay) & ") "
                                SQL = SQL & " WHERE Codice_Cliente = " & CChrQ(CodiceClienteMaiuscolo) & " AND Modalita=1 AND Data_Presenza=" & Data_SqlQ(Today)
                                SQL = SQL & " AND ((Len(Codice_Bis)<=20 AND Codice_Bis=" & CChrQ(Codice_Tessera_Glo) & ")"
                                SQL = SQL & " OR (Len(Codice_Bis)>20) OR (Codice_Bis=" & CChrQ(Codice_Cliente) & ")) "
                                SQL = SQL & " AND (IndTerminale IN " & CodiciTerminali & " OR IndTerminale=0)"
                                Call RunCommandFromSQL(SQL, 30)
                            End If

                        End If

                End Select

Aggiorna_Stato:
                ' Aggiorna_Stato is reached by the staff path, by the end of the client path and
                ' by the short-path jump; the early returns with 1 skip it. stato is written as 2
                ' here whatever was set before.
                stato = 2

                SQL = "UPDATE Stato_Terminali "
                ' The terminal row at Indirizzo records the last code scanned and the terminal
                ' type passed in.
                SQL = SQL & "SET Stato = " & stato & ", Codice_Cliente = " & CChrQ(Codice_Cliente) & ", Tipo = " & Num_SqlQ(TipoTerminale)
                SQL = SQL & " WHERE Indirizzo = " & Indirizzo
                Call RunCommandFromSQL(SQL, 30)

            End If
        Catch ex As Exception
            'Intercetto l'errore..
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

End Class
