' Builds an XML string for one staff code and one day: for op "1" the person's agenda activities
' under AGENDA, and for op "2" the work plans starting or ending that day and the day's deadlines
' under TRAINER. Control runs through a single function. It opens the shared connection cnGlob if
' needed, assembles SQL text and reads rows through GetReaderFromSQL, appending elements to its
' own return value one row at a time. Agenda rows may trigger per-row lookups for structure and
' client names, or a Giorno_Festivo check that can drop the row. The shared fields TuttoOK and
' MsgErrore carry the outcome into the ESITO and ERRMSG elements written in Finally, after which
' cnGlob is closed.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.Script.Services
Imports WcfAldelix2022.modCommonFun

Imports System.Data.SqlClient
Imports System.Net.Mail
Imports MailKit.Net.Smtp
Imports MimeKit
Imports Microsoft.VisualBasic.FileIO

Imports WcfAldelix2022.clsWebClass


Partial Public Class clsWebClass

    ''' <summary>
    ''' op picks the output: "1" for the agenda, "2" for plans and deadlines; any other value writes
    ''' no tags at all, so the function returns Nothing. In op 1, the first two characters of
    ''' Addetto pick the agenda family. DataAttivita must be accepted by CDate. IDAgenda must be
    ''' accepted by CLng; a value above zero narrows the agenda to that single agenda ID, and zero
    ''' or less keeps the whole day.
    ''' </summary>
    Function Elenco_Attivita_Addetto(ByRef op As String, ByRef Addetto As String, ByRef DataAttivita As String, ByRef IDAgenda As String) As String
        ' rs1 walks each main query; rs2 is reused for every per-row lookup and is closed each
        ' time before it is assigned again.
        Dim rs1, rs2 As SqlDataReader
        ' In op 1 this holds the registry table name; op 2 reuses it for a formatted end date.
        Dim tb As String
        Dim sSQL As String
        ' Holds the row's Tipologia, which decides both the holiday check and where the structure
        ' is looked up; with Option Strict off it is compared late-bound against 2 and 3.
        Dim FasciaAttivita As Object

        ' Tipo starts as the agenda type code chosen from the prefix and is then overwritten per
        ' row with the Tipo column. NomeTab1 is the code column that the agenda and registry
        ' tables share, and NomeTab2 is the agenda table.
        Dim Tipo As String
        Dim NomeTab1 As String
        Dim NomeTab2 As String

        Dim IDAg As String
        ' IDPivot and IDProv together decide which of the three row layouts the loop writes.
        Dim IDPivot As Object
        Dim IDProv As Object
        Dim IDCli As Object
        Dim Descrizione As Object
        Dim DataFormattata As Object
        Dim OraI As String
        Dim OraF As String
        ' Formatted start or deadline date for the op 2 sections.
        Dim Ggw As String
        Dim Festivo As Object

        ' A value of 1 marks the current row as falling on a holiday, so nothing is written for
        ' it.
        Dim IsFestivo As Object

        ' Used only to name this function in the log line written by the Catch.
        Dim Nome_Function As String = "Elenco_Attivita_Addetto"


        ' The opening tags are written before this Try and the closing tags in Finally, so every
        ' exit path returns a closed root with ESITO and ERRMSG. From there on the result only
        ' grows, so nothing else may close the root.
        Select Case op
            Case "1"
                Elenco_Attivita_Addetto = "<AGENDA>"
            Case "2"
                Elenco_Attivita_Addetto = "<TRAINER>"
        End Select
        Try
            ' cnGlob is shared. It is opened only when it is not already open, and Finally closes
            ' it, so the next call reopens it here.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = StrConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are not local, so they are reset here to keep an earlier
            ' call's failure out of this result; TuttoOK 1 with an empty message means success.
            MsgErrore = vbNullString
            TuttoOK = 1

            Select Case op
                Case "1"
                    ' Each two-character prefix selects a Tipo code, a code column, an agenda
                    ' table and a registry table. For example, a code starting with "IS" gives
                    ' Tipo "2", Codice_Istruttore, Agenda_Istruttore and Anagrafica_Istruttori.
                    ' With a prefix matching none of the six cases, all four variables stay
                    ' Nothing.
                    Select Case Left(Addetto, 2)
                        Case "CO"
                            Tipo = "1"
                            NomeTab1 = "Codice_Consulente"
                            NomeTab2 = "Agenda_Consulente"
                            tb = "Anagrafica_Consulenti"
                        Case "IS"
                            Tipo = "2"
                            NomeTab1 = "Codice_Istruttore"
                            NomeTab2 = "Agenda_Istruttore"
                            tb = "Anagrafica_Istruttori"
                        Case "ME"
                            Tipo = "3"
                            NomeTab1 = "Codice_Medico"
                            NomeTab2 = "Agenda_Medico"
                            tb = "Anagrafica_Medici"
                        Case "FI"
                            Tipo = "4"
                            NomeTab1 = "Codice_Fisioterapista"
                            NomeTab2 = "Agenda_Fisioterapista"
                            tb = "Anagrafica_Fisioterapisti"
                        Case "ET"
                            Tipo = "5"
                            NomeTab1 = "Codice_Estetista"
                            NomeTab2 = "Agenda_Estetista"
                            tb = "Anagrafica_Estetisti"
                        ' For ST, the code column is Cd_SubStruttura, so Addetto is compared with
                        ' a structure code and joined to Anagrafica_Strutture.
                        Case "ST"
                            Tipo = "6"
                            NomeTab1 = "Cd_SubStruttura"
                            NomeTab2 = "Agenda_Struttura"
                            tb = "Anagrafica_Strutture"
                    End Select

                    ' A code with no row in Personale_Aree sees only its own agenda table. A code
                    ' with at least one area gets the UNION branch below, which also pulls
                    ' activities whose Codice2 belongs to one of its areas.
                    If DCountQ("*", "Personale_Aree", "Codice_Personale=" & CChrQ(Addetto), 0) = 0 Then
                        ' Reads the day's rows of this code from the chosen agenda table, leaving
                        ' out rows flagged Sostituto, and joins the registry table for the display
                        ' name "Cognome Nome". The column list and order match the UNION branch,
                        ' so one reading loop serves both.
                        sSQL = "SELECT " & CChrQ(Tipo) _
                               & " AS Tipo, " & NomeTab2 & ".ID, " & NomeTab2 & ".Codice2, " & NomeTab2 & ".Descrizione, " & NomeTab2 & ".DaOre, " & NomeTab2 & ".AOre, " & NomeTab2 _
                               & ".IDProv, " & NomeTab2 & ".ID_PivotPrenotazione, " & NomeTab2 & ".Tipologia, " & tb & ".Cognome+' '+" & tb _
                               & ".Nome AS Addetto  FROM " & NomeTab2 & " INNER JOIN " & tb & " ON " & NomeTab2 & "." & NomeTab1 & "=" _
                               & tb & "." & NomeTab1 & " WHERE " & NomeTab2 & ".Data_Appuntamento=" & Data_SqlQ(DataAttivita) & " AND " & NomeTab2 _
                               & "." & NomeTab1 & "=" & CChrQ(Addetto) & " AND " & NomeTab2 & ".Sostituto=0"
                        ' CLng throws on a non-numeric IDAgenda, which sends control to the Catch;
                        ' zero or a negative value adds no filter.
                        If CLng(IDAgenda) > 0 Then
                            sSQL = sSQL & " AND " & NomeTab2 & ".ID=" & CLng(IDAgenda)
                        End If
                        ' Activities come out by start time, then by the person's surname.
                        sSQL = sSQL & " ORDER BY " & NomeTab2 & ".DaOre, " & tb & ".Cognome"
                    Else
                        ' Each SELECT in this UNION reads one agenda family with the same ten
                        ' columns in the same order and a literal Tipo. It takes rows that belong
                        ' to this code directly, or whose Codice2 is among the Attivita that
                        ' Q_Attivita_Aree lists for the code's areas in Personale_Aree.
                        sSQL = "SELECT '2' AS Tipo, Agenda_Istruttore.ID, Agenda_Istruttore.Codice2, Agenda_Istruttore.Descrizione, " _
                               & "Agenda_Istruttore.DaOre, Agenda_Istruttore.AOre, Agenda_Istruttore.IDProv, " _
                               & "Agenda_Istruttore.ID_PivotPrenotazione, Agenda_Istruttore.Tipologia, " _
                               & "Anagrafica_Istruttori.Cognome+' '+Anagrafica_Istruttori.Nome AS Addetto  FROM Agenda_Istruttore " _
                               & "INNER JOIN Anagrafica_Istruttori ON Agenda_Istruttore.Codice_Istruttore=" _
                               & "Anagrafica_Istruttori.Codice_Istruttore  WHERE Agenda_Istruttore.Sostituto=0 AND " _
                               & "Agenda_Istruttore.Data_Appuntamento=" & Data_SqlQ(DataAttivita) & " AND (Agenda_Istruttore.Codice_Istruttore=" & CChrQ(Addetto) _
                               & " OR Agenda_Istruttore.Codice2 In " _
                               & " (SELECT Q_Attivita_Aree.Attivita " _
                               & " FROM Q_Attivita_Aree" _
                               & " INNER JOIN Personale_Aree ON Q_Attivita_Aree.Codice_Area=Personale_Aree.Codice_Area " _
                               & " WHERE Personale_Aree.Codice_Personale=" & CChrQ(Addetto) & "))"

                        ' The ID filter is attached only to the SELECT whose literal Tipo equals
                        ' the prefix's Tipo, so the other SELECTs of the UNION keep all their
                        ' rows. VB's And evaluates both sides, so CLng(IDAgenda) runs even when
                        ' the Tipo differs.
                        If Tipo = "2" And CLng(IDAgenda) > 0 Then
                            sSQL = sSQL & " AND Agenda_Istruttore.ID=" & CLng(IDAgenda)
                        End If
                        ' Same shape as the instructor SELECT, for Agenda_Fisioterapista with
                        ' literal Tipo "4".
                        sSQL = sSQL _
                               & " UNION SELECT '4' AS Tipo, Agenda_Fisioterapista.ID, Agenda_Fisioterapista.Codice2, Agenda_Fisioterapista.Descrizione, " _
                               & "Agenda_Fisioterapista.DaOre, Agenda_Fisioterapista.AOre, Agenda_Fisioterapista.IDProv, " _
                               & "Agenda_Fisioterapista.ID_PivotPrenotazione, Agenda_Fisioterapista.Tipologia, " _
                               & "Anagrafica_Fisioterapisti.Cognome+' '+Anagrafica_Fisioterapisti.Nome AS Addetto  FROM Agenda_Fisioterapista " _
                               & "INNER JOIN Anagrafica_Fisioterapisti ON Agenda_Fisioterapista.Codice_Fisioterapista=" _
                               & "Anagrafica_Fisioterapisti.Codice_Fisioterapista  WHERE Agenda_Fisioterapista.Sostituto=0 AND " _
                               & "Agenda_Fisioterapista.Data_Appuntamento=" & Data_SqlQ(DataAttivita) & " AND (Agenda_Fisioterapista.Codice_Fisioterapista=" & CChrQ(Addetto) _
                               & " OR Agenda_Fisioterapista.Codice2 In " _
                               & " (SELECT Q_Attivita_Aree.Attivita " _
                               & " FROM Q_Attivita_Aree" _
                               & " INNER JOIN Personale_Aree ON Q_Attivita_Aree.Codice_Area=Personale_Aree.Codice_Area " _
                               & " WHERE Personale_Aree.Codice_Personale=" & CChrQ(Addetto) & "))"

                        If Tipo = "4" And CLng(IDAgenda) > 0 Then
                            sSQL = sSQL & " AND Agenda_Fisioterapista.ID=" & CLng(IDAgenda)
                        End If
                        ' Same shape for Agenda_Estetista with literal Tipo "5".
                        sSQL = sSQL _
                               & " UNION SELECT '5' AS Tipo, Agenda_Estetista.ID, Agenda_Estetista.Codice2, Agenda_Estetista.Descrizione, " _
                               & "Agenda_Estetista.DaOre, Agenda_Estetista.AOre, Agenda_Estetista.IDProv, " _
                               & "Agenda_Estetista.ID_PivotPrenotazione, Agenda_Estetista.Tipologia, " _
                               & "Anagrafica_Estetisti.Cognome+' '+Anagrafica_Estetisti.Nome AS Addetto  FROM Agenda_Estetista " _
                               & "INNER JOIN Anagrafica_Estetisti ON Agenda_Estetista.Codice_Estetista=" _
                               & "Anagrafica_Estetisti.Codice_Estetista  WHERE Agenda_Estetista.Sostituto=0 AND " _
                               & "Agenda_Estetista.Data_Appuntamento=" & Data_SqlQ(DataAttivita) & " AND (Agenda_Estetista.Codice_Estetista=" & CChrQ(Addetto) _
                               & " OR Agenda_Estetista.Codice2 In " _
                               & " (SELECT Q_Attivita_Aree.Attivita " _
                               & " FROM Q_Attivita_Aree" _
                               & " INNER JOIN Personale_Aree ON Q_Attivita_Aree.Codice_Area=Personale_Aree.Codice_Area " _
                               & " WHERE Personale_Aree.Codice_Personale=" & CChrQ(Addetto) & "))"

                        If Tipo = "5" And CLng(IDAgenda) > 0 Then
                            sSQL = sSQL & " AND Agenda_Estetista.ID=" & CLng(IDAgenda)
                        End If
                        ' Same shape for Agenda_Medico with literal Tipo "3".
                        sSQL = sSQL _
                               & " UNION SELECT '3' AS Tipo, Agenda_Medico.ID, Agenda_Medico.Codice2, Agenda_Medico.Descrizione, " _
                               & "Agenda_Medico.DaOre, Agenda_Medico.AOre, Agenda_Medico.IDProv, " _
                               & "Agenda_Medico.ID_PivotPrenotazione, Agenda_Medico.Tipologia, " _
                               & "Anagrafica_Medici.Cognome+' '+Anagrafica_Medici.Nome AS Addetto  FROM Agenda_Medico " _
                               & "INNER JOIN Anagrafica_Medici ON Agenda_Medico.Codice_Medico=" _
                               & "Anagrafica_Medici.Codice_Medico  WHERE Agenda_Medico.Sostituto=0 AND " _
                               & "Agenda_Medico.Data_Appuntamento=" & Data_SqlQ(DataAttivita) & " AND (Agenda_Medico.Codice_Medico=" & CChrQ(Addetto) _
                               & " OR Agenda_Medico.Codice2 In " _
                               & " (SELECT Q_Attivita_Aree.Attivita " _
                               & " FROM Q_Attivita_Aree" _
                               & " INNER JOIN Personale_Aree ON Q_Attivita_Aree.Codice_Area=Personale_Aree.Codice_Area " _
                               & " WHERE Personale_Aree.Codice_Personale=" & CChrQ(Addetto) & "))"

                        If Tipo = "3" And CLng(IDAgenda) > 0 Then
                            sSQL = sSQL & " AND Agenda_Medico.ID=" & CLng(IDAgenda)
                        End If
                        ' This SELECT returns a literal 0 as IDProv. A consultant row without a
                        ' positive ID_PivotPrenotazione therefore always takes the last layout in
                        ' the loop, with ENCANC 1.
                        sSQL = sSQL _
                               & " UNION SELECT '1' AS Tipo, Agenda_Consulente.ID, Agenda_Consulente.Codice2, Agenda_Consulente.Descrizione, " _
                               & "Agenda_Consulente.DaOre, Agenda_Consulente.AOre, 0 AS IDProv, " _
                               & "Agenda_Consulente.ID_PivotPrenotazione, Agenda_Consulente.Tipologia, " _
                               & "Anagrafica_Consulenti.Cognome+' '+Anagrafica_Consulenti.Nome AS Addetto  FROM Agenda_Consulente " _
                               & "INNER JOIN Anagrafica_Consulenti ON Agenda_Consulente.Codice_Consulente=" _
                               & "Anagrafica_Consulenti.Codice_Consulente  WHERE Agenda_Consulente.Sostituto=0 AND " _
                               & "Agenda_Consulente.Data_Appuntamento=" & Data_SqlQ(DataAttivita) & " AND (Agenda_Consulente.Codice_Consulente=" & CChrQ(Addetto) _
                               & " OR Agenda_Consulente.Codice2 In " _
                               & " (SELECT Q_Attivita_Aree.Attivita " _
                               & " FROM Q_Attivita_Aree" _
                               & " INNER JOIN Personale_Aree ON Q_Attivita_Aree.Codice_Area=Personale_Aree.Codice_Area " _
                               & " WHERE Personale_Aree.Codice_Personale=" & CChrQ(Addetto) & "))"

                        If Tipo = "1" And CLng(IDAgenda) > 0 Then
                            sSQL = sSQL & " AND Agenda_Consulente.ID=" & CLng(IDAgenda)
                        End If

                        ' The structure SELECT differs from the others. It filters on
                        ' Data_Prenotazione, has no registry join and so an empty Addetto, matches
                        ' only through the code's areas, and drops any Codice2 listed in
                        ' Attivita_Personale.
                        sSQL = sSQL _
                               & " UNION SELECT '6' AS Tipo, Agenda_Struttura.ID, Agenda_Struttura.Codice2, Agenda_Struttura.Descrizione, " _
                               & "Agenda_Struttura.DaOre, Agenda_Struttura.AOre, Agenda_Struttura.IDProv, Agenda_Struttura.ID_PivotPrenotazione, " _
                               & "Agenda_Struttura.Tipologia, '' AS Addetto  FROM Agenda_Struttura  WHERE Agenda_Struttura.Sostituto=0 AND " _
                               & "Agenda_Struttura.Data_Prenotazione=" & Data_SqlQ(DataAttivita) & " AND Agenda_Struttura.Codice2 In " _
                               & " (SELECT Q_Attivita_Aree.Attivita " _
                               & " FROM Q_Attivita_Aree" _
                               & " INNER JOIN Personale_Aree ON Q_Attivita_Aree.Codice_Area=Personale_Aree.Codice_Area " _
                               & " WHERE Personale_Aree.Codice_Personale=" & CChrQ(Addetto) & ") " _
                               & " AND Agenda_Struttura.Codice2 Not In " _
                               & " (SELECT Codice FROM Attivita_Personale)"
                        If Tipo = "6" And CLng(IDAgenda) > 0 Then
                            sSQL = sSQL & " AND Agenda_Struttura.ID=" & CLng(IDAgenda)
                        End If
                        ' In a UNION, ORDER BY applies to the combined result and refers to the
                        ' output column names DaOre and Addetto, not to table-qualified columns.
                        sSQL = sSQL & " ORDER BY DaOre, Addetto"
                    End If

                    rs1 = GetReaderFromSQL(sSQL, Nothing, 30)

                    ' With no rows, the root ends up holding only ESITO and ERRMSG.
                    If rs1.HasRows = True Then
                        Do While rs1.Read
                            ' The row's values are read into locals before anything is written,
                            ' because the follow-up queries below reuse rs2 while rs1 stays on
                            ' this row.
                            IDAg = BW_CStr(rs1("ID"))
                            ' Tipo now takes the literal from the SQL, so in the UNION case it
                            ' tells which agenda family this row came from.
                            Tipo = rs1("Tipo")
                            ' Codice2 is kept only to be passed to Giorno_Festivo.
                            IDCli = rs1("Codice2")
                            ' The date comes from the DataAttivita parameter, not from the row, so
                            ' every ATTIVITA of one call carries the same dd/MM/yyyy value.
                            DataFormattata = Format(CDate(DataAttivita), "dd/MM/yyyy")
                            ' Only hours and minutes of DaOre and AOre reach ORAINIZIO and
                            ' ORAFINE, because of the HH:mm format.
                            OraI = Format(rs1("DaOre"), "HH:mm")
                            OraF = Format(rs1("AOre"), "HH:mm")
                            IDPivot = rs1("ID_PivotPrenotazione")
                            IDProv = rs1("IDProv")
                            FasciaAttivita = rs1("Tipologia")
                            Descrizione = rs1("Descrizione")
                            ' Addetto is reused for the row's display name. The SQL text is
                            ' already built, so the query does not change, but because the
                            ' parameter is ByRef the caller's variable ends up holding the last
                            ' row's name.
                            Addetto = rs1("Addetto")

                            ' Three layouts follow. A positive ID_PivotPrenotazione gives a
                            ' booking, with its structure and client list. Otherwise, a positive
                            ' IDProv gives a row whose structure comes from Corsi_Strutture or
                            ' Servizi_Strutture_Righe by Tipologia, and which may be skipped on a
                            ' holiday. Otherwise the row is written with empty STRUTTURA and
                            ' CLIENTI and ENCANC 1. For example, IDPivot 0, IDProv 15 and
                            ' Tipologia 3 take the second layout.
                            If IDPivot > 0 Then
                                ' The seven leading child elements are written in the same order
                                ' in all three layouts, so a reader can rely on their position.
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ATTIVITA>"

                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<TIPOAGENDA>" & Tipo & "</TIPOAGENDA>"
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<IDAGENDA>" & IDAg & "</IDAGENDA>"
                                ' Free text goes into CDATA sections, so characters such as < and
                                ' & in descriptions or names need no escaping.
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>"
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto + "<DATA>" + DataFormattata + "</DATA>"
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ORAINIZIO>" & OraI & "</ORAINIZIO>"
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ORAFINE>" & OraF & "</ORAFINE>"
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ADDETTO><![CDATA[" & StringaZeroSeNullo(Addetto) & "]]></ADDETTO>"

                                ' The booking's structure is found through the Agenda_Struttura
                                ' rows that share this ID_PivotPrenotazione.
                                sSQL = "SELECT Anagrafica_SubStrutture.Descrizione " _
                                       & " FROM Agenda_Struttura" _
                                       & " INNER JOIN Anagrafica_SubStrutture ON Agenda_Struttura.Cd_SubStruttura=" _
                                       & "Anagrafica_SubStrutture.Cd_SubStruttura " _
                                       & " WHERE Agenda_Struttura.ID_PivotPrenotazione=" & Num_SqlQ(IDPivot)
                                rs2 = GetReaderFromSQL(sSQL, Nothing, 30)

                                If rs2.HasRows = True Then
                                    ' Exit Do keeps only the first structure found, so a booking
                                    ' carries at most one filled STRUTTURA.
                                    Do While rs2.Read
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<STRUTTURA>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(rs2("Descrizione")) & "]]></DESC>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</STRUTTURA>"
                                        Exit Do
                                    Loop
                                Else
                                    ' With no matching structure, an empty STRUTTURA is still
                                    ' written, so the element is always present for bookings.
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<STRUTTURA></STRUTTURA>"
                                End If
                                ' Closed before rs2 is reassigned to the client query.
                                rs2.Close()

                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<CLIENTI>"

                                ' Every client booked on the same ID_PivotPrenotazione becomes one
                                ' CLIENTE; with no bookings, CLIENTI stays empty.
                                sSQL = "SELECT Anagrafica_Clienti.Cognome + ' ' + Anagrafica_Clienti.Nome AS Cliente " _
                                       & "FROM Booking_Clienti " _
                                       & "INNER JOIN Anagrafica_Clienti ON Booking_Clienti.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " _
                                       & " WHERE Booking_Clienti.ID_PivotPrenotazione=" & Num_SqlQ(IDPivot)
                                rs2 = GetReaderFromSQL(sSQL, Nothing, 30)

                                If rs2.HasRows = True Then
                                    Do While rs2.Read
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<CLIENTE>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<NOME><![CDATA[" & StringaZeroSeNullo(rs2("Cliente")) & "]]></NOME>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</CLIENTE>"
                                    Loop
                                End If
                                rs2.Close()

                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</CLIENTI>"

                                ' Booking rows and the second layout write ENCANC 0; only the
                                ' third layout writes 1.
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ENCANC>0</ENCANC>"
                                Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</ATTIVITA>"

                            Else
                                ' Reached only when IDPivot is not above zero; IDProv then decides
                                ' between the second and third layouts.
                                If IDProv > 0 Then
                                    ' IsFestivo is declared outside the loop, so it is reset to 0
                                    ' for every row and set by the holiday check only for
                                    ' Tipologia 2 and 3.
                                    IsFestivo = 0
                                    Select Case FasciaAttivita
                                        Case 2
                                            ' For Tipologia 2, Giorno_Festivo gets IDProv as its
                                            ' fifth argument with 0 as the sixth. For Tipologia 3
                                            ' the two are swapped, so the callee can tell the two
                                            ' kinds apart by position.
                                            Festivo = Giorno_Festivo(1, DataFormattata, IDCli, OraI, IDProv, 0)
                                            If Festivo Then
                                                IsFestivo = 1
                                            Else
                                                IsFestivo = 0
                                            End If
                                        Case 3
                                            Festivo = Giorno_Festivo(1, DataFormattata, IDCli, OraI, 0, IDProv)
                                            If Festivo Then
                                                IsFestivo = 1
                                            Else
                                                IsFestivo = 0
                                            End If
                                    End Select
                                    ' A row found to be a holiday is left out entirely: no
                                    ' ATTIVITA element is written for it.
                                    If IsFestivo = 0 Then
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ATTIVITA>"

                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<TIPOAGENDA>" & Tipo & "</TIPOAGENDA>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<IDAGENDA>" & IDAg & "</IDAGENDA>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto + "<DATA>" + DataFormattata + "</DATA>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ORAINIZIO>" & OraI & "</ORAINIZIO>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ORAFINE>" & OraF & "</ORAFINE>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ADDETTO><![CDATA[" & StringaZeroSeNullo(Addetto) & "]]></ADDETTO>"

                                        ' The structure comes from Corsi_Strutture for Tipologia 2
                                        ' and from Servizi_Strutture_Righe for Tipologia 3, keyed
                                        ' by IDProv. For any other Tipologia no STRUTTURA element
                                        ' is written at all.
                                        Select Case FasciaAttivita
                                            Case 2
                                                sSQL = "SELECT Anagrafica_SubStrutture.Descrizione " _
                                                       & " FROM Corsi_Strutture" _
                                                       & " INNER JOIN Anagrafica_SubStrutture ON Corsi_Strutture.Cd_SubStruttura=" _
                                                       & "Anagrafica_SubStrutture.Cd_SubStruttura " _
                                                       & " WHERE Corsi_Strutture.ID_Corso=" & Num_SqlQ(IDProv)
                                                rs2 = GetReaderFromSQL(sSQL, Nothing, 30)

                                                If rs2.HasRows = True Then
                                                    Do While rs2.Read
                                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<STRUTTURA>"
                                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(rs2("Descrizione")) & "]]></DESC>"
                                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</STRUTTURA>"
                                                        ' As for bookings, only the first structure row is
                                                        ' used.
                                                        Exit Do
                                                    Loop
                                                Else
                                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<STRUTTURA></STRUTTURA>"
                                                End If
                                                rs2.Close()
                                            Case 3
                                                sSQL = "SELECT Anagrafica_SubStrutture.Descrizione " _
                                                       & " FROM Servizi_Strutture_Righe" _
                                                       & " INNER JOIN Anagrafica_SubStrutture ON Servizi_Strutture_Righe.Cd_SubStruttura=" _
                                                       & "Anagrafica_SubStrutture.Cd_SubStruttura " _
                                                       & " WHERE Servizi_Strutture_Righe.ID_Servizio=" & Num_SqlQ(IDProv)
                                                rs2 = GetReaderFromSQL(sSQL, Nothing, 30)

                                                If rs2.HasRows = True Then
                                                    Do While rs2.Read
                                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<STRUTTURA>"
                                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(rs2("Descrizione")) & "]]></DESC>"
                                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</STRUTTURA>"
                                                        ' Only the first structure row is used here as well.
                                                        Exit Do
                                                    Loop
                                                Else
                                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<STRUTTURA></STRUTTURA>"
                                                End If
                                                rs2.Close()
                                        End Select
                                        ' These rows have no client lookup, so CLIENTI is always
                                        ' empty.
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<CLIENTI></CLIENTI>"

                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ENCANC>0</ENCANC>"
                                        Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</ATTIVITA>"
                                    End If
                                Else
                                    ' Third layout: neither a positive pivot nor a positive
                                    ' IDProv, so no lookups run and only the row's own fields are
                                    ' written.
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ATTIVITA>"

                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<TIPOAGENDA>" & Tipo & "</TIPOAGENDA>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<IDAGENDA>" & IDAg & "</IDAGENDA>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto + "<DATA>" + DataFormattata + "</DATA>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ORAINIZIO>" & OraI & "</ORAINIZIO>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ORAFINE>" & OraF & "</ORAFINE>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ADDETTO><![CDATA[" & StringaZeroSeNullo(Addetto) & "]]></ADDETTO>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<STRUTTURA></STRUTTURA>"

                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<CLIENTI></CLIENTI>"

                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ENCANC>1</ENCANC>"
                                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</ATTIVITA>"
                                End If
                            End If
                        Loop
                    End If
                    ' Closed only after all per-row lookups, since the loop kept reading from it
                    ' between them.
                    rs1.Close()
                Case "2"
                    ' op 2 writes three sections in fixed order: INIZIOPIANI, FINEPIANI and
                    ' SCADENZE. Each is a list of ATTIVITA with DESC, DATAINIZIO, DATAFINE and
                    ' CLIENTE.
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<INIZIOPIANI>"

                    ' Work plans assigned to this Codice_Istruttore whose Data_Inizio is the
                    ' requested day. A plan that starts and ends on that day appears in both this
                    ' section and FINEPIANI.
                    sSQL = " SELECT WO_Piani_Lavoro.Descrizione, WO_Piani_Lavoro.Data_Inizio, WO_Piani_Lavoro.Data_Fine," _
                           & " Anagrafica_Clienti.Cognome + ' ' + Anagrafica_Clienti.Nome AS Cliente " _
                           & " FROM WO_Piani_Lavoro" _
                           & " INNER JOIN Anagrafica_Clienti ON WO_Piani_Lavoro.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " _
                           & " WHERE WO_Piani_Lavoro.Data_Inizio=" & Data_SqlQ(DataAttivita) _
                           & " AND WO_Piani_Lavoro.Codice_Istruttore=" & CChrQ(Addetto)
                    rs1 = GetReaderFromSQL(sSQL, Nothing, 30)

                    If rs1.HasRows = True Then
                        Do While rs1.Read
                            Ggw = Format(rs1("Data_Inizio"), "dd/MM/yyyy")
                            ' Both dates are shown as dd/MM/yyyy whichever section the plan
                            ' appears in.
                            tb = Format(rs1("Data_Fine"), "dd/MM/yyyy")

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ATTIVITA>"

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(rs1("Descrizione")) & "]]></DESC>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DATAINIZIO>" & Ggw & "</DATAINIZIO>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DATAFINE>" & tb & "</DATAFINE>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<CLIENTE><![CDATA[" & StringaZeroSeNullo(rs1("Cliente")) & "]]></CLIENTE>"

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</ATTIVITA>"
                        Loop
                    End If
                    ' Closed before rs1 is reassigned to the plans-ending query.
                    rs1.Close()

                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</INIZIOPIANI>"
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<FINEPIANI>"

                    ' The same columns and join as above, but matched on Data_Fine, so a plan
                    ' shows up here on its last day.
                    sSQL = " SELECT WO_Piani_Lavoro.Descrizione, WO_Piani_Lavoro.Data_Inizio, WO_Piani_Lavoro.Data_Fine," _
                           & " Anagrafica_Clienti.Cognome + ' ' + Anagrafica_Clienti.Nome AS Cliente " _
                           & " FROM WO_Piani_Lavoro" _
                           & " INNER JOIN Anagrafica_Clienti ON WO_Piani_Lavoro.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " _
                           & " WHERE WO_Piani_Lavoro.Data_Fine=" & Data_SqlQ(DataAttivita) _
                           & " AND WO_Piani_Lavoro.Codice_Istruttore=" & CChrQ(Addetto)
                    rs1 = GetReaderFromSQL(sSQL, Nothing, 30)

                    If rs1.HasRows = True Then
                        Do While rs1.Read
                            Ggw = Format(rs1("Data_Inizio"), "dd/MM/yyyy")
                            tb = Format(rs1("Data_Fine"), "dd/MM/yyyy")

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ATTIVITA>"

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(rs1("Descrizione")) & "]]></DESC>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DATAINIZIO>" & Ggw & "</DATAINIZIO>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DATAFINE>" & tb & "</DATAFINE>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<CLIENTE><![CDATA[" & StringaZeroSeNullo(rs1("Cliente")) & "]]></CLIENTE>"

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</ATTIVITA>"
                        Loop
                    End If
                    ' Closed before rs1 is reassigned to the deadlines query.
                    rs1.Close()

                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</FINEPIANI>"
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<SCADENZE>"

                    ' Deadlines are matched on Codice_Personale rather than Codice_Istruttore, and
                    ' on the single Data_Scadenza.
                    sSQL = " SELECT WO_Scadenzario.Descrizione, WO_Scadenzario.Data_Scadenza," _
                           & " Anagrafica_Clienti.Cognome + ' ' + Anagrafica_Clienti.Nome AS Cliente " _
                           & " FROM WO_Scadenzario" _
                           & " INNER JOIN Anagrafica_Clienti ON WO_Scadenzario.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " _
                           & " WHERE WO_Scadenzario.Data_Scadenza=" & Data_SqlQ(DataAttivita) _
                           & " AND WO_Scadenzario.Codice_Personale=" & CChrQ(Addetto)
                    rs1 = GetReaderFromSQL(sSQL, Nothing, 30)

                    If rs1.HasRows = True Then
                        Do While rs1.Read
                            ' A deadline has one date. It goes into DATAINIZIO and DATAFINE stays
                            ' empty, which keeps the same element set as the plan sections.
                            Ggw = Format(rs1("Data_Scadenza"), "dd/MM/yyyy")

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ATTIVITA>"

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DESC><![CDATA[" & StringaZeroSeNullo(rs1("Descrizione")) & "]]></DESC>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DATAINIZIO>" & Ggw & "</DATAINIZIO>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<DATAFINE></DATAFINE>"
                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<CLIENTE><![CDATA[" & StringaZeroSeNullo(rs1("Cliente")) & "]]></CLIENTE>"

                            Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</ATTIVITA>"
                        Loop
                    End If
                    ' Last reader of op 2; SCADENZE is closed right after.
                    rs1.Close()

                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</SCADENZE>"
            End Select
        Catch ex As Exception
            ' On any exception, the result keeps whatever was appended before it, so callers must
            ' check ESITO before trusting the content.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString

            Dim MsgErr As String

            ' The log line joins the function name, the VB error number and the exception message.
            MsgErr = "Funzione: " & Nome_Function _
                     & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(MsgErr)
        Finally
            ' Runs on success and on error alike, appending ESITO and ERRMSG and closing the root
            ' that was opened for the same op; for other op values nothing is added.
            Select Case op
                Case "1"
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
                    ' MsgErrore is empty on success and holds the exception message after a
                    ' failure.
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</AGENDA>"
                Case "2"
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
                    Elenco_Attivita_Addetto = Elenco_Attivita_Addetto & "</TRAINER>"
            End Select

            ' The readers are only released here; closing cnGlob below leaves it ready to be
            ' reopened at the top of the next call.
            rs1 = Nothing
            rs2 = Nothing
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
