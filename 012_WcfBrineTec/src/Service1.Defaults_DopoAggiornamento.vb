' Loads the service's operating settings from the database into shared fields and provides small
' helpers for the service's SQL work. Defaults_DopoAggiornamento fills the Impostazioni slots, the
' per-mode entry flags, the fixed-expiry table, the photo-path flag and the CondGlo filter, which
' later methods such as Stato_Cliente and DesIrregolarita then read. The remaining functions build
' SQL fragments, pad or trim strings, read counters and set or clear rows in the Semafori table.
' Every helper catches its own exceptions and appends the logged text to sError_Glo instead of
' throwing, and Sblocco_Semaforo hands that accumulated text back to the caller through its ByRef
' argument.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Transactions
Imports System.Data.OleDb
Imports RestSharp

Partial Public Class Service1
    Implements IService1

    Dim Intervallo_Presenze
    ''' <summary>
    ''' Becomes True when any settings row has a non-zero DB_Unico; nothing in this class sets it
    ''' back to False.
    ''' </summary>
    Dim GestioneDBUnico As Boolean
    ''' <summary>
    ''' Equals 15, and Defaults_DopoAggiornamento uses it only as the index of the NoEntry15 slot.
    ''' </summary>
    Private Const KEEPALIVEPERIOD = 15

    ''' <summary>
    ''' SQL filter fragment made of " And (Modalita&lt;&gt;n)" clauses, one for each mode whose
    ''' entry flag is 0. Each clause starts with And, so it has to be appended after an existing
    ''' WHERE condition.
    ''' </summary>
    Dim CondGlo As String
    ''' <summary>
    ''' Declared without bounds, so it must be ReDim'd to at least index 22 before
    ''' Defaults_DopoAggiornamento runs, or the first assignment throws and ends up in the Catch.
    ''' </summary>
    Dim BloccaEntrate_Val()
    ''' <summary>
    ''' Rows of Tabella_ScadenzeFisse, stored from index 1 in Tipo_Scadenza order; DesIrregolarita
    ''' reads slots 1 to 6.
    ''' </summary>
    Dim ScadenzeFisse() As TipoScadenzeFisse
    Dim Path_FotoOK As Boolean

    ''' <summary>
    ''' Reads every row of Impostazioni_Funzionamento into fixed Impostazioni slots, sets the entry
    ''' flags and builds CondGlo, then loads the fixed expiries and derives Path_FotoOK. With more
    ''' than one settings row the slots are overwritten by the last row, but CondGlo keeps the
    ''' clauses appended for every row.
    ''' </summary>
    Private Function Defaults_DopoAggiornamento()
        Dim Reader As SqlDataReader = Nothing
        Try
            ' CondGlo is cleared first so that calling this again rebuilds the filter and does not
            ' pile clauses on top of the old ones.
            CondGlo = ""
            SQL = "SELECT * FROM Impostazioni_Funzionamento"

            Reader = GetReaderFromSQL(SQL, 30)
            If Reader.HasRows = True Then
                Do While Reader.Read()
                    Impostazioni(4) = Reader("Giorni_Sospensione")
                    Impostazioni(16) = Reader("Gestione_Entrate")
                    Impostazioni(17) = Reader("Tempo_Attesa")
                    Impostazioni(18) = Reader("Utilizza_CodBis")
                    Impostazioni(20) = Reader("Cd_Iva")
                    Impostazioni(23) = Reader("Tolleranza1")
                    Impostazioni(24) = Reader("Tolleranza2")
                    Impostazioni(25) = Reader("Tolleranza3")
                    Impostazioni(26) = Reader("Tolleranza4")
                    Impostazioni(27) = Reader("Tolleranza5")
                    Impostazioni(28) = Reader("Tolleranza6")
                    Impostazioni(29) = Reader("Tolleranza7")
                    Impostazioni(31) = Reader("Tolleranza9")
                    Impostazioni(33) = Reader("Tolleranza11")
                    Impostazioni(37) = Reader("AnticipoPren")
                    Impostazioni(38) = Reader("Tolleranza12")
                    Impostazioni(43) = Reader("Path_Foto")
                    Impostazioni(46) = Reader("Orari_Ingresso")
                    Impostazioni(51) = Reader("Intervallo_Presenze")
                    Impostazioni(68) = Reader("Gestisci_Foto")
                    Impostazioni(69) = Reader("Tolleranza13")
                    Impostazioni(100) = Reader("Codice_Centro")
                    Impostazioni(103) = Reader("NoExit")
                    Impostazioni(111) = Reader("Tolleranza14")
                    Impostazioni(112) = Reader("Tolleranza15")
                    Impostazioni(113) = Reader("Tolleranza16")
                    Impostazioni(114) = Reader("Tolleranza17")
                    Impostazioni(115) = Reader("Tolleranza18")
                    Impostazioni(131) = Reader("Struttura_Biglietti")
                    Impostazioni(177) = Reader("TolleranzaU")
                    Impostazioni(188) = Reader("PrenComePres")
                    Impostazioni(214) = Reader("Tolleranza19")
                    Impostazioni(234) = Reader("URL_Gympass")
                    Impostazioni(235) = Reader("APIKey_Gympass")
                    Impostazioni(236) = Reader("IDGym_Gympass")
                    ' Each mode n follows the same pattern: store the flag, then append " And
                    ' (Modalita<>n)" when it is 0. For example, NoEntry2 = 0 and NoEntry3 = 1 add
                    ' the clause for mode 2 but not for mode 3. Slots 1, 13 and 16 are set to 0
                    ' directly, so their clauses are always added.
                    BloccaEntrate_Val(1) = 0
                    If BloccaEntrate_Val(1) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>1)"
                    End If
                    BloccaEntrate_Val(2) = Reader("NoEntry2")
                    If BloccaEntrate_Val(2) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>2)"
                    End If
                    BloccaEntrate_Val(3) = Reader("NoEntry3")
                    If BloccaEntrate_Val(3) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>3)"
                    End If
                    BloccaEntrate_Val(4) = Reader("NoEntry4")
                    If BloccaEntrate_Val(4) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>4)"
                    End If
                    BloccaEntrate_Val(5) = Reader("NoEntry5")
                    If BloccaEntrate_Val(5) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>5)"
                    End If
                    BloccaEntrate_Val(6) = Reader("NoEntry6")
                    If BloccaEntrate_Val(6) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>6)"
                    End If
                    BloccaEntrate_Val(7) = Reader("NoEntry7")
                    If BloccaEntrate_Val(7) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>7)"
                    End If
                    BloccaEntrate_Val(8) = Reader("NoEntry8")
                    If BloccaEntrate_Val(8) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>8)"
                    End If
                    BloccaEntrate_Val(9) = Reader("NoEntry9")
                    If BloccaEntrate_Val(9) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>9)"
                    End If
                    BloccaEntrate_Val(10) = Reader("NoEntry10")
                    If BloccaEntrate_Val(10) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>10)"
                    End If
                    BloccaEntrate_Val(11) = Reader("NoEntry11")
                    If BloccaEntrate_Val(11) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>11)"
                    End If
                    BloccaEntrate_Val(12) = Reader("NoEntry12")
                    If BloccaEntrate_Val(12) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>12)"
                    End If
                    BloccaEntrate_Val(13) = 0
                    If BloccaEntrate_Val(13) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>13)"
                    End If
                    BloccaEntrate_Val(14) = Reader("NoEntry14")
                    If BloccaEntrate_Val(14) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>14)"
                    End If
                    BloccaEntrate_Val(KEEPALIVEPERIOD) = Reader("NoEntry15")
                    If BloccaEntrate_Val(KEEPALIVEPERIOD) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>15)"
                    End If
                    BloccaEntrate_Val(16) = 0
                    If BloccaEntrate_Val(16) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>16)"
                    End If
                    ' From here on, slots 17 to 22 take columns NoEntry16 to NoEntry21, one number
                    ' lower than the slot, and each clause uses the slot number rather than the
                    ' column number.
                    BloccaEntrate_Val(17) = Reader("NoEntry16")
                    If BloccaEntrate_Val(17) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>17)"
                    End If
                    BloccaEntrate_Val(18) = Reader("NoEntry17")
                    If BloccaEntrate_Val(18) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>18)"
                    End If
                    BloccaEntrate_Val(19) = Reader("NoEntry18")
                    If BloccaEntrate_Val(19) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>19)"
                    End If
                    BloccaEntrate_Val(20) = Reader("NoEntry19")
                    If BloccaEntrate_Val(20) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>20)"
                    End If
                    BloccaEntrate_Val(21) = Reader("NoEntry20")
                    If BloccaEntrate_Val(21) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>21)"
                    End If
                    BloccaEntrate_Val(22) = Reader("NoEntry21")
                    If BloccaEntrate_Val(22) = 0 Then
                        CondGlo = CondGlo + " And (Modalita<>22)"
                    End If
                    If Reader("DB_Unico") <> 0 Then
                        GestioneDBUnico = True
                    End If
                Loop
            End If
            Reader.Close()

            ' x is the next ScadenzeFisse slot to fill, starting at 1, so the first row ordered by
            ' Tipo_Scadenza lands in slot 1.
            Dim x As Integer
            x = 1

            SQL = "SELECT Scadenza, Gestisci, Importo, Pagamento, Cd_Iva, Durata_Std " _
                  & " FROM Tabella_ScadenzeFisse " _
                  & " ORDER BY Tipo_Scadenza"
            Reader = GetReaderFromSQL(SQL, 30)
            If Reader.HasRows = True Then
                Do While Reader.Read()
                    ScadenzeFisse(x).DesScadenza = Reader("Scadenza")
                    ScadenzeFisse(x).Gestisci = Reader("Gestisci")
                    ScadenzeFisse(x).Importo = Reader("Importo")
                    ScadenzeFisse(x).Pagamento = Reader("Pagamento")
                    ScadenzeFisse(x).Cd_Iva = Reader("Cd_Iva")
                    ScadenzeFisse(x).Durata = Reader("Durata_Std")
                    x = x + 1
                Loop
            End If
            Reader.Close()
            ' Impostazioni(43) holds Path_Foto, so the flag is True only when a photo path is
            ' configured.
            If Nullo_Vuoto(Impostazioni(43)) = False Then
                Path_FotoOK = True
            Else
                Path_FotoOK = False
            End If
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
            ' Any failure leaves the photo path marked unusable, and the open reader is closed so
            ' its connection is released.
            Path_FotoOK = False
            If Reader IsNot Nothing Then Reader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes the text starting at the second character. When an underscore exists, it stops just
    ''' before the underscore, and that result replaces the dash-based one. Example with a dash:
    ''' "XABC-D" has the dash at 5, so i = 2 and the result is "AB". With "XAB_C" the underscore is
    ''' at 4, giving Mid(…, 2, 2) = "AB". If neither character is present, nothing is assigned and
    ''' the function returns Nothing.
    ''' </summary>
    Private Function StringaMessaggio(ByVal Operazione As Integer, ByVal Messaggio As String) As String
        Dim i As Object
        i = InStr(1, Messaggio, "-") - 3
        If i >= 0 Then StringaMessaggio = Mid(Messaggio, 2, i)
        i = InStr(1, Messaggio, "_")
        If i > 0 Then
            StringaMessaggio = Mid(Messaggio, 2, i - 2)
        End If
    End Function

    ''' <summary>
    ''' op = 1 inserts a Semafori row for the given code as user WEB, and op = 0 deletes that code's
    ''' row. Ris is set to 1 before the command, so each loop body runs once. The function returns 1
    ''' when the command succeeds and 0 when it throws, for example when the insert fails.
    ''' </summary>
    Private Function Semaphore(ByVal SuffissoTabellaSemaforo, ByVal op) As Int16
        Try
            Dim Tentativi As Int16
            Dim Ris As Int16

            Tentativi = 0
            Ris = 0
            Select Case op
                Case 1
                    ' Imposta Semaforo
                    Do While Ris = 0
                        Ris = 1
                        SQL = "INSERT INTO Semafori (Cd_Semaforo, UserName, HostName) "
                        SQL = SQL & " VALUES("
                        SQL = SQL & SuffissoTabellaSemaforo
                        SQL = SQL & ",'WEB','SERVER WEB')"
                        RunCommandFromSQL(SQL, 30)
                        Tentativi = Tentativi + 1
                        If Tentativi > 8 Then
                            Tentativi = 0
                        End If
                    Loop
                Case 0
                    'Rimuove Semaforo
                    Do While Ris = 0
                        Ris = 1
                        SQL = "DELETE FROM Semafori "
                        SQL = SQL & " WHERE Cd_Semaforo = " & SuffissoTabellaSemaforo
                        RunCommandFromSQL(SQL, 30)
                    Loop
            End Select
            Semaphore = Ris
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
            Semaphore = 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the Contatore column when op is 1 and ContatoreN for any other op, taken from the
    ''' first Contatori row for Cd_Tipo. It returns 0 when Cd_Tipo is empty, when no row matches or
    ''' when an error occurs.
    ''' </summary>
    Private Function Num_Contatore(ByVal op, Cd_Tipo)
        Try
            Dim SQLStr As String
            ' Cd_Tipo is concatenated into the SQL as is, so an empty value would leave "Cd_Tipo="
            ' without an operand; returning 0 here avoids that.
            If Nullo_Vuoto(Cd_Tipo) = True Then
                Num_Contatore = 0
                Exit Function
            End If
            If op = 1 Then
                SQLStr = "SELECT Contatore AS NumCont " _
                     & " FROM Contatori " _
                     & " WHERE Cd_Tipo=" & Cd_Tipo
            Else
                SQLStr = "SELECT ContatoreN AS NumCont " _
                    & " FROM Contatori " _
                    & " WHERE Cd_Tipo=" & Cd_Tipo
            End If

            Dim P0Reader As SqlDataReader = GetReaderFromSQL(SQLStr, 30)
            If P0Reader.HasRows = False Then
                Num_Contatore = 0
            Else
                Do While P0Reader.Read
                    Num_Contatore = P0Reader("NumCont")
                    Exit Do
                Loop
            End If
            P0Reader.Close()
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
            Num_Contatore = 0
        End Try
    End Function

    ''' <summary>
    ''' Turns null or empty values into 0 and otherwise converts the value to Double. A value that
    ''' cannot be converted is caught and also returns 0.
    ''' </summary>
    Private Function ZeroSeNullo(ByVal NomeVar) As Double
        Try
            If Nullo_Vuoto(NomeVar) = True Then
                ZeroSeNullo = 0
            Else
                ZeroSeNullo = NomeVar
            End If
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
            ZeroSeNullo = 0
        End Try
    End Function

    ''' <summary>
    ''' Only truncates: a null or empty input gives "", a value up to PLunghezza characters is
    ''' returned unchanged, and a longer value is cut to its first PLunghezza characters. No padding
    ''' is added; use RiempiTronca for padding.
    ''' </summary>
    Private Function StringaSuLunghezza(POggetto, PLunghezza, PDefault)
        Try
            If Nullo_Vuoto(POggetto) = True Then
                StringaSuLunghezza = ""
                Exit Function
            End If
            If Len(POggetto) = PLunghezza Then
                StringaSuLunghezza = POggetto
            ElseIf Len(POggetto) < PLunghezza Then
                StringaSuLunghezza = POggetto
            Else
                StringaSuLunghezza = Left(POggetto, PLunghezza)
            End If
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Pads or truncates to exactly PLunghezza characters. When the string is too long, "d" keeps
    ''' the left part and any other PVerso keeps the right part, so "ABCDEF" with length 4 gives
    ''' "ABCD" or "CDEF". When it is too short, "s" pads with PCarattere on the left ("42", 5, "0"
    ''' gives "00042") and any other PVerso pads on the right.
    ''' </summary>
    Private Function RiempiTronca(ByVal POggetto, ByVal PLunghezza, ByVal PCarattere, ByVal PVerso) As String
        Try
            Dim S As String

            If POggetto Is Nothing Then
                S = ""
            Else
                S = POggetto
            End If
            If Len(S) >= PLunghezza Then
                If PVerso = "d" Then
                    RiempiTronca = Left(S, PLunghezza)
                Else
                    RiempiTronca = Right(S, PLunghezza)
                End If
                Exit Function
            End If
            If PVerso = "s" Then
                RiempiTronca = StrDup((PLunghezza - Len(S)), PCarattere) & S
            Else
                RiempiTronca = S & StrDup((PLunghezza - Len(S)), PCarattere)
            End If
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces a quoted SQL date literal in month-day-year order with a four-digit year, or the
    ''' unquoted word Null when the value is missing or not a date. The result can therefore be
    ''' concatenated straight into a statement such as the exec in Stato_Cliente.
    ''' </summary>
    Private Function Data_SqlQ_SP(ByVal Dat)
        Try
            If Dat = Nothing Or IsDate(Dat) = False Then
                Data_SqlQ_SP = "Null"
                Exit Function
            End If

            Data_SqlQ_SP = "'" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "-" & Format(Dat, "yyyy") & "'"
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the Stato_Cliente procedure with mode 1, the quoted code, today and a cutoff that lies
    ''' Impostazioni(4) (Giorni_Sospensione) days before today. It returns the first column of the
    ''' last row read. An empty code, no rows or an error leave the result as Nothing.
    ''' </summary>
    Private Function Stato_Cliente(ByVal Codice)
        Try
            If Nullo_Vuoto(Codice) = True Then
                Exit Function
            End If

            Dim Reader As SqlDataReader
            Dim CodStr As String
            Dim DataODStr
            Dim DataDSStr

            CodStr = CChrQ(Codice)
            DataODStr = Data_SqlQ_SP(Today)
            ' DateAddBW is given a negative number of days, so the cutoff lies in the past; with
            ' Giorni_Sospensione = 10 it falls ten days before today.
            DataDSStr = Data_SqlQ_SP(DateAddBW("d", -Impostazioni(4), Today))

            SQL = "exec Stato_Cliente 1, " & CodStr & ", " & DataODStr & ", " & DataDSStr
            Reader = GetReaderFromSQL(SQL, 30)
            If Reader.HasRows = True Then
                Do While Reader.Read()
                    Stato_Cliente = Reader(0)
                Loop
            End If
            Reader.Close()
            Reader = Nothing
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Modes 2, 3, 14, 19, 20 and 21 map to ScadenzeFisse slots 1 to 6 in that order and are shown
    ''' as "RINNOVO" plus the expiry name. Every other mode looks up Descrizi2 in
    ''' wCab_Modalita_Verifiche. On Error Resume Next means a failure leaves the text empty instead
    ''' of raising an error.
    ''' </summary>
    Private Function DesIrregolarita(ByVal Modalita)
        On Error Resume Next

        Select Case Modalita
            Case 2
                DesIrregolarita = "RINNOVO " & ScadenzeFisse(1).DesScadenza
            Case 3
                DesIrregolarita = "RINNOVO " & ScadenzeFisse(2).DesScadenza
            Case 14
                DesIrregolarita = "RINNOVO " & ScadenzeFisse(3).DesScadenza
            Case 19
                DesIrregolarita = "RINNOVO " & ScadenzeFisse(4).DesScadenza
            Case 20
                DesIrregolarita = "RINNOVO " & ScadenzeFisse(5).DesScadenza
            Case 21
                DesIrregolarita = "RINNOVO " & ScadenzeFisse(6).DesScadenza
            Case Else
                DesIrregolarita = DLookupQ("Descrizi2", "wCab_Modalita_Verifiche", "Modalita=" & Modalita, Nothing)
        End Select

    End Function

    ''' <summary>
    ''' Wraps DateAdd so that a Nothing date gives Nothing instead of an exception. Any other
    ''' failure is logged and also returns Nothing.
    ''' </summary>
    Private Function DateAddBW(Interval As String, Number As Double, DateValue As Object)
        Try
            If IsNothing(DateValue) Then
                DateAddBW = Nothing
                Exit Function
            End If
            DateAddBW = DateAdd(Interval, Number, DateValue)
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes semaphore 108 directly, whoever holds it. Whatever errors have built up in
    ''' sError_Glo, including errors from earlier calls, are copied into sError; when there are
    ''' none, sError is left as the caller passed it.
    ''' </summary>
    Public Function Sblocco_Semaforo(ByRef sError As String) As Integer Implements IService1.Sblocco_Semaforo
        Try
            SQL = "DELETE FROM Semafori " _
              & " WHERE Cd_Semaforo=108"
            RunCommandFromSQL(SQL, 30)
        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
        If Not Nullo_Vuoto(sError_Glo) Then sError = sError_Glo
    End Function

End Class
