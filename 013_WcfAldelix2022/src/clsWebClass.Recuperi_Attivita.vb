' Builds the XML-style reply a web client reads about a customer's make-up lessons, and the op
' code picks one of three requests. "1" lists the customer's active courses that take part in
' make-ups. "2" rebuilds one enrolment's or add-on's lesson calendar and counts its absences and
' usable make-up lessons. "3" lists the courses a given course can be made up in. The "2" path
' works in the shared table wTmp_OrariConsentitiWeb_SQL: it tags every row it inserts with a
' random session number drawn at the start of the call, then flags, trims, counts and deletes
' those rows in a fixed order. All queries use the shared connection cnGlob, which is opened on
' entry when needed and closed in Finally, and every reply ends with ESITO and ERRMSG so the
' caller can tell success from failure.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Security.Cryptography
Imports MailKit.Security
Imports MailKit.Net.Smtp
Imports MimeKit
Imports WcfAldelix2022.modCommonFun

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns the whole reply as one string rooted at ATTIVITA. Cliente, ID_Iscrizione and
    ''' ID_Aggiunta are ByRef, and the "1" and "2" paths assign to them, so the caller's variables
    ''' can change after the call. The IDs arrive as strings and are compared with 0 and passed to
    ''' CLng through late binding, so a non-numeric ID raises a conversion error that ends in the
    ''' Catch block.
    ''' </summary>
    Public Function Recuperi_Attivita(ByRef op As String, ByRef Cliente As String, ByRef ID_Iscrizione As String, ByRef ID_Aggiunta As String) As String
        Dim NomeFunzione As String = "Recuperi_Attivita"
        Dim VDataOggi As String = Format(Today, "dd/MM/yyyy")
        Dim Attivita As String
        ' Three readers are needed because "2" keeps rs open while rs1 is read, and keeps rs1 open
        ' while rs2 is read for the attendance lookup.
        Dim rs As SqlDataReader
        Dim rs1 As SqlDataReader
        Dim rs2 As SqlDataReader
        Dim MySQL As String
        Dim VSessione As Object
        Dim CorsoPiscina As Object
        Dim CorsoAttivitaGen As Object
        Dim Codice_Struttura As Object
        Dim Codice_StrutturaSost As Object
        Dim Descrizione As Object
        Dim Codice_Abbonamento As Object
        Dim DataInizio As Object
        Dim DataFine As Object
        Dim TipoIscrizione As Object
        ' Stays 0 unless a Max_Rec row is found, and 0 or DBNull leaves the calendar uncapped in
        ' the step after it is built.
        Dim MaxRec As Object
        ' Loaded from the enrolment row but reset to 0 before the calendar is built, so it ends as
        ' the number of lesson rows inserted for this session; being Short, a count past 32,767
        ' would overflow into the Catch.
        Dim Sedute As Short
        Dim DataReg As Object
        Dim DataScadenza As Object
        Dim ID_Pacchetto As Object
        Dim DaData As Object
        Dim AData As Object
        Dim GiornoSettimana As Object
        Dim DaOre As Object
        Dim AOre As Object
        Dim Durata As Object
        Dim NumRec As Object
        Dim NumGiornoSettimana As Object
        Dim DataIni As Object
        Dim DataFin As Object
        Dim NumFestivo As Object
        Dim ID_Corso As Object
        Dim NumeroVolteRec As Object
        Dim Codice_Iscrizione As Object
        ' Counts the earliest rows kept when the calendar is capped to MaxRec.
        Dim I As Object
        Dim PeriodoCancellazione As Object
        Dim TotRecAssenti As Object
        Dim TotRecLiberi As Object
        Dim InizioVal As Object
        Dim FineVal As Object
        Dim IDK As Object
        Dim Note As Object

        ' ID_Sessione is not declared in this method, so it is a field shared outside it and
        ' overwritten on each call. Every scratch row inserted in "2" carries this number, and
        ' every select, update and delete on the scratch table filters on it, so rows written
        ' under a different number are left alone.
        ID_Sessione = Genera_Random()
        ' A ready-made condition appended after WHERE or AND; the number goes in unquoted, which
        ' matches the unquoted value used in the INSERT statements.
        VSessione = " ID_Sessione=" & ID_Sessione

        ' The closing tags are added in Finally, so the reply is wrapped even when an exception
        ' cuts the work short.
        Attivita = "<ATTIVITA>"
        Try
            ' cnGlob is reused across calls, and the connection string is set only while it is
            ' closed, because SqlConnection does not allow ConnectionString to change on an open
            ' connection.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Both are shared with the Catch block and with Finally: a message left by an earlier
            ' call must not be reported again, and 1 is the success value that Catch turns to 0.
            MsgErrore = Nothing
            TuttoOK = 1
            ' An op other than "1", "2" or "3" matches no Case, so the reply then holds only ESITO
            ' 1 and an empty ERRMSG.
            Select Case op
                Case "1"
                    'Recuperi attivita
                    ' Tipo 1 rows come from enrolments, Tipo 2 from single-package add-ons and
                    ' Tipo 3 from multi-package add-ons. Only courses that appear in Recuperi are
                    ' listed, and UNION drops identical rows. An add-on with both package codes
                    ' filled appears once for each Tipo.
                    MySQL = "SELECT 1 AS Tipo, ID AS ID_Iscrizione, 0 AS ID_Aggiunta, Iscrizioni_Strutture.Codice_Abbonamento AS Codice, Iscrizioni_Strutture.Codice_Struttura, " _
                            & "Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Sedute, " _
                            & "Iscrizioni_Strutture.Codice_Struttura_Sost, Anagrafica_Corsi.Descrizione  " _
                            & "FROM Iscrizioni_Strutture INNER JOIN Anagrafica_Corsi ON Iscrizioni_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso  " _
                            & "WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Iscrizioni_Strutture.Scaduta=0 AND (Iscrizioni_Strutture.Data_Fine Is Not Null) " _
                            & "AND Iscrizioni_Strutture.Codice_Struttura In  " _
                            & "(SELECT DISTINCT Codice_Corso FROM Recuperi)  UNION SELECT 2 AS Tipo, 0 AS ID_Iscrizione, ID AS ID_Aggiunta, Gestione_Aggiunte.Codice_Pacchetto AS Codice, " _
                            & "Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, " _
                            & "Gestione_Aggiunte.Sedute, Gestione_Aggiunte.Codice_Struttura_Sost, Anagrafica_Corsi.Descrizione  " _
                            & "FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso  " _
                            & "WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Gestione_Aggiunte.Scaduta=0" _
                            & " AND (Gestione_Aggiunte.Data_Fine Is Not Null)" _
                            & " AND (Gestione_Aggiunte.Codice_Pacchetto Is Not Null AND Gestione_Aggiunte.Codice_Pacchetto<>'')" _
                            & " AND Gestione_Aggiunte.Codice_Struttura In  " _
                            & "(SELECT DISTINCT Codice_Corso FROM Recuperi)  " _
                            & "UNION SELECT 3 AS Tipo, 0 AS ID_Iscrizione, ID AS ID_Aggiunta, Gestione_Aggiunte.Codice_PacchettoM AS Codice, " _
                            & "Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, " _
                            & "Gestione_Aggiunte.Sedute, Gestione_Aggiunte.Codice_Struttura_Sost, Anagrafica_Corsi.Descrizione  " _
                            & "FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso  " _
                            & "WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Gestione_Aggiunte.Scaduta=0 AND (Gestione_Aggiunte.Data_Fine Is Not Null)" _
                            & " AND (Gestione_Aggiunte.Codice_PacchettoM Is Not Null AND Gestione_Aggiunte.Codice_PacchettoM<>'')" _
                            & " AND Gestione_Aggiunte.Codice_Struttura In  " _
                            & "(SELECT DISTINCT Codice_Corso FROM Recuperi)  " _
                            & "ORDER BY Anagrafica_Corsi.Descrizione"
                    ' One row comes back per enrolment or add-on, ordered by course description.
                    rs = GetReaderFromSQL(MySQL, Nothing, 30)
                    If rs.HasRows = True Then
                        Do While rs.Read()
                            ' These are the ByRef parameters, so each row overwrites them and
                            ' after the loop the caller holds the last row's IDs, or the values
                            ' passed in if there were no rows.
                            ID_Iscrizione = rs("ID_Iscrizione")
                            ID_Aggiunta = rs("ID_Aggiunta")
                            Codice_Struttura = rs("Codice_Struttura")
                            Descrizione = rs("Descrizione")
                            Codice_StrutturaSost = rs("Codice_Struttura_Sost")
                            Attivita = Attivita & "<CORSO>"
                            ' Only the description is wrapped in CDATA; the course code and the
                            ' two IDs are written as plain text.
                            Attivita = Attivita & "<IDCORSO>" + Codice_Struttura + "</IDCORSO>"
                            Attivita = Attivita & "<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>"
                            ' The constant columns in the query make IDISCR 0 for add-on rows and
                            ' IDAGG 0 for enrolment rows, so the caller can tell which ID to send
                            ' back with op "2" or "3".
                            Attivita = Attivita & "<IDISCR>" & BW_CStr(ID_Iscrizione) & "</IDISCR>"
                            Attivita = Attivita & "<IDAGG>" & BW_CStr(ID_Aggiunta) & "</IDAGG>"
                            Attivita = Attivita & "</CORSO>"
                        Loop
                    End If
                    rs.Close()

                ' Handles a single enrolment or add-on and emits one CORSO with its dates, its
                ' Max_Rec cap, an absence count and a make-up count, all worked out in the
                ' session's scratch rows.
                Case "2"
                    'Prenotazione attivita
                    MaxRec = 0
                    ' The pool-course and generic-activity codes from the settings are read first,
                    ' because the Max_Rec lookups below accept them as alternative course codes.
                    MySQL = "SELECT Corso_Piscina, Attivita_Generica " _
                            & " FROM Impostazioni_Funzionamento"

                    rs = GetReaderFromSQL(MySQL, Nothing, 30)
                    If rs.HasRows = True Then
                        Do While rs.Read()
                            CorsoPiscina = rs("Corso_Piscina")
                            CorsoAttivitaGen = rs("Attivita_Generica")
                            Exit Do
                        Loop
                    End If
                    rs.Close()

                    ' ID_Iscrizione wins when both IDs are set, and ID_Aggiunta is used only when
                    ' ID_Iscrizione is not above 0. Both queries also require the record to belong
                    ' to Cliente, so an ID of another customer returns no row and no CORSO is
                    ' written.
                    If ID_Iscrizione > 0 Then
                        MySQL = "SELECT 1 AS Tipo, ID AS ID_Iscrizione, 0 AS ID_Aggiunta, Iscrizioni_Strutture.Codice_Abbonamento AS Codice, Iscrizioni_Strutture.Codice_Struttura, " _
                                    & "Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Sedute, " _
                                    & "Iscrizioni_Strutture.Codice_Struttura_Sost, Anagrafica_Corsi.Descrizione  " _
                                    & "FROM Iscrizioni_Strutture INNER JOIN Anagrafica_Corsi ON Iscrizioni_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso  " _
                                    & "WHERE Iscrizioni_Strutture.ID=" & CLng(ID_Iscrizione) _
                                    & " AND Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente)
                        ' The enrolment's code is fetched on its own because the suspension check
                        ' for enrolments matches Gestione_Sospensioni on Codice_Iscrizione, not on
                        ' the ID.
                        Codice_Iscrizione = ParamSQL(1, "SELECT Codice_Iscrizione FROM Iscrizioni_Strutture WHERE ID=@p0", CLng(ID_Iscrizione))
                    Else
                        If ID_Aggiunta > 0 Then
                            ' This branch builds only a Tipo 2 row from Codice_Pacchetto, so in
                            ' this op Tipo comes back as 1 or 2.
                            MySQL = "SELECT 2 AS Tipo, 0 AS ID_Iscrizione, ID AS ID_Aggiunta, Gestione_Aggiunte.Codice_Pacchetto AS Codice, " _
                                        & "Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, " _
                                        & "Gestione_Aggiunte.Sedute, Gestione_Aggiunte.Codice_Struttura_Sost, Anagrafica_Corsi.Descrizione  " _
                                        & "FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso  " _
                                        & "WHERE Gestione_Aggiunte.ID=" & CLng(ID_Aggiunta) _
                                        & " AND Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente)
                        End If
                    End If
                    rs = GetReaderFromSQL(MySQL, Nothing, 30)
                    If rs.HasRows = True Then
                        Do While rs.Read()
                            Codice_Struttura = rs("Codice_Struttura")
                            Descrizione = rs("Descrizione")
                            Codice_StrutturaSost = rs("Codice_Struttura_Sost")
                            ' The dates are kept as dd/MM/yyyy strings for the reply and are
                            ' turned back into dates with CDate later, and CDate reads them under
                            ' the current culture, so the round trip relies on day-first parsing.
                            DataInizio = Format(rs("Data_Inizio"), "dd/MM/yyyy")
                            DataFine = Format(rs("Data_Fine"), "dd/MM/yyyy")
                            Sedute = rs("Sedute")
                            TipoIscrizione = rs("Tipo")
                            Codice_Abbonamento = rs("Codice")
                            ' The Max_Rec source depends on Tipo: the subscription table for
                            ' enrolments, the package table for single packages and the
                            ' multi-package table for Tipo 3. For 1 and 3 the row may match on the
                            ' course, its substitute or either settings code, and because TOP 1
                            ' has no ORDER BY, the server decides which of several matches is
                            ' used.
                            Select Case TipoIscrizione
                                Case 1
                                    MySQL = "SELECT TOP 1 Max_Rec " _
                                            & " FROM Abbonamenti_Strutture " _
                                            & " WHERE Codice_Abbonamento=" & CChrQ(Codice_Abbonamento) _
                                            & " AND (Codice_Struttura=" & CChrQ(Codice_Struttura) _
                                            & " OR Codice_Struttura=" & CChrQ(CorsoPiscina) _
                                            & " OR Codice_Struttura=" & CChrQ(CorsoAttivitaGen) _
                                            & " OR Codice_Struttura=" & CChrQ(Codice_StrutturaSost) & ")"
                                    rs1 = GetReaderFromSQL(MySQL, Nothing, 30)
                                    If rs1.HasRows = True Then
                                        Do While rs1.Read()
                                            ' Only the first row matters, so the loop reads one
                                            ' value and leaves.
                                            MaxRec = rs1("Max_Rec")
                                            Exit Do
                                        Loop
                                    End If
                                    rs1.Close()
                                Case 2
                                    MySQL = "SELECT TOP 1 Max_Rec " _
                                            & " FROM Anagrafica_Pacchetti " _
                                            & " WHERE Codice_Pacchetto=" & CChrQ(Codice_Abbonamento)
                                    rs1 = GetReaderFromSQL(MySQL, Nothing, 30)
                                    If rs1.HasRows = True Then
                                        Do While rs1.Read()
                                            MaxRec = rs1("Max_Rec")
                                            Exit Do
                                        Loop
                                    End If
                                    rs1.Close()
                                Case 3
                                    MySQL = "SELECT TOP 1 Max_Rec " _
                                            & " FROM Strutture_Pacchetti_Multipli" _
                                            & "  WHERE Codice_PacchettoM=" & CChrQ(Codice_Abbonamento) _
                                            & " AND (Codice_Struttura=" & CChrQ(Codice_Struttura) _
                                            & " OR Codice_Struttura=" & CChrQ(CorsoPiscina) _
                                            & " OR Codice_Struttura=" & CChrQ(CorsoAttivitaGen) _
                                            & " OR Codice_Struttura=" & CChrQ(Codice_StrutturaSost) & ")"
                                    rs1 = GetReaderFromSQL(MySQL, Nothing, 30)
                                    If rs1.HasRows = True Then
                                        Do While rs1.Read()
                                            MaxRec = rs1("Max_Rec")
                                            Exit Do
                                        Loop
                                    End If
                                    rs1.Close()
                            End Select

                            ' This CORSO stays open until ASSENZE and NUMREC are appended further
                            ' down.
                            Attivita = Attivita & "<CORSO>"
                            Attivita = Attivita & "<IDCORSO>" + Codice_Struttura + "</IDCORSO>"
                            Attivita = Attivita & "<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>"
                            Attivita = Attivita & "<DATAINIZIO>" + DataInizio + "</DATAINIZIO>"
                            Attivita = Attivita & "<DATAFINE>" + DataFine + "</DATAFINE>"
                            Attivita = Attivita & "<MAXREC>" & BW_CStr(MaxRec) & "</MAXREC>"

                            ' From here on, Sedute counts the inserted lesson rows that the cap
                            ' below is checked against.
                            Sedute = 0

                            ' Lists the customer's enrolled weekly slots (Enroll<>0) for this
                            ' enrolment or add-on. The add-on version also joins Gestione_Aggiunte
                            ' to bring ID_Pacchetto, which decides how suspensions are matched;
                            ' the enrolment version returns a constant 0 for it.
                            If ID_Iscrizione > 0 Then
                                MySQL = "SELECT DISTINCT Clienti_Frequenze_Corsi.ID_Corso, Clienti_Frequenze_Corsi.Codice_Corso, " _
                                    & "Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, " _
                                    & "Orario_Istruttori_Corsi.DaData, Orario_Istruttori_Corsi.AData, Anagrafica_Corsi.Tolleranza, " _
                                    & "Clienti_Frequenze_Corsi.Data_Reg, Clienti_Frequenze_Corsi.Data_Scadenza, 0 AS ID_Pacchetto  " _
                                    & "FROM Clienti_Frequenze_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Frequenze_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso  " _
                                    & "WHERE Clienti_Frequenze_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                    & " AND Clienti_Frequenze_Corsi.Enroll<>0" _
                                    & " AND Clienti_Frequenze_Corsi.ID_Iscrizione=" & CLng(ID_Iscrizione) _
                                    & " ORDER BY Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre"
                            Else
                                If ID_Aggiunta > 0 Then
                                    MySQL = "SELECT DISTINCT Clienti_Frequenze_Corsi.ID_Corso, Clienti_Frequenze_Corsi.Codice_Corso, " _
                                        & "Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, " _
                                        & "Orario_Istruttori_Corsi.DaData, Orario_Istruttori_Corsi.AData, Anagrafica_Corsi.Tolleranza, " _
                                        & "Clienti_Frequenze_Corsi.Data_Reg, Clienti_Frequenze_Corsi.Data_Scadenza, Gestione_Aggiunte.ID_Pacchetto  " _
                                        & "FROM Clienti_Frequenze_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Frequenze_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso INNER JOIN Gestione_Aggiunte ON Clienti_Frequenze_Corsi.ID_Aggiunta=Gestione_Aggiunte.ID  " _
                                        & "WHERE Clienti_Frequenze_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Clienti_Frequenze_Corsi.Enroll<>0" _
                                        & " AND Clienti_Frequenze_Corsi.ID_Aggiunta=" & CLng(ID_Aggiunta) _
                                        & " ORDER BY Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre"
                                End If
                            End If
                            rs1 = GetReaderFromSQL(MySQL, Nothing, 30)
                            If rs1.HasRows = True Then
                                Do While rs1.Read()
                                    ' NumRec is 1 for every slot when the weekday alignment runs,
                                    ' so a start date already on the slot's weekday is kept and
                                    ' the +7 branch is not reached; NumRec is set back to 1 on the
                                    ' next row.
                                    NumRec = 1
                                    ID_Corso = rs1("ID_Corso")
                                    Codice_Struttura = rs1("Codice_Corso")
                                    DaOre = rs1("DaOre")
                                    AOre = rs1("AOre")
                                    GiornoSettimana = rs1("GiornoSettimana")
                                    DaData = rs1("DaData")
                                    AData = rs1("AData")
                                    Durata = rs1("Tolleranza")
                                    DataReg = rs1("Data_Reg")
                                    DataScadenza = rs1("Data_Scadenza")
                                    ID_Pacchetto = rs1("ID_Pacchetto")
                                    ' The lesson window is the overlap of the two periods: the
                                    ' later of the two starts and the earlier of the two ends. An
                                    ' enrolment running from day 1 to day 300 and a slot valid
                                    ' from day 15 to day 250 give day 15 to day 250.
                                    If CDate(DataInizio) >= CDate(DaData) Then
                                        DataIni = DataInizio
                                    Else
                                        DataIni = DaData
                                    End If
                                    If CDate(DataFine) >= CDate(AData) Then
                                        DataFin = AData
                                    Else
                                        DataFin = DataFine
                                    End If
                                    ' Weekday with vbMonday numbers Monday 1 through Sunday 7, and
                                    ' GiornoSettimana is compared on that scale. A Thursday start
                                    ' (4) for a Tuesday slot (2) moves 7-4+2 = 5 days to the next
                                    ' Tuesday, and a Monday start (1) for a Wednesday slot (3)
                                    ' moves 2 days.
                                    NumGiornoSettimana = Weekday(DataIni, vbMonday)
                                    If NumGiornoSettimana < GiornoSettimana Then
                                        DataIni = DateAdd(DateInterval.Day, (GiornoSettimana - NumGiornoSettimana), DataIni)
                                    ElseIf NumGiornoSettimana = GiornoSettimana Then
                                        If NumRec = 1 Then
                                            DataIni = DataIni
                                        Else
                                            DataIni = DateAdd(DateInterval.Day, 7, DataIni)
                                        End If
                                    Else
                                        DataIni = DateAdd(DateInterval.Day, (7 - NumGiornoSettimana) + GiornoSettimana, DataIni)
                                    End If
                                    NumRec = 0
                                    ' The bound is inclusive, so a lesson falling on the last day
                                    ' of the window still counts, and each pass steps exactly one
                                    ' week.
                                    Do While DataIni <= DataFin
                                        ' The row's registration and expiry dates bound which
                                        ' weeks count, and a null or empty value means no limit on
                                        ' that side. OrElse skips the date comparison when the
                                        ' value is empty, so a null is never compared.
                                        If (Nullo_Vuoto(DataReg) = True OrElse DataReg <= DataIni) And (Nullo_Vuoto(DataScadenza) = True OrElse DataScadenza >= DataIni) Then
                                            NumFestivo = 0
                                            ' A date is dropped if it is a holiday for this
                                            ' course, start time and slot.
                                            If Giorno_Festivo(1, DataIni, Codice_Struttura, DaOre, ID_Corso, 0) Then
                                                NumFestivo = 1
                                            End If
                                            If NumFestivo = 0 Then
                                                ' Suspensions are matched on the enrolment code for
                                                ' enrolments. For add-ons they are matched on the
                                                ' add-on's own ID when ID_Pacchetto is 0, and on the
                                                ' package ID otherwise. A suspension with no end
                                                ' date covers every date from its start onward.
                                                If ID_Iscrizione > 0 Then
                                                    If DCountQ("*", "Gestione_Sospensioni", "Codice_Iscrizione=" & CChrQ(Codice_Iscrizione) & " And Data_Inizio_Sospensione<=" & Data_SqlQ(DataIni) & " And (Data_Fine_Sospensione Is Null Or Data_Fine_Sospensione>=" & Data_SqlQ(DataIni) & ")", 0) > 0 Then
                                                        NumFestivo = 1
                                                    End If
                                                ElseIf ID_Aggiunta > 0 Then
                                                    If ID_Pacchetto = 0 Then
                                                        If DCountQ("*", "Gestione_Sospensioni", "ID_Aggiunta=" & Num_SqlQ(ID_Aggiunta) & " And Data_Inizio_Sospensione<=" & Data_SqlQ(DataIni) & " And (Data_Fine_Sospensione Is Null Or Data_Fine_Sospensione>=" & Data_SqlQ(DataIni) & ")", 0) > 0 Then
                                                            NumFestivo = 1
                                                        End If
                                                    Else
                                                        If DCountQ("*", "Gestione_Sospensioni", "ID_Pacchetto=" & Num_SqlQ(ID_Pacchetto) & " And Data_Inizio_Sospensione<=" & Data_SqlQ(DataIni) & " And (Data_Fine_Sospensione Is Null Or Data_Fine_Sospensione>=" & Data_SqlQ(DataIni) & ")", 0) > 0 Then
                                                            NumFestivo = 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Tipo 0 marks a scheduled lesson. Codice receives the
                                            ' customer, Codice_Iscrizione receives the course
                                            ' code, ID_Intervallo the slot ID and Periodo the
                                            ' course Tolleranza, and the later steps read these
                                            ' columns back under that meaning.
                                            If NumFestivo = 0 Then
                                                MySQL = "INSERT INTO wTmp_OrariConsentitiWeb_SQL (Tipo, Codice, Codice_Iscrizione, ID_Intervallo, " _
                                                    & "DataRif, Ora_Inizio, Ora_Fine, Periodo, ID_Sessione)  " _
                                                    & "VALUES(0, " & CChrQ(Cliente) _
                                                    & ", " & CChrQ(Codice_Struttura) _
                                                    & ", " & Num_SqlQ(ID_Corso) _
                                                    & ", " & Data_SqlQ(DataIni) _
                                                    & ", " & Ora_SqlQ(DaOre) _
                                                    & ", " & Ora_SqlQ(AOre) _
                                                    & ", " & Num_SqlQ(Durata) _
                                                    & ", " & ID_Sessione & ")"
                                                RunCommandFromSQL(MySQL, Nothing, 30)
                                                Sedute = Sedute + 1
                                            End If
                                        End If
                                        DataIni = DateAdd(DateInterval.Day, 7, DataIni)
                                    Loop
                                Loop
                            Else
                                NumFestivo = 1
                            End If
                            rs1.Close()
                            ' IsDBNull is tested first with AndAlso, so DBNull never reaches the
                            ' numeric comparisons. With Sedute 12 and MaxRec 8, the 8 earliest
                            ' rows by date and start time are flagged and the other 4 are deleted.
                            If Not IsDBNull(MaxRec) AndAlso MaxRec > 0 AndAlso Sedute > MaxRec Then
                                I = 1
                                MySQL = "SELECT IDK, APrenotazione " _
                                        & " FROM wTmp_OrariConsentitiWeb_SQL " _
                                        & " WHERE " & VSessione _
                                        & " ORDER BY DataRif, Ora_Inizio"
                                rs1 = GetReaderFromSQL(MySQL, Nothing, 30)
                                If rs1.HasRows = True Then
                                    Do While rs1.Read() And I <= MaxRec
                                        MySQL = "UPDATE wTmp_OrariConsentitiWeb_SQL " _
                                                & " SET APrenotazione=1 " _
                                                & " WHERE IDK=" & rs1("IDK")
                                        RunCommandFromSQL(MySQL, Nothing, 30)
                                        I = I + 1
                                    Loop
                                End If
                                rs1.Close()
                                ' Only Tipo 0 rows exist at this point, because make-up rows are
                                ' inserted later, so this delete removes only the lessons beyond
                                ' the cap.
                                MySQL = "DELETE FROM wTmp_OrariConsentitiWeb_SQL " _
                                        & " WHERE " & VSessione _
                                        & " AND APrenotazione=0"
                                RunCommandFromSQL(MySQL, Nothing, 30)
                            End If

                            'Aggiorno con assenze
                            '*********************************************************************
                            MySQL = " UPDATE wTmp_OrariConsentitiWeb_SQL " _
                                    & " SET wTmp_OrariConsentitiWeb_SQL.Prenotato=1, " _
                                    & "wTmp_OrariConsentitiWeb_SQL.Notes=Clienti_Assenze_Corsi.Note_Assenza " _
                                    & " FROM wTmp_OrariConsentitiWeb_SQL INNER JOIN Clienti_Assenze_Corsi ON wTmp_OrariConsentitiWeb_SQL.ID_Intervallo=Clienti_Assenze_Corsi.ID_Corso " _
                                    & " WHERE " & VSessione _
                                    & " AND wTmp_OrariConsentitiWeb_SQL.Tipo=0 AND Clienti_Assenze_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                    & " AND wTmp_OrariConsentitiWeb_SQL.DataRif=Clienti_Assenze_Corsi.Data_Assenza"
                            ' Recorded absences are matched on slot ID and date and marked
                            ' Prenotato=1 with the absence note. Because this runs before the
                            ' past-date pass, those rows are no longer at 0 and that pass skips
                            ' them.
                            RunCommandFromSQL(MySQL, Nothing, 30)

                            ' Make-up records for the same enrolment or add-on, each producing at
                            ' most one scratch row.
                            If ID_Iscrizione > 0 Then
                                MySQL = "SELECT DISTINCT Clienti_Recuperi_Corsi.ID_Corso, Clienti_Recuperi_Corsi.Codice_Corso, " _
                                    & "Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, " _
                                    & "Clienti_Recuperi_Corsi.Data_Inizio, Clienti_Recuperi_Corsi.Data_Fine, Anagrafica_Corsi.Tolleranza, " _
                                    & "Clienti_Recuperi_Corsi.Note_Recupero  " _
                                    & "FROM Clienti_Recuperi_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Recuperi_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso  " _
                                    & "WHERE Clienti_Recuperi_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                    & " AND Clienti_Recuperi_Corsi.ID_Iscrizione=" & CLng(ID_Iscrizione) _
                                    & " ORDER BY Clienti_Recuperi_Corsi.Data_Inizio, Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre"
                            Else
                                If ID_Aggiunta > 0 Then
                                    MySQL = "SELECT DISTINCT Clienti_Recuperi_Corsi.ID_Corso, Clienti_Recuperi_Corsi.Codice_Corso, " _
                                        & "Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, " _
                                        & "Clienti_Recuperi_Corsi.Data_Inizio, Clienti_Recuperi_Corsi.Data_Fine, Anagrafica_Corsi.Tolleranza, " _
                                        & "Clienti_Recuperi_Corsi.Note_Recupero  " _
                                        & "FROM Clienti_Recuperi_Corsi INNER JOIN Orario_Istruttori_Corsi ON Clienti_Recuperi_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso  " _
                                        & "WHERE Clienti_Recuperi_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Clienti_Recuperi_Corsi.ID_Aggiunta=" & CLng(ID_Aggiunta) _
                                        & " ORDER BY Clienti_Recuperi_Corsi.Data_Inizio, Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre"
                                End If
                            End If
                            rs1 = GetReaderFromSQL(MySQL, Nothing, 30)
                            If rs1.HasRows = True Then
                                Do While rs1.Read()
                                    Codice_Struttura = rs1("Codice_Corso")
                                    ID_Corso = rs1("ID_Corso")
                                    DaOre = rs1("DaOre")
                                    AOre = rs1("AOre")
                                    GiornoSettimana = rs1("GiornoSettimana")
                                    ' The start and end now come from the make-up record itself,
                                    ' not from the enrolment window.
                                    DataIni = rs1("Data_Inizio")
                                    AData = rs1("Data_Fine")
                                    Durata = rs1("Tolleranza")
                                    Note = rs1("Note_Recupero")
                                    ' The alignment uses the same weekday formula as above: a
                                    ' Saturday start (6) for a Monday slot (1) moves 7-6+1 = 2
                                    ' days.
                                    NumGiornoSettimana = Weekday(DataIni, vbMonday)
                                    If NumGiornoSettimana < GiornoSettimana Then
                                        DataIni = DateAdd(DateInterval.Day, (GiornoSettimana - NumGiornoSettimana), DataIni)
                                    Else
                                        If NumGiornoSettimana = GiornoSettimana Then
                                            DataIni = DataIni
                                        Else
                                            DataIni = DateAdd(DateInterval.Day, (7 - NumGiornoSettimana) + GiornoSettimana, DataIni)
                                        End If
                                    End If
                                    ' The row is inserted as Tipo 1 only if the first matching
                                    ' weekday falls on or before the make-up's end date, and it
                                    ' carries the make-up note.
                                    If CDate(DataIni) <= CDate(AData) Then
                                        MySQL = "INSERT INTO wTmp_OrariConsentitiWeb_SQL (Tipo, Codice, Codice_Iscrizione, ID_Intervallo, " _
                                            & "Datarif, Ora_Inizio, Ora_Fine, Periodo, Notes, ID_Sessione)  " _
                                            & "VALUES(1, " & CChrQ(Cliente) _
                                            & ", " & CChrQ(Codice_Struttura) _
                                            & ", " & Num_SqlQ(ID_Corso) _
                                            & ", " & Data_SqlQ(DataIni) _
                                            & ", " & Ora_SqlQ(DaOre) _
                                            & ", " & Ora_SqlQ(AOre) _
                                            & ", " & Num_SqlQ(Durata) _
                                            & "," & CChrQ(Note) _
                                            & ", " & ID_Sessione & ")"
                                        RunCommandFromSQL(MySQL, Nothing, 30)
                                    End If
                                Loop
                            End If
                            rs1.Close()

                            'Aggiorno con prenotazioni
                            '*********************************************************************
                            MySQL = "SELECT IDK, Tipo, Codice, Codice_Iscrizione, ID_Intervallo, Datarif, Ora_Inizio, Ora_Fine, Periodo " _
                                    & " FROM wTmp_OrariConsentitiWeb_SQL " _
                                    & " WHERE " & VSessione _
                                    & " AND Prenotato=0 AND Datarif<=" & Data_SqlQ((Today)) _
                                    & " ORDER BY Datarif"
                            ' Only rows still at Prenotato=0 and dated today or earlier are
                            ' checked; future rows keep 0.
                            rs1 = GetReaderFromSQL(MySQL, Nothing, 30)
                            If rs1.HasRows = True Then
                                Do While rs1.Read()
                                    IDK = rs1("IDK")
                                    ' Cliente is ByRef, so the caller's variable receives this
                                    ' value, which is the Codice column filled from Cliente on
                                    ' insert. Codice_Struttura takes the course code stored in the
                                    ' Codice_Iscrizione column.
                                    Cliente = rs1("Codice")
                                    Codice_Struttura = rs1("Codice_Iscrizione")
                                    DataIni = rs1("Datarif")
                                    Durata = rs1("Periodo")
                                    ' A course with no Tolleranza falls back to AnticipoPren from
                                    ' Impostazioni_Funzionamento.
                                    If Durata = 0 Then
                                        Durata = DLookUpQ("AnticipoPren", "Impostazioni_Funzionamento", "(1=1)")
                                    End If
                                    ' The attendance window opens Durata minutes before the start
                                    ' and closes at the end, so an 18:00–19:00 lesson with 15
                                    ' gives 17:45 to 19:00.
                                    InizioVal = DateAdd(DateInterval.Minute, -Durata, rs1("Ora_Inizio"))
                                    FineVal = rs1("Ora_Fine")

                                    'Elimino le prenotazioni che hanno effetuato un'ingresso
                                    '*********************************************************************
                                    PeriodoCancellazione = 0
                                    ' Looks for an entry by the same customer, on the same date,
                                    ' for the same course, with its time inside the window, and
                                    ' keeps the first ID_Presenza found.
                                    MySQL = "SELECT Presenze.ID_Presenza " _
                                            & " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza " _
                                            & " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) _
                                            & " AND Presenze.Data_Presenza=" & Data_SqlQ(DataIni) _
                                            & " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Codice_Struttura) _
                                            & " AND Presenze_Strutture.Ora_Presenza BETWEEN " & Ora_SqlQ(InizioVal) _
                                            & " AND " & Ora_SqlQ(FineVal)
                                    rs2 = GetReaderFromSQL(MySQL, Nothing, 30)
                                    If rs2.HasRows = True Then
                                        Do While rs2.Read()
                                            PeriodoCancellazione = rs2("ID_Presenza")
                                            Exit Do
                                        Loop
                                    End If
                                    rs2.Close()

                                    ' A matching entry sets Prenotato=2 (attended). With no entry
                                    ' the row is set to 1, and a Tipo 0 lesson also gets the
                                    ' unjustified-absence note. The test relies on ID_Presenza
                                    ' being above 0.
                                    If PeriodoCancellazione > 0 Then
                                        MySQL = "UPDATE wTmp_OrariConsentitiWeb_SQL " _
                                                & " SET Prenotato=2 " _
                                                & " WHERE IDK=" & IDK
                                        RunCommandFromSQL(MySQL, Nothing, 30)
                                    Else
                                        If rs1("Tipo") = 1 Then
                                            MySQL = "UPDATE wTmp_OrariConsentitiWeb_SQL " _
                                                 & " SET Prenotato=1 " _
                                                 & " WHERE IDK=" & IDK
                                            RunCommandFromSQL(MySQL, Nothing, 30)
                                        Else
                                            MySQL = "UPDATE wTmp_OrariConsentitiWeb_SQL " _
                                                    & " SET Prenotato=1, Notes='Assenza non giustificata' " _
                                                    & " WHERE IDK=" & IDK
                                            RunCommandFromSQL(MySQL, Nothing, 30)
                                        End If
                                    End If
                                Loop
                            End If
                            rs1.Close()

                            'Elimino le prenotazioni fatte dall'utente
                            '*********************************************************************
                            MySQL = "DELETE FROM wTmp_OrariConsentitiWeb_SQL " _
                                    & " WHERE Codice_Cliente=" & CChrQ(Cliente) _
                                    & " AND Tipo=1 AND Prenotato=1 AND " _
                                    & VSessione
                            ' Removes the Tipo 1 rows set to 1 in the pass above, that is the past
                            ' make-up slots with no matching entry; Tipo 0 rows set to 1 stay so
                            ' they are counted as absences.
                            RunCommandFromSQL(MySQL, Nothing, 30)

                            'Calcolo delle prenotazioni confermate
                            '*********************************************************************
                            TotRecAssenti = DCountQ("*", "wTmp_OrariConsentitiWeb_SQL", VSessione & " And Tipo=0 And Prenotato=1", 0)
                            'Calcolo dei recuperi disponibili
                            '*********************************************************************
                            TotRecLiberi = DCountQ("*", "wTmp_OrariConsentitiWeb_SQL", VSessione & " And ((Tipo=1 And Prenotato=2) OR (Tipo=1 And Prenotato=0))", 0)
                            ' ASSENZE counts Tipo 0 rows at 1, meaning recorded absences plus past
                            ' lessons with no entry. NUMREC counts Tipo 1 rows at 2 (attended) or
                            ' 0 (not yet due). Two recorded absences and one missed lesson give
                            ' ASSENZE 3, and one attended plus one future make-up give NUMREC 2.
                            Attivita = Attivita & "<ASSENZE>" & BW_CStr(TotRecAssenti) & "</ASSENZE>"
                            Attivita = Attivita & "<NUMREC>" & BW_CStr(TotRecLiberi) & "</NUMREC>"
                            Attivita = Attivita & "</CORSO>"
                            ' Only the first header row is processed, so at most one CORSO is
                            ' written.
                            Exit Do
                        Loop
                    End If
                    rs.Close()

                    ' This cleanup of all the session's rows runs only when the branch finishes;
                    ' an exception jumps to Catch before it, and Finally does not repeat it.
                    MySQL = "DELETE FROM wTmp_OrariConsentitiWeb_SQL WHERE " _
                            & VSessione
                    RunCommandFromSQL(MySQL, Nothing, 30)

                ' Writes the chosen course first and then each course it can be made up in, all as
                ' CORSO elements, so the caller tells the first from the others only by position.
                Case "3"
                    'Prenotazione attivita
                    If ID_Iscrizione > 0 Then
                        MySQL = "SELECT 1 AS Tipo, ID AS ID_Iscrizione, 0 AS ID_Aggiunta, Iscrizioni_Strutture.Codice_Abbonamento AS Codice, Iscrizioni_Strutture.Codice_Struttura, " _
                                & "Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Sedute, " _
                                & "Iscrizioni_Strutture.Codice_Struttura_Sost, Anagrafica_Corsi.Descrizione  " _
                                & "FROM Iscrizioni_Strutture INNER JOIN Anagrafica_Corsi ON Iscrizioni_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso  " _
                                & "WHERE Iscrizioni_Strutture.ID=" & CLng(ID_Iscrizione) _
                                & " AND Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente)
                    Else
                        If ID_Aggiunta > 0 Then
                            MySQL = "SELECT 2 AS Tipo, 0 AS ID_Iscrizione, ID AS ID_Aggiunta, Gestione_Aggiunte.Codice_Pacchetto AS Codice, " _
                                    & "Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, " _
                                    & "Gestione_Aggiunte.Sedute, Gestione_Aggiunte.Codice_Struttura_Sost, Anagrafica_Corsi.Descrizione  " _
                                    & "FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso  " _
                                    & "WHERE Gestione_Aggiunte.ID=" & CLng(ID_Aggiunta) _
                                    & " AND Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente)
                        End If
                    End If
                    rs = GetReaderFromSQL(MySQL, Nothing, 30)
                    If rs.HasRows = True Then
                        ' Only the first row is used, and its Codice_Struttura is the key for the
                        ' next query.
                        Do While rs.Read()
                            Codice_Struttura = rs("Codice_Struttura")
                            Descrizione = rs("Descrizione")
                            Attivita = Attivita & "<CORSO>"
                            Attivita = Attivita & "<IDCORSO>" + Codice_Struttura + "</IDCORSO>"
                            Attivita = Attivita & "<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>"
                            Attivita = Attivita & "</CORSO>"
                            Exit Do
                        Loop
                    End If
                    rs.Close()

                    ' Make-up courses linked to that course in Corsi_Recuperi are listed by
                    ' description.
                    MySQL = "SELECT Corsi_Recuperi.Codice_Corso_Rec, Anagrafica_Corsi.Descrizione  " _
                            & "FROM Corsi_Recuperi INNER JOIN Anagrafica_Corsi ON Corsi_Recuperi.Codice_Corso_Rec=Anagrafica_Corsi.Codice_Corso  " _
                            & "WHERE Corsi_Recuperi.Codice_Corso=" & CChrQ(Codice_Struttura) _
                            & " ORDER BY Anagrafica_Corsi.Descrizione"
                    rs = GetReaderFromSQL(MySQL, Nothing, 30)
                    If rs.HasRows = True Then
                        Do While rs.Read()
                            Codice_Struttura = rs("Codice_Corso_Rec")
                            Descrizione = rs("Descrizione")
                            Attivita = Attivita & "<CORSO>"
                            Attivita = Attivita & "<IDCORSO>" + Codice_Struttura + "</IDCORSO>"
                            Attivita = Attivita & "<DESC><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESC>"
                            Attivita = Attivita & "</CORSO>"
                        Loop
                    End If
                    rs.Close()

            End Select
        Catch e As Exception
            ' The reply keeps whatever was appended before the failure, followed by ESITO 0 and
            ' the message.
            TuttoOK = 0
            MsgErrore = e.Message.ToString
            Call WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' ESITO is 1 or 0, and ERRMSG is empty on success because MsgErrore was reset to
            ' Nothing.
            Attivita = Attivita & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Attivita = Attivita & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Attivita = Attivita & "</ATTIVITA>"
            ' Assigning to the function name sets the return value, and doing it in Finally covers
            ' both the success and the failure path.
            Recuperi_Attivita = Attivita
            rs = Nothing
            rs1 = Nothing
            rs2 = Nothing
            ' The shared connection is closed after every call, so the next call reopens it at the
            ' top.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function
End Class
