Imports System.Text
Imports System.Data.SqlClient
Imports System.Math

Partial Public Class clsWebClass

    ''' <summary>
    ''' Builds the whole member profile as one XML string rooted at CLIENTE. The sections always
    ''' come in this order: personal details, fixed deadlines, memberships, add-ons, unpaid items,
    ''' money cards and swimming levels. The string always ends with ESITO and ERRMSG, success or
    ''' not. Cliente is only read here and is escaped before it goes into each query.
    ''' </summary>
    Public Function Scheda_Cliente(ByRef Cliente As String) As String
        ' sSQL is reused for every query in the profile; each new statement is built only after
        ' the previous reader has been opened.
        Dim sSQL As String
        ' Sk collects the entire XML document in section order. Finally appends the closing
        ' elements and turns it into the return value.
        Dim Sk As New StringBuilder
        ' rsC drives the outer loop of each section, while rsN and rsS are opened during that loop
        ' for per-row lookups.
        Dim rsC As SqlDataReader
        Dim rsN As SqlDataReader
        Dim rsS As SqlDataReader

        ' The root element is opened before any query and closed only in the Finally block.
        Sk.Append("<CLIENTE>")
        Try
            ' The value 1 is ConnectionState.Open. The shared connection is reopened here because
            ' Finally closes it on every call.
            If cnGlob.State <> 1 Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' These locals are declared once and reused by every section. A value set while
            ' handling one row can therefore survive into a later row that does not assign it.
            Dim DataInizio As Object
            Dim DataFine As Object
            Dim ApertoPrenot As Object
            Dim Descrizione As Object
            Dim DescScad As Object
            Dim DataInizioW As String
            Dim DataFineW As String
            Dim Data As Object
            Dim IdTW As Object
            Dim IdAW As Object
            ' DataOggi holds today without a time part. It is compared with expiry dates and
            ' passed to Data_SqlQ as the cut-off in the suspension, schedule and money card
            ' filters.
            Dim DataOggi As Date
            Dim wTipoCert As Short
            Dim AccorpLiber As Object
            Dim DataInizioS As String
            Dim DataFineS As String
            Dim Sedute As String
            Dim Importo As Double
            Dim ha_Abb As Short
            Dim Residuo As String

            ' The formatted text is converted back into a Date on assignment, which drops any time
            ' of day.
            DataOggi = Format(Today(), "dd/MM/yyyy")
            ' ha_Abb starts at 0 and is raised only when a query below returns active rows.
            ha_Abb = 0

            ' MsgErrore and TuttoOK live outside this method, so they are reset here to stop a
            ' previous call's outcome from being reported.
            MsgErrore = Nothing
            TuttoOK = 1

            ' 1) Leggo l'anagrafica
            sSQL = "SELECT TOP 1 Anagrafica_Clienti.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome," &
                " Anagrafica_Clienti.Indirizzo, Anagrafica_Clienti.Cap, Anagrafica_Clienti.Provincia, Anagrafica_Clienti.Codice_Fisc, " &
                " Anagrafica_Clienti.Data_Nascita, Anagrafica_Clienti.Telefono, Anagrafica_Clienti.Cellulare, Anagrafica_Clienti.EMail," &
                " Anagrafica_Citta.Descrizione AS Citta, " &
                " Anagrafica_Consulenti.Cognome AS CVen, Anagrafica_Consulenti.Nome AS NVen, Anagrafica_Consulenti.EMail AS EVen, " &
                " Anagrafica_Istruttori.Cognome AS CIst, Anagrafica_Istruttori.Nome AS NIst, Anagrafica_Istruttori.EMail AS EIst " &
                " FROM Anagrafica_Clienti LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                " LEFT JOIN Anagrafica_Consulenti ON Anagrafica_Clienti.Codice_Consulente=Anagrafica_Consulenti.Codice_Consulente " &
                " LEFT JOIN Anagrafica_Istruttori ON Anagrafica_Istruttori.Codice_Istruttore=Anagrafica_Istruttori.Codice_Istruttore " &
                " WHERE Anagrafica_Clienti.Codice_Cliente='" & Replace(Cliente, "'", "''") & "'"

            ' The client is read by code with TOP 1. The LEFT JOINs keep the client row when a
            ' city or related code has no match. Only the personal fields appended below go into
            ' the output.
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            ' An unknown client code emits no personal-detail elements, but every later section is
            ' still built and ESITO stays 1.
            If rsC.HasRows Then
                ' Exit While makes explicit that only the first row feeds the personal details.
                While rsC.Read()
                    Sk.Append("<NOME><![CDATA[" & StringaZeroSeNullo(rsC("Nome")) & "]]></NOME>")
                    Sk.Append("<COGNOME><![CDATA[" & StringaZeroSeNullo(rsC("Cognome")) & "]]></COGNOME>")
                    Sk.Append("<INDIRIZZO><![CDATA[" & StringaZeroSeNullo(rsC("Indirizzo")) & "]]></INDIRIZZO>")
                    Sk.Append("<CITTA><![CDATA[" & StringaZeroSeNullo(rsC("Citta")) & "]]></CITTA>")
                    Sk.Append("<TELEFONO><![CDATA[" & StringaZeroSeNullo(rsC("Telefono")) & "]]></TELEFONO>")
                    Sk.Append("<CELLULARE><![CDATA[" & StringaZeroSeNullo(rsC("Cellulare")) & "]]></CELLULARE>")
                    Sk.Append("<EMAIL><![CDATA[" & StringaZeroSeNullo(rsC("EMail")) & "]]></EMAIL>")
                    Sk.Append("<CAP><![CDATA[" & StringaZeroSeNullo(rsC("Cap")) & "]]></CAP>")
                    Sk.Append("<PROVINCIA><![CDATA[" & StringaZeroSeNullo(rsC("Provincia")) & "]]></PROVINCIA>")
                    ' Each personal field goes through StringaZeroSeNullo and sits in CDATA, so
                    ' the text needs no XML escaping.
                    Sk.Append("<CODFISC><![CDATA[" & StringaZeroSeNullo(rsC("Codice_Fisc")) & "]]></CODFISC>")

                    Exit While
                End While
            End If
            ' rsC is closed before the variable is reused for the deadline-type reader.
            rsC.Close()

            ' 2) Scadenze fisse
            Sk.Append("<SCADENZEFISSE>")
            ' Only deadline types with both Gestisci and Web_List non-zero are listed. Each one
            ' yields exactly one SCADENZA element, even when the client has no record of it.
            sSQL = "SELECT Tipo_Scadenza, Scadenza, Web_Rin " &
                " FROM Tabella_ScadenzeFisse " &
                " WHERE Gestisci<>0 AND Web_List<>0"
            ' rsC holds one row per deadline type that is both managed and listed on the web. The
            ' loop builds one SCADENZA for each.
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            If rsC.HasRows Then
                While rsC.Read()

                    ' The three type columns are copied first because the nested lookups below may
                    ' replace DescScad with a detail description.
                    wTipoCert = rsC("Tipo_Scadenza")
                    DescScad = rsC("Scadenza")
                    ' IdAW holds Web_Rin, the flag every branch checks before writing RINNOVA.
                    IdAW = rsC("Web_Rin")

                    ' Each deadline type 1 to 6 maps to the Giornale.Modalita code used below to
                    ' look for a journal entry of that kind. For any other type, AccorpLiber keeps
                    ' the value from the previous row, or is empty on the first.
                    Select Case wTipoCert
                        Case 1
                            AccorpLiber = 2
                        Case 2
                            AccorpLiber = 3
                        Case 3
                            AccorpLiber = 14
                        Case 4
                            AccorpLiber = 19
                        Case 5
                            AccorpLiber = 20
                        Case 6
                            AccorpLiber = 21
                    End Select

                    ' Every branch below that finds its data appends the children in the same
                    ' order: DESC, FLREGULAR, DATA, TIPOID, RINNOVA.
                    Sk.Append("<SCADENZA>")
                    Sk.Append("<TIPO>" & BW_CStr(wTipoCert) & "</TIPO>")
                    ' TOP 1 with ORDER BY Data_Scadenza DESC picks the client's latest record of
                    ' this type. Rows with DaConsegnare non-zero are ignored.
                    sSQL = "SELECT TOP 1 ID_Scadenza, Data_Rinnovo, Data_Scadenza " &
                        " FROM AnagraficaC_Clienti " &
                        " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND DaConsegnare=0 AND Tipo_Certificato=" & wTipoCert & " ORDER BY Data_Scadenza DESC"
                    ' rsN stays open for the whole branch and is closed only after the children of
                    ' SCADENZA are written.
                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)

                    If rsN.HasRows Then
                        While rsN.Read()
                            ' IdTW is 0 for records of the type itself and the detail row's ID
                            ' otherwise. It is written out as TIPOID.
                            IdTW = rsN("ID_Scadenza")
                            DataInizioW = Format(rsN("Data_Rinnovo"), "dd/MM/yyyy")
                            ' Both dates become dd/MM/yyyy text. Only DataFineW is written out,
                            ' while DataInizioW feeds the RINNOVA test.
                            DataFineW = Format(rsN("Data_Scadenza"), "dd/MM/yyyy")
                            ' A record tied to a detail row takes its description from
                            ' ScadenzeFisse_Dettaglio instead of the generic type name.
                            If IdTW > 0 Then DescScad = DLookUpQ("Scadenza", "ScadenzeFisse_Dettaglio", "Tipo_Scadenza=" & wTipoCert & " And ID_Scadenza=" & IdTW)
                            Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(DescScad) & "]]></DESC>")
                            ' FLREGULAR is 1 when the latest expiry is today or later. Because of
                            ' >=, a deadline ending today still counts.
                            If rsN("Data_Scadenza") >= DataOggi Then
                                Sk.Append("<FLREGULAR>1</FLREGULAR>")
                            Else
                                ' Once expired, FLREGULAR is 0 if the client has any Giornale
                                ' entry with the mapped Modalita code, and 2 if not. The same 0/2
                                ' test is repeated in every branch below where no valid record
                                ' exists.
                                sSQL = "SELECT TOP 1 ID FROM Giornale " &
                                    " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Modalita=" & AccorpLiber
                                ' rsS is opened and closed within this branch, so it is free again
                                ' for the next deadline type.
                                rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsS.HasRows Then
                                    While rsS.Read
                                        Sk.Append("<FLREGULAR>0</FLREGULAR>")
                                        Exit While
                                    End While
                                Else
                                    Sk.Append("<FLREGULAR>2</FLREGULAR>")
                                End If
                                rsS.Close()
                            End If
                            ' DATA carries the latest expiry whether it is past or not. FLREGULAR
                            ' tells the two apart.
                            Sk.Append("<DATA>" & DataFineW & "</DATA>")
                            Sk.Append("<TIPOID>" & BW_CStr(IdTW) & "</TIPOID>")
                            ' RINNOVA is 1 only when the type allows web renewal (Web_Rin
                            ' non-zero) and the record's renewal date is not after today.
                            If IdAW = 0 Then
                                Sk.Append("<RINNOVA>0</RINNOVA>")
                            Else
                                ' The text date is converted back to a date for this comparison.
                                ' Renewal is offered while the current period still runs, as long
                                ' as it has begun. With today 15/05, a Data_Rinnovo of 01/05 gives
                                ' RINNOVA 1, and one of 01/06 gives 0.
                                If DataInizioW > DataOggi Then
                                    Sk.Append("<RINNOVA>0</RINNOVA>")
                                Else
                                    Sk.Append("<RINNOVA>1</RINNOVA>")
                                End If
                            End If
                            ' Exit While stops after the newest record returned by the ordered
                            ' query.
                            Exit While
                        End While
                    Else
                        ' With no client record, the outcome depends on how many detail rows the
                        ' type has. None gives the generic name, TIPOID 0 and today's date. One
                        ' gives that row's description and ID. More than one cannot be reduced to
                        ' a single choice, so DATA and TIPOID are empty and RINNOVA is 0.
                        Data = DCountQ("*", "ScadenzeFisse_Dettaglio", "Tipo_Scadenza=" & wTipoCert, 0)
                        ' Data is reused here to hold the number of detail rows for this type.
                        If Data = 0 Then
                            ' When this TIPOID is passed back as TipoID, Rinnovo_ScadenzeFisse
                            ' reads the settings from Tabella_ScadenzeFisse rather than from a
                            ' detail row.
                            IdTW = 0
                            Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(DescScad) & "]]></DESC>")
                            sSQL = "SELECT TOP 1 ID FROM Giornale " &
                                " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Modalita=" & AccorpLiber
                            rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                            If rsS.HasRows Then
                                While rsS.Read
                                    Sk.Append("<FLREGULAR>0</FLREGULAR>")
                                    Exit While
                                End While
                            Else
                                Sk.Append("<FLREGULAR>2</FLREGULAR>")
                            End If
                            rsS.Close()

                            ' DataOggi is a Date, so this text comes from the default
                            ' Date-to-String conversion, not from the explicit dd/MM/yyyy format
                            ' used for record dates.
                            Sk.Append("<DATA>" & DataOggi & "</DATA>")
                            Sk.Append("<TIPOID>" & BW_CStr(IdTW) & "</TIPOID>")
                            If IdAW = 0 Then
                                Sk.Append("<RINNOVA>0</RINNOVA>")
                            Else
                                ' With no existing record there is no start date to test, so
                                ' Web_Rin alone decides.
                                Sk.Append("<RINNOVA>1</RINNOVA>")
                            End If
                        ElseIf Data = 1 Then
                            ' The single detail row supplies both DESC and TIPOID, so a renewal
                            ' from the web can be tied to it.
                            sSQL = "SELECT TOP 1 ID_Scadenza, Scadenza FROM ScadenzeFisse_Dettaglio " &
                                " WHERE Tipo_Scadenza=" & wTipoCert
                            ' With exactly one detail row counted, this query returns that row.
                            rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                            If rsS.HasRows Then
                                While rsS.Read
                                    DescScad = rsS("Scadenza")
                                    ' When this ID is passed back as TipoID, the renewal reads
                                    ' this detail row's duration and amount.
                                    IdTW = rsS("ID_Scadenza")
                                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(DescScad) & "]]></DESC>")
                                    ' rsS is closed inside the loop so the variable can be reused
                                    ' for the Giornale query. It is closed once more after the
                                    ' loop.
                                    rsS.Close()
                                    sSQL = "SELECT TOP 1 ID FROM Giornale " &
                                        " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Modalita=" & AccorpLiber
                                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsS.HasRows Then
                                        While rsS.Read
                                            Sk.Append("<FLREGULAR>0</FLREGULAR>")
                                            Exit While
                                        End While
                                    Else
                                        Sk.Append("<FLREGULAR>2</FLREGULAR>")
                                    End If
                                    rsS.Close()

                                    Sk.Append("<DATA>" & DataOggi & "</DATA>")
                                    Sk.Append("<TIPOID>" & BW_CStr(IdTW) & "</TIPOID>")
                                    If IdAW = 0 Then
                                        Sk.Append("<RINNOVA>0</RINNOVA>")
                                    Else
                                        Sk.Append("<RINNOVA>1</RINNOVA>")
                                    End If
                                    Exit While
                                End While
                            End If
                            ' If the detail query returned no rows, nothing is appended to this
                            ' SCADENZA, and only the reader is closed here.
                            rsS.Close()
                        Else
                            ' Several detail rows exist, so RINNOVA is 0 here even when Web_Rin
                            ' allows renewal.
                            Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(DescScad) & "]]></DESC>")
                            sSQL = "SELECT TOP 1 ID FROM Giornale " &
                                " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Modalita=" & AccorpLiber
                            rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                            If rsS.HasRows Then
                                While rsS.Read
                                    Sk.Append("<FLREGULAR>0</FLREGULAR>")
                                    Exit While
                                End While
                            Else
                                Sk.Append("<FLREGULAR>2</FLREGULAR>")
                            End If
                            rsS.Close()
                            ' DATA and TIPOID are written empty rather than omitted, so this
                            ' SCADENZA keeps the same children as the other branches.
                            Sk.Append("<DATA></DATA>")
                            Sk.Append("<TIPOID></TIPOID>")
                            Sk.Append("<RINNOVA>0</RINNOVA>")
                        End If
                    End If
                    ' rsN is closed here on every path, including those that never read from it.
                    rsN.Close()
                    Sk.Append("</SCADENZA>")
                End While
            End If
            ' rsC is closed only after the loop over deadline types has finished.
            rsC.Close()

            Sk.Append("</SCADENZEFISSE>")

            Sk.Append("<ABBONAMENTI>")

            ' Only memberships with Scaduta = 0 are read, newest end date first. Every one of them
            ' is listed, not just the first.
            sSQL = "SELECT Gestione_Iscrizioni.Descrizione, Gestione_Iscrizioni.Data_Fine," &
                " Gestione_Iscrizioni.Data_Inizio, Gestione_Iscrizioni.Codice_Iscrizione," &
                " Anagrafica_Abbonamenti.Gest_Sosp_Web " &
                " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " &
                " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Scaduta=0 " &
                " ORDER BY Data_Fine DESC "

            ' rsC now reads the active memberships. Each row becomes one ABBONAMENTO with its
            ' suspension and activity details.
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            If rsC.HasRows Then

                ' Records that at least one active membership was found, which decides whether the
                ' expired fallback at 414 runs.
                ha_Abb = 1

                'Ciclo per ogni abbonamento
                While rsC.Read

                    DataInizio = UCase(Format(rsC("Data_Inizio"), "dd/MM/yyyy"))
                    ' Data holds the raw end date so a null can be caught before formatting.
                    Data = rsC("Data_Fine")
                    ' A null end date gives an empty DATAFINE element rather than a missing one.
                    If Not Nullo_Vuoto(Data) Then
                        DataFine = Format(rsC("Data_Fine"), "dd/MM/yyyy")
                    Else
                        DataFine = Nothing
                    End If

                    Sk.Append("<ABBONAMENTO>")
                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione")) & "]]></DESC>")
                    Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                    Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                    ' ISCRIZIONE carries the enrolment code, the key that identifies a membership
                    ' in this document.
                    Sk.Append("<ISCRIZIONE>" + rsC("Codice_Iscrizione") + "</ISCRIZIONE>")
                    ' Memberships write 0 in IDAGGIUNTA and IDPACCHETTO. The INTEGRAZIONE elements
                    ' use the same set of children but leave ISCRIZIONE empty and fill IDPACCHETTO
                    ' or IDAGGIUNTA, so the caller can tell which key names the item.
                    Sk.Append("<IDAGGIUNTA>0</IDAGGIUNTA>")
                    Sk.Append("<IDPACCHETTO>0</IDPACCHETTO>")

                    ' GESTSOSP tells the client whether this membership type allows suspensions to
                    ' be handled from the web.
                    If rsC("Gest_Sosp_Web") <> 0 Then
                        Sk.Append("<GESTSOSP>1</GESTSOSP>")
                    Else
                        Sk.Append("<GESTSOSP>0</GESTSOSP>")
                    End If

                    ' A suspension is current when it started on or before today and either has no
                    ' end or ends today or later. With no ORDER BY, overlapping current
                    ' suspensions can return any one of them.
                    sSQL = "SELECT TOP 1 Data_Inizio_Sospensione, Data_Fine_Sospensione " &
                        " FROM Gestione_Sospensioni " &
                        " WHERE Codice_Iscrizione='" & rsC("Codice_Iscrizione") & "' AND Data_Inizio_Sospensione<=" & Data_SqlQ(DataOggi) & " AND (Data_Fine_Sospensione Is Null OR Data_Fine_Sospensione>=" & Data_SqlQ(DataOggi) & ")"
                    ' Suspensions of a membership are matched through its Codice_Iscrizione.
                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                    If rsS.HasRows Then
                        While rsS.Read
                            DataInizioS = UCase(Format(rsS("Data_Inizio_Sospensione"), "dd/MM/yyyy"))
                            Data = rsS("Data_Fine_Sospensione")
                            If Not Nullo_Vuoto(Data) Then
                                DataFineS = Format(rsS("Data_Fine_Sospensione"), "dd/MM/yyyy")
                            Else
                                DataFineS = Nothing
                            End If
                            ' A current suspension fills both dates. An open-ended one leaves
                            ' DATAFINESOSP empty, and with no current suspension both elements are
                            ' empty.
                            Sk.Append("<DATAINIZIOSOSP>" & DataInizioS & "</DATAINIZIOSOSP>")
                            Sk.Append("<DATAFINESOSP>" & DataFineS & "</DATAFINESOSP>")

                            Exit While
                        End While
                    Else
                        Sk.Append("<DATAINIZIOSOSP></DATAINIZIOSOSP>")
                        Sk.Append("<DATAFINESOSP></DATAFINESOSP>")
                    End If
                    ' rsS is closed so the same variable can read the activities of this
                    ' membership.
                    rsS.Close()

                    'Leggo le attività incluse nell'abbonamento
                    sSQL = "SELECT Iscrizioni_Strutture.ID, Iscrizioni_Strutture.Tipologia, Iscrizioni_Strutture.Codice_Struttura, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Sedute, Iscrizioni_Strutture.SeduteFatte " &
                                            " FROM Iscrizioni_Strutture " &
                                            " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) & " AND Iscrizioni_Strutture.Codice_Iscrizione='" & rsC("Codice_Iscrizione") & "' " &
                                            " UNION SELECT 0 AS ID, Abbonamenti_Strutture_Attivita.Tipologia, Abbonamenti_Strutture_Attivita.Codice AS Codice_Struttura, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Data_Inizio, 0 AS Sedute, 0 AS SeduteFatte " &
                                            " FROM Iscrizioni_Strutture INNER JOIN Abbonamenti_Strutture_Attivita ON Iscrizioni_Strutture.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                                            " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) & " AND Iscrizioni_Strutture.Codice_Iscrizione='" & rsC("Codice_Iscrizione") & "' AND (Abbonamenti_Strutture_Attivita.Codice_Struttura Is Null OR Abbonamenti_Strutture_Attivita.Codice_Struttura='') " &
                                            " UNION SELECT 0 AS ID, Abbonamenti_Strutture_Attivita.Tipologia, Abbonamenti_Strutture_Attivita.Codice AS Codice_Struttura, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Sedute, Iscrizioni_Strutture.SeduteFatte " &
                                            " FROM Iscrizioni_Strutture INNER JOIN Abbonamenti_Strutture_Attivita ON Iscrizioni_Strutture.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento AND Iscrizioni_Strutture.Codice_Struttura_Sost=Abbonamenti_Strutture_Attivita.Codice_Struttura " &
                                            " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) & " AND Iscrizioni_Strutture.Codice_Iscrizione='" & rsC("Codice_Iscrizione") & "'"
                    ' The three parts are the enrolment's own activity rows, the membership type's
                    ' activities that have no Codice_Struttura, and the catalogue activity matched
                    ' through Codice_Struttura_Sost. The last two carry ID 0, so they never get
                    ' schedules at 374. The middle part forces zero sessions, so its SEDUTE stays
                    ' empty.
                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                    ' One ATTIVITA is written for each row of the three-part activity query.
                    If rsS.HasRows Then
                        While rsS.Read()
                            DataInizio = UCase(Format(rsS("Data_Inizio"), "dd/MM/yyyy"))
                            Data = rsS("Data_Fine")
                            If Not Nullo_Vuoto(Data) Then
                                DataFine = Format(rsS("Data_Fine"), "dd/MM/yyyy")
                            Else
                                DataFine = Nothing
                            End If
                            ' Sedute is cleared for each row so the previous activity's count is
                            ' not repeated.
                            Sedute = Nothing
                            ' Remaining sessions are shown only when a session count exists. A
                            ' Sedute of 0 leaves SEDUTE empty. The difference is not clamped: 10
                            ' booked and 3 done gives 7, while 10 booked and 12 done gives -2.
                            If rsS("Sedute") > 0 Then
                                Data = rsS("Sedute") - rsS("SeduteFatte")
                                Sedute = BW_CStr(Data)
                            End If

                            ' If the lookup finds no row, or Tipologia is outside 1 to 3,
                            ' Descrizione and ApertoPrenot keep the values of the previous
                            ' activity in the method. Services (type 3) always set ApertoPrenot to
                            ' 1, so they never list schedules.
                            Select Case rsS("Tipologia")
                                Case 1
                                    sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                        " FROM Anagrafica_Strutture " &
                                        " WHERE Codice_Struttura=" & CChrQ(rsS("Codice_Struttura"))
                                    ' Facility rows (type 1) take their description and
                                    ' APrenotazione from Anagrafica_Strutture.
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read
                                            Descrizione = rsN("Descrizione")
                                            ApertoPrenot = rsN("APrenotazione")

                                            Exit While
                                        End While
                                    End If
                                    rsN.Close()
                                Case 2
                                    sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                        " FROM Anagrafica_Corsi " &
                                        " WHERE Codice_Corso=" & CChrQ(rsS("Codice_Struttura"))
                                    ' Course rows (type 2) read the same two columns from
                                    ' Anagrafica_Corsi.
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read
                                            Descrizione = rsN("Descrizione")
                                            ApertoPrenot = rsN("APrenotazione")

                                            Exit While
                                        End While
                                    End If
                                    rsN.Close()
                                Case 3
                                    ApertoPrenot = 1
                                    ' Services need no booking flag from the table, so one
                                    ' DLookUpQ for the description is enough.
                                    Descrizione = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsS("Codice_Struttura")))
                            End Select

                            Sk.Append("<ATTIVITA>")
                            Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                            Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                            Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                            ' BW_CStr turns Sedute into text for SEDUTE.
                            Sk.Append("<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>")

                            ' Schedules are read only for rows that carry a real enrolment ID and
                            ' whose facility or course has APrenotazione equal to 0.
                            If rsS("ID") > 0 Then
                                'LEGGO GLI ORARI DELLE STRUTTURE DEL PACCHETTO/INTEGRAZIONE
                                If ApertoPrenot = 0 Then
                                    ' Attendance rows are tied to this activity through
                                    ' ID_Iscrizione, the Iscrizioni_Strutture ID. The add-on
                                    ' sections run the same query with ID_Aggiunta instead.
                                    sSQL = "SELECT wCab_Settimana.GiornoSet, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre " &
                                        " FROM Clienti_Frequenze_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Frequenze_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID" &
                                        " INNER JOIN wCab_Settimana ON Orario_Istruttori_Corsi.GiornoSettimana=wCab_Settimana.ID " &
                                        " WHERE Orario_Istruttori_Corsi.Codice_Corso=" & CChrQ(rsS("Codice_Struttura")) & " AND Clienti_Frequenze_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Clienti_Frequenze_Corsi.ID_Iscrizione=" & rsS("ID") & " AND Clienti_Frequenze_Corsi.InUso<>0 AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.Data_Reg<=" & Data_SqlQ(DataOggi) & " ORDER BY wCab_Settimana.ID, Orario_Istruttori_Corsi.DaOre"
                                    ' The schedule query keeps only attendance rows in use,
                                    ' enrolled and registered on or before today. Rows are sorted
                                    ' by weekday ID and then start time, so each day's slots come
                                    ' out in order.
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read()
                                            Sk.Append("<ORARIO>")
                                            ' GiornoSet is the weekday label from wCab_Settimana
                                            ' and becomes the slot's DESC.
                                            Sk.Append("<DESC><![CDATA[" + rsN("GiornoSet") + "]]></DESC>")
                                            ' Start and end times are cut to hours and minutes,
                                            ' e.g. 18:30.
                                            Sk.Append("<ORAINIZIO>" & Format(rsN("DaOre"), "HH:mm") & "</ORAINIZIO>")
                                            Sk.Append("<ORAFINE>" & Format(rsN("AOre"), "HH:mm") & "</ORAFINE>")
                                            Sk.Append("</ORARIO>")
                                        End While
                                    End If
                                    rsN.Close()
                                End If

                            End If

                            Sk.Append("</ATTIVITA>")
                        End While
                    End If
                    ' rsS is closed before the next membership row reopens it.
                    rsS.Close()

                    ' Each ABBONAMENTO is closed only after all its activities and schedules have
                    ' been written.
                    Sk.Append("</ABBONAMENTO>")

                End While

            End If
            rsC.Close()

            ' This block runs only when the active-membership query returned no rows at all.
            If ha_Abb = 0 Then
                ' Non c'è abbonamento attivo
                sSQL = "SELECT TOP 1 Descrizione, Data_Scadenza AS Data_Fine, Data_Inizio, Codice_Iscrizione " &
                    " FROM Gestione_Iscrizioni " &
                    " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Scaduta<>0 " &
                    " ORDER BY Data_Scadenza DESC"
                ' With no active membership, only the most recent expired one is shown, because of
                ' TOP 1 and Exit While. Its end date comes from Data_Scadenza. It never offers
                ' suspension handling.
                rsC = GetReaderFromSQL(sSQL, Nothing, 30)
                If rsC.HasRows Then
                    While rsC.Read
                        ' The expired branch formats the dates the same way as the active one,
                        ' with null end dates giving an empty element.
                        DataInizio = Format(rsC("Data_Inizio"), "dd/MM/yyyy")
                        Data = rsC("Data_Fine")
                        If Not Nullo_Vuoto(Data) Then
                            DataFine = Format(rsC("Data_Fine"), "dd/MM/yyyy")
                        Else
                            DataFine = Nothing
                        End If

                        Sk.Append("<ABBONAMENTO>")
                        Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione")) & "]]></DESC>")
                        Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                        Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                        Sk.Append("<ISCRIZIONE>" + rsC("Codice_Iscrizione") + "</ISCRIZIONE>")
                        Sk.Append("<IDAGGIUNTA>0</IDAGGIUNTA>")
                        Sk.Append("<IDPACCHETTO>0</IDPACCHETTO>")
                        Sk.Append("<GESTSOSP>0</GESTSOSP>")
                        Sk.Append("<DATAINIZIOSOSP></DATAINIZIOSOSP>")
                        Sk.Append("<DATAFINESOSP></DATAFINESOSP>")

                        'Leggo le attività incluse nell'abbonamento
                        sSQL = "SELECT Iscrizioni_Strutture.Tipologia, Iscrizioni_Strutture.Codice_Struttura, Iscrizioni_Strutture.Data_Scadenza AS Data_Fine, Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Sedute, Iscrizioni_Strutture.SeduteFatte " &
                                        " FROM Iscrizioni_Strutture " &
                                        " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) & " AND Iscrizioni_Strutture.Codice_Iscrizione='" & rsC("Codice_Iscrizione") & "'"
                        ' Expired activities select no ID, so no schedules are listed for them.
                        rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                        ' Each activity of the expired enrolment gets an ATTIVITA holding only its
                        ' dates and remaining sessions.
                        If rsS.HasRows Then
                            While rsS.Read()
                                DataInizio = Format(rsS("Data_Inizio"), "dd/MM/yyyy")
                                Data = rsS("Data_Fine")
                                If Not Nullo_Vuoto(Data) Then
                                    DataFine = Format(rsS("Data_Fine"), "dd/MM/yyyy")
                                Else
                                    DataFine = Nothing
                                End If
                                Sedute = Nothing
                                If rsS("Sedute") > 0 Then
                                    Data = rsS("Sedute") - rsS("SeduteFatte")
                                    Sedute = BW_CStr(Data)
                                End If

                                ' One DLookUpQ per row gives the description. No booking flag is
                                ' read, since schedules are never listed for expired activities.
                                Select Case rsS("Tipologia")
                                    Case 1
                                        Descrizione = DLookUpQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(rsS("Codice_Struttura")))
                                    Case 2
                                        Descrizione = DLookUpQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(rsS("Codice_Struttura")))
                                    Case 3
                                        Descrizione = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsS("Codice_Struttura")))
                                End Select

                                Sk.Append("<ATTIVITA>")
                                Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                                Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                                Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                                Sk.Append("<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>")
                                Sk.Append("</ATTIVITA>")
                            End While
                        End If
                        rsS.Close()

                        Sk.Append("</ABBONAMENTO>")
                        Exit While
                    End While
                End If
                ' rsC is closed inside this block because it was only opened when the fallback
                ' ran.
                rsC.Close()
            End If

            ' The memberships end here, and the add-ons follow in their own INTEGRAZIONI element.
            Sk.Append("</ABBONAMENTI>")
            ' ha_Abb is reset so that from here on it tracks add-ons only. The expired add-on
            ' fallback at 937 depends on this alone.
            ha_Abb = 0

            Sk.Append("<INTEGRAZIONI>")
            'Leggo le integrazioni del cliente
            sSQL = "SELECT Anagrafica_Pacchetti.Descrizione, Gestione_Aggiunte.Data_Fine," &
                " Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.ID_Pacchetto," &
                " Anagrafica_Pacchetti.Gest_Sosp_Web " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Scaduta=0 " &
                " ORDER BY Gestione_Aggiunte.Data_Fine DESC"
            ' Add-ons linked to a single package, active only, newest end date first. One
            ' INTEGRAZIONE is emitted per add-on row returned.
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            ' An active single-package add-on raises ha_Abb, which skips the expired add-on
            ' fallback.
            If rsC.HasRows Then
                ha_Abb = 1

                'Ciclo per ogni integrazione con pacchetto
                While rsC.Read

                    DataInizio = Format(rsC("Data_Inizio"), "dd/MM/yyyy")
                    Data = rsC("Data_Fine")
                    If Not Nullo_Vuoto(Data) Then
                        DataFine = Format(rsC("Data_Fine"), "dd/MM/yyyy")
                    Else
                        DataFine = Nothing
                    End If

                    Sk.Append("<INTEGRAZIONE>")
                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione")) & "]]></DESC>")
                    Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                    Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                    Sk.Append("<ISCRIZIONE></ISCRIZIONE>")
                    Sk.Append("<IDAGGIUNTA>0</IDAGGIUNTA>")
                    ' IDPACCHETTO identifies the package, while ISCRIZIONE stays empty and
                    ' IDAGGIUNTA stays 0.
                    Sk.Append("<IDPACCHETTO>" & BW_CStr(rsC("ID_Pacchetto")) & "</IDPACCHETTO>")

                    ' GESTSOSP follows the package's Gest_Sosp_Web setting, as it does for
                    ' memberships.
                    If rsC("Gest_Sosp_Web") <> 0 Then
                        Sk.Append("<GESTSOSP>1</GESTSOSP>")
                    Else
                        Sk.Append("<GESTSOSP>0</GESTSOSP>")
                    End If

                    ' Package suspensions are matched through ID_Pacchetto, the same key written
                    ' to IDPACCHETTO.
                    sSQL = "SELECT TOP 1 Data_Inizio_Sospensione, Data_Fine_Sospensione " &
                        " FROM Gestione_Sospensioni " &
                        " WHERE ID_Pacchetto=" & rsC("ID_Pacchetto") & " AND Data_Inizio_Sospensione<=" & Data_SqlQ(DataOggi) & " AND (Data_Fine_Sospensione Is Null OR Data_Fine_Sospensione>=" & Data_SqlQ(DataOggi) & ")"
                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                    If rsS.HasRows Then
                        While rsS.Read
                            DataInizioS = Format(rsS("Data_Inizio_Sospensione"), "dd/MM/yyyy")
                            Data = rsS("Data_Fine_Sospensione")
                            If Not Nullo_Vuoto(Data) Then
                                DataFineS = Format(rsS("Data_Fine_Sospensione"), "dd/MM/yyyy")
                            Else
                                DataFineS = Nothing
                            End If
                            Sk.Append("<DATAINIZIOSOSP>" & DataInizioS & "</DATAINIZIOSOSP>")
                            Sk.Append("<DATAFINESOSP>" & DataFineS & "</DATAFINESOSP>")
                            Exit While
                        End While
                    Else
                        Sk.Append("<DATAINIZIOSOSP></DATAINIZIOSOSP>")
                        Sk.Append("<DATAFINESOSP></DATAFINESOSP>")
                    End If
                    rsS.Close()

                    'Leggo le attività incluse nella integrazione
                    sSQL = "SELECT Gestione_Aggiunte.ID, Gestione_Aggiunte.Tipologia, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.SeduteFatte " &
                                            " FROM Gestione_Aggiunte " &
                                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.ID_Pacchetto=" & rsC("ID_Pacchetto") &
                                            " UNION SELECT 0 AS ID, Abbonamenti_Strutture_Attivita.Tipologia, Abbonamenti_Strutture_Attivita.Codice AS Codice_Struttura, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Data_Inizio, 0 AS Sedute, 0 AS SeduteFatte " &
                                            " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.ID_Pacchetto=" & rsC("ID_Pacchetto") &
                                            " AND (Abbonamenti_Strutture_Attivita.Codice_Struttura Is Null OR Abbonamenti_Strutture_Attivita.Codice_Struttura='') " &
                                            " UNION SELECT Gestione_Aggiunte.ID, Abbonamenti_Strutture_Attivita.Tipologia, Abbonamenti_Strutture_Attivita.Codice AS Codice_Struttura, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.SeduteFatte " &
                                            " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento AND Gestione_Aggiunte.Codice_Struttura_Sost=Abbonamenti_Strutture_Attivita.Codice_Struttura " &
                                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.ID_Pacchetto=" & rsC("ID_Pacchetto")
                    ' Same three-part shape as the membership activities. Here the substituted
                    ' activity keeps Gestione_Aggiunte.ID instead of 0, so its course schedules
                    ' are listed too.
                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                    ' One ATTIVITA is written for each row of the three-part add-on query.
                    If rsS.HasRows Then
                        While rsS.Read()
                            DataInizio = Format(rsS("Data_Inizio"), "dd/MM/yyyy")
                            Data = rsS("Data_Fine")
                            If Not Nullo_Vuoto(Data) Then
                                DataFine = Format(rsS("Data_Fine"), "dd/MM/yyyy")
                            Else
                                DataFine = Nothing
                            End If
                            Sedute = Nothing
                            ' The remaining-session rule is the same as for memberships, e.g. 8
                            ' booked and 8 done gives 0.
                            If rsS("Sedute") > 0 Then
                                Data = rsS("Sedute") - rsS("SeduteFatte")
                                Sedute = BW_CStr(Data)
                            End If

                            ' The description and booking-flag lookups repeat the membership
                            ' section, including keeping earlier values when a lookup finds
                            ' nothing.
                            Select Case rsS("Tipologia")
                                Case 1
                                    sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                        " FROM Anagrafica_Strutture " &
                                        " WHERE Codice_Struttura=" & CChrQ(rsS("Codice_Struttura"))
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read
                                            Descrizione = rsN("Descrizione")
                                            ApertoPrenot = rsN("APrenotazione")

                                            Exit While
                                        End While
                                    End If
                                    rsN.Close()
                                Case 2
                                    sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                        " FROM Anagrafica_Corsi " &
                                        " WHERE Codice_Corso=" & CChrQ(rsS("Codice_Struttura"))
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read
                                            Descrizione = rsN("Descrizione")
                                            ApertoPrenot = rsN("APrenotazione")

                                            Exit While
                                        End While
                                    End If
                                    rsN.Close()
                                Case 3
                                    ApertoPrenot = 1
                                    Descrizione = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsS("Codice_Struttura")))
                            End Select

                            Sk.Append("<ATTIVITA>")
                            Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                            Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                            Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                            Sk.Append("<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>")

                            If rsS("ID") > 0 Then
                                'LEGGO GLI ORARI DELLE STRUTTURE DEL PACCHETTO/INTEGRAZIONE
                                If ApertoPrenot = 0 Then
                                    ' Here schedules are matched through ID_Aggiunta, the
                                    ' Gestione_Aggiunte ID of the activity row.
                                    sSQL = "SELECT wCab_Settimana.GiornoSet, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre " &
                                        " FROM Clienti_Frequenze_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Frequenze_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID" &
                                        " INNER JOIN wCab_Settimana ON Orario_Istruttori_Corsi.GiornoSettimana=wCab_Settimana.ID " &
                                        " WHERE Orario_Istruttori_Corsi.Codice_Corso=" & CChrQ(rsS("Codice_Struttura")) & " AND Clienti_Frequenze_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Clienti_Frequenze_Corsi.ID_Aggiunta=" & rsS("ID") & " AND Clienti_Frequenze_Corsi.InUso<>0 AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.Data_Reg<=" & Data_SqlQ(DataOggi) & " ORDER BY wCab_Settimana.ID, Orario_Istruttori_Corsi.DaOre"
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read()
                                            Sk.Append("<ORARIO>")
                                            Sk.Append("<DESC><![CDATA[" + rsN("GiornoSet") + "]]></DESC>")
                                            Sk.Append("<ORAINIZIO>" & Format(rsN("DaOre"), "HH:mm") & "</ORAINIZIO>")
                                            Sk.Append("<ORAFINE>" & Format(rsN("AOre"), "HH:mm") & "</ORAFINE>")
                                            Sk.Append("</ORARIO>")
                                        End While
                                    End If
                                    rsN.Close()
                                End If

                            End If

                            Sk.Append("</ATTIVITA>")
                        End While
                    End If
                    rsS.Close()

                    ' Each INTEGRAZIONE is closed after its suspension data and all its
                    ' activities.
                    Sk.Append("</INTEGRAZIONE>")

                End While
            End If
            ' Single packages are done, and rsC is reused next for group packages.
            rsC.Close()

            'Aggiungo anche le integrazioni di gruppo
            sSQL = "SELECT Anagrafica_Pacchetti_Multipli.Descrizione, MAX(Gestione_Aggiunte.Data_Fine) AS Data_Fine," &
                " MAX(Gestione_Aggiunte.Data_Inizio) AS Data_Inizio, Gestione_Aggiunte.ID_Pacchetto," &
                " Anagrafica_Pacchetti_Multipli.Gest_Sosp_Web " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Scaduta=0 " &
                " GROUP BY Anagrafica_Pacchetti_Multipli.Descrizione, Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti_Multipli.Gest_Sosp_Web " &
                " ORDER BY MAX(Gestione_Aggiunte.Data_Fine) DESC"
            ' Group packages are folded into one INTEGRAZIONE per ID_Pacchetto, using the latest
            ' start and latest end across their rows.
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            ' Group packages also count as active add-ons for the fallback test.
            If rsC.HasRows Then
                ha_Abb = 1

                'Ciclo per ogni integrazione con pacchetto
                While rsC.Read

                    ' Data_Inizio here is already the MAX across the group's rows.
                    DataInizio = Format(rsC("Data_Inizio"), "dd/MM/yyyy")
                    Data = rsC("Data_Fine")
                    If Not Nullo_Vuoto(Data) Then
                        DataFine = Format(rsC("Data_Fine"), "dd/MM/yyyy")
                    Else
                        DataFine = Nothing
                    End If

                    Sk.Append("<INTEGRAZIONE>")
                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione")) & "]]></DESC>")
                    Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                    Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                    Sk.Append("<ISCRIZIONE></ISCRIZIONE>")
                    Sk.Append("<IDAGGIUNTA>0</IDAGGIUNTA>")
                    ' The group is addressed by its ID_Pacchetto, the grouping key of the query.
                    Sk.Append("<IDPACCHETTO>" & BW_CStr(rsC("ID_Pacchetto")) & "</IDPACCHETTO>")

                    If rsC("Gest_Sosp_Web") <> 0 Then
                        Sk.Append("<GESTSOSP>1</GESTSOSP>")
                    Else
                        Sk.Append("<GESTSOSP>0</GESTSOSP>")
                    End If

                    ' Suspensions of a group package are matched by ID_Pacchetto, as for single
                    ' packages.
                    sSQL = "SELECT TOP 1 Data_Inizio_Sospensione, Data_Fine_Sospensione " &
                        " FROM Gestione_Sospensioni " &
                        " WHERE ID_Pacchetto=" & rsC("ID_Pacchetto") & " AND Data_Inizio_Sospensione<=" & Data_SqlQ(DataOggi) & " AND (Data_Fine_Sospensione Is Null OR Data_Fine_Sospensione>=" & Data_SqlQ(DataOggi) & ")"
                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                    If rsS.HasRows Then
                        While rsS.Read
                            DataInizioS = Format(rsS("Data_Inizio_Sospensione"), "dd/MM/yyyy")
                            Data = rsS("Data_Fine_Sospensione")
                            If Not Nullo_Vuoto(Data) Then
                                DataFineS = Format(rsS("Data_Fine_Sospensione"), "dd/MM/yyyy")
                            Else
                                DataFineS = Nothing
                            End If
                            Sk.Append("<DATAINIZIOSOSP>" & DataInizioS & "</DATAINIZIOSOSP>")
                            Sk.Append("<DATAFINESOSP>" & DataFineS & "</DATAFINESOSP>")
                            Exit While
                        End While
                    Else
                        Sk.Append("<DATAINIZIOSOSP></DATAINIZIOSOSP>")
                        Sk.Append("<DATAFINESOSP></DATAFINESOSP>")
                    End If
                    rsS.Close()

                    'Leggo le attività incluse nella integrazione
                    sSQL = "SELECT Gestione_Aggiunte.ID, Gestione_Aggiunte.Tipologia, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.SeduteFatte " &
                                            " FROM Gestione_Aggiunte " &
                                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.ID_Pacchetto=" & rsC("ID_Pacchetto") &
                                            " UNION SELECT MIN(Gestione_Aggiunte.ID) AS ID, Abbonamenti_Strutture_Attivita.Tipologia, Abbonamenti_Strutture_Attivita.Codice AS Codice_Struttura," &
                                            " MAX(Gestione_Aggiunte.Data_Fine) AS Data_Fine, MIN(Gestione_Aggiunte.Data_Inizio) AS Data_Inizio, 0 AS Sedute, 0 AS SeduteFatte " &
                                            " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.ID_Pacchetto=" & rsC("ID_Pacchetto") &
                                            " GROUP BY Abbonamenti_Strutture_Attivita.Tipologia, Abbonamenti_Strutture_Attivita.Codice"
                    ' For group packages, the catalogue activities are grouped per type and code.
                    ' They take the earliest start, the latest end and MIN(ID). That ID is above
                    ' zero whenever the group has rows, so schedules are looked up against the
                    ' lowest add-on ID of the group. Sessions are forced to zero, so SEDUTE stays
                    ' empty for these rows.
                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                    ' One ATTIVITA is written for each own row or grouped catalogue activity of
                    ' this package.
                    If rsS.HasRows Then
                        While rsS.Read()
                            DataInizio = Format(rsS("Data_Inizio"), "dd/MM/yyyy")
                            Data = rsS("Data_Fine")
                            If Not Nullo_Vuoto(Data) Then
                                DataFine = Format(rsS("Data_Fine"), "dd/MM/yyyy")
                            Else
                                DataFine = Nothing
                            End If
                            Sedute = Nothing
                            ' The grouped catalogue rows carry 0 sessions, so this test skips
                            ' them.
                            If rsS("Sedute") > 0 Then
                                Data = rsS("Sedute") - rsS("SeduteFatte")
                                Sedute = BW_CStr(Data)
                            End If

                            ' The description and flag lookups are the same as in the
                            ' single-package section.
                            Select Case rsS("Tipologia")
                                Case 1
                                    sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                        " FROM Anagrafica_Strutture " &
                                        " WHERE Codice_Struttura=" & CChrQ(rsS("Codice_Struttura"))
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read
                                            Descrizione = rsN("Descrizione")
                                            ApertoPrenot = rsN("APrenotazione")

                                            Exit While
                                        End While
                                    End If
                                    rsN.Close()
                                Case 2
                                    sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                        " FROM Anagrafica_Corsi " &
                                        " WHERE Codice_Corso=" & CChrQ(rsS("Codice_Struttura"))
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read
                                            Descrizione = rsN("Descrizione")
                                            ApertoPrenot = rsN("APrenotazione")

                                            Exit While
                                        End While
                                    End If
                                    rsN.Close()
                                Case 3
                                    ApertoPrenot = 1
                                    Descrizione = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsS("Codice_Struttura")))
                            End Select

                            Sk.Append("<ATTIVITA>")
                            Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                            Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                            Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                            Sk.Append("<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>")

                            ' For grouped rows this ID is MIN(ID), so schedules are matched
                            ' against that add-on row.
                            If rsS("ID") > 0 Then
                                'LEGGO GLI ORARI DELLE STRUTTURE DEL PACCHETTO/INTEGRAZIONE
                                If ApertoPrenot = 0 Then
                                    sSQL = "SELECT wCab_Settimana.GiornoSet, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre " &
                                        " FROM Clienti_Frequenze_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Frequenze_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID" &
                                        " INNER JOIN wCab_Settimana ON Orario_Istruttori_Corsi.GiornoSettimana=wCab_Settimana.ID " &
                                        " WHERE Orario_Istruttori_Corsi.Codice_Corso=" & CChrQ(rsS("Codice_Struttura")) & " AND Clienti_Frequenze_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Clienti_Frequenze_Corsi.ID_Aggiunta=" & rsS("ID") & " AND Clienti_Frequenze_Corsi.InUso<>0 AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.Data_Reg<=" & Data_SqlQ(DataOggi) & " ORDER BY wCab_Settimana.ID, Orario_Istruttori_Corsi.DaOre"
                                    rsN = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If rsN.HasRows Then
                                        While rsN.Read()
                                            Sk.Append("<ORARIO>")
                                            Sk.Append("<DESC><![CDATA[" + rsN("GiornoSet") + "]]></DESC>")
                                            Sk.Append("<ORAINIZIO>" & Format(rsN("DaOre"), "HH:mm") & "</ORAINIZIO>")
                                            Sk.Append("<ORAFINE>" & Format(rsN("AOre"), "HH:mm") & "</ORAFINE>")
                                            Sk.Append("</ORARIO>")
                                        End While
                                    End If
                                    rsN.Close()
                                End If

                            End If

                            Sk.Append("</ATTIVITA>")
                        End While
                    End If
                    rsS.Close()

                    Sk.Append("</INTEGRAZIONE>")

                End While
            End If
            ' Group packages are done, and rsC is reused for standalone add-ons.
            rsC.Close()

            'Aggiungo anche le integrazioni senza pacchetto/abbinamenti
            sSQL = "SELECT Gestione_Aggiunte.ID, 'INTEGRAZIONE' AS Descrizione, Gestione_Aggiunte.Tipologia, Gestione_Aggiunte.Codice_Struttura," &
                " Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.SeduteFatte " &
                " FROM Gestione_Aggiunte " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Scaduta=0" &
                " AND (Gestione_Aggiunte.Codice_Pacchetto Is Null OR Gestione_Aggiunte.Codice_Pacchetto='') AND (Gestione_Aggiunte.Codice_PacchettoM Is Null OR Gestione_Aggiunte.Codice_PacchettoM='') " &
                " AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi=0) " &
                " ORDER BY Gestione_Aggiunte.Data_Fine DESC"
            ' Standalone add-ons have no package or group package. Rows with any Singola flag set
            ' are left out here. Unpaid ones of those appear under PAGAMENTI instead. Each row
            ' becomes its own INTEGRAZIONE holding a single ATTIVITA, and its ID goes out as
            ' IDAGGIUNTA.
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            ' Standalone add-ons also raise ha_Abb.
            If rsC.HasRows Then
                ha_Abb = 1

                'Ciclo per ogni integrazione senza pacchetto/abbinamenti
                While rsC.Read

                    DataInizio = Format(rsC("Data_Inizio"), "dd/MM/yyyy")
                    Data = rsC("Data_Fine")
                    If Not Nullo_Vuoto(Data) Then
                        DataFine = Format(rsC("Data_Fine"), "dd/MM/yyyy")
                    Else
                        DataFine = Nothing
                    End If

                    Sk.Append("<INTEGRAZIONE>")
                    ' The query supplies the fixed text INTEGRAZIONE as Descrizione, so the outer
                    ' DESC always reads that. The real activity name goes into the inner ATTIVITA
                    ' DESC.
                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione")) & "]]></DESC>")
                    Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                    Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                    Sk.Append("<ISCRIZIONE></ISCRIZIONE>")
                    ' IDAGGIUNTA carries this row's ID, the same key used for its suspensions and
                    ' schedules below.
                    Sk.Append("<IDAGGIUNTA>" & BW_CStr(rsC("ID")) & "</IDAGGIUNTA>")
                    Sk.Append("<IDPACCHETTO>0</IDPACCHETTO>")

                    ' Standalone add-ons always report suspension handling as available,
                    ' regardless of any catalogue setting.
                    Sk.Append("<GESTSOSP>1</GESTSOSP>")
                    ' Standalone add-ons are matched to suspensions by ID_Aggiunta. Packages use
                    ' ID_Pacchetto instead.
                    sSQL = "SELECT TOP 1 Data_Inizio_Sospensione, Data_Fine_Sospensione " &
                        " FROM Gestione_Sospensioni " &
                        " WHERE ID_Aggiunta=" & rsC("ID") & " AND Data_Inizio_Sospensione<=" & Data_SqlQ(DataOggi) & " AND (Data_Fine_Sospensione Is Null OR Data_Fine_Sospensione>=" & Data_SqlQ(DataOggi) & ")"
                    rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                    If rsS.HasRows Then
                        While rsS.Read
                            DataInizioS = Format(rsS("Data_Inizio_Sospensione"), "dd/MM/yyyy")
                            Data = rsS("Data_Fine_Sospensione")
                            If Not Nullo_Vuoto(Data) Then
                                DataFineS = Format(rsS("Data_Fine_Sospensione"), "dd/MM/yyyy")
                            Else
                                DataFineS = Nothing
                            End If
                            Sk.Append("<DATAINIZIOSOSP>" & DataInizioS & "</DATAINIZIOSOSP>")
                            Sk.Append("<DATAFINESOSP>" & DataFineS & "</DATAFINESOSP>")
                            Exit While
                        End While
                    Else
                        Sk.Append("<DATAINIZIOSOSP></DATAINIZIOSOSP>")
                        Sk.Append("<DATAFINESOSP></DATAFINESOSP>")
                    End If
                    rsS.Close()

                    Sedute = Nothing
                    ' The add-on row is itself the activity, so the session count is read from
                    ' rsC, not from a nested reader.
                    If rsC("Sedute") > 0 Then
                        Data = rsC("Sedute") - rsC("SeduteFatte")
                        Sedute = BW_CStr(Data)
                    End If

                    Select Case rsC("Tipologia")
                        Case 1
                            sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                " FROM Anagrafica_Strutture " &
                                " WHERE Codice_Struttura=" & CChrQ(rsC("Codice_Struttura"))
                            ' rsS, closed after the suspension query, is reused here for the
                            ' description lookup.
                            rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                            If rsS.HasRows Then
                                While rsS.Read
                                    Descrizione = rsS("Descrizione")
                                    ApertoPrenot = rsS("APrenotazione")

                                    Exit While
                                End While
                            End If
                            rsS.Close()
                        Case 2
                            sSQL = "SELECT TOP 1 Descrizione, APrenotazione " &
                                " FROM Anagrafica_Corsi " &
                                " WHERE Codice_Corso=" & CChrQ(rsC("Codice_Struttura"))
                            rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                            If rsS.HasRows Then
                                While rsS.Read
                                    Descrizione = rsS("Descrizione")
                                    ApertoPrenot = rsS("APrenotazione")

                                    Exit While
                                End While
                            End If
                            rsS.Close()
                        Case 3
                            ApertoPrenot = 1
                            Descrizione = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsC("Codice_Struttura")))
                    End Select

                    Sk.Append("<ATTIVITA>")
                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                    Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                    Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                    Sk.Append("<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>")

                    If rsC("ID") > 0 Then
                        'LEGGO GLI ORARI DELLE STRUTTURE DEL PACCHETTO/INTEGRAZIONE
                        If ApertoPrenot = 0 Then
                            ' The schedule query uses this add-on's own ID as ID_Aggiunta.
                            sSQL = "SELECT wCab_Settimana.GiornoSet, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre " &
                                " FROM Clienti_Frequenze_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Frequenze_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID" &
                                " INNER JOIN wCab_Settimana ON Orario_Istruttori_Corsi.GiornoSettimana=wCab_Settimana.ID " &
                                " WHERE Orario_Istruttori_Corsi.Codice_Corso=" & CChrQ(rsC("Codice_Struttura")) & " AND Clienti_Frequenze_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Clienti_Frequenze_Corsi.ID_Aggiunta=" & rsC("ID") & " AND Clienti_Frequenze_Corsi.InUso<>0 AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.Data_Reg<=" & Data_SqlQ(DataOggi) & " ORDER BY wCab_Settimana.ID, Orario_Istruttori_Corsi.DaOre"
                            rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                            If rsS.HasRows Then
                                While rsS.Read()
                                    Sk.Append("<ORARIO>")
                                    Sk.Append("<DESC><![CDATA[" + rsS("GiornoSet") + "]]></DESC>")
                                    Sk.Append("<ORAINIZIO>" & Format(rsS("DaOre"), "HH:mm") & "</ORAINIZIO>")
                                    Sk.Append("<ORAFINE>" & Format(rsS("AOre"), "HH:mm") & "</ORAFINE>")
                                    Sk.Append("</ORARIO>")
                                End While
                            End If
                            rsS.Close()
                        End If

                    End If

                    Sk.Append("</ATTIVITA>")
                    Sk.Append("</INTEGRAZIONE>")

                End While

            End If
            ' rsC is closed before the optional fallback reuses it.
            rsC.Close()

            'Aggiungo, se esistono, gli abbonamenti/integrazioni scaduti/e senza quelli attivi
            If ha_Abb = 0 Then

                ' Runs only when no active add-on of any kind was found. Five sources are merged:
                ' single packages, group packages, and standalone facility, course and service
                ' add-ons. Only the first row after sorting is emitted.
                sSQL = "SELECT Anagrafica_Pacchetti.Descrizione, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Scadenza AS Data_Fine, Gestione_Aggiunte.ID_Pacchetto " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Scaduta<>0 " &
                " UNION ALL SELECT Anagrafica_Pacchetti_Multipli.Descrizione, MAX(Gestione_Aggiunte.Data_Inizio) AS Data_Inizio," &
                " MAX(Gestione_Aggiunte.Data_Scadenza) AS Data_Fine, Gestione_Aggiunte.ID_Pacchetto " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Scaduta<>0 " &
                " GROUP BY Anagrafica_Pacchetti_Multipli.Descrizione, Gestione_Aggiunte.ID_Pacchetto " &
                " UNION ALL SELECT Anagrafica_Strutture.Descrizione, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Scadenza AS Data_Fine, 0 AS ID_Pacchetto " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Strutture ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Tipologia=1 AND Gestione_Aggiunte.Scaduta<>0" &
                " AND (Gestione_Aggiunte.Codice_Pacchetto Is Null OR Gestione_Aggiunte.Codice_Pacchetto='') AND (Gestione_Aggiunte.Codice_PacchettoM Is Null OR Gestione_Aggiunte.Codice_PacchettoM='') AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi=0) " &
                " UNION ALL SELECT Anagrafica_Corsi.Descrizione, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Scadenza AS Data_Fine, 0 AS ID_Pacchetto " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Tipologia=2 AND Gestione_Aggiunte.Scaduta<>0" &
                " AND (Gestione_Aggiunte.Codice_Pacchetto Is Null OR Gestione_Aggiunte.Codice_Pacchetto='') AND (Gestione_Aggiunte.Codice_PacchettoM Is Null OR Gestione_Aggiunte.Codice_PacchettoM='') AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi=0) " &
                " UNION ALL SELECT Anagrafica_Servizi.Descrizione, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Scadenza AS Data_Fine, 0 AS ID_Pacchetto " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Servizi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio " &
                " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Gestione_Aggiunte.Tipologia=3 AND Gestione_Aggiunte.Scaduta<>0" &
                " AND (Gestione_Aggiunte.Codice_Pacchetto Is Null OR Gestione_Aggiunte.Codice_Pacchetto='') AND (Gestione_Aggiunte.Codice_PacchettoM Is Null OR Gestione_Aggiunte.Codice_PacchettoM='') AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi=0) " &
                " ORDER BY Gestione_Aggiunte.Data_Scadenza DESC"
                ' ORDER BY Data_Scadenza DESC puts the most recently expired add-on first. Rows
                ' with equal dates from different sources come in no set order.
                rsC = GetReaderFromSQL(sSQL, Nothing, 30)
                If rsC.HasRows Then
                    While rsC.Read()
                        ' In every part of the query, Data_Fine is Data_Scadenza under an alias.
                        DataInizio = Format(rsC("Data_Inizio"), "dd/MM/yyyy")
                        Data = rsC("Data_Fine")
                        If Not Nullo_Vuoto(Data) Then
                            DataFine = Format(rsC("Data_Fine"), "dd/MM/yyyy")
                        Else
                            DataFine = Nothing
                        End If
                        Sk.Append("<INTEGRAZIONE>")
                        Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione")) & "]]></DESC>")
                        Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                        Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                        Sk.Append("<ISCRIZIONE></ISCRIZIONE>")
                        Sk.Append("<IDAGGIUNTA>0</IDAGGIUNTA>")
                        ' Single and group packages carry their ID_Pacchetto, while standalone
                        ' entries write 0.
                        Sk.Append("<IDPACCHETTO>" & BW_CStr(rsC("ID_Pacchetto")) & "</IDPACCHETTO>")
                        ' Expired entries never offer suspension handling and carry no suspension
                        ' dates.
                        Sk.Append("<GESTSOSP>0</GESTSOSP>")
                        Sk.Append("<DATAINIZIOSOSP></DATAINIZIOSOSP>")
                        Sk.Append("<DATAFINESOSP></DATAFINESOSP>")

                        ' Standalone entries carry ID_Pacchetto 0 from the query, so only packages
                        ' list their activities.
                        If rsC("ID_Pacchetto") > 0 Then
                            'Leggo le attività incluse nell'integrazione
                            sSQL = "SELECT Gestione_Aggiunte.Tipologia, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Scadenza AS Data_Fine, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.SeduteFatte " &
                                            " FROM Gestione_Aggiunte " &
                                            " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.ID_Pacchetto=" & rsC("ID_Pacchetto")
                            ' The package's add-on rows are read with Data_Scadenza as the end
                            ' date and without an ID, so no schedules are listed for them.
                            rsS = GetReaderFromSQL(sSQL, Nothing, 30)
                            If rsS.HasRows Then
                                While rsS.Read()
                                    DataInizio = Format(rsS("Data_Inizio"), "dd/MM/yyyy")
                                    Data = rsS("Data_Fine")
                                    If Not Nullo_Vuoto(Data) Then
                                        DataFine = Format(rsS("Data_Fine"), "dd/MM/yyyy")
                                    Else
                                        DataFine = Nothing
                                    End If
                                    Sedute = Nothing
                                    If rsS("Sedute") > 0 Then
                                        Data = rsS("Sedute") - rsS("SeduteFatte")
                                        Sedute = BW_CStr(Data)
                                    End If

                                    Select Case rsS("Tipologia")
                                        Case 1
                                            Descrizione = DLookUpQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(rsS("Codice_Struttura")))
                                        Case 2
                                            Descrizione = DLookUpQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(rsS("Codice_Struttura")))
                                        Case 3
                                            Descrizione = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsS("Codice_Struttura")))
                                    End Select

                                    Sk.Append("<ATTIVITA>")
                                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                                    Sk.Append("<DATAINIZIO>" & DataInizio & "</DATAINIZIO>")
                                    Sk.Append("<DATAFINE>" & DataFine & "</DATAFINE>")
                                    Sk.Append("<SEDUTE>" & BW_CStr(Sedute) & "</SEDUTE>")
                                    Sk.Append("</ATTIVITA>")
                                End While
                            End If
                            rsS.Close()
                        End If

                        Sk.Append("</INTEGRAZIONE>")
                        Exit While

                    End While

                End If
                rsC.Close()

            End If

            ' INTEGRAZIONI is closed whether or not the fallback ran.
            Sk.Append("</INTEGRAZIONI>")

            'LEGGO I PAGAMENTI IN SOSPESO
            Sk.Append("<PAGAMENTI>")
            'Leggo i pagamenti "in sospeso" del cliente
            sSQL = "SELECT 8 AS Tipologia, Null AS Codice_Struttura, Scadenza_Pagamento AS DataP, dbo.Des_Vendita(Cd_Transazione) AS DesVendita," &
                " Costo_Pagamento AS Importo, 0 AS Sconto " &
                " FROM Gestione_Pagamenti " &
                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Pagato=0 AND Inesigibile=0 " &
                " UNION SELECT Tipologia, Codice_Struttura, Data_Inizio AS DataP, Null AS DesVendita," &
                " Costo_Aggiunta AS Importo, Sconto " &
                " FROM Gestione_Aggiunte " &
                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Fatto=0 AND Pagato=0" &
                " AND (Singola+Singola_Corsi+Singola_Servizi>0) " &
                " UNION SELECT 4 AS Tipologia, Null AS Codice_Struttura, Data_Inizio AS DataP, Descrizione AS DesVendita," &
                " Costo_Iscrizione AS Importo, Sconto " &
                " FROM Gestione_Iscrizioni " &
                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Fatto=0 " &
                " UNION SELECT 0 AS Tipologia, Null AS Codice_Struttura, Gestione_Aggiunte.Data_Inizio AS DataP, Anagrafica_Pacchetti.Descrizione AS DesVendita," &
                " Gestione_Aggiunte.Costo_Aggiunta AS Importo, Gestione_Aggiunte.Sconto " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " &
                " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Fatto=0 AND Gestione_Aggiunte.Pagato=0 " &
                " UNION SELECT 0 AS Tipologia, Null AS Codice_Struttura, MIN(Gestione_Aggiunte.Data_Inizio) AS DataP, Anagrafica_Pacchetti_Multipli.Descrizione AS DesVendita," &
                " SUM(Gestione_Aggiunte.Costo_Aggiunta) AS Importo, Gestione_Aggiunte.Sconto " &
                " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " &
                " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Fatto=0 AND Gestione_Aggiunte.Pagato=0 " &
                " GROUP BY Gestione_Aggiunte.Codice_PacchettoM, Anagrafica_Pacchetti_Multipli.Descrizione, Gestione_Aggiunte.Sconto " &
                " UNION SELECT 5 AS Tipologia, Null AS Codice_Struttura, Gestione_Bar.Data_Acquisto AS DataP, Anagrafica_Articoli.Descrizione AS DesVendita," &
                " Gestione_Bar.Totale AS Importo, Gestione_Bar.Sconto " &
                " FROM Gestione_Bar INNER JOIN Anagrafica_Articoli ON Gestione_Bar.Codice_Articolo=Anagrafica_Articoli.Codice_Articolo " &
                " WHERE Gestione_Bar.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Bar.Fatto=0 AND Gestione_Bar.Pagato=0 " &
                " UNION SELECT 9 AS Tipologia, Null AS Codice_Struttura, Gestione_MoneyCard_Ricarica.Data_Ricarica AS DataP, Tabella_MoneyCard.Descrizi AS DesVendita," &
                " Gestione_MoneyCard_Ricarica.Importo, Gestione_MoneyCard_Ricarica.Sconto " &
                " FROM Gestione_MoneyCard_Ricarica INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard" &
                " INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " &
                " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_MoneyCard_Ricarica.Fatto=0 " &
                " ORDER BY DataP"
            ' Unpaid items come from seven sources, told apart by the Tipologia column. These are
            ' 8 for open instalments, the row's own Tipologia for single bookings, 4 for
            ' enrolments, 0 for single and group packages, 5 for bar purchases and 9 for money
            ' card top-ups. Group packages are summed per Codice_PacchettoM and Sconto, so rows of
            ' one group with different discounts give separate lines. Plain UNION drops rows that
            ' match in every column, so two items with the same date, text, amount and discount
            ' are listed once. The list runs oldest DataP first.
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            ' One PAGAMENTO is written for each unpaid row, oldest first.
            If rsC.HasRows Then
                While rsC.Read()
                    ' DataP is the payment due date for instalments, the start date for add-ons
                    ' and enrolments, the purchase date for bar items and the top-up date for
                    ' money cards.
                    DataInizio = Format(rsC("DataP"), "dd/MM/yyyy")
                    ' Sconto is a percentage taken off Importo before Conversione_Euro_Dett is
                    ' applied. An Importo of 50 with Sconto 10 gives 50 - (50 / 100 * 10) = 45. A
                    ' Sconto of 0 leaves the amount as it is, and 100 brings it to zero.
                    Importo = Conversione_Euro_Dett(rsC("Importo") - ((rsC("Importo") / 100) * rsC("Sconto")))
                    ' Tipologia 0, 4, 5, 8 and 9 already carry their text in DesVendita. Types 1
                    ' to 3 are single bookings, described by looking up the facility, course or
                    ' service. Any other Tipologia leaves Descrizione as set by the previous row.
                    Select Case rsC("Tipologia")
                        Case 0, 4, 5, 8, 9
                            ' For open instalments, DesVendita comes from the database function
                            ' dbo.Des_Vendita applied to Cd_Transazione. Single bookings have a
                            ' null DesVendita and are described below instead.
                            Descrizione = rsC("DesVendita")
                        Case 1
                            ' Single bookings read PRENOTAZIONE followed by the facility, course
                            ' or service name.
                            Descrizione = "PRENOTAZIONE " & DLookUpQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(rsC("Codice_Struttura")))
                        Case 2
                            Descrizione = "PRENOTAZIONE " & DLookUpQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(rsC("Codice_Struttura")))
                        Case 3
                            Descrizione = "PRENOTAZIONE " & DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsC("Codice_Struttura")))
                    End Select

                    Sk.Append("<PAGAMENTO>")
                    Sk.Append("<DATA>" & DataInizio & "</DATA>")
                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                    ' Format uses the current culture's separators, so the same amount can read
                    ' 1.234,50 or 1,234.50 depending on the server settings.
                    Sk.Append("<IMPORTO>" & Format(Importo, "#,##0.00") & "</IMPORTO>")
                    Sk.Append("</PAGAMENTO>")
                End While
            End If
            ' PAGAMENTI is closed even when no unpaid item was found.
            rsC.Close()
            Sk.Append("</PAGAMENTI>")

            'Money Card
            Sk.Append("<MONEYCARD>")

            ' The DExistsQ result chooses between the two money card queries. The branch below
            ' returns at most one card, labelled with a fixed text. The other branch lists every
            ' valid card with its type's description.
            If DExistsQ("*", "Tabella_MoneyCard", "(1=1)") = 0 Then
                'Solo un tipo MC
                sSQL = "SELECT Cd_MoneyCard, (Importo-Importo_Usato+Importo_Omaggio) AS Residuo " &
                    " FROM Gestione_MoneyCard " &
                    " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND (Data_Fine Is Null Or Data_Fine>=" & Data_SqlQ(DataOggi) & ") AND (Importo+Importo_Omaggio-Importo_Usato>0)"
                ' This branch has no Data_Inizio check, and Exit While keeps only the first card
                ' with a positive balance.
                rsC = GetReaderFromSQL(sSQL, Nothing, 30)
                If rsC.HasRows Then
                    While rsC.Read()
                        ' Cards in this branch have no type description, so the fixed label MONEY
                        ' CARD is used.
                        Descrizione = "MONEY CARD"
                        ' The balance is paid plus bonus minus used: 100 paid, 10 bonus and 35
                        ' used gives 75.
                        Residuo = Format(rsC("Residuo"), "#,##0.00")
                        Sk.Append("<MC>")
                        Sk.Append("<IDMC>" & BW_CStr(rsC("Cd_MoneyCard")) & "</IDMC>")
                        Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                        ' Residuo is already text with two decimals when it goes into RESIDUO.
                        Sk.Append("<RESIDUO>" & BW_CStr(Residuo) & "</RESIDUO>")
                        Sk.Append("</MC>")
                        Exit While
                    End While
                End If
                rsC.Close()
            Else
                'Più tipi MC
                sSQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard, Tabella_MoneyCard.Descrizi," &
                    " CONVERT(decimal(28,10),(Gestione_MoneyCard.Importo + Gestione_MoneyCard.Importo_Omaggio - Gestione_MoneyCard.Importo_Usato)) AS Residuo " &
                    " FROM Gestione_MoneyCard INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC = Tabella_MoneyCard.ID_TipoMC " &
                    " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND (Gestione_MoneyCard.Data_Fine Is Null OR Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(DataOggi) & ") AND Gestione_MoneyCard.Data_Inizio<=" & Data_SqlQ(DataOggi) & " AND (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato>0) " &
                    " ORDER BY Tabella_MoneyCard.Descrizi"
                ' Cards must have started, must not have ended before today, and must have a
                ' positive balance. They are listed by type description.
                rsC = GetReaderFromSQL(sSQL, Nothing, 30)
                If rsC.HasRows Then
                    While rsC.Read()
                        ' Each card is described by its type's Descrizi.
                        Descrizione = rsC("Descrizi")
                        Residuo = Format(rsC("Residuo"), "#,##0.00")
                        Sk.Append("<MC>")
                        Sk.Append("<IDMC>" & BW_CStr(rsC("Cd_MoneyCard")) & "</IDMC>")
                        Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>")
                        Sk.Append("<RESIDUO>" & BW_CStr(Residuo) & "</RESIDUO>")
                        Sk.Append("</MC>")
                    End While
                End If
                rsC.Close()
            End If

            ' MONEYCARD is closed even when neither branch found a card.
            Sk.Append("</MONEYCARD>")

            'Livelli natatori
            Sk.Append("<LIVELLINAT>")
            ' Every swimming level ever recorded is listed, newest first, not just the current
            ' one.
            sSQL = "SELECT Clienti_Livelli_Natatori.ID, Clienti_Livelli_Natatori.Data_Reg, Anagrafica_Livelli_Natatori.Descrizione, Clienti_Livelli_Natatori.[Note] " &
                " FROM Clienti_Livelli_Natatori INNER JOIN Anagrafica_Livelli_Natatori ON Clienti_Livelli_Natatori.Cd_LivNatatorio=Anagrafica_Livelli_Natatori.Cd_LivNatatorio " &
                " WHERE Clienti_Livelli_Natatori.Codice_Cliente=" & CChrQ(Cliente) &
                " ORDER BY Clienti_Livelli_Natatori.Data_Reg DESC"
            rsC = GetReaderFromSQL(sSQL, Nothing, 30)
            If rsC.HasRows Then
                While rsC.Read()
                    ' Data_Reg is the date the level was recorded and is written as DATA.
                    DataInizio = Format(rsC("Data_Reg"), "dd/MM/yyyy")
                    Sk.Append("<LIVELLO>")
                    ' IDLIV is the record's own ID, so the same level recorded twice still gives
                    ' two distinct entries.
                    Sk.Append("<IDLIV>" & BW_CStr(rsC("ID")) & "</IDLIV>")
                    Sk.Append("<DATA>" & DataInizio & "</DATA>")
                    Sk.Append("<DESC><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione")) & "]]></DESC>")
                    ' The notes go into CDATA, so free text needs no escaping.
                    Sk.Append("<NOTES><![CDATA[" & StringaZeroSeNullo(rsC("Note")) & "]]></NOTES>")
                    Sk.Append("</LIVELLO>")

                End While
            End If
            rsC.Close()
            Sk.Append("</LIVELLINAT>")

        Catch ex As Exception
            ' Any failure stops the profile at the point reached. Elements opened so far are left
            ' unclosed ahead of ESITO, so when ESITO is 0 only ESITO and ERRMSG should be read.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            ' GetErrorLog builds the log text from the exception.
            WriteLog(GetErrorLog(ex))
        Finally
            Sk.Append("<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>")
            Sk.Append("<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>")
            Sk.Append("</CLIENTE>")
            ' The return value is set in Finally, so the method returns the built string on both
            ' paths.
            Scheda_Cliente = Sk.ToString

            rsC = Nothing
            rsN = Nothing
            rsS = Nothing

            ' The shared connection is closed on every call. The next call reopens it at the top
            ' of the method.
            If cnGlob.State = Data.ConnectionState.Open Then
                ' The connection is closed only if it is open, so a failed open at the top does
                ' not cause a second error here.
                cnGlob.Close()
            End If
        End Try

    End Function

End Class
