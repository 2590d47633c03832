' Confirms a waiting-list booking for a course or a service: it checks whether the customer may
' take the slot and works out the price and paid state, and for op 1 or 3 it writes the
' confirmation to the database. The checks run one after another. Each runs only while the
' class-level TuttoOK is still 1, so the first failing check sets the result and the remaining
' queries are skipped. The code reads the shared connection cnGlob and the class-level Pren_* and
' PrenID_* package values, and it writes TuttoOK, MsgErrore and Ritorno. Pricing fills the ByRef
' outputs DaPag and Importo before any write, so op 2 returns them with no change to the database.
Imports MailKit.Net.Smtp
Imports MimeKit
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization


Partial Public Class clsWebClass

#Region "Funzioni di Verifica o Conferma/Disdetta, da lista d'attesa o manuale"

    ''' <summary>
    ''' Returns the final TuttoOK: 1 when every check passed, 0 when a check refused or an exception
    ''' was caught, and -1 when the capacity check (op 2 or 3 only) found the slot full. ID is the
    ''' row being confirmed in the chosen booking table, and IDOrario is the row of the matching
    ''' schedule table. The Object parameters are compared and concatenated loosely, so a caller
    ''' must pass values that convert to the types the SQL helpers expect.
    ''' </summary>
    Private Function Conferma_Prenotazione_DaLista(ByRef op As Object, ByRef ID As Object, ByRef Cliente As Object, ByRef Attivita As Object, ByRef IDOrario As Object, ByRef DataPren As Object, _
                                                   ByRef DaPag As Object, ByRef Importo As Object) As Short

        Dim NomeFunzione As String = "Conferma_Prenotazione_DaLista"

        ' Questa funzione, oltre ai controlli specificati nella funzione Conferma_Prenotaz_DaLista_Manuale, ha i controlli ulteriori da lista automatica

        ' Operazioni 1 = lista automatica, 2 = manuale, 3 = manuale e prenota più attività

        ' Da Pag nella funzione sta ad indicare se pagato o meno, in quella lato client mette -1 se si normls e 0 se da pagare

        Dim Stringa_Sql As String

        Dim Tipo_Attivita_Request As Short
        Dim Esito_Verifica As Short

        Dim NomeAttivita As String

        Dim Tipo_Tabella As String
        Dim Tipo_Tabella_Orario As String
        Dim Descr_Campo_Tabella_Orario As String
        Dim Campo_Chiave As String
        Dim Campo_Chiave_ID As String
        Dim Ora_Prenotazione As String
        Dim Ora_Prenot_Fascia As String

        Dim Gratuito As Object
        Dim Prezzo_Aggiunta As Double
        Dim Capienza As Object
        Dim Posti_Occupati As Short

        Dim Modalita_Scalo As Object

        Dim Pren_ADebito_Web As Integer
        Dim Verifica_Capienza_Web As Integer

        Dim ImportoSconto As Object

        Dim Limite_Pren_Att As Object

        Dim Tipo_Caso1 As Object

        Dim Pren_Pren_Mul As Object

        Dim SedutaDebito As Short

        Dim Prog_Riga As Object
        Dim MaxProg As Object

        Dim SedCredito As Double = 0

        Dim Sconto_Prenotazione As Object
        Dim Note_Sconto As Object
        Dim CostoArt As Double

        Dim Pagato As Object
        Dim Ingresso_Scalato As Short
        Dim Tipo_Abbonamento As Object

        Dim DatiCliente As String
        Dim Stato As Object
        Dim ID_Conv As Object

        Dim ID_Prenotazione As Integer

        Dim Segna_Entrata As Object
        Dim Displayed_Error As String
        Dim VerifyActivity As String

        Dim ID_Prenotazione_Padre As Integer

        Dim CreditoGlobale As Double
        Dim DataOdierna As String
        Dim OraOdierna As String

        Dim chaLetto_Push As Object
        Dim ipPush As Object
        Dim percorsoPush As Object
        Dim Spedisci_Push As Boolean
        Dim Codice_Errore As Short
        Dim MsgNotifica As String
        Dim Contatore As Integer

        ' Today's date and time are captured once at the start. The limit count, the expiry dates
        ' and the log entry therefore all use the same instant, even when the call runs past
        ' midnight.
        DataOdierna = Format(Today, "dd/MM/yyyy")
        OraOdierna = Format(Now, "HH:mm")

        Dim drPush As SqlClient.SqlDataReader

        Try

            ' Resetting TuttoOK to 1 matters because the field is shared across calls; a 0 left
            ' from an earlier call would otherwise skip every check and return 0 at once.
            TuttoOK = 1

            Esito_Verifica = 0

            SedutaDebito = 0

            Capienza = 0

            Sconto_Prenotazione = 0

            Note_Sconto = Nothing

            CreditoGlobale = 0

            Spedisci_Push = False

            ' MsgErrore is cleared so that a caller never sees a message from a previous call.
            ' Only the not-allowed-activity check and the exception handler fill it again; every
            ' other refusal returns 0 with MsgErrore empty.
            MsgErrore = Nothing


            ' The shared connection is opened only when needed and is never closed here, so every
            ' helper query below runs on it.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If


            Stringa_Sql = "SELECT TOP 1 IP_Push, Centro_Push, Considera_Attesa_Web " &
                           " FROM Impostazioni_Funzionamento "

            drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
            ' Only the first settings row is read (TOP 1 and Exit Do). On an empty table, ipPush
            ' and percorsoPush stay unset and Nullo_Vuoto below leaves push sending off.
            If drPush.HasRows = True Then
                Do While drPush.Read
                    chaLetto_Push = drPush("Considera_Attesa_Web")
                    ipPush = drPush("IP_Push")
                    percorsoPush = drPush("Centro_Push")
                    Exit Do
                Loop
            End If

            drPush.Close()

            ' Push sending needs both the push address and the push path to be non-empty; if
            ' either is missing, Spedisci_Push stays False.
            If Not Nullo_Vuoto(ipPush) And Not Nullo_Vuoto(percorsoPush) Then
                Spedisci_Push = True
            End If


            Stringa_Sql = "SELECT TOP 1 Cognome, Nome, ID_Conv, Stato " &
                          " FROM Anagrafica_Clienti " &
                          " WHERE Codice_Cliente=" & CChrQ(Cliente)

            drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
            ' The customer's name is kept for the operator log. If the customer code matches no
            ' row, DatiCliente, ID_Conv and Stato all stay unset.
            If drPush.HasRows = True Then
                Do While drPush.Read
                    DatiCliente = drPush("Cognome") + " " + drPush("Nome")

                    ID_Conv = drPush("ID_Conv")
                    Stato = drPush("Stato")
                    Exit Do
                Loop
            End If

            drPush.Close()

            ' The first two characters of the activity code pick the table family, and the later
            ' SQL is built from these names. Only the prefixes "CS" and "SE" are handled; with any
            ' other prefix the table names stay unset. Tipo_Attivita_Request (2 or 3) is passed on
            ' to pricing, to the money card helper and to Gestione_Aggiunte.Tipologia.
            Select Case Left(Attivita, 2)

                Case "CS"
                    Tipo_Attivita_Request = 2

                    Tipo_Tabella = "Gestione_Prenotazioni_Corsi"
                    Tipo_Tabella_Orario = "Anagrafica_Corsi"
                    Descr_Campo_Tabella_Orario = "Orario_Istruttori_Corsi"
                    Campo_Chiave = "Codice_Corso"
                    Campo_Chiave_ID = "ID_Corso"

                Case "SE"
                    Tipo_Attivita_Request = 3

                    Tipo_Tabella = "Gestione_Prenotazioni_Servizi"
                    Tipo_Tabella_Orario = "Anagrafica_Servizi"
                    Descr_Campo_Tabella_Orario = "Orario_Servizi"
                    Campo_Chiave = "Codice_Servizio"
                    Campo_Chiave_ID = "ID_Servizio"

            End Select


            ' Nuova modalità a listino
            Stringa_Sql = "SELECT TOP 1 " + Tipo_Tabella_Orario + ".Descrizione"
            Stringa_Sql = Stringa_Sql & ", " + Tipo_Tabella_Orario + ".Gratuito"
            Stringa_Sql = Stringa_Sql & ", " + Tipo_Tabella_Orario + ".Pren_ADebito_Web"

            Stringa_Sql = Stringa_Sql & ", " + Tipo_Tabella_Orario + ".Perc_Pren_Web"


            Stringa_Sql = Stringa_Sql & ", " + Tipo_Tabella_Orario + ".Mod_Scalo"

            Stringa_Sql = Stringa_Sql & ", " + Tipo_Tabella_Orario + ".Verifica_Capienza_Web"
            Stringa_Sql = Stringa_Sql & ", " + Tipo_Tabella_Orario + ".Limite_Pren_Web"
            Stringa_Sql = Stringa_Sql & ", " + Tipo_Tabella_Orario + ".Pren_Mul " &
                          " FROM " + Tipo_Tabella_Orario + " WHERE " & Campo_Chiave & "=" & CChrQ(Attivita)

            ' The activity's own settings row supplies the flags used by the checks and by
            ' pricing. Capienza is not taken from this row: Capienza_Attivita works it out for the
            ' given slot and date.
            drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
            If drPush.HasRows = True Then
                Do While drPush.Read
                    NomeAttivita = drPush("Descrizione")

                    Gratuito = drPush("Gratuito")
                    ' Capienza 
                    Capienza = Capienza_Attivita(Attivita, IDOrario, DataPren)
                    Modalita_Scalo = drPush("Mod_Scalo")
                    Pren_ADebito_Web = drPush("Pren_ADebito_Web")
                    Verifica_Capienza_Web = drPush("Verifica_Capienza_Web")
                    Limite_Pren_Att = drPush("Limite_Pren_Web")
                    Pren_Pren_Mul = drPush("Pren_Mul")

                    Exit Do
                Loop
            End If

            drPush.Close()

            ' Only the slot's start time (DaOre) and end time (AOre) are kept. They bound the
            ' overlap check and are passed to pricing, to the package check and to the new
            ' Gestione_Aggiunte row, and the start time is shown in the log text.
            Stringa_Sql = "SELECT TOP 1 " + Descr_Campo_Tabella_Orario + "." + Campo_Chiave
            Stringa_Sql = Stringa_Sql & ", " + Descr_Campo_Tabella_Orario + ".DaOre"
            Stringa_Sql = Stringa_Sql & ", " + Descr_Campo_Tabella_Orario + ".AOre"

            Stringa_Sql = Stringa_Sql & ", " + Descr_Campo_Tabella_Orario + ".MaxClienti " &
                      " FROM " + Descr_Campo_Tabella_Orario & " WHERE ID=" & CLng(IDOrario)

            drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)

            If drPush.HasRows = True Then
                Do While drPush.Read
                    Ora_Prenotazione = drPush("DaOre")
                    Ora_Prenot_Fascia = drPush("AOre")

                    Exit Do
                Loop
            End If

            drPush.Close()


            ' Scalo mode 2 has two effects. Segna_Entrata becomes 1 and is written to the
            ' booking's Ingresso_Scalato, and for op 1 or 3 the same mode also uses up one session
            ' from the customer's enrollment or aggiunta package further down.
            If Modalita_Scalo = 2 Then
                Segna_Entrata = 1
            Else
                Segna_Entrata = 0
            End If

            ' Qua effettuare verifica su attività non consentite in base a impostazioni su scheda cliente
            Displayed_Error = Nothing

            ' This check runs even if TuttoOK is already 0, and it is the only refusal that puts a
            ' message in MsgErrore for the caller.
            Displayed_Error = Verifica_Attivita_NonConsentite(5, Cliente, Attivita)

            If Displayed_Error <> "" Then ' Inserito il 23/06/2017
                MsgErrore = Displayed_Error
                TuttoOK = 0
            End If

            Dim Giorno_Settimana As Short

            Giorno_Settimana = Weekday(DataPren, FirstDayOfWeek.Monday)


            'oppure proseguo verificando se è già prenotato l'utente in questione, all'attività in questione, nella data in questione, poi blocco, poi verifico per modalità scalo 

            If TuttoOK = 1 And DExistsQ("*", Tipo_Tabella, "Enroll<>0 And Codice_Cliente=" & CChrQ(Cliente) & " And " & Campo_Chiave_ID & "=" & CLng(IDOrario) & " And Data_Prenotazione=" & Data_SqlQ(DataPren)) = 1 Then
                ' Refuses when the same customer already holds an enrolled booking on this exact
                ' slot ID and date. VB's And does not short-circuit, so DExistsQ is queried even
                ' when TuttoOK is already 0.
                TuttoOK = 0
            End If


            '' NON CONSENTE PIU PRENOTAZIONI MULTIPLE NELLA STESSA FASCIA ORARIA

            If TuttoOK = 1 AndAlso Pren_Pren_Mul = 0 Then
                ' The UNION looks for any enrolled booking of the customer on the same date whose
                ' times overlap the requested slot, in courses, in services, or in
                ' Gestione_Prenotazioni rows linked to a structure, course or service. A clash
                ' counts only when the other booking's activity also has Pren_Mul=0. Example for a
                ' 10:00–11:00 request: an existing 10:30–11:30 booking matches the first condition
                ' (11:30>=11:00 and 10:30<11:00), and 09:30–10:30 matches the second (10:30<=11:00
                ' and 10:30>10:00). A back-to-back 09:00–10:00 booking matches neither, so it is
                ' allowed.
                Stringa_Sql = "SELECT Gestione_Prenotazioni_Corsi.ID " &
                 " FROM Gestione_Prenotazioni_Corsi INNER JOIN Orario_Istruttori_Corsi ON Gestione_Prenotazioni_Corsi.ID_Corso = Orario_Istruttori_Corsi.ID INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni_Corsi.Codice_Corso = Anagrafica_Corsi.Codice_Corso " &
                    " WHERE Anagrafica_Corsi.Pren_Mul=0 AND Gestione_Prenotazioni_Corsi.Enroll<>0 AND Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) &
                    " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                        " AND ((Orario_Istruttori_Corsi.AOre>=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Orario_Istruttori_Corsi.DaOre<" & Ora_SqlQ(Ora_Prenot_Fascia) &
                            ") OR (Orario_Istruttori_Corsi.AOre<=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Orario_Istruttori_Corsi.AOre>" & Ora_SqlQ(Ora_Prenotazione) & ")) "
                Stringa_Sql = Stringa_Sql + " UNION " +
                          "SELECT Gestione_Prenotazioni_Servizi.ID " &
                 " FROM Gestione_Prenotazioni_Servizi INNER JOIN Orario_Servizi ON Gestione_Prenotazioni_Servizi.ID_Servizio = Orario_Servizi.ID INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni_Servizi.Codice_Servizio = Anagrafica_Servizi.Codice_Servizio " &
                    " WHERE Anagrafica_Servizi.Pren_Mul=0 AND Gestione_Prenotazioni_Servizi.Enroll<>0 AND Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) &
                    " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                        " AND ((Orario_Servizi.AOre>=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Orario_Servizi.DaOre<" & Ora_SqlQ(Ora_Prenot_Fascia) &
                            ") OR (Orario_Servizi.AOre<=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Orario_Servizi.AOre>" & Ora_SqlQ(Ora_Prenotazione) & ")) "
                Stringa_Sql = Stringa_Sql & " UNION " +
                          "SELECT Gestione_Prenotazioni.ID " &
                 " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID = Booking_Clienti.ID_PivotPrenotazione INNER JOIN Anagrafica_Strutture ON Gestione_Prenotazioni.Codice2=Anagrafica_Strutture.Codice_Struttura " &
                    " WHERE Anagrafica_Strutture.Pren_Mul=0 AND Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) &
                    " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                        " AND ((Gestione_Prenotazioni.AOre>=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(Ora_Prenot_Fascia) &
                            ") OR (Gestione_Prenotazioni.AOre<=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(Ora_Prenotazione) & ")) "
                Stringa_Sql = Stringa_Sql & " UNION " +
                          "SELECT Gestione_Prenotazioni.ID " &
                 " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID = Booking_Clienti.ID_PivotPrenotazione INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni.Codice2=Anagrafica_Corsi.Codice_Corso " &
                    " WHERE Anagrafica_Corsi.Pren_Mul=0 AND Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) &
                    " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                        " AND ((Gestione_Prenotazioni.AOre>=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(Ora_Prenot_Fascia) &
                            ") OR (Gestione_Prenotazioni.AOre<=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(Ora_Prenotazione) & ")) "
                Stringa_Sql = Stringa_Sql & " UNION " +
                          "SELECT Gestione_Prenotazioni.ID " &
                 " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID = Booking_Clienti.ID_PivotPrenotazione INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni.Codice2=Anagrafica_Servizi.Codice_Servizio " &
                    " WHERE Anagrafica_Servizi.Pren_Mul=0 AND Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) &
                    " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                        " AND ((Gestione_Prenotazioni.AOre>=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(Ora_Prenot_Fascia) &
                            ") OR (Gestione_Prenotazioni.AOre<=" & Ora_SqlQ(Ora_Prenot_Fascia) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(Ora_Prenotazione) & "))"

                ' One returned row is enough to refuse, so only the first row is read.
                drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
                If drPush.HasRows = True Then
                    Do While drPush.Read
                        TuttoOK = 0
                        Exit Do
                    Loop
                End If

                drPush.Close()

            End If


            If TuttoOK = 1 Then
                If Limite_Pren_Att > 0 Then

                    ' Counts the customer's enrolled bookings of this activity that are still
                    ' ahead: bookings for today whose slot ends after the current time, plus
                    ' bookings on any later date. The date of the booking being confirmed plays no
                    ' part in this count.
                    Stringa_Sql = "SELECT Count(" + Tipo_Tabella + ".ID) AS PrenAtt " &
                            " FROM " + Tipo_Tabella +
                                " INNER JOIN " + Descr_Campo_Tabella_Orario + " ON " + Tipo_Tabella + "." + Campo_Chiave_ID + "=" + Descr_Campo_Tabella_Orario + ".ID " &
                            " WHERE " + Tipo_Tabella + ".Codice_Cliente=" & CChrQ(Cliente) & " AND " + Tipo_Tabella + "." + Campo_Chiave + "=" & CChrQ(Attivita) &
                                " AND ((" + Tipo_Tabella + ".Data_Prenotazione=" & Data_SqlQ(DataOdierna) & " AND " + Descr_Campo_Tabella_Orario + ".AOre>" & Ora_SqlQ(OraOdierna) &
                                ") OR " + Tipo_Tabella + ".Data_Prenotazione>" & Data_SqlQ(DataOdierna) & ") AND " + Tipo_Tabella + ".Enroll<>0"

                    drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)

                    If drPush.HasRows = True Then
                        Do While drPush.Read

                            ' The count is compared with the limit using >=. Example: with
                            ' Limite_Pren_Web 2 and two future bookings already held, 2>=2
                            ' refuses; with one held, the confirmation goes on. A limit of 0 or
                            ' less skips the check.
                            If drPush("PrenAtt") >= Limite_Pren_Att Then
                                TuttoOK = 0

                            End If
                            Exit Do
                        Loop
                    End If

                    drPush.Close()

                End If
            End If


            ' QUA AGGIUNTO CONTROLLO PER VERIFICARE SE L'UTENTE IN QUESTIONE NON HA GIA PRENOTATO ALL'ATTIVITA IN QUESTIONE

            If TuttoOK = 1 Then
                ' Refuses when the customer already has an enrolled booking for this activity on
                ' this date that was confirmed from the automatic list (DaLista_Aut=1), whatever
                ' slot it is in. Without this check, a customer could be confirmed twice from the
                ' list on one day.
                Stringa_Sql = "SELECT " + Tipo_Tabella + ".Codice_Cliente " &
                " FROM " + Tipo_Tabella & " WHERE " + Tipo_Tabella + ".Enroll<>0 And " +
                                  Tipo_Tabella + ".Codice_Cliente=" & CChrQ(Cliente) & " And " +
                                  Tipo_Tabella + ".Data_Prenotazione=" & Data_SqlQ(DataPren) & " And " +
                                  Tipo_Tabella + "." + Campo_Chiave + "=" & CChrQ(Attivita)

                Stringa_Sql = Stringa_Sql & " And " + Tipo_Tabella + ".DaLista_Aut=1"

                drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
                If drPush.HasRows = True Then
                    Do While drPush.Read
                        TuttoOK = 0
                        Exit Do
                    Loop
                End If
                drPush.Close()

            End If

            If TuttoOK = 1 Then


                ' 2016/12/18
                If op = 2 Or op = 3 Then
                    ' Capacity is checked only for op 2 and 3; op 1 skips it entirely. A Capienza
                    ' of 0 or less means no limit. A nonzero Verifica_Capienza_Web also lets the
                    ' booking through even when the slot is full.
                    If Capienza > 0 Then
                        Posti_Occupati = DCountQ("*", Tipo_Tabella, "Enroll<>0 And " + Campo_Chiave + "=" & CChrQ(Attivita) & " And " + Campo_Chiave_ID + "=" & CLng(IDOrario) & " And Data_Prenotazione=" & Data_SqlQ(DataPren), 0)
                        If CShort(Capienza - Posti_Occupati) <= 0 And Verifica_Capienza_Web = 0 Then
                            ' Example: Capienza 12 with 12 enrolled rows gives 12-12=0, so TuttoOK
                            ' becomes -1. That value lets the caller tell a full slot apart from
                            ' the other refusals, which all give 0.
                            TuttoOK = -1
                        End If
                    End If
                End If

            End If

            ' Qua, verificare gestione scadenze fisse
            ' Query a tabella ScadenzeFisse
            ' Se attiva e impostata per bloccare
            ' Verificare se alla data indicata è scaduto alcunchè, e nel caso bloccare prenotazione.

            Dim Campo_Verifica As Integer

            If TuttoOK = 1 Then
                ' Reads only the fixed-deadline types that are both managed (Gestisci) and set to
                ' block bookings (Blocco_Pren).
                Stringa_Sql = "SELECT Tipo_Scadenza FROM Tabella_ScadenzeFisse " &
          " WHERE Gestisci<>0 And Blocco_Pren<>0"

                drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)

                If drPush.HasRows = True Then
                    ' The loop tests TuttoOK, so it stops after the first blocking type. Because
                    ' And does not short-circuit, Read is still called once more before the loop
                    ' ends.
                    Do While drPush.Read And TuttoOK <> 0

                        ' Maps each deadline type to the Giornale Modalita code checked below. A
                        ' type outside 1–6 leaves Campo_Verifica at the value from the previous
                        ' row, or 0 on the first row.
                        Select Case drPush("Tipo_Scadenza")
                            Case 1
                                Campo_Verifica = 2
                            Case 2
                                Campo_Verifica = 3
                            Case 3
                                Campo_Verifica = 14
                            Case 4
                                Campo_Verifica = 19
                            Case 5
                                Campo_Verifica = 20
                            Case 6
                                Campo_Verifica = 21
                        End Select

                        ' Any Giornale row for this customer with that Modalita blocks the
                        ' booking; the count has no date filter.
                        If DCountQ("ID", "Giornale", "Codice_Cliente=" & CChrQ(Cliente) & " And Modalita=" & Campo_Verifica, 0) > 0 Then
                            TuttoOK = 0
                        End If


                    Loop
                End If

                drPush.Close()

            End If

            ' Verifica_Abbonamenti_Attivita decides how the booking is paid for. Results -1, 0 and
            ' 2 are priced here; results 1 and 3 are treated below as covered, at no cost. Any
            ' other result skips pricing and leaves Pagato unset.
            If TuttoOK = 1 Then
                ' 2016/12/18
                Esito_Verifica = Verifica_Abbonamenti_Attivita(Cliente, DataPren, Attivita, Ora_Prenotazione, Ora_Prenot_Fascia)

                ' Qua effettuo tutte le varie verifiche su prodotti, fascia oraria, iscrizioni e scadenze

                Select Case Esito_Verifica

                    Case -1, 0, 2

                        ' A free activity skips all pricing, so Prezzo_Aggiunta, CostoArt and the
                        ' discount all keep their starting values.
                        If Gratuito = 0 Then
                            Pagato = 0

                            ' Qui richiamo la funzione che mi va a restituire il Costo dell'attività 
                            ' a seconda del caso in cui devo prendere prezzo base o per minorenni.....
                            Prezzo_Aggiunta = Imposta_Prezzo_Aggiunta(Tipo_Attivita_Request, Attivita, Cliente, DataPren, Ora_Prenotazione, Ora_Prenot_Fascia, 0, 1)

                            ' CostoArt starts at the undiscounted price and is replaced only when
                            ' a promotion row exists. It is the amount the money card check and
                            ' the later charge use.
                            CostoArt = Prezzo_Aggiunta

                            ' Qua vado qua a leggere dalla tavoletta l'eventuale sconto, che viene impostato nel momento in cui si inserisce il prezzo
                            Stringa_Sql = "SELECT Tipologia, Codice, Sconto, Importo_Sconto, Notes " &
                                " FROM wTmp_PromoWeb_SQL " &
                                " WHERE Modalita=2 And Codice_Cliente=" & CChrQ(Cliente) & " And Codice=" & CChrQ(Attivita)

                            ' Reads the promotion saved for this customer and activity under
                            ' Modalita 2; only the first row counts.
                            drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)

                            If drPush.HasRows = True Then
                                Do While drPush.Read
                                    Tipo_Caso1 = 1
                                    ImportoSconto = drPush("Importo_Sconto")
                                    If ImportoSconto <> 0 Then
                                        ' A fixed amount is turned into a percentage, and the
                                        ' amount is taken off the price. Example: a price of 20
                                        ' with Importo_Sconto 5 gives a 25% discount and a cost of
                                        ' 15.
                                        Sconto_Prenotazione = Math.Round((ImportoSconto / Prezzo_Aggiunta) * 100, 2)
                                        CostoArt = Conversione_Euro_Dett(Prezzo_Aggiunta - ImportoSconto)
                                    Else
                                        Sconto_Prenotazione = drPush("Sconto")
                                        ' With no fixed amount, the stored percentage is applied
                                        ' instead. Example: a price of 20 at 10% gives
                                        ' 20-(20/100)*10 = 18.
                                        CostoArt = Conversione_Euro_Dett(Prezzo_Aggiunta - (Prezzo_Aggiunta / 100) * Sconto_Prenotazione)
                                    End If
                                    Note_Sconto = drPush("Notes")
                                    Exit Do
                                Loop
                            End If

                            drPush.Close()

                            ' Pren_ADebito_Web 0 refuses a paid activity outright. The value -2
                            ' means the money card credit must cover CostoArt. Any other value
                            ' lets the booking go on unpaid.
                            If Pren_ADebito_Web <> -2 Then
                                If Pren_ADebito_Web = 0 Then
                                    TuttoOK = 0
                                End If

                            Else
                                ' Called with 0 as its first argument and booking ID 0, before any
                                ' row exists here; a result of 0 refuses. The actual charge is a
                                ' second call, with 1 and the new row ID, after the insert.
                                SedCredito = Gestione_Credito_MoneyCard(0, Cliente, CostoArt, Sconto_Prenotazione, Tipo_Attivita_Request, Attivita, 0)

                                If SedCredito = 0 Then
                                    TuttoOK = 0
                                End If

                            End If

                        End If

                End Select

            End If


            If TuttoOK = 1 Then
                ' 2016/12/18
                If Esito_Verifica = 1 OrElse Esito_Verifica = 3 Then
                    ' The package covers the booking: price 0, Pagato -1 and the entry counted as
                    ' taken. Only result 3 sets SedutaDebito, so only result 3 creates a
                    ' Gestione_Aggiunte row below.
                    Prezzo_Aggiunta = 0
                    Pagato = -1 ' Può anche pagare dopo, quindi metto come da Segnare ricevuta
                    Ingresso_Scalato = 1
                    If Esito_Verifica = 3 Then
                        SedutaDebito = 1
                    End If
                Else
                    ' Every other result creates a Gestione_Aggiunte row for op 1 or 3, whether
                    ' the activity is paid or free.
                    SedutaDebito = 1

                    If Gratuito = 0 Then
                        ' Prenota Scalo e Paga caso di Abbonamento o Iscrizione con attività non totalmente compresa in pacchetto e scalata
                        If Pren_ADebito_Web <> -2 Then
                            ' With Pren_ADebito_Web -1 the booking stays unpaid and not yet taken.
                            ' Other values that are not -2 keep the Pagato set in the pricing
                            ' block.
                            If Pren_ADebito_Web = -1 Then
                                Pagato = 0
                                Ingresso_Scalato = 0
                            End If

                        Else

                            ' Under the money card mode, the discounted cost moves to
                            ' CreditoGlobale and is charged after the insert. The row itself is
                            ' stored at price 0 and marked paid.
                            CreditoGlobale = CostoArt

                            Prezzo_Aggiunta = 0
                            Pagato = -1 ' Può anche pagare dopo, quindi metto come da Segnare ricevuta

                            Ingresso_Scalato = 1

                        End If

                    Else
                        Pagato = -1 ' Può anche pagare dopo, quindi metto come da Segnare ricevuta

                        Prezzo_Aggiunta = 0
                        Ingresso_Scalato = 1

                    End If
                End If
                Tipo_Abbonamento = 0


                ' Reads the booking being confirmed to see whether it is already tied to a
                ' package.
                Stringa_Sql = "SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Pacchetto, ID_Aggiunta " &
                        " FROM " + Tipo_Tabella + " WHERE ID=" & CLng(ID)

                drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
                If drPush.HasRows = True Then
                    Do While drPush.Read
                        ' A booking with no Codice_Abbonamento and ID_Aggiunta 0 is not yet tied
                        ' to a package. Tipo_Abbonamento 1 then makes the update below copy in the
                        ' class-level Pren_* package references.
                        If Nullo_Vuoto(drPush("Codice_Abbonamento")) And drPush("ID_Aggiunta") = 0 Then
                            Tipo_Abbonamento = 1
                            Exit Do
                        End If
                        Exit Do
                    Loop
                End If
                drPush.Close()

                ' The ByRef outputs are set before the op branch, so op 2 also receives the price
                ' and paid state that op 1 or 3 would write.
                DaPag = Pagato
                Importo = Prezzo_Aggiunta

                Select Case op

                    Case 1, 3

                        If SedutaDebito = 1 Then
                            ' Qua anche creazione di nuova voce in gestione aggiunte

                            ID_Prenotazione_Padre = ID

                            ' The new row's Prog_Riga is the next number for this customer.
                            ' Example: with a highest value of 7 the new row gets 8; with no rows
                            ' yet (or a result of 0 or less) it gets 1.
                            Prog_Riga = DMaxQ("Prog_Riga", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente))
                            If Prog_Riga > 0 Then
                                MaxProg = Prog_Riga + 1
                            Else
                                MaxProg = 1

                            End If
                            ' Inserts a one-session aggiunta that starts and ends on the booking
                            ' date and carries the slot times. Singola_Corsi holds the ID of the
                            ' booking being confirmed, Fatto receives Ingresso_Scalato, and the
                            ' stored cost is Prezzo_Aggiunta with the discount kept in separate
                            ' fields.
                            Stringa_Sql = "INSERT INTO Gestione_Aggiunte (Codice_Cliente,Tipologia," & _
                                "Codice_Struttura,Data_Inizio,Data_Fine,Sedute," & _
                                "Costo_Aggiunta,Pagato,Data_Acquisto,Singola_Corsi,Pren_DaOre,Pren_AOre,Prog_Riga," & _
                                "Scaduta,Codice_Operatore,Fatto,Sconto,Note_Sconto,Web_Pren) " & _
                                                     " VALUES (" & CChrQ(Cliente) & "," & Tipo_Attivita_Request & "," & _
                                                                    CChrQ(Attivita) & "," & _
                                                                    Data_SqlQ(DataPren) & "," & _
                                                                    Data_SqlQ(DataPren) & ",1," & _
                                                                    Num_SqlQ(Prezzo_Aggiunta) & "," & _
                                                                    Pagato & "," & _
                                                                    Data_SqlQ(DataOdierna) & "," & ID_Prenotazione_Padre & "," & _
                                                                    Ora_SqlQ(Ora_Prenotazione) & "," & _
                                                                    Ora_SqlQ(Ora_Prenot_Fascia) & "," & _
                                                                    MaxProg & ",0,'WEB'," & _
                                                                    Ingresso_Scalato & "," & _
                                                               Num_SqlQ(Sconto_Prenotazione) & "," & _
                                                                CChrQ(Note_Sconto) & ",1)"

                            RunCommandFromSQL(Stringa_Sql, Nothing, 30)

                            ' The new row's ID is taken as the customer's highest
                            ' Gestione_Aggiunte ID. This assumes IDs increase and that no other
                            ' insert for the same customer happens between the two statements.
                            ID_Prenotazione = DMaxQ("ID", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente))


                            ' The money card is charged only when CreditoGlobale was set, which
                            ' happens only under Pren_ADebito_Web -2. The charge is linked to the
                            ' new aggiunta row.
                            If CreditoGlobale > 0 Then
                                ' GESTIONE CREDITO MONEY CARD IN CODICE A BARRE
                                SedCredito = Gestione_Credito_MoneyCard(1, Cliente, CreditoGlobale, Sconto_Prenotazione, Tipo_Attivita_Request, Attivita, ID_Prenotazione)

                            End If

                        End If

                        ' Session use depends on the class-level PrenID_Iscrizione,
                        ' Pren_Iscrizione and PrenID_Aggiunta. This method reads those values but
                        ' never sets them.
                        If Modalita_Scalo = 2 Then
                            ' Verifica se ha effettuato prenotazione iscrizione
                            If PrenID_Iscrizione > 0 Then

                                ' Only an enrollment row of this customer that is not yet marked
                                ' expired gets a session taken off.
                                Stringa_Sql = "SELECT Prog_Riga " &
                                              " FROM Iscrizioni_Strutture " &
                                              " WHERE ID=" & PrenID_Iscrizione & " AND Codice_Cliente=" & CChrQ(Cliente) & " AND (Scaduta=0)"

                                drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
                                If drPush.HasRows = True Then
                                    Do While drPush.Read

                                        ' Quando scade l'abbonamento rimane da segnare come scaduto quindi è ovvio che se prenota in questa
                                        ' sezione va bene comunque, mentre se è già stato segnato come scaduto occorre 
                                        ' gestire l'eventuale riapertura e/o scadenza nuova. 
                                        ' Qua metto sedute fatte + 1, effettuo tutta la parte di sopra individuando l'iscrizione
                                        Stringa_Sql = "UPDATE Iscrizioni_Strutture " &
                                        " SET SeduteFatte=SeduteFatte+1 " &
                                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) &
                                        " AND Prog_Riga=" & drPush("Prog_Riga")

                                        RunCommandFromSQL(Stringa_Sql, Nothing, 30)


                                        ' Marks rows of the enrollment as expired, with today's
                                        ' date, once their sessions are used up, unless a booking
                                        ' dated today or later still refers to them. Example:
                                        ' Sedute 10 with SeduteFatte going from 9 to 10 leaves 0
                                        ' remaining, so the row expires if no such booking
                                        ' remains. Rows with Sedute 0 never expire here.
                                        Stringa_Sql = "UPDATE Iscrizioni_Strutture " &
                                        " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataOdierna) &
                                        " WHERE Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) & " AND Sedute>0 AND (Sedute-SeduteFatte)<=0 AND Scaduta=0 " &
                                             " AND Iscrizioni_Strutture.ID Not In " &
                                             " (SELECT Booking_Clienti.ID_Iscrizione FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) &
                                             " UNION ALL SELECT Gestione_Prenotazioni_Corsi.ID_Iscrizione FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) &
                                             " UNION ALL SELECT Gestione_Prenotazioni_Servizi.ID_Iscrizione FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) & ")"


                                        RunCommandFromSQL(Stringa_Sql, Nothing, 30)


                                        ' Fine antiScadenza

                                        If DExistsQ("*", "Iscrizioni_Strutture", "Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) & " And Scaduta=0") = 0 Then

                                            ' imposta Abbonamento scaduto.....
                                            Stringa_Sql = "UPDATE Gestione_Iscrizioni " &
                                                 " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataOdierna) &
                                                 " WHERE Codice_Iscrizione=" & CChrQ(Pren_Iscrizione)

                                            ' The whole enrollment is expired only after none of
                                            ' its rows is left unexpired, which is checked just
                                            ' above.
                                            RunCommandFromSQL(Stringa_Sql, Nothing, 30)

                                        End If

                                        Exit Do
                                    Loop
                                End If
                                drPush.Close()

                            End If

                            If PrenID_Aggiunta > 0 Then

                                ' Only a multi-session aggiunta of this customer that is not yet
                                ' expired is used up; rows flagged as single bookings are left
                                ' alone.
                                Stringa_Sql = "SELECT Prog_Riga " &
                                              " FROM Gestione_Aggiunte " &
                                              " WHERE ID=" & PrenID_Aggiunta & " AND Codice_Cliente=" & CChrQ(Cliente) & " AND (Singola=0 And Singola_Corsi=0 And Singola_Servizi=0) And (Scaduta=0)"

                                drPush = GetReaderFromSQL(Stringa_Sql, Nothing, 30)
                                If drPush.HasRows = True Then
                                    Do While drPush.Read


                                        ' The row is matched by the customer code and Prog_Riga,
                                        ' which the insert above keeps one per customer.
                                        Stringa_Sql = "UPDATE Gestione_Aggiunte " &
                                            " SET SeduteFatte=SeduteFatte+1 " &
                                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Prog_Riga = " & drPush("Prog_Riga")

                                        RunCommandFromSQL(Stringa_Sql, Nothing, 30)


                                        ' Uses the same used-up rule as for enrollments: the row
                                        ' expires once its sessions are gone, unless a booking
                                        ' dated today or later refers to it. There is no parent
                                        ' record to expire for an aggiunta.
                                        Stringa_Sql = "UPDATE Gestione_Aggiunte " &
                                        " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataOdierna) &
                                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Prog_Riga=" & drPush("Prog_Riga") & " AND Sedute>0 AND (Sedute-SeduteFatte)<=0 " &
                                             " AND ID Not In " &
                                             " (SELECT Booking_Clienti.ID_Aggiunta FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) &
                                             " UNION ALL SELECT Gestione_Prenotazioni_Corsi.ID_Aggiunta FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) &
                                             " UNION ALL SELECT Gestione_Prenotazioni_Servizi.ID_Aggiunta FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) & ")"

                                        RunCommandFromSQL(Stringa_Sql, Nothing, 30)


                                        Exit Do
                                    Loop
                                End If
                                drPush.Close()

                            End If

                        End If


                        ' Confirms the waiting-list row: enrolled, flagged as confirmed from the
                        ' list, and given the price, the paid state and the entry flag from
                        ' Segna_Entrata.
                        If Tipo_Abbonamento = 0 Then
                            Stringa_Sql = "UPDATE " + Tipo_Tabella + " SET Costo_Prenotazione=" + Num_SqlQ(Prezzo_Aggiunta) + ", Pagato=" & Pagato & ", Enroll=1, Ingresso_Scalato=" & Segna_Entrata & ", DaLista_Aut=1 " & _
                                          " WHERE ID=" & CLng(ID)

                            RunCommandFromSQL(Stringa_Sql, Nothing, 30)
                        Else
                            ' A row not yet tied to a package also gets the package codes and IDs
                            ' from the class-level Pren_* values.
                            Stringa_Sql = "UPDATE " + Tipo_Tabella + " SET Costo_Prenotazione=" + Num_SqlQ(Prezzo_Aggiunta) + ", Pagato=" & Pagato & ", Enroll=1, Ingresso_Scalato=" & Segna_Entrata & ", DaLista_Aut=1, " & _
                                          " Codice_Abbonamento=" & CChrQ(Pren_Abbonamento) & ", Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) & _
                                          ", ID_Iscrizione=" & Num_SqlQ(PrenID_Iscrizione) & ", ID_Pacchetto=" & Num_SqlQ(PrenID_Pacchetto) & _
                                          ", ID_Aggiunta=" & Num_SqlQ(PrenID_Aggiunta) & _
                                          " WHERE ID=" & CLng(ID)

                            RunCommandFromSQL(Stringa_Sql, Nothing, 30)
                        End If


                        ' Op 1 is logged as an automatic waiting-list confirmation; op 3 falls
                        ' into the manual wording.
                        If op = 1 Then
                            ' 2016/12/18
                            VerifyActivity = "Da lista attesa " & NomeAttivita & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Prenotazione), "HH:mm")
                        Else
                            VerifyActivity = "Da lista attesa manuale " & NomeAttivita & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Prenotazione), "HH:mm")
                        End If


                        ' Every confirmation under op 1 or 3 writes one operator log row with
                        ' operator 'WEB', operation code 9, and the timestamp captured at the
                        ' start.
                        Stringa_Sql = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " &
                               " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(DatiCliente) & ", 9, " & CChrQ(VerifyActivity) & ", " & Data_SqlQ(DataOdierna) & ", " & Ora_SqlQ(OraOdierna) & ")"

                        RunCommandFromSQL(Stringa_Sql, Nothing, 30)

                        If Spedisci_Push = True Then
                            If Contatore <> 0 Then

                                MsgNotifica = "Attenzione! Conferma prenotazione da lista d'attesa " & NomeAttivita & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Prenotazione), "HH:mm") & " (" & DatiCliente & ")"

                                Codice_Errore = Invia_Push_Personale(Attivita, DataPren, IDOrario, 0, MsgNotifica)

                                Ritorno = Codice_Errore
                            End If
                        End If

                    ' Op 2 writes nothing. It only hands back the paid state and price already set
                    ' above, so a caller can show them before confirming.
                    Case 2
                        DaPag = Pagato
                        Importo = Prezzo_Aggiunta

                End Select


            End If

            ' The return value is whatever TuttoOK holds after the checks and writes: 1, 0 or -1.
            Conferma_Prenotazione_DaLista = TuttoOK

        Catch ex As Exception

            ' Any exception turns into a 0 result with its message in MsgErrore. Writes that ran
            ' before the failure are not undone here.
            MsgErrore = ex.Message.ToString

            TuttoOK = 0

            Dim strLog As String
            ' The log line combines the function name, Err.Number and the message, so a failure
            ' can be traced to this method.
            strLog = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(strLog)

            Conferma_Prenotazione_DaLista = 0

        Finally
            drPush = Nothing
        End Try

    End Function


#End Region

End Class
