' Checks whether a requested booking fits configured rules: whether its start time and weekday
' fall inside the allowed bands, whether the client already holds an overlapping booking, and what
' start date a configured period gives. Verifica_Prenotazione_FasceOrarie applies band tables
' layer by layer and returns 1 or 0. Verifica_Prenotazioni_Contemporanee searches course, service
' and structure bookings in that order and returns a message for the first overlap.
' Cerca_Data_Inizio derives a period start from Intervalli_DD. Each of the three opens the shared
' cnGlob connection on demand and, on failure, stores the text in MsgErrore and writes it through
' WriteLog; Id_Numerico turns identifiers into Long before they are placed in SQL text.
Imports System.ServiceModel.Activation
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports MimeKit

Partial Public Class clsWebClass
    ''' <summary>
    ''' The op argument selects the rule set. With 1, Abbonamento holds a subscription code; with 2,
    ''' Aggiunta holds an add-on ID whose packages are checked, followed by the add-on's own bands;
    ''' with 3, Abbonamento holds a package code. The result is 1 when every applicable check passes
    ''' and 0 otherwise, including after an exception. Attivita is ByRef, so when case 2 fills it
    ''' in, the caller sees the new value.
    ''' </summary>
    Private Function Verifica_Prenotazione_FasceOrarie(ByRef op As Object, ByRef Cliente As Object, ByRef Datarif As Object, ByRef DaOre As Object, ByRef AOre As Object, ByRef Abbonamento As Object, ByRef Aggiunta As Object, ByRef Attivita As Object) As Short
        Const NomeFunzione As String = "Verifica_Prenotazione_FasceOrarie"
        Dim rsLocal As SqlDataReader
        Dim strSelect As String
        ' ***************** *
        Dim Validata As Short
        ' FirstDayOfWeek.Monday numbers the days from 1 for Monday to 7 for Sunday, so a Wednesday
        ' gives 3; this must match the DDSettimana values stored in the Giorni_DD tables.
        Dim DDSettimana As Short
        Dim CdPacchetto As Object
        Dim CdPacchettoM As Object

        ' Cdstm receives the structure code of the add-on in case 2 and is used only when Attivita
        ' comes in empty.
        Dim Cdstm As Object
        '********************  

        Try

            ' Validata starts at 1 and can only drop to 0. Each later check is guarded by Validata
            ' = 1, so the first failing layer skips the queries after it.
            Validata = 1

            '******************* Let il giorno della settimana specificata in Datarif
            '* Cerco subito il G.d.s perchè mi serve anche all'interno della Select Case
            DDSettimana = Weekday(CDate(Datarif), FirstDayOfWeek.Monday)

            ' The shared connection is reopened with strConnection whenever it is not open, before
            ' any query in this method runs.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Because op is an Object, it is compared against 1, 2 and 3; any other value runs no
            ' checks and the method returns 1.
            Select Case op

                ' A rule table takes part only when DExistsQ reports rows for this subscription
                ' and structure. With no band rows configured, the layer is skipped and the
                ' booking stays valid.
                Case 1

                    'Conta le righe nella tabella dei giorni e delle ore dell'abbonamento
                    If Validata = 1 And DExistsQ("*", "FasceOrarie_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(Abbonamento) & " And Codice_Struttura=" & CChrQ(Attivita)) = 1 Then
                        '' Fascia ''
                        strSelect = "SELECT TOP 1 ID " & _
                                    " FROM FasceOrarie_Abbonamenti_Righe " & _
                                    " WHERE Codice_Abbonamento=" & CChrQ(Abbonamento) & " AND Codice_Struttura=" & CChrQ(Attivita) & " AND " & _
                                    "Fascia_Ini<=" & Ora_SqlQ(DaOre) & " AND " & _
                                    "Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        ' Both bounds are inclusive. For a band from 09:00 to 12:00, a DaOre of
                        ' 12:00 passes and 12:01 fails, and only the start time is compared.
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        ' No matching row means no configured band contains the start time, so the
                        ' booking is rejected.
                        If rsLocal.HasRows = False Then Validata = 0
                        ' Each reader is closed before the next query is issued.
                        rsLocal.Close()
                    End If

                    '' Giorni / Fascia ''
                    If Validata = 1 And DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(Abbonamento) & " And Codice_Struttura=" & CChrQ(Attivita)) = 1 Then
                        '' Giorni ''
                        strSelect = "SELECT TOP 1 ID " & _
                                    " FROM Giorni_DD_Fasce_Abbonamenti_Righe " & _
                                    " WHERE Codice_Abbonamento=" & CChrQ(Abbonamento) & " AND Codice_Struttura=" & CChrQ(Attivita) & " AND " & _
                                    "DDSettimana=" & CStr(DDSettimana) & " AND " & _
                                    "Fascia_Ini<=" & Ora_SqlQ(DaOre) & " AND " & _
                                    "Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        ' A row here must match both the weekday and the time band, so a band
                        ' defined only for Mondays rejects a Tuesday request.
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        If rsLocal.HasRows = False Then Validata = 0
                        rsLocal.Close()
                    End If

                Case 2

                    ' Id_Numerico throws for a non-numeric Aggiunta. The Catch block then returns
                    ' 0, so a malformed ID counts as invalid.
                    Dim IdAggiunta As Long = Id_Numerico(Aggiunta)
                    CdPacchetto = Nothing
                    CdPacchettoM = Nothing
                    ' The add-on row supplies two package codes. If the ID does not exist, both
                    ' stay Nothing and the structure code is not read.
                    strSelect = "SELECT TOP 1 Codice_Pacchetto, Codice_PacchettoM, Codice_Struttura FROM Gestione_Aggiunte WHERE ID=" & CStr(IdAggiunta)

                    rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                    If rsLocal.HasRows Then
                        While rsLocal.Read()
                            CdPacchetto = rsLocal("Codice_Pacchetto")
                            CdPacchettoM = rsLocal("Codice_PacchettoM")
                            Cdstm = rsLocal("Codice_Struttura")
                            ' Only the first row is read, matching the TOP 1 in the query.
                            Exit While
                        End While
                    End If
                    rsLocal.Close()

                    ' An empty Attivita is replaced by the add-on's structure code. Because the
                    ' parameter is ByRef, this also changes the caller's variable.
                    If Nullo_Vuoto(Attivita) Then
                        Attivita = Cdstm
                    End If

                    '*************** RIPETUTA PER CONSERVARE L'ORDINE DEI CONTROLLI
                    '' Fascia ''
                    If Validata = 1 And DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "(Codice_Pacchetto=" & CChrQ(CdPacchetto) & " OR Codice_Pacchetto=" & CChrQ(CdPacchettoM) & ") AND Codice_Struttura=" & CChrQ(Attivita)) = 1 Then
                        ' A band row for either package code is enough, so rules on CdPacchetto
                        ' and on CdPacchettoM are pooled rather than both required.
                        strSelect = "SELECT TOP 1 ID " & _
                                    " FROM FasceOrarie_Pacchetti_Righe " & _
                                    " WHERE (Codice_Pacchetto=" & CChrQ(CdPacchetto) & " OR Codice_Pacchetto=" & CChrQ(CdPacchettoM) & ") AND Codice_Struttura=" & CChrQ(Attivita) & " AND " & _
                                    "Fascia_Ini<=" & Ora_SqlQ(DaOre) & " AND " & _
                                    "Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        If rsLocal.HasRows = False Then Validata = 0
                        rsLocal.Close()
                    End If

                    '' Giorni / Fascia ''

                    If Validata = 1 And DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "(Codice_Pacchetto=" & CChrQ(CdPacchetto) & " OR Codice_Pacchetto=" & CChrQ(CdPacchettoM) & ") And Codice_Struttura=" & CChrQ(Attivita)) = 1 Then
                        strSelect = "SELECT TOP 1 ID " & _
                                    " FROM Giorni_DD_Fasce_Pacchetti_Righe " & _
                                    " WHERE (Codice_Pacchetto=" & CChrQ(CdPacchetto) & " OR Codice_Pacchetto=" & CChrQ(CdPacchettoM) & ") AND Codice_Struttura=" & CChrQ(Attivita) & " And " & _
                                    "DDSettimana=" & CStr(DDSettimana) & " AND " & _
                                    "Fascia_Ini<=" & Ora_SqlQ(DaOre) & " AND " & _
                                    "Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        If rsLocal.HasRows = False Then Validata = 0
                        rsLocal.Close()
                    End If

                    '*************** SU AGGIUNTE
                    '* Cerco le date e gli orari dell'aggiunta
                    If Validata = 1 And DExistsQ("*", "FasceOrarie_Aggiunte_Righe", "ID_Aggiunta=" & CStr(IdAggiunta)) = 1 Then
                        ' The add-on's own bands are checked after the package bands, and both
                        ' must pass. These rows are keyed only by ID_Aggiunta, with no structure
                        ' filter.
                        strSelect = "SELECT TOP 1 ID " & _
                                    " FROM FasceOrarie_Aggiunte_Righe " & _
                                    " WHERE ID_Aggiunta=" & CStr(IdAggiunta) & _
                                    " AND Fascia_Ini<=" & Ora_SqlQ(DaOre) & _
                                    " AND Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        If rsLocal.HasRows = False Then Validata = 0
                        rsLocal.Close()
                    End If

                    '* Cerco le date e gli orari dell'aggiunta
                    If Validata = 1 And DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & CStr(IdAggiunta)) = 1 Then
                        ' The same as the previous layer with the weekday added; DDSettimana is
                        ' concatenated directly, which converts it to text.
                        strSelect = "SELECT TOP 1 ID " & _
                                    " FROM Giorni_DD_Fasce_Aggiunte_Righe " & _
                                    " WHERE ID_Aggiunta=" & CStr(IdAggiunta) & _
                                    " AND DDSettimana=" & DDSettimana & _
                                    " AND Fascia_Ini<=" & Ora_SqlQ(DaOre) & _
                                    " AND Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        If rsLocal.HasRows = False Then Validata = 0
                        rsLocal.Close()
                    End If

                ' Case 3 reads the package code from the Abbonamento parameter and queries the
                ' package tables, not the subscription ones.
                Case 3

                    'Conta le righe nella tabella dei giorni e delle ore dell'abbonamento
                    If Validata = 1 And DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(Abbonamento) & " And Codice_Struttura=" & CChrQ(Attivita)) = 1 Then
                        '' Fascia ''
                        strSelect = "SELECT ID" & _
                                    " FROM FasceOrarie_Pacchetti_Righe" & _
                                    " WHERE Codice_Pacchetto=" & CChrQ(Abbonamento) & " AND Codice_Struttura=" & CChrQ(Attivita) & " AND " & _
                                    "Fascia_Ini<=" & Ora_SqlQ(DaOre) & " AND " & _
                                    "Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        ' This query has no TOP 1, but only HasRows is tested, so any number of
                        ' matches counts as a pass.
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        If rsLocal.HasRows = False Then Validata = 0
                        rsLocal.Close()
                    End If

                    '' Giorni / Fascia ''
                    If Validata = 1 And DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(Abbonamento) & " And Codice_Struttura=" & CChrQ(Attivita)) = 1 Then
                        '' Giorni ''
                        strSelect = "SELECT TOP 1 ID " & _
                                    " FROM Giorni_DD_Fasce_Pacchetti_Righe " & _
                                    " WHERE Codice_Pacchetto=" & CChrQ(Abbonamento) & " AND Codice_Struttura=" & CChrQ(Attivita) & " AND " & _
                                    "DDSettimana=" & CStr(DDSettimana) & " AND " & _
                                    "Fascia_Ini<=" & Ora_SqlQ(DaOre) & " AND " & _
                                    "Fascia_Fin>=" & Ora_SqlQ(DaOre)
                        ' Weekday and time band must both match, as in the other cases.
                        rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                        If rsLocal.HasRows = False Then Validata = 0
                        rsLocal.Close()
                    End If

            End Select

            ' Reached only when no exception occurred; Validata is 1 here unless a layer failed.
            Verifica_Prenotazione_FasceOrarie = Validata

        Catch ex As Exception

            ' TuttoOK = 0 flags the failure for code that reads that field. The 0 return makes an
            ' error indistinguishable from a failed check.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim fileError As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(fileError)
            Verifica_Prenotazione_FasceOrarie = 0

        Finally
            ' The reference is cleared; the readers are closed inside the Try path.
            rsLocal = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns Nothing when no overlap is found. Otherwise it returns a message describing the
    ''' first overlapping booking, or the error when the check cannot be completed. Only activities with Pren_Mul=0 count, so those that allow
    ''' multiple bookings never conflict.
    ''' </summary>
    Private Function Verifica_Prenotazioni_Contemporanee(ByRef Cliente As Object, ByRef DataPren As Object, ByRef DaOre As Object, ByRef AOre As Object) As String
        Const NomeFunzione As String = "Verifica_Prenotazioni_Contemporanee"
        Dim rsLocal As SqlDataReader
        Dim strSelect As String
        Dim strMessaggio As String
        Dim msgRit As String
        Dim Trovato As Short
        Dim Data_Prenotazione As Object, DaOre_Prenotazione As Object, AOre_Prenotazione As Object, Descrizione As Object

        Try
            ' ***************** 
            msgRit = Nothing
            ' Trovato gates the later searches. Once a conflict is found, the service and
            ' structure queries are skipped, so the message describes the first hit in the order
            ' courses, services, structures.
            Trovato = 0
            '********************
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            '********************* Controllo i corsi
            strSelect = "SELECT TOP 1 Gestione_Prenotazioni_Corsi.Data_Prenotazione, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, Anagrafica_Corsi.Descrizione " & _
                        " FROM Gestione_Prenotazioni_Corsi INNER JOIN Orario_Istruttori_Corsi ON Gestione_Prenotazioni_Corsi.ID_Corso = Orario_Istruttori_Corsi.ID INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni_Corsi.Codice_Corso = Anagrafica_Corsi.Codice_Corso " & _
                        " WHERE Anagrafica_Corsi.Pren_Mul=0 AND Gestione_Prenotazioni_Corsi.Enroll<>0 AND Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione=" & Data_SqlQ(DataPren) & " AND ((Orario_Istruttori_Corsi.AOre>=" & Ora_SqlQ(AOre) & " AND Orario_Istruttori_Corsi.DaOre<" & Ora_SqlQ(AOre) & ") OR (Orario_Istruttori_Corsi.AOre<=" & Ora_SqlQ(AOre) & " AND Orario_Istruttori_Corsi.AOre>" & Ora_SqlQ(DaOre) & "))"

            ' The overlap test lets back-to-back bookings through. For a request of 10:00–11:00,
            ' an existing 10:30–11:30 matches the first branch and 09:00–10:30 matches the second,
            ' but 09:00–10:00 matches neither because AOre must be later than the new DaOre. Only
            ' enrolled rows (Enroll<>0) on the same date count.
            rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
            If rsLocal.HasRows Then
                While rsLocal.Read()
                    ' Setting Trovato here makes the service and structure searches be skipped.
                    Trovato = 1
                    Data_Prenotazione = rsLocal("Data_Prenotazione")
                    DaOre_Prenotazione = rsLocal("DaOre")
                    AOre_Prenotazione = rsLocal("AOre")
                    Descrizione = rsLocal("Descrizione")
                    ' CDate converts the stored values before formatting, so the message shows the
                    ' date as dd/MM/yyyy and the times as HH:mm.
                    msgRit = "Attenzione! L'utente risulta già prenotato per l'attività " & Descrizione & " in data " & Format(CDate(Data_Prenotazione), "dd/MM/yyyy") & " dalle ore " & Format(CDate(DaOre_Prenotazione), "HH:mm") & " alle ore " & Format(CDate(AOre_Prenotazione), "HH:mm")
                    Exit While
                End While
            End If
            rsLocal.Close()

            '********************* Controllo i servizi
            If Trovato = 0 Then
                ' The same overlap and Pren_Mul=0 rules, applied to service bookings.
                strSelect = "SELECT TOP 1 Gestione_Prenotazioni_Servizi.Data_Prenotazione, Orario_Servizi.DaOre, Orario_Servizi.AOre, Anagrafica_Servizi.Descrizione " & _
                            " FROM Gestione_Prenotazioni_Servizi INNER JOIN Orario_Servizi ON Gestione_Prenotazioni_Servizi.ID_Servizio = Orario_Servizi.ID INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni_Servizi.Codice_Servizio = Anagrafica_Servizi.Codice_Servizio " & _
                            " WHERE Anagrafica_Servizi.Pren_Mul=0 AND Gestione_Prenotazioni_Servizi.Enroll<>0 AND Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione=" & Data_SqlQ(DataPren) & " AND ((Orario_Servizi.AOre>=" & Ora_SqlQ(AOre) & " AND Orario_Servizi.DaOre<" & Ora_SqlQ(AOre) & ") OR (Orario_Servizi.AOre<=" & Ora_SqlQ(AOre) & " AND Orario_Servizi.AOre>" & Ora_SqlQ(DaOre) & "))"

                rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                If rsLocal.HasRows Then
                    While rsLocal.Read()
                        Trovato = 1
                        Data_Prenotazione = rsLocal("Data_Prenotazione")
                        DaOre_Prenotazione = rsLocal("DaOre")
                        AOre_Prenotazione = rsLocal("AOre")
                        Descrizione = rsLocal("Descrizione")
                        msgRit = "Attenzione! L'utente risulta già prenotato per l'attività " & Descrizione & " in data " & Format(CDate(Data_Prenotazione), "dd/MM/yyyy") & " dalle ore " & Format(CDate(DaOre_Prenotazione), "HH:mm") & " alle ore " & Format(CDate(AOre_Prenotazione), "HH:mm")
                        Exit While
                    End While
                End If
                rsLocal.Close()
            End If

            '********************* Controllo le strutture
            If Trovato = 0 Then
                ' Structure bookings are linked to the client through Booking_Clienti. Codice2
                ' counts when it appears among the codes of any structure, course or service with
                ' Pren_Mul=0, because the three code lists are joined by UNION.
                strSelect = "SELECT TOP 1 Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Gestione_Prenotazioni.Tipologia, Gestione_Prenotazioni.Codice2 " & _
                            " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID = Booking_Clienti.ID_PivotPrenotazione " & _
                            " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) & " AND ((Gestione_Prenotazioni.AOre>=" & Ora_SqlQ(AOre) & " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(AOre) & ") OR (Gestione_Prenotazioni.AOre<=" & Ora_SqlQ(AOre) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(DaOre) & ")) " & _
                            " AND Gestione_Prenotazioni.Codice2 In " & _
                            " (SELECT Codice_Struttura AS Codice FROM Anagrafica_Strutture WHERE Pren_Mul=0 " & _
                            " UNION SELECT Codice_Corso AS Codice FROM Anagrafica_Corsi WHERE Pren_Mul=0 " & _
                            " UNION SELECT Codice_Servizio AS Codice FROM Anagrafica_Servizi WHERE Pren_Mul=0)"

                rsLocal = GetReaderFromSQL(strSelect, Nothing, 30)
                If rsLocal.HasRows Then
                    While rsLocal.Read()
                        Trovato = 1
                        Data_Prenotazione = rsLocal("Data_Prenotazione")
                        DaOre_Prenotazione = rsLocal("DaOre")
                        AOre_Prenotazione = rsLocal("AOre")

                        ' Tipologia chooses the registry that holds the description. Any other
                        ' value leaves Descrizione as Nothing, which concatenates as an empty name
                        ' in the message.
                        Select Case rsLocal("Tipologia")
                            Case 1
                                Descrizione = DLookUpQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(rsLocal("Codice2")))
                            Case 2
                                Descrizione = DLookUpQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(rsLocal("Codice2")))
                            Case 3
                                Descrizione = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rsLocal("Codice2")))
                        End Select

                        msgRit = "Attenzione! L'utente risulta già prenotato per l'attività " & Descrizione & " in data " & Format(CDate(Data_Prenotazione), "dd/MM/yyyy") & " dalle ore " & Format(CDate(DaOre_Prenotazione), "HH:mm") & " alle ore " & Format(CDate(AOre_Prenotazione), "HH:mm")
                        Exit While
                    End While
                End If
                rsLocal.Close()
            End If

            ' msgRit is still Nothing when none of the three searches found an overlap.
            Verifica_Prenotazioni_Contemporanee = msgRit

        Catch ex As Exception

            MsgErrore = ex.Message.ToString
            Dim fileError As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(fileError)

            ' A failed check returns a non-Nothing text, the same kind of result as a conflict.
            ' Unlike the other methods, this one leaves TuttoOK unchanged.
            Verifica_Prenotazioni_Contemporanee = "Attenzione! Impossibile verificare le prenotazioni contemporanee: " & MsgErrore

        Finally
            ' If an exception left a reader open, it is closed here before the reference is
            ' cleared.
            If rsLocal IsNot Nothing AndAlso Not rsLocal.IsClosed Then rsLocal.Close()
            rsLocal = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Computes the first day of a window of DDIntervallo periods that ends at Datarif and includes
    ''' it. The Date results are returned as String through implicit conversion.
    ''' </summary>
    Private Function Cerca_Data_Inizio(ByRef Intervallo As Object, ByRef Datarif As Object) As String
        Const NomeFunzione As String = "Cerca_Data_Inizio"
        Dim rsLocal As SqlDataReader
        Dim strSql As String
        Dim DataBuffer As DateTime
        Dim Elementi As Integer
        Dim Periodo_SMA As Integer
        Dim DDSettimana As Object
        Dim temp As Object
        Try
            ' ***************** 
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Today's date, which has no time part.
            DataBuffer = Today

            ' An empty Datarif becomes today's date. Because the parameter is ByRef, the caller
            ' receives the filled-in value.
            If Nullo_Vuoto(Datarif) Then
                Datarif = BW_CStr(DataBuffer)
            End If

            ' Both start at 0. If the Intervalli_DD row is missing, Periodo_SMA 0 matches no Case
            ' and the function returns Nothing.
            Elementi = 0
            Periodo_SMA = 0
            ' A non-numeric Intervallo makes Id_Numerico throw, and the Catch then returns
            ' vbNullString.
            strSql = "SELECT DDIntervallo, Periodo_SMA " & " FROM Intervalli_DD " & " WHERE ID=" & CStr(Id_Numerico(Intervallo))
            rsLocal = GetReaderFromSQL(strSql, Nothing, 30)
            If rsLocal.HasRows Then
                While rsLocal.Read()
                    'DDIntervallo è obbligatorio e sarà sempre maggiore di 0
                    Elementi = rsLocal("DDIntervallo")
                    Periodo_SMA = rsLocal("Periodo_SMA")
                    Exit While
                End While
            End If
            rsLocal.Close()

            Select Case Periodo_SMA
                Case 1 'Giorni
                    ' The step of -Elementi + 1 keeps Datarif inside the window: with Elementi 7
                    ' and Datarif on the 10th, the result is the 4th.
                    Cerca_Data_Inizio = DateAdd(DateInterval.Day, -Elementi + 1, Datarif)
                ' With Elementi 2 and Datarif on a Wednesday, stepping back one week lands on the
                ' previous Wednesday, weekday 3. Subtracting 2 days then gives that week's Monday.
                Case 2 'Settimane
                    '* Poichè la settimana inizia di solito in un determinato
                    '* G.d.s. comunque (Di solito Lunedi ma non sempre dipende
                    '* dal firstweekday del PC dove gira IIS), trovo la data
                    '* secondo il DD specificato e poi mi porto indietro
                    '* fino al lunedi della settimana. A quel punto aggiungo 7
                    '* giorni per trovare la settimana successiva che corrisponde
                    '* a +elementi
                    temp = DateAdd(DateInterval.WeekOfYear, -Elementi + 1, Datarif)
                    ' Monday is counted as 1 here regardless of system settings, so the
                    ' subtraction always reaches a Monday.
                    DDSettimana = Weekday(CDate(temp), FirstDayOfWeek.Monday)
                    Cerca_Data_Inizio = DateAdd(DateInterval.Day, -DDSettimana + 1, temp)
                Case 3 'Mesi
                    temp = DateAdd(DateInterval.Month, -Elementi + 1, Datarif)
                    ' With Elementi 3 and Datarif in May, the step back gives a day in March and
                    ' the result is the 1st of March.
                    Cerca_Data_Inizio = DateSerial(Year(temp), Month(temp), 1)
                Case 4 'Anni
                    temp = DateAdd(DateInterval.Year, -Elementi + 1, Datarif)
                    ' With Elementi 1, the step is 0 years, so the result is January 1 of
                    ' Datarif's own year.
                    Cerca_Data_Inizio = DateSerial(Year(temp), 1, 1)
            End Select

        Catch ex As Exception

            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim fileError As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(fileError)

            ' vbNullString is Nothing for String, which is the same result as an unrecognized
            ' Periodo_SMA.
            Cerca_Data_Inizio = vbNullString
            rsLocal = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Only values that pass IsNumeric reach CLng; anything else raises ArgumentException. CLng
    ''' rounds a fraction half to even, so "2.5" becomes 2, and a value beyond the Long range throws
    ''' OverflowException.
    ''' </summary>
    Private Function Id_Numerico(ByVal Valore As Object) As Long
        If Not IsNumeric(Valore) Then
            Throw New ArgumentException("Identificativo non numerico")
        End If
        Return CLng(Valore)
    End Function

End Class
