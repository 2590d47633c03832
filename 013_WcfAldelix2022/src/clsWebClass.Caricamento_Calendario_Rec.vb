' Builds an XML calendar fragment listing, for the day given in Data1, the lesson slots of one
' course that accept recoveries (MaxRecuperi above zero), with free places, a status flag and an
' optional instructor label for each. The course settings are read first, then the matching weekly
' slots. Each slot from today onward is re-queried for its capacity, its bookings are counted
' across several tables, and one LEZIONE element is appended. The shared connection cnGlob and the
' shared TuttoOK and MsgErrore are set here, and the Finally block always appends the outcome tags
' and the closing CALENDARIO tag.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Web
Partial Public Class clsWebClass

    ''' <summary>
    ''' All parameters are strings passed ByRef, and Data1 and Data2 must convert with CDate, since
    ''' their weekdays are computed before any query runs. Only the day in Data1 gets a COLONNA;
    ''' Data2 only widens the slot and course date filters of the main query. Errors are caught and
    ''' logged, and are never rethrown.
    ''' </summary>
    Function Caricamento_Calendario_Rec(ByRef Cliente As String, ByRef Attivita As String, ByRef Data1 As String, ByRef Data2 As String, ByRef ID_Iscrizione As String, ByRef ID_Aggiunta As String) As String
        Dim MyRouting As String = "Caricamento_Calendario_Rec"

        ' A new random session identifier is stored in the shared ID_Sessione on every call,
        ' before any validation.
        ID_Sessione = Genera_Random()

        ' Today's date with no time part, as a string; it is later compared against the requested
        ' day and used as the base of the web booking window.
        Dim Adesso As String = CStr(Format(Today, "dd/MM/yyyy"))

        ' The XML is built by plain string concatenation, so values placed outside CDATA sections
        ' are not escaped.
        Dim wXelement As String = "<CALENDARIO>"
        Dim rdC, rdC1, rdC2 As SqlClient.SqlDataReader

        Try

            ' The shared connection is given the connection string and opened on every call; the
            ' Finally block closes it again if it is still open.
            cnGlob.ConnectionString = strConnection
            cnGlob.Open()

            ' Second attempt to open, taken only if the first Open left the connection in any
            ' state other than Open without throwing.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Start from a success outcome. The Catch block sets 0 and the exception message, and
            ' the Finally block writes both values into ESITO and ERRMSG.
            TuttoOK = 1
            MsgErrore = vbNullString
            wXelement = "<CALENDARIO>"

            ' With no course code there is nothing to query, so the bare opening tag is returned.
            ' The Finally block still appends ESITO, ERRMSG and the closing tag.
            If Nullo_Vuoto(Attivita) Then
                Return wXelement
            End If

            Dim j, j1 As String
            Dim OraSQL, DallaData, AllaData As String
            Dim OraConfronto, DallaDataConfronto, AllaDataConfronto As String
            Dim SommaData As String

            Dim UltimaDataPrenotabile, UltimaDataPrenotabile_Web As String

            Dim APrenotazione As Short, Durata_Std As Short, Web_List As Object, OraInizio_Pren As Object, OraFine_Pren As Object, Giorni_Pren_Web As Integer

            Dim Limite_Web As Short, WDay_Inizio_Web As String, DayAdd_Web As Short, StartFascia_Web As String
            Dim MaxClienti_Web As Integer  'Numero massimo clienti prenotabili aggiuntivi
            Dim Intervallo_Pren As Object

            Dim Perc_Pren_Web As Double  'Numero massimo clienti prenotabili in percentuale

            Dim NoLista_Web As Short         'Flag PrenotabileNoLista

            Dim Fascia_Web As Short
            Dim OraInizio_Pren_Web As Object, OraFine_Pren_Web As Object, Vis_Addetto_Web As Short

            Dim UM_Blocco As Object, Limite_Blocco As Object, Min_Pren_Blocco1 As Object, Ora_Pren_Web As Object

            Dim NomeTabellaCorsi As String = "Anagrafica_Corsi", NomeTabellaOrariRegolari As String = "Orario_Istruttori_Corsi", NomeTabellaSediDisp As String = "Corsi_Strutture", NomeTabellaIsctruttoriDisp As String = "Corsi_Personale"
            Dim CampoCodCorso As String = "Codice_Corso", CampoIDCorso As String = "ID_Corso"

            Dim Giorno_ As Object, Ora_ As Object, Ora_Str As String
            Dim raggruppamenti As String = vbNullString
            Dim OraFine_Prenotazione As Object, Ora_Finale As String
            Dim MassimeRecuperoTotale As Object
            Dim giorni_del_calendario As Integer

            Dim InizioCalendarioMesi As String


            Dim DallaData_P As String, AllaData_P As String
            Dim DallaDataConfr_P As String, AllaDataConfr_P As String

            Dim MaxClienti As Integer, MaxRecuperi As Object, Web As Short, OraMin As String, OraMax As String, Abilitazione_Web As Object
            Dim ControlloOreBloccate As Integer

            Dim DallaDataOut As String, GiornoBloccoNum As Short, Espressione As String, SomDatVer As String
            Dim DataCorrente As String, CodAddetto As String = vbNullString, DataConfronto_P As String, SostituitoMedico As String, TabellaSostituitoMedico As String, TabellaAgendaMedico As Object

            Dim Posti_Prenotati As Integer, Posti_Totale As Integer, Posti_Risultante As Integer, Clienti_Non_Enroll As Integer

            Dim CampoCodAddetto As String = vbNullString, DataConfrontoIn As String
            Dim SaldoRec As Object

            Dim Contatore As Integer

            Dim Posti_Totale_Confronto As Integer, Posti_Risultante_Prenotabili As Integer

            Dim Blocco As Integer, rs2 As Object, rs3 As Object

            Dim offset As Object, JJJ As String, FLAVIS As Short, ListClienti As String

            Dim DataCorrenteInv As String, DataConfrontoIOut As String, [MyClass] As String = String.Empty
            Dim rdC3 As SqlClient.SqlDataReader

            Dim AddBlocco As Short
            Dim ConnessioneChiusa As Boolean = False

            Dim DataFlavis As String, RevOrario As String = vbNullString, myRit As String
            Dim rdC4 As SqlClient.SqlDataReader
            Dim DataFlavisIn As String

            Dim ChiusuraNotturnaCentro As Boolean

            Dim MomentoLezione As String
            Dim ID_Lezione As Integer, Svolgimento, CodLezione, AssenteStr, DataLezioneStr, OraInizioLezioneStr, OraFineLezioneStr, CodAddettoLezione, CodAddettoSostituito, Flag_Abilitazione As String
            Dim rdCX, rdCX1, rdCX2 As SqlClient.SqlDataReader

            Dim ArgomentoLezione As String

            Dim IDOrario As Object, DescrizioneIstruttore As String

            ' Weekday numbers count from Monday as 1 to Sunday as 7, so they match the
            ' GiornoSettimana values used in the slot queries. For a Wednesday Data1 and a Friday
            ' Data2 the main query keeps weekdays 3 to 5.
            Dim GiornoOggi As Short = CShort(Weekday(CDate(Adesso), FirstDayOfWeek.Monday))
            Dim GiornoDallaData As Short = CShort(Weekday(CDate(Data1), FirstDayOfWeek.Monday))
            Dim GiornoAllaData As Short = CShort(Weekday(CDate(Data2), FirstDayOfWeek.Monday))

            ' Course settings come from Anagrafica_Corsi. The quote doubling in Replace keeps an
            ' apostrophe in the code from ending the SQL literal. If no row matches, every setting
            ' keeps its default value.
            j = "SELECT APrenotazione, Durata_Std, Web_List, OraInizio_Pren, OraFine_Pren, Giorni_Pren_Web, Limite_Web, " &
                " WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, MaxClienti_Web, Perc_Pren_Web, NoLista_Web, Fascia_Web, OraInizio_Pren_Web, " &
                " OraFine_Pren_Web, Vis_Addetto_Web, UM_Blocco, Limite_Blocco, Min_Pren_Blocco1, Ora_Pren_Web, Intervallo_Pren " &
                " FROM Anagrafica_Corsi " &
                " WHERE Codice_Corso='" & Replace(Attivita, "'", "''") & "'"

            rdC = GetReaderFromSQL(J, , 30)

            ' Only the first matching row is used: both branches of the Ora_Pren_Web test leave
            ' the loop. Times are turned into HH:mm strings only when they are not null or empty.
            If rdC.HasRows = True Then
                Do While rdC.Read
                    APrenotazione = CShort(rdC("APrenotazione"))
                    Durata_Std = CShort(rdC("Durata_Std"))
                    Web_List = rdC("Web_List")
                    OraInizio_Pren = rdC("OraInizio_Pren")
                    If Not Nullo_Vuoto(OraInizio_Pren) Then OraInizio_Pren = Format(rdC("OraInizio_Pren"), "HH:mm")
                    OraFine_Pren = rdC("OraFine_Pren")
                    If Not Nullo_Vuoto(OraFine_Pren) Then OraFine_Pren = Format(rdC("OraFine_Pren"), "HH:mm")
                    Giorni_Pren_Web = CInt(rdC("Giorni_Pren_Web"))
                    Limite_Web = CShort(rdC("Limite_Web"))
                    WDay_Inizio_Web = rdC("WDay_Inizio_Web")
                    DayAdd_Web = rdC("DayAdd_Web")

                    If Not Nullo_Vuoto(rdC("StartFascia_Web")) Then StartFascia_Web = Format(rdC("StartFascia_Web"), "HH:mm") Else StartFascia_Web = Nothing

                    MaxClienti_Web = CInt(rdC("MaxClienti_Web"))

                    Intervallo_Pren = rdC("Intervallo_Pren")

                    Perc_Pren_Web = CDbl(rdC("Perc_Pren_Web"))

                    NoLista_Web = CShort(rdC("NoLista_Web"))        'Flag PrenotabileNoLista

                    Fascia_Web = CShort(rdC("Fascia_Web"))
                    OraInizio_Pren_Web = rdC("OraInizio_Pren_Web")
                    If Not Nullo_Vuoto(OraInizio_Pren_Web) Then OraInizio_Pren_Web = Format(rdC("OraInizio_Pren_Web"), "HH:mm")
                    OraFine_Pren_Web = rdC("OraFine_Pren_Web")
                    If Not Nullo_Vuoto(OraFine_Pren_Web) Then OraFine_Pren_Web = Format(rdC("OraFine_Pren_Web"), "HH:mm")
                    Vis_Addetto_Web = CShort(rdC("Vis_Addetto_Web"))

                    UM_Blocco = rdC("UM_Blocco")
                    Limite_Blocco = rdC("Limite_Blocco")
                    Min_Pren_Blocco1 = rdC("Min_Pren_Blocco1")
                    Ora_Pren_Web = rdC("Ora_Pren_Web")
                    If Not Nullo_Vuoto(Ora_Pren_Web) Then Ora_Pren_Web = Format(rdC("Ora_Pren_Web"), "HH:mm") Else Exit Do
                    Exit Do
                Loop
            End If
            rdC.Close()

            ' With a weekly limit, the web window is anchored to a start weekday and time. For
            ' example, if today is Tuesday (2), WDay_Inizio_Web is 4 and DayAdd_Web is 3, the
            ' first branch gives SommaData as today plus 4-2+3 = 5 days. The window is computed
            ' only when all three settings are present.
            If Limite_Web <> 0 Then
                If Not Nullo_Vuoto(WDay_Inizio_Web) And Not Nullo_Vuoto(DayAdd_Web) And Not Nullo_Vuoto(StartFascia_Web) Then
                    If GiornoOggi < CDbl(WDay_Inizio_Web) Then
                        SommaData = CStr(DateAdd(DateInterval.Day, CDbl(WDay_Inizio_Web) - GiornoOggi + DayAdd_Web, CDate(Adesso)))
                    ElseIf GiornoOggi = CDbl(WDay_Inizio_Web) Then
                        Ora_Str = Format(Now, "HH:mm")
                        If CDate(Ora_Str) >= CDate(StartFascia_Web) Then
                            SommaData = CStr(DateAdd(DateInterval.Day, 7 + DayAdd_Web, CDate(Adesso)))
                        Else
                            SommaData = CStr(DateAdd(DateInterval.Day, DayAdd_Web, CDate(Adesso)))
                        End If
                    Else
                        ' When the start weekday has already passed this week, the difference is
                        ' negative and gives this week's start day. The last bookable web date
                        ' then lies 7 + DayAdd_Web days after it.
                        SommaData = CStr(DateAdd(DateInterval.Day, CDbl(WDay_Inizio_Web) - GiornoOggi, CDate(Adesso)))
                        UltimaDataPrenotabile_Web = CStr(DateAdd(DateInterval.Day, 7 + DayAdd_Web, CDate(SommaData)))
                    End If

                End If
            Else
                ' Without a weekly limit, the window is a plain day count that includes today. For
                ' example, Giorni_Pren_Web = 3 makes today plus 2 days the last bookable date.
                If Giorni_Pren_Web > 0 Then
                    UltimaDataPrenotabile = CStr(DateAdd(DateInterval.Day, Giorni_Pren_Web - 1, CDate(Adesso)))
                End If
            End If

            ' A single column is opened for the Data1 day, and every slot found below is appended
            ' inside it.
            wXelement += "<COLONNA>"
            Dim DataFlavis_ParAdd As String

            DallaData_P = CStr(CDate(Data1))

            ' The header is the upper-cased abbreviated day name followed by the two-digit day of
            ' the month. The dd/MM/yyyy form is the one written into each lesson's DATA tag.
            Dim FilData_P As String = UCase(Format(CDate(DallaData_P), "ddd dd"))
            Dim FilDataSQL_P As String = Format(CDate(DallaData_P), "dd/MM/yyyy")

            wXelement += "<HEADER>" & FilData_P & "</HEADER>"

            ' Lists the distinct slots of the course whose validity period and whose course period
            ' overlap Data1..Data2 and whose weekday lies in the computed range. Each slot must
            ' also be web-visible, accept recoveries and be linked to at least one row in
            ' Corsi_Strutture. Results are ordered by start time, so the XML lessons come out
            ' chronologically.
            j = "SELECT DISTINCT " & NomeTabellaOrariRegolari & ".ID, " & NomeTabellaOrariRegolari & ".DaOre, " & NomeTabellaOrariRegolari & ".AOre, " &
                NomeTabellaOrariRegolari & ".Cd_LivNatatorio, " & NomeTabellaOrariRegolari & ".Cd_Fascia_Piscina " &
                " FROM " & NomeTabellaCorsi & " INNER JOIN " & NomeTabellaOrariRegolari &
                " ON " & NomeTabellaCorsi & "." & CampoCodCorso & "=" & NomeTabellaOrariRegolari & "." & CampoCodCorso &
                " INNER JOIN " & NomeTabellaSediDisp & " ON " & NomeTabellaOrariRegolari & ".ID" & "=" & NomeTabellaSediDisp & "." & CampoIDCorso &
                " WHERE " & NomeTabellaOrariRegolari & "." & CampoCodCorso & "='" & Replace(Attivita, "'", "''") & "'" &
                " AND " & NomeTabellaOrariRegolari & ".DaData<=" & Data_SqlQ(Data2) & " AND " & NomeTabellaOrariRegolari & ".AData>=" & Data_SqlQ(Data1) &
                " AND " & NomeTabellaOrariRegolari & ".Web_Vis<>0 " &
                " AND (" & NomeTabellaCorsi & ".Data_Inizio<=" & Data_SqlQ(Data2) & " AND " & NomeTabellaCorsi & ".Data_Fine>=" & Data_SqlQ(Data1) & ")" &
                " AND (" & NomeTabellaOrariRegolari & ".GiornoSettimana Between " & CStr(GiornoDallaData) & " And " & CStr(GiornoAllaData) & ")" &
                " AND " & NomeTabellaOrariRegolari & ".MaxRecuperi>0 " &
                " ORDER BY " & NomeTabellaOrariRegolari & ".DaOre"

            rdC = GetReaderFromSQL(J, , 30)


            ' If no slot matches at all, a single empty LEZIONE placeholder is written, so the
            ' column is never empty.
            If rdC.HasRows = True Then
                Do While rdC.Read

                    ' Per-slot values are reset here so nothing carries over from the previous
                    ' slot.
                    Contatore = 0
                    ListClienti = vbNullString

                    DescrizioneIstruttore = vbNullString
                    IDOrario = rdC("ID")
                    OraSQL = Format(rdC("DaOre"), "HH:mm")
                    OraConfronto = Format(rdC("AOre"), "HH:mm")

                    ' Slots on a day before today get an empty placeholder instead of availability
                    ' data.
                    If CDate(DallaData_P) >= CDate(Adesso) Then

                        ' Re-reads the same slot by its ID for the Data1 day only. It also checks
                        ' the validity dates, weekday, start and end times and the recovery limit,
                        ' so a slot returned for another weekday in the range yields no row and
                        ' falls to the empty placeholder.
                        j1 = "SELECT " & NomeTabellaOrariRegolari & ".ID, " & NomeTabellaOrariRegolari & ".MaxClienti, " & NomeTabellaOrariRegolari & ".MaxRecuperi, " & NomeTabellaOrariRegolari & ".Web " &
                             " FROM " & NomeTabellaOrariRegolari & " WHERE " & NomeTabellaOrariRegolari & "." & CampoCodCorso & "='" & Replace(Attivita, "'", "''") & "'" &
                             " AND " & NomeTabellaOrariRegolari & ".DaData<=" & Data_SqlQ(DallaData_P) & " AND " & NomeTabellaOrariRegolari & ".AData>=" & Data_SqlQ(DallaData_P) &
                             " AND " & NomeTabellaOrariRegolari & ".GiornoSettimana=" & CStr(GiornoDallaData) &
                             " AND " & NomeTabellaOrariRegolari & ".DaOre=" & Ora_SqlQ(OraSQL) &
                             " AND " & NomeTabellaOrariRegolari & ".AOre=" & Ora_SqlQ(OraConfronto) &
                             " AND " & NomeTabellaOrariRegolari & ".MaxRecuperi>0 " &
                             " AND " & NomeTabellaOrariRegolari & ".ID=" & IDOrario

                        rdC1 = GetReaderFromSQL(j1, , 30)

                        If rdC1.HasRows = True Then

                            ' Only the first row is processed, because the loop ends with Exit Do
                            ' after writing one LEZIONE.
                            Do While rdC1.Read

                                ControlloOreBloccate = 0

                                ID_Lezione = rdC1("ID")
                                MaxClienti = CInt(rdC1("MaxClienti"))
                                MaxRecuperi = rdC1("MaxRecuperi")

                                Web = CShort(rdC1("Web"))

                                ' The time range is shown as start-end, for example "09:00-10:00".
                                OraFine_Prenotazione = OraSQL & "-" & OraConfronto

                                Contatore = 0

                                Posti_Totale_Confronto = MaxClienti

                                ' Counts the clients linked to this slot whose Enroll flag is 0.
                                ' This number is shown next to the free places in the instructor
                                ' label.
                                Clienti_Non_Enroll = DCountQ("Codice_Cliente", "Clienti_Frequenze_Corsi", "Codice_Corso=" & CChrQ(Attivita) & " And ID_Corso=" & ID_Lezione & " And Enroll=0", 1)

                                'CODICE PER CONTEGGIARE IL NUMERO DI PRENOTATI PER LA LEZIONE IN QUESTIONE

                                Posti_Prenotati = 0

                                ' Four counts of distinct active, in-use, enrolled clients are
                                ' added together: two through non-expired subscriptions
                                ' (Iscrizioni_Strutture) and two through non-expired additions
                                ' (Gestione_Aggiunte). For each source, one count takes start
                                ' dates on or before the day and one takes start dates after it,
                                ' so future-starting links are counted too.
                                j = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " &
                                    " FROM Clienti_Frequenze_Corsi INNER JOIN Iscrizioni_Strutture ON Clienti_Frequenze_Corsi.ID_Iscrizione=Iscrizioni_Strutture.ID " &
                                    " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & ID_Lezione & " AND Clienti_Frequenze_Corsi.Codice_Corso=" & CChrQ(Attivita) &
                                    " AND Iscrizioni_Strutture.Scaduta=0 AND Iscrizioni_Strutture.Data_Inizio<=" & Data_SqlQ(DallaData_P) &
                                    " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"

                                rdC2 = GetReaderFromSQL(J, , 30)
                                If rdC2.HasRows = True Then
                                    Do While rdC2.Read
                                        Posti_Prenotati += rdC2("Cont")
                                        Exit Do
                                    Loop
                                End If
                                rdC2.Close()

                                j = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " &
                                    " FROM Clienti_Frequenze_Corsi INNER JOIN Gestione_Aggiunte ON Clienti_Frequenze_Corsi.ID_Aggiunta=Gestione_Aggiunte.ID " &
                                    " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & ID_Lezione & " AND Clienti_Frequenze_Corsi.Codice_Corso=" & CChrQ(Attivita) &
                                    " AND Gestione_Aggiunte.Scaduta=0 AND Gestione_Aggiunte.Data_Inizio<=" & Data_SqlQ(DallaData_P) &
                                    " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"

                                rdC2 = GetReaderFromSQL(J, , 30)
                                If rdC2.HasRows = True Then
                                    Do While rdC2.Read
                                        Posti_Prenotati += rdC2("Cont")
                                        Exit Do
                                    Loop
                                End If
                                rdC2.Close()

                                ' Same subscription count as above, but for start dates after the
                                ' day.
                                j = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " &
                                    " FROM Clienti_Frequenze_Corsi INNER JOIN Iscrizioni_Strutture ON Clienti_Frequenze_Corsi.ID_Iscrizione=Iscrizioni_Strutture.ID " &
                                    " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & ID_Lezione & " AND Clienti_Frequenze_Corsi.Codice_Corso=" & CChrQ(Attivita) &
                                    " AND Iscrizioni_Strutture.Scaduta=0 AND Iscrizioni_Strutture.Data_Inizio>" & Data_SqlQ(DallaData_P) &
                                    " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"

                                rdC2 = GetReaderFromSQL(J, , 30)
                                If rdC2.HasRows = True Then
                                    Do While rdC2.Read
                                        Posti_Prenotati += rdC2("Cont")
                                        Exit Do
                                    Loop
                                End If
                                rdC2.Close()

                                j = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " &
                                    " FROM Clienti_Frequenze_Corsi INNER JOIN Gestione_Aggiunte ON Clienti_Frequenze_Corsi.ID_Aggiunta=Gestione_Aggiunte.ID " &
                                    " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & ID_Lezione & " AND Clienti_Frequenze_Corsi.Codice_Corso=" & CChrQ(Attivita) &
                                    " AND Gestione_Aggiunte.Scaduta=0 AND Gestione_Aggiunte.Data_Inizio>" & Data_SqlQ(DallaData_P) &
                                    " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"

                                rdC2 = GetReaderFromSQL(J, , 30)
                                If rdC2.HasRows = True Then
                                    Do While rdC2.Read
                                        Posti_Prenotati += rdC2("Cont")
                                        Exit Do
                                    Loop
                                End If
                                rdC2.Close()


                                ' Recoveries active on the day (Data_Inizio <= day <= Data_Fine)
                                ' are held in SaldoRec and also added to the booked total.
                                SaldoRec = 0

                                j = "SELECT COUNT(DISTINCT Clienti_Recuperi_Corsi.Codice_Cliente) AS Cont " &
                                    " FROM Clienti_Recuperi_Corsi INNER JOIN Gestione_Aggiunte ON Clienti_Recuperi_Corsi.ID_Aggiunta=Gestione_Aggiunte.ID " &
                                    " WHERE Clienti_Recuperi_Corsi.ID_Corso=" & ID_Lezione & " AND Clienti_Recuperi_Corsi.Codice_Corso=" & CChrQ(Attivita) &
                                    " AND Clienti_Recuperi_Corsi.Data_Inizio<=" & Data_SqlQ(DallaData_P) & " AND Clienti_Recuperi_Corsi.Data_Fine>=" & Data_SqlQ(DallaData_P)

                                rdC2 = GetReaderFromSQL(J, , 30)
                                If rdC2.HasRows = True Then
                                    Do While rdC2.Read
                                        SaldoRec = rdC2("Cont")
                                        Posti_Prenotati += rdC2("Cont")
                                        Exit Do
                                    Loop
                                End If
                                rdC2.Close()


                                ' Default status flag 4 is used when no recovery place can be
                                ' offered. Flag 1 marks a bookable recovery, and 6 is set further
                                ' down for holidays.
                                Abilitazione_Web = 4

                                ' With a capacity, free places are capacity minus bookings; for
                                ' example 10 - 7 = 3. A capacity of 0 is treated as unlimited by
                                ' forcing one free place.
                                If MaxClienti > 0 Then
                                    Posti_Totale = MaxClienti - Posti_Prenotati
                                    Posti_Risultante = MaxClienti - Posti_Prenotati
                                Else
                                    Posti_Totale = 1
                                End If

                                ' A recovery is offered only if the lesson has room and the
                                ' recoveries already on the day are below the recovery limit. In
                                ' that case the shown places become the remaining recovery quota.
                                ' For example, with 3 free seats, MaxRecuperi 3 and SaldoRec 2,
                                ' the flag becomes 1 and the shown places become 1. With SaldoRec
                                ' 3, the flag stays 4 and the places stay 3.
                                If Posti_Totale > 0 Then
                                    If SaldoRec < MaxRecuperi Then
                                        Abilitazione_Web = 1
                                        Posti_Totale = MaxRecuperi - SaldoRec
                                        Posti_Risultante = MaxRecuperi - SaldoRec
                                    End If
                                End If

                                Posti_Totale_Confronto = MaxClienti
                                Posti_Risultante_Prenotabili = Posti_Totale

                                ' A non-zero result from Giorno_Festivo closes the slot: places
                                ' and non-enrolled count drop to 0 and the flag becomes 6,
                                ' whatever was computed above.
                                If Giorno_Festivo(1, DallaData_P, Attivita, OraSQL, ID_Lezione, 0) <> 0 Then
                                    Clienti_Non_Enroll = 0
                                    Posti_Totale = 0
                                    Abilitazione_Web = 6
                                End If

                                ' The instructor is looked up only when the course setting asks
                                ' for it to be shown; otherwise only the place counts appear in
                                ' the label.
                                If Vis_Addetto_Web = 0 Then
                                    CodAddetto = vbNullString
                                Else

                                    j = "SELECT TOP 1 " & NomeTabellaIsctruttoriDisp & ".Codice " &
                                     " FROM " & NomeTabellaIsctruttoriDisp & " WHERE " & NomeTabellaIsctruttoriDisp & "." & CampoIDCorso & "=" & ID_Lezione
                                    rdC2 = GetReaderFromSQL(J, , 30)
                                    If rdC2.HasRows = True Then
                                        Do While rdC2.Read
                                            CodAddetto = rdC2("Codice")
                                            Exit Do
                                        Loop
                                    Else
                                        CodAddetto = vbNullString
                                    End If
                                    rdC2.Close()
                                End If

                                ' The first two characters of the staff code choose the registry
                                ' table, the agenda table and the code column used by the next two
                                ' queries. The recognised prefixes are IS, ME, FI and ET.
                                If Not Nullo_Vuoto(CodAddetto) Then

                                    [MyClass] = Left(CodAddetto, 2)

                                    Select Case [MyClass]
                                        Case "IS"
                                            TabellaSostituitoMedico = "Anagrafica_Istruttori"
                                            TabellaAgendaMedico = "Agenda_Istruttore"
                                            CampoCodAddetto = "Codice_Istruttore"

                                        Case "ME"
                                            TabellaSostituitoMedico = "Anagrafica_Medici"
                                            TabellaAgendaMedico = "Agenda_Medico"
                                            CampoCodAddetto = "Codice_Medico"

                                        Case "FI"
                                            TabellaSostituitoMedico = "Anagrafica_Fisioterapisti"
                                            TabellaAgendaMedico = "Agenda_Fisioterapista"
                                            CampoCodAddetto = "Codice_Fisioterapista"

                                        Case "ET"
                                            TabellaSostituitoMedico = "Anagrafica_Estetisti"
                                            TabellaAgendaMedico = "Agenda_Estetista"
                                            CampoCodAddetto = "Codice_Estetista"

                                    End Select

                                    'inizio SOSTITUZIONE FORZATA

                                    j = "SELECT TOP 1 " & CampoCodAddetto & " AS Codice " & " FROM " & TabellaAgendaMedico & " WHERE Codice2=" & CChrQ(Attivita) &
                                        " AND Data_Appuntamento=" & Data_SqlQ(DallaData_P) &
                                        " AND IDProv=" & ID_Lezione & " AND Codice_Sostituto='" & Replace(CodAddetto, "'", "''") & "'"

                                    'fine SOSTITUZIONE FORZATA

                                    rdC2 = GetReaderFromSQL(J, , 30)
                                    ' Forced substitution: an agenda row for this course, day and
                                    ' slot that names the current code as Codice_Sostituto
                                    ' provides, in the staff code column, the code that replaces
                                    ' it. Without such a row the code is kept.
                                    If rdC2.HasRows = True Then
                                        Do While rdC2.Read
                                            CodAddetto = rdC2("Codice")
                                            Exit Do
                                        Loop
                                    End If
                                    rdC2.Close()

                                    ' The display name is read from the registry table chosen by
                                    ' the prefix, for the code that may have just been replaced.
                                    J = "SELECT " & TabellaSostituitoMedico & ".Nome " &
                                        " FROM " & TabellaSostituitoMedico &
                                        " WHERE " & TabellaSostituitoMedico & "." & CampoCodAddetto &
                                        "='" & Replace(CodAddetto, "'", "''") & "'"

                                    rdC2 = GetReaderFromSQL(J, , 30)

                                    ' The label looks like "Name (3 - 1)": free places, then
                                    ' clients not enrolled. If no registry row matches, the label
                                    ' stays empty.
                                    If rdC2.HasRows = True Then
                                        Do While rdC2.Read
                                            DescrizioneIstruttore = rdC2("Nome") & " (" & Posti_Totale & " - " & Clienti_Non_Enroll & ")"
                                            Exit Do
                                        Loop
                                    End If
                                    rdC2.Close()
                                Else
                                    ' Without an instructor the label holds only the counts, for
                                    ' example "(3 - 1)".
                                    DescrizioneIstruttore = "(" & CStr(Posti_Totale) & " - " & CStr(Clienti_Non_Enroll) & ")"
                                End If

                                ' One lesson element per slot. The instructor label sits in CDATA,
                                ' ISTRUTTORE2 carries the free places again as a number, and
                                ' FLABIL carries the status flag. The four CODICE and DESCODICE
                                ' tags are always written empty.
                                wXelement += "<LEZIONE>"
                                wXelement += "<CODLEZIONE>" & BW_CStr(ID_Lezione) & "</CODLEZIONE>"
                                wXelement &= "<ORARIO>" + OraFine_Prenotazione + "</ORARIO>"
                                wXelement += "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(DescrizioneIstruttore) & "]]></ISTRUTTORE>"
                                wXelement += "<ISTRUTTORE2>" & BW_CStr(Posti_Totale) & "</ISTRUTTORE2>"
                                wXelement += "<FLABIL>" & BW_CStr(Abilitazione_Web) & "</FLABIL>"
                                wXelement += "<DATA>" & FilDataSQL_P & "</DATA>"
                                wXelement += "<CODICEP></CODICEP>"
                                wXelement += "<CODICES></CODICES>"
                                wXelement += "<CODICEM></CODICEM>"
                                wXelement += "<DESCODICE></DESCODICE>"
                                wXelement += "</LEZIONE>"

                                ' Ends the loop after the first row, as noted above.
                                Exit Do

                            Loop

                        Else

                            ' Placeholder written when the re-query finds no row for this slot on
                            ' the Data1 day. It has the same tags as a real lesson, so the client
                            ' can parse every lesson the same way.
                            wXelement += "<LEZIONE>"
                            wXelement += "<CODLEZIONE></CODLEZIONE>"
                            wXelement += "<ORARIO></ORARIO>"
                            wXelement += "<ISTRUTTORE></ISTRUTTORE>"
                            wXelement += "<ISTRUTTORE2></ISTRUTTORE2>"
                            wXelement += "<FLABIL></FLABIL>"
                            wXelement += "<DATA></DATA>"
                            wXelement += "<CODICEP></CODICEP>"
                            wXelement += "<CODICES></CODICES>"
                            wXelement += "<CODICEM></CODICEM>"
                            wXelement += "<DESCODICE></DESCODICE>"
                            wXelement += "</LEZIONE>"

                        End If

                        rdC1.Close()

                    Else

                        ' Placeholder for slots whose day is before today.
                        wXelement += "<LEZIONE>"
                        wXelement += "<CODLEZIONE></CODLEZIONE>"
                        wXelement += "<ORARIO></ORARIO>"
                        wXelement += "<ISTRUTTORE></ISTRUTTORE>"
                        wXelement += "<ISTRUTTORE2></ISTRUTTORE2>"
                        wXelement += "<FLABIL></FLABIL>"
                        wXelement += "<DATA></DATA>"
                        wXelement += "<CODICEP></CODICEP>"
                        wXelement += "<CODICES></CODICES>"
                        wXelement += "<CODICEM></CODICEM>"
                        wXelement += "<DESCODICE></DESCODICE>"
                        wXelement += "</LEZIONE>"

                    End If

                Loop

            Else

                ' Placeholder when the main query returns no slots.
                wXelement += "<LEZIONE>"
                wXelement += "<CODLEZIONE></CODLEZIONE>"
                wXelement += "<ORARIO></ORARIO>"
                wXelement += "<ISTRUTTORE></ISTRUTTORE>"
                wXelement += "<ISTRUTTORE2></ISTRUTTORE2>"
                wXelement += "<FLABIL></FLABIL>"
                wXelement += "<DATA></DATA>"
                wXelement += "<CODICEP></CODICEP>"
                wXelement += "<CODICES></CODICES>"
                wXelement += "<CODICEM></CODICEM>"
                wXelement += "<DESCODICE></DESCODICE>"
                wXelement += "</LEZIONE>"

            End If

            ' The slot reader is closed before the column is finished. Each inner reader was
            ' closed right after use.
            rdC.Close()

            wXelement += "</COLONNA>"

            ' The message element carries the raggruppamenti text, which is empty unless set
            ' earlier; StringaZeroSeNullo formats it.
            wXelement += "<MESSAGGIO><![CDATA[" & StringaZeroSeNullo(raggruppamenti) & "]]></MESSAGGIO>"

            Return wXelement

        Catch ex As Exception
            ' Failure is recorded in the shared flags and logged with the routine name. No Return
            ' is executed here, so the caller gets the value assigned to the function name in
            ' Finally.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyRouting & " Numero errore: " & CStr(Err.Number) & " Messaggio errore: " & MsgErrore)

        Finally
            ' Runs after the early return, after the normal return and after an exception, and
            ' appends the outcome tags and the closing root tag.
            wXelement += "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            wXelement += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            wXelement += "</CALENDARIO>"

            ' Assigning to the function name sets the result returned when the Catch path was
            ' taken.
            Caricamento_Calendario_Rec = wXelement

            ' Reader references are released, and the shared connection is closed only if it is
            ' open, so a failed Open does not cause a second error here.
            rdC = Nothing : rdC1 = Nothing : rdC2 = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()

        End Try

    End Function

End Class
