Partial Public Class clsWebClass

    ''' <summary>
    ''' Reads a counter of Contatori: op 1 gives Contatore, any other op ContatoreN. 0 when the row
    ''' is missing or on error.
    ''' </summary>
    Private Function Num_Contatore(ByVal op, Cd_Tipo)
        ' Callers pass op 1 for the Contatore column and any other value for ContatoreN. A blank
        ' Cd_Tipo returns 0 before any query runs.
        Try
            Dim SQLStr As String
            If Nullo_Vuoto(Cd_Tipo) = True Then
                Num_Contatore = 0
                Exit Function
            End If
            If op = 1 Then
                SQLStr = "SELECT Contatore AS NumCont " _
                     & " FROM Contatori " _
                     & " WHERE Cd_Tipo=@p0"
            Else
                SQLStr = "SELECT ContatoreN AS NumCont " _
                    & " FROM Contatori " _
                    & " WHERE Cd_Tipo=@p0"
            End If

            ' Val turns Cd_Tipo into a number before it is bound to @p0. If ParamSQL fails it
            ' returns Nothing, so HasRows throws here; the Catch then logs the error and returns
            ' 0.
            Dim P0Reader As SqlClient.SqlDataReader = ParamSQL(0, SQLStr, Val(Cd_Tipo))
            If P0Reader.HasRows = False Then
                Num_Contatore = 0
            Else
                ' Only the first row is read. The loop exits after one pass, so any further
                ' Contatori rows with the same Cd_Tipo are ignored.
                Do While P0Reader.Read
                    Num_Contatore = P0Reader("NumCont")
                    Exit Do
                Loop
            End If
            P0Reader.Close()
        Catch ex As Exception
            WriteLog("Funzione: Num_Contatore Messaggio errore: " & ex.Message.ToString)
            Num_Contatore = 0
        End Try
    End Function

    ''' <summary>
    ''' Runs SQLScript on cnGlob with Valori bound to @p0, @p1, ...; a blank value goes as '' and a
    ''' text has its single quotes made double quotes, as CChrQ writes them. op 0 gives the reader,
    ''' 1 the first field of the first row (Nothing when blank, as DLookUpQ), 2 the rows affected.
    ''' An error is logged and gives Nothing, as in GetReaderFromSQL.
    ''' </summary>
    Private Function ParamSQL(ByVal op As Short, ByVal SQLScript As String, ParamArray Valori() As Object) As Object
        ' cnGlob is shared with every other method in the class. It is reopened here whenever a
        ' previous caller has closed it, so each query works whatever state the connection was
        ' left in.
        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            Using Cmd As New SqlClient.SqlCommand(SQLScript, cnGlob)
                Cmd.CommandTimeout = 30
                ' Parameters are named by position: the first value is @p0, the next @p1, and so
                ' on. The SQL text must therefore use the names in the same order the values are
                ' passed.
                For i As Integer = 0 To Valori.Length - 1
                    ' A value that Nullo_Vuoto treats as blank is bound as an empty string, not as
                    ' a database null. Queries comparing against it match '' rather than testing
                    ' IS NULL.
                    If Nullo_Vuoto(Valori(i)) Then
                        Cmd.Parameters.AddWithValue("@p" & i, "")
                    ElseIf TypeOf Valori(i) Is String Then
                        Cmd.Parameters.AddWithValue("@p" & i, Replace(Valori(i), "'", ControlChars.Quote))
                    Else
                        Cmd.Parameters.AddWithValue("@p" & i, Valori(i))
                    End If
                Next
                Select Case op
                    ' The reader is returned while cnGlob stays open. The caller owns it and
                    ' closes it; every caller in this class does so after its read loop.
                    Case 0 : Return Cmd.ExecuteReader()
                    Case 1
                        Dim Valore As Object = Cmd.ExecuteScalar()
                        ' A scalar that Nullo_Vuoto considers blank comes back as Nothing. The
                        ' EXISTS checks elsewhere therefore see either 1 or Nothing.
                        If Nullo_Vuoto(Valore) Then Return Nothing
                        Return Valore
                    Case Else : Return Cmd.ExecuteNonQuery()
                End Select
            End Using
        Catch ex As Exception
            ' MsgErrore is set and the error is logged, but nothing is thrown. Callers that need
            ' to detect a failure must check for a Nothing result.
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: ParamSQL Messaggio errore: " & MsgErrore)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Service Pay through DorveVex.exe for the staged sales of ID_Sessione (op 8 state sync,
    ''' op 10 submission). 0 ok, -1 failure.
    ''' </summary>
    Private Function Gestione_ServicePay_New(ByVal op As Integer) As Int16
        ' The op value is passed through unchanged, and the result is whatever Gestione_ServicePay
        ' returns.
        Return Gestione_ServicePay(op)
    End Function

    Private Sub LogInterfaceQ(ByVal Testo As String)
        ' Tags the text so these interface messages can be picked out of the shared log.
        WriteLog("LogInterfaceQ:" & Testo)
    End Sub

    ''' <summary>
    ''' A new random password of eight letters and digits.
    ''' </summary>
    Private Function Pwd_Casuale() As String
        ' The alphabet has 56 characters: 24 upper-case letters, 24 lower-case letters and 8
        ' digits.
        Const Caratteri As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnpqrstuvwxyz23456789"
        Dim Buffer(7) As Byte
        Dim Pwd As String = ""
        Using Rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            ' A cryptographic generator fills the eight-byte buffer, one byte per password
            ' character.
            Rng.GetBytes(Buffer)
        End Using
        For Each b As Byte In Buffer
            ' Each byte from 0 to 255 is reduced modulo 56 to pick a character. For example, byte
            ' 200 gives 200 mod 56 = 32, and index 32 is the lower-case i.
            Pwd &= Caratteri.Chars(b Mod Caratteri.Length)
        Next
        Return Pwd
    End Function

    ''' <summary>
    ''' Rebuilds the client's Modalita=2 rows of wTmp_PromoWeb_SQL from the lines of his
    ''' convention (Anagrafica_Clienti.ID_Conv) valid today. 1 ok, 0 error.
    ''' </summary>
    Private Function Verifica_Convenzioni(ByRef Cliente As Object) As Short
        Dim sSQL As String
        Dim IDConv As Object
        Dim DataValida As Date
        Dim NomeFunzione As String = "Verifica_Convenzioni"

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Only the date part is used. The same value is bound once as @p2 and is tested
            ' against both the start and the end of the convention.
            DataValida = Today

            ' The client's earlier mode-2 rows are deleted first, so running this again replaces
            ' them instead of duplicating them.
            sSQL = "DELETE FROM wTmp_PromoWeb_SQL " &
                   " WHERE Modalita=2 AND Codice_Cliente=@p0"
            ParamSQL(2, sSQL, Cliente)

            ' ID_Conv is null or zero when the client has no convention. ZeroSeNullo turns that
            ' into 0, which skips the insert below and leaves the client with no mode-2 rows.
            IDConv = ParamSQL(1, "SELECT ID_Conv FROM Anagrafica_Clienti WHERE Codice_Cliente=@p0", Cliente)

            If ZeroSeNullo(IDConv) > 0 Then
                ' Each matching convention line becomes one row with Importo set to 0. The
                ' convention's start and end dates fill Inizio and Scadenza, and its description
                ' fills Notes.
                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" &
                       " (Tipologia, Codice, ID_Scadenza, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Notes, Codice_Cliente, Modalita) " &
                       " SELECT Convenzioni_Righe.Tipologia, Convenzioni_Righe.Codice, Convenzioni_Righe.ID_Scadenza, Anagrafica_Convenzioni.Data_Inizio, Anagrafica_Convenzioni.Data_Fine, 0, " &
                       " Convenzioni_Righe.Sconto, Convenzioni_Righe.Importo_Sconto, Anagrafica_Convenzioni.Descrizione, @p0, 2 " &
                       " FROM Anagrafica_Convenzioni INNER JOIN Convenzioni_Righe ON Anagrafica_Convenzioni.ID_Conv=Convenzioni_Righe.ID_Conv " &
                       " WHERE Anagrafica_Convenzioni.ID_Conv=@p1" &
                       " AND Anagrafica_Convenzioni.Data_Inizio<=@p2" &
                       " AND Anagrafica_Convenzioni.Data_Fine>=@p2"
                ParamSQL(2, sSQL, Cliente, ZeroSeNullo(IDConv), DataValida)
            End If

            ' ParamSQL logs and absorbs its own errors, so 1 means only that nothing threw inside
            ' this method.
            Verifica_Convenzioni = 1

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            Verifica_Convenzioni = 0
        End Try
    End Function

    ''' <summary>
    ''' After a booking covered by a plan is cancelled, moves the client's unpaid cart booking of
    ''' the same activity onto that plan: the booking takes the plan keys and the entry, the plan
    ''' one more session used, and the cart line goes.
    ''' </summary>
    Private Function Regolarizza_Pren_Carrello(ByRef Cliente, ByRef Attivita, ByRef Abbonamento, ByRef Iscrizione, ByRef IDIscrizione, ByRef IDPacchetto, ByRef IDAggiunta) As Short
        Const NomeFunzione As String = "Regolarizza_Pren_Carrello"
        Dim rs As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim IDCarrello As Long = 0
        Dim IDPren As Long = 0
        Dim TabellaPren As String = Nothing

        Try
            Regolarizza_Pren_Carrello = 0

            ' Only cart rows that carry a booking are considered: web, not done, with a cost, and
            ' with one of the three Singola keys set. The row with the earliest Data_Inizio wins.
            sSQL = "SELECT TOP 1 ID, Singola, Singola_Corsi, Singola_Servizi " &
                   " FROM Gestione_Aggiunte " &
                   " WHERE Codice_Cliente=@p0 AND Codice_Struttura=@p1" &
                   " AND Web_Pren<>0 AND Fatto=0 AND Costo_Aggiunta>0 AND (Singola+Singola_Corsi+Singola_Servizi>0)" &
                   " ORDER BY Data_Inizio"
            rs = ParamSQL(0, sSQL, Cliente, Attivita)
            If rs.HasRows Then
                Do While rs.Read
                    IDCarrello = rs("ID")
                    ' The key that points to the booking decides the table: a course booking
                    ' first, then a service booking, then a plain booking. For example,
                    ' Singola_Corsi 0 and Singola_Servizi 57 means row 57 of
                    ' Gestione_Prenotazioni_Servizi.
                    If rs("Singola_Corsi") > 0 Then
                        TabellaPren = "Gestione_Prenotazioni_Corsi" : IDPren = rs("Singola_Corsi")
                    ElseIf rs("Singola_Servizi") > 0 Then
                        TabellaPren = "Gestione_Prenotazioni_Servizi" : IDPren = rs("Singola_Servizi")
                    Else
                        TabellaPren = "Gestione_Prenotazioni" : IDPren = rs("Singola")
                    End If
                    Exit Do
                Loop
            End If
            rs.Close()

            ' With no cart row found, the method returns 0 and changes nothing.
            If IDCarrello = 0 Then Exit Function

            ' TabellaPren can only hold one of the three literal table names chosen above.
            ' Codice_Cliente in the WHERE clause stops the update from touching another client's
            ' booking.
            sSQL = "UPDATE " & TabellaPren &
                   " SET Codice_Abbonamento=@p0, Codice_Iscrizione=@p1" &
                   ", ID_Iscrizione=@p2, ID_Pacchetto=@p3" &
                   ", ID_Aggiunta=@p4, Ingresso_Scalato=-1, Costo_Prenotazione=0 " &
                   " WHERE ID=@p5 AND Codice_Cliente=@p6"
            ' Blank plan IDs are written as 0. Ingresso_Scalato -1 marks the entry as charged to
            ' the plan, and the booking cost is cleared.
            ParamSQL(2, sSQL, Abbonamento, Iscrizione, ZeroSeNullo(IDIscrizione), ZeroSeNullo(IDPacchetto), ZeroSeNullo(IDAggiunta), IDPren, Cliente)

            ' Exactly one counter is incremented: the subscription row when IDIscrizione is set,
            ' otherwise the package row. IDPacchetto alone moves no counter.
            If ZeroSeNullo(IDIscrizione) > 0 Then
                sSQL = "UPDATE Iscrizioni_Strutture SET SeduteFatte=SeduteFatte+1 " &
                       " WHERE ID=@p0 AND Codice_Cliente=@p1"
                ParamSQL(2, sSQL, ZeroSeNullo(IDIscrizione), Cliente)
            ElseIf ZeroSeNullo(IDAggiunta) > 0 Then
                sSQL = "UPDATE Gestione_Aggiunte SET SeduteFatte=SeduteFatte+1 " &
                       " WHERE ID=@p0 AND Codice_Cliente=@p1"
                ParamSQL(2, sSQL, ZeroSeNullo(IDAggiunta), Cliente)
            End If

            ' The cart line is deleted last, after the booking and the plan have been updated from
            ' the values read above.
            sSQL = "DELETE FROM Gestione_Aggiunte WHERE ID=@p0"
            ParamSQL(2, sSQL, IDCarrello)

            Regolarizza_Pren_Carrello = 1

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            Regolarizza_Pren_Carrello = 0
        End Try
    End Function

    ''' <summary>
    ''' Records the viewing of an on-demand video in Gestione_OnDemand; with ScaloP set it uses one
    ''' entry of the plan passed (Iscrizioni_Strutture row IDIscrizione, else the package ID_Pacchetto).
    ''' </summary>
    Public Function OnDemand_VideoSel(ByRef op As String, ByRef Cliente As String, ByRef Link_Folder As String, ByRef Link_Video As String, ByRef Titolo_Video As String,
                                      ByRef Addetto As String, ByRef Abbonamento As String, ByRef Iscrizione As String, ByRef IDIscrizione As String, ByRef ID_Pacchetto As String, ByRef ScaloP As String) As String
        Dim Esito As String = "<ONDEMAND>"
        Dim cSQL As String
        Dim Scalato As Short = 0
        Dim FunctionName As String = "OnDemand_VideoSel"
        ' Date and time are captured once as text. Below they are converted back with CDate so the
        ' stored date and time belong to the same moment.
        Dim DataReg As String = Format(Today, "dd/MM/yyyy")
        Dim OraReg As String = Format(Now, "HH:mm")


        Try
            MsgErrore = Nothing
            TuttoOK = 1

            ' An entry is charged only when ScaloP is non-zero. The subscription takes priority
            ' over the package, and only rows with Scaduta=0 are updated.
            If ZeroSeNullo(ScaloP) <> 0 Then
                If ZeroSeNullo(IDIscrizione) > 0 Then
                    cSQL = "UPDATE Iscrizioni_Strutture SET SeduteFatte=SeduteFatte+1 " &
                           " WHERE ID=@p0 AND Codice_Cliente=@p1 AND Scaduta=0"
                    ' Scalato becomes -1 when the update touched at least one row, otherwise 0.
                    ' This is the value stored with the viewing and echoed in SCALATO.
                    Scalato = IIf(ParamSQL(2, cSQL, ZeroSeNullo(IDIscrizione), Cliente) > 0, -1, 0)
                ElseIf ZeroSeNullo(ID_Pacchetto) > 0 Then
                    ' The match is on ID_Pacchetto and not on the row ID. Every non-expired row of
                    ' the client with that package ID is incremented, and Scalato is -1 if any row
                    ' was.
                    cSQL = "UPDATE Gestione_Aggiunte SET SeduteFatte=SeduteFatte+1 " &
                           " WHERE ID_Pacchetto=@p0 AND Codice_Cliente=@p1 AND Scaduta=0"
                    Scalato = IIf(ParamSQL(2, cSQL, ZeroSeNullo(ID_Pacchetto), Cliente) > 0, -1, 0)
                End If
            End If

            cSQL = "INSERT INTO Gestione_OnDemand (Codice_Cliente, Titolo_Video, Codice_Abbonamento, Data_Reg, Ora_Reg, Scalato) " &
                   " VALUES (@p0, @p1, @p2, @p3, @p4, @p5)"
            ' Ora_Reg is stored as the time on the fixed date 1900-01-01. For example, 14:35 is
            ' saved as 1900-01-01 14:35.
            ParamSQL(2, cSQL, Cliente, Titolo_Video, Abbonamento, CDate(DataReg), DateSerial(1900, 1, 1).Add(CDate(OraReg).TimeOfDay), Scalato)

            ' The link is the folder and video joined directly, with no separator added. It is
            ' emitted only when nothing threw before this point.
            Esito &= "<LINKVIDEO><![CDATA[" & StringaZeroSeNullo(Link_Folder) & StringaZeroSeNullo(Link_Video) & "]]></LINKVIDEO>"
            Esito &= "<SCALATO>" & Scalato & "</SCALATO>"

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & FunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' The Finally block always appends ESITO, ERRMSG and the closing tag, so the reply is
            ' well formed even after an error. It also closes cnGlob, which ParamSQL reopens on
            ' its next call.
            Esito &= "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Esito &= "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Esito &= "</ONDEMAND>"
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
        Return Esito
    End Function

    ''' <summary>
    ''' Finds the client's plan that covers the activity on DataPren between DaOre and AOre, in the
    ''' order of the calendars: subscriptions, packages, wildcard and substitute subscriptions,
    ''' packages and multi-packages by activity. Sets the Pren_* fields of the plan found.
    ''' 1 = covered; 2 = a plan exists but has no entry left for the date; 0 = a plan exists but not
    ''' for that day or time band; -1 = no plan.
    ''' </summary>
    Private Function Verifica_Abbonamenti_Attivita(ByRef Cliente, ByRef DataPren, ByRef Attivita, ByRef DaOre, ByRef AOre) As Short
        Const NomeFunzione As String = "Verifica_Abbonamenti_Attivita"
        Dim rs As SqlClient.SqlDataReader
        Dim Ricerche(5) As String
        Dim Esito As Short = -1
        Dim Cond As String
        Dim Residuo As Integer
        Dim Fascia As Short
        Dim Codice As Object

        ' The output fields are cleared first, so a search that finds nothing leaves no values
        ' from an earlier call.
        Pren_Abbonamento = Nothing : Pren_Iscrizione = Nothing
        PrenID_Iscrizione = 0 : PrenID_Aggiunta = 0 : PrenID_Pacchetto = 0 : Pren_Punti = 0 : Pren_Sedute = 0

        Try
            ' @p2 is the booking date. A plan qualifies when it is not expired and its date range
            ' contains that day. The Replace chains add the table alias to these column names for
            ' each joined query.
            Cond = " AND Scaduta=0 AND Data_Inizio<=@p2 AND Data_Fine>=@p2"

            ' 1 subscription of the activity
            Ricerche(0) = "SELECT 1 AS Tipo, I.ID, I.Codice_Abbonamento AS Codice, I.Codice_Iscrizione, 0 AS ID_Pacchetto, I.Sedute, I.SeduteFatte, I.Data_Fine, G.Punti " &
                          " FROM Iscrizioni_Strutture I LEFT JOIN Gestione_Iscrizioni G ON I.Codice_Iscrizione=G.Codice_Iscrizione " &
                          " WHERE I.Codice_Cliente=@p0 AND I.Codice_Struttura=@p1" & Replace(Replace(Replace(Cond, "Scaduta", "I.Scaduta"), "Data_Inizio", "I.Data_Inizio"), "Data_Fine", "I.Data_Fine")
            ' 2 package of the activity
            Ricerche(1) = "SELECT 2 AS Tipo, ID, CASE WHEN Codice_Pacchetto Is Null OR Codice_Pacchetto='' THEN Codice_PacchettoM ELSE Codice_Pacchetto END AS Codice, '' AS Codice_Iscrizione, ID_Pacchetto, Sedute, SeduteFatte, Data_Fine, Punti " &
                          " FROM Gestione_Aggiunte " &
                          " WHERE Codice_Cliente=@p0 AND Codice_Struttura=@p1 AND (Singola+Singola_Corsi+Singola_Servizi=0)" & Cond
            ' 3 subscription through its activities (wildcard or substitute structure)
            Ricerche(2) = "SELECT 1 AS Tipo, I.ID, I.Codice_Abbonamento AS Codice, I.Codice_Iscrizione, 0 AS ID_Pacchetto, " &
                          " CASE WHEN A.Codice_Struttura Is Null OR A.Codice_Struttura='' THEN 0 ELSE I.Sedute END AS Sedute, I.SeduteFatte, I.Data_Fine, G.Punti " &
                          " FROM Iscrizioni_Strutture I INNER JOIN Abbonamenti_Strutture_Attivita A ON I.Codice_Abbonamento=A.Codice_Abbonamento LEFT JOIN Gestione_Iscrizioni G ON I.Codice_Iscrizione=G.Codice_Iscrizione " &
                          " WHERE I.Codice_Cliente=@p0 AND A.Codice=@p1" &
                          " AND (A.Codice_Struttura Is Null OR A.Codice_Struttura='' OR I.Codice_Struttura_Sost=A.Codice_Struttura)" & Replace(Replace(Replace(Cond, "Scaduta", "I.Scaduta"), "Data_Inizio", "I.Data_Inizio"), "Data_Fine", "I.Data_Fine")
            ' 4 package through its activities
            Ricerche(3) = "SELECT 2 AS Tipo, P.ID, P.Codice_Pacchetto AS Codice, '' AS Codice_Iscrizione, P.ID_Pacchetto, P.Sedute, P.SeduteFatte, P.Data_Fine, P.Punti " &
                          " FROM Gestione_Aggiunte P INNER JOIN Abbonamenti_Strutture_Attivita A ON P.Codice_Pacchetto=A.Codice_Abbonamento " &
                          " WHERE P.Codice_Cliente=@p0 AND A.Codice=@p1" & Replace(Replace(Replace(Cond, "Scaduta", "P.Scaduta"), "Data_Inizio", "P.Data_Inizio"), "Data_Fine", "P.Data_Fine")
            ' 5 multi-package through its activities (wildcard or substitute structure)
            Ricerche(4) = "SELECT 3 AS Tipo, P.ID, P.Codice_PacchettoM AS Codice, '' AS Codice_Iscrizione, P.ID_Pacchetto, " &
                          " CASE WHEN A.Codice_Struttura Is Null OR A.Codice_Struttura='' THEN 0 ELSE P.Sedute END AS Sedute, P.SeduteFatte, P.Data_Fine, P.Punti " &
                          " FROM Gestione_Aggiunte P INNER JOIN Abbonamenti_Strutture_Attivita A ON P.Codice_PacchettoM=A.Codice_Abbonamento " &
                          " WHERE P.Codice_Cliente=@p0 AND A.Codice=@p1" &
                          " AND (A.Codice_Struttura Is Null OR A.Codice_Struttura='' OR P.Codice_Struttura_Sost=A.Codice_Struttura)" & Replace(Replace(Replace(Cond, "Scaduta", "P.Scaduta"), "Data_Inizio", "P.Data_Inizio"), "Data_Fine", "P.Data_Fine")

            ' Ricerche has six slots but only five are filled. The loop stops at the first empty
            ' slot, so the searches run in array order.
            For Each sSQL As String In Ricerche
                If Nullo_Vuoto(sSQL) Then Exit For
                ' The booking date goes in as a date with no time, so the Data_Inizio and
                ' Data_Fine bounds compare whole days.
                rs = ParamSQL(0, sSQL, Cliente, Attivita, CDate(DataPren).Date)
                Do While rs.Read
                    Codice = rs("Codice")
                    ' Time bands and week days of the plan
                    If rs("Tipo") = 1 Then
                        ' The time-band check receives the plan code. For packages it also
                        ' receives the row ID, while subscriptions pass 0. Only a result of 1 is
                        ' treated as fitting the day and time.
                        Fascia = Verifica_Prenotazione_FasceOrarie(1, Cliente, DataPren, DaOre, AOre, Codice, 0, Attivita)
                    Else
                        Fascia = Verifica_Prenotazione_FasceOrarie(2, Cliente, DataPren, DaOre, AOre, Codice, rs("ID"), Attivita)
                    End If
                    ' Entries left: Sedute 0 is unlimited; future bookings already hold theirs.
                    If rs("Sedute") > 0 Then
                        If rs("Tipo") = 1 Then
                            ' Entries left equal sessions minus sessions used minus bookings from
                            ' today to the plan's end date. For example, Sedute 10, SeduteFatte 6
                            ' and 3 future bookings leave 1, which still covers the slot.
                            Residuo = rs("Sedute") - rs("SeduteFatte") - Conta_Prenotazioni(Cliente, Format(Today, "dd/MM/yyyy"), BW_CStr(rs("Data_Fine")), BW_CStr(Codice), 0, Attivita, CLng(rs("ID")), BW_CStr(rs("Codice_Iscrizione")), 0, 0, "", 1)
                        Else
                            Residuo = rs("Sedute") - rs("SeduteFatte") - Conta_Prenotazioni(Cliente, Format(Today, "dd/MM/yyyy"), BW_CStr(rs("Data_Fine")), BW_CStr(Codice), CLng(rs("ID")), Attivita, 0, "", CLng(rs("ID_Pacchetto")), 0, "", 1)
                        End If
                    Else
                        Residuo = 1
                    End If

                    ' The first candidate row is always recorded, and any later row that covers
                    ' the slot replaces it. The fields therefore describe either the covering plan
                    ' or the first plan seen.
                    If Esito = -1 Or (Fascia = 1 And Residuo > 0) Then
                        Pren_Abbonamento = StringaZeroSeNullo(Codice)
                        Pren_Punti = ZeroSeNullo(rs("Punti"))
                        If rs("Tipo") = 1 Then
                            Pren_Iscrizione = StringaZeroSeNullo(rs("Codice_Iscrizione"))
                            PrenID_Iscrizione = rs("ID") : PrenID_Aggiunta = 0 : PrenID_Pacchetto = 0
                        Else
                            Pren_Iscrizione = Nothing
                            PrenID_Iscrizione = 0 : PrenID_Aggiunta = rs("ID") : PrenID_Pacchetto = ZeroSeNullo(rs("ID_Pacchetto"))
                        End If
                        Pren_Sedute = Residuo
                    End If

                    ' Once the result is 2 it cannot fall back to 0, because 0 is set only while
                    ' the result is still -1. A later row can still raise 0 to 2, or either of
                    ' them to 1.
                    If Fascia = 1 And Residuo > 0 Then
                        Esito = 1
                        Exit Do
                    ElseIf Fascia = 1 Then
                        Esito = 2
                    ElseIf Esito = -1 Then
                        Esito = 0
                    End If
                Loop
                rs.Close()
                ' The first covering plan ends both loops. The reader is closed before the next
                ' search opens another one on cnGlob.
                If Esito = 1 Then Exit For
            Next

            If Esito <> 1 And Esito <> -1 Then
                ' The plan found stays in the fields for the "limit of the plan" message, but
                ' nothing is charged to it.
                PrenID_Iscrizione = 0 : PrenID_Aggiunta = 0 : PrenID_Pacchetto = 0 : Pren_Punti = 0
            End If

            ' After an exception the result is -1, but fields already set for earlier candidates
            ' are not cleared. TuttoOK is also set to 0, which the calendar reports in its ESITO.
            Verifica_Abbonamenti_Attivita = Esito

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            Verifica_Abbonamenti_Attivita = -1
        End Try
    End Function

    ''' <summary>
    ''' Slot calendar of one activity (course or service) from dataInizio to dataFine: one COLONNA
    ''' per day, one LEZIONE per timetabled slot with places, staff, client entitlement and state
    ''' FLABIL (1 bookable, 0 full with waiting list, 5 full, 2/3 booked / on the waiting list,
    ''' 4 closed, 6 holiday). codiceS and codiceP narrow the slots to one sub-area / staff member.
    ''' </summary>
    Public Function Caricamento_Calendario(ByRef clienteId As String, ByRef corsoId As String, ByRef dataInizio As String, ByRef dataFine As String, ByRef codiceS As String, ByRef codiceP As String) As String
        Const NomeFunzione As String = "Caricamento_Calendario"
        Dim wXelement As String = "<CALENDARIO>"
        Dim rdC As SqlClient.SqlDataReader
        Dim j As String
        Dim TabellaAtt, TabellaOrari, TabellaSedi, TabellaPers, TabellaPren, CampoCodice, CampoID As String
        Dim Descrizione As Object = Nothing
        Dim NoLista As Short = 0
        Dim Giorno As Date
        Dim Adesso As Date = Today
        Dim IDOrario As Long
        Dim DaOre, AOre As String
        Dim MaxClienti, Enrolled, Posti As Integer
        Dim Stato As Short
        Dim Abil As Short
        Dim CodSub, CodPers As Object
        Dim NomePers As String


        Try
            TuttoOK = 1
            MsgErrore = Nothing

            ' The activity code is looked up among courses first. Any code that is not a course is
            ' handled with the service tables, even if it does not exist there.
            If ParamSQL(1, "SELECT 1 WHERE EXISTS(SELECT * FROM Anagrafica_Corsi WHERE Codice_Corso=@p0)", corsoId) = 1 Then
                ' These names come only from the two fixed sets in this If block. They are the
                ' only text concatenated into the SQL below; every value goes in as a parameter.
                TabellaAtt = "Anagrafica_Corsi" : TabellaOrari = "Orario_Istruttori_Corsi" : TabellaSedi = "Corsi_Strutture" : TabellaPers = "Corsi_Personale"
                TabellaPren = "Gestione_Prenotazioni_Corsi" : CampoCodice = "Codice_Corso" : CampoID = "ID_Corso"
            Else
                TabellaAtt = "Anagrafica_Servizi" : TabellaOrari = "Orario_Servizi" : TabellaSedi = "Servizi_Strutture_Righe" : TabellaPers = "Servizi_Personale_Righe"
                TabellaPren = "Gestione_Prenotazioni_Servizi" : CampoCodice = "Codice_Servizio" : CampoID = "ID_Servizio"
            End If

            j = "SELECT TOP 1 Descrizione, NoLista_Web FROM " & TabellaAtt & " WHERE " & CampoCodice & "=@p0"
            rdC = ParamSQL(0, j, corsoId)
            Do While rdC.Read
                Descrizione = rdC("Descrizione")
                ' NoLista_Web -1 makes a full slot show state 5 instead of 0 (full with waiting
                ' list).
                NoLista = ZeroSeNullo(rdC("NoLista_Web"))
                Exit Do
            Loop
            rdC.Close()

            Giorno = CDate(dataInizio)
            ' Both ends are inclusive, so each day from dataInizio to dataFine gets a COLONNA,
            ' even a day with no slots. If dataFine is before dataInizio, no columns are produced.
            Do While Giorno <= CDate(dataFine)
                wXelement &= "<COLONNA>"
                wXelement &= "<HEADER>" & UCase(Format(Giorno, "ddd dd")) & "</HEADER>"
                wXelement &= "<DATA>" & Format(Giorno, "dd/MM/yyyy") & "</DATA>"

                j = "SELECT DISTINCT O.ID, O.DaOre, O.AOre, O.Web FROM " & TabellaOrari & " O "
                If Not Nullo_Vuoto(codiceS) Then
                    j &= " INNER JOIN " & TabellaSedi & " S ON O.ID=S." & CampoID & " AND S.Cd_SubStruttura=@p1"
                End If
                If Not Nullo_Vuoto(codiceP) Then
                    j &= " INNER JOIN " & TabellaPers & " P ON O.ID=P." & CampoID & " AND P.Codice=@p2"
                End If
                j &= " WHERE O." & CampoCodice & "=@p0" &
                     " AND O.DaData<=@p3 AND O.AData>=@p3" &
                     " AND O.GiornoSettimana=@p4 AND O.Web_Vis<>0 " &
                     " ORDER BY O.DaOre"
                ' @p1 and @p2 are always bound but appear in the SQL only when their filter is
                ' set. Weekday counts Monday as 1, so a Wednesday is compared as 3.
                rdC = ParamSQL(0, j, corsoId, codiceS, codiceP, Giorno, Weekday(Giorno, FirstDayOfWeek.Monday))
                Do While rdC.Read
                    IDOrario = rdC("ID")
                    DaOre = Format(rdC("DaOre"), "HH:mm")
                    AOre = Format(rdC("AOre"), "HH:mm")

                    MaxClienti = Capienza_Attivita(corsoId, IDOrario, Format(Giorno, "dd/MM/yyyy"))
                    ' Only rows with Enroll<>0 count toward occupancy. Waiting-list rows
                    ' (Enroll=0) are counted separately for the client below.
                    Enrolled = ParamSQL(1, "SELECT Count(*) FROM " & TabellaPren & " WHERE Enroll<>0 And " & CampoCodice & "=@p0 And " & CampoID & "=@p1 And Data_Prenotazione=@p2", corsoId, IDOrario, Giorno)

                    Stato = 1
                    ' A capacity of 0 or less means no limit, and Posti is -1. For example,
                    ' capacity 12 with 12 enrolled gives Posti 0 and state 0, or 5 when the
                    ' waiting list is disabled.
                    If MaxClienti > 0 Then
                        Posti = MaxClienti - Enrolled
                        If Posti <= 0 Then
                            Posti = 0
                            Stato = IIf(NoLista = -1, 5, 0)
                        End If
                    Else
                        Posti = -1
                    End If
                    ' Each later test overrides the earlier ones. The order of precedence is full,
                    ' then closed (past day or Web=0), then booked, then waiting list, then
                    ' holiday. For example, a past slot the client booked shows 2. A slot on
                    ' today's date is not past, because Adesso has no time part.
                    If Giorno < Adesso Or rdC("Web") = 0 Then Stato = 4
                    If ParamSQL(1, "SELECT 1 WHERE EXISTS(SELECT * FROM " & TabellaPren & " WHERE Enroll<>0 And " & CampoCodice & "=@p0 And " & CampoID & "=@p1 And Data_Prenotazione=@p2 And Codice_Cliente=@p3)", corsoId, IDOrario, Giorno, clienteId) = 1 Then Stato = 2
                    If ParamSQL(1, "SELECT 1 WHERE EXISTS(SELECT * FROM " & TabellaPren & " WHERE Enroll=0 And " & CampoCodice & "=@p0 And " & CampoID & "=@p1 And Data_Prenotazione=@p2 And Codice_Cliente=@p3)", corsoId, IDOrario, Giorno, clienteId) = 1 Then Stato = 3
                    If TabellaPren = "Gestione_Prenotazioni_Corsi" Then
                        ' The slot ID goes into a different argument of Giorno_Festivo depending
                        ' on whether the slot is a course or a service.
                        If Giorno_Festivo(1, Format(Giorno, "dd/MM/yyyy"), corsoId, DaOre, IDOrario, 0) <> 0 Then Stato = 6
                    Else
                        If Giorno_Festivo(1, Format(Giorno, "dd/MM/yyyy"), corsoId, DaOre, 0, IDOrario) <> 0 Then Stato = 6
                    End If

                    ' Each slot runs the full plan search, which also sets the shared Pren_*
                    ' fields. Those fields therefore hold the result of the last slot processed.
                    Abil = Verifica_Abbonamenti_Attivita(clienteId, Format(Giorno, "dd/MM/yyyy"), corsoId, DaOre, AOre)

                    CodSub = codiceS
                    ' Without a filter, the sub-area and staff member come from the first linked
                    ' row of the slot, if there is one.
                    If Nullo_Vuoto(CodSub) Then CodSub = ParamSQL(1, "SELECT Cd_SubStruttura FROM " & TabellaSedi & " WHERE " & CampoID & "=@p0", IDOrario)
                    CodPers = codiceP
                    If Nullo_Vuoto(CodPers) Then CodPers = ParamSQL(1, "SELECT Codice FROM " & TabellaPers & " WHERE " & CampoID & "=@p0", IDOrario)
                    NomePers = Nothing
                    If Not Nullo_Vuoto(CodPers) Then
                        ' The first two letters of the staff code choose which register to read
                        ' the name from. Any other prefix leaves the name empty.
                        Select Case Left(CodPers, 2)
                            Case "IS" : NomePers = StringaZeroSeNullo(ParamSQL(1, "SELECT Nome FROM Anagrafica_Istruttori WHERE Codice_Istruttore=@p0", CodPers))
                            Case "ME" : NomePers = StringaZeroSeNullo(ParamSQL(1, "SELECT Nome FROM Anagrafica_Medici WHERE Codice_Medico=@p0", CodPers))
                            Case "FI" : NomePers = StringaZeroSeNullo(ParamSQL(1, "SELECT Nome FROM Anagrafica_Fisioterapisti WHERE Codice_Fisioterapista=@p0", CodPers))
                            Case "ET" : NomePers = StringaZeroSeNullo(ParamSQL(1, "SELECT Nome FROM Anagrafica_Estetisti WHERE Codice_Estetista=@p0", CodPers))
                        End Select
                    End If

                    wXelement &= "<LEZIONE>"
                    wXelement &= "<CODLEZIONE>" & IDOrario & "</CODLEZIONE>"
                    wXelement &= "<DATA>" & Format(Giorno, "dd/MM/yyyy") & "</DATA>"
                    wXelement &= "<ORARIO>" & DaOre & "-" & AOre & "</ORARIO>"
                    ' The places figure in brackets is -1 when the slot has no capacity limit.
                    wXelement &= "<ISTRUTTORE><![CDATA[" & NomePers & " (" & Posti & ")]]></ISTRUTTORE>"
                    wXelement &= "<DESCODICE><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESCODICE>"
                    wXelement &= "<CODICES>" & StringaZeroSeNullo(CodSub) & "</CODICES>"
                    wXelement &= "<CODICEP>" & StringaZeroSeNullo(CodPers) & "</CODICEP>"
                    wXelement &= "<CODICEM></CODICEM>"
                    wXelement &= "<ATTPREN>" & Abil & "</ATTPREN>"
                    wXelement &= "<FLABIL>" & Stato & "</FLABIL>"
                    wXelement &= "</LEZIONE>"
                Loop
                rdC.Close()

                wXelement &= "</COLONNA>"
                Giorno = Giorno.AddDays(1)
            Loop

            ' The entitlement search may have stopped TuttoOK on its own error: report it here.
            wXelement &= "<MESSAGGIO><![CDATA[]]></MESSAGGIO>"

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            wXelement &= "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            wXelement &= "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            wXelement &= "</CALENDARIO>"
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
        Return wXelement
    End Function

    ''' <summary>
    ''' Puts one item in the client's web cart (Web_Pren=1, Fatto=0, Pagato=0) at the price and
    ''' with the checks of Carrello_Vendite_Riepilogo and the dates of Carrello_Vendite_Riepilogo_Date
    ''' moved to DataRif: Tipo 1 subscription, 2 article, 3 package, 4 multi-package, 8 fixed
    ''' deadline, 9 money-card top-up.
    ''' </summary>
    Public Function Carrello_Vendite_Conferma(ByRef Tipo As String, ByRef Codice As String, ByRef Cliente As String, ByRef DataRif As String, ByRef Importo As String) As String
        Const NomeFunzione As String = "Carrello_Vendite_Conferma"
        Dim Riepilogo, Date_ As XElement
        Dim Prezzo As Double = 0
        Dim Desc As String = Nothing, NoteS As String = Nothing
        Dim DataI, DataF As Object
        Dim Oggi As String = Format(Today, "dd/MM/yyyy")
        Dim sSQL As String
        Dim CdIntestazione As Object, CodCentro As Object
        Dim IDPacchetto As Integer
        Dim rs As SqlClient.SqlDataReader
        Dim MaxProg As Object
        Dim CdIscrizione As Long

        ' Price, eligibility and dates from the two summary operations (each opens and closes the
        ' connection itself).
        Riepilogo = XElement.Parse(Carrello_Vendite_Riepilogo(Tipo, Codice, Cliente, Importo))
        ' A summary whose ESITO is not 1 is returned to the caller as it stands, and nothing is
        ' written.
        If CStr(Riepilogo.Element("ESITO")) <> "1" Then Return Riepilogo.ToString(SaveOptions.DisableFormatting)
        Date_ = XElement.Parse(Carrello_Vendite_Riepilogo_Date(Tipo, Codice, Cliente))
        If CStr(Date_.Element("ESITO")) <> "1" Then Return Date_.ToString(SaveOptions.DisableFormatting)

        Prezzo = ZeroSeNullo(CStr(Riepilogo.Element("IMPORTO")))
        Desc = CStr(Riepilogo.Element("DESC"))
        NoteS = CStr(Riepilogo.Element("NOTE"))
        DataI = CStr(Date_.Element("DATAI"))
        DataF = CStr(Date_.Element("DATAF"))
        If IsDate(DataRif) And IsDate(DataI) Then
            ' The end date moves by the same number of days as the start date. For example, DataI
            ' on day 1, DataF on day 30 and DataRif on day 10 give a 9-day shift, so DataF becomes
            ' day 39 and DataI day 10.
            If IsDate(DataF) Then DataF = Format(DateAdd(DateInterval.Day, DateDiff(DateInterval.Day, CDate(DataI), CDate(DataRif)), CDate(DataF)), "dd/MM/yyyy")
            DataI = Format(CDate(DataRif), "dd/MM/yyyy")
        End If
        ' Missing dates fall back to today for the start, and to the start date for the end.
        If Not IsDate(DataI) Then DataI = Oggi
        If Not IsDate(DataF) Then DataF = DataI


        Try
            TuttoOK = 1
            MsgErrore = Nothing

            ' The default invoice header is applied to every type of sale, stored as 0 when none
            ' is marked as default.
            CdIntestazione = DLookUpQ("Cd_Intestazione", "Anagrafica_Intestazioni_FA", "[Default]<>0")
            CodCentro = Nothing

            Select Case Tipo
                Case "1"
                    CodCentro = ParamSQL(1, "SELECT Codice_Centro FROM Anagrafica_Abbonamenti WHERE Codice_Abbonamento=@p0", Codice)
                    ' The new number is the highest Cd_Iscrizione plus one, and Codice_Iscrizione
                    ' is the client code, a slash and that number. For example, client C1 with a
                    ' maximum of 41 gets 42 and C1/42.
                    CdIscrizione = ZeroSeNullo(DMaxQ("Cd_Iscrizione", "Gestione_Iscrizioni", "(1=1)")) + 1
                    sSQL = "INSERT INTO Gestione_Iscrizioni (Cd_Iscrizione, Codice_Iscrizione, Codice_Cliente, Codice_Abbonamento, Descrizione, Costo_Iscrizione, Data_Inizio, Data_Fine, Data_Reg, Punti, " &
                           "Sconto, Note_Sconto, Web_Pren, Fatto, Scaduta, Last_Date, Cd_Intestazione, Codice_Centro) " &
                           " SELECT @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 0, 0, @p9, 1, 0, 0, GETDATE(), @p10, @p11"
                    ParamSQL(2, sSQL, CdIscrizione, Cliente & "/" & CdIscrizione, Cliente, Codice, Desc, Prezzo, CDate(DataI), CDate(DataF), CDate(Oggi), NoteS, ZeroSeNullo(CdIntestazione), CodCentro)
                Case "2"
                    CodCentro = ParamSQL(1, "SELECT Codice_Centro FROM Anagrafica_Articoli WHERE Codice_Articolo=@p0", Codice)
                    ' The article is sold as quantity 1, so @p2 fills both the unit price and the
                    ' total.
                    sSQL = "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Prezzo_Unitario, Qta, Totale, Data_Acquisto, Sconto, Note_Sconto, Web_Pren, Fatto, Pagato, Last_Date, Cd_Intestazione, Codice_Centro) " &
                           " VALUES (@p0, @p1, @p2, 1, @p2, @p3, 0, @p4, 1, 0, 0, GETDATE(), @p5, @p6)"
                    ParamSQL(2, sSQL, Cliente, Codice, Prezzo, CDate(DataI), NoteS, ZeroSeNullo(CdIntestazione), CodCentro)
                Case "3", "4"
                    Dim CampoPac As String = IIf(Tipo = "3", "Codice_Pacchetto", "Codice_PacchettoM")
                    CodCentro = ParamSQL(1, "SELECT Codice_Centro FROM " & IIf(Tipo = "3", "Anagrafica_Pacchetti", "Anagrafica_Pacchetti_Multipli") & " WHERE " & CampoPac & "=@p0", Codice)
                    ' Prog_Riga continues the client's own sequence and starts at 1 when the
                    ' client has no rows. Sedute and the three Singola keys are 0, which is what
                    ' the package searches in Verifica_Abbonamenti_Attivita require and what
                    ' Regolarizza_Pren_Carrello skips.
                    IDPacchetto = MaxID_Pacchetto()
                    MaxProg = ZeroSeNullo(ParamSQL(1, "SELECT Max(Prog_Riga) FROM Gestione_Aggiunte WHERE Codice_Cliente=@p0", Cliente))
                    sSQL = "INSERT INTO Gestione_Aggiunte (Codice_Cliente, Tipologia, " & CampoPac & ", Codice_Struttura, ID_Pacchetto, Data_Inizio, Data_Fine, Data_Acquisto, Sedute, SeduteFatte, Costo_Aggiunta, " &
                           "Singola, Singola_Corsi, Singola_Servizi, Prog_Riga, Scaduta, Sconto, Note_Sconto, Web_Pren, Fatto, Pagato, Last_Date, Codice_Operatore, Cd_Intestazione, Codice_Centro) " &
                           " VALUES (@p0, 1, @p1, Null, @p2, @p3, @p4, @p5, 0, 0, @p6, " &
                           "0, 0, 0, @p7, 0, 0, @p8, 1, 0, 0, GETDATE(), 'WEB', @p9, @p10)"
                    ParamSQL(2, sSQL, Cliente, Codice, IDPacchetto, CDate(DataI), CDate(DataF), CDate(Oggi), Prezzo, MaxProg + 1, NoteS, ZeroSeNullo(CdIntestazione), CodCentro)
                Case "8"
                    ' The deadline type and ID are copied from the detail row. If no
                    ' ScadenzeFisse_Dettaglio row matches, nothing is inserted and ESITO stays 1.
                    sSQL = "INSERT INTO AnagraficaC_Clienti (Codice_Cliente, Tipo_Certificato, ID_Scadenza, Data_Rinnovo, Data_Scadenza, Costo_Certificato, Pagato, Data_Reg, Codice_Operatore, Fatto, DaConsegnare, Sconto, Note_Sconto, Last_Date, Cd_Intestazione, Web_Pren) " &
                           " SELECT @p0, Tipo_Scadenza, ID_Scadenza, @p1, @p2, @p3, 0, @p4, 'WEB', 0, 0, 0, @p5, GETDATE(), @p6, 1 " &
                           " FROM ScadenzeFisse_Dettaglio WHERE ID_Scadenza=@p7"
                    ParamSQL(2, sSQL, Cliente, CDate(DataI), CDate(DataF), Prezzo, CDate(Oggi), NoteS, ZeroSeNullo(CdIntestazione), ZeroSeNullo(Codice))
                Case "9"
                    Dim CdMoneyCard As Object = Nothing
                    ' The top-up goes to the first card the client holds of that type. Without
                    ' such a card, nothing is written and the reply reports the error.
                    sSQL = "SELECT TOP 1 Cd_MoneyCard FROM Gestione_MoneyCard WHERE Codice_Cliente=@p0 AND ID_TipoMC=@p1"
                    rs = ParamSQL(0, sSQL, Cliente, ZeroSeNullo(Codice))
                    Do While rs.Read
                        CdMoneyCard = rs("Cd_MoneyCard")
                        Exit Do
                    Loop
                    rs.Close()
                    If Nullo_Vuoto(CdMoneyCard) Then
                        TuttoOK = 0
                        MsgErrore = "Money card non trovata."
                    Else
                        sSQL = "INSERT INTO Gestione_MoneyCard_Ricarica (Cd_MoneyCard, Codice_Cliente, Importo, Data_Ricarica, Ricarica_Omaggio, Ricarica_BE, Sconto, Note_Sconto, Web_Pren, Fatto, Last_Date, Cd_Intestazione) " &
                               " VALUES (@p0, @p1, @p2, @p3, 0, 0, 0, @p4, 1, 0, GETDATE(), @p5)"
                        ParamSQL(2, sSQL, CdMoneyCard, Cliente, Prezzo, CDate(DataI), NoteS, ZeroSeNullo(CdIntestazione))
                    End If
                Case Else
                    TuttoOK = 0
                    MsgErrore = "Tipo vendita non gestito."
            End Select

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            rs = Nothing
            ' cnGlob is closed whether the branch succeeded or failed.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

        ' The reply echoes the dates actually used, after any shift or fallback. The code is
        ' wrapped in single quotes, and the amount is formatted with two decimals.
        Return "<VENDITA>" &
               "<TIPO>" & Tipo & "</TIPO>" &
               "<CODICE>'" & Codice & "'</CODICE>" &
               "<DESC><![CDATA[" & StringaZeroSeNullo(Desc) & "]]></DESC>" &
               "<IMPORTO>" & Format(Prezzo, "#,##0.00") & "</IMPORTO>" &
               "<DATAI>" & DataI & "</DATAI>" &
               "<DATAF>" & DataF & "</DATAF>" &
               "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" &
               "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" &
               "</VENDITA>"
    End Function

End Class
