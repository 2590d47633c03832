' Decides whether a code read at an access terminal may pass, records the event, and drives the
' terminal's display, relay and status rows. The two-letter prefix of the code picks the path.
' Staff prefixes (CO, IS, ME, FI, OP, ET) load a staff record, log alternating entries and exits
' in Gestione_Personale, check which terminals the person may use, and return 2. CL codes load the
' client and the active subscriptions and write them to the terminal's Stato_Terminali row. Then,
' depending on Esterna and NoVerifica_Irregolari, the client path weighs irregular Giornale rows,
' time bands, visit limits, add-ons, bookings, messages and the photo rule, returning 1 to admit
' or 0 to refuse. Class-level state (nTerm, TipoTerminale, the Impostazioni settings, the
' FuoriOrarioTerm and ClienteIllTerm flags, the EntrateIrr array) is read and written along the
' way, and VisualizzaDatiForm receives the collected values when display is requested.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.ServiceModel.Security
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports RestSharp
Imports System.Net.Mail

Partial Public Class Service1
    Implements IService1

#Region "Verifica_Abbonamenti_Terminali"

    ''' <summary>
    ''' The result is an Object. It is 0 when the code matches no person or the client is refused, 1
    ''' when a client may enter, and 2 once a known staff code has been handled, whatever the
    ''' terminal showed. DesAbbonamento and Scadenza are ByRef outputs. Rinnovo is ByVal, so the
    ''' value set further down reaches only the Stato_Terminali update, not the caller. If an
    ''' exception is caught, the result keeps whatever was assigned before it, or Nothing if nothing
    ''' was.
    ''' </summary>
    Private Function Verifica_Abbonamenti_Terminali(ByVal Esterna, ByVal NoVerifica_Irregolari, ByVal Codice, ByVal VisualizzaDati, ByVal Codice_Struttura, ByRef DesAbbonamento, ByRef Scadenza, ByVal Rinnovo)
        'VisualizzaDati - False o True: Se false, fa il controllo Ingresso/uscita, se true, fa anche la funzione VisualizzaDatiForm(...)
        Try
            ' RSc serves every top-level query. RSd is used only for the catalogue lookups nested
            ' inside an RSc loop, so in those loops both readers are open at once.
            Dim RSc, RSd As SqlClient.SqlDataReader
            ' Names declared without an As clause are late-bound Object values. They take whatever
            ' type the reader column or helper returns, so tests such as Ingresso <> 0 or
            ' FrequenzaDD > 0 are resolved at run time.
            Dim CodCliente, Ingresso, Foto, Cognome_Cliente, Nome_Cliente, Indirizzo_Cliente
            Dim DataOggi, OraOggi, Ora_Tolleranza
            Dim Data_Pers, ID_GestPersonale, Ora_EntrataUscita_Pers, ID_UscitaEntrata
            ' A single As clause applies to every name on its Dim line, so all three flags here
            ' are Boolean and start as False.
            Dim AccessoNonConsentito, MessaggioNonBloccante, MessaggioBloccante As Boolean
            Dim FrequenzaDD, ID_Intervallo, Tempo_Permanenza, DataUltimaPres, OraUltimaPres, DDSettimana, Festivo
            Dim StatoCliente, CodAbb, CodiceIscrizione, Codice_Consulente, Cond
            Dim TrovatoIllTerm, TrovatoIll As Integer
            Dim Ind_Messaggi, Ind_Irregolare, Ind_FuoriOrario, TermBloccato As Integer
            Dim DataInizioPeriodo, DataFinePeriodo, NumPresIntervallo
            Dim DesStato, Messaggio_TooltipTerm, DesIrregolari, Esito_Ingresso As String
            Dim ClienteFuoriOrario, Fido_Cliente, DataRegistraz, Controlli_Cliente, Note_Accessi
            Dim Descrizione_Tipo_Personale_Terminale, Avviso_Personale, OraInvio
            Dim Abbonamento_Presente, CondModalita, Trovato, NumRighe
            Dim Uscita_Ciclo As Boolean

            ' Set to 1 through 6 by the staff prefix and stored in Gestione_Personale.Tipologia.
            ' It stays 0 for CL codes, which never write that table.
            Dim Tipo_Personale_Terminale = 0

            ' Each staff lookup uses TOP 1, so its loop reads at most one row. If the row is
            ' missing, or the prefix is none of the seven listed, CodCliente stays unset and the
            ' method returns 0 just below.
            Select Case Left(Codice, 2)
                Case "CO"
                    Tipo_Personale_Terminale = 1
                    SQL = "SELECT TOP 1 Codice_Consulente, Cognome, Nome, Ingresso, Foto  " +
                          "FROM Anagrafica_Consulenti  " +
                          "WHERE Codice_Consulente=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            CodCliente = RSc!Codice_Consulente
                            Cognome_Cliente = RSc!Cognome
                            Nome_Cliente = RSc!Nome
                            Ingresso = RSc!Ingresso
                            Foto = RSc!Foto
                        Loop
                    End If
                    RSc.Close()
                Case "IS"
                    Tipo_Personale_Terminale = 2
                    SQL = "SELECT TOP 1 Codice_Istruttore, Cognome, Nome, Ingresso, Foto  " +
                          "FROM Anagrafica_Istruttori  " +
                          "WHERE Codice_Istruttore=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            CodCliente = RSc!Codice_Istruttore
                            Cognome_Cliente = RSc!Cognome
                            Nome_Cliente = RSc!Nome
                            Ingresso = RSc!Ingresso
                            Foto = RSc!Foto
                        Loop
                    End If
                    RSc.Close()
                Case "ME"
                    Tipo_Personale_Terminale = 3
                    SQL = "SELECT TOP 1 Codice_Medico, Cognome, Nome, Ingresso, Foto  " +
                          "FROM Anagrafica_Medici  " +
                          "WHERE Codice_Medico=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            CodCliente = RSc!Codice_Medico
                            Cognome_Cliente = RSc!Cognome
                            Nome_Cliente = RSc!Nome
                            Ingresso = RSc!Ingresso
                            Foto = RSc!Foto
                        Loop
                    End If
                    RSc.Close()
                Case "FI"
                    Tipo_Personale_Terminale = 4
                    SQL = "SELECT TOP 1 Codice_Fisioterapista, Cognome, Nome, Ingresso, Foto  " +
                          "FROM Anagrafica_Fisioterapisti  " +
                          "WHERE Codice_Fisioterapista=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            CodCliente = RSc!Codice_Fisioterapista
                            Cognome_Cliente = RSc!Cognome
                            Nome_Cliente = RSc!Nome
                            Ingresso = RSc!Ingresso
                            Foto = RSc!Foto
                        Loop
                    End If
                    RSc.Close()
                Case "OP"
                    Tipo_Personale_Terminale = 5
                    SQL = "SELECT TOP 1 Codice_Operatore, Cognome, Nome, Ingresso, Foto  " +
                          "FROM Anagrafica_Operatori  " +
                          "WHERE Codice_Operatore=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            CodCliente = RSc!Codice_Operatore
                            Cognome_Cliente = RSc!Cognome
                            Nome_Cliente = RSc!Nome
                            Ingresso = RSc!Ingresso
                            Foto = RSc!Foto
                        Loop
                    End If
                    RSc.Close()
                Case "ET"
                    Tipo_Personale_Terminale = 6
                    SQL = "SELECT TOP 1 Codice_Estetista, Cognome, Nome, Ingresso, Foto  " +
                          "FROM Anagrafica_Estetisti  " +
                          "WHERE Codice_Estetista=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            CodCliente = RSc!Codice_Estetista
                            Cognome_Cliente = RSc!Cognome
                            Nome_Cliente = RSc!Nome
                            Ingresso = RSc!Ingresso
                            Foto = RSc!Foto
                        Loop
                    End If
                    RSc.Close()
                Case "CL"
                    ' Client codes are not looked up here. Their record is read later from
                    ' Anagrafica_Clienti, so a CL code with no client row still runs the whole
                    ' client path, with empty name fields.
                    CodCliente = Codice

            End Select

            ' DataOggi and OraOggi are captured once and reused for the subscription start filter,
            ' the time-band comparisons and the display. Several other steps read Today and
            ' TimeOfDay directly instead.
            DataOggi = Today
            OraOggi = TimeBW()
            ' DesAbbonamento is cleared so the subscription loop can append to it. Scadenza is not
            ' cleared, so when no active subscription exists, the caller's own value is what
            ' reaches Stato_Terminali.
            DesAbbonamento = ""

            ' The description of the terminal at address nTerm is fetched for the Log_Entrate
            ' rows. The same lookup is repeated before each display call.
            Dim Indirizzo_Terminale = DLookupQ("Descrizione", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(nTerm), Nothing)

            ' Reached with CodCliente unset only when the staff lookup found nothing or the prefix
            ' is unknown. Nothing is written and 0 is returned.
            If Nullo_Vuoto(CodCliente) Then
                Verifica_Abbonamenti_Terminali = 0
                Exit Try
            End If

            ' All staff prefixes share one flow and always leave with result 2. Only the role
            ' label written to Log_Entrate differs between them.
            If Left(Codice, 2) = "CO" Or Left(Codice, 2) = "IS" Or Left(Codice, 2) = "ME" Or Left(Codice, 2) = "FI" Or Left(Codice, 2) = "OP" Or Left(Codice, 2) = "ET" Then

                ' Every staff outcome passes this text to the form. A refusal is shown instead
                ' through TermBloccato and the tooltip text.
                Esito_Ingresso = "ENTRATA PERSONALE INTERNO"

                ' With PersonaleTerm nonzero, badges are also tracked as attendance in
                ' Gestione_Personale. With zero, only the terminal permission is checked, further
                ' down.
                If PersonaleTerm <> 0 Then
                    Data_Pers = Nothing
                    ID_GestPersonale = Nothing
                    ' The highest ID is taken as the person's latest attendance row. The highest
                    ' date decides whether that latest activity belongs to today.
                    SQL = "SELECT Max(ID) AS MaxID, Max(Data_EntrataUscita) AS MaxData  " +
                          "FROM Gestione_Personale  " +
                          "WHERE Codice=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            Data_Pers = RSc!MaxData
                            ID_GestPersonale = RSc!MaxID
                        Loop
                    End If
                    RSc.Close()

                    ' A person with no rows gets Date.MinValue, so the comparison below treats
                    ' their first ever badge as a new day and inserts an entry row.
                    If Nullo_Vuoto(Data_Pers) Then
                        Data_Pers = Date.MinValue
                    End If

                    ' Example: a last row from yesterday, or none at all, inserts a fresh entry
                    ' for today. A last row dated today goes to the exit-time check in the Else
                    ' branch.
                    If Nullo_Vuoto(Data_Pers) Or Data_Pers <> Today Then
                        ' The entry row stores code, role type, today's date, the current time and
                        ' this terminal in IndTerminale_E. Its exit columns stay empty until a
                        ' later badge fills them.
                        SQL = "INSERT INTO Gestione_Personale(Codice,Tipologia,Data_EntrataUscita,Ora_EntrataUscita,IndTerminale_E) "
                        SQL = SQL + "VALUES (" + CChrQ(Codice) + "," +
                               CStr(Tipo_Personale_Terminale) + "," &
                               Data_SqlQ(Today) & "," &
                               Ora_SqlG(TimeOfDay) & "," &
                               nTerm &
                               ")"
                        RunCommandFromSQL(SQL, 30)
                        ' Only terminals whose TipoTerminale is 1, 2 or 6 receive text through
                        ' Buffer_Terminali. The text is a form feed followed by two parts
                        ' separated by '|'.
                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                            Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "ENTRATA|REGISTRATA", 2, Nothing, 0, 0)
                        End If
                        ' The attendance row above is already written at this point, so a person
                        ' with Ingresso equal to 0 is refused at the terminal but still has an
                        ' entry recorded.
                        If Ingresso <> 0 Then
                            Abbonamento_Presente = True    'Cliente con biglietto
                            ' With no Biglietti_Terminali rows for the code, Abbonamento_Presente
                            ' stays True and every terminal admits the person. With rows, nTerm
                            ' must equal one of their terminal addresses. Example: rows for
                            ' addresses 3 and 5 admit at nTerm 5 and refuse at nTerm 4.
                            SQL = "SELECT Dettaglio_Terminali.Indirizzo  " +
                                  "FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID  " +
                                  "WHERE Biglietti_Terminali.Codice_Biglietto=" + CChrQ(Codice)
                            RSc = GetReaderFromSQL(SQL, 30)
                            If RSc.HasRows Then
                                Abbonamento_Presente = False
                                ' The flag in the loop condition ends the scan once a matching
                                ' address is found.
                                Do While RSc.Read() And Not Abbonamento_Presente
                                    If nTerm = RSc("Indirizzo") Then
                                        Abbonamento_Presente = True
                                    End If
                                Loop
                            End If
                            RSc.Close()
                            If Abbonamento_Presente Then
                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                    Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "OK|ABILITATO", 2, Nothing, 0, 0)
                                End If
                                ' The relay is driven only on an admitted entry, and only when
                                ' SegnaleVai is set.
                                If SegnaleVai Then
                                    Ritorno = Attiva_Rele(1, TipoTerminale)
                                End If
                                ' The role label is stored in the DesIrregolari column of
                                ' Log_Entrate, so staff rows there can be told apart from client
                                ' rows.
                                Select Case Left(Codice, 2)
                                    Case "CO"
                                        Descrizione_Tipo_Personale_Terminale = "VENDITORE"
                                    Case "IS"
                                        Descrizione_Tipo_Personale_Terminale = "ISTRUTTORE"
                                    Case "ME"
                                        Descrizione_Tipo_Personale_Terminale = "MEDICO"
                                    Case "FI"
                                        Descrizione_Tipo_Personale_Terminale = "FISIOTERAPISTA"
                                    Case "OP"
                                        Descrizione_Tipo_Personale_Terminale = "OPERATORE"
                                    Case "ET"
                                        Descrizione_Tipo_Personale_Terminale = "ESTETISTA"
                                End Select

                                ' Only admitted staff entries reach Log_Entrate, together with the
                                ' terminal address and its description.
                                SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) " +
                                      " VALUES (" + CChrQ(Codice) + "," +
                                                    CChrQ(Cognome_Cliente) + "," +
                                                    CChrQ(Nome_Cliente) + "," &
                                                    Data_SqlQ(Today) & "," &
                                                    Ora_SqlG(TimeOfDay) & "," &
                                                    CChrQ(Descrizione_Tipo_Personale_Terminale) & "," &
                                                    Num_SqlQ(nTerm) & "," &
                                                    CChrQ(Indirizzo_Terminale) & ")"
                                RunCommandFromSQL(SQL, 30)
                            Else
                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                    Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                End If
                                ' TermBloccato = 1 is passed to VisualizzaDatiForm so the form
                                ' shows the refusal. The result is still 2.
                                TermBloccato = 1
                                Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                            End If
                        Else
                            If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                            End If
                            TermBloccato = 1
                            Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                        End If
                    Else
                        ' A row dated today exists, so the exit time of the latest row decides
                        ' between closing it and opening a new one.
                        ID_UscitaEntrata = Nothing
                        ' ID_UscitaEntrata receives the Ora_UscitaEntrata column. An empty value
                        ' means the latest entry of the day has no exit yet.
                        SQL = "SELECT TOP 1 Ora_EntrataUscita, Ora_UscitaEntrata  " +
                              "FROM Gestione_Personale  " +
                              "WHERE ID=" & ID_GestPersonale
                        RSc = GetReaderFromSQL(SQL, 30)
                        If RSc.HasRows Then
                            Do While RSc.Read()
                                Ora_EntrataUscita_Pers = RSc!Ora_EntrataUscita
                                ID_UscitaEntrata = RSc!Ora_UscitaEntrata
                            Loop
                        End If
                        RSc.Close()

                        ' Example with GestioneUscitaPers False: the first badge of the day
                        ' inserts an entry, the second fills its exit, and the third finds the
                        ' exit filled and inserts a new entry. With GestioneUscitaPers True, an
                        ' open row is never closed here, and every badge inserts a new entry.
                        If Nullo_Vuoto(ID_UscitaEntrata) Then
                            If GestioneUscitaPers = False Then
                                Messaggio_TooltipTerm = "USCITA PERSONALE INTERNO"
                                ' The exit is written on the same row, together with the exit
                                ' terminal in IndTerminale_U.
                                SQL = "UPDATE Gestione_Personale "
                                SQL = SQL + " SET Ora_UscitaEntrata=" & Ora_SqlG(TimeOfDay) &
                                      ", IndTerminale_U=" & nTerm
                                SQL = SQL + " WHERE ID=" & ID_GestPersonale
                                RunCommandFromSQL(SQL, 30)
                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                    Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "USCITA|REGISTRATA", 2, Nothing, 0, 0)
                                End If
                                ' On exit there is no terminal permission check: the relay opens
                                ' whenever Ingresso is nonzero and SegnaleVai is set.
                                If Ingresso <> 0 Then
                                    If SegnaleVai = True Then
                                        Ritorno = Attiva_Rele(1, TipoTerminale)
                                    End If
                                End If
                            Else
                                ' With GestioneUscitaPers True, a badge on an open row inserts
                                ' another entry row and goes through the same permission check as
                                ' a first entry.
                                SQL = "INSERT INTO Gestione_Personale(Codice,Tipologia,Data_EntrataUscita,Ora_EntrataUscita,IndTerminale_E) "
                                SQL = SQL + "VALUES (" + CChrQ(Codice) + "," +
                                       CStr(Tipo_Personale_Terminale) + "," &
                                       Data_SqlQ(Today) & "," &
                                       Ora_SqlG(TimeOfDay) & "," &
                                       nTerm &
                                       ")"
                                RunCommandFromSQL(SQL, 30)
                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                    Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "ENTRATA|REGISTRATA", 2, Nothing, 0, 0)
                                End If
                                If Ingresso <> 0 Then
                                    Abbonamento_Presente = True    'Cliente con biglietto
                                    SQL = "SELECT Dettaglio_Terminali.Indirizzo  " +
                                          "FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID  " +
                                          "WHERE Biglietti_Terminali.Codice_Biglietto=" + CChrQ(Codice)
                                    RSc = GetReaderFromSQL(SQL, 30)
                                    If RSc.HasRows Then
                                        Abbonamento_Presente = False
                                        Do While RSc.Read() And Not Abbonamento_Presente
                                            If nTerm = RSc("Indirizzo") Then
                                                Abbonamento_Presente = True
                                            End If
                                        Loop
                                    End If
                                    RSc.Close()
                                    If Abbonamento_Presente Then
                                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                            Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "OK|ABILITATO", 2, Nothing, 0, 0)
                                        End If
                                        If SegnaleVai Then
                                            Ritorno = Attiva_Rele(1, TipoTerminale)
                                        End If
                                        Select Case Left(Codice, 2)
                                            Case "CO"
                                                Descrizione_Tipo_Personale_Terminale = "VENDITORE"
                                            Case "IS"
                                                Descrizione_Tipo_Personale_Terminale = "ISTRUTTORE"
                                            Case "ME"
                                                Descrizione_Tipo_Personale_Terminale = "MEDICO"
                                            Case "FI"
                                                Descrizione_Tipo_Personale_Terminale = "FISIOTERAPISTA"
                                            Case "OP"
                                                Descrizione_Tipo_Personale_Terminale = "OPERATORE"
                                            Case "ET"
                                                Descrizione_Tipo_Personale_Terminale = "ESTETISTA"
                                        End Select
                                        SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) " +
                                              " VALUES (" + CChrQ(Codice) + "," +
                                                            CChrQ(Cognome_Cliente) + "," +
                                                            CChrQ(Nome_Cliente) + "," &
                                                            Data_SqlQ(Today) & "," &
                                                            Ora_SqlG(TimeOfDay) & "," &
                                                            CChrQ(Descrizione_Tipo_Personale_Terminale) & "," &
                                                            Num_SqlQ(nTerm) & "," &
                                                            CChrQ(Indirizzo_Terminale) & ")"
                                        RunCommandFromSQL(SQL, 30)
                                    Else
                                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                            Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                        End If
                                        TermBloccato = 1
                                        Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                                    End If
                                Else
                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                        Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                    End If
                                    TermBloccato = 1
                                    Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                                End If
                            End If
                        Else
                            ' The latest row already has an exit, so this badge opens a new entry
                            ' and exit pair for the same day.
                            Messaggio_TooltipTerm = "ENTRATA PERSONALE INTERNO"
                            SQL = "INSERT INTO Gestione_Personale(Codice,Tipologia,Data_EntrataUscita,Ora_EntrataUscita,IndTerminale_E) "
                            SQL = SQL + "VALUES (" + CChrQ(Codice) + "," +
                                   CStr(Tipo_Personale_Terminale) + "," &
                                   Data_SqlQ(Today) & "," &
                                   Ora_SqlG(TimeOfDay) & "," &
                                   nTerm &
                                   ")"
                            RunCommandFromSQL(SQL, 30)
                            If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "ENTRATA|REGISTRATA", 2, Nothing, 0, 0)
                            End If
                            If Ingresso <> 0 Then
                                Abbonamento_Presente = True    'Cliente con biglietto
                                SQL = "SELECT Dettaglio_Terminali.Indirizzo  " +
                                      "FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID  " +
                                      "WHERE Biglietti_Terminali.Codice_Biglietto=" + CChrQ(Codice)
                                RSc = GetReaderFromSQL(SQL, 30)
                                If RSc.HasRows Then
                                    Abbonamento_Presente = False
                                    Do While RSc.Read() And Not Abbonamento_Presente
                                        If nTerm = RSc("Indirizzo") Then
                                            Abbonamento_Presente = True
                                        End If
                                    Loop
                                End If
                                RSc.Close()
                                If Abbonamento_Presente Then
                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                        Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "OK|ABILITATO", 2, Nothing, 0, 0)
                                    End If
                                    If SegnaleVai Then
                                        Ritorno = Attiva_Rele(1, TipoTerminale)
                                    End If
                                    Select Case Left(Codice, 2)
                                        Case "CO"
                                            Descrizione_Tipo_Personale_Terminale = "VENDITORE"
                                        Case "IS"
                                            Descrizione_Tipo_Personale_Terminale = "ISTRUTTORE"
                                        Case "ME"
                                            Descrizione_Tipo_Personale_Terminale = "MEDICO"
                                        Case "FI"
                                            Descrizione_Tipo_Personale_Terminale = "FISIOTERAPISTA"
                                        Case "OP"
                                            Descrizione_Tipo_Personale_Terminale = "OPERATORE"
                                        Case "ET"
                                            Descrizione_Tipo_Personale_Terminale = "ESTETISTA"
                                    End Select
                                    SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) " +
                                          " VALUES (" + CChrQ(Codice) + "," +
                                                        CChrQ(Cognome_Cliente) + "," +
                                                        CChrQ(Nome_Cliente) + "," &
                                                        Data_SqlQ(Today) & "," &
                                                        Ora_SqlG(TimeOfDay) & "," &
                                                        CChrQ(Descrizione_Tipo_Personale_Terminale) & "," &
                                                        Num_SqlQ(nTerm) & "," &
                                                        CChrQ(Indirizzo_Terminale) & ")"
                                    RunCommandFromSQL(SQL, 30)
                                Else
                                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                        Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                    End If
                                    TermBloccato = 1
                                    Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                                End If
                            Else
                                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                                    Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                                End If
                                TermBloccato = 1
                                Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                            End If
                        End If
                    End If

                ElseIf Ingresso <> 0 Then
                    ' Reached when PersonaleTerm is 0. No attendance row is written, and only the
                    ' Biglietti_Terminali permission decides between admit and refuse.
                    Abbonamento_Presente = True    'Cliente con biglietto
                    SQL = "SELECT Dettaglio_Terminali.Indirizzo  " +
                          "FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID  " +
                          "WHERE Biglietti_Terminali.Codice_Biglietto=" + CChrQ(Codice)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Abbonamento_Presente = False
                        Do While RSc.Read() And Not Abbonamento_Presente
                            If nTerm = RSc("Indirizzo") Then
                                Abbonamento_Presente = True
                            End If
                        Loop
                    End If
                    RSc.Close()
                    If Abbonamento_Presente Then
                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                            Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "OK|ABILITATO", 2, Nothing, 0, 0)
                        End If
                        If SegnaleVai Then
                            Ritorno = Attiva_Rele(1, TipoTerminale)
                        End If
                        Select Case Left(Codice, 2)
                            Case "CO"
                                Descrizione_Tipo_Personale_Terminale = "VENDITORE"
                            Case "IS"
                                Descrizione_Tipo_Personale_Terminale = "ISTRUTTORE"
                            Case "ME"
                                Descrizione_Tipo_Personale_Terminale = "MEDICO"
                            Case "FI"
                                Descrizione_Tipo_Personale_Terminale = "FISIOTERAPISTA"
                            Case "OP"
                                Descrizione_Tipo_Personale_Terminale = "OPERATORE"
                            Case "ET"
                                Descrizione_Tipo_Personale_Terminale = "ESTETISTA"
                        End Select

                        SQL = "INSERT INTO Log_Entrate (Codice_Cliente,Cognome,Nome,Data_Presenza,Ora_Presenza,DesIrregolari,IndTerminale,Struttura_Ingresso) " +
                              " VALUES (" + CChrQ(Codice) + "," +
                                            CChrQ(Cognome_Cliente) + "," +
                                            CChrQ(Nome_Cliente) + "," &
                                            Data_SqlQ(Today) & "," &
                                            Ora_SqlG(TimeOfDay) & "," &
                                            CChrQ(Descrizione_Tipo_Personale_Terminale) & "," &
                                            Num_SqlQ(nTerm) & "," &
                                            CChrQ(Indirizzo_Terminale) & ")"
                        RunCommandFromSQL(SQL, 30)
                    Else
                        If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                            Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                        End If
                        TermBloccato = 1
                        Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                    End If
                Else
                    ' Ingresso equal to 0 without attendance tracking always refuses the person at
                    ' the terminal.
                    If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then
                        Ritorno = Buffer_Terminali(1, nTerm, vbFormFeed & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
                    End If
                    TermBloccato = 1
                    Messaggio_TooltipTerm = "INGRESSO NON CONSENTITO"
                End If

                ' Mode 1 of VisualizzaDatiForm is the staff display. Client fields such as
                ' subscription, status and last presence are still unset here and go through as
                ' empty values.
                Indirizzo_Terminale = DLookupQ("Descrizione", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(nTerm), Nothing)
                Ritorno = VisualizzaDatiForm(1, Nothing, Codice, Cognome_Cliente, Nome_Cliente, Indirizzo_Cliente, DataOggi, OraOggi, DataUltimaPres, OraUltimaPres, CodAbb, DesAbbonamento, StatoCliente, Foto, Scadenza, DesStato, CodiceIscrizione, Messaggio_TooltipTerm, Codice_Consulente, Ind_Irregolare, Ind_FuoriOrario, TermBloccato, 0, Ind_Messaggi, Avviso_Personale, Indirizzo_Terminale, Esito_Ingresso, nTerm, 0, Monitor_Aggiuntivo, "")
                ' TWait falls back to 2 when the setting is empty. It is added as seconds to the
                ' current time below.
                TWait = Impostazioni(17)
                If Nullo_Vuoto(TWait) Then
                    TWait = 2
                End If
                ' Deleting before inserting keeps a single Stato_Terminali row with Indirizzo 0.
                ' Its Ora_Invio is now plus TWait, so at 10:00:00 with TWait 2 it becomes
                ' 10:00:02.
                SQL = "DELETE FROM Stato_Terminali WHERE Indirizzo=0"
                RunCommandFromSQL(SQL, 30)
                OraInvio = DateAddBW("s", TWait, TimeOfDay)
                SQL = "INSERT INTO Stato_Terminali (Indirizzo,Ora_Invio)  VALUES (0," & Ora_SqlG(OraInvio) & ")"
                RunCommandFromSQL(SQL, 30)

                ' Staff codes always return 2, whether the terminal admitted or refused them.
                Verifica_Abbonamenti_Terminali = 2
                Exit Try
            End If

            ' FuoriOrarioTerm, ClienteIllTerm and ClienteSospTerm are not declared in this method.
            ' They are reset here so values from a previous client check do not carry into this
            ' one.
            AccessoNonConsentito = False
            FuoriOrarioTerm = False
            ClienteFuoriOrario = False
            ClienteIllTerm = False
            ClienteSospTerm = False
            MessaggioNonBloccante = False
            MessaggioBloccante = False
            FrequenzaDD = Nothing
            ID_Intervallo = Nothing
            DataUltimaPres = Nothing
            OraUltimaPres = Nothing

            ' The newest presence by date feeds only the display fields DataUltimaPres and
            ' OraUltimaPres.
            SQL = "SELECT TOP 1 Data_Presenza, Ora_Presenza  " +
                  "FROM Presenze  " +
                  "WHERE Codice_Cliente=" + CChrQ(Codice) +
                  " ORDER BY Data_Presenza DESC"
            RSc = GetReaderFromSQL(SQL, 30)
            If RSc.HasRows Then
                Do While RSc.Read()
                    DataUltimaPres = RSc!Data_Presenza
                    OraUltimaPres = RSc!Ora_Presenza
                Loop
            End If
            RSc.Close()

            Ora_Tolleranza = DateAddBW("n", Impostazioni(37), OraOggi)
            ' With Monday as the first day, DDSettimana runs from 1 (Monday) to 7 (Sunday),
            ' matching Giorni_DD_Fasce_Abbonamenti.DDSettimana. The value 8 is queried separately
            ' for days flagged by Giorno_Festivo(2, ...).
            DDSettimana = Weekday(Today, FirstDayOfWeek.Monday)
            ' When Festivo is true, every subscription and multi-package is treated as out of
            ' hours. Only the generic add-on and booking checks can then clear the flag.
            Festivo = Giorno_Festivo(0, Today, Nothing, Nothing)

            ' Besides the display fields, Fido_Cliente, Controlli_Cliente, Data_Registrazione and
            ' Note_Accessi drive the access decision further down.
            SQL = "SELECT TOP 1 Cognome, Nome, Indirizzo, Stato, Foto, Codice_Consulente, Fido_Cliente, Controlli_Cliente, Data_Registrazione, Note_Accessi  " +
                  "FROM Anagrafica_Clienti  " +
                  "WHERE Codice_Cliente=" + CChrQ(Codice)
            RSc = GetReaderFromSQL(SQL, 30)
            If RSc.HasRows Then
                Do While RSc.Read()
                    Cognome_Cliente = RSc!Cognome
                    Nome_Cliente = RSc!Nome
                    Indirizzo_Cliente = RSc!Indirizzo
                    StatoCliente = RSc!Stato
                    Foto = RSc!Foto
                    Codice_Consulente = RSc!Codice_Consulente
                    Fido_Cliente = RSc!Fido_Cliente
                    DataRegistraz = RSc!Data_Registrazione
                    Controlli_Cliente = RSc!Controlli_Cliente
                    Note_Accessi = RSc!Note_Accessi
                Loop
            End If
            RSc.Close()

            ' A row in Q_ClientiFuturi sets Rinnovo to 1; the value is written to Stato_Terminali
            ' once the subscriptions below have been read.
            If DExistsQ("*", "Q_ClientiFuturi", "Codice_Cliente=" + CChrQ(Codice)) > 0 Then
                Rinnovo = 1
            Else
                Rinnovo = 0
            End If

            SQL = "DELETE FROM wTmp_OrarioUscita"
            RunCommandFromSQL(SQL, 30)

            ' Cond joins the class-level condition strings used to select the Giornale rows that
            ' count as irregular.
            Cond = CondFissaGlo + CondGlo
            TrovatoIllTerm = 0
            TrovatoIll = 0

            ' Only subscriptions started by DataOggi and with Scaduta = 0 are listed. Because they
            ' are ordered by Data_Inizio, CodAbb, CodiceIscrizione and Scadenza end up holding the
            ' most recently started one.
            SQL = "SELECT Gestione_Iscrizioni.Codice_Abbonamento, Gestione_Iscrizioni.Descrizione, Gestione_Iscrizioni.Codice_Iscrizione, Gestione_Iscrizioni.Data_Fine AS Scadenza  " +
                  "FROM Anagrafica_Clienti INNER JOIN Gestione_Iscrizioni ON Anagrafica_Clienti.Codice_Cliente=Gestione_Iscrizioni.Codice_Cliente  " +
                  "WHERE Gestione_Iscrizioni.Codice_Cliente=" + CChrQ(Codice) +
                  " AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(DataOggi) &
                  " AND Gestione_Iscrizioni.Scaduta=0 " &
                  " ORDER BY Gestione_Iscrizioni.Data_Inizio"
            RSc = GetReaderFromSQL(SQL, 30)
            If RSc.HasRows Then
                Do While RSc.Read()
                    CodAbb = RSc!Codice_Abbonamento
                    CodiceIscrizione = RSc!Codice_Iscrizione
                    Scadenza = RSc!Scadenza
                    ' Each subscription adds one line to the text. Example: 'Gym' with an end date
                    ' and 'Pool' without give 'Gym scadenza dd/MM/yyyy', a CRLF, then 'Pool' and a
                    ' CRLF.
                    DesAbbonamento = DesAbbonamento & RSc("Descrizione")
                    If Not Nullo_Vuoto(RSc("Scadenza")) Then
                        DesAbbonamento = DesAbbonamento & " scadenza " & Format(RSc("Scadenza"), "dd/MM/yyyy") & Chr(13) & Chr(10)
                    Else
                        DesAbbonamento = DesAbbonamento & Chr(13) & Chr(10)
                    End If
                Loop
            End If
            RSc.Close()

            ' Writes the client summary to the terminal's own Stato_Terminali row. If no row
            ' exists for nTerm, the UPDATE changes nothing.
            SQL = "UPDATE Stato_Terminali SET Cognome = " + CChrQ(Cognome_Cliente) +
                  ", Nome = " + CChrQ(Nome_Cliente) +
                  ", Abbonamento = " + CChrQ(DesAbbonamento) +
                  ", Data_Scadenza = " & Data_SqlQ(Scadenza) &
                  ", Rinnovo = " & Rinnovo &
                  " WHERE Indirizzo = " & nTerm
            RunCommandFromSQL(SQL, 30)

            ' With Esterna set, the full irregularity, time-band and message checks run. Otherwise
            ' only NoVerifica_Irregolari decides, through the simpler overdue check further down.
            If Esterna Then

                ' This clause is appended to the later Giornale queries to leave these Modalita
                ' codes out.
                CondModalita = " And Modalita Not In (2,3,14,19,20,21)"

                ' TrovatoIllTerm only feeds the irregular indicator on the display. The access
                ' result comes from TrovatoIll instead.
                SQL = "SELECT TOP 1 Modalita  " +
                      "FROM Giornale  " +
                      "WHERE " + CondFissaGlo_NoTolleranza + " And Codice_Cliente = " + CChrQ(Codice)
                'Verifichiamo le entrate gestite nelle impostazioni di base come irregolari o illeggibili
                RSc = GetReaderFromSQL(SQL, 30)
                If RSc.HasRows Then
                    TrovatoIllTerm = 1
                End If
                RSc.Close()

                ' A client with positive Fido_Cliente is judged on the total still owed rather
                ' than on the mere presence of irregular rows.
                If Fido_Cliente > 0 Then
                    ' The In list combined with CondModalita leaves only Modalita 5 able to match,
                    ' so a single such row marks the client irregular.
                    SQL = "SELECT TOP 1 Modalita  " +
                          "FROM Giornale  " +
                          "WHERE " & Cond & " And Modalita In (2,3,5,14,19,20,21) AND Codice_Cliente = " & CChrQ(Codice) & CondModalita
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        TrovatoIll = 1
                    End If
                    RSc.Close()
                    If TrovatoIll = 0 Then
                        ' All unpaid amounts of these Modalita are summed over the client's whole
                        ' Giornale, with no Cond filter.
                        SQL = "SELECT Sum(Importo_DaPagare) AS FidoUti  " +
                              "FROM Giornale  " +
                              "WHERE Modalita In (4,6,7,8,9,11,15,17,18) AND Codice_Cliente = " + CChrQ(Codice)
                        RSc = GetReaderFromSQL(SQL, 30)
                        If RSc.HasRows Then
                            Do While RSc.Read()
                                ' Example: with Fido_Cliente 100, a total of 150 marks the client
                                ' irregular, while 80 does not. A null total (no rows) never marks
                                ' it.
                                If Not Nullo_Vuoto(RSc("FidoUti")) AndAlso (RSc("FidoUti") > 0 And RSc("FidoUti") > Fido_Cliente) Then
                                    TrovatoIll = 1
                                End If
                            Loop
                        End If
                        RSc.Close()
                    End If
                Else
                    ' Without credit, any row matching Cond, apart from the codes CondModalita
                    ' removes, marks the client irregular.
                    SQL = "SELECT TOP 1 Modalita  " +
                          "FROM Giornale  " +
                          "WHERE " & Cond & " And Codice_Cliente = " & CChrQ(Codice) & CondModalita
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        TrovatoIll = 1
                    End If
                    RSc.Close()
                End If

                ' Every Modalita found sets EntrateIrr at that index to 1. This method clears no
                ' index except 10, which it overwrites further down.
                SQL = "SELECT DISTINCT Modalita  " +
                      "FROM Giornale  " +
                      "WHERE Codice_Cliente = " + CChrQ(Codice) +
                      " AND Modalita Not In (10,12,13)  AND ((Modalita In (2,3,11,14,19,20,21)) OR (Modalita Not In (2,3,11,14,19,20,21) " + CondCentroGiornale + "))" & CondModalita
                RSc = GetReaderFromSQL(SQL, 30)
                Do While RSc.Read()
                    EntrateIrr(RSc!Modalita) = 1
                Loop
                RSc.Close()

                ' If the client has no active subscription, the loop never runs and the client
                ' stays in hours, so no package or booking check follows.
                FuoriOrarioTerm = False
                SQL = "SELECT Codice_Abbonamento, Codice_Iscrizione, Data_Fine AS Scadenza  " +
                      "FROM Gestione_Iscrizioni  " +
                      "WHERE Codice_Cliente=" + CChrQ(Codice) +
                      " AND Data_Inizio<=" & Data_SqlQ(Today) &
                      " AND Scaduta=0"
                RSc = GetReaderFromSQL(SQL, 30)
                If RSc.HasRows Then
                    ' Subscriptions are tried one by one. The first one that allows the current
                    ' time ends the search, leaving FuoriOrarioTerm False.
                    Do While RSc.Read() And Not Trovato
                        FuoriOrarioTerm = False
                        SQL = "SELECT Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza  " +
                              "FROM Anagrafica_Abbonamenti  " +
                              "WHERE Codice_Abbonamento=" + CChrQ(RSc("Codice_Abbonamento"))
                        RSd = GetReaderFromSQL(SQL, 30)
                        If RSd.HasRows Then
                            Do While RSd.Read()
                                FrequenzaDD = RSd!FrequenzaDD
                                ID_Intervallo = RSd!ID_Intervallo
                                Tempo_Permanenza = RSd!Tempo_Permanenza
                                ' Visit limit example: FrequenzaDD 3 with 3 presences already
                                ' counted in the current interval marks this subscription out of
                                ' hours, whatever the time.
                                If FrequenzaDD > 0 And ID_Intervallo > 0 Then
                                    DataInizioPeriodo = Cerca_Data_Inizio(ID_Intervallo)
                                    DataFinePeriodo = Cerca_Data_Fine(ID_Intervallo)
                                    ' Impostazioni(188) chooses the counter that also includes
                                    ' bookings. Both counters are given the enrollment code of
                                    ' this subscription.
                                    If Impostazioni(188) Then
                                        NumPresIntervallo = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Intervallo, DataInizioPeriodo, DataFinePeriodo, RSc("Codice_Iscrizione"), 0, Nothing, 0)
                                    Else
                                        NumPresIntervallo = Conta_Presenze_Periodo(Codice, ID_Intervallo, DataInizioPeriodo, DataFinePeriodo, RSc("Codice_Iscrizione"), 0, Nothing, 0)
                                    End If
                                    If NumPresIntervallo >= FrequenzaDD Then
                                        FuoriOrarioTerm = True
                                    End If
                                End If
                                If Festivo Then
                                    FuoriOrarioTerm = True
                                End If
                                ' Weekday bands apply only when the subscription has band rows at
                                ' all. Starts are brought forward by Impostazioni(37) minutes.
                                ' Example: with 15 minutes and a 09:00 to 12:00 band, 08:50 passes
                                ' and 12:10 fails.
                                If Not FuoriOrarioTerm AndAlso
                                   DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_Abbonamento"))) > 0 AndAlso
                                   DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_Abbonamento")) + " And DDSettimana=" & DDSettimana & " And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(OraOggi) & " And Fascia_Fin>=" & Ora_SqlG(OraOggi)) = 0 Then
                                    ' On days flagged by Giorno_Festivo(2, ...), a miss on today's
                                    ' weekday can still be saved by a band stored under
                                    ' DDSettimana 8. On other days the miss is final.
                                    If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                        If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_Abbonamento")) + " And DDSettimana=8 And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(OraOggi) & " And Fascia_Fin>=" & Ora_SqlG(OraOggi)) = 0 Then
                                            FuoriOrarioTerm = True
                                        End If
                                    Else
                                        FuoriOrarioTerm = True
                                    End If
                                End If
                                ' FasceOrarie_Abbonamenti bands carry no weekday and use the same
                                ' tolerance. They are checked only after the weekday test has
                                ' passed.
                                If Not FuoriOrarioTerm AndAlso
                                   DExistsQ("*", "FasceOrarie_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_Abbonamento"))) > 0 AndAlso
                                   DExistsQ("*", "FasceOrarie_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_Abbonamento")) + " And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(OraOggi) & " And Fascia_Fin>=" & Ora_SqlG(OraOggi)) = 0 Then
                                    FuoriOrarioTerm = True
                                End If
                                ' Uscita_Ciclo carries the exit through the inner loop into the
                                ' outer one, so the subscription that allows now is the last one
                                ' evaluated.
                                If Not FuoriOrarioTerm Then
                                    Uscita_Ciclo = True
                                    Exit Do
                                End If
                            Loop
                        End If
                        RSd.Close()
                        If Uscita_Ciclo Then
                            Exit Do
                        End If
                    Loop
                End If
                RSc.Close()
                ' Reset so the package loop below starts without a leftover exit signal.
                Uscita_Ciclo = False

                ' Multi-packages are consulted only when no subscription allows the current time.
                If FuoriOrarioTerm Then
                    ' Each active package code and ID appears once, with its latest end date.
                    SQL = "SELECT Codice_PacchettoM, ID_Pacchetto, MAX(Data_Fine) AS Scadenza  " +
                          "FROM Gestione_Aggiunte  " +
                          "WHERE Codice_PacchettoM Is Not Null AND Codice_Cliente=" + CChrQ(Codice) +
                          " AND Data_Inizio<=" & Data_SqlQ(Today) &
                          " AND Scaduta=0 " &
                          " GROUP BY Codice_PacchettoM, ID_Pacchetto"
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            ' Each package starts in hours again, so the last package evaluated
                            ' decides when none of them allows now.
                            FuoriOrarioTerm = False
                            SQL = "SELECT Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza  " +
                                  "FROM Anagrafica_Pacchetti_Multipli  " +
                                  "WHERE Codice_PacchettoM=" + CChrQ(RSc("Codice_PacchettoM"))
                            RSd = GetReaderFromSQL(SQL, 30)
                            If RSd.HasRows Then
                                Do While RSd.Read()
                                    FrequenzaDD = RSd!FrequenzaDD
                                    ID_Intervallo = RSd!ID_Intervallo
                                    Tempo_Permanenza = RSd!Tempo_Permanenza
                                    If FrequenzaDD > 0 And ID_Intervallo > 0 Then
                                        DataInizioPeriodo = Cerca_Data_Inizio(ID_Intervallo)
                                        DataFinePeriodo = Cerca_Data_Fine(ID_Intervallo)
                                        If Impostazioni(188) Then
                                            ' Package visits are counted by ID_Pacchetto instead
                                            ' of by enrollment code.
                                            NumPresIntervallo = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Intervallo, DataInizioPeriodo, DataFinePeriodo, Nothing, 0, Nothing, RSc("ID_Pacchetto"))
                                        Else
                                            NumPresIntervallo = Conta_Presenze_Periodo(Codice, ID_Intervallo, DataInizioPeriodo, DataFinePeriodo, Nothing, 0, Nothing, RSc("ID_Pacchetto"))
                                        End If
                                        If NumPresIntervallo >= FrequenzaDD Then
                                            FuoriOrarioTerm = True
                                        End If
                                    End If
                                    If Festivo Then
                                        FuoriOrarioTerm = True
                                    End If
                                    ' The band tables are looked up with the package code in their
                                    ' Codice_Abbonamento column, using the same tolerance and
                                    ' DDSettimana 8 rules as for subscriptions.
                                    If Not FuoriOrarioTerm AndAlso
                                       DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_PacchettoM"))) > 0 AndAlso
                                       DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_PacchettoM")) + " And DDSettimana=" & DDSettimana & " And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(OraOggi) & " And Fascia_Fin>=" & Ora_SqlG(OraOggi)) = 0 Then
                                        If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                            If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_PacchettoM")) + " And DDSettimana=8 And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(OraOggi) & " And Fascia_Fin>=" & Ora_SqlG(OraOggi)) = 0 Then
                                                FuoriOrarioTerm = True
                                            End If
                                        Else
                                            FuoriOrarioTerm = True
                                        End If
                                    End If
                                    If Not FuoriOrarioTerm AndAlso
                                       DExistsQ("*", "FasceOrarie_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_PacchettoM"))) > 0 AndAlso
                                       DExistsQ("*", "FasceOrarie_Abbonamenti", "Codice_Abbonamento=" + CChrQ(RSc("Codice_PacchettoM")) + " And DATEADD(minute, -" & Impostazioni(37) & ", Fascia_Ini)<=" & Ora_SqlG(OraOggi) & " And Fascia_Fin>=" & Ora_SqlG(OraOggi)) = 0 Then
                                        FuoriOrarioTerm = True
                                    End If
                                    If Not FuoriOrarioTerm Then
                                        Uscita_Ciclo = True
                                        Exit Do
                                    End If
                                Loop
                            End If
                            RSd.Close()
                            If Uscita_Ciclo Then
                                Exit Do
                            End If
                        Loop
                    End If
                    RSc.Close()
                End If

                ' An active add-on that is not a multi-package and whose three Singola counters
                ' sum to zero clears the out-of-hours flag.
                If FuoriOrarioTerm Then
                    SQL = "SELECT TOP 1 Gestione_Aggiunte.ID  " +
                          "FROM Gestione_Aggiunte  " +
                          "WHERE Codice_Cliente=" + CChrQ(Codice) +
                          " AND Data_Inizio<=" & Data_SqlQ(Today) &
                          " AND Scaduta=0 AND (Codice_PacchettoM Is Null OR Codice_PacchettoM='') AND (Singola+Singola_Corsi+Singola_Servizi)=0"
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        FuoriOrarioTerm = False
                    End If
                    RSc.Close()
                End If

                ' A booking for today not tied to any subscription also clears the flag. The
                ' course and service bookings below are checked the same way.
                If FuoriOrarioTerm Then
                    SQL = "SELECT TOP 1 Booking_Clienti.ID  " +
                          "FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione  " +
                          "WHERE Booking_Clienti.Codice_Cliente=" + CChrQ(Codice) +
                          " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Today) &
                          " AND (Booking_Clienti.Codice_Abbonamento Is Null OR Booking_Clienti.Codice_Abbonamento='')"
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        FuoriOrarioTerm = False
                    End If
                    RSc.Close()
                End If

                If FuoriOrarioTerm Then
                    SQL = "SELECT TOP 1 ID  " +
                          "FROM Gestione_Prenotazioni_Corsi  " +
                          "WHERE Codice_Cliente=" + CChrQ(Codice) +
                          " AND Data_Prenotazione=" & Data_SqlQ(Today) &
                          " AND (Codice_Abbonamento Is Null OR Codice_Abbonamento='')"
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        FuoriOrarioTerm = False
                    End If
                    RSc.Close()
                End If

                If FuoriOrarioTerm Then
                    SQL = "SELECT TOP 1 ID  " +
                          "FROM Gestione_Prenotazioni_Servizi  " +
                          "WHERE Codice_Cliente=" + CChrQ(Codice) +
                          " AND Data_Prenotazione=" & Data_SqlQ(Today) &
                          " AND (Codice_Abbonamento Is Null OR Codice_Abbonamento='')"
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        FuoriOrarioTerm = False
                    End If
                    RSc.Close()
                End If

                ' An unread blocking message dated today or earlier refuses access further down.
                ' The non-blocking check runs only when no blocking one exists, and it affects the
                ' display alone.
                SQL = "SELECT TOP 1 ID  " +
                      "FROM Messaggi_Clienti  " +
                      "WHERE Codice_Cliente=" + CChrQ(Codice) +
                      " And Bloccante<>0 And Ricevuto=0 And Data_Messaggio<=" & Data_SqlQ(Today)
                RSc = GetReaderFromSQL(SQL, 30)
                If RSc.HasRows Then
                    MessaggioBloccante = True
                End If
                RSc.Close()

                If Not MessaggioBloccante Then
                    SQL = "SELECT TOP 1 ID  " +
                          "FROM Messaggi_Clienti  " +
                          "WHERE Codice_Cliente=" + CChrQ(Codice) +
                          " And Bloccante=0 And Ricevuto=0 And Data_Messaggio<=" & Data_SqlQ(Today)
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        MessaggioNonBloccante = True
                    End If
                    RSc.Close()
                End If

                ' TrovatoIll comes from the irregularity or credit checks above.
                If TrovatoIll > 0 Then
                    ClienteIllTerm = True
                End If

                ' Being out of hours counts as a refusal reason only when BloccaEntrate_Val(10) is
                ' set, and even then only through the NoVerifica_Irregolari override below.
                If FuoriOrarioTerm Then
                    If BloccaEntrate_Val(10) Then
                        ClienteFuoriOrario = True
                    Else
                        ClienteFuoriOrario = False
                    End If
                Else
                    ClienteFuoriOrario = False
                End If

                ' At this point the result depends on irregularity and blocking messages. Being
                ' out of hours does not refuse here.
                If ClienteIllTerm Or MessaggioBloccante Then
                    AccessoNonConsentito = True
                End If

                ' Index 10 of the shared EntrateIrr array mirrors the out-of-hours state on every
                ' external check.
                If FuoriOrarioTerm Then
                    EntrateIrr(10) = 1
                Else
                    EntrateIrr(10) = 0
                End If

                ' Controlli_Cliente 1 changes nothing. 2 admits whatever was found. 3 refuses and
                ' lights the irregular indicator.
                Select Case Controlli_Cliente
                    Case 1
                    Case 2
                        AccessoNonConsentito = False
                    Case 3
                        TrovatoIllTerm = 1
                        AccessoNonConsentito = True
                End Select

                ' A client without a photo is refused when photo paths are available and
                ' Impostazioni(68) is set, except on their registration day.
                If Path_FotoOK AndAlso Nullo_Vuoto(Foto) AndAlso Impostazioni(68) AndAlso DataRegistraz <> Today Then
                    AccessoNonConsentito = True
                End If

                If AccessoNonConsentito Then
                    Verifica_Abbonamenti_Terminali = 0
                Else
                    Verifica_Abbonamenti_Terminali = 1
                End If

                ' When NoVerifica_Irregolari is -1, the result above is replaced by the
                ' out-of-hours test alone, unless Controlli_Cliente is 3. Example: an irregular
                ' client within hours gets 1, and a regular one out of hours with
                ' BloccaEntrate_Val(10) set gets 0.
                If NoVerifica_Irregolari = -1 AndAlso Controlli_Cliente <> 3 Then
                    If ClienteFuoriOrario Then
                        Verifica_Abbonamenti_Terminali = 0
                    Else
                        Verifica_Abbonamenti_Terminali = 1
                    End If
                End If

            Else

                ' Without Esterna, -1 and 0 admit with no checks, and 1 runs the overdue check.
                ' Any other value leaves the result unassigned, so Nothing is returned.
                Select Case NoVerifica_Irregolari
                    Case -1
                        Verifica_Abbonamenti_Terminali = 1
                    Case 0
                        Verifica_Abbonamenti_Terminali = 1
                    Case 1
                        AccessoNonConsentito = False
                        ' A row counts only once its Data_Scadenza is at least the grace days for
                        ' its Modalita in the past, each taken from its own Impostazioni entry.
                        ' Example: with 10 grace days, a Modalita 5 row due 12 days ago matches
                        ' and one due 5 days ago does not.
                        SQL = "SELECT TOP 1 Modalita  " +
                              "FROM Giornale  " +
                              "WHERE ((Modalita=5 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(25), Today)) & ")" &
                              " OR (Modalita=4 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(69), Today)) & ")" &
                              " OR (Modalita=6 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(26), Today)) & ")" &
                              " OR (Modalita=7 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(27), Today)) & ")" &
                              " OR (Modalita=8 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(28), Today)) & ")" &
                              " OR (Modalita=9 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(29), Today)) & ")" &
                              " OR (Modalita=11 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(31), Today)) & ")" &
                              " OR (Modalita=15 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(38), Today)) & ")" &
                              " OR (Modalita=17 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(111), Today)) & ")" &
                              " OR (Modalita=18 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(112), Today)) & ")" &
                              " OR (Modalita=22 And Data_Scadenza<=" & Data_SqlQ(DateAddBW("d", -Impostazioni(214), Today)) & "))" &
                              " AND Codice_Cliente = " & CChrQ(Codice) & CondCentroGiornale
                        RSc = GetReaderFromSQL(SQL, 30)
                        If RSc.HasRows Then
                            TrovatoIll = 1
                        End If
                        RSc.Close()

                        If TrovatoIll > 0 Then
                            ClienteIllTerm = True
                        End If

                        If ClienteIllTerm Then
                            AccessoNonConsentito = True
                        End If

                        ' The same Controlli_Cliente overrides as in the external path are applied
                        ' to the overdue result.
                        Select Case Controlli_Cliente
                            Case 1
                            Case 2
                                AccessoNonConsentito = False
                            Case 3
                                TrovatoIllTerm = 1
                                AccessoNonConsentito = True
                        End Select

                        If AccessoNonConsentito Then
                            Verifica_Abbonamenti_Terminali = 0
                        Else
                            Verifica_Abbonamenti_Terminali = 1
                        End If
                End Select

            End If

            ' Display runs for every client path, including the non-external ones where no time or
            ' message flags were computed.
            If VisualizzaDati Then
                ' Status codes outside 1 to 5 leave DesStato unset.
                Select Case StatoCliente
                    Case 1
                        DesStato = "ABBONATO"
                    Case 2
                        DesStato = "OCCASIONALE"
                    Case 3
                        DesStato = "EX CLIENTE"
                    Case 4
                        DesStato = "PROSPECT"
                    Case 5
                        DesStato = "IN RINNOVO"
                End Select

                If MessaggioNonBloccante Or MessaggioBloccante Then
                    Ind_Messaggi = 1
                Else
                    Ind_Messaggi = 0
                End If

                ' This also overwrites the class-level ClienteIllTerm with the display-side
                ' TrovatoIllTerm, so code reading it afterwards sees the indicator value rather
                ' than the access value.
                If TrovatoIllTerm > 0 Then
                    ClienteIllTerm = True
                Else
                    ClienteIllTerm = False
                End If

                If ClienteIllTerm Then
                    Ind_Irregolare = 1
                Else
                    Ind_Irregolare = 0
                End If

                If FuoriOrarioTerm Then
                    Ind_FuoriOrario = 1
                Else
                    Ind_FuoriOrario = 0
                End If

                ' The work table is emptied before this client's Giornale rows are copied in, with
                ' Check set to 0.
                SQL = "DELETE FROM wTmp_Presenze_Irregolarita"
                RunCommandFromSQL(SQL, 30)

                ' The filter repeats the one used for EntrateIrr. NumRighe is used as the count of
                ' rows copied, and when it is 0 the tooltip and irregularity text stay empty.
                SQL = "INSERT INTO wTmp_Presenze_Irregolarita_SQL (ID,Codice_Cliente,Modalita,CodiceS,CodiceN,Data_Scadenza,[Check])  " +
                      "SELECT ID,Codice_Cliente,Modalita,Codice1_S,Codice1_N,Data_Scadenza,0  " +
                      "FROM Giornale  " +
                      "WHERE Codice_Cliente=" + CChrQ(Codice) +
                      " AND Modalita Not In (10,12,13)  AND ((Modalita In (2,3,11,14,19,20,21)) OR (Modalita Not In (2,3,11,14,19,20,21) " + CondCentroGiornale + "))"
                NumRighe = RunCommandFromSQL(SQL, 30)

                Messaggio_TooltipTerm = ""
                DesIrregolari = ""

                If NumRighe > 0 Then
                    SQL = "SELECT DISTINCT Modalita  " +
                          "FROM wTmp_Presenze_Irregolarita"
                    RSc = GetReaderFromSQL(SQL, 30)
                    If RSc.HasRows Then
                        Do While RSc.Read()
                            ' Each distinct Modalita adds its DesIrregolarita text as a tooltip
                            ' line, and in lower case after ' - ' in DesIrregolari. Example: codes
                            ' 5 and 7 give two tooltip lines and ' - x - y'. Codes without a Case
                            ' add nothing.
                            Select Case RSc("Modalita")
                                Case 2
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(2) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(2))
                                Case 3
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(3) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(3))
                                Case 4
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(4) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(4))
                                Case 5
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(5) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(5))
                                Case 6
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(6) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(6))
                                Case 7
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(7) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(7))
                                Case 8
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(8) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(8))
                                Case 9
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(9) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(9))
                                Case 11
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(11) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(11))
                                Case 14
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(14) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(14))
                                Case KEEPALIVEPERIOD
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(KEEPALIVEPERIOD) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(KEEPALIVEPERIOD))
                                Case 17
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(17) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(17))
                                Case 18
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(18) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(18))
                                Case 19
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(19) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(19))
                                Case 20
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(20) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(20))
                                Case 21
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(21) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(21))
                                Case 22
                                    Messaggio_TooltipTerm = Messaggio_TooltipTerm & DesIrregolarita(22) & Chr(13) & Chr(10)
                                    DesIrregolari = DesIrregolari + " - " & LCase(DesIrregolarita(22))
                            End Select
                        Loop
                    End If
                    RSc.Close()
                End If

                ' For Controlli_Cliente 3, the refusal shows Note_Accessi, or an empty tooltip, in
                ' place of the irregularity list.
                If AccessoNonConsentito Then
                    If Controlli_Cliente = 3 Then
                        If Not Nullo_Vuoto(Note_Accessi) Then
                            Messaggio_TooltipTerm = Note_Accessi
                        Else
                            Messaggio_TooltipTerm = ""
                        End If
                    End If
                    Esito_Ingresso = "INGRESSO NON CONSENTITO"
                Else
                    Esito_Ingresso = "INGRESSO CONSENTITO"
                End If

                Indirizzo_Terminale = DLookupQ("Descrizione", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(nTerm), Nothing)
                ' Mode 0 is the client display. TermBloccato is always 0 on this path, and
                ' DesIrregolari goes in as the last argument.
                Ritorno = VisualizzaDatiForm(0, Nothing, Codice, Cognome_Cliente, Nome_Cliente, Indirizzo_Cliente, DataOggi, OraOggi, DataUltimaPres, OraUltimaPres, CodAbb, DesAbbonamento, StatoCliente, Foto, Scadenza, DesStato, CodiceIscrizione, Messaggio_TooltipTerm, Codice_Consulente, Ind_Irregolare, Ind_FuoriOrario, TermBloccato, 0, Ind_Messaggi, 0, Indirizzo_Terminale, Esito_Ingresso, nTerm, 0, Monitor_Aggiuntivo, DesIrregolari)
            End If

            ' Only the references are dropped here. Every reader was already closed right after
            ' its loop.
            RSc = Nothing
            RSd = Nothing

        Catch ex As Exception
            ' The error text is appended to sError_Glo and not rethrown, so the caller sees only
            ' the result value assigned before the failure.
            sError_Glo = sError_Glo + GetErrorLog(ex)
        End Try

    End Function

#End Region

End Class
