' Builds a seven-day calendar as one XML-style string: one COLONNA per day starting at Data1, each
' listing the scheduled courses (Tipo 2) and services (Tipo 3) that are web-visible on that date
' and weekday, optionally filtered by centre. For each schedule row it runs further queries for
' the first linked sub-structure, the assigned staff code (possibly replaced through the agenda
' table), the staff name, a pool flag and a holiday check, then appends one LEZIONE element. It
' relies on class-level state: the shared cnGlob connection is opened if needed and closed in
' Finally, and TuttoOK and MsgErrore are reset on entry and written out as ESITO and ERRMSG. Any
' exception stops the day loop, and the string built up to that point is still returned with ESITO
' 0.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class clsWebClass

    ''' <summary>
    ''' Data1 is the first day of the seven columns and is parsed as a date by DateAdd and Weekday,
    ''' while Data2 only bounds the course/service validity overlap in the WHERE clauses. An
    ''' IDCentro that is empty or "0" disables the centre filter. The ByRef arguments are read but
    ''' never reassigned, and a string is returned on both the success and the error path.
    ''' </summary>
    Public Function Caricamento_Calendario_Live(ByRef Data1 As String, ByRef Data2 As String, ByRef IDCentro As String) As String

        Dim NomeFunzione As String = "Caricamento_Calendario_Live"

        ' ID_Sessione is a class-level field that is regenerated on every call and copied into
        ' infoRichiesta.
        ID_Sessione = Genera_Random()
        Dim infoRichiesta = ""

        infoRichiesta &= " ID_Sessione=" & ID_Sessione


        Dim RsElenco As SqlDataReader
        Dim RsStruttura As SqlDataReader

        Dim BufferOut As String

        ' The root tag is opened before the Try so that the Finally block can always close it,
        ' whatever happens inside.
        BufferOut = "<CALENDARIO>"
        Try

            ' The shared connection is reused if it is already open, otherwise it is given
            ' strConnection and opened; Finally closes it again at the end of every call.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            Dim adesso As String = Format(Today, "dd/MM/yyyy")
            Dim orario As String = Format(Now, "HH:mm")

            ' Resetting the shared status here keeps an error message left by an earlier call from
            ' appearing in this response.
            TuttoOK = 1
            MsgErrore = Nothing


            'definisco gg iniz e gg fine dei 7 responsi
            Dim Day_Start As Short
            Dim Day_End As Short
            ' With FirstDayOfWeek.Monday, Weekday numbers Monday as 1 through Sunday as 7, the
            ' same numbering compared against GiornoSettimana below.
            Day_Start = Weekday(Data1, FirstDayOfWeek.Monday)
            Day_End = Weekday(Data2, FirstDayOfWeek.Monday)
            'imposto una colonna per ciascuno dei 7 giorni
            Dim giorno_in_esame As Object
            ' Exactly seven columns are produced regardless of Data2; if Data1 is a Wednesday, the
            ' columns run from that Wednesday through the following Tuesday.
            For giorno_in_esame = 0 To 6

                BufferOut = BufferOut & "<COLONNA>"

                Dim dataRif As String

                ' The shifted date is stored back as a string, so CDate and Data_SqlQ below parse
                ' it again using the current culture's date format.
                dataRif = (DateAdd("d", giorno_in_esame, Data1))

                Dim giorno_in_formato_colonna As String = Format(CDate(dataRif), "ddd dd")
                ' This dd/MM/yyyy form is the value written into the DATA tag of the column.
                Dim data_in_formato_colonna As String = Format(CDate(dataRif), "dd/MM/yyyy")

                ' IndiceGiorno selects the weekly schedule rows for this column; for a Friday it
                ' is 5, matching GiornoSettimana=5.
                Dim IndiceGiorno As Short = Weekday(dataRif, FirstDayOfWeek.Monday)

                BufferOut = BufferOut & "<DATA>" & data_in_formato_colonna & "</DATA>"

                ' Q1 is a UNION of four SELECTs: courses with a web group, courses with no group
                ' (reported as Cd_Gruppo '0', Gruppo 'GENERICO'), then the same pair for services.
                ' A schedule row qualifies when its DaData..AData interval contains this column's
                ' date and its activity's Data_Inizio..Data_Fine overlaps Data1..Data2. An
                ' activity in two groups comes back as two rows, because the differing Cd_Gruppo
                ' keeps DISTINCT from merging them.
                Dim Q1 As String

                '----------------------------------------------------
                '      SEZIONE IN CASO DI CORSI
                '----------------------------------------------------

                Q1 = "SELECT DISTINCT 2 AS Tipo, Anagrafica_Corsi.Codice_Corso AS Codice, Anagrafica_Corsi.Descrizione, " &
                         "Anagrafica_Corsi.APrenotazione, " &
                         "Anagrafica_Corsi.Vis_Addetto_Web, Orario_Istruttori_Corsi.ID, " &
                         "Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, Gruppi_Dettaglio_Web.Cd_Gruppo, Tabella_Gruppi_Web.Gruppo, " &
                         "Anagrafica_Corsi.Intensita, Anagrafica_Corsi.Tipo_Attivita, " &
                         "Orario_Istruttori_Corsi.Cd_LivNatatorio, Orario_Istruttori_Corsi.Cd_Fascia_Piscina  " &
                         "FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso " &
                         "INNER JOIN Corsi_Strutture ON Orario_Istruttori_Corsi.ID=Corsi_Strutture.ID_Corso " &
                         "INNER JOIN Gruppi_Dettaglio_Web ON Anagrafica_Corsi.Codice_Corso=Gruppi_Dettaglio_Web.Codice " &
                         "INNER JOIN Tabella_Gruppi_Web ON Gruppi_Dettaglio_Web.Cd_Gruppo=Tabella_Gruppi_Web.Cd_Gruppo  " &
                                "WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.Web_List<>0 AND Orario_Istruttori_Corsi.Web_Vis<>0 AND Orario_Istruttori_Corsi.DaData<=" & Data_SqlQ(dataRif) & " AND Orario_Istruttori_Corsi.AData>=" & Data_SqlQ(dataRif) &
                         " AND (Anagrafica_Corsi.Data_Inizio<=" & Data_SqlQ(Data2) & " AND Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(Data1) & ")" &
                                " AND (Orario_Istruttori_Corsi.GiornoSettimana=" & IndiceGiorno & ") "

                ' The centre condition has to be appended to each UNION branch separately, because
                ' each WHERE applies only to its own SELECT. Activities with Codice_Centro_Web 0
                ' pass for any centre.
                If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                    Q1 = Q1 &
                                " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                End If
                ' The LEFT JOIN combined with "Gruppi_Dettaglio_Web.Codice Is Null" keeps only
                ' courses that have no group row at all, so a grouped course is not repeated here
                ' as GENERICO.
                Q1 = Q1 &
                            " UNION SELECT DISTINCT 2 AS Tipo, Anagrafica_Corsi.Codice_Corso AS Codice, Anagrafica_Corsi.Descrizione, " &
                         "Anagrafica_Corsi.APrenotazione, " &
                         "Anagrafica_Corsi.Vis_Addetto_Web, Orario_Istruttori_Corsi.ID, " &
                         "Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, '0' AS Cd_Gruppo, 'GENERICO' AS Gruppo, " &
                         "Anagrafica_Corsi.Intensita, Anagrafica_Corsi.Tipo_Attivita, " &
                         "Orario_Istruttori_Corsi.Cd_LivNatatorio, Orario_Istruttori_Corsi.Cd_Fascia_Piscina  " &
                         "FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso " &
                         "INNER JOIN Corsi_Strutture ON Orario_Istruttori_Corsi.ID=Corsi_Strutture.ID_Corso " &
                         "LEFT JOIN Gruppi_Dettaglio_Web ON Anagrafica_Corsi.Codice_Corso=Gruppi_Dettaglio_Web.Codice  " &
                                "WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.Web_List<>0 AND Orario_Istruttori_Corsi.Web_Vis<>0 AND Orario_Istruttori_Corsi.DaData<=" & Data_SqlQ(dataRif) & " AND Orario_Istruttori_Corsi.AData>=" & Data_SqlQ(dataRif) &
                         " AND (Anagrafica_Corsi.Data_Inizio<=" & Data_SqlQ(Data2) & " AND Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(Data1) & ")" &
                                " AND (Orario_Istruttori_Corsi.GiornoSettimana=" & IndiceGiorno & ") AND Gruppi_Dettaglio_Web.Codice Is Null "

                If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                    Q1 = Q1 &
                                " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                End If

                '----------------------------------------------------
                '      SEZIONE IN CASO DI SERVIZI
                '----------------------------------------------------

                Q1 = Q1 &
                                " UNION SELECT DISTINCT 3 AS Tipo, Anagrafica_Servizi.Codice_Servizio AS Codice, Anagrafica_Servizi.Descrizione, " &
                                "-1 AS APrenotazione, " &
                                "Anagrafica_Servizi.Vis_Addetto_Web, Orario_Servizi.ID, " &
                                "Orario_Servizi.DaOre, Orario_Servizi.AOre, Gruppi_Dettaglio_Web.Cd_Gruppo, Tabella_Gruppi_Web.Gruppo, " &
                                "Anagrafica_Servizi.Intensita, Anagrafica_Servizi.Tipo_Attivita, " &
                                "Orario_Servizi.Cd_LivNatatorio, Orario_Servizi.Cd_Fascia_Piscina  " &
                                "FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio " &
                                "INNER JOIN Servizi_Strutture_Righe ON Orario_Servizi.ID=Servizi_Strutture_Righe.ID_Servizio " &
                                "INNER JOIN Gruppi_Dettaglio_Web ON Anagrafica_Servizi.Codice_Servizio=Gruppi_Dettaglio_Web.Codice " &
                                "INNER JOIN Tabella_Gruppi_Web ON Gruppi_Dettaglio_Web.Cd_Gruppo=Tabella_Gruppi_Web.Cd_Gruppo  " &
                                "WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0 AND Orario_Servizi.Web_Vis<>0 AND Orario_Servizi.DaData<=" & Data_SqlQ(dataRif) & " AND Orario_Servizi.AData>=" & Data_SqlQ(dataRif) &
                                " AND (Anagrafica_Servizi.Data_Inizio<=" & Data_SqlQ(Data2) & " AND Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(Data1) & ")" &
                                " AND (Orario_Servizi.GiornoSettimana=" & IndiceGiorno & ") "

                ' This is the same centre filter, applied to the grouped-services branch.
                If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                    Q1 = Q1 &
                                " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                End If
                ' Services without any group row, mirroring the ungrouped-course branch.
                ' APrenotazione is the constant -1 for every service row.
                Q1 = Q1 &
                            " UNION SELECT DISTINCT 3 AS Tipo, Anagrafica_Servizi.Codice_Servizio AS Codice, Anagrafica_Servizi.Descrizione, " &
                                "-1 AS APrenotazione, " &
                                "Anagrafica_Servizi.Vis_Addetto_Web, Orario_Servizi.ID, " &
                                "Orario_Servizi.DaOre, Orario_Servizi.AOre, '0' AS Cd_Gruppo, 'GENERICO' AS Gruppo, " &
                                "Anagrafica_Servizi.Intensita, Anagrafica_Servizi.Tipo_Attivita, " &
                                "Orario_Servizi.Cd_LivNatatorio, Orario_Servizi.Cd_Fascia_Piscina  " &
                                "FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio " &
                                "INNER JOIN Servizi_Strutture_Righe ON Orario_Servizi.ID=Servizi_Strutture_Righe.ID_Servizio " &
                                "LEFT JOIN Gruppi_Dettaglio_Web ON Anagrafica_Servizi.Codice_Servizio=Gruppi_Dettaglio_Web.Codice  " &
                                "WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0 AND Orario_Servizi.Web_Vis<>0 AND Orario_Servizi.DaData<=" & Data_SqlQ(dataRif) & " AND Orario_Servizi.AData>=" & Data_SqlQ(dataRif) &
                                " AND (Anagrafica_Servizi.Data_Inizio<=" & Data_SqlQ(Data2) & " AND Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(Data1) & ")" &
                                " AND (Orario_Servizi.GiornoSettimana=" & IndiceGiorno & ") AND Gruppi_Dettaglio_Web.Codice Is Null "

                If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                    Q1 = Q1 &
                                " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                End If

                ' The ORDER BY sorts the whole UNION result by start time and then description, so
                ' lessons in a column appear in chronological order.
                Q1 = Q1 & " ORDER BY DaOre, Descrizione"

                Dim giorno_in_esame_dr As SqlDataReader = GetReaderFromSQL(Q1, Nothing, 30)

                ' A day with no rows still yields a COLONNA that contains only its DATA tag.
                If giorno_in_esame_dr.HasRows Then

                    While giorno_in_esame_dr.Read

                        Dim Risultato_VerificaFesta

                        Dim CodLezione As Integer
                        Dim Descrizione As Object
                        Dim CodAttivita As Object
                        Dim CodAddetto As String
                        Dim Addetto As Object = Nothing
                        Dim TipoAttivita As Object
                        Dim Intensita As Object
                        Dim CodArea As Object
                        Dim Area As Object
                        Dim Vis As Short
                        Dim InAcqua As Object

                        Dim APrenotazione As Short
                        Dim Data As Object
                        Dim Scrizioni_aperte As Short

                        Dim Da_Data As String
                        Dim A_Data As String

                        Dim TabellaStrutture As String
                        Dim TabellaPersonale As String
                        Dim CampoID As String

                        Dim TipoAggregazione As String
                        Dim TableAgenda
                        Dim FieldCodice

                        Dim DescrStruttura As Object = Nothing

                        ' Tipo selects the child tables used by the per-row lookups: Corsi_* keyed
                        ' on ID_Corso for courses, Servizi_*_Righe keyed on ID_Servizio for
                        ' services.
                        If giorno_in_esame_dr("Tipo") = 2 Then
                            TabellaStrutture = "Corsi_Strutture"
                            TabellaPersonale = "Corsi_Personale"
                            CampoID = "ID_Corso"
                        ElseIf giorno_in_esame_dr("Tipo") = 3 Then
                            TabellaStrutture = "Servizi_Strutture_Righe"
                            TabellaPersonale = "Servizi_Personale_Righe"
                            CampoID = "ID_Servizio"
                        End If

                        CodAttivita = giorno_in_esame_dr("Codice")
                        Descrizione = giorno_in_esame_dr("Descrizione")

                        APrenotazione = giorno_in_esame_dr("APrenotazione")
                        CodArea = giorno_in_esame_dr("Cd_Gruppo")
                        Area = giorno_in_esame_dr("Gruppo")

                        ' A Vis_Addetto_Web value of 0 hides the staff member, and the staff
                        ' lookups below are skipped.
                        Vis = giorno_in_esame_dr("Vis_Addetto_Web")

                        CodLezione = giorno_in_esame_dr("ID")

                        ' DaOre and AOre are reduced to HH:mm, so ORARIO comes out as, for
                        ' example, "09:00-10:00".
                        Da_Data = Format(giorno_in_esame_dr("DaOre"), "HH:mm")
                        A_Data = Format(giorno_in_esame_dr("AOre"), "HH:mm")

                        Intensita = giorno_in_esame_dr("Intensita")
                        TipoAttivita = giorno_in_esame_dr("Tipo_Attivita")

                        ' InAcqua is 1 when the activity code appears in Elenco_Corsi_Piscina;
                        ' otherwise it is 1 only if Tipo_Attivita equals 1 and 0 in every other
                        ' case. The lookup uses the Codice_Corso column for services too.
                        If DCountQ("*", "Elenco_Corsi_Piscina", "Codice_Corso=" & CChrQ(CodAttivita), 0) = 0 Then
                            If TipoAttivita = 1 Then InAcqua = 1 Else InAcqua = 0
                        Else
                            InAcqua = 1
                        End If

                        Data = Da_Data & "-" & A_Data

                        ' Takes the description of one linked sub-structure. Because TOP 1 has no
                        ' ORDER BY, which one is chosen is not defined when several are linked.
                        Dim sqlLoopStruttura As String = "SELECT TOP 1 " & TabellaStrutture & ".Cd_SubStruttura, Anagrafica_SubStrutture.Descrizione " &
                                                     " FROM " & TabellaStrutture & " INNER JOIN Anagrafica_SubStrutture ON " & TabellaStrutture & ".Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " &
                                                     " WHERE " & TabellaStrutture & "." & CampoID & "=" & CodLezione


                        RsStruttura = GetReaderFromSQL(sqlLoopStruttura, Nothing, 30)

                        ' The While loop combined with Exit While reads at most the first row.
                        ' DescrStruttura stays Nothing when there is no row.
                        If RsStruttura.HasRows Then

                            While RsStruttura.Read

                                DescrStruttura = RsStruttura("Descrizione")

                                Exit While

                            End While

                        End If

                        ' Each lookup reader is closed before RsStruttura is reassigned to the
                        ' next query's reader.
                        RsStruttura.Close()

                        ' With the staff hidden, CodAddetto is Nothing, so the name lookup is
                        ' skipped and both the CODADDETTO and ADDETTO tags receive
                        ' StringaZeroSeNullo(Nothing).
                        If Vis = 0 Then

                            CodAddetto = Nothing

                        Else

                            ' Takes the code of the first person linked to this schedule row in
                            ' the staff table chosen by Tipo.
                            sqlLoopStruttura = "SELECT TOP 1 " & TabellaPersonale & ".Codice " &
                                                         " FROM " & TabellaPersonale &
                                                         " WHERE " & TabellaPersonale & "." & CampoID & "=" & CodLezione

                            RsStruttura = GetReaderFromSQL(sqlLoopStruttura, Nothing, 30)

                            If RsStruttura.HasRows Then

                                While RsStruttura.Read

                                    CodAddetto = RsStruttura("Codice")

                                    Exit While

                                End While

                            Else
                                CodAddetto = Nothing
                            End If

                            RsStruttura.Close()

                        End If

                        If Not Nullo_Vuoto(CodAddetto) Then

                            Dim AbbrevCodice As String

                            ' The two-letter prefix of the staff code selects the registry table,
                            ' agenda table and code column: IS for instructors, ME for doctors, FI
                            ' for physiotherapists, ET for beauticians.
                            AbbrevCodice = Left(CodAddetto, 2)

                            'Istruttore
                            If AbbrevCodice = "IS" Then
                                TipoAggregazione = "Anagrafica_Istruttori"
                                TableAgenda = "Agenda_Istruttore"
                                FieldCodice = "Codice_Istruttore"
                            End If

                            'Medico
                            If AbbrevCodice = "ME" Then
                                TipoAggregazione = "Anagrafica_Medici"
                                TableAgenda = "Agenda_Medico"
                                FieldCodice = "Codice_Medico"
                            End If

                            'Fisioterapisti
                            If AbbrevCodice = "FI" Then
                                TipoAggregazione = "Anagrafica_Fisioterapisti"
                                TableAgenda = "Agenda_Fisioterapista"
                                FieldCodice = "Codice_Fisioterapista"
                            End If

                            'Estetisti
                            If AbbrevCodice = "ET" Then
                                TipoAggregazione = "Anagrafica_Estetisti"
                                TableAgenda = "Agenda_Estetista"
                                FieldCodice = "Codice_Estetista"
                            End If

                            ' Looks for an agenda entry for this date and schedule row whose
                            ' Codice_Sostituto equals the current code. If one exists, CodAddetto
                            ' becomes that entry's own code field, and single quotes are doubled
                            ' so the code fits inside the SQL literal.
                            sqlLoopStruttura = "SELECT TOP 1 " & FieldCodice & " AS Codice " &
                                                             " FROM " & TableAgenda &
                                                             " WHERE Data_Appuntamento=" & Data_SqlQ(dataRif) &
                                                             " AND IDProv=" & CodLezione &
                                                             " AND Codice_Sostituto='" & Replace(CodAddetto, "'", "''") & "'"

                            RsStruttura = GetReaderFromSQL(sqlLoopStruttura, Nothing, 30)

                            If RsStruttura.HasRows Then

                                While RsStruttura.Read

                                    CodAddetto = RsStruttura("Codice")

                                    Exit While

                                End While

                            End If

                            RsStruttura.Close()

                            ' Reads the name of the person with the code now in CodAddetto from
                            ' the registry table selected by the prefix, formatted as "Cognome
                            ' Nome".
                            sqlLoopStruttura = "SELECT TOP 1 " & TipoAggregazione & ".Cognome, " & TipoAggregazione & ".Nome " &
                                                             " FROM " & TipoAggregazione &
                                                             " WHERE " & TipoAggregazione & "." & FieldCodice & "='" & Replace(CodAddetto, "'", "''") & "'"

                            RsStruttura = GetReaderFromSQL(sqlLoopStruttura, Nothing, 30)

                            If RsStruttura.HasRows Then

                                While RsStruttura.Read

                                    Addetto = RsStruttura("Cognome") & " " & RsStruttura("Nome")

                                    Exit While

                                End While

                            End If

                            RsStruttura.Close()

                        End If

                        'adatto gli orari in base alle eventuali sostituzioni

                        If giorno_in_esame_dr("Tipo") = 2 Then

                            ' For courses the schedule ID goes in the fifth argument of
                            ' Giorno_Festivo, with 0 in the sixth; for services the two positions
                            ' are swapped.
                            Risultato_VerificaFesta = Giorno_Festivo(1, dataRif, CodAttivita, Da_Data, CodLezione, 0)

                        ElseIf giorno_in_esame_dr("Tipo") = 3 Then

                            Risultato_VerificaFesta = Giorno_Festivo(1, dataRif, CodAttivita, Da_Data, 0, CodLezione)

                        End If

                        'ed effettuo la verifica del giorno festivo
                        If Risultato_VerificaFesta = 0 Then

                            ' A zero result from Giorno_Festivo writes SOSP 0, and any other
                            ' result writes SOSP 1.
                            Scrizioni_aperte = 0

                        Else

                            Scrizioni_aperte = 1

                        End If

                        ' In the LEZIONE element, text values are wrapped in CDATA so that
                        ' characters such as & or < do not break the markup, while numeric values
                        ' are written as plain text.
                        BufferOut = BufferOut & "<LEZIONE>"

                        BufferOut = BufferOut + "<ORARIO>" + Data + "</ORARIO>"
                        BufferOut = BufferOut & "<CODLEZIONE>" & BW_CStr(CodLezione) & "</CODLEZIONE>"
                        BufferOut = BufferOut & "<CODATTIVITA><![CDATA[" & StringaZeroSeNullo(CodAttivita) & "]]></CODATTIVITA>"
                        BufferOut = BufferOut & "<ATTIVITA><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></ATTIVITA>"
                        BufferOut = BufferOut & "<STRUTTURA><![CDATA[" & StringaZeroSeNullo(DescrStruttura) & "]]></STRUTTURA>"
                        BufferOut = BufferOut & "<CODADDETTO><![CDATA[" & StringaZeroSeNullo(CodAddetto) & "]]></CODADDETTO>"
                        BufferOut = BufferOut & "<ADDETTO><![CDATA[" & StringaZeroSeNullo(Addetto) & "]]></ADDETTO>"
                        BufferOut = BufferOut & "<TIPOATTIVITA>" & BW_CStr(APrenotazione) & "</TIPOATTIVITA>"
                        BufferOut = BufferOut & "<CODAREA><![CDATA[" & StringaZeroSeNullo(CodArea) & "]]></CODAREA>"
                        BufferOut = BufferOut & "<DESAREA><![CDATA[" & StringaZeroSeNullo(Area) & "]]></DESAREA>"
                        BufferOut = BufferOut & "<INTENSITA>" & BW_CStr(Intensita) & "</INTENSITA>"
                        BufferOut = BufferOut & "<INACQUA>" & BW_CStr(InAcqua) & "</INACQUA>"
                        BufferOut = BufferOut & "<SOSP>" & BW_CStr(Scrizioni_aperte) & "</SOSP>"
                        BufferOut = BufferOut & "</LEZIONE>"

                    End While

                End If

                ' The day reader is closed after all of its rows have been processed, before the
                ' next iteration runs a new query.
                giorno_in_esame_dr.Close()

                BufferOut = BufferOut & "</COLONNA>"
            Next

        Catch ex As Exception

            ' Any failure in a query or conversion ends the whole seven-day loop. Whatever was
            ' appended before the failure stays in BufferOut and is followed by the Finally tags.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString

            ' Err.Number is the Visual Basic runtime error number that corresponds to the caught
            ' exception.
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally

            ' ESITO is 1 on success and 0 after an exception. On success MsgErrore is Nothing, so
            ' ERRMSG holds an empty CDATA section.
            BufferOut = BufferOut & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            BufferOut = BufferOut & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            BufferOut = BufferOut & "</CALENDARIO>"

            ' The return value is set inside Finally, so the caller receives the closed CALENDARIO
            ' string on both the success and the error path.
            Caricamento_Calendario_Live = BufferOut

            'chiusura RS
            RsElenco = Nothing
            RsStruttura = Nothing

            ' The shared connection is closed at the end of every call, so the next call reopens
            ' it through the check at the top.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

End Class
