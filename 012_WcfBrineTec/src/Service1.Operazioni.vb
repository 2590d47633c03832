'UN'ISTANZA PER CHIAMATA: OGNI OPERAZIONE FA LA SUA IMPOSTAZIONE E CHIUDE LA CONNESSIONE
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Partial Public Class Service1
    Implements IService1

#Region "Variabili"

    'STATO DELLA VERIFICA IN CORSO (Verifica_Abbonamenti_Strutture / _Terminali)
    Dim FuoriOrario As Boolean
    Dim ClienteIll As Boolean
    Dim ClienteSosp As Boolean
    Dim IngressiScaduti As Boolean
    Dim FuoriOrarioTerm As Boolean
    Dim ClienteIllTerm As Boolean
    ''' <summary>
    ''' Inizializza recreates this array with 23 entries (0 to 22) on every call, without Preserve,
    ''' so values never carry over from one reading to the next.
    ''' </summary>
    Dim EntrateIrr() As Integer

    'CONDIZIONI SUL GIORNALE
    Dim CondFissaGlo As String
    ''' <summary>
    ''' Built in Inizializza as "(Modalita=1" plus the centre filter, so mode 1 rows get no day
    ''' tolerance.
    ''' </summary>
    Dim CondFissaGlo_NoTolleranza As String
    ''' <summary>
    ''' Empty when setting 100 is empty. Otherwise it keeps rows whose Codice_Centro is null or
    ''' equal to that setting. It is appended to both journal conditions.
    ''' </summary>
    Dim CondCentroGiornale As String

    'OPZIONI DEL TERMINALE (Dettaglio_Terminali)
    Dim PersonaleTerm As Integer
    Dim UscitaTerm As Integer
    Dim GestioneUscita As Boolean
    Dim GestioneUscitaPers As Boolean
    Dim Gestione_PuntiTerm As Boolean
    Dim NReleVai As Integer
    Dim NReleUscita As Integer
    Dim TerminaleUscita As Boolean

    Dim TWait
    Dim TimeIni As Date
    Dim SQLW As String

#End Region

    ''' <summary>
    ''' Each call gets a new instance of this PerCall service, so each call opens its own connection
    ''' from the "dbBrineTecConnection" connection string. Chiudi closes it at the end of every
    ''' public operation, and Inizializza reopens it if it is closed.
    ''' </summary>
    Public Sub New()
        dbConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("dbBrineTecConnection").ConnectionString)
        dbConnection.Open()
    End Sub

#Region "Operazioni"

    ''' <summary>
    ''' Echoes the value into a fixed sentence; for example, 5 gives "You entered: 5".
    ''' </summary>
    Public Function GetData(ByVal value As Integer) As String Implements IService1.GetData
        Return String.Format("You entered: {0}", value)
    End Function

    ''' <summary>
    ''' Rejects Nothing with ArgumentNullException. It appends "Suffix" only when BoolValue is set
    ''' and returns the same object it received.
    ''' </summary>
    Public Function GetDataUsingDataContract(ByVal composite As CompositeType) As CompositeType Implements IService1.GetDataUsingDataContract
        If composite Is Nothing Then
            Throw New ArgumentNullException("composite")
        End If
        If composite.BoolValue Then
            composite.StringValue &= "Suffix"
        End If
        Return composite
    End Function

    'ELENCO LETTORI: {"lettori":[{"indirizzo":n,"indirizzo_ip":"a.b.c.d"},...]}
    Public Function GetImpostazioni(ByVal ID_Centro As String, ByRef sError As String) As String Implements IService1.GetImpostazioni
        ' Stays empty when no reader qualifies. In that case, or on an error, the function returns
        ' Nothing and the reason is reported only through sError.
        Dim Lettori As New List(Of Dictionary(Of String, Object))
        Try
            ' IndTerm 0 means no terminal row is read, so only the settings, connection and
            ' journal conditions are prepared.
            Inizializza(ID_Centro, 0, 0)

            ' Only readers with a positive address and a stored IP are listed, in address order,
            ' so the JSON array is sorted by indirizzo.
            SQL = "SELECT Indirizzo, Indirizzo_IP FROM Dettaglio_Terminali " &
                  " WHERE Indirizzo > 0 AND Not Indirizzo_IP Is Null ORDER BY Indirizzo"
            Dim rs As SqlDataReader = GetReaderFromSQL(SQL, 30)
            If rs.HasRows Then
                Do While rs.Read
                    Dim Lettore As New Dictionary(Of String, Object)
                    Lettore("indirizzo") = CInt(rs("Indirizzo"))
                    Lettore("indirizzo_ip") = rs("Indirizzo_IP").ToString
                    Lettori.Add(Lettore)
                Loop
            End If
            rs.Close()

            ' The result has the shape {"lettori":[{"indirizzo":3,"indirizzo_ip":"..."}]}. When
            ' the list is empty, the error text is appended instead and no JSON is returned.
            If Lettori.Count > 0 Then
                Dim Risposta As New Dictionary(Of String, Object)
                Risposta("lettori") = Lettori
                GetImpostazioni = New JavaScriptSerializer().Serialize(Risposta)
            Else
                sError_Glo &= "Nessun lettore configurato in Dettaglio_Terminali"
            End If
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
        ' Chiudi runs after the Try block on every path, so sError always receives whatever was
        ' collected in sError_Glo, including caught exceptions.
        Chiudi(sError)
    End Function

    'LETTORI RAGGIUNGIBILI: una riga di stato (Messaggio Null) per ogni indirizzo
    Public Function Stato_Terminali(ByVal ID_Centro As String, ByVal TipoDispositivo As Integer, ByVal jsonString As String, ByRef sError As String) As Integer Implements IService1.Stato_Terminali
        ' The return value counts every reader entry in the payload, including ones that already
        ' had a status row. If an exception stops the loop, the count reached so far is still
        ' returned.
        Try
            Inizializza(ID_Centro, TipoDispositivo, 0)

            ' JavaScriptSerializer turns the "lettori" array into a list of dictionaries, which
            ' the For Each casts one by one. An entry without "indirizzo" throws and ends
            ' processing for the remaining entries.
            Dim Dati As Dictionary(Of String, Object) = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(jsonString)
            If Not Dati Is Nothing AndAlso Dati.ContainsKey("lettori") Then
                For Each Lettore As Dictionary(Of String, Object) In Dati("lettori")
                    Dim Indirizzo As Integer = Lettore("indirizzo")
                    ' A status row with a null Messaggio is created only once per address. For
                    ' example, for addresses 1 and 2 where 1 already has such a row, one insert is
                    ' made and the result is 2.
                    If ParamCommand("SELECT TOP 1 1 FROM Stato_Terminali WHERE Indirizzo=@p0 AND Messaggio Is Null", Indirizzo).ExecuteScalar() Is Nothing Then
                        SQL = "INSERT INTO Stato_Terminali (Indirizzo, Inviato) VALUES (@p0, 0)"
                        ParamCommand(SQL, Indirizzo).ExecuteNonQuery()
                    End If
                    Stato_Terminali += 1
                Next
            End If
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
        Chiudi(sError)
    End Function

    'COMANDI DA CONSEGNARE: {"comandi":[{"messaggio":"...","indirizzo":n,"id_riga":n},...]}
    Public Function Timer_Terminali(ByVal ID_Centro As String, ByVal op As Integer, ByVal TipoDispositivo As Integer, ByVal Lista_Lettori() As String, ByRef sError As String) As String Implements IService1.Timer_Terminali
        ' Only op 1 collects commands. Any other op, or no pending rows, makes the function return
        ' Nothing.
        Dim Comandi As New List(Of Dictionary(Of String, Object))
        Try
            Inizializza(ID_Centro, TipoDispositivo, 0)

            If op = 1 Then
                'INVIO AI MONITOR E PULIZIA DEI MESSAGGI INVIATI
                Buffer_Terminali(0)

                '@p0 = ORA ATTUALE, @p1... = LETTORI
                Dim Valori As New List(Of Object) From {TimeBW()}
                ' Reader addresses become @p1, @p2, ... after the current time in @p0, because
                ' each name uses the list count before the value is added. For {"3","x","7"}, "x"
                ' is skipped, the filter is " AND Indirizzo IN (@p1,@p2)", and Valori holds {time,
                ' 3, 7}. With no numeric entries, all readers are included.
                Dim CondLettori As String = ""
                If Not Lista_Lettori Is Nothing AndAlso Lista_Lettori.Length > 0 Then
                    For Each Lettore As String In Lista_Lettori
                        If IsNumeric(Lettore) Then
                            CondLettori &= IIf(CondLettori = "", "", ",") & "@p" & Valori.Count
                            Valori.Add(CDbl(Lettore))
                        End If
                    Next
                    If CondLettori <> "" Then CondLettori = " AND Indirizzo IN (" & CondLettori & ")"
                End If

                ' This first pass finds each address that has at least one unsent, non-null
                ' message whose Ora_Invio is already due.
                SQL = "SELECT DISTINCT Indirizzo " &
                      " FROM Stato_Terminali " &
                      " WHERE Ora_Invio<=@p0 AND Indirizzo > 0 AND Not Messaggio Is Null AND Inviato=0" & CondLettori &
                      " ORDER BY Indirizzo"
                Dim rsI As SqlDataReader = ParamCommand(SQL, Valori.ToArray).ExecuteReader()
                If rsI.HasRows Then
                    Do While rsI.Read
                        ' For each such address, only the oldest due message (lowest ID) is
                        ' returned. A reader therefore gets at most one command per poll, and the
                        ' next one becomes visible after Aggiorna_Stato_Terminali sets Inviato on
                        ' this row.
                        SQL = "SELECT TOP 1 ID, Indirizzo, Messaggio " &
                              " FROM Stato_Terminali " &
                              " WHERE Ora_Invio<=@p0 AND Indirizzo > 0 AND Not Messaggio Is Null AND Inviato=0" &
                              " AND Indirizzo=@p1" &
                              " ORDER BY ID "
                        ' This reader is opened while rsI is still open on the same connection,
                        ' which relies on the connection allowing multiple active result sets. The
                        ' current time is taken again here rather than reused from @p0.
                        Dim rs As SqlDataReader = ParamCommand(SQL, TimeBW(), rsI("Indirizzo")).ExecuteReader()
                        Do While rs.Read
                            Dim Comando As New Dictionary(Of String, Object)
                            Comando("messaggio") = rs("Messaggio").ToString
                            Comando("indirizzo") = CInt(rs("Indirizzo"))
                            Comando("id_riga") = CLng(rs("ID"))
                            Comandi.Add(Comando)
                        Loop
                        rs.Close()
                    Loop
                End If
                rsI.Close()
            End If

            ' The result has the shape
            ' {"comandi":[{"messaggio":"relay=1","indirizzo":4,"id_riga":57}]}. The id_riga must
            ' come back through Aggiorna_Stato_Terminali to stop the same command being delivered
            ' again.
            If Comandi.Count > 0 Then
                Dim Risposta As New Dictionary(Of String, Object)
                Risposta("comandi") = Comandi
                Timer_Terminali = New JavaScriptSerializer().Serialize(Risposta)
            End If
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
        Chiudi(sError)
    End Function

    'COMANDO CONSEGNATO DAL GATEWAY: la riga risulta inviata
    Public Function Aggiorna_Stato_Terminali(ByVal ID_Centro As String, ByVal op As Integer, ByVal ID_Riga As Long, ByVal Codice_Tessera As String, ByVal Indirizzo As Integer, ByRef sError As String) As Integer Implements IService1.Aggiorna_Stato_Terminali
        ' Only the connection is opened here. No settings or terminal options are loaded, since
        ' marking a row needs just its ID.
        Try
            If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
            If op = 1 Then
                SQL = "UPDATE Stato_Terminali " &
                      " SET Inviato=1 " &
                      " WHERE ID=@p0"
                ' Returns the number of rows updated: 1 for an existing ID, 0 otherwise. Any op
                ' other than 1 also returns 0.
                Aggiorna_Stato_Terminali = ParamCommand(SQL, ID_Riga).ExecuteNonQuery()
            End If
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
        Chiudi(sError)
    End Function

    ''' <summary>
    ''' Runs the card-reading path with no centre (so the centre comes from setting 100), op 1 and
    ''' device type 0. The result code is followed by any error text; for example, 0 with no error
    ''' gives "0", and -2 with error "x" gives "-2 x".
    ''' </summary>
    Public Function Elabora_Messaggi_Test(ByVal Message As String, ByVal IndTerm As Integer) As String Implements IService1.Elabora_Messaggi_Test
        Dim sError As String = Nothing
        Dim Esito As Integer = Elabora_Messaggi(Nothing, 1, Message, IndTerm, 0, sError)
        Return Esito & IIf(Nullo_Vuoto(sError), "", " " & sError)
    End Function

    'UNA LETTURA DI TESSERA SUL TERMINALE IndTerm: -2 = NON ELABORATA (RIPROVARE)
    Public Function Elabora_Messaggi(ByVal ID_Centro As String, ByVal Op As Integer, ByVal Messaggio As String, ByVal IndTerm As Integer, ByVal TipoDispositivo As Integer, ByRef sError As String) As Integer Implements IService1.Elabora_Messaggi
        Dim Codice As String
        Dim Cognome As Object = Nothing
        Dim Nome As Object = Nothing
        Try
            ' Passing IndTerm loads this terminal's options. TerminaleUscita then chooses the
            ' entry or exit branch, and SegnaleStop, TipoTerminale and NReleVai drive the relay
            ' and display commands.
            Inizializza(ID_Centro, TipoDispositivo, IndTerm)

            'ELABORAZIONE SOSPESA (SEMAFORO 108 ATTIVO, SI SBLOCCA CON Sblocco_Semaforo)
            If DExistsQ("*", "Semafori", "Cd_Semaforo=108") > 0 Then
                Elabora_Messaggi = -2
                ' Chiudi is needed here because Exit Function skips the call at the end. The card
                ' is not read or logged, and -2 tells the caller to resend the reading later.
                Chiudi(sError)
                Exit Function
            End If

            ' An empty message or an op other than 1 leaves the result at 0 with no action.
            If Op = 1 And Not Nullo_Vuoto(Messaggio) Then
                ' The raw reading is stored before any check because Biglietto, Log_Terminali and
                ' Salva_Presenza all read Codice_Tessera_Glo rather than a parameter.
                Codice_Tessera_Glo = Messaggio
                Codice = Cerca_Cod_Alt(Messaggio, Cognome, Nome)

                ' The entry checks run in a fixed order: ticket, then unknown card, then
                ' fixed-deadline client, then subscription check. Biglietto is tested first, so an
                ' unresolved code that matches an open ticket is treated as a ticket instead of
                ' being refused.
                If Not TerminaleUscita Then
                    'ENTRATA
                    If Biglietto(Codice) Then
                        Elabora_Messaggi = Verifica_Biglietti(1, Messaggio)
                    ElseIf Nullo_Vuoto(Codice) Then
                        ' An unknown card fires relay 2 only when the terminal has Segnale_Stop.
                        ' The display text is queued only for terminal types 1, 2 and 6. The
                        ' result stays 0.
                        If SegnaleStop Then Ritorno = Attiva_Rele(2, TipoTerminale)
                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                    ElseIf ParamCommand("SELECT TOP 1 1 FROM AnagraficaC_Clienti INNER JOIN Tabella_ScadenzeFisse ON AnagraficaC_Clienti.Tipo_Certificato=Tabella_ScadenzeFisse.Tipo_Scadenza" &
                                        " WHERE Tabella_ScadenzeFisse.Ingresso<>0 AND AnagraficaC_Clienti.Codice_Cliente=@p0", Codice).ExecuteScalar() IsNot Nothing Then
                        ' Clients whose certificate type maps to a fixed deadline with Ingresso
                        ' set take this path instead of the subscription check.
                        Elabora_Messaggi = Ingresso_ScadenzeFisse(Codice, Messaggio)
                    Else
                        ' The reading is logged before the subscription check, so it is recorded
                        ' whatever the check decides.
                        Ritorno = Log_Terminali(Codice, nTerm, Nothing, Codice_Tessera_Glo, 1)
                        Elabora_Messaggi = Verifica_Abbonamenti_Strutture(Codice, nTerm)
                    End If
                Else
                    'USCITA
                    If Biglietto(Codice) Then
                        ' On an exit terminal, tickets use mode 2 and known clients are closed out
                        ' with today's date and the current time. An unresolved code returns 0
                        ' without any command.
                        Elabora_Messaggi = Verifica_Biglietti(2, Messaggio)
                    ElseIf Not Nullo_Vuoto(Codice) Then
                        Elabora_Messaggi = Salva_Uscita(Codice, nTerm, TipoTerminale, Today, TimeBW())
                    End If
                End If
            End If
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
        Chiudi(sError)
    End Function

#End Region

#Region "Impostazioni per ogni chiamata"

    ''' <summary>
    ''' Each public operation calls this first. It clears the collected errors, reopens the
    ''' connection and rebuilds all per-call state before any query uses it.
    ''' </summary>
    Private Sub Inizializza(ByVal ID_Centro As String, ByVal Dispositivo As Integer, ByVal IndTerm As Integer)
        sError_Glo = ""
        If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()

        ' The arrays are recreated empty ahead of Defaults_DopoAggiornamento. Settings read below
        ' (indices 100, 25, 69, ... up to 214) are only taken after that call, so the order must
        ' stay.
        ReDim Impostazioni(236)
        ReDim BloccaEntrate_Val(22)
        ReDim EntrateIrr(22)
        ' Sized to the row count plus one as the upper bound; for example, 4 rows in
        ' Tabella_ScadenzeFisse give indices 0 to 5.
        ReDim ScadenzeFisse(DCountQ("*", "Tabella_ScadenzeFisse", Nothing) + 1)
        Defaults_DopoAggiornamento()

        TipoDispositivo = Dispositivo
        nTerm = IndTerm
        Codice_Tessera_Glo = Nothing
        Note_Tessera_Glo = Nothing
        ' A centre passed by the caller takes priority over setting 100 for Codice_Centro_DB.
        If Not Nullo_Vuoto(ID_Centro) Then
            Codice_Centro_DB = ID_Centro
        Else
            Codice_Centro_DB = Impostazioni(100)
        End If

        'GIORNALE: FILTRO PER CENTRO E IRREGOLARITA' OLTRE LA TOLLERANZA DELLA MODALITA'
        If Nullo_Vuoto(Impostazioni(100)) Then
            CondCentroGiornale = ""
        Else
            CondCentroGiornale = " AND (Codice_Centro Is Null OR Codice_Centro=" & CChrQ(Impostazioni(100)) & ")"
        End If
        ' Each listed Modalita has its own tolerance in days taken from a setting, and a row
        ' qualifies only once its Data_Scadenza is at least that many days in the past. For
        ' example, with setting 25 equal to 3 and today being day 10, Modalita 5 rows qualify up
        ' to day 7. Unlisted modes qualify with no date limit.
        CondFissaGlo = "((Modalita=5 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(25), Today)) & ")" &
                       " OR (Modalita=4 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(69), Today)) & ")" &
                       " OR (Modalita=6 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(26), Today)) & ")" &
                       " OR (Modalita=7 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(27), Today)) & ")" &
                       " OR (Modalita=8 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(28), Today)) & ")" &
                       " OR (Modalita=9 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(29), Today)) & ")" &
                       " OR (Modalita=11 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(31), Today)) & ")" &
                       " OR (Modalita=15 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(38), Today)) & ")" &
                       " OR (Modalita=17 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(111), Today)) & ")" &
                       " OR (Modalita=18 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(112), Today)) & ")" &
                       " OR (Modalita=22 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(214), Today)) & ")" &
                       " OR (Modalita Not In (4,5,6,7,8,9,11,15,17,18,22)))" & CondCentroGiornale
        'MODALITA' 1 = DA SBLOCCARE SUL TERMINALE, SENZA TOLLERANZA
        CondFissaGlo_NoTolleranza = "(Modalita=1" & CondCentroGiornale & ")"

        'OPZIONI DEL TERMINALE
        TipoTerminale = 0
        ' The options are reset before the lookup so that a terminal without a Dettaglio_Terminali
        ' row behaves as an entry terminal with no signals or relays configured.
        SegnaleVai = False
        SegnaleStop = False
        Monitor_Aggiuntivo = 0
        PersonaleTerm = 0
        UscitaTerm = 0
        GestioneUscita = False
        GestioneUscitaPers = False
        Gestione_PuntiTerm = False
        NReleVai = 0
        NReleUscita = 0
        TerminaleUscita = False
        ' Operations that pass address 0 (GetImpostazioni, Stato_Terminali, Timer_Terminali) skip
        ' this lookup.
        If nTerm <> 0 Then
            SQL = "SELECT TOP 1 * FROM Dettaglio_Terminali WHERE Indirizzo=@p0"
            Dim rs As SqlDataReader = ParamCommand(SQL, nTerm).ExecuteReader()
            If rs.HasRows Then
                ' TOP 1 means at most one pass. ZeroSeNullo turns null columns into 0, which the
                ' flags read as False.
                Do While rs.Read
                    TipoTerminale = ZeroSeNullo(rs("Tipo_Terminale"))
                    SegnaleVai = ZeroSeNullo(rs("Segnale_Vai")) <> 0
                    SegnaleStop = ZeroSeNullo(rs("Segnale_Stop")) <> 0
                    Monitor_Aggiuntivo = ZeroSeNullo(rs("Monitor_Aggiuntivo"))
                    PersonaleTerm = ZeroSeNullo(rs("Gestione_Personale"))
                    UscitaTerm = ZeroSeNullo(rs("Uscita_Con_Entrata"))
                    GestioneUscita = ZeroSeNullo(rs("Gestione_Uscita")) <> 0
                    GestioneUscitaPers = ZeroSeNullo(rs("Gestione_Uscita_Pers")) <> 0
                    Gestione_PuntiTerm = ZeroSeNullo(rs("Gestione_Punti")) <> 0
                    NReleVai = ZeroSeNullo(rs("NRele_Vai"))
                    NReleUscita = ZeroSeNullo(rs("NRele_Uscita"))
                    TerminaleUscita = ZeroSeNullo(rs("Uscita")) <> 0
                Loop
            End If
            rs.Close()
        End If
    End Sub

    ''' <summary>
    ''' sError is copied before closing, and close errors are swallowed, so they never replace or
    ''' add to the reported error text.
    ''' </summary>
    Private Sub Chiudi(ByRef sError As String)
        sError = sError_Glo
        Try
            dbConnection.Close()
        Catch ex As Exception
        End Try
    End Sub

    'COMANDO SULLA CONNESSIONE DEL SERVIZIO CON I VALORI COME PARAMETRI @p0, @p1, ... (Nothing = Null)
    Private Function ParamCommand(ByVal SQLScript As String, ByVal ParamArray Valori() As Object) As SqlCommand
        ' Values are bound by position: ParamCommand("... @p0 ... @p1", 5, Nothing) sets @p0 to 5
        ' and @p1 to DBNull. A name may appear more than once in the SQL to reuse one value, as in
        ' Biglietto and Giorno_Festivo.
        ParamCommand = New SqlCommand(SQLScript, dbConnection)
        ParamCommand.CommandTimeout = 30
        For i As Integer = 0 To Valori.Length - 1
            ParamCommand.Parameters.AddWithValue("@p" & i, If(Valori(i), DBNull.Value))
        Next
    End Function

    'LA TESSERA E' UN BIGLIETTO: CODICE SCONOSCIUTO O CODICE CLIENTE SEGUITO DALL'ID BIGLIETTO
    Private Function Biglietto(ByVal Codice As Object) As Boolean
        ' The reading is taken from Codice_Tessera_Glo, so it must be set before this call. A
        ' ";...?" frame is stripped: ";12345?" has "?" at position 7, so Mid(…, 2, 5) gives
        ' "12345".
        Dim wCodice As String = Codice_Tessera_Glo
        If Left(wCodice, 1) = ";" And InStr(1, wCodice, "?") > 2 Then wCodice = Mid(wCodice, 2, InStr(1, wCodice, "?") - 2)
        ' Codes starting with "CL" and longer than 7 characters count as tickets without any
        ' query. Otherwise the open-ticket lookup runs only when the client code is empty, so a
        ' resolved client is never a ticket.
        If Left(wCodice, 2) = "CL" And Len(wCodice) > 7 Then Return True
        If Nullo_Vuoto(Codice) Then
            Return ParamCommand("SELECT TOP 1 1 FROM Gestione_Biglietti WHERE Scaduta=0 AND (Codice_Tessera=@p0 OR Codice_Cliente=@p0)", "" & wCodice).ExecuteScalar() IsNot Nothing
        End If
        Return False
    End Function

#End Region

#Region "Funzioni"

    'RELE' DEL TERMINALE nTerm: 1 = VAI (RELE' NReleVai, 1 SE NON IMPOSTATO), 2 = STOP.
    'IL COMANDO VA IN CODA SU Stato_Terminali, SUBITO DA INVIARE; LO CONSEGNA IL GATEWAY (Timer_Terminali)
    Private Function Attiva_Rele(ByVal nRele As Integer, ByVal TipoTerminale As Object) As Short
        ' With no terminal address (nTerm 0), nothing is queued and the default 0 is returned.
        ' Otherwise the command text names the relay: go with NReleVai 0 gives "relay=1", with
        ' NReleVai 3 gives "relay=3", and nRele 2 gives "relay=2".
        Dim Rele As Integer
        Try
            If nTerm = 0 Then Exit Function
            Select Case nRele
                Case 1
                    Rele = IIf(NReleVai > 0, NReleVai, 1)
                Case Else
                    Rele = nRele
            End Select
            Ritorno = Buffer_Terminali(1, nTerm, "relay=" & Rele, 0, Nothing, 0, 0)
            Attiva_Rele = 0
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
            Attiva_Rele = -1
        End Try
    End Function

    'TESTO DIRETTO AL DISPLAY DEL TERMINALE: 0 = INVIATO.
    'IL DISPLAY E' RAGGIUNTO VIA TCP ALL'INDIRIZZO DELL'IMPOSTAZIONE "Display_Host" (host:porta) DEL SITO
    Private Function BWSendMsg(ByVal Indirizzo As Object, ByVal Testo As Object, ByVal Tempo As Object) As Integer
        ' Display_Host must be "host:port"; a value without a port fails on Parti(1) and returns
        ' -1 with the error logged. The line sent is address, tab, text and LF. The reply is read
        ' once, up to 16 bytes, within 2 seconds, and only a trimmed "0" counts as success.
        Try
            Dim Host As String = ConfigurationManager.AppSettings("Display_Host")
            If Nullo_Vuoto(Host) Then Return -1
            Dim Parti() As String = Split(Host, ":")
            Using Client As New System.Net.Sockets.TcpClient(Parti(0), CInt(Parti(1)))
                Client.ReceiveTimeout = 2000
                Dim Stream As System.Net.Sockets.NetworkStream = Client.GetStream()
                Dim Dati As Byte() = System.Text.Encoding.UTF8.GetBytes(CStr(Indirizzo) & vbTab & CStr(Testo) & vbLf)
                Stream.Write(Dati, 0, Dati.Length)
                Dim Risposta(15) As Byte
                Dim Letti As Integer = Stream.Read(Risposta, 0, Risposta.Length)
                If Letti > 0 AndAlso System.Text.Encoding.ASCII.GetString(Risposta, 0, Letti).Trim = "0" Then Return 0
            End Using
            Return -1
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
            Return -1
        End Try
    End Function

    'op 0: FESTIVO CON CENTRO CHIUSO O PERIODO ESCLUSO; op 1: COME 0 PIU' FASCIA NON PRENOTABILE
    'DELL'ATTIVITA' ALL'ORA DATA; op 2: FESTIVO CON CENTRO APERTO
    Private Function Giorno_Festivo(ByVal op As Integer, ByVal CampoData As Object, ByVal Attivita As Object, ByVal CampoOra As Object) As Boolean
        ' For op 0 and 1, an exact-date holiday with the centre closed is checked first, then
        ' excluded periods. Op 1 then also checks non-bookable slots for the activity or code
        ' '00000', on every weekday (0) or the matching day. The slot must cover the date and
        ' include the time, with Ora_Fine excluded. Any other op returns False, and errors also
        ' give False.
        Try
            Select Case op
                Case 0, 1
                    Giorno_Festivo = ParamCommand("SELECT TOP 1 1 FROM Tabella_Festivi WHERE ID_Festivita=@p0 AND Club_Open=0", CampoData).ExecuteScalar() IsNot Nothing
                    If Not Giorno_Festivo Then
                        Giorno_Festivo = ParamCommand("SELECT TOP 1 1 FROM Periodi_Esclusi WHERE Inizio_Periodo<=@p0 AND Fine_Periodo>=@p0", CampoData).ExecuteScalar() IsNot Nothing
                    End If
                    If op = 1 And Not Giorno_Festivo Then
                        Giorno_Festivo = ParamCommand("SELECT TOP 1 1 FROM Periodi_NonPrenotabili WHERE (Codice=@p0 OR Codice='00000')" &
                                                      " AND (GiornoSettimana=0 OR GiornoSettimana=@p1)" &
                                                      " AND Data_Inizio<=@p2 AND Data_Fine>=@p2" &
                                                      " AND Ora_Inizio<=@p3 AND Ora_Fine>@p3",
                                                      "" & Attivita, Weekday(CampoData, FirstDayOfWeek.Monday), CampoData, CampoOra).ExecuteScalar() IsNot Nothing
                    End If
                Case 2
                    Giorno_Festivo = ParamCommand("SELECT TOP 1 1 FROM Tabella_Festivi WHERE ID_Festivita=@p0 AND Club_Open<>0", CampoData).ExecuteScalar() IsNot Nothing
            End Select
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
            Giorno_Festivo = False
        End Try
    End Function

    'INIZIO DEL PERIODO DELL'INTERVALLO CHE TERMINA OGGI (Intervalli_DD: DDIntervallo elementi di
    'Periodo_SMA 1 giorni, 2 settimane, 3 mesi, 4 anni)
    Private Function Cerca_Data_Inizio(ByVal Intervallo As Object) As Object
        ' Two reads of the same Intervalli_DD row give the count and the unit. An unknown unit or
        ' an error returns Nothing.
        Try
            Dim Elementi As Integer = ZeroSeNullo(ParamCommand("SELECT TOP 1 DDIntervallo FROM Intervalli_DD WHERE ID=@p0", Intervallo).ExecuteScalar())
            Dim temp As Date
            Select Case ZeroSeNullo(ParamCommand("SELECT TOP 1 Periodo_SMA FROM Intervalli_DD WHERE ID=@p0", Intervallo).ExecuteScalar())
                Case 1
                    Cerca_Data_Inizio = DateAdd(DateInterval.Day, -Elementi + 1, Today)
                Case 2
                    ' The week start is the Monday of the week reached by going back Elementi-1
                    ' weeks. For example, with Elementi 2 on a Wednesday, temp is last Wednesday,
                    ' minus 2 days, giving last Monday.
                    temp = DateAdd(DateInterval.WeekOfYear, -Elementi + 1, Today)
                    Cerca_Data_Inizio = DateAdd(DateInterval.Day, -Weekday(temp, FirstDayOfWeek.Monday) + 1, temp)
                Case 3
                    ' Months and years snap to the first day of the period. For example, Elementi
                    ' 3 in March goes back to January and returns its first day.
                    temp = DateAdd(DateInterval.Month, -Elementi + 1, Today)
                    Cerca_Data_Inizio = DateSerial(Year(temp), Month(temp), 1)
                Case 4
                    temp = DateAdd(DateInterval.Year, -Elementi + 1, Today)
                    Cerca_Data_Inizio = DateSerial(Year(temp), 1, 1)
            End Select
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
    End Function

    'FINE DEL PERIODO CHE CONTIENE OGGI: OGGI, DOMENICA, ULTIMO DEL MESE O 31/12
    Private Function Cerca_Data_Fine(ByVal Intervallo As Object) As Object
        ' With the Monday-based weekday, Wednesday gives 7-3 = 4 days ahead, so the week ends on
        ' Sunday. Day 0 of the next month is the last day of this month, which also rolls
        ' correctly in December through month 13.
        Try
            Select Case ZeroSeNullo(ParamCommand("SELECT TOP 1 Periodo_SMA FROM Intervalli_DD WHERE ID=@p0", Intervallo).ExecuteScalar())
                Case 1
                    Cerca_Data_Fine = Today
                Case 2
                    Cerca_Data_Fine = DateAdd(DateInterval.Day, 7 - Weekday(Today, FirstDayOfWeek.Monday), Today)
                Case 3
                    Cerca_Data_Fine = DateSerial(Year(Today), Month(Today) + 1, 0)
                Case 4
                    Cerca_Data_Fine = DateSerial(Year(Today), 12, 31)
            End Select
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
    End Function

    'COME Conta_Presenze_Periodo, PIU' LE PRENOTAZIONI DEL CLIENTE NEL PERIODO NON ANCORA ENTRATE
    Private Function Conta_Presenze_Prenotazioni_Periodo(Cliente, IDIntervallo, Data1, Data2, Iscrizione, Aggiunta, Optional Codice_Struttura = Nothing, Optional ID_Pacchetto = 0)
        ' The result is a late-bound Object and is Nothing on error. For example, 4 attendances
        ' plus 1 course booking and 2 service bookings between Data1 and Data2 inclusive, not yet
        ' entered, give 7.
        Try
            Dim Contatore As Integer = ZeroSeNullo(Conta_Presenze_Periodo(Cliente, IDIntervallo, Data1, Data2, Iscrizione, Aggiunta, Codice_Struttura, ID_Pacchetto))
            Dim Cond As String = " WHERE Codice_Cliente=@p0 AND Data_Prenotazione Between @p1 And @p2 AND Ingresso=0"
            Contatore += ParamCommand("SELECT Count(*) FROM Gestione_Prenotazioni_Corsi" & Cond, "" & Cliente, Data1, Data2).ExecuteScalar()
            Contatore += ParamCommand("SELECT Count(*) FROM Gestione_Prenotazioni_Servizi" & Cond, "" & Cliente, Data1, Data2).ExecuteScalar()
            Conta_Presenze_Prenotazioni_Periodo = Contatore
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
    End Function

    'ORA MASSIMA DI USCITA: ENTRATA + TEMPO DI PERMANENZA (MINUTI) O FINE FASCIA (AOre), LA PRIMA
    'DELLE DUE; Nothing = NESSUN LIMITE
    Private Function Calcola_Ora_Uscita(Cliente, Codice_Abbonamento, Codice_Pacchetto, Codice_Struttura, ID_Prenotazione, DDSettimana, OraEntrata, Tempo_Permanenza, Codice_Biglietto, AOre) As Object
        ' Times are rebased onto 1899-12-30 so that only the time of day is compared. For example,
        ' entry at 18:30 with 90 minutes gives 20:00; an AOre of 19:45 is earlier, so 19:45 is
        ' returned. With neither value, the result is Nothing.
        Try
            If ZeroSeNullo(Tempo_Permanenza) > 0 Then
                Calcola_Ora_Uscita = CDate("1899-12-30 " & Format(DateAddBW("n", ZeroSeNullo(Tempo_Permanenza), OraEntrata), "HH:mm:ss"))
            End If
            If Not IsNothing(AOre) AndAlso Not Nullo_Vuoto(AOre) Then
                Dim Fine As Date = CDate("1899-12-30 " & Format(AOre, "HH:mm:ss"))
                If IsNothing(Calcola_Ora_Uscita) OrElse Fine < Calcola_Ora_Uscita Then Calcola_Ora_Uscita = Fine
            End If
        Catch ex As Exception
            sError_Glo &= GetErrorLog(ex)
        End Try
    End Function

    'REGISTRA LA PRESENZA DEL CLIENTE: Presenze, Presenze_Strutture delle righe confermate, sedute,
    'Gestione_Entrate e Controllo_Fascia_Oraria (uscite gestite), Log_Entrate.
    'Irregolare = 1: ingresso rifiutato ma registrato
    Private Function Salva_Presenza(Codice, Data_Presenza, Ora_Presenza, IndTerminale, StatoCliente, Codice_Iscrizione, DesProdotto, Scadenza, Cognome, Nome, Rinnovo, Irregolare) As Short
        ' The attendance ID is the value of counter 22 plus one, taken and saved while semaphore
        ' 103 is held. The counter row is created when the update touches none; for example, a
        ' counter at 41 gives ID 42.
        Dim ID_Presenza As Object
        Dim ID_Entrata As Long = 0
        Try
            Ritorno = Semaphore(103, True)
            ID_Presenza = Num_Contatore(2, 22) + 1
            SQL = "UPDATE Contatori SET ContatoreN = @p0 WHERE Cd_Tipo = 22"
            If ParamCommand(SQL, ID_Presenza).ExecuteNonQuery() = 0 Then ParamCommand("INSERT INTO Contatori (Cd_Tipo, ContatoreN) VALUES (22, @p0)", ID_Presenza).ExecuteNonQuery()
            Ritorno = Semaphore(103, False)

            ' The entry row is inserted first so that its ID_Entrata can be copied into
            ' Presenze_Strutture and Controllo_Fascia_Oraria. It stays 0 when the terminal does
            ' not manage exits.
            If GestioneUscita Then
                SQL = "INSERT INTO Gestione_Entrate (Codice_Cliente, Data_Entrata, Ora_Entrata, IndTerminale, Codice_Centro) " &
                      " VALUES (@p0, @p1, @p2, @p3, @p4)"
                ParamCommand(SQL, "" & Codice, Data_Presenza, Ora_Presenza, IndTerminale, "" & Codice_Centro_DB).ExecuteNonQuery()
                ' The highest ID for this client and date is taken as the row just inserted.
                ID_Entrata = ZeroSeNullo(ParamCommand("SELECT Max(ID_Entrata) FROM Gestione_Entrate WHERE Codice_Cliente=@p0 And Data_Entrata=@p1", "" & Codice, Data_Presenza).ExecuteScalar())
            End If

            SQL = "INSERT INTO Presenze (ID_Presenza, Codice_Cliente, Data_Presenza, Ora_Presenza, Fuori_Orario, Iscrizione_Scaduta, Ex_Terminali, Codice_Centro, IndTerminale, Codice_Tessera, Note_Tessera) " &
                  " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, -1, @p6, @p7, @p8, @p9)"
            ' The check flags are stored as -1/0 here but as 1/0 in Log_Entrate below.
            ParamCommand(SQL, ID_Presenza, "" & Codice, Data_Presenza, Ora_Presenza, IIf(FuoriOrario, -1, 0), IIf(IngressiScaduti, -1, 0),
                         "" & Codice_Centro_DB, IndTerminale, "" & Codice_Tessera_Glo, "" & Note_Tessera_Glo).ExecuteNonQuery()

            ' Only structure rows prepared in wTmp_Presenze_Strutture for this client with
            ' Conferma set are copied, with zero cost. Rows with Origine 'Aggiunta' carry their
            ' ID_Prenotazione as ID_Aggiunta, and the others get 0.
            SQL = "INSERT INTO Presenze_Strutture (ID_Presenza, Codice_Cliente, Codice_Struttura, Tipologia, Pagato, Costo_Presenza, Ora_Presenza, IndTerminale, Codice_Centro, ID_Entrata, Codice_Tessera, Iscrizione, ID_Aggiunta, ID_Pacchetto) " &
                  " SELECT @p0, Codice_Cliente, Codice_Struttura, Tipologia, Pagato, 0, @p1, @p2, @p3, @p4, @p5, Codice_Iscrizione, " &
                  " CASE WHEN Origine='Aggiunta' THEN ID_Prenotazione ELSE 0 END, ID_Pacchetto " &
                  " FROM wTmp_Presenze_Strutture WHERE Codice_Cliente=@p6 AND Conferma<>0"
            ParamCommand(SQL, ID_Presenza, Ora_Presenza, IndTerminale, "" & Codice_Centro_DB, ID_Entrata, "" & Codice_Tessera_Glo, "" & Codice).ExecuteNonQuery()

            'SEDUTE UTILIZZATE
            SQL = "UPDATE Iscrizioni_Strutture SET SeduteFatte=SeduteFatte+1 " &
                  " WHERE Sedute>0 AND ID IN (SELECT ID_Iscrizione FROM wTmp_Presenze_Strutture WHERE Codice_Cliente=@p0 AND Conferma<>0 AND Origine='Abbonamento')"
            ' Sessions are counted only for items with Sedute above 0. Confirmed subscription rows
            ' update Iscrizioni_Strutture and confirmed add-on rows update Gestione_Aggiunte.
            ParamCommand(SQL, "" & Codice).ExecuteNonQuery()
            SQL = "UPDATE Gestione_Aggiunte SET SeduteFatte=SeduteFatte+1 " &
                  " WHERE Sedute>0 AND ID IN (SELECT ID_Prenotazione FROM wTmp_Presenze_Strutture WHERE Codice_Cliente=@p0 AND Conferma<>0 AND Origine='Aggiunta')"
            ParamCommand(SQL, "" & Codice).ExecuteNonQuery()

            If GestioneUscita Then
                ' A client with no prepared exit time gets Nothing, which ParamCommand stores as a
                ' null AOre.
                Dim OraUscita As Object = ParamCommand("SELECT TOP 1 AOre FROM wTmp_OrarioUscita WHERE Codice_Cliente=@p0", "" & Codice).ExecuteScalar()
                Dim Punti As Long = Verifica_Punti_Terminali(IndTerminale, Codice)
                SQL = "INSERT INTO Controllo_Fascia_Oraria (Modalita, Codice_Cliente, Codice_Bis, Data_Presenza, Ora_Presenza, AOre, IndTerminale, ID_Presenza, ID_Entrata, Punti) " &
                      " VALUES (2, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)"
                ParamCommand(SQL, "" & Codice, "" & Codice_Tessera_Glo, Data_Presenza, Ora_Presenza, OraUscita, IndTerminale, ID_Presenza, ID_Entrata, Punti).ExecuteNonQuery()
            End If

            SQL = "INSERT INTO Log_Entrate (Codice_Cliente, Cognome, Nome, Data_Presenza, Ora_Presenza, Semaforo1, Semaforo2, Semaforo3, ID_Presenza, DesIrregolari, DesIrregolari_Att, IndTerminale, Uscita, Struttura_Ingresso) " &
                  " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, 0, @p12)"
            Dim Descrizione As Object = ParamCommand("SELECT TOP 1 Descrizione FROM Dettaglio_Terminali WHERE Indirizzo=@p0", IndTerminale).ExecuteScalar()
            ' Irregolare goes into Semaforo3 and chooses the label, so 1 records a refused entry.
            ' DesProdotto is cut to 255 characters.
            ParamCommand(SQL, "" & Codice, "" & Cognome, "" & Nome, Data_Presenza, Ora_Presenza, IIf(FuoriOrario, 1, 0), IIf(ClienteSosp, 1, 0), Irregolare, ID_Presenza,
                         Left(DesProdotto, 255), IIf(Irregolare = 1, "INGRESSO NON CONSENTITO", "INGRESSO"), IndTerminale, "" & Descrizione).ExecuteNonQuery()

            Salva_Presenza = 0
        Catch ex As Exception
            ' The semaphore is released again here so that a failure while holding it does not
            ' leave counter 22 locked for later readings.
            Ritorno = Semaphore(103, False)
            sError_Glo &= GetErrorLog(ex)
            Salva_Presenza = -1
        End Try
    End Function

#End Region

End Class
