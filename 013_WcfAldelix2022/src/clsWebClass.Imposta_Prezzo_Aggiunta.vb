' Computes the price of one add-on booking for a client and returns it through
' Conversione_Euro_Dett. Tipologia chooses the rate source: Anagrafica_Strutture (with its
' SubStrutture_Costi rows), Anagrafica_Corsi or Anagrafica_Servizi. Rate rows in
' SubStrutture_Costi are filtered by validity dates, the client's age, the weekday of the
' reference date (holidays count as Sunday), the start-time band and the frequency tier, and the
' first row passing every test sets a regular price and a subscriber price. When both stay zero,
' the master record supplies a tier picked by Tipo_Frequenza. The subscriber price then replaces
' the regular one when the client holds an active subscription, an eligible package or, if the
' Costo_Soci setting is on, a QA_Attivi entry.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Net.Imap
Imports MimeKit
Imports System.Data.SqlClient
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Web
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports WcfAldelix2022.modCommonFun

Partial Public Class clsWebClass

    ''' <summary>
    ''' Tipologia 1 prices a structure, using its CodiceSub rates only when CodiceSub is above zero.
    ''' Tipologia 2 prices the course Codice and 3 the service Codice, and any other value leaves
    ''' the price at 0. Datarif must convert to a date, because CDate and Weekday use it. DaOre and
    ''' AOre are the requested start and end, and Cliente drives both the age filter and the
    ''' subscriber checks. On failure the result is 0.
    ''' </summary>
    Private Function Imposta_Prezzo_Aggiunta(ByRef Tipologia As Object, ByRef Codice As Object, ByRef Cliente As Object, ByRef Datarif As Object, ByRef DaOre As Object, ByRef AOre As Object, ByRef CodiceSub As Object, ByRef Tipo_Frequenza As Object) As Double
        Dim NomeFunzione As String = "Imposta_Prezzo_Aggiunta"
        Dim Sql As String
        Dim rs As System.Data.SqlClient.SqlDataReader
        ' Despite its name, DataNascita holds today's date, and it is used only as the end point
        ' of the year-difference age rule.
        Dim DataNascita As Date = Today()
        ' Eta stays 0 when the client has no row, has no birth date, or Fascia_Eta is neither 1
        ' nor 2.
        Dim Eta As Integer
        Dim Fascia_Eta As Short
        Dim Giorno As Short
        Dim CostoBase As Double
        Dim CostoBaseAbb As Double
        Dim CostoBaseX As Double
        Dim CostoBaseAbbX As Double
        Dim Costo_Soci As Short
        Dim OraInizio As Integer
        Dim OraFine As Integer
        Dim OraQS As Integer
        Dim OraQF As Integer
        Dim Durata As Integer
        Dim Durata_F As Integer
        ' Scrivi becomes 1 at the first subscriber check that matches, which both stops the later
        ' checks and records that CostoBase was replaced.
        Dim Scrivi As Short
        ' i is a reject flag in the rate-row scans: it is 1 before any row and after a failed
        ' test, and 0 for a row that passed everything.
        Dim i As Short
        Try

            ' cnGlob is shared class state, and it is opened with strConnection only when it is
            ' not already open, so an open connection is reused as it is.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            'RIPRENDE DAL DATABASE I DATI
            Sql = "SELECT TOP 1 Data_Nascita " &
                " FROM Anagrafica_Clienti " &
                " WHERE Codice_Cliente='" & Replace(Cliente & "", "'", "''") & "'"
            ' Concatenating with "" turns a Nothing client into an empty code, and single quotes
            ' are doubled inside the SQL literal.
            rs = GetReaderFromSQL(Sql, Nothing, 30)
            If rs.HasRows = True Then
                Do While rs.Read
                    ' A null or empty birth date gives Eta 0, the same value as an unknown client.
                    If Not Nullo_Vuoto(rs("Data_Nascita")) Then
                        ' Fascia_Eta comes from the single settings row and chooses the age rule:
                        ' 1 delegates to Calcolo_Eta in mode 8, and 2 counts calendar years.
                        Fascia_Eta = DLookUpQ("Fascia_Eta", "Impostazioni_Funzionamento", "(1=1)")
                        If Fascia_Eta = 1 Then
                            Eta = Calcolo_Eta(8, rs("Data_Nascita"))
                        ElseIf Fascia_Eta = 2 Then
                            ' DateDiff with "yyyy" counts year boundaries crossed, not birthdays,
                            ' so someone born on the last day of one year is counted as 1 on the
                            ' first day of the next.
                            Eta = DateDiff("yyyy", rs("Data_Nascita"), DataNascita)
                        End If
                    Else
                        Eta = 0
                    End If
                    ' Only the first client row is read.
                    Exit Do
                Loop
            End If
            ' Each reader is closed before rs is assigned again, so no reader is left open when
            ' the next query runs.
            rs.Close()

            ' Both prices start at 0, and both still being 0 after the rate-row scan is the signal
            ' to fall back to the master record.
            CostoBase = 0
            CostoBaseAbb = 0

            ' Weekday with Monday as the first day maps Monday to 1 through Sunday to 7, matching
            ' the Lun to Dom columns tested in each scan.
            Giorno = Weekday(Datarif, FirstDayOfWeek.Monday)
            ' Any non-zero result from Giorno_Festivo forces day 7, so holidays are priced by each
            ' row's Dom flag.
            If Giorno_Festivo(0, Datarif, "", "", 0, 0) <> 0 Then
                Giorno = 7
            End If

            Select Case Tipologia

                Case 1
                    ' OraQS and OraQF are the requested start and end in Converti_Ora mode 1
                    ' units, with ZeroSeNullo turning an empty conversion into 0. Prorated charges
                    ' are measured between these values.
                    OraQS = ZeroSeNullo(Converti_Ora(1, DaOre))
                    OraQF = ZeroSeNullo(Converti_Ora(1, AOre))

                    ' Rate rows for a single sub-structure are consulted only for a positive
                    ' CodiceSub; otherwise execution goes straight to the structure's own prices
                    ' below.
                    If CodiceSub > 0 Then
                        ' The query keeps this sub-structure's rate rows whose band contains the
                        ' requested start (the end is not filtered) and whose Costo_Frequenza is
                        ' 0, meaning any tier, or equals Tipo_Frequenza. Ordering by Da_Data, then
                        ' Ora_Inizio, decides which row wins when several qualify. Unita_Pagamento
                        ' is taken from the parent structure.
                        Sql = "SELECT SubStrutture_Costi.Cd_SubStruttura," &
                                " SubStrutture_Costi.Da_Data," &
                                " SubStrutture_Costi.A_Data," &
                                " SubStrutture_Costi.Ora_Inizio," &
                                " SubStrutture_Costi.Ora_Fine," &
                                " Anagrafica_Strutture.Unita_Pagamento," &
                                " SubStrutture_Costi.Costo_SubStruttura," &
                                " SubStrutture_Costi.Costo_SubStruttura_Abb," &
                                " Anagrafica_SubStrutture.Durata_Std," &
                                " SubStrutture_Costi.Lun, SubStrutture_Costi.Mar, SubStrutture_Costi.Mer, SubStrutture_Costi.Gio, SubStrutture_Costi.Ven, SubStrutture_Costi.Sab, SubStrutture_Costi.Dom," &
                                " SubStrutture_Costi.Da_Eta," &
                                " SubStrutture_Costi.A_Eta," &
                                " SubStrutture_Costi.Costo_Frequenza " &
                                " FROM SubStrutture_Costi" &
                                " INNER JOIN Anagrafica_SubStrutture ON SubStrutture_Costi.Cd_SubStruttura = Anagrafica_SubStrutture.Cd_SubStruttura" &
                                " INNER JOIN Anagrafica_Strutture ON Anagrafica_SubStrutture.Codice_Struttura = Anagrafica_Strutture.Codice_Struttura " &
                                " WHERE SubStrutture_Costi.Cd_SubStruttura=" & Num_SqlQ(CodiceSub) & " AND (Ora_Inizio<=" & Ora_SqlQ(DaOre) & " AND Ora_Fine>=" & Ora_SqlQ(DaOre) & ") AND (Costo_Frequenza=0 OR Costo_Frequenza=" & Num_SqlQ(Tipo_Frequenza) & ")" &
                                " ORDER BY Da_Data, Ora_Inizio"

                        rs = GetReaderFromSQL(Sql, Nothing, 30)


                        If rs.HasRows = True Then

                            ' The charged span starts at the requested start; for per-minute rows
                            ' the per-minute branch narrows its end.
                            OraInizio = OraQS
                            OraFine = OraQF

                            i = 1
                            ' The loop continues while rows remain and the previous row was
                            ' rejected, so it stops right after the first accepted row, and that
                            ' row alone sets the prices. Because And evaluates both sides, rs.Read
                            ' still runs on the final check.
                            Do While (rs.Read And i = 1)

                                ' Each row starts out accepted, and any failed test below sets i
                                ' back to 1.
                                i = 0
                                If Not Nullo_Vuoto(rs("Da_Data")) Then
                                    ' A null Da_Data leaves the period open at the start;
                                    ' otherwise a Datarif earlier than Da_Data rejects the row.
                                    If CDate(Datarif) < rs("Da_Data") Then
                                        i = 1
                                    End If
                                End If
                                If Not Nullo_Vuoto(rs("A_Data")) Then
                                    ' A Datarif later than a non-null A_Data rejects the row, so
                                    ' both bounds are inclusive.
                                    If CDate(Datarif) > rs("A_Data") Then
                                        i = 1
                                    End If
                                End If

                                ' An age bound of 0 means no limit. With Eta 30, a row with Da_Eta
                                ' 18 and A_Eta 0 passes, while one with Da_Eta 0 and A_Eta 25 is
                                ' rejected. When Nullo_Vuoto reports Eta as empty, only rows
                                ' without any age bound qualify.
                                If Not Nullo_Vuoto(Eta) Then
                                    If Not ((rs("Da_Eta") = 0 Or rs("Da_Eta") <= Eta) And (rs("A_Eta") = 0 Or rs("A_Eta") >= Eta)) Then
                                        i = 1
                                    End If
                                Else
                                    If Not (rs("Da_Eta") = 0 And rs("A_Eta") = 0) Then
                                        i = 1
                                    End If
                                End If

                                ' A zero in the column for Giorno excludes the row, and Giorno 7
                                ' also stands for holidays.
                                Select Case Giorno
                                    Case 1
                                        If rs("Lun") = 0 Then
                                            i = 1
                                        End If
                                    Case 2
                                        If rs("Mar") = 0 Then
                                            i = 1
                                        End If
                                    Case 3
                                        If rs("Mer") = 0 Then
                                            i = 1
                                        End If
                                    Case 4
                                        If rs("Gio") = 0 Then
                                            i = 1
                                        End If
                                    Case 5
                                        If rs("Ven") = 0 Then
                                            i = 1
                                        End If
                                    Case 6
                                        If rs("Sab") = 0 Then
                                            i = 1
                                        End If
                                    Case 7
                                        If rs("Dom") = 0 Then
                                            i = 1
                                        End If
                                End Select

                                If i = 0 Then

                                    ' Unita_Pagamento decides how the row's regular and subscriber
                                    ' prices become a charge. Any value other than 0, 1 or 2 still
                                    ' accepts the row but leaves both prices at 0, which then
                                    ' triggers the master-record fallback.
                                    Select Case rs("Unita_Pagamento")

                                        Case 0
                                            'A LEZIONE
                                            CostoBase = rs("Costo_SubStruttura")
                                            ' A flat price per lesson replaces whatever was set
                                            ' before.
                                            CostoBaseAbb = rs("Costo_SubStruttura_Abb")

                                        Case 1
                                            'PER MINUTO

                                            If Converti_Ora(1, rs("Ora_Fine")) < OraQF Then
                                                ' The span ends at whichever comes first, the band's
                                                ' Ora_Fine or the requested end.
                                                OraFine = Converti_Ora(1, rs("Ora_Fine"))
                                            Else
                                                OraFine = OraQF
                                            End If

                                            ' The rate applies per 60 units of the converted time,
                                            ' prorated over OraFine minus OraInizio. If
                                            ' Converti_Ora yields minutes, a rate of 30 from 600
                                            ' to 690 adds 30 / 60 * 90 = 45.
                                            CostoBase += rs("Costo_SubStruttura") / 60 * (OraFine - OraInizio)
                                            CostoBaseAbb += rs("Costo_SubStruttura_Abb") / 60 * (OraFine - OraInizio)

                                            OraInizio = Converti_Ora(1, rs("Ora_Fine"))

                                        Case 2
                                            'A ORA
                                            Durata = DateDiff("n", DaOre, AOre)
                                            ' Durata is the requested length in minutes, split
                                            ' into standard units. CLng rounds halves to even, so
                                            ' 90 minutes over a 60-minute standard (1.5) gives 2,
                                            ' and 150 minutes (2.5) also gives 2. A Durata_Std of
                                            ' 0 or less charges exactly one unit.
                                            If rs("Durata_Std") > 0 Then
                                                Durata_F = CLng(Durata / rs("Durata_Std"))
                                            Else
                                                Durata_F = 1
                                            End If
                                            ' Both prices are scaled by the same number of units.
                                            CostoBase = rs("Costo_SubStruttura") * Durata_F
                                            CostoBaseAbb = rs("Costo_SubStruttura_Abb") * Durata_F

                                    End Select

                                End If
                            Loop
                        End If
                        rs.Close()

                    End If

                    ' Both prices still being 0 means no rate row qualified, CodiceSub was not
                    ' positive, or the accepted row had an unhandled Unita_Pagamento. In that case
                    ' the structure's own record for Codice supplies the prices.
                    If CostoBase = 0 And CostoBaseAbb = 0 Then

                        Sql = "SELECT TOP 1 Costo_Struttura, Costo_Struttura_Abb, Unita_Pagamento, Durata_Std, OraInizio_Pren, OraFine_Pren, Costo_Struttura2, Costo_Struttura_Abb2, Costo_Struttura3, Costo_Struttura_Abb3, Costo_Struttura4, Costo_Struttura_Abb4 " &
                            " FROM Anagrafica_Strutture " &
                            " WHERE Codice_Struttura='" & Replace(Codice & "", "'", "''") & "'"
                        ' Only the first record found for Codice is read; an unknown code leaves
                        ' both prices at 0.
                        rs = GetReaderFromSQL(Sql, Nothing, 30)

                        If rs.HasRows = True Then
                            Do While rs.Read

                                ' Start and end are reset to the requested span before this record
                                ' is priced.
                                OraInizio = OraQS
                                OraFine = OraQF

                                ' Tipo_Frequenza picks one of four price pairs, and every value of
                                ' 4 or more shares the fourth pair. A value below 1 matches no
                                ' case, so CostoBaseX and CostoBaseAbbX keep their initial 0 and
                                ' the price stays 0.
                                Select Case Tipo_Frequenza
                                    Case 1
                                        CostoBaseX = rs("Costo_Struttura")
                                        CostoBaseAbbX = rs("Costo_Struttura_Abb")
                                    Case 2
                                        CostoBaseX = rs("Costo_Struttura2")
                                        CostoBaseAbbX = rs("Costo_Struttura_Abb2")
                                    Case 3
                                        CostoBaseX = rs("Costo_Struttura3")
                                        CostoBaseAbbX = rs("Costo_Struttura_Abb3")
                                    Case Is >= 4
                                        CostoBaseX = rs("Costo_Struttura4")
                                        CostoBaseAbbX = rs("Costo_Struttura_Abb4")
                                End Select

                                ' The structure's own Unita_Pagamento decides how the chosen tier
                                ' is charged.
                                Select Case rs("Unita_Pagamento")
                                    Case 0
                                        'A TARIFFA
                                        CostoBase = CostoBaseX
                                        CostoBaseAbb = CostoBaseAbbX
                                    Case 1
                                        'PER ORA
                                        If Converti_Ora(1, rs("OraFine_Pren")) < OraQF Then
                                            ' Here the cap on the span is the structure's
                                            ' OraFine_Pren instead of a rate band's end.
                                            OraFine = Converti_Ora(1, rs("OraFine_Pren"))
                                        Else
                                            OraFine = OraQF
                                        End If

                                        ' The same prorating applies to the tier price: a tier of
                                        ' 12 over 45 charged units gives 12 / 60 * 45 = 9.
                                        CostoBase += CostoBaseX / 60 * (OraFine - OraInizio)
                                        CostoBaseAbb += CostoBaseAbbX / 60 * (OraFine - OraInizio)

                                        OraInizio = Converti_Ora(1, rs("OraFine_Pren"))

                                    Case 2
                                        'A CORSO
                                        Durata = DateDiff("n", DaOre, AOre)
                                        If rs("Durata_Std") > 0 Then
                                            ' The quotient is assigned straight to the Integer,
                                            ' and the implicit conversion also rounds halves to
                                            ' even, so this factor matches the CLng form used for
                                            ' rate rows.
                                            Durata_F = Durata / rs("Durata_Std")
                                        Else
                                            Durata_F = 1
                                        End If
                                        CostoBase = CostoBaseX * Durata_F
                                        CostoBaseAbb = CostoBaseAbbX * Durata_F
                                End Select
                                ' A single master record is enough, so the loop ends after it.
                                Exit Do
                            Loop
                        End If
                        rs.Close()

                    End If

                ' Courses follow the same two steps, rate rows and then the Anagrafica_Corsi
                ' record. Rate rows are matched on Codice_Attivita equal to Codice, with no
                ' CodiceSub condition.
                Case 2

                    OraQS = ZeroSeNullo(Converti_Ora(1, DaOre))
                    OraQF = ZeroSeNullo(Converti_Ora(1, AOre))

                    ' Unlike the structure query, Unita_Pagamento is read from the rate row
                    ' itself, while Durata_Std comes from Anagrafica_Corsi. The start-band filter,
                    ' the Costo_Frequenza filter and the ordering are the same.
                    Sql = "SELECT SubStrutture_Costi.Codice_Attivita," &
                        " SubStrutture_Costi.Da_Data," &
                        " SubStrutture_Costi.A_Data," &
                        " SubStrutture_Costi.Ora_Inizio," &
                        " SubStrutture_Costi.Ora_Fine," &
                        " SubStrutture_Costi.Unita_Pagamento," &
                        " SubStrutture_Costi.Costo_SubStruttura," &
                        " SubStrutture_Costi.Costo_SubStruttura_Abb," &
                        " Anagrafica_Corsi.Durata_Std," &
                        " SubStrutture_Costi.Lun, SubStrutture_Costi.Mar, SubStrutture_Costi.Mer, SubStrutture_Costi.Gio, SubStrutture_Costi.Ven, SubStrutture_Costi.Sab, SubStrutture_Costi.Dom," &
                        " SubStrutture_Costi.Da_Eta," &
                        " SubStrutture_Costi.A_Eta," &
                        " SubStrutture_Costi.Costo_Frequenza " &
                        " FROM SubStrutture_Costi" &
                        " INNER JOIN Anagrafica_Corsi ON SubStrutture_Costi.Codice_Attivita = Anagrafica_Corsi.Codice_Corso " &
                        " WHERE SubStrutture_Costi.Codice_Attivita='" & Replace(Codice & "", "'", "''") & "'" & " AND (Ora_Inizio<=" & Ora_SqlQ(DaOre) & " AND Ora_Fine>=" & Ora_SqlQ(DaOre) & ")" & " AND (Costo_Frequenza=0 OR Costo_Frequenza=" & Num_SqlQ(Tipo_Frequenza) & ")" &
                        " ORDER BY Da_Data, Ora_Inizio"

                    ' Codice is quoted as text with doubled single quotes.
                    rs = GetReaderFromSQL(Sql, Nothing, 30)

                    If rs.HasRows = True Then

                        OraInizio = OraQS
                        OraFine = OraQF

                        i = 1
                        ' As for structures, the scan stops at the first row that fits the
                        ' validity dates, the age bounds and the weekday flag. Rows are seen in
                        ' date order, then by band start.
                        Do While (rs.Read And i = 1)

                            i = 0
                            If Not Nullo_Vuoto(rs("Da_Data")) Then
                                If CDate(Datarif) < rs("Da_Data") Then
                                    i = 1
                                End If
                            End If
                            If Not Nullo_Vuoto(rs("A_Data")) Then
                                If CDate(Datarif) > rs("A_Data") Then
                                    i = 1
                                End If
                            End If

                            ' Age bounds of 0 are open here too, so a row with both bounds 0 suits
                            ' every age.
                            If Not Nullo_Vuoto(Eta) Then
                                If Not ((rs("Da_Eta") = 0 Or rs("Da_Eta") <= Eta) And (rs("A_Eta") = 0 Or rs("A_Eta") >= Eta)) Then
                                    i = 1
                                End If
                            Else
                                If Not (rs("Da_Eta") = 0 And rs("A_Eta") = 0) Then
                                    i = 1
                                End If
                            End If

                            ' Giorno 7 covers Sundays and holidays alike.
                            Select Case Giorno
                                Case 1
                                    If rs("Lun") = 0 Then
                                        i = 1
                                    End If
                                Case 2
                                    If rs("Mar") = 0 Then
                                        i = 1
                                    End If
                                Case 3
                                    If rs("Mer") = 0 Then
                                        i = 1
                                    End If
                                Case 4
                                    If rs("Gio") = 0 Then
                                        i = 1
                                    End If
                                Case 5
                                    If rs("Ven") = 0 Then
                                        i = 1
                                    End If
                                Case 6
                                    If rs("Sab") = 0 Then
                                        i = 1
                                    End If
                                Case 7
                                    If rs("Dom") = 0 Then
                                        i = 1
                                    End If
                            End Select

                            If i = 0 Then

                                ' The row's own Unita_Pagamento applies; an unhandled value leaves
                                ' the prices at 0 and leads to the course fallback.
                                Select Case rs("Unita_Pagamento")

                                    Case 0
                                        'A LEZIONE
                                        CostoBase = rs("Costo_SubStruttura")
                                        CostoBaseAbb = rs("Costo_SubStruttura_Abb")

                                    Case 1
                                        'PER MINUTO
                                        If Converti_Ora(1, rs("Ora_Fine")) < OraQF Then
                                            ' The charged span ends at the earlier of the band end
                                            ' and the requested end.
                                            OraFine = Converti_Ora(1, rs("Ora_Fine"))
                                        Else
                                            OraFine = OraQF
                                        End If

                                        ' The prorated charge is added to the initial 0, so a
                                        ' single accepted row gives exactly rate / 60 times the
                                        ' span.
                                        CostoBase += rs("Costo_SubStruttura") / 60 * (OraFine - OraInizio)
                                        CostoBaseAbb += rs("Costo_SubStruttura_Abb") / 60 * (OraFine - OraInizio)

                                        OraInizio = Converti_Ora(1, rs("Ora_Fine"))

                                    Case 2
                                        'A ORA
                                        Durata = DateDiff("n", DaOre, AOre)
                                        If rs("Durata_Std") > 0 Then
                                            ' The quotient is rounded by implicit Integer
                                            ' conversion: 75 minutes over a 30-minute standard
                                            ' (2.5) becomes 2, and 105 minutes (3.5) becomes 4.
                                            Durata_F = Durata / rs("Durata_Std")
                                        Else
                                            Durata_F = 1
                                        End If
                                        CostoBase = rs("Costo_SubStruttura") * Durata_F
                                        CostoBaseAbb = rs("Costo_SubStruttura_Abb") * Durata_F

                                End Select

                            End If
                        Loop
                    End If
                    rs.Close()

                    ' With no priced course rate row, the course's own record supplies the tiers.
                    If CostoBase = 0 And CostoBaseAbb = 0 Then

                        Sql = "SELECT TOP 1 Costo_Corso, Costo_Corso_Abb, Costo_Corso2, Costo_Corso_Abb2, Costo_Corso3, Costo_Corso_Abb3, Costo_Corso4, Costo_Corso_Abb4, Unita_Pagamento, Durata_Std, OraInizio_Pren, OraFine_Pren " &
                            " FROM Anagrafica_Corsi " &
                            " WHERE Codice_Corso='" & Replace(Codice & "", "'", "''") & "'"
                        rs = GetReaderFromSQL(Sql, Nothing, 30)

                        If rs.HasRows = True Then
                            Do While rs.Read

                                OraInizio = OraQS
                                OraFine = OraQF

                                ' Tiers 1 to 3 map to their own column pair and 4 or more to
                                ' Costo_Corso4. Other values leave both prices at 0.
                                Select Case Tipo_Frequenza
                                    Case 1
                                        CostoBaseX = rs("Costo_Corso")
                                        CostoBaseAbbX = rs("Costo_Corso_Abb")
                                    Case 2
                                        CostoBaseX = rs("Costo_Corso2")
                                        CostoBaseAbbX = rs("Costo_Corso_Abb2")
                                    Case 3
                                        CostoBaseX = rs("Costo_Corso3")
                                        CostoBaseAbbX = rs("Costo_Corso_Abb3")
                                    Case Is >= 4
                                        CostoBaseX = rs("Costo_Corso4")
                                        CostoBaseAbbX = rs("Costo_Corso_Abb4")
                                End Select

                                ' Flat, prorated up to OraFine_Pren, or per standard duration, as
                                ' for structures.
                                Select Case rs("Unita_Pagamento")
                                    Case 0
                                        'A TARIFFA
                                        CostoBase = CostoBaseX
                                        CostoBaseAbb = CostoBaseAbbX
                                    Case 1
                                        'PER ORA
                                        If Converti_Ora(1, rs("OraFine_Pren")) < OraQF Then
                                            OraFine = Converti_Ora(1, rs("OraFine_Pren"))
                                        Else
                                            OraFine = OraQF
                                        End If

                                        CostoBase += CostoBaseX / 60 * (OraFine - OraInizio)
                                        CostoBaseAbb += CostoBaseAbbX / 60 * (OraFine - OraInizio)

                                        OraInizio = Converti_Ora(1, rs("OraFine_Pren"))

                                    Case 2
                                        'A CORSO
                                        Durata = DateDiff("n", DaOre, AOre)
                                        If rs("Durata_Std") > 0 Then
                                            Durata_F = Durata / rs("Durata_Std")
                                        Else
                                            Durata_F = 1
                                        End If
                                        CostoBase = CostoBaseX * Durata_F
                                        CostoBaseAbb = CostoBaseAbbX * Durata_F
                                End Select
                                ' Only the first course record is priced.
                                Exit Do
                            Loop
                        End If
                        rs.Close()

                    End If

                ' Services repeat the course logic against Anagrafica_Servizi, matching
                ' Codice_Attivita to Codice_Servizio.
                Case 3

                    OraQS = ZeroSeNullo(Converti_Ora(1, DaOre))
                    OraQF = ZeroSeNullo(Converti_Ora(1, AOre))

                    ' Durata_Std comes from Anagrafica_Servizi, while Unita_Pagamento and both
                    ' prices come from the rate row.
                    Sql = "SELECT SubStrutture_Costi.Codice_Attivita," &
                        " SubStrutture_Costi.Da_Data," &
                        " SubStrutture_Costi.A_Data," &
                        " SubStrutture_Costi.Ora_Inizio," &
                        " SubStrutture_Costi.Ora_Fine," &
                        " SubStrutture_Costi.Unita_Pagamento," &
                        " SubStrutture_Costi.Costo_SubStruttura," &
                        " SubStrutture_Costi.Costo_SubStruttura_Abb," &
                        " Anagrafica_Servizi.Durata_Std," &
                        " SubStrutture_Costi.Lun, SubStrutture_Costi.Mar, SubStrutture_Costi.Mer, SubStrutture_Costi.Gio, SubStrutture_Costi.Ven, SubStrutture_Costi.Sab, SubStrutture_Costi.Dom," &
                        " SubStrutture_Costi.Da_Eta," &
                        " SubStrutture_Costi.A_Eta," &
                        " SubStrutture_Costi.Costo_Frequenza " &
                        " FROM SubStrutture_Costi" &
                        " INNER JOIN Anagrafica_Servizi ON SubStrutture_Costi.Codice_Attivita = Anagrafica_Servizi.Codice_Servizio " &
                        " WHERE SubStrutture_Costi.Codice_Attivita='" & Replace(Codice & "", "'", "''") & "'" & " AND (Ora_Inizio<=" & Ora_SqlQ(DaOre) & " AND Ora_Fine>=" & Ora_SqlQ(DaOre) & ")" & " AND (Costo_Frequenza=0 OR Costo_Frequenza=" & Num_SqlQ(Tipo_Frequenza) & ")" &
                        " ORDER BY Da_Data, Ora_Inizio"

                    rs = GetReaderFromSQL(Sql, Nothing, 30)

                    If rs.HasRows = True Then

                        OraInizio = OraQS
                        OraFine = OraQF

                        i = 1
                        ' The scan is first-match as before: the accepted row sets the prices and
                        ' ends the loop.
                        Do While (rs.Read And i = 1)

                            i = 0
                            If Not Nullo_Vuoto(rs("Da_Data")) Then
                                If CDate(Datarif) < rs("Da_Data") Then
                                    i = 1
                                End If
                            End If
                            If Not Nullo_Vuoto(rs("A_Data")) Then
                                If CDate(Datarif) > rs("A_Data") Then
                                    i = 1
                                End If
                            End If

                            ' An Eta of 30 fails a row with Da_Eta 40 but passes one with Da_Eta
                            ' 18 and A_Eta 0.
                            If Not Nullo_Vuoto(Eta) Then
                                If Not ((rs("Da_Eta") = 0 Or rs("Da_Eta") <= Eta) And (rs("A_Eta") = 0 Or rs("A_Eta") >= Eta)) Then
                                    i = 1
                                End If
                            Else
                                If Not (rs("Da_Eta") = 0 And rs("A_Eta") = 0) Then
                                    i = 1
                                End If
                            End If

                            Select Case Giorno
                                Case 1
                                    If rs("Lun") = 0 Then
                                        i = 1
                                    End If
                                Case 2
                                    If rs("Mar") = 0 Then
                                        i = 1
                                    End If
                                Case 3
                                    If rs("Mer") = 0 Then
                                        i = 1
                                    End If
                                Case 4
                                    If rs("Gio") = 0 Then
                                        i = 1
                                    End If
                                Case 5
                                    If rs("Ven") = 0 Then
                                        i = 1
                                    End If
                                Case 6
                                    If rs("Sab") = 0 Then
                                        i = 1
                                    End If
                                Case 7
                                    If rs("Dom") = 0 Then
                                        i = 1
                                    End If
                            End Select

                            If i = 0 Then

                                ' An unhandled Unita_Pagamento leaves both prices at 0 and forces
                                ' the service fallback.
                                Select Case rs("Unita_Pagamento")

                                    Case 0
                                        'A LEZIONE
                                        CostoBase = rs("Costo_SubStruttura")
                                        CostoBaseAbb = rs("Costo_SubStruttura_Abb")

                                    Case 1
                                        'PER MINUTO

                                        If Converti_Ora(1, rs("Ora_Fine")) < OraQF Then
                                            ' The prorated span is capped by the band's end when
                                            ' that comes before the requested end.
                                            OraFine = Converti_Ora(1, rs("Ora_Fine"))
                                        Else
                                            OraFine = OraQF
                                        End If

                                        CostoBase += rs("Costo_SubStruttura") / 60 * (OraFine - OraInizio)
                                        CostoBaseAbb += rs("Costo_SubStruttura_Abb") / 60 * (OraFine - OraInizio)

                                        OraInizio = Converti_Ora(1, rs("Ora_Fine"))

                                    Case 2
                                        'A ORA
                                        Durata = DateDiff("n", DaOre, AOre)
                                        If rs("Durata_Std") > 0 Then
                                            ' The factor is rounded to an Integer, with 1 used
                                            ' when Durata_Std is not positive.
                                            Durata_F = Durata / rs("Durata_Std")
                                        Else
                                            Durata_F = 1
                                        End If
                                        CostoBase = rs("Costo_SubStruttura") * Durata_F
                                        CostoBaseAbb = rs("Costo_SubStruttura_Abb") * Durata_F

                                End Select

                            End If
                        Loop
                    End If
                    rs.Close()

                    ' The service record is consulted only when no rate row produced a non-zero
                    ' price.
                    If CostoBase = 0 And CostoBaseAbb = 0 Then

                        Sql = "SELECT TOP 1 Costo_Servizio, Costo_Servizio_Abb, Costo_Servizio2, Costo_Servizio_Abb2, Costo_Servizio3, Costo_Servizio_Abb3, Costo_Servizio4, Costo_Servizio_Abb4, Unita_Pagamento, Durata_Std, OraInizio_Pren, OraFine_Pren " &
                            " FROM Anagrafica_Servizi " &
                            " WHERE Codice_Servizio='" & Replace(Codice & "", "'", "''") & "'"
                        rs = GetReaderFromSQL(Sql, Nothing, 30)

                        If rs.HasRows = True Then
                            Do While rs.Read

                                OraInizio = OraQS
                                OraFine = OraQF

                                ' Tiers 1 to 3 select their own pair, 4 or more the fourth, and
                                ' other values select no pair, so the price stays 0.
                                Select Case Tipo_Frequenza
                                    Case 1
                                        CostoBaseX = rs("Costo_Servizio")
                                        CostoBaseAbbX = rs("Costo_Servizio_Abb")
                                    Case 2
                                        CostoBaseX = rs("Costo_Servizio2")
                                        CostoBaseAbbX = rs("Costo_Servizio_Abb2")
                                    Case 3
                                        CostoBaseX = rs("Costo_Servizio3")
                                        CostoBaseAbbX = rs("Costo_Servizio_Abb3")
                                    Case Is >= 4
                                        CostoBaseX = rs("Costo_Servizio4")
                                        CostoBaseAbbX = rs("Costo_Servizio_Abb4")
                                End Select

                                ' The same three charging modes are applied to the service's tier
                                ' price.
                                Select Case rs("Unita_Pagamento")
                                    Case 0
                                        'A TARIFFA
                                        CostoBase = CostoBaseX
                                        CostoBaseAbb = CostoBaseAbbX
                                    Case 1
                                        'PER ORA
                                        If Converti_Ora(1, rs("OraFine_Pren")) < OraQF Then
                                            OraFine = Converti_Ora(1, rs("OraFine_Pren"))
                                        Else
                                            OraFine = OraQF
                                        End If

                                        CostoBase += CostoBaseX / 60 * (OraFine - OraInizio)
                                        CostoBaseAbb += CostoBaseAbbX / 60 * (OraFine - OraInizio)

                                        OraInizio = Converti_Ora(1, rs("OraFine_Pren"))

                                    Case 2
                                        'A CORSO
                                        Durata = DateDiff("n", DaOre, AOre)
                                        If rs("Durata_Std") > 0 Then
                                            Durata_F = Durata / rs("Durata_Std")
                                        Else
                                            Durata_F = 1
                                        End If
                                        CostoBase = CostoBaseX * Durata_F
                                        CostoBaseAbb = CostoBaseAbbX * Durata_F
                                End Select
                                ' Only the first service record is used.
                                Exit Do
                            Loop
                        End If
                        rs.Close()

                    End If

            End Select

            ' Nullo_Vuoto is applied to the Double totals, and any value it reports as empty is
            ' forced to 0.
            If Nullo_Vuoto(CostoBase) Then
                CostoBase = 0
            End If

            If Nullo_Vuoto(CostoBaseAbb) Then
                CostoBaseAbb = 0
            End If

            Scrivi = 0
            ' Subscriber checks run only when some price is positive; a zero price is returned as
            ' it is.
            If CostoBase > 0 Or CostoBaseAbb > 0 Then

                ' A client code is needed, and a subscriber price above 0, otherwise the regular
                ' price stands. The checks below run in order, each only while Scrivi is still 0,
                ' and the first match copies CostoBaseAbb into CostoBase.
                If Not Nullo_Vuoto(Cliente) And CostoBaseAbb > 0 Then
                    ' The first test looks for an unexpired enrolment (Scaduta=0) whose
                    ' Anagrafica_Abbonamenti entry has Pass=0. SELECT 1 WHERE EXISTS yields one
                    ' row or none, so HasRows alone gives the answer.
                    Sql = "SELECT 1 " &
                        " WHERE EXISTS(SELECT Gestione_Iscrizioni.* FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " &
                        " WHERE Gestione_Iscrizioni.Codice_Cliente='" & Replace(Cliente & "", "'", "''") & "' AND Gestione_Iscrizioni.Scaduta=0 AND Anagrafica_Abbonamenti.Pass=0)"
                    rs = GetReaderFromSQL(Sql, Nothing, 30)
                    If rs.HasRows = True Then
                        Do While rs.Read
                            Scrivi = 1
                            CostoBase = CostoBaseAbb
                            Exit Do
                        Loop
                    End If
                    rs.Close()

                    If Scrivi = 0 Then
                        ' The second test looks for an unexpired Gestione_Aggiunte entry linked
                        ' through Codice_Pacchetto to an Anagrafica_Pacchetti record with a
                        ' non-zero Pacchetto_Abb.
                        Sql = "SELECT 1 " &
                            " WHERE EXISTS(SELECT Gestione_Aggiunte.* FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " &
                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente & "", "'", "''") & "' AND Gestione_Aggiunte.Scaduta=0 AND Anagrafica_Pacchetti.Pacchetto_Abb<>0)"
                        rs = GetReaderFromSQL(Sql, Nothing, 30)
                        If rs.HasRows = True Then
                            Do While rs.Read
                                Scrivi = 1
                                CostoBase = CostoBaseAbb
                                Exit Do
                            Loop
                        End If
                        rs.Close()
                    End If

                    If Scrivi = 0 Then
                        ' The third test is the same, linked through Codice_PacchettoM to
                        ' Anagrafica_Pacchetti_Multipli.
                        Sql = "SELECT 1 " &
                            " WHERE EXISTS(SELECT Gestione_Aggiunte.* FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " &
                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente & "", "'", "''") & "' AND Gestione_Aggiunte.Scaduta=0 AND Anagrafica_Pacchetti_Multipli.Pacchetto_Abb<>0)"
                        rs = GetReaderFromSQL(Sql, Nothing, 30)
                        If rs.HasRows = True Then
                            Do While rs.Read
                                Scrivi = 1
                                CostoBase = CostoBaseAbb
                                Exit Do
                            Loop
                        End If
                        rs.Close()
                    End If

                    ' Costo_Soci is read from the settings row even after an earlier match, but it
                    ' matters only when nothing matched. Scrivi takes DExistsQ's result directly,
                    ' and only a result of 1 switches to the subscriber price.
                    Costo_Soci = DLookUpQ("Costo_Soci", "Impostazioni_Funzionamento", "(1=1)")
                    If Scrivi = 0 And Costo_Soci <> 0 Then
                        Scrivi = DExistsQ("*", "QA_Attivi", "Codice_Cliente='" & Replace(Cliente & "", "'", "''") & "'")
                        If Scrivi = 1 Then
                            CostoBase = CostoBaseAbb
                        End If
                    End If
                End If

            End If


            ' Only CostoBase is returned, converted by Conversione_Euro_Dett. CostoBaseAbb affects
            ' the result only through the substitutions above.
            Return Conversione_Euro_Dett(CostoBase)

        Catch ex As Exception

            ' Any exception, such as a Datarif that CDate cannot convert, sets the class-level
            ' TuttoOK to 0 and leaves the message in MsgErrore. The function then reaches its end
            ' without Return and yields the Double default of 0.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()

            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

            ' rs is Nothing when the failure comes before the first query, and it may already be
            ' closed, so only an open reader is closed.
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then
                rs.Close()
            End If
            rs = Nothing

        End Try
    End Function

End Class
