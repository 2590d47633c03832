' Builds an XML string listing one client's bookings from today's date onward and, for each one,
' whether and until when it can be cancelled from the web. A single UNION ALL query gathers course
' bookings, service bookings and three kinds of facility booking, each tagged with a Tipo code
' from 2 to 6 and ordered by date and start time. For each row the method reads the booking's
' subscription or package to find its web-only cancellation flag, writes the common fields, and
' then follows one branch for courses and services (Tipo 2 and 3) and another for facility
' bookings (Tipo 4 to 6). Each branch adds staff name, room, the cancellation deadline, any paid
' add-on and any unpaid add-on cost. The shared connection cnGlob is opened on entry and closed in
' Finally, and the class-level TuttoOK and MsgErrore are reset at the start and reported in ESITO
' and ERRMSG at the end.
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Partial Public Class clsWebClass
    ''' <summary>
    ''' Returns the whole CLIENTE document as a string, also on failure. Cliente is escaped with
    ''' SecurityElement.Escape for the XML and passed through CChrQ wherever it goes into SQL. The
    ''' method never assigns it, despite ByRef.
    ''' </summary>
    Public Function Prenotazioni_Cliente(ByRef Cliente As String) As String


        ' Used only in the log line written by the Catch block, so the log entry names the failing
        ' routine.
        Dim NomeFunzione As String = "Prenotazioni_Cliente"

        Dim Xml As String
        Dim SQL As String
        Dim Rs As SqlClient.SqlDataReader
        Dim Rs1 As SqlClient.SqlDataReader
        Dim Tipo As Short
        Dim ID As Integer
        Dim Attivita As Object
        Dim IDAttivita As Object
        Dim Descrizione As String
        Dim DataAttivita As String
        Dim OraInizio As String
        Dim OraFine As String
        Dim Tabella As String
        Dim PivotTab As String
        Dim PivotTab1 As String
        Dim NomeCampoAttivitaPT As String
        Dim NomeCampoIDAttivitaPT As String
        Dim LimiteDisdetta As Integer
        Dim UMDisdetta As Short
        Dim Enroll As Short
        Dim VisAddettoWeb As Short
        Dim WebList As Short
        Dim WebPrenotabile As Short
        Dim WebFascia As Object
        Dim WebOraInizioCan As Object
        Dim WebOraFineCan As Object
        Dim CodAbbonamento As Object
        Dim CodPacchetto As Object
        Dim TabellaPers As Object
        Dim CampoCodice As String
        Dim MsgRitorno As String
        Dim IDPacchettoAggiunta As Object
        Dim FlagFrequenza As Object
        Dim MyDate As String
        Dim PuntiUti As Integer
        Dim Info As String
        Dim DisdettoDa As String
        Dim Nome As String
        Dim IDAggiunta As Object
        Dim Fatto As Object
        Dim Posizione As Object
        ' Cancellation state sent as FLAGCANC: 1 means cancellable, 0 means not cancellable, and 2
        ' means an add-on for this booking has already been paid.
        Dim FlagCanc As Short
        ' Despite its name, this receives Costo_Aggiunta of an unpaid add-on and is written as
        ' IMPORTO.
        Dim PercPenale As Double
        ' Receives the constant Pagato column of the unpaid add-on query and is written as PAGATO.
        Dim AddebitareDisdetta As Double
        ' Non-zero when the booking's subscription or package allows cancellation only for
        ' bookings made on the web.
        Dim CanSoloWeb As Short
        Dim Da As String

        ' Today's date as text. All five branches of the query compare Data_Prenotazione against
        ' it, so past days are excluded and any booking dated today is included regardless of its
        ' hour.
        Da = Format(Today, "dd/MM/yyyy")




        ' The root element is opened before the Try so that the Finally block can always append
        ' ESITO, ERRMSG and the closing tag. After an exception, whatever XML was built so far is
        ' kept in front of them.
        Xml = "<CLIENTE>"
        Try

            ' The connection is global and may already be open from another call. The connection
            ' string is set only when it is closed, because it cannot be changed on an open
            ' connection.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' The outcome fields are shared class state. They are reset here so that an error from
            ' a previous call is not reported again; the Catch block sets TuttoOK back to 0.
            MsgErrore = Nothing
            TuttoOK = 1
            '***************************************************

            Xml = Xml & "<CODCLIENTE>" & System.Security.SecurityElement.Escape(Cliente) & "</CODCLIENTE>"
            ' With no matching rows, PRENOTAZIONI stays empty and ESITO is still 1.
            Xml = Xml & "<PRENOTAZIONI>"

            ' Five SELECTs with the same column order are joined by UNION ALL, so columns line up
            ' by position. Tipo is a constant per branch: 2 course bookings, 3 service bookings, 4
            ' facility bookings described by sub-structure, 5 facility bookings of a course, 6
            ' facility bookings of a service. Branches 4 to 6 have no Enroll column and use -1,
            ' and branch 4 uses 0 for Vis_Addetto_Web, which later skips its staff lookup. The
            ' closing ORDER BY sorts the whole union by date and then start time.
            SQL = "SELECT 2 AS Tipo, Gestione_Prenotazioni_Corsi.ID, Gestione_Prenotazioni_Corsi.Codice_Corso AS Attivita, " &
                        "Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Web_List, Gestione_Prenotazioni_Corsi.ID_Corso AS IDAttivita, " &
                        "Gestione_Prenotazioni_Corsi.Data_Prenotazione, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, " &
                        "Gestione_Prenotazioni_Corsi.Punti_Uti, Gestione_Prenotazioni_Corsi.ID_Iscrizione, " &
                        "Gestione_Prenotazioni_Corsi.ID_Aggiunta, Anagrafica_Corsi.Limite_Disdetta, Anagrafica_Corsi.UM_Disdetta, " &
                        "Gestione_Prenotazioni_Corsi.Enroll, Anagrafica_Corsi.Vis_Addetto_Web, Gestione_Prenotazioni_Corsi.Codice_Abbonamento, " &
                        "Gestione_Prenotazioni_Corsi.ID_Aggiunta, Gestione_Prenotazioni_Corsi.ID_Pacchetto, " &
                        "Anagrafica_Corsi.UM_Disdetta_Web, Anagrafica_Corsi.Limite_Disdetta_Web, Gestione_Prenotazioni_Corsi.Web_Pren, " &
                        "Anagrafica_Corsi.Fascia_Web, Anagrafica_Corsi.OraInizio_Can_Web, Anagrafica_Corsi.OraFine_Can_Web " &
                        " FROM Gestione_Prenotazioni_Corsi INNER JOIN Orario_Istruttori_Corsi ON Gestione_Prenotazioni_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID " &
                        "INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso " &
                        " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Da) &
                        " UNION ALL " &
                        "SELECT 3 AS Tipo, Gestione_Prenotazioni_Servizi.ID, Gestione_Prenotazioni_Servizi.Codice_Servizio AS Attivita, " &
                        "Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Web_List, Gestione_Prenotazioni_Servizi.ID_Servizio AS IDAttivita, " &
                        "Gestione_Prenotazioni_Servizi.Data_Prenotazione, Orario_Servizi.DaOre, Orario_Servizi.AOre, " &
                        "Gestione_Prenotazioni_Servizi.Punti_Uti, Gestione_Prenotazioni_Servizi.ID_Iscrizione, " &
                        "Gestione_Prenotazioni_Servizi.ID_Aggiunta, Anagrafica_Servizi.Limite_Disdetta, Anagrafica_Servizi.UM_Disdetta, " &
                        "Gestione_Prenotazioni_Servizi.Enroll, Anagrafica_Servizi.Vis_Addetto_Web, Gestione_Prenotazioni_Servizi.Codice_Abbonamento, " &
                        "Gestione_Prenotazioni_Servizi.ID_Aggiunta, Gestione_Prenotazioni_Servizi.ID_Pacchetto, " &
                        "Anagrafica_Servizi.UM_Disdetta_Web, Anagrafica_Servizi.Limite_Disdetta_Web, Gestione_Prenotazioni_Servizi.Web_Pren, " &
                        "Anagrafica_Servizi.Fascia_Web, Anagrafica_Servizi.OraInizio_Can_Web, Anagrafica_Servizi.OraFine_Can_Web " &
                        " FROM Gestione_Prenotazioni_Servizi INNER JOIN Orario_Servizi ON Gestione_Prenotazioni_Servizi.ID_Servizio=Orario_Servizi.ID " &
                        "INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni_Servizi.Codice_Servizio=Anagrafica_Servizi.Codice_Servizio " &
                        " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Da) &
                        " UNION ALL " &
                        "SELECT 4 AS Tipo, Booking_Clienti.ID, Gestione_Prenotazioni.Codice2 AS Attivita, " &
                        "Anagrafica_SubStrutture.Descrizione, Anagrafica_Strutture.Web_List, Booking_Clienti.ID_PivotPrenotazione AS IDAttivita, " &
                        "Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, " &
                        "Booking_Clienti.Punti_Uti, Booking_Clienti.ID_Iscrizione, " &
                        "Booking_Clienti.ID_Aggiunta, Anagrafica_Strutture.Limite_Disdetta, Anagrafica_Strutture.UM_Disdetta, " &
                        "-1 AS Enroll, 0 AS Vis_Addetto_Web, Booking_Clienti.Codice_Abbonamento, " &
                        "Booking_Clienti.ID_Aggiunta, Booking_Clienti.ID_Pacchetto, " &
                        "Anagrafica_Strutture.UM_Disdetta_Web, Anagrafica_Strutture.Limite_Disdetta_Web, Booking_Clienti.Web_Pren, " &
                        "Anagrafica_Strutture.Fascia_Web, Anagrafica_Strutture.OraInizio_Can_Web, Anagrafica_Strutture.OraFine_Can_Web " &
                        " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                        "INNER JOIN Anagrafica_Strutture ON Gestione_Prenotazioni.Codice2=Anagrafica_Strutture.Codice_Struttura " &
                        "INNER JOIN Anagrafica_SubStrutture ON Gestione_Prenotazioni.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " &
                        " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Da) &
                        " UNION ALL " &
                        "SELECT 5 AS Tipo, Booking_Clienti.ID, Gestione_Prenotazioni.Codice2 AS Attivita, " &
                        "Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Web_List, Booking_Clienti.ID_PivotPrenotazione AS IDAttivita, " &
                        "Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, " &
                        "Booking_Clienti.Punti_Uti, Booking_Clienti.ID_Iscrizione, " &
                        "Booking_Clienti.ID_Aggiunta, Anagrafica_Corsi.Limite_Disdetta, Anagrafica_Corsi.UM_Disdetta, " &
                        "-1 AS Enroll, Anagrafica_Corsi.Vis_Addetto_Web, Booking_Clienti.Codice_Abbonamento, " &
                        "Booking_Clienti.ID_Aggiunta, Booking_Clienti.ID_Pacchetto, " &
                        "Anagrafica_Corsi.UM_Disdetta_Web, Anagrafica_Corsi.Limite_Disdetta_Web, " &
                        "Booking_Clienti.Web_Pren, " &
                        "Anagrafica_Corsi.Fascia_Web, Anagrafica_Corsi.OraInizio_Can_Web, Anagrafica_Corsi.OraFine_Can_Web " &
                        " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                        "INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni.Codice2=Anagrafica_Corsi.Codice_Corso " &
                        " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Da) &
                        " UNION ALL " &
                        "SELECT 6 AS Tipo, Booking_Clienti.ID, Gestione_Prenotazioni.Codice2 AS Attivita, " &
                        "Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Web_List, Booking_Clienti.ID_PivotPrenotazione AS IDAttivita, " &
                        "Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, " &
                        "Booking_Clienti.Punti_Uti, Booking_Clienti.ID_Iscrizione, " &
                        "Booking_Clienti.ID_Aggiunta, Anagrafica_Servizi.Limite_Disdetta, Anagrafica_Servizi.UM_Disdetta, " &
                        "-1 AS Enroll, Anagrafica_Servizi.Vis_Addetto_Web, Booking_Clienti.Codice_Abbonamento, " &
                        "Booking_Clienti.ID_Aggiunta, Booking_Clienti.ID_Pacchetto, " &
                        "Anagrafica_Servizi.UM_Disdetta_Web, Anagrafica_Servizi.Limite_Disdetta_Web, Booking_Clienti.Web_Pren, " &
                        "Anagrafica_Servizi.Fascia_Web, Anagrafica_Servizi.OraInizio_Can_Web, Anagrafica_Servizi.OraFine_Can_Web " &
                        " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                        "INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni.Codice2=Anagrafica_Servizi.Codice_Servizio " &
                        " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Da) &
                        " ORDER BY Data_Prenotazione, DaOre"
            Rs = GetReaderFromSQL(SQL, Nothing, 30)
            ' Rows are consumed one at a time. Rs stays open while the nested Rs1 readers below
            ' run on the same global connection.
            If Rs.HasRows = True Then
                Do While Rs.Read
                    ' Only the web-specific limit and unit columns (Limite_Disdetta_Web,
                    ' UM_Disdetta_Web) are read from the result. Limite_Disdetta and UM_Disdetta
                    ' are selected but not used.
                    Tipo = Rs("Tipo")
                    ID = Rs("ID")
                    Attivita = Rs("Attivita")
                    Descrizione = Rs("Descrizione")
                    IDAttivita = Rs("IDAttivita")
                    ' Date and times are turned into text here and parsed back later with CDate
                    ' when the deadline is built.
                    DataAttivita = Format(Rs("Data_Prenotazione"), "dd/MM/yyyy")
                    OraInizio = Format(Rs("DaOre"), "HH:mm")
                    OraFine = Format(Rs("AOre"), "HH:mm")
                    PuntiUti = Rs("Punti_Uti")
                    LimiteDisdetta = Rs("Limite_Disdetta_Web")
                    UMDisdetta = Rs("UM_Disdetta_Web")
                    Enroll = Rs("Enroll")
                    VisAddettoWeb = Rs("Vis_Addetto_Web")
                    WebList = Rs("Web_List")
                    WebPrenotabile = Rs("Web_Pren")
                    WebFascia = Rs("Fascia_Web")
                    WebOraInizioCan = Rs("OraInizio_Can_Web")
                    WebOraFineCan = Rs("OraFine_Can_Web")
                    CodAbbonamento = Rs("Codice_Abbonamento")
                    CodPacchetto = Rs("ID_Pacchetto")
                    ' ID_Aggiunta is kept as IDPacchettoAggiunta. The add-on payment check below
                    ' runs only when it equals 0.
                    IDPacchettoAggiunta = Rs("ID_Aggiunta")

                    ' Reset for each row so that a booking without a subscription code does not
                    ' inherit the flag of the previous row.
                    CanSoloWeb = 0
                    ' A positive ID_Pacchetto means the code is a package: it is looked up first
                    ' in Anagrafica_Pacchetti and, if DExistsQ does not return 1, in
                    ' Anagrafica_Pacchetti_Multipli. Otherwise the code is treated as a
                    ' subscription and read from Anagrafica_Abbonamenti.
                    If Not Nullo_Vuoto(CodAbbonamento) Then
                        If CodPacchetto > 0 Then
                            If DExistsQ("*", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(CodAbbonamento)) = 1 Then
                                CanSoloWeb = DLookUpQ("Can_Solo_Web", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(CodAbbonamento))
                            Else
                                CanSoloWeb = DLookUpQ("Can_Solo_Web", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodAbbonamento))
                            End If
                        Else
                            CanSoloWeb = DLookUpQ("Can_Solo_Web", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(CodAbbonamento))
                        End If
                    End If

                    ' Per-row defaults. A booking starts as cancellable, and unless an unpaid
                    ' add-on is found it reports IMPORTO 0.00 and PAGATO 1.00.
                    FlagCanc = 1
                    AddebitareDisdetta = 1.0#
                    PercPenale = 0.0#

                    ' Cleared for each row because the staff lookups below may not run or may find
                    ' nothing. Without this, the previous booking's staff name would be written
                    ' again.
                    Nome = Nothing

                    '*** Categoria attivita'
                    Xml = Xml & "<ATTIVITA>"
                    ' OP carries the Tipo code so the caller can tell which source table IDPREN
                    ' belongs to.
                    Xml = Xml & "<OP>" & BW_CStr(Tipo) & "</OP>"
                    Xml = Xml & "<IDPREN>" & BW_CStr(ID) & "</IDPREN>"
                    Xml = Xml & "<DATA>" & DataAttivita & "</DATA>"
                    Xml = Xml & "<ORAINIZIO>" & OraInizio & "</ORAINIZIO>"
                    Xml = Xml & "<ORAFINE>" & OraFine & "</ORAFINE>"
                    Xml = Xml & "<PUNTI>" & BW_CStr(PuntiUti) & "</PUNTI>"
                    Xml = Xml & "<ENROLL>" & BW_CStr(Enroll) & "</ENROLL>"
                    Xml = Xml & "<WEBPREN>" & BW_CStr(WebPrenotabile) & "</WEBPREN>"
                    Xml = Xml & "<WEBLIST>" & BW_CStr(WebList) & "</WEBLIST>"
                    ' Courses and services keep their schedule ID (IDORARIO) and use pivot tables
                    ' for staff and room. Facility bookings use agenda tables keyed by the pivot
                    ' booking ID.
                    Select Case Tipo
                        Case 2, 3
                            Xml = Xml & "<IDORARIO>" & BW_CStr(IDAttivita) & "</IDORARIO>"
                            ' The table and column names chosen here are reused by the staff,
                            ' room, waiting-position and add-on queries below. MsgRitorno is the
                            ' Gestione_Aggiunte column that points at a booking of this kind.
                            Select Case Tipo
                                Case 2
                                    Tabella = "Gestione_Prenotazioni_Corsi"
                                    PivotTab = "Corsi_Strutture"
                                    PivotTab1 = "Corsi_Personale"
                                    NomeCampoAttivitaPT = "Codice_Corso"
                                    NomeCampoIDAttivitaPT = "ID_Corso"
                                    MsgRitorno = "Singola_Corsi"
                                Case 3
                                    Tabella = "Gestione_Prenotazioni_Servizi"
                                    PivotTab = "Servizi_Strutture_Righe"
                                    PivotTab1 = "Servizi_Personale_Righe"
                                    NomeCampoAttivitaPT = "Codice_Servizio"
                                    NomeCampoIDAttivitaPT = "ID_Servizio"
                                    MsgRitorno = "Singola_Servizi"
                            End Select
                            '*** Istruttore
                            Info = Nothing
                            ' Info is the staff code taken from the first row of the personnel
                            ' pivot for this schedule ID. When display is off or no row exists,
                            ' Info stays empty and ISTRUTTORE is written empty.
                            If VisAddettoWeb <> 0 Then
                                SQL = "SELECT TOP 1 " & PivotTab1 & ".Codice " &
                                        " FROM " & PivotTab1 &
                                        "  WHERE " & PivotTab1 & "." & NomeCampoIDAttivitaPT & "=" & IDAttivita
                                Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                If Rs1.HasRows = True Then
                                    Do While Rs1.Read
                                        Info = Rs1("Codice")
                                        Exit Do
                                    Loop
                                End If
                                Rs1.Close()
                            End If
                            If Not Nullo_Vuoto(Info) Then
                                ' The first two characters of the staff code pick the registry to
                                ' search: IS for instructors, ME for doctors, FI for
                                ' physiotherapists, ET for beauticians.
                                Select Case Left(Info, 2)
                                    Case "IS"
                                        TabellaPers = "Anagrafica_Istruttori" : CampoCodice = "Codice_Istruttore"
                                    Case "ME"
                                        TabellaPers = "Anagrafica_Medici" : CampoCodice = "Codice_Medico"
                                    Case "FI"
                                        TabellaPers = "Anagrafica_Fisioterapisti" : CampoCodice = "Codice_Fisioterapista"
                                    Case "ET"
                                        TabellaPers = "Anagrafica_Estetisti" : CampoCodice = "Codice_Estetista"
                                End Select

                                ' Only the first matching Nome is taken.
                                SQL = "SELECT " & TabellaPers & ".Nome " &
                                       " FROM " & TabellaPers &
                                       " WHERE " & TabellaPers & "." & CampoCodice & "=" & CChrQ(Info)
                                Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                If Rs1.HasRows = True Then
                                    Do While Rs1.Read
                                        Nome = Rs1("Nome")
                                        Exit Do
                                    Loop
                                End If
                                Rs1.Close()
                            End If
                            Xml = Xml & "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(Nome) & "]]></ISTRUTTORE>"
                            ' The room is the description of the first sub-structure linked to
                            ' this schedule ID in the structure pivot. With no link an empty SALA
                            ' is written, so the element is always present.
                            SQL = "SELECT TOP 1 " & PivotTab & "." & NomeCampoIDAttivitaPT & ", Anagrafica_SubStrutture.Descrizione " &
                                        " FROM " & PivotTab & " INNER JOIN Anagrafica_SubStrutture ON " & PivotTab & ".Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " &
                                        " WHERE " & PivotTab & "." & NomeCampoIDAttivitaPT & "=" & IDAttivita
                            Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                            If Rs1.HasRows = True Then
                                Do While Rs1.Read
                                    Xml = Xml & "<SALA><![CDATA[" & StringaZeroSeNullo(Rs1("Descrizione")) & "]]></SALA>"
                                    Exit Do
                                Loop
                            Else
                                Xml = Xml & "<SALA></SALA>"
                            End If
                            Rs1.Close()

                            '*** Scadenza prenotazione
                            DisdettoDa = Nothing
                            ' The booking's start as one text value. The deadline is this moment
                            ' minus the web cancellation limit.
                            MyDate = Format(CDate(DataAttivita), "dd/MM/yyyy") & " " & Format(CDate(OraInizio), "HH:mm") 'in formato sql-server
                            ' Enroll non-zero means a confirmed booking. Enroll 0 is a
                            ' waiting-list entry: it keeps FlagCanc 1 with no deadline and instead
                            ' gets a queue position in the Else branch.
                            If Enroll <> 0 Then
                                ' A WebList of 0 blocks web cancellation outright, before any
                                ' deadline is worked out.
                                If WebList = 0 Then
                                    FlagCanc = 0
                                Else
                                    ' When the package or subscription allows cancellation only
                                    ' for web bookings, a booking whose Web_Pren is 0 becomes
                                    ' non-cancellable.
                                    If FlagCanc = 1 And CanSoloWeb <> 0 Then 'annullo l'opzione!!!! 
                                        If WebPrenotabile = 0 Then
                                            FlagCanc = 0
                                        End If
                                    End If
                                    If FlagCanc = 1 Then
                                        ' UMDisdetta 1 counts the limit in hours and 2 in minutes.
                                        ' For any other value no deadline is set, so FlagCanc
                                        ' stays 1 and ORADISD is empty.
                                        Select Case UMDisdetta
                                            Case 1
                                                ' Example: a 10:00 start with a limit of 24 hours
                                                ' gives a deadline of 10:00 on the previous day. If
                                                ' that moment has already passed, cancellation is
                                                ' refused.
                                                If DateAdd("h", -(LimiteDisdetta), MyDate) >= Now Then
                                                    DisdettoDa = Format(DateAdd("h", -(LimiteDisdetta), MyDate), "dd/MM/yyyy HH:mm") 'dataora scadenza
                                                Else
                                                    FlagCanc = 0
                                                End If
                                            Case 2
                                                ' Same rule in minutes. A 10:00 start with a limit
                                                ' of 90 gives 08:30 on the same day.
                                                If DateAdd("n", -(LimiteDisdetta), MyDate) >= Now Then
                                                    DisdettoDa = Format(DateAdd("n", -(LimiteDisdetta), MyDate), "dd/MM/yyyy HH:mm") 'dataora scadenza
                                                Else
                                                    FlagCanc = 0
                                                End If

                                        End Select
                                    End If
                                End If
                                ' The time-window adjustment applies only when a deadline exists.
                                ' Fascia_Web non-zero means cancellations are accepted only
                                ' between OraInizio_Can_Web and OraFine_Can_Web. Otherwise only
                                ' the end time can cut the deadline.
                                If FlagCanc = 1 And Not Nullo_Vuoto(DisdettoDa) Then
                                    '*** aggiungo per fascia oraria
                                    If WebFascia <> 0 Then
                                        If Not Nullo_Vuoto(WebOraInizioCan) Then
                                            ' Only the time of day is compared: each value is
                                            ' formatted to HH:mm and parsed back, which drops the
                                            ' date part.
                                            If CDate(Format(CDate(DisdettoDa), "HH:mm")) < CDate(Format(CDate(WebOraInizioCan), "HH:mm")) Then
                                                ' A deadline before the window opens moves to the
                                                ' end of the previous day's window. Example: with a
                                                ' window of 09:00 to 20:00, a deadline of 07:00
                                                ' becomes 20:00 on the day before.
                                                DisdettoDa = DateAdd("d", -1, DisdettoDa)
                                                If Not Nullo_Vuoto(WebOraFineCan) Then
                                                    DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " " & Format(CDate(WebOraFineCan), "HH:mm")
                                                Else
                                                    ' With no window end, the previous day is used up to
                                                    ' 23:59:59.
                                                    DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " 23:59:59"
                                                End If
                                                ' The moved deadline can already be in the past, in
                                                ' which case cancellation is refused.
                                                If CDate(DisdettoDa) < Now Then
                                                    FlagCanc = 0
                                                End If
                                            Else
                                                ' A deadline after the window closes is pulled back
                                                ' to the closing time on the same day. Example: a
                                                ' 22:00 deadline with a 20:00 close becomes 20:00.
                                                If Not Nullo_Vuoto(WebOraFineCan) AndAlso CDate(Format(CDate(DisdettoDa), "HH:mm")) > CDate(Format(CDate(WebOraFineCan), "HH:mm")) Then
                                                    DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " " & Format(CDate(WebOraFineCan), "HH:mm")
                                                    If CDate(DisdettoDa) < Now Then
                                                        FlagCanc = 0
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Without a time window, an end time alone still caps
                                            ' the deadline at that hour on the same day.
                                            If Not Nullo_Vuoto(WebOraFineCan) Then
                                                If CDate(Format(CDate(DisdettoDa), "HH:mm")) > CDate(Format(CDate(WebOraFineCan), "HH:mm")) Then
                                                    DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " " & Format(CDate(WebOraFineCan), "HH:mm")
                                                    If CDate(DisdettoDa) < Now Then
                                                        FlagCanc = 0
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    If FlagCanc = 1 Then
                                        ' The deadline is sent as text in the form "HH:mm del
                                        ' dd/MM/yyyy", for example "20:00 del" followed by the
                                        ' date. When cancellation is refused it is cleared, so
                                        ' ORADISD comes out empty.
                                        DisdettoDa = Format(CDate(DisdettoDa), "HH:mm") & " del " & Format(CDate(DisdettoDa), "dd/MM/yyyy")
                                    Else
                                        DisdettoDa = Nothing
                                    End If
                                End If
                                '*** Se scaduto ma avro' una aggiunta a pagamento non in pacch/abb mi segno da pagare
                                If FlagCanc = 1 Then
                                    ' Only bookings that still look cancellable, have no
                                    ' subscription or package code and have no ID_Aggiunta are
                                    ' checked for a separately paid add-on.
                                    If Nullo_Vuoto(CodAbbonamento) Then
                                        If FlagFrequenza = 0 And IDPacchettoAggiunta = 0 Then 'no aggiunta o frequenza in abb/pacchetto
                                            IDAggiunta = 0
                                            Fatto = 0
                                            ' The add-on is found through the column named by
                                            ' MsgRitorno, which holds this booking's ID. Only the
                                            ' first row is read, and with none IDAggiunta and
                                            ' Fatto stay 0.
                                            SQL = "SELECT ID, Fatto " &
                                                    " FROM Gestione_Aggiunte " &
                                                    " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND " & MsgRitorno & "=" & CStr(ID)
                                            Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                            If Rs1.HasRows = True Then
                                                Do While Rs1.Read
                                                    IDAggiunta = Rs1("ID")
                                                    Fatto = Rs1("Fatto")
                                                    Exit Do
                                                Loop
                                            End If
                                            Rs1.Close()
                                            ' Fatto 1 marks an add-on already turned into a sale.
                                            ' The sale is looked for as a Tipologia 3 entry whose
                                            ' Codice is the add-on ID and that has at least one
                                            ' payment.
                                            If Fatto = 1 Then
                                                SQL = "SELECT TOP 1 Gestione_Pagamenti.ID " &
                                                        " FROM Gestione_Vendite INNER JOIN Gestione_Pagamenti ON Gestione_Vendite.Cd_Transazione=Gestione_Pagamenti.Cd_Transazione " &
                                                        " WHERE Gestione_Vendite.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Vendite.Tipologia=3 AND Gestione_Vendite.Codice=" & IDAggiunta
                                                Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                                If Rs1.HasRows = True Then
                                                    Do While Rs1.Read
                                                        DisdettoDa = Nothing
                                                        ' A paid add-on replaces the cancellable state with
                                                        ' 2, and no deadline is reported.
                                                        FlagCanc = 2
                                                        Exit Do
                                                    Loop
                                                End If
                                                Rs1.Close()
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' The queue position is the number of waiting entries (Enroll 0)
                                ' for the same activity, schedule and date with a lower ID, plus
                                ' 1. Example: two earlier waiting entries give position 3.
                                Posizione = DCountQ("*", Tabella, "Enroll=0 And " & NomeCampoAttivitaPT & "=" & CChrQ(Attivita) & " And " & NomeCampoIDAttivitaPT & "=" & IDAttivita & " And Data_Prenotazione=" & Data_SqlQ(DataAttivita) & " And ID<" & ID, 0) + 1
                                ' The position goes into the description, for example "(A) pos. 3
                                ' - " followed by the activity name, which is written later as
                                ' DESATTIVITA.
                                Descrizione = "(A) pos. " & Posizione & " - " & Descrizione
                            End If


                            Xml = Xml & "<FLAGCANC>" & BW_CStr(FlagCanc) & "</FLAGCANC>"
                            Xml = Xml & "<ORADISD><![CDATA[" & StringaZeroSeNullo(DisdettoDa) & "]]></ORADISD>"
                            ' Looks for an add-on of this booking that is not yet done (Fatto 0).
                            ' Pagato is the constant 0, so a match writes IMPORTO as the add-on
                            ' cost and PAGATO 0.00. Without a match the defaults give 0.00 and
                            ' 1.00.
                            SQL = "Select 0 As Pagato, Gestione_Aggiunte.Costo_Aggiunta As Importo " &
                                        " FROM " & Tabella & " INNER JOIN Gestione_Aggiunte On " & Tabella & ".ID=Gestione_Aggiunte." & MsgRitorno &
                                        " WHERE " & Tabella & ".ID=" & ID & " And Gestione_Aggiunte.Fatto=0"
                            Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                            If Rs1.HasRows = True Then
                                Do While Rs1.Read
                                    PercPenale = Rs1("Importo")
                                    AddebitareDisdetta = Rs1("Pagato")
                                    Exit Do
                                Loop
                            End If
                            Rs1.Close()
                            ' The "#,##0.00" pattern gives two decimals, with separators taken
                            ' from the current culture.
                            Xml = Xml & "<IMPORTO>" & Format(PercPenale, "#,##0.00") & "</IMPORTO>"
                            Xml = Xml & "<PAGATO>" & Format(AddebitareDisdetta, "#,##0.00") & "</PAGATO>"
                        ' Facility bookings have no schedule ID, so IDORARIO is written empty.
                        ' IDAttivita here is the pivot booking ID from Booking_Clienti.
                        Case 4, 5, 6 'Booking
                            Xml = Xml & "<IDORARIO></IDORARIO>"
                            ' Staff are read from the agenda tables of all four staff kinds at
                            ' once. The first name returned by the union is used. For Tipo 4 this
                            ' never runs, because the query sets Vis_Addetto_Web to 0 for that
                            ' branch.
                            If VisAddettoWeb <> 0 Then
                                SQL = "Select Anagrafica_Istruttori.Nome " &
                                        " FROM Agenda_Istruttore INNER JOIN Anagrafica_Istruttori On Agenda_Istruttore.Codice_Istruttore=Anagrafica_Istruttori.Codice_Istruttore " &
                                                    " WHERE Agenda_Istruttore.ID_PivotPrenotazione=" & IDAttivita &
                                        " UNION ALL Select Anagrafica_Medici.Nome " &
                                        " FROM Agenda_Medico INNER JOIN Anagrafica_Medici On Agenda_Medico.Codice_Medico=Anagrafica_Medici.Codice_Medico " &
                                        " WHERE Agenda_Medico.ID_PivotPrenotazione=" & IDAttivita &
                                        " UNION ALL Select Anagrafica_Fisioterapisti.Nome " &
                                        " FROM Agenda_Fisioterapista INNER JOIN Anagrafica_Fisioterapisti On Agenda_Fisioterapista.Codice_Fisioterapista=Anagrafica_Fisioterapisti.Codice_Fisioterapista " &
                                        " WHERE Agenda_Fisioterapista.ID_PivotPrenotazione=" & IDAttivita &
                                        " UNION ALL Select Anagrafica_Estetisti.Nome " &
                                        " FROM Agenda_Estetista INNER JOIN Anagrafica_Estetisti On Agenda_Estetista.Codice_Estetista=Anagrafica_Estetisti.Codice_Estetista " &
                                        " WHERE Agenda_Estetista.ID_PivotPrenotazione=" & IDAttivita
                                Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                If Rs1.HasRows = True Then
                                    Do While Rs1.Read
                                        Nome = Rs1("Nome")
                                        Exit Do
                                    Loop
                                End If
                                Rs1.Close()
                            End If
                            Xml = Xml & "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(Nome) & "]]></ISTRUTTORE>"
                            ' For Tipo 4 the description already is the sub-structure, so SALA is
                            ' left empty. Tipo 5 and 6 take the first sub-structure linked to the
                            ' booking in Agenda_Struttura.
                            If Tipo = 4 Then
                                Xml = Xml & "<SALA></SALA>"
                            Else
                                SQL = "Select TOP 1 Agenda_Struttura.Cd_SubStruttura, Anagrafica_SubStrutture.Descrizione " &
                                    " FROM Agenda_Struttura INNER JOIN Anagrafica_SubStrutture On Agenda_Struttura.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " &
                                    " WHERE Agenda_Struttura.ID_PivotPrenotazione=" & IDAttivita
                                Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                If Rs1.HasRows = True Then
                                    Do While Rs1.Read
                                        Xml = Xml & "<SALA><![CDATA[" & StringaZeroSeNullo(Rs1("Descrizione")) & "]]></SALA>"
                                        Exit Do
                                    Loop
                                Else
                                    Xml = Xml & "<SALA></SALA>"
                                End If
                                Rs1.Close()
                            End If

                            '*** Scadenza prenotazione
                            DisdettoDa = Nothing
                            MyDate = Format(CDate(DataAttivita), "dd/MM/yyyy") & " " & Format(CDate(OraInizio), "HH:mm") 'in formato sql-server
                            ' There is no waiting-list branch here, since the query fixes Enroll
                            ' to -1 for these rows. The deadline rules match the course and
                            ' service branch: hours for unit 1, minutes for unit 2, and no
                            ' deadline for any other unit.
                            If WebList = 0 Then
                                FlagCanc = 0
                            Else
                                Select Case UMDisdetta
                                    Case 1
                                        If DateAdd("h", -(LimiteDisdetta), MyDate) >= Now Then
                                            DisdettoDa = Format(DateAdd("h", -(LimiteDisdetta), CDate(MyDate)), "dd/MM/yyyy HH:mm") 'dataora scadenza
                                        Else
                                            FlagCanc = 0
                                        End If
                                    Case 2
                                        If DateAdd("n", -(LimiteDisdetta), MyDate) >= Now Then
                                            DisdettoDa = Format(DateAdd("n", -(LimiteDisdetta), CDate(MyDate)), "dd/MM/yyyy HH:mm") 'dataora scadenza
                                        Else
                                            FlagCanc = 0
                                        End If

                                End Select
                                ' Unlike the course and service branch, the web-only check runs
                                ' after the deadline. It can therefore refuse cancellation even
                                ' when a deadline was already set, and that deadline is then
                                ' discarded by the FlagCanc check below.
                                If FlagCanc = 1 And CanSoloWeb <> 0 Then 'annullo anche l'opzione!!!!
                                    If WebPrenotabile = 0 Then
                                        FlagCanc = 0
                                    End If
                                End If
                            End If
                            '*** aggiungo per fascia oraria
                            If FlagCanc = 1 And Not Nullo_Vuoto(DisdettoDa) Then
                                ' Same time-window rules as for courses and services: a deadline
                                ' before the window opens moves to the previous day's close, a
                                ' deadline after the close is pulled back, and a moved deadline
                                ' already in the past refuses cancellation.
                                If WebFascia <> 0 Then
                                    If Not Nullo_Vuoto(WebOraInizioCan) Then
                                        If CDate(Format(CDate(DisdettoDa), "HH:mm")) < CDate(Format(CDate(WebOraInizioCan), "HH:mm")) Then
                                            DisdettoDa = DateAdd("d", -1, DisdettoDa)
                                            If Not Nullo_Vuoto(WebOraFineCan) Then
                                                DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " " & Format(CDate(WebOraFineCan), "HH:mm")
                                            Else
                                                DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " 23:59:59"
                                            End If
                                            If CDate(DisdettoDa) < Now Then
                                                FlagCanc = 0
                                            End If
                                        Else
                                            If Not Nullo_Vuoto(WebOraFineCan) AndAlso CDate(Format(CDate(DisdettoDa), "HH:mm")) > CDate(Format(CDate(WebOraFineCan), "HH:mm")) Then
                                                DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " " & Format(CDate(WebOraFineCan), "HH:mm")
                                                If CDate(DisdettoDa) < Now Then
                                                    FlagCanc = 0
                                                End If
                                            End If
                                        End If
                                    Else
                                        If Not Nullo_Vuoto(WebOraFineCan) Then
                                            If CDate(Format(CDate(DisdettoDa), "HH:mm")) > CDate(Format(CDate(WebOraFineCan), "HH:mm")) Then
                                                DisdettoDa = Format(CDate(DisdettoDa), "dd/MM/yyyy") & " " & Format(CDate(WebOraFineCan), "HH:mm")
                                                If CDate(DisdettoDa) < Now Then
                                                    FlagCanc = 0
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' Same output format, "HH:mm del dd/MM/yyyy". It is cleared when
                                ' cancellation was refused.
                                If FlagCanc = 1 Then
                                    DisdettoDa = Format(CDate(DisdettoDa), "HH:mm") & " del " & Format(CDate(DisdettoDa), "dd/MM/yyyy")
                                Else
                                    DisdettoDa = Nothing
                                End If
                            End If


                            '*** Se scaduto ma avro' una aggiunta a pagamento non in pacch/abb mi segno da pagare
                            If FlagCanc = 1 Then
                                If Nullo_Vuoto(CodAbbonamento) Then
                                    ' Same paid add-on check as above, but here the add-on is
                                    ' linked through the Singola column, which holds the pivot
                                    ' booking ID (IDAttivita) rather than the Booking_Clienti ID.
                                    If FlagFrequenza = 0 And IDPacchettoAggiunta = 0 Then 'no aggiunta o frequenza in abb/pacchetto
                                        IDAggiunta = 0
                                        Fatto = 0
                                        SQL = "SELECT ID, Fatto " &
                                                " FROM Gestione_Aggiunte " &
                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Singola=" & IDAttivita
                                        Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                        If Rs1.HasRows = True Then
                                            Do While Rs1.Read
                                                IDAggiunta = Rs1("ID")
                                                Fatto = Rs1("Fatto")
                                                Exit Do
                                            Loop
                                        End If
                                        Rs1.Close()
                                        If Fatto = 1 Then
                                            SQL = "SELECT TOP 1 Gestione_Pagamenti.ID " &
                                                    " FROM Gestione_Vendite INNER JOIN Gestione_Pagamenti ON Gestione_Vendite.Cd_Transazione=Gestione_Pagamenti.Cd_Transazione " &
                                                    " WHERE Gestione_Vendite.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Vendite.Tipologia=3 AND Gestione_Vendite.Codice=" & IDAggiunta
                                            ' Finding at least one payment for the Tipologia 3
                                            ' sale of this add-on sets FlagCanc to 2 and drops the
                                            ' deadline.
                                            Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                                            If Rs1.HasRows = True Then
                                                Do While Rs1.Read
                                                    DisdettoDa = Nothing
                                                    FlagCanc = 2
                                                    Exit Do
                                                Loop
                                            End If
                                            Rs1.Close()
                                        End If
                                    End If
                                End If
                            End If

                            Xml = Xml & "<FLAGCANC>" & BW_CStr(FlagCanc) & "</FLAGCANC>"
                            Xml = Xml & "<ORADISD><![CDATA[" & StringaZeroSeNullo(DisdettoDa) & "]]></ORADISD>"
                            ' Booking_Clienti is joined to Gestione_Aggiunte through the pivot
                            ' booking ID, and the row is picked by this client's booking ID.
                            ' Defaults and output follow the same rules as the course and service
                            ' branch.
                            SQL = "Select 0 As Pagato, Gestione_Aggiunte.Costo_Aggiunta As Importo " &
                                    " FROM Booking_Clienti INNER JOIN Gestione_Aggiunte On Booking_Clienti.ID_PivotPrenotazione=Gestione_Aggiunte.Singola " &
                                    " WHERE Booking_Clienti.ID=" & ID & " And Gestione_Aggiunte.Fatto=0"
                            Rs1 = GetReaderFromSQL(SQL, Nothing, 30)
                            If Rs1.HasRows = True Then
                                Do While Rs1.Read
                                    PercPenale = Rs1("Importo")
                                    AddebitareDisdetta = Rs1("Pagato")
                                    Exit Do
                                Loop
                            End If
                            Rs1.Close()
                            Xml = Xml & "<IMPORTO>" & Format(PercPenale, "#,##0.00") & "</IMPORTO>"
                            Xml = Xml & "<PAGATO>" & Format(AddebitareDisdetta, "#,##0.00") & "</PAGATO>"
                    End Select
                    '*** Denominazione senza orario
                    Xml = Xml & "<DESATTIVITA><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESATTIVITA>"
                    ' Every row produces exactly one ATTIVITA element, whatever its Tipo.
                    Xml = Xml & "</ATTIVITA>"
                Loop
            End If
            Rs.Close()

            Xml = Xml & "</PRENOTAZIONI>"
            ' The jump leaves the Try block, so the Finally block runs first and adds the outcome
            ' elements. The label is right before End Function, so the method then returns.
            GoTo EXIT_FUNCTION

        Catch ex As Exception
            ' Any exception ends the whole listing and marks the call as failed. The rows already
            ' written stay in the XML.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()
            ' Err.Number is read alongside the exception message in the same log line.
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Runs on success and on failure, so every call returns a CLIENTE document that ends
            ' with ESITO (1 or 0) and ERRMSG. ERRMSG is empty when no exception occurred.
            Xml = Xml & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Xml = Xml & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Xml = Xml & "</CLIENTE>"
            Prenotazioni_Cliente = Xml
            Rs = Nothing
            Rs1 = Nothing
            ' The global connection is closed whether the method succeeded or failed, so the next
            ' call opens it again.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
' Target of the jump taken after a successful run.
EXIT_FUNCTION:
    End Function
End Class
