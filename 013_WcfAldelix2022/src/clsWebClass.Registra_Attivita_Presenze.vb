Imports System.Math
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports MimeKit
Imports MailKit
Imports Microsoft.VisualBasic.FileIO
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Description
Imports System.ServiceModel.Activation
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Runtime.CompilerServices
Imports WcfAldelix2022.clsCommon
Imports System.Data.SqlTypes

Partial Public Class clsWebClass

    Public Function Registra_Attivita_Presenze(ByRef op As String, ByRef Cliente As String, ByRef Datarif As String, ByRef Attivita As String, ByRef TipoAttivita As String, ByRef IDPren As String, ByRef DaOre As String, ByRef APren As String, ByRef IDPresenza As String, ByRef Recupero As String) As String
        Dim Nome_Funzione As String = "Registra_Attivita_Presenze"
        Dim DatIniEs, IDAt, CKk, i, CodPacchettoM, Abt_Giorn, GiorM, TipoPren As Object
        Dim IDPac, IDAgg, IDIsc As Long
        Dim xIsc, xAb As String
        Dim IDPrenMa, Codice_Centro As Object
        Dim rst_Report As String
        Dim Tipo_Attivita As String
        Dim Esiste As SqlDataReader
        Dim Esiste2 As SqlDataReader
        Dim ContP, swCentro, Inserisce, Valore, vk, CodPMult, x, Ing_Scal As Object
        Dim Res_Data, Res_Ora, SQL_Password, strCont As String
        Dim Admin_Password As Int16
        Dim ArrContatori(22) As Int16
        Dim Gio, Day_Week, ProgRigaIsc As Object

        ' Today's date as dd/MM/yyyy. It is the expiry date written when a session counter runs
        ' out, and the cut-off for future bookings and for Giornale expiry checks. Datarif, the
        ' attendance date, is what Presenze rows are keyed on.
        Res_Data = Format(Today, "dd/MM/yyyy")
        Res_Ora = Format(Now, "HH:mm")

        ' The report is opened here and closed in the Finally block. Every exit, successful or
        ' not, yields the same <REGISTRA> envelope.
        rst_Report = "<REGISTRA>"
        Try
            ' cnGlob is a connection shared with the rest of the class. It is opened on demand
            ' here and closed again in Finally, so after each call it is left closed whatever
            ' state it arrived in.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Val keeps only the leading numeric part, so "15" stays "15", "15x" becomes "15", and
            ' an empty or non-numeric string becomes "0". These parameters are ByRef, so the
            ' caller's variables are rewritten too. Comparisons such as IDPresenza > 0, Recupero =
            ' 0 and For CKk = 1 To Recupero therefore always convert a numeric string, and the
            ' text spliced into the many "ID=" clauses is a number.
            IDPren = CStr(Val(IDPren))
            IDPresenza = CStr(Val(IDPresenza))
            Recupero = CStr(Val(Recupero))

            If CDate(Datarif) = CDate(Res_Data) Then
                Gio = 1
            Else
                Gio = 0
            End If

            Day_Week = Weekday(CDate(Datarif), FirstDayOfWeek.Monday)

            ' MsgErrore and TuttoOK are class-level state read back in Finally. They are reset so
            ' a previous call's error does not leak into this report. Ing_Scal = 0 means the
            ' booking has not yet had its entry deducted. x = True means a session may be counted;
            ' x is never set back to True, so once any daily check clears it, no later block in
            ' this call counts or uncounts a session.
            MsgErrore = Nothing
            TuttoOK = 1
            Ing_Scal = 0
            x = True


            ' TipoAttivita picks the registry table that owns Attivita and the Tipologia code
            ' stored on Presenze_Strutture. Corso "1" and Body "3" both read Anagrafica_Corsi with
            ' Tipologia 2. Servizio "2" and Agenda "4" read Anagrafica_Servizi with 3. GX "5"
            ' reads Anagrafica_Strutture with 1. For any other value Codice_Centro and
            ' Tipo_Attivita stay Nothing.
            Select Case TipoAttivita
                Case "1"  ''' CORSO
                    Codice_Centro = DLookUpQ("Codice_Centro", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(Attivita))
                    ' Tipo_Attivita is a String, so the integer becomes "2" here and is
                    ' concatenated as that digit into the INSERT statements further down.
                    Tipo_Attivita = 2

                Case "2"  ''' SERVIZIO
                    Codice_Centro = DLookUpQ("Codice_Centro", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(Attivita))
                    Tipo_Attivita = 3

                Case "3"  ''' BODY
                    Codice_Centro = DLookUpQ("Codice_Centro", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(Attivita))
                    Tipo_Attivita = 2

                Case "4"  ''' AGENDA
                    Codice_Centro = DLookUpQ("Codice_Centro", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(Attivita))
                    Tipo_Attivita = 3

                Case "5"  ''' GX
                    ' GX activities are codes of Anagrafica_Strutture, the only case that yields
                    ' Tipologia 1.
                    Codice_Centro = DLookUpQ("Codice_Centro", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(Attivita))
                    Tipo_Attivita = 1

            End Select


            ' op "1" registers an attendance and op "2" undoes one. Any other op falls to Case
            ' Else and changes nothing, yet the report still carries ESITO from TuttoOK = 1.
            Select Case op
                Case "1"
                    ' APren chooses where the link to the client's enrollment or addition comes
                    ' from. "-1" uses a booking row, "0" uses a course frequency row or a recovery
                    ' row, and "1" writes manual recovery entries.
                    Select Case APren
                        Case "-1"
                            ' It starts at 0 so that, if no single-entry addition is found for a
                            ' Corso or Servizio booking, the IDPrenMa > 0 test below is false.
                            IDPrenMa = 0

                            Select Case TipoAttivita

                                Case "1"  ''' CORSO

                                    ' Reads the course booking for this client and ID. The Do
                                    ' While / Exit Do pattern takes only the first row. If no row
                                    ' exists, IDIsc, IDAgg and IDPac stay 0 and xAb stays Nothing,
                                    ' so the enrollment, addition and package blocks below are all
                                    ' skipped.
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Aggiunta, ID_Pacchetto, Ingresso_Scalato " & _
                                             " FROM Gestione_Prenotazioni_Corsi " & _
                                             " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            xAb = Esiste("Codice_Abbonamento")
                                            xIsc = Esiste("Codice_Iscrizione")
                                            IDIsc = Esiste("ID_Iscrizione")
                                            IDAgg = Esiste("ID_Aggiunta")
                                            IDPac = Esiste("ID_Pacchetto")
                                            ' Ingresso_Scalato nonzero means the entry was already
                                            ' deducted for this booking. Every later "Ing_Scal = 0
                                            ' AndAlso x" test then keeps counters untouched.
                                            Ing_Scal = Esiste("Ingresso_Scalato")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                    ' Looks for an addition bought as a single entry for exactly
                                    ' this course booking (Singola_Corsi holds the booking ID).
                                    ' Its ID goes into IDPrenMa so the addition can be closed once
                                    ' the entry is used.
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID, SeduteFatte " & _
                                                 " FROM Gestione_Aggiunte " & _
                                                 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Singola_Corsi=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            IDPrenMa = Esiste("ID")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()


                                Case "2"  ''' SERVIZIO

                                    ' Same extraction as the Corso branch, taken from the service
                                    ' bookings table instead.
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Aggiunta, ID_Pacchetto, Ingresso_Scalato " & _
                                            " FROM Gestione_Prenotazioni_Servizi " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            xAb = Esiste("Codice_Abbonamento")
                                            xIsc = Esiste("Codice_Iscrizione")
                                            IDIsc = Esiste("ID_Iscrizione")
                                            IDAgg = Esiste("ID_Aggiunta")
                                            IDPac = Esiste("ID_Pacchetto")
                                            Ing_Scal = Esiste("Ingresso_Scalato")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                    ' For services the single-entry addition is linked through
                                    ' Singola_Servizi rather than Singola_Corsi.
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID, SeduteFatte " & _
                                                " FROM Gestione_Aggiunte " & _
                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Singola_Servizi=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            IDPrenMa = Esiste("ID")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                Case "3", "4", "5"  ''' BODY

                                    ' Booking_Clienti rows also carry ID_PivotPrenotazione. It is
                                    ' loaded into IDPrenMa first because the following lookup
                                    ' matches Gestione_Aggiunte.Singola against it rather than
                                    ' against the client booking ID.
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID_PivotPrenotazione, Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Aggiunta, ID_Pacchetto, Ingresso_Scalato " & _
                                             " FROM Booking_Clienti " & _
                                             " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            xAb = Esiste("Codice_Abbonamento")
                                            xIsc = Esiste("Codice_Iscrizione")
                                            IDIsc = Esiste("ID_Iscrizione")
                                            IDAgg = Esiste("ID_Aggiunta")
                                            IDPac = Esiste("ID_Pacchetto")
                                            Ing_Scal = Esiste("Ingresso_Scalato")
                                            IDPrenMa = Esiste("ID_PivotPrenotazione")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                    ' When a single-entry addition points at the pivot booking,
                                    ' IDPrenMa is replaced by that addition's ID. If none matches,
                                    ' IDPrenMa keeps the ID_PivotPrenotazione value read above.
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID, SeduteFatte " & _
                                                 " FROM Gestione_Aggiunte " & _
                                                 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Singola=" & IDPrenMa, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            IDPrenMa = Esiste("ID")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                            End Select

                            ' A single-entry addition is used up by this one attendance. Its
                            ' counter is set to 1 rather than incremented, and it is flagged
                            ' expired as of today.
                            If IDPrenMa > 0 Then

                                RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                                               " SET SeduteFatte=1, Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Res_Data) & _
                                               " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPrenMa, Nothing, 30)
                            End If

                            ' IDIsc from the booking points at a specific Iscrizioni_Strutture
                            ' row. Only a row still Scaduta=0 is taken. An expired one leaves
                            ' TipoPren unset here, and no session is counted against it.
                            If IDIsc > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 Codice_Iscrizione, Sedute, SeduteFatte, Giornaliero, Prog_Riga " & _
                                                     " FROM Iscrizioni_Strutture " & _
                                                     " WHERE ID=" & IDIsc & " AND Codice_Cliente=" & CChrQ(Cliente) & " AND (Scaduta=0)", Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        ' TipoPren decides which Presenze_Strutture column
                                        ' receives the link later on. The addition and package
                                        ' blocks below overwrite it with "Integrazione", so when
                                        ' several apply, the last one to find a row wins.
                                        TipoPren = "Iscrizione"
                                        ' From here IDPrenMa holds the enrollment code (a string),
                                        ' which is what the Iscrizione column of
                                        ' Presenze_Strutture receives.
                                        IDPrenMa = Esiste("Codice_Iscrizione")
                                        GiorM = Esiste("Giornaliero")
                                        ' Giornaliero on the subscription registry means one
                                        ' session per day across all activities. Giornaliero on
                                        ' the enrollment row (GiorM) means one per day per
                                        ' activity. The two checks below apply those rules.
                                        Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(xAb))

                                        ' Daily subscription: any attendance already on Datarif
                                        ' under this enrollment code, for any activity, clears x.
                                        ' Example: a client who attended a course at 10:00 and
                                        ' books a service at 18:00 on the same day is not charged
                                        ' a second session.
                                        If Abt_Giorn <> 0 Then
                                            Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                                   " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                                   " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                                   " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()
                                        End If

                                        ' Only when the subscription is not daily but the
                                        ' enrollment row is: an earlier attendance blocks counting
                                        ' only if it was for the same Attivita. So a course and a
                                        ' service on one day both count, but a second entry to the
                                        ' same course does not.
                                        If Abt_Giorn = 0 AndAlso GiorM <> 0 Then

                                            Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                                  " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                                  " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                                  " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc) & _
                                                  " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()
                                        End If

                                        ' The session is counted only if the booking had not
                                        ' already deducted it and no daily rule blocked it.
                                        ' Example: Sedute 10, SeduteFatte 9, Ing_Scal 0, no
                                        ' earlier attendance today gives SeduteFatte 10.
                                        If Ing_Scal = 0 AndAlso x Then

                                            ' Esiste is still positioned on the enrollment row, so
                                            ' its Prog_Riga selects the exact line of the
                                            ' enrollment to charge. The other lines sharing the
                                            ' same Codice_Iscrizione are left as they are.
                                            RunCommandFromSQL("UPDATE Iscrizioni_Strutture " & _
                                            " SET SeduteFatte=SeduteFatte+1 " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(xIsc) & _
                                            " AND Prog_Riga=" & Esiste("Prog_Riga"), Nothing, 30)

                                            ' Closes every line of this enrollment whose limited
                                            ' sessions are exhausted (Sedute>0 and nothing left),
                                            ' unless its ID still appears in a gym, course or
                                            ' service booking dated today or later. Sedute = 0
                                            ' lines, with unlimited sessions, are never closed
                                            ' here. With the example above, 10-10 = 0 closes the
                                            ' line unless a future booking references it.
                                            RunCommandFromSQL("UPDATE Iscrizioni_Strutture " & _
                                                " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Res_Data) & _
                                                " WHERE Codice_Iscrizione=" & CChrQ(xIsc) & " AND Sedute>0 AND (Sedute-SeduteFatte)<=0 AND Scaduta=0 " & _
                                                " AND Iscrizioni_Strutture.ID Not In " & _
                                        " (SELECT Booking_Clienti.ID_Iscrizione FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Res_Data) & _
                                        " UNION ALL" & _
                                        " SELECT Gestione_Prenotazioni_Corsi.ID_Iscrizione" & _
                                        " FROM Gestione_Prenotazioni_Corsi" & _
                                        " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Res_Data) & _
                                        " UNION ALL" & _
                                        " SELECT Gestione_Prenotazioni_Servizi.ID_Iscrizione" & _
                                        " FROM Gestione_Prenotazioni_Servizi" & _
                                        " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Res_Data) & ")", Nothing, 30)

                                            ' In VB, Not binds looser than =, so this reads Not
                                            ' (DExistsQ(...) = 0). If any line of the enrollment
                                            ' is still open, the loop is left here, and the
                                            ' enrollment header below is not expired.
                                            If Not DExistsQ("*", "Iscrizioni_Strutture", "Codice_Iscrizione=" & CChrQ(xIsc) & " And Scaduta=0") = 0 Then
                                                Exit Do
                                            End If

                                            ' Every line of the enrollment is now closed, so the
                                            ' header in Gestione_Iscrizioni is expired with
                                            ' today's date as well.
                                            RunCommandFromSQL("UPDATE Gestione_Iscrizioni " & _
                                                   " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Res_Data) & _
                                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                                   " AND Codice_Iscrizione=" & CChrQ(xIsc), Nothing, 30)

                                        End If
                                        ' Only the first enrollment row is processed. Esiste.Close
                                        ' below runs whether the loop ended here or at the Exit Do
                                        ' above.
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            End If

                            ' Fallback when the booking names a subscription but neither an
                            ' enrollment ID nor a package: any active enrollment of the client
                            ' whose subscription lists this Attivita in
                            ' Abbonamenti_Strutture_Attivita is used for the link. No session is
                            ' counted on this path.
                            If Not Nullo_Vuoto(xAb) And IDIsc = 0 And IDPac = 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 Iscrizioni_Strutture.Codice_Iscrizione " & _
                                               " FROM Iscrizioni_Strutture INNER JOIN Abbonamenti_Strutture_Attivita ON Iscrizioni_Strutture.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " & _
                                               " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) & _
                                               " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) & _
                                               " AND Iscrizioni_Strutture.Scaduta=0", Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        TipoPren = "Iscrizione"
                                        IDPrenMa = Esiste("Codice_Iscrizione")
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            End If

                            ' IDAgg points at a multi-session addition. Rows flagged as single
                            ' entries (any Singola column nonzero) and expired rows are excluded,
                            ' since single entries were already handled above.
                            If IDAgg > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID, Sedute, SeduteFatte, Giornaliero, Codice_Pacchetto, Codice_PacchettoM, Prog_Riga " & _
                                                 " FROM Gestione_Aggiunte " & _
                                                 " WHERE ID=" & IDAgg & " AND Codice_Cliente=" & CChrQ(Cliente) & _
                                                 " AND (Singola=0 And Singola_Corsi=0 And Singola_Servizi=0) AND (Scaduta=0)", Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        TipoPren = "Integrazione"
                                        ' IDPrenMa now holds the addition's numeric ID, which the
                                        ' ID_Aggiunta column receives in the non-"Iscrizione"
                                        ' insert.
                                        IDPrenMa = Esiste("ID")
                                        GiorM = Esiste("Giornaliero")
                                        CodPMult = Esiste("Codice_PacchettoM")

                                        ' The daily rule for additions comes from the
                                        ' multi-package registry when the addition belongs to one.
                                        ' With no Codice_PacchettoM, Abt_Giorn is not reassigned
                                        ' here and keeps any value the enrollment block gave it.
                                        If Not Nullo_Vuoto(CodPMult) Then
                                            Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodPMult))
                                        End If

                                        ' Joins attendances to their additions so that any
                                        ' attendance on Datarif charged to any addition of the
                                        ' same multi-package blocks counting, whichever activity
                                        ' it was for.
                                        If Abt_Giorn <> 0 Then
                                            Esiste2 = GetReaderFromSQL( _
                                            "SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                            " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                            " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                            " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()
                                        End If

                                        ' Unlike the enrollment block, this per-activity check is
                                        ' not limited to Abt_Giorn = 0. A daily addition row runs
                                        ' it even when the package-wide check already ran.
                                        If GiorM <> 0 Then

                                            Esiste2 = GetReaderFromSQL( _
                                            "SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                          " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                          " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                          " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult) & _
                                          " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()
                                        End If

                                        ' Charges the session to every Gestione_Aggiunte row of
                                        ' the client that shares this addition's Prog_Riga, not
                                        ' only the row with ID = IDAgg.
                                        If Ing_Scal = 0 AndAlso x Then

                                            RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                                                " SET SeduteFatte=SeduteFatte+1 " & _
                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Prog_Riga = " & Esiste("Prog_Riga"), Nothing, 30)

                                            ' Same exhaustion rule as for enrollments. Rows with
                                            ' this Prog_Riga and no sessions left are closed
                                            ' today, unless their ID is still referenced by a
                                            ' booking dated today or later. Sedute = 0 rows are
                                            ' never closed.
                                            RunCommandFromSQL( _
                                            "UPDATE Gestione_Aggiunte " & _
                                            " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Res_Data) & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Prog_Riga=" & Esiste("Prog_Riga") & " AND Sedute>0 AND (Sedute-SeduteFatte)<=0 " & _
                                            " AND ID Not In " & _
                                    " (SELECT Booking_Clienti.ID_Aggiunta FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Res_Data) & _
                                    " UNION ALL" & _
                                                 " SELECT Gestione_Prenotazioni_Corsi.ID_Aggiunta" & _
                                                 " FROM Gestione_Prenotazioni_Corsi" & _
                                                 " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Res_Data) & _
                                                  " UNION ALL" & _
                                                  " SELECT Gestione_Prenotazioni_Servizi.ID_Aggiunta" & _
                                                 " FROM Gestione_Prenotazioni_Servizi" & _
                                                " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Res_Data) & ")", Nothing, 30)

                                        End If
                                        Exit Do
                                    Loop

                                End If
                                Esiste.Close()

                            End If

                            ' Fallback when the booking names a package but no addition. The first
                            ' query matches additions by Codice_Pacchetto, the second by
                            ' Codice_PacchettoM, each against the subscriptions that include this
                            ' Attivita. If both find a row, the second one's ID is kept. No
                            ' session is counted.
                            If IDPac > 0 And IDAgg = 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 Gestione_Aggiunte.ID, Gestione_Aggiunte.ID_Pacchetto " & _
                                               " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " & _
                                               " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & _
                                               " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) & _
                                               " AND Gestione_Aggiunte.Scaduta=0", Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        TipoPren = "Integrazione"
                                        IDPrenMa = Esiste("ID")
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()


                                ' Runs even when the previous query already found an addition, so
                                ' a multi-package match overrides a single-package match.
                                Esiste = GetReaderFromSQL("SELECT TOP 1 Gestione_Aggiunte.ID, Gestione_Aggiunte.ID_Pacchetto " & _
                                               " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " & _
                                               " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & _
                                               " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) & _
                                               " AND Gestione_Aggiunte.Scaduta=0", Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        TipoPren = "Integrazione"
                                        IDPrenMa = Esiste("ID")
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            End If

                            ' A client has at most one Presenze header per day in this flow. If
                            ' one already exists for Datarif, its ID is reused and only a new
                            ' Presenze_Strutture detail row is added below.
                            vk = True
                            Valore = 0

                            Esiste = GetReaderFromSQL("SELECT TOP 1 Presenze.ID_Presenza " & _
                                                                       " FROM Presenze " & _
                                                                       " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & _
                                                                       " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif), Nothing, 30)
                            If Esiste.HasRows Then
                                Do While Esiste.Read
                                    vk = False
                                    Valore = Esiste("ID_Presenza")
                                    Exit Do
                                Loop
                            End If
                            Esiste.Close()


                            ' No header yet for this date. A new attendance ID is drawn from
                            ' counter 22 in Contatori, and the irregular-status check below runs
                            ' only on this path, so a second activity on the same day is not
                            ' rechecked.
                            If vk Then

                                ' The counter read and write are bracketed by Semaphore(103, 1)
                                ' and Semaphore(103, 0). Setting i = 2 in between tells the Catch
                                ' block to call Semaphore(103, 0) if anything in this span throws.
                                Ritorno = Semaphore(103, 1)
                                i = 2
                                ' Num_Contatore(2, 22) gives the current counter. A result of 0 is
                                ' treated as "no counter row yet", so the first ID is 1 and the
                                ' row is inserted. Otherwise the ID is the value plus one: 57
                                ' becomes 58, stored back by UPDATE and used as ID_Presenza.
                                Valore = Num_Contatore(2, 22)
                                Inserisce = False
                                If Valore = 0 Then
                                    Inserisce = True
                                    Valore = 1
                                Else
                                    Valore = Valore + 1
                                End If
                                ' The counter row is created on first use and updated afterwards,
                                ' so Contatori holds the last ID handed out for Cd_Tipo 22.
                                If Inserisce Then
                                    RunCommandFromSQL("INSERT INTO Contatori (Cd_Tipo, ContatoreN) " & _
                                                        " VALUES (22," & Valore & ")", Nothing, 30)
                                Else
                                    RunCommandFromSQL("UPDATE Contatori SET ContatoreN=" & Valore & " WHERE Cd_Tipo=22", Nothing, 30)
                                End If

                                ' The counter span is over, so i drops back to 1 and a later
                                ' failure no longer calls Semaphore(103, 0) from the Catch block.
                                Ritorno = Semaphore(103, 0)
                                i = 1

                                ' The header is stamped with the caller's DaOre and the activity's
                                ' centre. DaWeb = 1 marks rows written by this method.
                                ' Fuori_Orario, Iscrizione_Scaduta and Ex_Terminali are always 0
                                ' here.
                                RunCommandFromSQL("INSERT INTO Presenze (ID_Presenza,Codice_Cliente, Data_Presenza, Ora_Presenza, Fuori_Orario, Iscrizione_Scaduta, Ex_Terminali, Codice_Centro, DaWeb) " & _
                                     " VALUES (" & Valore & "," & CChrQ(Cliente) & ", " & Data_SqlQ(Datarif) & ", " & Ora_SqlQ(DaOre) & ", 0, 0, 0, " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)


                                ' swCentro narrows several Giornale modes to the activity's
                                ' centre. Without a centre, "(1=1)" keeps the generated WHERE
                                ' clause valid while imposing no filter.
                                If Not Nullo_Vuoto(Codice_Centro) Then
                                    swCentro = " And Codice_Centro=" & CChrQ(Codice_Centro)
                                Else
                                    swCentro = " And (1=1)"
                                End If
                                ' Selects the client's Giornale rows whose mode is currently due.
                                ' Modes 2, 3 and 14 are due when Data_Scadenza is NULL or on or
                                ' before today. Modes 4–9, 15, 17 and 18 are due when on or before
                                ' today and, when a centre is known, in that centre. Mode 11 is
                                ' always due. Modes 19–22 are due when on or before today, in any
                                ' centre. Modes 1, 10, 12, 13 and 16 are never selected; NULL
                                ' dates never match a plain <= test.
                                SQL_Password = "Codice_Cliente=" & CChrQ(Cliente) & " And " & _
                                            "((Modalita=2 And (Data_Scadenza Is Null Or Data_Scadenza<=" & Data_SqlQ(Res_Data) & ")) Or " & _
                                            "(Modalita=3 And (Data_Scadenza Is Null Or Data_Scadenza<=" & Data_SqlQ(Res_Data) & ")) Or " & _
                                            "(Modalita=4 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=5 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=6 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=7 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=8 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=9 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=11) Or " & _
                                            "(Modalita=14 And (Data_Scadenza Is Null Or Data_Scadenza<=" & Data_SqlQ(Res_Data) & ")) Or " & _
                                            "(Modalita=15 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=17 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=18 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=19 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=20 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=21 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=22 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & "))"

                                ' The flags from a previous activity in this call must not carry
                                ' over. Only indices 1 to 22 feed the insert, and index 0 is never
                                ' written.
                                For CKk = 1 To 22
                                    ArrContatori(CKk) = 0
                                Next

                                Admin_Password = 0
                                strCont = "SELECT Modalita FROM Giornale " & _
                                             " WHERE " & SQL_Password

                                Esiste = GetReaderFromSQL(strCont, Nothing, 30)

                                ' Admin_Password is just a found-anything flag. Each returned
                                ' Modalita sets its own slot, so Giornale rows with modes 4 and 11
                                ' give Campo4 = 1 and Campo11 = 1, with every other Campo 0.
                                If Esiste.HasRows Then
                                    Admin_Password = 1
                                    Do While Esiste.Read
                                        ' Modalita is used directly as the array index. A value
                                        ' outside 0–22 raises an exception, which the Catch block
                                        ' turns into ESITO 0.
                                        ArrContatori(Esiste("Modalita")) = 1
                                    Loop
                                End If
                                Esiste.Close()

                                ' A snapshot of which due modes applied is stored against the new
                                ' attendance ID, the date and time, the activity and the centre,
                                ' but only when at least one mode matched.
                                If Admin_Password = 1 Then
                                    RunCommandFromSQL("INSERT INTO Storia_Clienti_Irregolari (ID_Presenza, Codice_Cliente, Data_Presenza, Ora_Presenza, Campo1, Campo2, Campo3, Campo4, Campo5, Campo6, Campo7, Campo8, Campo9, Campo10, Campo11, Campo12, Campo13, Campo14, Campo15, Campo16, Campo17, Campo18, Campo19, Campo20, Campo21, Campo22, Codice_Struttura, Codice_Centro) " & _
                                             " VALUES (" & Num_SqlQ(Valore) & "," & CChrQ(Cliente) & "," & _
                                             Data_SqlQ(Datarif) & "," & _
                                             Ora_SqlQ(DaOre) & "," & _
                                             Num_SqlQ(ArrContatori(1)) & "," & _
                                             Num_SqlQ(ArrContatori(2)) & "," & _
                                             Num_SqlQ(ArrContatori(3)) & "," & _
                                             Num_SqlQ(ArrContatori(4)) & "," & _
                                             Num_SqlQ(ArrContatori(5)) & "," & _
                                             Num_SqlQ(ArrContatori(6)) & "," & _
                                             Num_SqlQ(ArrContatori(7)) & "," & _
                                             Num_SqlQ(ArrContatori(8)) & "," & _
                                             Num_SqlQ(ArrContatori(9)) & "," & _
                                             Num_SqlQ(ArrContatori(10)) & "," & _
                                             Num_SqlQ(ArrContatori(11)) & "," & _
                                             Num_SqlQ(ArrContatori(12)) & "," & _
                                             Num_SqlQ(ArrContatori(13)) & "," & _
                                             Num_SqlQ(ArrContatori(14)) & "," & _
                                             Num_SqlQ(ArrContatori(15)) & "," & _
                                             Num_SqlQ(ArrContatori(16)) & "," & _
                                             Num_SqlQ(ArrContatori(17)) & "," & _
                                             Num_SqlQ(ArrContatori(18)) & "," & _
                                             Num_SqlQ(ArrContatori(19)) & "," & _
                                             Num_SqlQ(ArrContatori(20)) & "," & _
                                             Num_SqlQ(ArrContatori(21)) & "," & _
                                             Num_SqlQ(ArrContatori(22)) & "," & _
                                             CChrQ(Attivita) & "," & _
                                             CChrQ(Codice_Centro) & ")", Nothing, 30)
                                End If


                            End If

                            ' TipoPren is "Iscrizione" only if the enrollment or
                            ' fallback-enrollment block was the last to set it. If no block set
                            ' it, it is Nothing, which compares unequal here, so the
                            ' addition-style insert runs.
                            If TipoPren = "Iscrizione" Then

                                ' Links the detail row to the enrollment through its code in the
                                ' Iscrizione column. Pagato = -1 and Costo_Presenza = 0 record it
                                ' as covered, and Manuale = -1 with DaWeb = 1 mark its origin.
                                RunCommandFromSQL("INSERT INTO Presenze_Strutture (ID_Presenza, Codice_Struttura, Tipologia, Codice_Cliente, Pagato, Costo_Presenza, Ora_Presenza, Iscrizione, Cd_SubStruttura, Manuale, Codice_Centro, DaWeb) " & _
                                          " VALUES (" & Valore & ", " & CChrQ(Attivita) & ", " & Tipo_Attivita & ", " & CChrQ(Cliente) & ", -1, 0, " & Ora_SqlQ(DaOre) & ", " & CChrQ(IDPrenMa) & ", 0, -1, " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)

                            Else

                                ' Links the detail row to an addition by numeric ID and also
                                ' stores IDPac. When no addition was found, IDPrenMa is whatever
                                ' value the booking lookups left (possibly 0).
                                RunCommandFromSQL("INSERT INTO Presenze_Strutture (ID_Presenza, Codice_Struttura, Tipologia, Codice_Cliente, Pagato, Costo_Presenza, Ora_Presenza, ID_Aggiunta, Cd_SubStruttura, Manuale, ID_Pacchetto, Codice_Centro, DaWeb) " & _
                                           " VALUES (" & Valore & ", " & CChrQ(Attivita) & ", " & Tipo_Attivita & ", " & CChrQ(Cliente) & ", -1, 0, " & Ora_SqlQ(DaOre) & ", " & IDPrenMa & ", 0, -1, " & IDPac & ", " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)

                            End If

                            ' The booking is marked used, and Ingresso stores the attendance ID so
                            ' that undoing (op "2") can clear it again.
                            Select Case TipoAttivita
                                Case "1"  ''' CORSO

                                    RunCommandFromSQL("UPDATE Gestione_Prenotazioni_Corsi " & _
                                             " SET Usata=-1, Ingresso=" & Valore & _
                                             " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                             " AND ID=" & IDPren, Nothing, 30)


                                Case "2"  ''' SERVIZIO

                                    RunCommandFromSQL("UPDATE Gestione_Prenotazioni_Servizi " & _
                                             " SET Usata=-1, Ingresso=" & Valore & _
                                             " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                             " AND ID=" & IDPren, Nothing, 30)

                                Case "3", "4", "5"  ''' BODY

                                    RunCommandFromSQL("UPDATE Booking_Clienti " & _
                                             " SET Usata=-1, Ingresso=" & Valore & _
                                             " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                             " AND ID=" & IDPren, Nothing, 30)

                            End Select


                        ' Course attendance without a booking. Recupero picks whether IDPren
                        ' identifies a regular frequency row or a recovery row.
                        Case "0"
                            ' Recupero was normalized to a numeric string above, so this compares
                            ' it as a number. "0" reads Clienti_Frequenze_Corsi and anything else
                            ' reads Clienti_Recuperi_Corsi.
                            If Recupero = 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID_Iscrizione, ID_Aggiunta " & _
                                            " FROM Clienti_Frequenze_Corsi " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                            " AND ID=" & IDPren, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        IDIsc = Esiste("ID_Iscrizione")
                                        IDAgg = Esiste("ID_Aggiunta")
                                        ' Regular frequencies have no second addition, so IDAt is
                                        ' forced to 0 and the IDAt step below is skipped.
                                        IDAt = 0
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            Else

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID_Iscrizione, ID_Aggiunta, ID_Aggiunta2 " & _
                                            " FROM Clienti_Recuperi_Corsi " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                            " AND ID=" & IDPren, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        IDIsc = Esiste("ID_Iscrizione")
                                        IDAgg = Esiste("ID_Aggiunta")
                                        ' Recovery rows can name a second addition (ID_Aggiunta2).
                                        ' Its counter is raised separately below without any daily
                                        ' check.
                                        IDAt = Esiste("ID_Aggiunta2")
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()
                            End If


                            ' Unlike the booking path, the enrollment is read by ID with no
                            ' Scaduta filter, so an expired enrollment is still charged and
                            ' linked.
                            If IDIsc > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione, Prog_Riga, Giornaliero " & _
                                                     " FROM Iscrizioni_Strutture " & _
                                                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDIsc, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        ' As on the booking path, a later addition block replaces
                                        ' this with "Integrazione" when IDAgg finds a row.
                                        TipoPren = "Iscrizione"
                                        xAb = Esiste("Codice_Abbonamento")
                                        xIsc = Esiste("Codice_Iscrizione")
                                        ProgRigaIsc = Esiste("Prog_Riga")
                                        GiorM = Esiste("Giornaliero")
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                                ' xAb now comes from the enrollment row itself rather than from a
                                ' booking. If no enrollment row was read, it keeps its prior
                                ' value, Nothing on this path.
                                Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(xAb))

                                ' Same daily-subscription rule as on the booking path: any
                                ' attendance under this enrollment code on Datarif blocks
                                ' counting.
                                If Abt_Giorn <> 0 Then
                                    Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                               " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                               " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                               " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc), Nothing, 30)

                                    If Esiste2.HasRows Then
                                        Do While Esiste2.Read
                                            x = False
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste2.Close()
                                End If

                                ' Per-activity daily rule, applied only when the subscription
                                ' itself is not daily.
                                If Abt_Giorn = 0 AndAlso GiorM <> 0 Then

                                    Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                          " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                          " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                          " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc) & _
                                          " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                    If Esiste2.HasRows Then
                                        Do While Esiste2.Read
                                            x = False
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste2.Close()


                                End If

                                ' Ing_Scal is only ever set on the booking path, so here it is
                                ' still 0 and x alone decides.
                                If Ing_Scal = 0 AndAlso x Then

                                    ' Every distinct line of this enrollment that belongs to this
                                    ' Attivita is charged once. An enrollment covering the
                                    ' activity on two lines has both counters raised. No
                                    ' exhaustion or expiry handling follows on this path.
                                    Esiste2 = GetReaderFromSQL("SELECT DISTINCT Prog_Riga " & _
                                                                " FROM Iscrizioni_Strutture " & _
                                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(xIsc) & _
                                                                " AND Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                    If Esiste2.HasRows Then
                                        Do While Esiste2.Read

                                            RunCommandFromSQL("UPDATE Iscrizioni_Strutture " & _
                                            " SET SeduteFatte=SeduteFatte+1 " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(xIsc) & _
                                            " AND Prog_Riga=" & Esiste2("Prog_Riga"), Nothing, 30)
                                        Loop

                                    End If
                                    Esiste2.Close()

                                End If

                            End If

                            ' IDAgg from the frequency or recovery row names the addition. IDPac
                            ' is taken from it so the detail row can carry the package ID.
                            If IDAgg > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID_Pacchetto, Prog_Riga, Giornaliero, Codice_PacchettoM " & _
                                                     " FROM Gestione_Aggiunte " & _
                                                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDAgg, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        TipoPren = "Integrazione"
                                        IDPac = Esiste("ID_Pacchetto")
                                        ProgRigaIsc = Esiste("Prog_Riga")
                                        GiorM = Esiste("Giornaliero")
                                        CodPMult = Esiste("Codice_PacchettoM")

                                        ' On this path the package-wide daily check runs only when
                                        ' the addition belongs to a multi-package. Otherwise
                                        ' Abt_Giorn keeps whatever the enrollment block set.
                                        If Not Nullo_Vuoto(CodPMult) Then

                                            Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodPMult))

                                            If Abt_Giorn <> 0 Then
                                                Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                                       " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                                       " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                                       " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult), Nothing, 30)

                                                If Esiste2.HasRows Then
                                                    Do While Esiste2.Read
                                                        x = False
                                                        Exit Do
                                                    Loop
                                                End If
                                                Esiste2.Close()
                                            End If

                                        End If

                                        ' Per-activity daily check for additions, restricted here
                                        ' to Abt_Giorn = 0 as in the enrollment block.
                                        If Abt_Giorn = 0 AndAlso GiorM <> 0 Then

                                            Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                                 " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                                 " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                                 " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult) & _
                                                 " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()
                                        End If

                                        If Ing_Scal = 0 AndAlso x Then

                                            ' Lists the Prog_Riga values of this addition, and
                                            ' each one is charged below across all of the client's
                                            ' addition rows sharing it.
                                            Esiste2 = GetReaderFromSQL("SELECT DISTINCT Prog_Riga " & _
                                                " FROM Gestione_Aggiunte " & _
                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDAgg, Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read

                                                    ' Raised by one per matching row, with no closing of
                                                    ' exhausted rows on this path.
                                                    RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                                                        " SET SeduteFatte=SeduteFatte+1 " & _
                                                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Prog_Riga = " & Esiste2("Prog_Riga"), Nothing, 30)
                                                Loop


                                            End If
                                            Esiste2.Close()

                                        End If

                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            End If

                            ' The recovery's second addition is charged directly by ID, regardless
                            ' of x or the daily rules.
                            If IDAt > 0 Then

                                RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                                           " SET SeduteFatte=SeduteFatte+1 " & _
                                           " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID = " & IDAt, Nothing, 30)

                            End If

                            ' Header reuse as on the booking path: an existing attendance for the
                            ' client on Datarif supplies the ID, and only a detail row is added.
                            vk = True
                            Valore = 0

                            Esiste = GetReaderFromSQL("SELECT TOP 1  Presenze.ID_Presenza " & _
                                                " FROM Presenze " & _
                                                " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & _
                                                " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif), Nothing, 30)
                            If Esiste.HasRows Then
                                Do While Esiste.Read
                                    vk = False
                                    Valore = Esiste("ID_Presenza")
                                    Exit Do
                                Loop
                            End If
                            Esiste.Close()

                            ' New header: same counter allocation, header insert and
                            ' irregular-status snapshot as on the booking path.
                            If vk Then

                                ' Same bracketing as before: i = 2 marks the span in which the
                                ' Catch block must release with Semaphore(103, 0).
                                Ritorno = Semaphore(103, 1)
                                i = 2
                                ' Example: a counter of 0 gives ID 1 and a new Contatori row; a
                                ' counter of 120 gives ID 121 and an UPDATE.
                                Valore = Num_Contatore(2, 22)
                                Inserisce = False
                                If Valore = 0 Then
                                    Inserisce = True
                                    Valore = 1
                                Else
                                    Valore = Valore + 1
                                End If

                                If Inserisce Then
                                    RunCommandFromSQL("INSERT INTO Contatori (Cd_Tipo, ContatoreN) " & _
                                                        " VALUES (22," & Valore & ")", Nothing, 30)
                                Else
                                    RunCommandFromSQL("UPDATE Contatori SET ContatoreN=" & Valore & " WHERE Cd_Tipo=22", Nothing, 30)
                                End If

                                Ritorno = Semaphore(103, 0)
                                i = 1

                                ' Header for the new attendance ID, dated Datarif and timed DaOre.
                                RunCommandFromSQL("INSERT INTO Presenze (ID_Presenza,Codice_Cliente, Data_Presenza, Ora_Presenza, Fuori_Orario, Iscrizione_Scaduta, Ex_Terminali, Codice_Centro, DaWeb) " & _
                                     " VALUES (" & Valore & "," & CChrQ(Cliente) & ", " & Data_SqlQ(Datarif) & ", " & Ora_SqlQ(DaOre) & ", 0, 0, 0, " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)

                                ' Centre filter for the centre-bound Giornale modes; "(1=1)" when
                                ' the activity has no centre.
                                If Not Nullo_Vuoto(Codice_Centro) Then
                                    swCentro = " And Codice_Centro=" & CChrQ(Codice_Centro)
                                Else
                                    swCentro = " And (1=1)"
                                End If

                                ' Same due-mode condition as on the booking path. A change to the
                                ' mode rules has to be made in both copies.
                                SQL_Password = "Codice_Cliente=" & CChrQ(Cliente) & " And " & _
                                        "((Modalita=2 And (Data_Scadenza Is Null Or Data_Scadenza<=" & Data_SqlQ(Res_Data) & ")) Or " & _
                                            "(Modalita=3 And (Data_Scadenza Is Null Or Data_Scadenza<=" & Data_SqlQ(Res_Data) & ")) Or " & _
                                            "(Modalita=4 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=5 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=6 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=7 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=8 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=9 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=11) Or " & _
                                            "(Modalita=14 And (Data_Scadenza Is Null Or Data_Scadenza<=" & Data_SqlQ(Res_Data) & ")) Or " & _
                                            "(Modalita=15 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=17 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=18 " & swCentro & " And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=19 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=20 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=21 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & ") Or " & _
                                            "(Modalita=22 And Data_Scadenza<=" & Data_SqlQ(Res_Data) & "))"

                                ' The 22 mode flags are cleared before each check.
                                For CKk = 1 To 22
                                    ArrContatori(CKk) = 0
                                Next

                                Admin_Password = 0
                                strCont = "SELECT Modalita FROM Giornale " & _
                                             " WHERE " & SQL_Password

                                Esiste = GetReaderFromSQL(strCont, Nothing, 30)

                                If Esiste.HasRows Then
                                    Admin_Password = 1
                                    Do While Esiste.Read
                                        ' Each due mode sets its Campo flag. An index outside 0–22
                                        ' throws and ends the call with ESITO 0.
                                        ArrContatori(Esiste("Modalita")) = 1
                                    Loop
                                End If
                                Esiste.Close()

                                ' The irregular-client row is written only when at least one mode
                                ' was due.
                                If Admin_Password = 1 Then
                                    RunCommandFromSQL("INSERT INTO Storia_Clienti_Irregolari (ID_Presenza, Codice_Cliente, Data_Presenza, Ora_Presenza, Campo1, Campo2, Campo3, Campo4, Campo5, Campo6, Campo7, Campo8, Campo9, Campo10, Campo11, Campo12, Campo13, Campo14, Campo15, Campo16, Campo17, Campo18, Campo19, Campo20, Campo21, Campo22, Codice_Struttura, Codice_Centro) " & _
                                             " VALUES (" & Num_SqlQ(Valore) & "," & CChrQ(Cliente) & "," & _
                                             Data_SqlQ(Datarif) & "," & _
                                             Ora_SqlQ(DaOre) & "," & _
                                             Num_SqlQ(ArrContatori(1)) & "," & _
                                             Num_SqlQ(ArrContatori(2)) & "," & _
                                             Num_SqlQ(ArrContatori(3)) & "," & _
                                             Num_SqlQ(ArrContatori(4)) & "," & _
                                             Num_SqlQ(ArrContatori(5)) & "," & _
                                             Num_SqlQ(ArrContatori(6)) & "," & _
                                             Num_SqlQ(ArrContatori(7)) & "," & _
                                             Num_SqlQ(ArrContatori(8)) & "," & _
                                             Num_SqlQ(ArrContatori(9)) & "," & _
                                             Num_SqlQ(ArrContatori(10)) & "," & _
                                             Num_SqlQ(ArrContatori(11)) & "," & _
                                             Num_SqlQ(ArrContatori(12)) & "," & _
                                             Num_SqlQ(ArrContatori(13)) & "," & _
                                             Num_SqlQ(ArrContatori(14)) & "," & _
                                             Num_SqlQ(ArrContatori(15)) & "," & _
                                             Num_SqlQ(ArrContatori(16)) & "," & _
                                             Num_SqlQ(ArrContatori(17)) & "," & _
                                             Num_SqlQ(ArrContatori(18)) & "," & _
                                             Num_SqlQ(ArrContatori(19)) & "," & _
                                             Num_SqlQ(ArrContatori(20)) & "," & _
                                             Num_SqlQ(ArrContatori(21)) & "," & _
                                             Num_SqlQ(ArrContatori(22)) & "," & _
                                            CChrQ(Attivita) & "," & _
                                             CChrQ(Codice_Centro) & ")", Nothing, 30)
                                End If

                            End If

                            ' TipoPren comes from the enrollment or addition lookup above. If
                            ' neither found a row, it is Nothing and the addition-style insert is
                            ' used.
                            If TipoPren = "Iscrizione" Then

                                ' On this path the Iscrizione column receives xIsc, the enrollment
                                ' code read from Iscrizioni_Strutture.
                                RunCommandFromSQL("INSERT INTO Presenze_Strutture (ID_Presenza, Codice_Struttura, Tipologia, Codice_Cliente, Pagato, Costo_Presenza, Ora_Presenza, Iscrizione, Cd_SubStruttura, Manuale, Codice_Centro, DaWeb) " & _
                                          " VALUES (" & Valore & ", " & CChrQ(Attivita) & ", " & Tipo_Attivita & ", " & CChrQ(Cliente) & ", -1, 0, " & Ora_SqlQ(DaOre) & ", " & CChrQ(xIsc) & ", 0, -1, " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)

                            Else

                                ' On this path the detail row stores IDAgg and IDPac from the
                                ' addition. Both are 0 when the frequency row named no addition.
                                RunCommandFromSQL("INSERT INTO Presenze_Strutture (ID_Presenza, Codice_Struttura, Tipologia, Codice_Cliente, Pagato, Costo_Presenza, Ora_Presenza, ID_Aggiunta, Cd_SubStruttura, Manuale, ID_Pacchetto, Codice_Centro, DaWeb) " & _
                                                " VALUES (" & Valore & ", " & CChrQ(Attivita) & ", " & Tipo_Attivita & ", " & CChrQ(Cliente) & ", -1, 0, " & Ora_SqlQ(DaOre) & ", " & IDAgg & ", 0, -1, " & IDPac & ", " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)

                            End If

                        ' Manual recovery: an existing manual entry is replaced, then Recupero
                        ' attendance rows are created for the same slot.
                        Case "1"

                            ' A previous manual registration for this activity, date and IDRif is
                            ' removed together with the attendance header it created, before the
                            ' new one is written.
                            If IDPresenza > 0 Then

                                RunCommandFromSQL("DELETE FROM Attivita_Presenze_Manuali " & _
                                        " WHERE Codice=" & CChrQ(Attivita) & _
                                        " AND Data_Attivita=" & Data_SqlQ(Datarif) & " AND IDRif=" & IDPren, Nothing, 30)

                                ' Only the header is deleted here, by client and attendance ID.
                                RunCommandFromSQL("DELETE FROM Presenze " & _
                                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                        " AND ID_Presenza=" & IDPresenza, Nothing, 30)

                            End If

                            ' With Recupero = 0 the method stops after the deletion above, so the
                            ' call only cancels.
                            If Recupero > 0 Then
                                Select Case TipoAttivita
                                    Case "1"  ''' CORSO

                                        ' The slot's end time AOre is read from the course or
                                        ' service timetable row IDPren. For other TipoAttivita
                                        ' values DatIniEs stays Nothing when formatted into AOre.
                                        DatIniEs = DLookUpQ("AOre", "Orario_Istruttori_Corsi", "ID=" & IDPren & " And Codice_Corso=" & CChrQ(Attivita))
                                    Case "2"  ''' SERVIZIO

                                        DatIniEs = DLookUpQ("AOre", "Orario_Servizi", "ID=" & IDPren & " And Codice_Servizio=" & CChrQ(Attivita))

                                End Select
                                '*** INSERT RECUPERO
                                RunCommandFromSQL("INSERT INTO Attivita_Presenze_Manuali (Tipologia, Codice, IDRif, Data_Attivita, DaOre, AOre, NumPresenze, Codice_Operatore) " & _
                                    " VALUES (" & Tipo_Attivita & ", " & CChrQ(Attivita) & ", " & IDPren & ", " & Data_SqlQ(Datarif) & ", " & Ora_SqlQ(DaOre) & ", " & Ora_SqlQ(DatIniEs) & ", " & Recupero & ", 'WEB')", Nothing, 30)

                                ' Re-reads the ID of the manual row just inserted by matching all
                                ' its written values and taking the highest. ContP then ties every
                                ' detail row below to that manual entry through IDProv.
                                ContP = DMaxQ("ID", "Attivita_Presenze_Manuali", "Tipologia=" & Tipo_Attivita & " And Codice=" & CChrQ(Attivita) & " And IDRif=" & IDPren & " And Data_Attivita=" & Data_SqlQ(Datarif) & " And DaOre=" & Ora_SqlQ(DaOre) & " And NumPresenze=" & Recupero & " And Codice_Operatore='WEB'")

                                ' Manual recoveries always get a new attendance ID. An existing
                                ' header for the same day is not looked up or reused.
                                Ritorno = Semaphore(103, 1)
                                i = 2
                                ' Counter 22 is read and advanced exactly as on the other paths; 0
                                ' starts the sequence at 1.
                                Valore = Num_Contatore(2, 22)
                                Inserisce = False
                                If Valore = 0 Then
                                    Inserisce = True
                                    Valore = 1
                                Else
                                    Valore = Valore + 1
                                End If

                                If Inserisce Then
                                    RunCommandFromSQL("INSERT INTO Contatori (Cd_Tipo, ContatoreN) " & _
                                                        " VALUES (22," & Valore & ")", Nothing, 30)
                                Else
                                    RunCommandFromSQL("UPDATE Contatori SET ContatoreN=" & Valore & " WHERE Cd_Tipo=22", Nothing, 30)
                                End If

                                Ritorno = Semaphore(103, 0)
                                i = 1

                                ' One header for the whole recovery group, stamped with DaOre and
                                ' the activity's centre.
                                RunCommandFromSQL("INSERT INTO Presenze (ID_Presenza,Codice_Cliente, Data_Presenza, Ora_Presenza, Fuori_Orario, Iscrizione_Scaduta, Ex_Terminali, Codice_Centro, DaWeb) " & _
                                                    " VALUES (" & Valore & "," & CChrQ(Cliente) & ", " & Data_SqlQ(Datarif) & ", " & Ora_SqlQ(DaOre) & ", 0, 0, 0, " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)

                                ' One detail row per recovered entry, all under the same
                                ' attendance ID. Example: Recupero "3" inserts three
                                ' Presenze_Strutture rows. Tipologia is fixed at 2 here, whatever
                                ' TipoAttivita was.
                                For CKk = 1 To Recupero

                                    RunCommandFromSQL("INSERT INTO Presenze_Strutture (Codice_Cliente, ID_Presenza, Tipologia, Codice_Struttura, Pagato, Ora_Presenza, Manuale, IDProv, Codice_Centro, DaWeb) " & _
                                                       " VALUES (" & CChrQ(Cliente) & ", " & Valore & ", 2, " & CChrQ(Attivita) & ", -1, " & Ora_SqlQ(DaOre) & ", -1, " & ContP & ", " & CChrQ(Codice_Centro) & ", 1)", Nothing, 30)

                                Next
                            End If

                    End Select

                ' Undo. The activity's detail rows are deleted first, then, depending on APren,
                ' booking state and session counters are rolled back.
                Case "2"

                    ' Only the detail rows for this Attivita are removed, so other activities
                    ' recorded under the same attendance ID survive.
                    If IDPresenza > 0 Then
                        '*** DELETE DI ATTIVITA PRESENZE STRUTTURE
                        RunCommandFromSQL("DELETE FROM Presenze_Strutture " & _
                                               " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                               " AND Codice_Struttura=" & CChrQ(Attivita) & _
                                               " AND ID_Presenza=" & IDPresenza, Nothing, 30)

                        ' The header is deleted only when no detail row of any activity remains.
                        ' Example: a course and a service on one header: undoing the course keeps
                        ' the header; undoing the service afterwards removes it.
                        If DExistsQ("*", "Presenze_Strutture", "Codice_Cliente=" & CChrQ(Cliente) & " And ID_Presenza=" & IDPresenza) = 0 Then
                            RunCommandFromSQL("DELETE FROM Presenze " & _
                                                       " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                                       " AND ID_Presenza=" & IDPresenza, Nothing, 30)
                        End If

                    End If

                    ' With APren "-1" the booking is reloaded to find what it consumed. With "0"
                    ' the frequency or recovery row is read. With "1" nothing beyond the deletion
                    ' above happens.
                    Select Case APren
                        Case "-1"

                            Select Case TipoAttivita
                                Case "1"  ''' CORSO

                                    ' IDPrenMa is reset here and in the Body branch but not in the
                                    ' Servizio branch, where it starts as Nothing. Nothing
                                    ' compares as 0 in the IDPrenMa > 0 test below.
                                    IDPrenMa = 0
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Aggiunta, ID_Pacchetto, Ingresso_Scalato " & _
                                         " FROM Gestione_Prenotazioni_Corsi " & _
                                         " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            xAb = Esiste("Codice_Abbonamento")
                                            xIsc = Esiste("Codice_Iscrizione")
                                            IDIsc = Esiste("ID_Iscrizione")
                                            IDAgg = Esiste("ID_Aggiunta")
                                            IDPac = Esiste("ID_Pacchetto")
                                            Ing_Scal = Esiste("Ingresso_Scalato")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                    ' Single-entry addition linked to this course booking; it is
                                    ' reopened below.
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID, SeduteFatte " & _
                                                " FROM Gestione_Aggiunte " & _
                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Singola_Corsi=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            IDPrenMa = Esiste("ID")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                Case "2"  ''' SERVIZIO

                                    ' Service booking data feeding the enrollment and addition
                                    ' rollback below.
                                    Esiste = GetReaderFromSQL("SELECT Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Aggiunta, ID_Pacchetto, Ingresso_Scalato " & _
                                         " FROM Gestione_Prenotazioni_Servizi " & _
                                         " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            xAb = Esiste("Codice_Abbonamento")
                                            xIsc = Esiste("Codice_Iscrizione")
                                            IDIsc = Esiste("ID_Iscrizione")
                                            IDAgg = Esiste("ID_Aggiunta")
                                            IDPac = Esiste("ID_Pacchetto")
                                            Ing_Scal = Esiste("Ingresso_Scalato")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID, SeduteFatte " & _
                                            " FROM Gestione_Aggiunte " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Singola_Servizi=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            IDPrenMa = Esiste("ID")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                ' For Booking_Clienti the pivot booking ID again serves as the key
                                ' for the single-entry addition lookup.
                                Case "3", "4", "5"  ''' BODY

                                    IDPrenMa = 0
                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID_PivotPrenotazione, Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Aggiunta, ID_Pacchetto, Ingresso_Scalato " & _
                                         " FROM Booking_Clienti " & _
                                         " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPren, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            xAb = Esiste("Codice_Abbonamento")
                                            xIsc = Esiste("Codice_Iscrizione")
                                            IDIsc = Esiste("ID_Iscrizione")
                                            IDAgg = Esiste("ID_Aggiunta")
                                            IDPac = Esiste("ID_Pacchetto")
                                            Ing_Scal = Esiste("Ingresso_Scalato")
                                            IDPrenMa = Esiste("ID_PivotPrenotazione")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()

                                    Esiste = GetReaderFromSQL("SELECT TOP 1 ID, SeduteFatte " & _
                                                 " FROM Gestione_Aggiunte " & _
                                                 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Singola=" & IDPrenMa, Nothing, 30)

                                    If Esiste.HasRows Then
                                        Do While Esiste.Read
                                            IDPrenMa = Esiste("ID")
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste.Close()
                            End Select

                            ' Reopens the single-entry addition: counter back to 0, not expired,
                            ' expiry date cleared.
                            If IDPrenMa > 0 Then

                                RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                                           " SET SeduteFatte=0, Scaduta=0, Data_Scadenza=Null " & _
                                           " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDPrenMa, Nothing, 30)
                            End If

                            ' Only an enrollment that had started by Datarif, was still valid on
                            ' Datarif and still has sessions left (or unlimited ones) is rolled
                            ' back. A line with every session used (Sedute-SeduteFatte = 0) is not
                            ' matched, and its counter stays as it is.
                            If IDIsc > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 Codice_Iscrizione, Sedute, SeduteFatte, Giornaliero " & _
                                                     " FROM Iscrizioni_Strutture " & _
                                                     " WHERE ID=" & IDIsc & " AND Codice_Cliente=" & CChrQ(Cliente) & " AND Data_Inizio<=" & Data_SqlQ(Datarif) & _
                                                     " AND ((Scaduta=0) OR (Scaduta<>0 AND Data_Scadenza>=" & Data_SqlQ(Datarif) & ")) AND ((Sedute=0) OR (Sedute-SeduteFatte>0))", Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        TipoPren = "Iscrizione"
                                        GiorM = Esiste("Giornaliero")
                                        Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(xAb))

                                        ' At this point the attendance being undone has already
                                        ' been deleted. If another attendance under the same
                                        ' enrollment remains for Datarif, the day is still
                                        ' charged, so x is cleared and no session is given back.
                                        If Abt_Giorn <> 0 Then
                                            Esiste2 = GetReaderFromSQL( _
                                            "SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                            " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                            " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                            " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()
                                        End If

                                        ' Per-activity variant: only a remaining attendance for
                                        ' the same Attivita on Datarif prevents the give-back.
                                        If Abt_Giorn = 0 AndAlso GiorM <> 0 Then

                                            Esiste2 = GetReaderFromSQL( _
                                            "SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                            " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                            " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                            " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc) & _
                                            " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()

                                        End If

                                        ' A booking whose entry had been deducted (Ing_Scal
                                        ' nonzero) gets nothing back here, mirroring the
                                        ' registration side.
                                        If Ing_Scal = 0 AndAlso x Then

                                            ' The lines matched are those of this enrollment ID.
                                            ' Each Prog_Riga found is lowered by one across the
                                            ' lines of the enrollment code.
                                            Esiste2 = GetReaderFromSQL("SELECT DISTINCT Prog_Riga " & _
                                                                " FROM Iscrizioni_Strutture " & _
                                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(xIsc) & _
                                                                " AND ID=" & Num_SqlQ(IDIsc), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read

                                                    RunCommandFromSQL("UPDATE Iscrizioni_Strutture " & _
                                                    " SET SeduteFatte=SeduteFatte-1 " & _
                                                    " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(xIsc) & _
                                                    " AND Prog_Riga=" & Esiste2("Prog_Riga"), Nothing, 30)
                                                Loop
                                            End If
                                            Esiste2.Close()

                                        End If

                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            End If
                            ' Addition rollback with the same start, validity and
                            ' remaining-session filter as the enrollment above, excluding
                            ' single-entry rows.
                            If IDAgg > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID, Sedute, SeduteFatte, Giornaliero, Codice_Pacchetto, Codice_PacchettoM " & _
                                             " FROM Gestione_Aggiunte " & _
                                             " WHERE ID=" & IDAgg & " AND Codice_Cliente=" & CChrQ(Cliente) & _
                                             " AND (Singola=0 And Singola_Corsi=0 And Singola_Servizi=0) And Data_Inizio<=" & Data_SqlQ(Datarif) & _
                                             " AND ((Scaduta=0) OR (Scaduta<>0 AND Data_Scadenza>=" & Data_SqlQ(Datarif) & ")) AND ((Sedute=0) OR (Sedute-SeduteFatte>0))", Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        TipoPren = "Integrazione"
                                        GiorM = Esiste("Giornaliero")
                                        CodPMult = Esiste("Codice_PacchettoM")
                                        ' The package-wide daily check runs only for multi-package
                                        ' additions. Otherwise Abt_Giorn keeps the enrollment
                                        ' block's value.
                                        If Not Nullo_Vuoto(CodPMult) Then
                                            Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodPMult))
                                            If Abt_Giorn <> 0 Then
                                                Esiste2 = GetReaderFromSQL( _
                                                "SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                               " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                               " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                               " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult), Nothing, 30)

                                                If Esiste2.HasRows Then
                                                    Do While Esiste2.Read
                                                        x = False
                                                        Exit Do
                                                    Loop
                                                End If
                                                Esiste2.Close()
                                            End If
                                        End If

                                        ' Per-activity check for additions, used when the
                                        ' package-wide rule does not apply.
                                        If Abt_Giorn = 0 AndAlso GiorM <> 0 Then

                                            Esiste2 = GetReaderFromSQL( _
                                            "SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                            " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                            " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                            " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult) & _
                                                " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()

                                        End If

                                        If Ing_Scal = 0 AndAlso x Then

                                            ' Gives back one session on every client addition row
                                            ' sharing this addition's Prog_Riga. Expired rows are
                                            ' not reopened by this step.
                                            Esiste2 = GetReaderFromSQL("SELECT DISTINCT Prog_Riga " & _
                                                " FROM Gestione_Aggiunte " & _
                                                " WHERE ID=" & IDAgg & " AND Codice_Cliente=" & CChrQ(Cliente), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read

                                                    RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                                                        " SET SeduteFatte=SeduteFatte-1 " & _
                                                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Prog_Riga = " & Esiste2("Prog_Riga"), Nothing, 30)

                                                Loop
                                            End If
                                            Esiste2.Close()

                                        End If

                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            End If


                            ' The booking is made available again and its link to the deleted
                            ' attendance is cleared.
                            Select Case TipoAttivita
                                Case "1"  ''' CORSO
                                    RunCommandFromSQL("UPDATE Gestione_Prenotazioni_Corsi " & _
                                     " SET Usata=0, Ingresso=0 " & _
                                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                     " AND ID=" & IDPren, Nothing, 30)

                                Case "2"  ''' SERVIZIO

                                    RunCommandFromSQL("UPDATE Gestione_Prenotazioni_Servizi " & _
                                     " SET Usata=0, Ingresso=0 " & _
                                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                     " AND ID=" & IDPren, Nothing, 30)

                                Case "3", "4", "5"  ''' BODY
                                    RunCommandFromSQL("UPDATE Booking_Clienti " & _
                                     " SET Usata=0, Ingresso=0 " & _
                                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                     " AND ID=" & IDPren, Nothing, 30)
                            End Select

                        ' Undo for course attendance without a booking. The counters raised on
                        ' registration are lowered by the same rules.
                        Case "0"
                            If Recupero = 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID_Iscrizione, ID_Aggiunta " & _
                                            " FROM Clienti_Frequenze_Corsi " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                            " AND ID=" & IDPren, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        IDIsc = Esiste("ID_Iscrizione")
                                        IDAgg = Esiste("ID_Aggiunta")
                                        ' Regular frequencies have no second addition to give
                                        ' back.
                                        IDAt = 0
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            Else

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID_Iscrizione, ID_Aggiunta, ID_Aggiunta2 " & _
                                            " FROM Clienti_Recuperi_Corsi " & _
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                            " AND ID=" & IDPren, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        IDIsc = Esiste("ID_Iscrizione")
                                        IDAgg = Esiste("ID_Aggiunta")
                                        IDAt = Esiste("ID_Aggiunta2")
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()
                            End If

                            ' The enrollment is read by ID without validity filters, matching how
                            ' registration on this path charged it.
                            If IDIsc > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione, Prog_Riga, Giornaliero " & _
                                                     " FROM Iscrizioni_Strutture " & _
                                                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDIsc, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        xAb = Esiste("Codice_Abbonamento")
                                        xIsc = Esiste("Codice_Iscrizione")
                                        ProgRigaIsc = Esiste("Prog_Riga")
                                        GiorM = Esiste("Giornaliero")
                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                                ' Daily rule from the subscription registry, as used when the
                                ' session was charged.
                                Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(xAb))

                                ' A remaining attendance on Datarif under this enrollment code
                                ' keeps the day charged.
                                If Abt_Giorn <> 0 Then

                                    Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                          " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                          " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                          " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc), Nothing, 30)

                                    If Esiste2.HasRows Then
                                        Do While Esiste2.Read
                                            x = False
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste2.Close()

                                End If

                                ' Per-activity check: only a remaining attendance for the same
                                ' Attivita keeps the session charged.
                                If Abt_Giorn = 0 AndAlso GiorM <> 0 Then

                                    Esiste2 = GetReaderFromSQL("SELECT Presenze_Strutture.ID_Presenza " & _
                                         " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                                         " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                         " AND Presenze_Strutture.Iscrizione=" & CChrQ(xIsc) & _
                                         " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                    If Esiste2.HasRows Then
                                        Do While Esiste2.Read
                                            x = False
                                            Exit Do
                                        Loop
                                    End If
                                    Esiste2.Close()

                                End If

                                ' Ing_Scal is still 0 on this path, so x alone decides whether a
                                ' session is given back.
                                If Ing_Scal = 0 AndAlso x Then

                                    ' Registration on this path charged the lines of this
                                    ' activity. This query picks the lines by enrollment ID
                                    ' instead.
                                    Esiste2 = GetReaderFromSQL("SELECT DISTINCT Prog_Riga " & _
                                                        " FROM Iscrizioni_Strutture " & _
                                                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(xIsc) & _
                                                        " AND ID=" & Num_SqlQ(IDIsc), Nothing, 30)

                                    If Esiste2.HasRows Then
                                        Do While Esiste2.Read

                                            RunCommandFromSQL("UPDATE Iscrizioni_Strutture " & _
                                    " SET SeduteFatte=SeduteFatte-1 " & _
                                    " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(xIsc) & _
                                    " AND Prog_Riga=" & Esiste2("Prog_Riga"), Nothing, 30)
                                        Loop

                                    End If
                                    Esiste2.Close()


                                End If

                            End If

                            ' The addition named by the frequency or recovery row gives back its
                            ' session under the same daily rules.
                            If IDAgg > 0 Then

                                Esiste = GetReaderFromSQL("SELECT TOP 1 ID_Pacchetto, Prog_Riga, Giornaliero, Codice_PacchettoM " & _
                                                     " FROM Gestione_Aggiunte " & _
                                                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & IDAgg, Nothing, 30)

                                If Esiste.HasRows Then
                                    Do While Esiste.Read
                                        IDPac = Esiste("ID_Pacchetto")
                                        ProgRigaIsc = Esiste("Prog_Riga")
                                        GiorM = Esiste("Giornaliero")
                                        CodPMult = Esiste("Codice_PacchettoM")

                                        ' Package-wide check only for additions belonging to a
                                        ' multi-package.
                                        If Not Nullo_Vuoto(CodPMult) Then

                                            Abt_Giorn = DLookUpQ("Giornaliero", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodPMult))

                                            If Abt_Giorn <> 0 Then
                                                Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                               " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                               " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                               " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult), Nothing, 30)

                                                If Esiste2.HasRows Then
                                                    Do While Esiste2.Read
                                                        x = False
                                                        Exit Do
                                                    Loop
                                                End If
                                                Esiste2.Close()

                                            End If

                                        End If
                                        ' Per-activity daily check when no package-wide rule
                                        ' applies.
                                        If Abt_Giorn = 0 AndAlso GiorM <> 0 Then

                                            Esiste2 = GetReaderFromSQL("SELECT TOP 1 Presenze_Strutture.ID_Presenza " & _
                                               " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente INNER JOIN Gestione_Aggiunte ON Presenze_Strutture.ID_Aggiunta=Gestione_Aggiunte.ID AND Presenze_Strutture.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " & _
                                               " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) & _
                                               " AND Gestione_Aggiunte.Codice_PacchettoM=" & CChrQ(CodPMult) & _
                                                " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita), Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read
                                                    x = False
                                                    Exit Do
                                                Loop
                                            End If
                                            Esiste2.Close()

                                        End If

                                        ' Each Prog_Riga of this addition is lowered by one across
                                        ' the client's addition rows sharing it.
                                        If Ing_Scal = 0 AndAlso x Then

                                            Esiste2 = GetReaderFromSQL("SELECT DISTINCT Prog_Riga " & _
                                                                " FROM Gestione_Aggiunte " & _
                                                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                                                " AND ID=" & IDAgg, Nothing, 30)

                                            If Esiste2.HasRows Then
                                                Do While Esiste2.Read

                                                    RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                                    " SET SeduteFatte=SeduteFatte-1 " & _
                                    " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Prog_Riga = " & Esiste2("Prog_Riga"), Nothing, 30)
                                                Loop

                                            End If
                                            Esiste2.Close()

                                        End If

                                        Exit Do
                                    Loop
                                End If
                                Esiste.Close()

                            End If

                            ' The recovery's second addition gets its session back
                            ' unconditionally, mirroring the unconditional charge on registration.
                            If IDAt > 0 Then
                                RunCommandFromSQL("UPDATE Gestione_Aggiunte " & _
                              " SET SeduteFatte=SeduteFatte-1 " & _
                              " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID = " & IDAt, Nothing, 30)


                            End If

                        ' Undoing a manual recovery needs only the deletion done at the start of
                        ' op "2".
                        Case "1"

                    End Select

                ' Unknown op values change nothing and still report ESITO 1.
                Case Else

            End Select

        Catch ex As Exception

            ' Any failure, whether from a query, a type conversion or an out-of-range mode, ends
            ' the call with ESITO 0 and the exception text. No transaction is begun here and every
            ' command passes Nothing as its second argument, so statements already run before the
            ' failure are not undone by this block.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & Nome_Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            ' i = 2 only between the two Semaphore calls around the counter update, so
            ' Semaphore(103, 0) is called here only when the failure happened inside that span.
            If i = 2 Then
                Ritorno = Semaphore(103, 0)
            End If
        Finally
            ' TuttoOK, as converted by BW_CStr, is 1 unless the Catch block ran. MsgErrore is
            ' wrapped in CDATA and holds no text on success, since it was reset at the start.
            rst_Report = rst_Report & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            rst_Report = rst_Report & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            rst_Report = rst_Report & "</REGISTRA>"

            ' The report is the function's only result. Callers learn success or failure from
            ' ESITO, not from an exception.
            Registra_Attivita_Presenze = rst_Report
            Esiste = Nothing
            Esiste2 = Nothing
            ' The shared connection is closed on every exit, so the next call opens it again at
            ' the start.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function


End Class
