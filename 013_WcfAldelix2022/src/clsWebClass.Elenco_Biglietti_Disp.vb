' Builds the XML list of tickets and extras a customer can buy for a reference date, grouped by
' area, and adds the customer's money card credit. First it expires stale open carts. It then
' walks each area that has an active structure with a valid ticket and decides for each ticket
' whether it can be issued at the current time and how many places remain. After the tickets it
' lists the area's rental articles with their remaining stock. Remaining places are the
' structure's ticket limit minus issued tickets, open carts and temporary cart rows; for tickets
' without an entry band, the busiest band is also subtracted, tallied in a temp table keyed by a
' random session number. ESITO and ERRMSG are appended in Finally, so callers learn the outcome
' from ESITO rather than from an exception.
Option Strict Off
Option Explicit On

Partial Public Class clsWebClass

    ''' <summary>
    ''' Cliente is used only for the money card lookup. Datarif drives ticket validity, occupancy
    ''' counts and the Tipo=2 weekday check, while the emission windows and sale bands are tested
    ''' against the current clock. The return value is the XML accumulated in wOutput.
    ''' </summary>
    Public Function Elenco_Biglietti_Disp(ByRef Cliente As String, ByRef Datarif As String) As String

        ' Rs iterates the areas and later reads settings and money cards, rsApp iterates tickets
        ' and then articles within an area, and rsFaso is reused for every single-value lookup;
        ' each one is closed before it is reassigned.
        Dim Rs As SqlClient.SqlDataReader
        Dim rsApp As SqlClient.SqlDataReader, rsFaso As SqlClient.SqlDataReader
        Dim NomeFunzione As String = "Elenco_Biglietti_Disp"
        Dim strSQL As String
        Dim wOutput As String
        ' Codice_Area is the area code from the outer query, or "000" when a structure has no
        ' area; every inner query turns "000" back into a null-or-empty filter.
        Dim Codice_Area As String, Area As Object
        Dim Codice_Biglietto As Object
        Dim Descrizione As Object
        Dim Descrizione_E As Object
        Dim Tipo_Gestione As Object
        Dim Fascia As Object
        ' Importo starts as the ticket's base price and, for Tipo_Gestione 2, is replaced by the
        ' price of the matching time band.
        Dim Importo As Double
        Dim EmissioneDa As Object
        Dim EmissioneA As Object
        Dim Data_Rif As String
        Dim MaxUtenti As Integer
        Dim Codice_Articolo As Object
        Dim Descrizione_Articolo As Object
        Dim Notes As Object
        Dim Giacenza As Object
        Dim Prezzo_Unitario As Double
        Dim Vendute As Object, Annullate As Object
        Dim xDisp As Integer
        Dim wData As String, wOra As String
        Dim Bloccato As Object
        Dim NomeT As String
        ' TotB and SommaBloccati are reset for each ticket. TotB sums the occupancy counts and
        ' SommaBloccati holds the busiest band, and both are subtracted from Ut_Max.
        Dim TotB As Short
        Dim DDSetOggi As Object, DDSetDataRif As Object
        Dim wGiorno_Festivo As Object
        Dim DDFesOggi As Integer, DDFesDataRif As Integer
        ' Ut_Max starts as the structure's Max_Biglietti for each ticket and, after the
        ' deductions, becomes the DISP value.
        Dim Ut_Max As Short
        Dim SommaBloccati As Short
        Dim InSessione As Object
        Dim Residuo As Double
        Dim IDMC As Integer

        ' The random number tags the rows this call writes into wTmp_Bloccati_SQL, so the max read
        ' and the delete after each ticket touch only rows inserted under this session value.
        ID_Sessione = Genera_Random()

        ' NomeT is a ready WHERE fragment, used both as the DMaxQ criterion and in the DELETE of
        ' the session's temp rows.
        NomeT = " ID_Sessione=" & ID_Sessione


        ' The root element is opened here and the closing tags are appended in Finally, so the
        ' envelope is closed on every path, including errors and the early exit.
        wOutput = "<ELENCO>"
        Try

            ' The shared connection is opened only when it is not already open, and Finally closes
            ' it whatever happens.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' wData and wOra are today's date and the current time. The emission-window and
            ' sale-band checks use them rather than Datarif, so a ticket for a later date is still
            ' gated by the hour at which the request arrives.
            wData = Format(Today, "dd/MM/yyyy")
            wOra = Format(Now, "HH:mm")
            ' Weekday with vbMonday numbers Monday 1 through Sunday 7, so a Wednesday gives 3;
            ' this selects the DDSettimana rows for today's sale bands.
            DDSetOggi = Weekday(CDate(wData), vbMonday)
            ' A nonzero result makes the band checks also consult the DDSettimana=8 rows, a value
            ' outside the 1 to 7 weekday range.
            DDFesOggi = Giorno_Festivo(3, wData, "", "", 0, 0)

            ' Success is assumed until the Catch resets it. MsgErrore set to Nothing concatenates
            ' as an empty string, so ERRMSG comes out empty on success.
            TuttoOK = 1
            MsgErrore = Nothing


            ' Exit Function still runs Finally, which appends ESITO, ERRMSG and </ELENCO> and
            ' reassigns the return value. An empty date therefore yields a closed envelope with no
            ' areas and ESITO 1.
            If Nullo_Vuoto(Datarif) Then
                Elenco_Biglietti_Disp = wOutput
                Exit Function
            End If

            'per sicurezza
            Data_Rif = Format(CDate(Datarif), "dd/MM/yyyy")
            ' DDSetDataRif and DDFesDataRif do for the reference date what DDSetOggi and DDFesOggi
            ' do for today, and they feed only the Tipo=2 band check.
            DDSetDataRif = Weekday(CDate(Datarif), vbMonday)
            DDFesDataRif = Giorno_Festivo(3, Datarif, "", "", 0, 0)

            ' Open carts (Stato 1) whose sale date and time are more than 15 minutes old move to
            ' Stato 3 before any counting, so they no longer hold places in the Stato=1 counts
            ' below. For example, a cart opened at 10:00 is released by any call made after 10:15.
            strSQL = "UPDATE Bigliettazione_Carrello " & _
                     " SET Stato=3 " & _
                     " WHERE Stato=1" & _
                     " AND DATEADD(minute,15,Data_Vendita + ' ' + Ora_Vendita)<GETDATE()"
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' This returns one row per area that has an active structure offering at least one
            ' EasyT ticket valid on Data_Rif. Validita 1 passes with no date test; Validita 2
            ' needs Valido_Da on or before the date and Valido_A empty or on or after it.
            ' Structures with no area are grouped under code "000", labelled GENERICA.
            strSQL = "SELECT ISNULL(Anagrafica_Strutture.Codice_Area, " & Chr(39) & "000" & Chr(39) & ") AS Codice, ISNULL(Anagrafica_Aree.Descrizi, 'GENERICA') AS Descrizi " & _
                      " FROM Anagrafica_Strutture LEFT JOIN Anagrafica_Aree ON Anagrafica_Strutture.Codice_Area=Anagrafica_Aree.Codice_Area " & _
                      " WHERE Anagrafica_Strutture.Attivo<>0 AND Anagrafica_Strutture.Codice_Struttura In " & _
                      " (SELECT DISTINCT Codice_Struttura FROM Anagrafica_Biglietti WHERE EasyT<>0 AND ((Validita=1) OR (Validita=2" & _
                      " AND Valido_Da<=" & Data_SqlQ(Data_Rif) & " AND (Valido_A Is Null OR Valido_A>=" & Data_SqlQ(Data_Rif) & ")))) " & _
                      " GROUP BY Anagrafica_Strutture.Codice_Area, Anagrafica_Aree.Descrizi"
            Rs = GetReaderFromSQL(strSQL, Nothing, 30)
            ' Each area row becomes one AREA element that holds its tickets first and then its
            ' extras.
            If Rs.HasRows Then
                Do While Rs.Read
                    Codice_Area = Rs.Item("Codice")
                    Area = Rs.Item("Descrizi")
                    Ut_Max = 0
                    wOutput = wOutput & "<AREA>"
                    wOutput = wOutput & "<CODAREA><![CDATA[" & StringaZeroSeNullo(Codice_Area) & "]]></CODAREA>"
                    wOutput = wOutput & "<DESAREA><![CDATA[" & StringaZeroSeNullo(Area) & "]]></DESAREA>"
                    wOutput = wOutput & "<TIPOAREA>0</TIPOAREA>"
                    wOutput = wOutput & "<ICONA></ICONA>"
                    ' This selects the area's tickets with the same validity rule as the area
                    ' query. Max_Biglietti comes from the ticket's structure and is the starting
                    ' capacity for that ticket.
                    strSQL = "SELECT Anagrafica_Biglietti.Codice_Biglietto, Anagrafica_Biglietti.Descrizione, Anagrafica_Biglietti.Descrizione_E, Anagrafica_Strutture.Max_Biglietti, Anagrafica_Biglietti.Tipo_Gestione," & _
                             " Anagrafica_Biglietti.Importo, Anagrafica_Biglietti.Emissione_Da, Anagrafica_Biglietti.Emissione_A, Anagrafica_Biglietti.MaxClienti, Anagrafica_Biglietti.Fascia_Ingresso " & _
                             " FROM Anagrafica_Biglietti INNER JOIN Anagrafica_Strutture On Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                             " WHERE Anagrafica_Biglietti.EasyT<>0 And ((Anagrafica_Biglietti.Validita=1) Or (Anagrafica_Biglietti.Validita=2 And Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Data_Rif) & " And (Anagrafica_Biglietti.Valido_A Is Null Or Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Data_Rif) & ")))"
                    ' The "000" code maps back to structures whose area is null or empty,
                    ' mirroring the ISNULL in the area query.
                    If Codice_Area = "000" Then
                        strSQL = strSQL & " And (Anagrafica_Strutture.Codice_Area Is Null Or Anagrafica_Strutture.Codice_Area='')"
                    Else
                        strSQL = strSQL & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                    End If
                    rsApp = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsApp.HasRows Then
                        Do While rsApp.Read
                            Codice_Biglietto = rsApp.Item("Codice_Biglietto")
                            Descrizione = rsApp.Item("Descrizione")
                            Descrizione_E = rsApp.Item("Descrizione_E")
                            Ut_Max = rsApp.Item("Max_Biglietti")
                            Tipo_Gestione = rsApp.Item("Tipo_Gestione")
                            Importo = rsApp.Item("Importo")
                            ' The emission bounds are reduced to HH:mm strings, so CDate compares
                            ' them with wOra as times of day on the same base date.
                            EmissioneDa = Format(rsApp.Item("Emissione_Da"), "HH:mm")
                            EmissioneA = Format(rsApp.Item("Emissione_A"), "HH:mm")
                            Fascia = ZeroSeNullo(rsApp.Item("Fascia_Ingresso"))
                            Bloccato = 0
                            TotB = 0
                            SommaBloccati = 0
                            ' A MaxClienti of 0 is raised to 1, so UTENTI never reports 0 for a
                            ' listed ticket.
                            MaxUtenti = rsApp.Item("MaxClienti")
                            If Nullo_Vuoto(MaxUtenti) Or MaxUtenti = 0 Then
                                MaxUtenti = 1
                            End If
                            ' Tipo_Gestione 1 checks a fixed daily window and 2 checks the band
                            ' tables. Any other value skips both checks, so the ticket is not
                            ' blocked at this stage.
                            Select Case Tipo_Gestione
                                Case 1
                                    ' The ticket is blocked when the current time falls outside
                                    ' the window; both ends are inclusive. For example, with a
                                    ' 09:00 to 17:00 window, a request at 17:30 sets Bloccato and
                                    ' the ticket is left out of the output.
                                    If CDate(wOra) < CDate(EmissioneDa) Or CDate(wOra) > CDate(EmissioneA) Then
                                        Bloccato = 1
                                    End If
                                Case 2
                                    ' xDisp records whether any sale band (Tipo=1) for today's
                                    ' weekday covers the current time. When one does, that band's
                                    ' Importo becomes the price shown.
                                    xDisp = 0
                                    strSQL = "SELECT TOP 1 Anagrafica_Biglietti.Codice_Biglietto, Biglietti_FasceOrarie.Importo " & _
                                             " FROM Anagrafica_Biglietti INNER JOIN Biglietti_FasceOrarie ON Anagrafica_Biglietti.Codice_Biglietto=Biglietti_FasceOrarie.Codice_Biglietto " & _
                                             " WHERE Anagrafica_Biglietti.Codice_Biglietto = " & CChrQ(Codice_Biglietto) & _
                                             " AND Biglietti_FasceOrarie.Tipo=1" & _
                                             " AND Biglietti_FasceOrarie.DDSettimana=" & Num_SqlQ(DDSetOggi) & _
                                             " AND (Biglietti_FasceOrarie.Emissione_Da<=" & Ora_SqlQ(wOra) & _
                                             " AND Biglietti_FasceOrarie.Emissione_A>=" & Ora_SqlQ(wOra) & ")"
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    ' TOP 1 returns at most one row; the loop reads it and leaves.
                                    If rsFaso.HasRows Then
                                        Do While rsFaso.Read
                                            xDisp = 1
                                            Importo = rsFaso.Item("Importo")
                                            Exit Do
                                        Loop
                                    End If
                                    rsFaso.Close()
                                    ' On the days Giorno_Festivo flags, a covering DDSettimana=8
                                    ' band also makes the ticket sellable. Because it is read
                                    ' second, its price overrides a weekday band's price when both
                                    ' match.
                                    If DDFesOggi <> 0 Then
                                        strSQL = "SELECT TOP 1 Anagrafica_Biglietti.Codice_Biglietto, Biglietti_FasceOrarie.Importo " & _
                                           " FROM Anagrafica_Biglietti INNER JOIN Biglietti_FasceOrarie ON Anagrafica_Biglietti.Codice_Biglietto=Biglietti_FasceOrarie.Codice_Biglietto " & _
                                           " WHERE Anagrafica_Biglietti.Codice_Biglietto = " & CChrQ(Codice_Biglietto) & _
                                           " AND Biglietti_FasceOrarie.Tipo=1" & _
                                           " AND Biglietti_FasceOrarie.DDSettimana=" & "8" & _
                                           " AND (Biglietti_FasceOrarie.Emissione_Da<=" & Ora_SqlQ(wOra) & _
                                           " AND Biglietti_FasceOrarie.Emissione_A>=" & Ora_SqlQ(wOra) & ")"
                                        rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                        If rsFaso.HasRows Then
                                            Do While rsFaso.Read
                                                xDisp = 1
                                                Importo = rsFaso.Item("Importo")
                                                Exit Do
                                            Loop
                                        End If
                                        rsFaso.Close()
                                    End If
                                    ' The ticket is blocked when neither query found a band
                                    ' covering the current time.
                                    If xDisp = 0 Then
                                        Bloccato = 1
                                    End If
                                    ' The second test applies to the reference date. The ticket
                                    ' needs at least one Tipo=2 row for Data_Rif's weekday, or for
                                    ' DDSettimana 8 when Data_Rif is flagged. Only the existence
                                    ' of a row matters, so HasRows is checked without reading.
                                    If Bloccato = 0 Then
                                        xDisp = 0
                                        strSQL = "SELECT TOP 1 Codice_Biglietto " & _
                                                 " FROM Biglietti_FasceOrarie " & _
                                                 " WHERE Codice_Biglietto = " & CChrQ(Codice_Biglietto) & _
                                                 " AND Tipo=2 AND DDSettimana=" & Num_SqlQ(DDSetDataRif)
                                        rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                        If rsFaso.HasRows Then
                                            xDisp = 1
                                        End If
                                        rsFaso.Close()
                                        If DDFesDataRif <> 0 Then
                                            strSQL = "SELECT TOP 1 Codice_Biglietto " & _
                                             " FROM Biglietti_FasceOrarie " & _
                                             " WHERE Codice_Biglietto = " & CChrQ(Codice_Biglietto) & _
                                             " AND Tipo=2 AND DDSettimana=" & "8"
                                            rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                            If rsFaso.HasRows Then
                                                xDisp = 1
                                            End If
                                            rsFaso.Close()
                                        End If
                                        If xDisp = 0 Then
                                            Bloccato = 1
                                        End If
                                    End If
                            End Select

                            ' Blocked tickets produce no BIGLIETTO element at all. The remaining
                            ' tickets get their free capacity worked out.
                            If Bloccato = 0 Then
                                ' A ticket tied to an entry band counts occupancy from tickets
                                ' with the same band or with band 0. The three sources are
                                ' unexpired issued tickets starting on Data_Rif, lines in open
                                ' carts valid on Data_Rif, and Tipo=1 rows in the temporary cart
                                ' table. All three filter by area, not by ticket code, so every
                                ' ticket in an area draws on the same pool.
                                If Fascia > 0 Then
                                    strSQL = "SELECT Count(Gestione_Biglietti.ID) AS TotB " & _
                                             " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" & _
                                             " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                                             " WHERE ((Anagrafica_Biglietti.Validita=1) OR (Anagrafica_Biglietti.Validita=2" & _
                                             " AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Data_Rif) & " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Data_Rif) & "))) " & _
                                             " AND Gestione_Biglietti.Data_Inizio=" & Data_SqlQ(Data_Rif) & _
                                             " AND Gestione_Biglietti.Scaduta=0 " & _
                                             " AND (Anagrafica_Biglietti.Fascia_Ingresso=0 OR Anagrafica_Biglietti.Fascia_Ingresso=" & Num_SqlQ(Fascia) & ") "
                                    If Codice_Area = "000" Then
                                        strSQL = strSQL & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                    Else
                                        strSQL = strSQL & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    ' Count returns a single row, whose value is added to TotB
                                    ' before the loop exits.
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If rsFaso.HasRows Then
                                        Do While rsFaso.Read
                                            TotB = TotB + rsFaso.Item("TotB")
                                            Exit Do
                                        Loop
                                    End If
                                    rsFaso.Close()
                                    ' Only open carts (Stato 1) are counted here, after the
                                    ' 15-minute expiry at the top has already run.
                                    strSQL = "SELECT Count(Bigliettazione_Carrello_Dett.ID) AS TotB " & _
                                             " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" & _
                                             " INNER JOIN Anagrafica_Biglietti ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto" & _
                                             " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                                             " WHERE ((Anagrafica_Biglietti.Validita=1) OR (Anagrafica_Biglietti.Validita=2" & _
                                             " AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Data_Rif) & " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Data_Rif) & "))) " & _
                                             " AND Bigliettazione_Carrello.Stato=1 AND Bigliettazione_Carrello_Dett.Data_Validita=" & Data_SqlQ(Data_Rif) & _
                                             " AND (Anagrafica_Biglietti.Fascia_Ingresso=0 OR Anagrafica_Biglietti.Fascia_Ingresso=" & Num_SqlQ(Fascia) & ") "
                                    If Codice_Area = "000" Then
                                        strSQL = strSQL & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                    Else
                                        strSQL = strSQL & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If rsFaso.HasRows Then
                                        Do While rsFaso.Read
                                            TotB = TotB + rsFaso.Item("TotB")
                                            Exit Do
                                        Loop
                                    End If
                                    rsFaso.Close()
                                    ' The temporary cart table carries its own area and band
                                    ' columns, so this count needs no joins.
                                    strSQL = "SELECT Count(wTmp_Bigliettazione_Carrello_SQL.IDk) AS TotB " & _
                                             " FROM wTmp_Bigliettazione_Carrello_SQL " & _
                                             " WHERE wTmp_Bigliettazione_Carrello_SQL.Tipo=1 AND wTmp_Bigliettazione_Carrello_SQL.Data_Validita=" & Data_SqlQ(Data_Rif) & _
                                             " AND (wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso=0 OR wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso=" & Num_SqlQ(Fascia) & ") "
                                    If Codice_Area = "000" Then
                                        strSQL = strSQL & " AND (wTmp_Bigliettazione_Carrello_SQL.Codice_Area Is Null OR wTmp_Bigliettazione_Carrello_SQL.Codice_Area='')"
                                    Else
                                        strSQL = strSQL & " AND wTmp_Bigliettazione_Carrello_SQL.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If rsFaso.HasRows Then
                                        Do While rsFaso.Read
                                            TotB = TotB + rsFaso.Item("TotB")
                                            Exit Do
                                        Loop
                                    End If
                                    rsFaso.Close()
                                Else
                                    ' InSessione only records whether any Tipo=13 row exists in
                                    ' Tabella_Motivi, and it decides whether the per-band tally
                                    ' below runs.
                                    strSQL = "SELECT TOP 1 Cd_Motivo " & _
                                             " FROM Tabella_Motivi " & _
                                             " WHERE Tipo=13"
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If rsFaso.HasRows Then
                                        InSessione = 1
                                    Else
                                        InSessione = 0
                                    End If
                                    rsFaso.Close()
                                    ' These are the same three counts as above, restricted to
                                    ' tickets whose Fascia_Ingresso is 0.
                                    strSQL = "SELECT Count(Gestione_Biglietti.ID) AS TotB " & _
                                             " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" & _
                                             " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                                             " WHERE ((Anagrafica_Biglietti.Validita=1) OR (Anagrafica_Biglietti.Validita=2" & _
                                             " AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Data_Rif) & " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Data_Rif) & "))) " & _
                                             " AND Gestione_Biglietti.Data_Inizio=" & Data_SqlQ(Data_Rif) & _
                                             " AND Gestione_Biglietti.Scaduta=0 " & _
                                             " AND (Anagrafica_Biglietti.Fascia_Ingresso=0) "
                                    If Codice_Area = "000" Then
                                        strSQL = strSQL & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                    Else
                                        strSQL = strSQL & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If rsFaso.HasRows Then
                                        Do While rsFaso.Read
                                            TotB = TotB + rsFaso.Item("TotB")
                                            Exit Do
                                        Loop
                                    End If
                                    rsFaso.Close()
                                    strSQL = "SELECT Count(Bigliettazione_Carrello_Dett.ID) AS TotB " & _
                                             " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" & _
                                             " INNER JOIN Anagrafica_Biglietti ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto" & _
                                             " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                                             " WHERE ((Anagrafica_Biglietti.Validita=1) OR (Anagrafica_Biglietti.Validita=2" & _
                                             " AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Data_Rif) & " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Data_Rif) & "))) " & _
                                             " AND Bigliettazione_Carrello.Stato=1 AND Bigliettazione_Carrello_Dett.Data_Validita=" & Data_SqlQ(Data_Rif) & _
                                             " AND (Anagrafica_Biglietti.Fascia_Ingresso=0) "
                                    If Codice_Area = "000" Then
                                        strSQL = strSQL & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                    Else
                                        strSQL = strSQL & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If rsFaso.HasRows Then
                                        Do While rsFaso.Read
                                            TotB = TotB + rsFaso.Item("TotB")
                                            Exit Do
                                        Loop
                                    End If
                                    rsFaso.Close()
                                    strSQL = "SELECT Count(wTmp_Bigliettazione_Carrello_SQL.IDk) AS TotB " & _
                                             " FROM wTmp_Bigliettazione_Carrello_SQL " & _
                                             " WHERE wTmp_Bigliettazione_Carrello_SQL.Tipo=1 AND wTmp_Bigliettazione_Carrello_SQL.Data_Validita=" & Data_SqlQ(Data_Rif) & _
                                             " AND (wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso=0) "
                                    If Codice_Area = "000" Then
                                        strSQL = strSQL & " AND (wTmp_Bigliettazione_Carrello_SQL.Codice_Area Is Null OR wTmp_Bigliettazione_Carrello_SQL.Codice_Area='')"
                                    Else
                                        strSQL = strSQL & " AND wTmp_Bigliettazione_Carrello_SQL.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If rsFaso.HasRows Then
                                        Do While rsFaso.Read
                                            TotB = TotB + rsFaso.Item("TotB")
                                            Exit Do
                                        Loop
                                    End If
                                    rsFaso.Close()
                                    ' The per-band tally inserts one temp row per Tipo=13
                                    ' Cd_Motivo under this session. It then adds each band's
                                    ' counts from issued tickets, open carts and temporary carts
                                    ' to the Livello of the row whose CodiceN equals that band.
                                    ' The largest Livello becomes SommaBloccati, and the session's
                                    ' rows are deleted.
                                    If InSessione = 1 Then
                                        strSQL = "INSERT INTO wTmp_Bloccati_SQL (CodiceN, ID_Sessione) " & _
                                                 " SELECT Cd_Motivo, " & ID_Sessione & _
                                                 " FROM Tabella_Motivi WHERE Tipo=13"
                                        RunCommandFromSQL(strSQL, Nothing, 30)
                                        strSQL = "SELECT Anagrafica_Biglietti.Fascia_Ingresso, Count(Gestione_Biglietti.ID) AS TotBiglietti " & _
                                                  " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" & _
                                                  " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                                                  " WHERE Gestione_Biglietti.Data_Inizio=" & Data_SqlQ(Data_Rif) & _
                                                  " AND Gestione_Biglietti.Scaduta=0 " & _
                                                  " AND (Anagrafica_Biglietti.Fascia_Ingresso>0) "
                                        If Codice_Area = "000" Then
                                            strSQL = strSQL & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                        Else
                                            strSQL = strSQL & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                        End If
                                        strSQL = strSQL & " GROUP BY Anagrafica_Biglietti.Fascia_Ingresso"
                                        rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                        ' One UPDATE runs per band returned. A band with no
                                        ' matching Cd_Motivo row updates nothing, so its count
                                        ' does not take part in the maximum.
                                        If rsFaso.HasRows Then
                                            Do While rsFaso.Read
                                                strSQL = "UPDATE wTmp_Bloccati_SQL " & _
                                                         " SET Livello=Livello+" & Num_SqlQ(rsFaso.Item("TotBiglietti")) & _
                                                         " WHERE CodiceN=" & Num_SqlQ(rsFaso.Item("Fascia_Ingresso")) & _
                                                         " AND ID_Sessione=" & ID_Sessione
                                                RunCommandFromSQL(strSQL, Nothing, 30)
                                            Loop
                                        End If
                                        rsFaso.Close()
                                        strSQL = "SELECT Anagrafica_Biglietti.Fascia_Ingresso, Count(Bigliettazione_Carrello_Dett.ID) AS TotBiglietti " & _
                                                 " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" & _
                                                 " INNER JOIN Anagrafica_Biglietti ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto" & _
                                                 " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                                                 " WHERE Bigliettazione_Carrello.Stato=1 AND Bigliettazione_Carrello_Dett.Data_Validita=" & Data_SqlQ(Data_Rif) & _
                                                 " AND (Anagrafica_Biglietti.Fascia_Ingresso>0) "
                                        If Codice_Area = "000" Then
                                            strSQL = strSQL & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                        Else
                                            strSQL = strSQL & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                        End If
                                        strSQL = strSQL & " GROUP BY Anagrafica_Biglietti.Fascia_Ingresso"
                                        rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                        If rsFaso.HasRows Then
                                            Do While rsFaso.Read
                                                strSQL = "UPDATE wTmp_Bloccati_SQL " & _
                                                         " SET Livello=Livello+" & Num_SqlQ(rsFaso.Item("TotBiglietti")) & _
                                                         " WHERE CodiceN=" & Num_SqlQ(rsFaso.Item("Fascia_Ingresso")) & _
                                                         " AND ID_Sessione=" & ID_Sessione
                                                RunCommandFromSQL(strSQL, Nothing, 30)
                                            Loop
                                        End If
                                        rsFaso.Close()
                                        strSQL = "SELECT wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso, Count(wTmp_Bigliettazione_Carrello_SQL.IDk) AS TotBiglietti " & _
                                                 " FROM wTmp_Bigliettazione_Carrello_SQL " & _
                                                 " WHERE wTmp_Bigliettazione_Carrello_SQL.Tipo=1 AND wTmp_Bigliettazione_Carrello_SQL.Data_Validita=" & Data_SqlQ(Data_Rif) & _
                                                 " AND (wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso>0) "
                                        If Codice_Area = "000" Then
                                            strSQL = strSQL & " AND (wTmp_Bigliettazione_Carrello_SQL.Codice_Area Is Null OR wTmp_Bigliettazione_Carrello_SQL.Codice_Area='')"
                                        Else
                                            strSQL = strSQL & " AND wTmp_Bigliettazione_Carrello_SQL.Codice_Area=" & CChrQ(Codice_Area)
                                        End If
                                        strSQL = strSQL & " GROUP BY wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso"
                                        ' The third band source is the temporary cart table,
                                        ' grouped on its own Fascia_Ingresso column.
                                        rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                        If rsFaso.HasRows Then
                                            Do While rsFaso.Read
                                                strSQL = "UPDATE wTmp_Bloccati_SQL " & _
                                                         " SET Livello=Livello+" & Num_SqlQ(rsFaso.Item("TotBiglietti")) & _
                                                         " WHERE CodiceN=" & Num_SqlQ(rsFaso.Item("Fascia_Ingresso")) & _
                                                         " AND ID_Sessione=" & ID_Sessione
                                                RunCommandFromSQL(strSQL, Nothing, 30)
                                            Loop
                                        End If
                                        rsFaso.Close()
                                        ' DMaxQ reads the highest Livello among this session's
                                        ' rows. ZeroSeNullo turns a null result into 0.
                                        SommaBloccati = ZeroSeNullo(DMaxQ("Livello", "wTmp_Bloccati_SQL", NomeT))
                                        ' Rows are removed after each ticket, so the next band-0
                                        ' ticket in the loop starts a fresh tally under the same
                                        ' session number.
                                        strSQL = "DELETE FROM wTmp_Bloccati_SQL WHERE " & NomeT
                                        RunCommandFromSQL(strSQL, Nothing, 30)
                                    End If
                                End If
                                ' Remaining places are the structure limit minus counted occupancy
                                ' minus the busiest band, floored at 0. For example, Max_Biglietti
                                ' 100, TotB 30 and SommaBloccati 15 give DISP 55, while TotB 95
                                ' gives -10, which is shown as 0.
                                Ut_Max = Ut_Max - TotB - SommaBloccati
                                If Ut_Max < 0 Then
                                    Ut_Max = 0
                                End If
                                wOutput = wOutput & "<BIGLIETTO>"
                                ' CODICE is written as is, while the free-text fields are wrapped
                                ' in CDATA.
                                wOutput = wOutput & "<CODICE>" & Codice_Biglietto & "</CODICE>"
                                wOutput = wOutput & "<TITOLO><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></TITOLO>"
                                wOutput = wOutput & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(Descrizione_E) & "]]></DESCRIZI>"
                                ' Format follows the current culture's separators, so 1234.5
                                ' becomes 1,234.50 under an English culture.
                                wOutput = wOutput & "<IMPORTO>" & Format(Importo, "#,##0.00") & "</IMPORTO>"
                                wOutput = wOutput & "<DISP>" & BW_CStr(Ut_Max) & "</DISP>"
                                wOutput = wOutput & "<UTENTI>" & BW_CStr(MaxUtenti) & "</UTENTI>"
                                wOutput = wOutput & "</BIGLIETTO>"
                            End If

                        Loop
                    End If
                    ' The ticket reader is closed before rsApp is reused for the area's articles.
                    rsApp.Close()
                    'Extra
                    wGiorno_Festivo = DLookUpQ("Cd_Magazzino", "Impostazioni_Funzionamento", "(1=1)")
                    If Nullo_Vuoto(wGiorno_Festivo) Then
                        wGiorno_Festivo = 0
                    End If
                    If Nullo_Vuoto(wGiorno_Festivo) Or wGiorno_Festivo = 0 Then
                        ' This lists the area's articles that have EasyT, Attivo, Biglietti and
                        ' Noleggio all nonzero and a Tipo_Gestione of 1 or 2, sorted by
                        ' description.
                        strSQL = "SELECT DISTINCT Codice_Articolo, Descrizione, Notes, Prezzo_Unitario, Prezzo_Unitario_Abb, Giacenza " & _
                                 " FROM Anagrafica_Articoli " & _
                                 " WHERE EasyT<>0 AND Attivo<>0 AND Biglietti<>0 AND Noleggio<>0 AND Tipo_Gestione In (1,2)"
                        If Codice_Area = "000" Then
                            strSQL = strSQL & " AND (Codice_Area Is Null OR Codice_Area='')"
                        Else
                            strSQL = strSQL & " AND Codice_Area=" & CChrQ(Codice_Area)
                        End If
                        strSQL = strSQL & " ORDER BY Descrizione"
                    Else
                        strSQL = "SELECT DISTINCT Anagrafica_Articoli.Codice_Articolo, Anagrafica_Articoli.Descrizione, Anagrafica_Articoli.Notes, Anagrafica_Articoli.Prezzo_Unitario, Anagrafica_Articoli.Prezzo_Unitario_Abb, Magazzini_Articoli.Giacenza " & _
                                 " FROM Anagrafica_Articoli INNER JOIN Magazzini_Articoli ON Anagrafica_Articoli.Codice_Articolo=Magazzini_Articoli.Codice_Articolo " & _
                                 " WHERE Anagrafica_Articoli.EasyT<>0 AND Anagrafica_Articoli.Attivo<>0 AND Anagrafica_Articoli.Biglietti<>0" & _
                                 " AND Anagrafica_Articoli.Noleggio<>0 AND (Anagrafica_Articoli.Tipo_Gestione=1 AND Magazzini_Articoli.Cd_Magazzino=" & Num_SqlQ(wGiorno_Festivo) & ") "
                        If Codice_Area = "000" Then
                            strSQL = strSQL & " AND (Anagrafica_Articoli.Codice_Area Is Null OR Anagrafica_Articoli.Codice_Area='')"
                        Else
                            strSQL = strSQL & " AND Anagrafica_Articoli.Codice_Area=" & CChrQ(Codice_Area)
                        End If
                        ' UNION merges the Tipo_Gestione 1 rows from the chosen Cd_Magazzino with
                        ' the Tipo_Gestione 2 rows and removes identical rows; the sort applies to
                        ' the combined result.
                        strSQL = strSQL & " UNION" & _
                                 " SELECT DISTINCT Anagrafica_Articoli.Codice_Articolo, Anagrafica_Articoli.Descrizione, Anagrafica_Articoli.Notes, Anagrafica_Articoli.Prezzo_Unitario, Anagrafica_Articoli.Prezzo_Unitario_Abb, Anagrafica_Articoli.Giacenza " & _
                                  " FROM Anagrafica_Articoli " & _
                                  " WHERE Anagrafica_Articoli.EasyT<>0 AND Anagrafica_Articoli.Attivo<>0 AND Anagrafica_Articoli.Biglietti<>0 AND Anagrafica_Articoli.Noleggio<>0 AND Anagrafica_Articoli.Tipo_Gestione=2 "
                        If Codice_Area = "000" Then
                            strSQL = strSQL & " AND (Anagrafica_Articoli.Codice_Area Is Null OR Anagrafica_Articoli.Codice_Area='')"
                        Else
                            strSQL = strSQL & " AND Anagrafica_Articoli.Codice_Area=" & CChrQ(Codice_Area)
                        End If
                        strSQL = strSQL & " ORDER BY Anagrafica_Articoli.Descrizione"
                    End If
                    rsApp = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsApp.HasRows Then
                        Do While rsApp.Read
                            Codice_Articolo = rsApp.Item("Codice_Articolo")
                            Descrizione_Articolo = rsApp.Item("Descrizione")
                            Notes = rsApp.Item("Notes")
                            Giacenza = rsApp.Item("Giacenza")
                            Prezzo_Unitario = rsApp.Item("Prezzo_Unitario")
                            ' Vendute collects rental log entries with Tipo_Op 0 dated Data_Rif,
                            ' plus this article's lines in open carts valid on that date.
                            Vendute = 0
                            Annullate = 0
                            If Nullo_Vuoto(wGiorno_Festivo) Or wGiorno_Festivo = 0 Then
                                strSQL = "SELECT Count(Log_Noleggi_Articoli.ID) AS TotB " & _
                                         " FROM Log_Noleggi_Articoli " & _
                                         " WHERE Tipo_Op=0 AND Codice_Articolo=" & CChrQ(Codice_Articolo) & _
                                         " AND Data_Op=" & Data_SqlQ(Data_Rif)
                                rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                If rsFaso.HasRows Then
                                    Do While rsFaso.Read
                                        Vendute = Vendute + rsFaso.Item("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsFaso.Close()
                            Else
                                ' When a Cd_Magazzino is set, only log entries recorded for that
                                ' Cd_Magazzino are counted.
                                strSQL = "SELECT Count(Log_Noleggi_Articoli.ID) AS TotB " & _
                                         " FROM Log_Noleggi_Articoli " & _
                                         " WHERE Tipo_Op=0 AND Codice_Articolo=" & CChrQ(Codice_Articolo) & _
                                         " AND Data_Op=" & Data_SqlQ(Data_Rif) & _
                                         " AND Cd_Magazzino=" & Num_SqlQ(wGiorno_Festivo)
                                rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                                If rsFaso.HasRows Then
                                    Do While rsFaso.Read
                                        Vendute = Vendute + rsFaso.Item("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsFaso.Close()
                            End If

                            ' Cart lines match the article through Codice_Acquisto, the same
                            ' column that holds ticket codes in the ticket counts above.
                            strSQL = "SELECT Count(Bigliettazione_Carrello_Dett.ID) AS TotB " & _
                                     " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" & _
                                    " INNER JOIN Anagrafica_Articoli ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Articoli.Codice_Articolo " & _
                                    " WHERE Bigliettazione_Carrello.Stato=1 AND Bigliettazione_Carrello_Dett.Codice_Acquisto=" & CChrQ(Codice_Articolo) & _
                                              " AND Bigliettazione_Carrello_Dett.Data_Validita=" & Data_SqlQ(Data_Rif)
                            rsFaso = GetReaderFromSQL(strSQL, Nothing, 30)
                            If rsFaso.HasRows Then
                                Do While rsFaso.Read
                                    Vendute = Vendute + rsFaso.Item("TotB")
                                    Exit Do
                                Loop
                            End If
                            rsFaso.Close()
                            ' A negative stock is reported as 0; otherwise DISP is the stock minus
                            ' the counted rentals and cart lines. For example, Giacenza 10 with 3
                            ' logged and 1 in a cart gives 6.
                            If Giacenza >= 0 Then
                                Giacenza = Giacenza - Vendute + Annullate
                            Else
                                Giacenza = 0
                            End If
                            wOutput = wOutput & "<EXTRA>"
                            wOutput = wOutput & "<CODICE>" & Codice_Articolo & "</CODICE>"
                            wOutput = wOutput & "<TITOLO><![CDATA[" & StringaZeroSeNullo(Descrizione_Articolo) & "]]></TITOLO>"
                            wOutput = wOutput & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(Notes) & "]]></DESCRIZI>"
                            wOutput = wOutput & "<IMPORTO>" & Format(Prezzo_Unitario, "#,##0.00") & "</IMPORTO>"
                            wOutput = wOutput & "<DISP>" & BW_CStr(Giacenza) & "</DISP>"
                            wOutput = wOutput & "</EXTRA>"
                        Loop
                    End If
                    rsApp.Close()
                    ' The area closes only after both its tickets and its extras have been
                    ' written.
                    wOutput = wOutput & "</AREA>"
                Loop
            End If
            Rs.Close()

            ' Easy_Ticket_MC from the settings table selects the money card type. Only the first
            ' row is read, and 0 or no row skips the card lookup.
            Dim Easy_Ticket_MC As Integer = 0
            strSQL = "SELECT Easy_Ticket_MC " & _
                     " FROM Impostazioni_Funzionamento"
            Rs = GetReaderFromSQL(strSQL, Nothing, 30)
            If Rs.HasRows Then
                Do While Rs.Read
                    Easy_Ticket_MC = Rs.Item("Easy_Ticket_MC")
                    Exit Do
                Loop
            End If
            Rs.Close()

            IDMC = 0
            Residuo = 0
            ' This finds the client's card of that type that is active on today's date (wData, not
            ' Data_Rif) and still has credit. The residual is Importo minus Importo_Usato plus
            ' Importo_Omaggio, so 50 loaded, 20 used and 5 bonus gives 35.00.
            If Easy_Ticket_MC > 0 Then
                strSQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard," & _
                         " (Gestione_MoneyCard.Importo-Gestione_MoneyCard.Importo_Usato+Gestione_MoneyCard.Importo_Omaggio) AS Residuo " & _
                         " FROM Gestione_MoneyCard " & _
                         " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & _
                         " AND Gestione_MoneyCard.Data_Inizio<=" & Data_SqlQ(wData) & _
                         " AND (Gestione_MoneyCard.Data_Fine Is Null Or Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(wData) & ")" & _
                         " AND (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato>0) " & _
                         " AND Gestione_MoneyCard.ID_TipoMC=" & Easy_Ticket_MC
                Rs = GetReaderFromSQL(strSQL, Nothing, 30)
                ' Only the first matching card is reported. With no match, IDMC stays 0 and
                ' CREDITOMC shows 0.00.
                If Rs.HasRows Then
                    Do While Rs.Read
                        IDMC = Rs.Item("Cd_MoneyCard")
                        Residuo = Rs.Item("Residuo")
                        Exit Do
                    Loop
                End If
                Rs.Close()
            End If
            wOutput = wOutput & "<IDMC>" & BW_CStr(IDMC) & "</IDMC>"
            wOutput = wOutput + "<CREDITOMC>" & Format(Residuo, "#,##0.00") & "</CREDITOMC>"

        Catch ex As Exception
            ' On any failure the XML built so far is kept, and the status elements report the
            ' error. Callers should therefore check ESITO before relying on the lists.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            ' Err.Number is the Visual Basic error number set alongside the caught exception, and
            ' it is logged together with the message.
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Finally runs on every path, including the early return, so ESITO, ERRMSG and the
            ' closing tag are always present and the return value is always reassigned here.
            wOutput = wOutput & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            wOutput = wOutput & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            wOutput = wOutput & "</ELENCO>"
            Elenco_Biglietti_Disp = wOutput
            Rs = Nothing
            rsApp = Nothing
            rsFaso = Nothing
            ' The shared connection is closed at the end of every call, and the next call reopens
            ' it at the top.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try

    End Function

End Class
