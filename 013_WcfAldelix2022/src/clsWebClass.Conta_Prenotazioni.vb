' Counts a client's bookings from three sources (course bookings, service bookings and general
' bookings joined to Booking_Clienti) by copying the matching rows into the work table
' wTmp_OrariConsentiti_SQL under a freshly generated ID_Sessione, counting those rows and then
' deleting them. Conta_Prenotazioni builds three parallel WHERE clauses, Check, Check1 and Check2,
' from the date range, an optional weekday pattern read from Intervalli_DD, and optional
' subscription, enrollment, package, add-on and activity filters. Each filter is applied to the
' matching column of each source. When TipoOp is 1 it also removes bookings on Data1 that already
' have a matching presence inside the tolerance window before counting. It relies on class-level
' state: the connection cnGlob with strConnection, ID_Sessione, and the error fields TuttoOK and
' MsgErrore.
Imports System.Configuration.ConfigurationManager
Imports System.Security.Cryptography
Imports System.Web
Imports System
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit

Partial Public Class clsWebClass
    ''' <summary>
    ''' Returns how many bookings of Cliente match the filters, or 0 on any exception, so a caller
    ''' can only tell "no bookings" from "failure" by reading TuttoOK. TipoOp 1 counts only bookings
    ''' whose entry was not yet deducted and that have no presence on Data1, TipoOp 2 matches
    ''' enrollment and add-on rows by exact ID, and any other value matches every row sharing the
    ''' same Prog_Riga. Cliente is ByRef and is overwritten during the TipoOp 1 presence check.
    ''' </summary>
    Private Function Conta_Prenotazioni(ByRef Cliente, ByRef Data1, ByRef Data2, ByRef Abbonamento, ByRef IDAggiunta, ByRef Attivita, ByRef IDIscrizione, ByRef Iscrizione, ByRef IDPacchetto, ByRef ID_Intervallo, ByRef DataPren, ByRef TipoOp) As Integer
        Const NomeFunzione As String = "Conta_Prenotazioni"
        Dim rst As SqlDataReader
        Dim rst1 As SqlDataReader
        Dim sSQL As String
        Dim Check As String
        Dim Check1 As String
        Dim Check2 As String
        Dim CheckSessione As Object
        Dim Anagr_Tolleranza As Object = Nothing
        Dim DataOggi As Date
        Dim DataPren1, OraPren1, OraPren2 As Object
        Dim IDPresenza As Object
        Dim ProgRiga As Object
        Dim Lun, Mar, Mer, Gio, Ven, Sab, Dom As Object
        Dim Memo1 As String = Nothing
        Dim Memo2 As String = Nothing
        Dim Memo3 As String = Nothing
        Dim IDIntervallo As Object
        ' ContaWhere is set once the first selected weekday opens the "(... OR ...)" group in the
        ' Check strings, and ContaWhere2 once the first excluded weekday opens the "(... AND ...)"
        ' group in the Memo strings; both are used to decide whether a parenthesis must be opened
        ' and closed.
        Dim ContaWhere As Object = 0
        Dim ContaWhere2 As Object = 0
        ' Holds the number of rows left in the work table for this session just before they are
        ' deleted; it is the function's result.
        Dim ContatoreGenerale As Integer

        Try
            ' The connection is shared class state, so it is reopened here only when a previous
            ' call or failure left it closed.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If


            ' Every row inserted below is tagged with this value, and the count and the deletes
            ' are limited to it, so rows carrying other ID_Sessione values in the same work table
            ' are neither counted nor removed. ID_Sessione is not declared in this method.
            ID_Sessione = Genera_Random()
            ' Kept as a ready-made WHERE fragment because it is reused by the presence query, the
            ' count and both cleanup deletes, including the one in the Catch block.
            CheckSessione = " ID_Sessione=" & ID_Sessione

            DataOggi = Today()

            ' These zeros are the defaults when Intervalli_DD has no row for ID_Intervallo; with
            ' every day at zero, all seven days end up in the exclusion group and no booking can
            ' match.
            Lun = 0
            Mar = 0
            Mer = 0
            Gio = 0
            Ven = 0
            Sab = 0
            Dom = 0

            ' Base filter for course bookings: this client, Enroll not zero, Ingresso at least -1,
            ' booked on or after Data1; Check1 and Check2 repeat the same rules for services and
            ' for general bookings.
            Check = "Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " And Gestione_Prenotazioni_Corsi.Enroll<>0 And Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Data1) & " And Gestione_Prenotazioni_Corsi.Ingresso>=-1"
            If Not Nullo_Vuoto(Data2) Then
                Check = Check + " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If
            Check1 = "Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " And Gestione_Prenotazioni_Servizi.Enroll<>0 And Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Data1) & " And Gestione_Prenotazioni_Servizi.Ingresso>=-1"
            If Not Nullo_Vuoto(Data2) Then
                Check1 = Check1 + " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If
            ' For general bookings the client, Ingresso and later the enrollment, package and
            ' add-on columns come from Booking_Clienti, while the date and activity come from the
            ' joined Gestione_Prenotazioni row.
            Check2 = "Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " And Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Data1) & " And Booking_Clienti.Ingresso>=-1"
            If Not Nullo_Vuoto(Data2) Then
                Check2 = Check2 + " AND Gestione_Prenotazioni.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If

            ' Mode 1 counts only bookings whose entry has not yet been deducted; later this mode
            ' also removes bookings already matched by a presence.
            If TipoOp = 1 Then
                Check = Check + " And Gestione_Prenotazioni_Corsi.Ingresso_Scalato=0"
                Check1 = Check1 + " And Gestione_Prenotazioni_Servizi.Ingresso_Scalato=0"
                Check2 = Check2 + " And Booking_Clienti.Ingresso_Scalato=0"
            End If

            ' Resetting the flags and the Memo strings before the weekday block keeps the
            ' parenthesis logic correct, since both rely on starting from zero and Nothing.
            ContaWhere = 0
            Memo1 = Nothing
            ContaWhere2 = 0
            Memo2 = Nothing

            ' The weekday filter is applied only when an interval ID is given; without it,
            ' bookings on any day of the week are counted.
            If ID_Intervallo > 0 Then
                DataPren1 = Weekday(DataPren, vbMonday)
                'Recupero la struttura del giorno scelto
                sSQL = "SELECT Lun, Mar, Mer, Gio, Ven, Sab, Dom " & _
                        " FROM Intervalli_DD " & _
                        " WHERE ID=" & CLng(ID_Intervallo)
                ' Only the first row is read (Exit While), so if several rows shared the ID the
                ' first one returned would decide the weekday pattern.
                rst = GetReaderFromSQL(sSQL, Nothing, 30)
                If rst.HasRows Then
                    While rst.Read
                        Lun = rst("Lun")
                        Mar = rst("Mar")
                        Mer = rst("Mer")
                        Gio = rst("Gio")
                        Ven = rst("Ven")
                        Sab = rst("Sab")
                        Dom = rst("Dom")
                        Exit While
                    End While
                End If
                rst.Close()
                ' Each day flag adds its DATEPART(weekday) number to the OR group when set and to
                ' the AND-not group when not set. The numbers assume SQL Server's default
                ' DATEFIRST of 7, where Sunday is 1, Monday (Lun) is 2 and Saturday (Sab) is 7.
                If Lun <> 0 Then
                    If ContaWhere = 0 Then
                        ContaWhere = 1
                        Check = Check + " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=2"
                        Check1 = Check1 + " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=2"
                        Check2 = Check2 + " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=2"
                    Else
                        Check = Check + " OR DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=2"
                        Check1 = Check1 + " OR DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=2"
                        Check2 = Check2 + " OR DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=2"
                    End If
                Else
                    If ContaWhere2 = 0 Then
                        ContaWhere2 = 1
                        Memo1 = Memo1 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>2"
                        Memo2 = Memo2 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>2"
                        Memo3 = Memo3 & " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>2"
                    Else
                        Memo1 = Memo1 & " AND DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>2"
                        Memo2 = Memo2 & " AND DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>2"
                        Memo3 = Memo3 & " AND DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>2"
                    End If
                End If
                If Mar <> 0 Then
                    If ContaWhere = 0 Then
                        ContaWhere = 1
                        Check = Check + " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=3"
                        Check1 = Check1 + " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=3"
                        Check2 = Check2 + " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=3"
                    Else
                        Check = Check + " OR DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=3"
                        Check1 = Check1 + " OR DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=3"
                        Check2 = Check2 + " OR DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=3"
                    End If
                Else
                    If ContaWhere2 = 0 Then
                        ContaWhere2 = 1
                        Memo1 = Memo1 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>3"
                        Memo2 = Memo2 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>3"
                        Memo3 = Memo3 & " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>3"
                    Else
                        Memo1 = Memo1 & " AND DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>3"
                        Memo2 = Memo2 & " AND DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>3"
                        Memo3 = Memo3 & " AND DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>3"
                    End If
                End If
                If Mer <> 0 Then
                    If ContaWhere = 0 Then
                        ContaWhere = 1
                        Check = Check + " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=4"
                        Check1 = Check1 + " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=4"
                        Check2 = Check2 + " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=4"
                    Else
                        Check = Check + " OR DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=4"
                        Check1 = Check1 + " OR DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=4"
                        Check2 = Check2 + " OR DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=4"
                    End If
                Else
                    If ContaWhere2 = 0 Then
                        ContaWhere2 = 1
                        Memo1 = Memo1 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>4"
                        Memo2 = Memo2 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>4"
                        Memo3 = Memo3 & " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>4"
                    Else
                        Memo1 = Memo1 & " AND DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>4"
                        Memo2 = Memo2 & " AND DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>4"
                        Memo3 = Memo3 & " AND DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>4"
                    End If
                End If
                If Gio <> 0 Then
                    If ContaWhere = 0 Then
                        ContaWhere = 1
                        Check = Check + " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=5"
                        Check1 = Check1 + " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=5"
                        Check2 = Check2 + " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=5"
                    Else
                        Check = Check + " OR DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=5"
                        Check1 = Check1 + " OR DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=5"
                        Check2 = Check2 + " OR DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=5"
                    End If
                Else
                    If ContaWhere2 = 0 Then
                        ContaWhere2 = 1
                        Memo1 = Memo1 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>5"
                        Memo2 = Memo2 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>5"
                        Memo3 = Memo3 & " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>5"
                    Else
                        Memo1 = Memo1 & " AND DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>5"
                        Memo2 = Memo2 & " AND DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>5"
                        Memo3 = Memo3 & " AND DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>5"
                    End If
                End If
                If Ven <> 0 Then
                    If ContaWhere = 0 Then
                        ContaWhere = 1
                        Check = Check + " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=6"
                        Check1 = Check1 + " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=6"
                        Check2 = Check2 + " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=6"
                    Else
                        Check = Check + " OR DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=6"
                        Check1 = Check1 + " OR DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=6"
                        Check2 = Check2 + " OR DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=6"
                    End If
                Else
                    If ContaWhere2 = 0 Then
                        ContaWhere2 = 1
                        Memo1 = Memo1 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>6"
                        Memo2 = Memo2 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>6"
                        Memo3 = Memo3 & " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>6"
                    Else
                        Memo1 = Memo1 & " AND DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>6"
                        Memo2 = Memo2 & " AND DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>6"
                        Memo3 = Memo3 & " AND DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>6"
                    End If
                End If
                If Sab <> 0 Then
                    If ContaWhere = 0 Then
                        ContaWhere = 1
                        Check = Check + " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=7"
                        Check1 = Check1 + " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=7"
                        Check2 = Check2 + " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=7"
                    Else
                        Check = Check + " OR DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=7"
                        Check1 = Check1 + " OR DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=7"
                        Check2 = Check2 + " OR DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=7"
                    End If
                Else
                    If ContaWhere2 = 0 Then
                        ContaWhere2 = 1
                        Memo1 = Memo1 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>7"
                        Memo2 = Memo2 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>7"
                        Memo3 = Memo3 & " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>7"
                    Else
                        Memo1 = Memo1 & " AND DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>7"
                        Memo2 = Memo2 & " AND DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>7"
                        Memo3 = Memo3 & " AND DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>7"
                    End If
                End If
                ' Sunday (Dom) is checked last but uses weekday number 1, matching the DATEFIRST
                ' numbering used for the other days.
                If Dom <> 0 Then
                    If ContaWhere = 0 Then
                        ContaWhere = 1
                        Check = Check + " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=1"
                        Check1 = Check1 + " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=1"
                        Check2 = Check2 + " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=1"
                    Else
                        Check = Check + " OR DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)=1"
                        Check1 = Check1 + " OR DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)=1"
                        Check2 = Check2 + " OR DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)=1"
                    End If
                Else
                    If ContaWhere2 = 0 Then
                        ContaWhere2 = 1
                        Memo1 = Memo1 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>1"
                        Memo2 = Memo2 & " AND (DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>1"
                        Memo3 = Memo3 & " AND (DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>1"
                    Else
                        Memo1 = Memo1 & " AND DATEPART(weekday,Gestione_Prenotazioni_Corsi.Data_Prenotazione)<>1"
                        Memo2 = Memo2 & " AND DATEPART(weekday,Gestione_Prenotazioni_Servizi.Data_Prenotazione)<>1"
                        Memo3 = Memo3 & " AND DATEPART(weekday,Gestione_Prenotazioni.Data_Prenotazione)<>1"
                    End If
                End If
                ' Closes the parenthesis opened by the first selected day, so the OR terms stay
                ' grouped and do not combine with the earlier AND conditions.
                If ContaWhere = 1 Then
                    Check = Check + ")"
                    Check1 = Check1 + ")"
                    Check2 = Check2 + ")"
                End If
                If ContaWhere2 = 1 Then
                    Memo1 = Memo1 + ")"
                    Memo2 = Memo2 + ")"
                    Memo3 = Memo3 + ")"
                End If
                ' Example: with only Lun and Mer set, Check ends in " AND (DATEPART(...)=2 OR
                ' DATEPART(...)=4) AND (DATEPART(...)<>3 AND <>5 AND <>6 AND <>7 AND <>1)". When
                ' all seven days are set, the Memo strings stay Nothing and appending them leaves
                ' the Check strings unchanged.
                Check = Check + Memo1
                Check1 = Check1 + Memo2
                Check2 = Check2 + Memo3
            End If

            ' The enrollment and activity filters are applied only inside this branch, so without
            ' a subscription code they are ignored even when Iscrizione or Attivita is given.
            If Not Nullo_Vuoto(Abbonamento) Then
                Check = Check + " And Codice_Abbonamento=" & CChrQ(Abbonamento)
                Check1 = Check1 + " And Codice_Abbonamento=" & CChrQ(Abbonamento)
                ' For courses and services Codice_Abbonamento is left unqualified, while for
                ' general bookings it is taken explicitly from Booking_Clienti.
                Check2 = Check2 + " And Booking_Clienti.Codice_Abbonamento=" & CChrQ(Abbonamento)
                If Not Nullo_Vuoto(Iscrizione) Then
                    Check = Check + " And Codice_Iscrizione=" & CChrQ(Iscrizione)
                    Check1 = Check1 + " And Codice_Iscrizione=" & CChrQ(Iscrizione)
                    Check2 = Check2 + " And Booking_Clienti.Codice_Iscrizione=" & CChrQ(Iscrizione)
                    ' With an enrollment row ID, the match is either that exact row (TipoOp 2) or
                    ' every enrollment row of this client and code that shares its Prog_Riga.
                    If IDIscrizione > 0 Then
                        If TipoOp = 2 Then 'Sono in preventvisione OrariConsentiti_SQL
                            Check = Check + " And (Gestione_Prenotazioni_Corsi.Codice_Iscrizione=" & CChrQ(Iscrizione) & ") And (Gestione_Prenotazioni_Corsi.ID_Iscrizione=" & CLng(IDIscrizione) & ")"
                            Check1 = Check1 + " And (Gestione_Prenotazioni_Servizi.Codice_Iscrizione=" & CChrQ(Iscrizione) & ") And (Gestione_Prenotazioni_Servizi.ID_Iscrizione=" & CLng(IDIscrizione) & ")"
                            Check2 = Check2 + " And (Booking_Clienti.Codice_Iscrizione=" & CChrQ(Iscrizione) & ") And (Booking_Clienti.ID_Iscrizione=" & CLng(IDIscrizione) & ")"
                        Else
                            ' Looks up the Prog_Riga of the given enrollment row for this client;
                            ' the subqueries below then accept any Iscrizioni_Strutture ID with
                            ' the same client, Codice_Iscrizione and Prog_Riga. Example: if row 40
                            ' has Prog_Riga 2, bookings tied to any other ID with Prog_Riga 2 for
                            ' that client and code are also counted.
                            ProgRiga = DLookUpQ("Prog_Riga", "Iscrizioni_Strutture", "Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & CLng(IDIscrizione))
                            Check = Check + " And Gestione_Prenotazioni_Corsi.ID_Iscrizione In " & _
                              " (SELECT ID FROM Iscrizioni_Strutture " & _
                              " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Iscrizione=" & CChrQ(Iscrizione) & " And Prog_Riga=" & ProgRiga & ")"
                            Check1 = Check1 + " And Gestione_Prenotazioni_Servizi.ID_Iscrizione In " & _
                              " (SELECT ID FROM Iscrizioni_Strutture " & _
                              " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Iscrizione=" & CChrQ(Iscrizione) & " And Prog_Riga=" & ProgRiga & ")"
                            Check2 = Check2 + " And Booking_Clienti.ID_Iscrizione In " & _
                              " (SELECT ID FROM Iscrizioni_Strutture " & _
                              " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Iscrizione=" & CChrQ(Iscrizione) & " And Prog_Riga=" & ProgRiga & ")"
                        End If
                    Else
                        ' The activity code maps to Codice_Corso for courses, Codice_Servizio for
                        ' services and Codice2 for general bookings; it is used only when no
                        ' enrollment row ID narrows the match.
                        If Not Nullo_Vuoto(Attivita) Then
                            Check = Check + " And Gestione_Prenotazioni_Corsi.Codice_Corso=" & CChrQ(Attivita)
                            Check1 = Check1 + " And Gestione_Prenotazioni_Servizi.Codice_Servizio=" & CChrQ(Attivita)
                            Check2 = Check2 + " And Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita)
                        End If
                    End If
                End If
            End If
            ' A package ID restricts all three sources to bookings made under that package,
            ' independently of the subscription filters above.
            If IDPacchetto > 0 Then
                Check = Check + " And Gestione_Prenotazioni_Corsi.ID_Pacchetto=" & CLng(IDPacchetto)
                Check1 = Check1 + " And Gestione_Prenotazioni_Servizi.ID_Pacchetto=" & CLng(IDPacchetto)
                Check2 = Check2 + " And Booking_Clienti.ID_Pacchetto=" & CLng(IDPacchetto)
                If IDAggiunta > 0 Then
                    If TipoOp = 2 Then 'Sono in preventvisione OrariConsentiti_SQL
                        Check = Check + " And (Gestione_Prenotazioni_Corsi.ID_Aggiunta=" & CLng(IDAggiunta) & ")"
                        Check1 = Check1 + " And (Gestione_Prenotazioni_Servizi.ID_Aggiunta=" & CLng(IDAggiunta) & ")"
                        Check2 = Check2 + " And (Booking_Clienti.ID_Aggiunta=" & CLng(IDAggiunta) & ")"
                    Else
                        ' Same Prog_Riga widening as for enrollments: every Gestione_Aggiunte row
                        ' of this client and package sharing the Prog_Riga of IDAggiunta is
                        ' accepted.
                        ProgRiga = DLookUpQ("Prog_Riga", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & CLng(IDAggiunta))
                        Check = Check + " And Gestione_Prenotazioni_Corsi.ID_Aggiunta In " & _
                        " (SELECT ID FROM Gestione_Aggiunte " & _
                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And ID_Pacchetto=" & CLng(IDPacchetto) & " And Prog_Riga=" & ProgRiga & ")"
                        Check1 = Check1 + " And Gestione_Prenotazioni_Servizi.ID_Aggiunta In " & _
                        " (SELECT ID FROM Gestione_Aggiunte " & _
                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And ID_Pacchetto=" & CLng(IDPacchetto) & " And Prog_Riga=" & ProgRiga & ")"
                        Check2 = Check2 + " And Booking_Clienti.ID_Aggiunta In " & _
                        " (SELECT ID FROM Gestione_Aggiunte " & _
                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And ID_Pacchetto=" & CLng(IDPacchetto) & " And Prog_Riga=" & ProgRiga & ")"
                    End If
                Else
                    ' As in the subscription branch, the activity filter applies here only when no
                    ' add-on row ID was given.
                    If Not Nullo_Vuoto(Attivita) Then
                        Check = Check + " And Gestione_Prenotazioni_Corsi.Codice_Corso=" & CChrQ(Attivita)
                        Check1 = Check1 + " And Gestione_Prenotazioni_Servizi.Codice_Servizio=" & CChrQ(Attivita)
                        Check2 = Check2 + " And Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita)
                    End If
                End If
            Else
                ' Without a package, an add-on ID is always matched exactly, whatever TipoOp is.
                If IDAggiunta > 0 Then
                    Check = Check + " And (Gestione_Prenotazioni_Corsi.ID_Aggiunta=" & CLng(IDAggiunta) & ")"
                    Check1 = Check1 + " And (Gestione_Prenotazioni_Servizi.ID_Aggiunta=" & CLng(IDAggiunta) & ")"
                    Check2 = Check2 + " And (Booking_Clienti.ID_Aggiunta=" & CLng(IDAggiunta) & ")"
                End If
            End If

            ' Copies matching course bookings with their time slot from Orario_Istruttori_Corsi,
            ' using Tipo 2. The client code goes into the Codice_Iscrizione column, and
            ' Ingresso_Scalato is stored as Prenotato.
            sSQL = "INSERT INTO wTmp_OrariConsentiti_SQL (DataRif, Ora_Inizio, Ora_Fine, Codice, Tipo, Codice_Iscrizione, Prenotato, ID_Sessione) " & _
                    " SELECT Gestione_Prenotazioni_Corsi.Data_Prenotazione, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, Gestione_Prenotazioni_Corsi.Codice_Corso, 2, Gestione_Prenotazioni_Corsi.Codice_Cliente, Gestione_Prenotazioni_Corsi.Ingresso_Scalato, " & ID_Sessione & _
                    " FROM Gestione_Prenotazioni_Corsi" & _
                    " INNER JOIN Orario_Istruttori_Corsi ON Gestione_Prenotazioni_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID " & _
                    " WHERE " & Check
            RunCommandFromSQL(sSQL, Nothing, 30)

            ' Same copy for service bookings with their slot from Orario_Servizi, using Tipo 3.
            sSQL = "INSERT INTO wTmp_OrariConsentiti_SQL (DataRif, Ora_Inizio, Ora_Fine, Codice, Tipo, Codice_Iscrizione, Prenotato, ID_Sessione) " & _
                    " SELECT Gestione_Prenotazioni_Servizi.Data_Prenotazione, Orario_Servizi.DaOre, Orario_Servizi.AOre, Gestione_Prenotazioni_Servizi.Codice_Servizio, 3, Gestione_Prenotazioni_Servizi.Codice_Cliente, Gestione_Prenotazioni_Servizi.Ingresso_Scalato, " & ID_Sessione & _
                    " FROM Gestione_Prenotazioni_Servizi" & _
                    " INNER JOIN Orario_Servizi ON Gestione_Prenotazioni_Servizi.ID_Servizio=Orario_Servizi.ID " & _
                    " WHERE " & Check1
            RunCommandFromSQL(sSQL, Nothing, 30)

            ' General bookings take their time range from Gestione_Prenotazioni itself and their
            ' Tipo from its Tipologia, so their Tipo can differ from the fixed 2 and 3 used above.
            sSQL = "INSERT INTO wTmp_OrariConsentiti_SQL (DataRif, Ora_Inizio, Ora_Fine, Codice, Tipo, Codice_Iscrizione, Prenotato, ID_Sessione) " & _
                    " SELECT Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Gestione_Prenotazioni.Codice2, Gestione_Prenotazioni.Tipologia, Booking_Clienti.Codice_Cliente, Booking_Clienti.Ingresso_Scalato, " & ID_Sessione & _
                    " FROM Gestione_Prenotazioni" & _
                    " INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " & _
                    " WHERE " & Check2
            RunCommandFromSQL(sSQL, Nothing, 30)

            'Ora controllo se ci sono presenze fatte
            If TipoOp = 1 Then
                ' Only rows for the single day Data1 are checked for presences; bookings on later
                ' dates in the range stay in the count.
                sSQL = "SELECT IDK, Codice_Iscrizione, Tipo, Codice, Ora_Inizio, Ora_Fine " & _
                        " FROM wTmp_OrariConsentiti_SQL " & _
                        " WHERE DataRif=" & Data_SqlQ(Data1) & " AND " & CheckSessione & _
                        " ORDER BY Ora_Inizio"
                rst = GetReaderFromSQL(sSQL, Nothing, 30)
                If rst.HasRows Then
                    While rst.Read
                        IDIntervallo = rst("IDK")
                        ' Because Cliente is ByRef, this assignment also changes the caller's
                        ' variable, leaving it set to the client code of the last row read.
                        Cliente = rst("Codice_Iscrizione")
                        Dim TipoPren = rst("Tipo")
                        Dim CodicePren = rst("Codice")
                        Anagr_Tolleranza = 0
                        ' Tolerance comes from the structure, course or service master record
                        ' according to Tipo; any other Tipo value keeps 0 and falls through to the
                        ' general setting below.
                        Select Case TipoPren
                            Case 1
                                Anagr_Tolleranza = DLookUpQ("Tolleranza", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(CodicePren))
                            Case 2
                                Anagr_Tolleranza = DLookUpQ("Tolleranza", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(CodicePren))
                            Case 3
                                Anagr_Tolleranza = DLookUpQ("Tolleranza", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(CodicePren))
                        End Select
                        ' A zero tolerance falls back to AnticipoPren from
                        ' Impostazioni_Funzionamento; the "(1=1)" criteria selects from that table
                        ' without a filter.
                        If Anagr_Tolleranza = 0 Then
                            Anagr_Tolleranza = DLookUpQ("AnticipoPren", "Impostazioni_Funzionamento", "(1=1)")
                        End If
                        ' The presence window opens Tolleranza minutes before the booked start and
                        ' closes at the booked end. Example: a 18:00–19:00 slot with tolerance 15
                        ' accepts presences from 17:45 to 19:00.
                        OraPren1 = DateAdd("n", -Anagr_Tolleranza, rst("Ora_Inizio"))
                        OraPren2 = rst("Ora_Fine")
                        IDPresenza = 0
                        ' A booking counts as attended when any presence exists for this client on
                        ' Data1 whose Presenze_Strutture row has Codice_Struttura equal to the
                        ' booking's code and a time inside the window; whatever its Tipo, the
                        ' booking's code is compared with Codice_Struttura.
                        sSQL = "SELECT TOP 1 Presenze.ID_Presenza " & _
                                " FROM Presenze" & _
                                " INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza " & _
                                " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza=" & Data_SqlQ(Data1) & " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(CodicePren) & " AND Presenze_Strutture.Ora_Presenza BETWEEN " & Ora_SqlQ(OraPren1) & " AND " & Ora_SqlQ(OraPren2)
                        rst1 = GetReaderFromSQL(sSQL, Nothing, 30)
                        If rst1.HasRows Then
                            While rst1.Read
                                IDPresenza = rst1("ID_Presenza")
                                Exit While
                            End While
                        End If
                        rst1.Close()
                        ' An attended booking is removed from the work table by its IDK, so it no
                        ' longer contributes to the final count.
                        If IDPresenza > 0 Then
                            sSQL = "DELETE FROM wTmp_OrariConsentiti_SQL " & _
                                    " WHERE IDK=" & IDIntervallo
                            RunCommandFromSQL(sSQL, Nothing, 30)
                        End If
                    End While
                End If
                rst.Close()

                ' Also removes any session row whose Prenotato, copied from Ingresso_Scalato, is
                ' not zero.
                sSQL = "DELETE FROM wTmp_OrariConsentiti_SQL " & _
                        " WHERE Prenotato<>0 AND ID_Sessione=" & ID_Sessione
                RunCommandFromSQL(sSQL, Nothing, 30)
            End If

            ' The count is taken after all removals and limited to this call's session rows.
            ContatoreGenerale = DCountQ("*", "wTmp_OrariConsentiti_SQL", CheckSessione, 0)
            ' The session rows are deleted right after counting, so the work table keeps no rows
            ' for this ID_Sessione once the function returns.
            sSQL = "DELETE FROM wTmp_OrariConsentiti_SQL WHERE " & CheckSessione
            RunCommandFromSQL(sSQL, Nothing, 30)

            Return ContatoreGenerale

        Catch ex As Exception
            ' The failure is reported through TuttoOK and MsgErrore and written to the log with
            ' the function name and error number.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim Appoggio As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(Appoggio)
            ' Open readers are closed before the cleanup delete so that the cleanup command can
            ' run.
            If rst IsNot Nothing AndAlso Not rst.IsClosed Then rst.Close()
            If rst1 IsNot Nothing AndAlso Not rst1.IsClosed Then rst1.Close()
            ' CheckSessione is Nothing only if the failure happened before the session ID was
            ' generated; in that case no rows were inserted. Any error in this cleanup is
            ' swallowed so the function still returns 0.
            If CheckSessione IsNot Nothing Then
                Try
                    RunCommandFromSQL("DELETE FROM wTmp_OrariConsentiti_SQL WHERE " & CheckSessione, Nothing, 30)
                Catch
                End Try
            End If
            ' Returns 0 on failure, the same value as a genuine empty count; TuttoOK = 0 is what
            ' marks the error.
            Return 0
        Finally
            rst = Nothing
            rst1 = Nothing
        End Try

    End Function

End Class
