' Builds an XML sales list for one customer and one centre, covering subscriptions, packages,
' multiple packages, articles and money-card top-ups, with each item's promotional price worked
' out. The method runs in two phases. First it reads each catalogue table and writes one row per
' saleable item into wTmp_Vendite_SQL, tagged with a fresh ID_Sessione. Then it reads those rows
' back, grouped by promotion mode and by web group, and appends them to the XML string. The
' class-level state ID_Sessione, cnGlob, MsgErrore and TuttoOK is set here and read again in the
' Finally block.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports System.ServiceModel.Web
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Net.Imap
Imports MailKit.Security
Imports MimeKit
Imports MimeKit.Text
Imports System.Data.OleDb

Partial Public Class clsWebClass
    ''' <summary>
    ''' Returns the whole reply as one XML string rooted at LISTINO. Cliente restricts the promotion
    ''' lookups and the purchase counts to that customer. IDCentro, when set and not "0", restricts
    ''' the catalogue to items whose Codice_Centro_Web is 0 or equals IDCentro. The result is
    ''' assigned only in the Finally block, so a reply is returned even after an exception, with
    ''' ESITO set to 0.
    ''' </summary>
    Function Carrello_Vendite(ByRef Cliente As String, ByRef IDCentro As String) As String
        Dim strTmp As String
        Dim RsM As SqlClient.SqlDataReader
        Dim RsTmp As SqlClient.SqlDataReader
        Dim RsTmpA As SqlClient.SqlDataReader
        Dim RsTmpB As SqlClient.SqlDataReader
        Dim StrSQL As String
        ' Count of earlier sales or purchases, compared against a promotion quota (Vendite) or
        ' against the item's Totale_Web limit.
        Dim TotV As Object
        Dim Descr As String
        Dim Gruppo1 As Object
        Dim Prezzo As Object
        Dim Foto1 As Object
        Dim Posiz As Object
        ' A 0/1 flag, not SQL text: 1 means the customer has already reached the item's Totale_Web
        ' limit, and the item is then not written to wTmp_Vendite_SQL.
        Dim StrSQLC As Short
        ' Number of uses still left under a mode-1 promotion quota, for example Vendite 10 minus 7
        ' earlier sales gives 3. The value -1 is stored when there is no quota.
        Dim Residuo As Object
        ' Expiry date of the applied mode-1 promotion, as dd/MM/yyyy text. A fixed sentinel date
        ' is stored when the promotion has none.
        Dim DataScad As Object
        ' Promotion mode applied to the current item: 0 for none, 1 for a per-customer promotion
        ' that passed its quota check, 2 for the fallback promotion. It is saved in the Modalita
        ' column and later reused to hold the Modalita being emitted.
        Dim Trovato As Object
        Dim SWeb As Short

        ' Every row this call writes to wTmp_Vendite_SQL carries this value. All later reads and
        ' the final DELETE filter on it, so rows from other calls are never read or removed here.
        ID_Sessione = Genera_Random()
        ' Ready-made WHERE fragment " ID_Sessione=<n>", appended to each query on the temporary
        ' table.
        Dim ID_SessioneW As Object = " ID_Sessione=" & ID_Sessione

        ' The root element is opened before the Try. The Finally block closes it, so the reply is
        ' always well nested.
        strTmp = "<LISTINO>"
        Try

            ' The shared connection is opened only if it is not already open. The Finally block
            ' closes it in every case.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            Dim Baseline = Format(Today, "dd/MM/yyyy")

            Dim CondCancW As String
            CondCancW = Nothing

            ' The error state is reset for each call. The Catch block sets TuttoOK to 0 and fills
            ' MsgErrore, and the Finally block writes both into the reply.
            MsgErrore = Nothing
            TuttoOK = 1

            ' Reads the DB_Unico setting. When it is nonzero, each catalogue query also requires a
            ' non-empty Codice_Centro.
            SWeb = DLookUpQ("DB_Unico", "Impostazioni_Funzionamento", "(1=1)")

            ' The first query is a UNION ALL over subscriptions (Tipo 1), packages (Tipo 3) and
            ' multiple packages (Tipo 4). Each branch renames its code and cost columns to Codice
            ' and Prezzo, so one reader loop can handle all three. Only rows with Attivo and Web
            ' both nonzero are included.
            StrSQL = "SELECT 1 AS Tipo, Anagrafica_Abbonamenti.Codice_Abbonamento AS Codice, Anagrafica_Abbonamenti.Descrizione, Anagrafica_Abbonamenti.Costo_Abbonamento AS Prezzo, Anagrafica_Abbonamenti.Prezzo_Web, Anagrafica_Abbonamenti.Note_Web, Anagrafica_Abbonamenti.Totale_Web, Anagrafica_Abbonamenti.Valido_Da_Web, Anagrafica_Abbonamenti.Valido_A_Web, Anagrafica_Abbonamenti.Foto, Anagrafica_Abbonamenti.SitoWeb, Anagrafica_Abbonamenti.VideoLink "
            StrSQL = StrSQL & " FROM Anagrafica_Abbonamenti "
            StrSQL = StrSQL & " WHERE Anagrafica_Abbonamenti.Attivo<>0 AND Anagrafica_Abbonamenti.Web<>0"
            ' Codice_Centro_Web = 0 makes an item visible to every centre. This filter is skipped
            ' when IDCentro is empty or "0", which lists the whole web catalogue.
            If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                StrSQL = StrSQL & " AND (Anagrafica_Abbonamenti.Codice_Centro_Web=0 OR Anagrafica_Abbonamenti.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
            End If

            If SWeb <> 0 Then
                StrSQL = StrSQL & " AND (Anagrafica_Abbonamenti.Codice_Centro Is Not Null AND Anagrafica_Abbonamenti.Codice_Centro<>'')"
            End If

            ' Package branch. It uses the same column list and the same filters as the
            ' subscription branch, so the UNION columns line up.
            StrSQL = StrSQL & " UNION ALL SELECT 3 AS Tipo, Anagrafica_Pacchetti.Codice_Pacchetto AS Codice, Anagrafica_Pacchetti.Descrizione, Anagrafica_Pacchetti.Costo_Pacchetto AS Prezzo, Anagrafica_Pacchetti.Prezzo_Web, Anagrafica_Pacchetti.Note_Web, Anagrafica_Pacchetti.Totale_Web, Anagrafica_Pacchetti.Valido_Da_Web, Anagrafica_Pacchetti.Valido_A_Web, Anagrafica_Pacchetti.Foto, Anagrafica_Pacchetti.SitoWeb, Anagrafica_Pacchetti.VideoLink "
            StrSQL = StrSQL & " FROM Anagrafica_Pacchetti "
            StrSQL = StrSQL & " WHERE Anagrafica_Pacchetti.Attivo<>0 AND Anagrafica_Pacchetti.Web<>0"
            If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                StrSQL = StrSQL & " AND (Anagrafica_Pacchetti.Codice_Centro_Web=0 OR Anagrafica_Pacchetti.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
            End If

            If SWeb <> 0 Then
                StrSQL = StrSQL & " AND (Anagrafica_Pacchetti.Codice_Centro Is Not Null AND Anagrafica_Pacchetti.Codice_Centro<>'')"
            End If

            ' Multiple-package branch. It uses the same column list and filters as the two
            ' branches above.
            StrSQL = StrSQL & " UNION ALL SELECT 4 AS Tipo, Anagrafica_Pacchetti_Multipli.Codice_PacchettoM AS Codice, Anagrafica_Pacchetti_Multipli.Descrizione, Anagrafica_Pacchetti_Multipli.Costo_PacchettoM AS Prezzo, Anagrafica_Pacchetti_Multipli.Prezzo_Web, Anagrafica_Pacchetti_Multipli.Note_Web, Anagrafica_Pacchetti_Multipli.Totale_Web, Anagrafica_Pacchetti_Multipli.Valido_Da_Web, Anagrafica_Pacchetti_Multipli.Valido_A_Web, Anagrafica_Pacchetti_Multipli.Foto, Anagrafica_Pacchetti_Multipli.SitoWeb, Anagrafica_Pacchetti_Multipli.VideoLink "
            StrSQL = StrSQL & " FROM Anagrafica_Pacchetti_Multipli "
            StrSQL = StrSQL & " WHERE Anagrafica_Pacchetti_Multipli.Attivo<>0 AND Anagrafica_Pacchetti_Multipli.Web<>0"
            If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                StrSQL = StrSQL & " AND (Anagrafica_Pacchetti_Multipli.Codice_Centro_Web=0 OR Anagrafica_Pacchetti_Multipli.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
            End If

            If SWeb <> 0 Then
                StrSQL = StrSQL & " AND (Anagrafica_Pacchetti_Multipli.Codice_Centro Is Not Null AND Anagrafica_Pacchetti_Multipli.Codice_Centro<>'')"
            End If

            ' The ORDER BY sorts the combined UNION result by Descrizione, not each branch on its
            ' own.
            StrSQL = StrSQL & " ORDER BY Descrizione"
            RsM = GetReaderFromSQL(StrSQL, Nothing, 30)

            If RsM.HasRows Then
                Do While RsM.Read()

                    ' These per-item values are reset so nothing carries over from the previous
                    ' catalogue row. Prezzo starts at 0 and is always replaced by one of the
                    ' pricing branches below.
                    Trovato = 0
                    Prezzo = 0
                    Residuo = Nothing
                    DataScad = Nothing

                    ' Subscriptions count earlier sales in Gestione_Iscrizioni by Data_Reg.
                    ' Packages and multiple packages count in Gestione_Aggiunte by Data_Acquisto.
                    Select Case RsM!Tipo
                        Case 1
                            ' Looks for a mode-1 promotion for this customer and this code in
                            ' wTmp_PromoWeb_SQL. The method only reads that table. TOP 1 means the
                            ' loop body runs at most once.
                            StrSQL = "SELECT TOP 1 Modalita, Tipo_Promo, Codice_Promo, Tipologia, Codice, Importo, Sconto, Importo_Sconto, Inizio, Scadenza, Vendite, Gruppo "
                            StrSQL = StrSQL & " FROM wTmp_PromoWeb_SQL "
                            StrSQL = StrSQL & " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente)
                            StrSQL = StrSQL & " AND Codice=" & CChrQ(RsM!Codice)
                            RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                            If RsTmpA.HasRows Then
                                Do While RsTmpA.Read()

                                    Trovato = 1

                                    ' Only mode-1 promotions set an expiry. Mode-2 and
                                    ' no-promotion items keep DataScad empty, and it becomes the
                                    ' sentinel date before the INSERT.
                                    If Not Nullo_Vuoto(RsTmpA!Scadenza) Then
                                        DataScad = Format(RsTmpA!Scadenza, "dd/MM/yyyy")
                                    End If

                                    ' A positive Vendite is a cap on qualifying sales. A zero or
                                    ' negative Vendite skips the quota check and applies the
                                    ' promotion with no Residuo.
                                    If RsTmpA!Vendite > 0 Then
                                        ' Tipo_Promo picks which earlier sales count against the
                                        ' quota. Case 0 counts web bookings since Inizio. Case 2
                                        ' counts sales tagged with this Codice_Promo since Inizio.
                                        ' Case 3 counts web bookings tagged with this Codice_Promo
                                        ' since Inizio.
                                        Select Case RsTmpA!Tipo_Promo
                                            Case 0 'Dal Prossimo Acquisto
                                                CondCancW = "Web_Pren<>0 AND Data_Reg >= " & Data_SqlQ(RsTmpA!Inizio)
                                            Case 2 'Vendite da Inizio Promo
                                                CondCancW = "Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Reg >= " & Data_SqlQ(RsTmpA!Inizio)
                                            Case 3 'Vendite Spontanee da Inizio Promo
                                                CondCancW = "Web_Pren<>0 AND Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Reg >= " & Data_SqlQ(RsTmpA!Inizio)
                                        End Select

                                        ' When the promotion has an expiry, sales registered after
                                        ' Scadenza do not count.
                                        If Not Nullo_Vuoto(RsTmpA!Scadenza) Then
                                            CondCancW = CondCancW & " AND Data_Reg <= " & Data_SqlQ(RsTmpA!Scadenza)
                                        End If

                                        ' With a Gruppo, the quota is shared by every code in the
                                        ' customer's mode-1 promotions of that group. For example,
                                        ' if the group holds codes A and B, Vendite is 5, and
                                        ' there were 3 sales of A and 1 of B, then TotV is 4 and
                                        ' Residuo is 1. Without a Gruppo, only this code counts.
                                        If Not Nullo_Vuoto(RsTmpA!Gruppo) Then
                                            CondCancW = CondCancW & " AND Codice_Abbonamento In " & " (SELECT Codice FROM wTmp_PromoWeb_SQL " & " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(RsTmpA!Gruppo) & ")"
                                        Else
                                            CondCancW = CondCancW & " AND Codice_Abbonamento=" & CChrQ(RsTmpA!Codice)
                                        End If

                                        ' TotV starts at 0 so that an empty result leaves the
                                        ' count at zero. Only the first row of the COUNT result is
                                        ' read.
                                        TotV = 0
                                        StrSQL = "SELECT COUNT(Codice_Iscrizione) AS TotV "
                                        StrSQL = StrSQL & " FROM Gestione_Iscrizioni "
                                        StrSQL = StrSQL & " WHERE " & CondCancW
                                        RsTmp = GetReaderFromSQL(StrSQL, Nothing, 30)
                                        If RsTmp.HasRows Then
                                            Do While RsTmp.Read()
                                                TotV = RsTmp!TotV
                                                Exit Do
                                            Loop
                                        End If
                                        RsTmp.Close()

                                        ' Once the quota is used up, the mode-1 promotion is
                                        ' dropped (Trovato back to 0) and the mode-2 lookup below
                                        ' runs. For example, Vendite 10 with TotV 10 drops it,
                                        ' while TotV 7 keeps it with Residuo 3.
                                        If TotV >= RsTmpA!Vendite Then
                                            Trovato = 0
                                        Else
                                            Residuo = RsTmpA!Vendite - TotV
                                        End If
                                    End If

                                    ' A zero Importo_Sconto applies Sconto as a percentage;
                                    ' otherwise Importo_Sconto is a fixed amount taken off. For
                                    ' example, Prezzo 50 with Sconto 20 gives 50 - (50/100 * 20) =
                                    ' 40, and Importo_Sconto 5 gives 45. Either result then passes
                                    ' through Conversione_Euro_Dett.
                                    If Trovato = 1 Then
                                        If RsTmpA!Importo_Sconto = 0 Then
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - ((RsM!Prezzo / 100) * RsTmpA!Sconto))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - RsTmpA!Importo_Sconto)
                                        End If
                                    End If
                                Loop
                            End If
                            RsTmpA.Close()
                            ' Reached when there was no mode-1 promotion or its quota was used up.
                            ' A mode-2 promotion uses the same discount formula with no quota and
                            ' no expiry. Without one, the list price is used.
                            If Trovato = 0 Then
                                StrSQL = "SELECT TOP 1 Modalita, Tipo_Promo, Codice_Promo, Tipologia, Codice, Importo, Sconto, Importo_Sconto, Inizio, Scadenza, Vendite, Gruppo "
                                StrSQL = StrSQL & " FROM wTmp_PromoWeb_SQL "
                                StrSQL = StrSQL & " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente)
                                StrSQL = StrSQL & " AND Codice=" & CChrQ(RsM!Codice)
                                RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                                If RsTmpA.HasRows Then
                                    Do While RsTmpA.Read()
                                        Trovato = 2

                                        If RsTmpA!Importo_Sconto = 0 Then
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - ((RsM!Prezzo / 100) * RsTmpA!Sconto))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - RsTmpA!Importo_Sconto)
                                        End If
                                        Exit Do
                                    Loop
                                Else
                                    ' No promotion at all: the item is offered at its catalogue
                                    ' price and Trovato stays 0.
                                    Prezzo = RsM!Prezzo
                                End If
                                RsTmpA.Close()
                            End If

                            ' Totale_Web is a per-customer cap on web bookings of this
                            ' subscription. A cap of 0 or less means no limit. The count comes
                            ' from Gestione_Iscrizioni rows with Web_Pren set.
                            StrSQLC = 0
                            If RsM!Totale_Web > 0 Then
                                TotV = DCountQ("Codice_Iscrizione", "Gestione_Iscrizioni", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Abbonamento=" & CChrQ(RsM!Codice) & " And Web_Pren<>0", 0)
                                If TotV >= RsM!Totale_Web Then
                                    StrSQLC = 1
                                End If
                            End If

                        ' Packages and multiple packages share this branch. Only the column that
                        ' holds the code in Gestione_Aggiunte differs: Codice_Pacchetto or
                        ' Codice_PacchettoM.
                        Case 3, 4
                            StrSQL = "SELECT TOP 1 Modalita, Tipo_Promo, Codice_Promo, Tipologia, Codice, Importo, Sconto, Importo_Sconto, Inizio, Scadenza, Vendite, Gruppo "
                            StrSQL = StrSQL & " FROM wTmp_PromoWeb_SQL "
                            StrSQL = StrSQL & " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente)
                            StrSQL = StrSQL & " AND Codice=" & CChrQ(RsM!Codice)
                            RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                            If RsTmpA.HasRows Then
                                Do While RsTmpA.Read()

                                    Trovato = 1

                                    If Not Nullo_Vuoto(RsTmpA!Scadenza) Then
                                        DataScad = Format(RsTmpA!Scadenza, "dd/MM/yyyy")
                                    End If

                                    ' TotV is set to zero once here because the two counts below
                                    ' are added together.
                                    If RsTmpA!Vendite > 0 Then
                                        TotV = 0
                                        Select Case RsTmpA!Tipo_Promo
                                            Case 0 'Dal Prossimo Acquisto
                                                CondCancW = "Web_Pren<>0 AND Data_Acquisto >= " & Data_SqlQ(RsTmpA!Inizio)
                                            Case 2 'Vendite da Inizio Promo
                                                CondCancW = "Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Acquisto >= " & Data_SqlQ(RsTmpA!Inizio)
                                            Case 3 'Vendite Spontanee da Inizio Promo
                                                CondCancW = "Web_Pren<>0 AND Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Acquisto >= " & Data_SqlQ(RsTmpA!Inizio)
                                        End Select

                                        If Not Nullo_Vuoto(RsTmpA!Scadenza) Then
                                            CondCancW = CondCancW & " AND Data_Acquisto <= " & Data_SqlQ(RsTmpA!Scadenza)
                                        End If

                                        If Not Nullo_Vuoto(RsTmpA!Gruppo) Then
                                            CondCancW = CondCancW & " AND Codice_Pacchetto In " & " (SELECT Codice FROM wTmp_PromoWeb_SQL " & " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(RsTmpA!Gruppo) & ")"
                                        Else
                                            CondCancW = CondCancW & " AND Codice_Pacchetto=" & CChrQ(RsTmpA!Codice)
                                        End If

                                        ' First count: distinct ID_Pacchetto values in
                                        ' Gestione_Aggiunte that match the promotion filter on
                                        ' Codice_Pacchetto.
                                        StrSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV "
                                        StrSQL = StrSQL & " FROM Gestione_Aggiunte "
                                        StrSQL = StrSQL & " WHERE " & CondCancW
                                        RsTmp = GetReaderFromSQL(StrSQL, Nothing, 30)
                                        If RsTmp.HasRows Then
                                            Do While RsTmp.Read()
                                                TotV = TotV + RsTmp!TotV
                                                Exit Do
                                            Loop
                                        End If
                                        RsTmp.Close()

                                        ' The filter is rebuilt from the same promotion row so it
                                        ' matches on Codice_PacchettoM instead. This lets a code
                                        ' be counted whether it was sold as a package or as a
                                        ' multiple package.
                                        Select Case RsTmpA!Tipo_Promo
                                            Case 0 'Dal Prossimo Acquisto
                                                CondCancW = "Web_Pren<>0 AND Data_Acquisto >= " & Data_SqlQ(RsTmpA!Inizio)
                                            Case 2 'Vendite da Inizio Promo
                                                CondCancW = "Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Acquisto >= " & Data_SqlQ(RsTmpA!Inizio)
                                            Case 3 'Vendite Spontanee da Inizio Promo
                                                CondCancW = "Web_Pren<>0 AND Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Acquisto >= " & Data_SqlQ(RsTmpA!Inizio)
                                        End Select

                                        If Not Nullo_Vuoto(RsTmpA!Scadenza) Then
                                            CondCancW = CondCancW & " AND Data_Acquisto <= " & Data_SqlQ(RsTmpA!Scadenza)
                                        End If

                                        If Not Nullo_Vuoto(RsTmpA!Gruppo) Then
                                            CondCancW = CondCancW & " AND Codice_PacchettoM In " & " (SELECT Codice FROM wTmp_PromoWeb_SQL " & " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(RsTmpA!Gruppo) & ")"
                                        Else
                                            CondCancW = CondCancW & " AND Codice_PacchettoM=" & CChrQ(RsTmpA!Codice)
                                        End If

                                        ' Second count, added to the first. For example, 2 package
                                        ' sales and 1 multiple-package sale give TotV 3 against
                                        ' the Vendite quota.
                                        StrSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV "
                                        StrSQL = StrSQL & " FROM Gestione_Aggiunte "
                                        StrSQL = StrSQL & " WHERE " & CondCancW
                                        RsTmp = GetReaderFromSQL(StrSQL, Nothing, 30)
                                        If RsTmp.HasRows Then
                                            Do While RsTmp.Read()
                                                TotV = TotV + RsTmp!TotV
                                                Exit Do
                                            Loop
                                        End If
                                        RsTmp.Close()

                                        ' Same quota rule as for subscriptions, applied to the
                                        ' combined count from both columns.
                                        If TotV >= RsTmpA!Vendite Then
                                            Trovato = 0
                                        Else
                                            Residuo = RsTmpA!Vendite - TotV
                                        End If
                                    End If

                                    If Trovato = 1 Then
                                        If RsTmpA!Importo_Sconto = 0 Then
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - ((RsM!Prezzo / 100) * RsTmpA!Sconto))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - RsTmpA!Importo_Sconto)
                                        End If
                                    End If
                                    ' Leaves after the first mode-1 promotion row, which the TOP 1
                                    ' in the query already guarantees.
                                    Exit Do
                                Loop
                            End If
                            RsTmpA.Close()

                            ' This query has no TOP 1. The Exit Do below keeps only the first
                            ' mode-2 row returned.
                            If Trovato = 0 Then
                                StrSQL = "SELECT Modalita, Tipo_Promo, Codice_Promo, Tipologia, Codice, Importo, Sconto, Importo_Sconto, Inizio, Scadenza, Vendite, Gruppo "
                                StrSQL = StrSQL & " FROM wTmp_PromoWeb_SQL "
                                StrSQL = StrSQL & " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente)
                                StrSQL = StrSQL & " AND Codice=" & CChrQ(RsM!Codice)
                                RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                                If RsTmpA.HasRows Then
                                    Do While RsTmpA.Read()
                                        Trovato = 2

                                        If RsTmpA!Importo_Sconto = 0 Then
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - ((RsM!Prezzo / 100) * RsTmpA!Sconto))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(RsM!Prezzo - RsTmpA!Importo_Sconto)
                                        End If
                                        Exit Do
                                    Loop
                                Else
                                    Prezzo = RsM!Prezzo
                                End If
                                RsTmpA.Close()
                            End If

                            StrSQLC = 0
                            ' The purchase cap is checked against the column that matches the item
                            ' type: Codice_Pacchetto for Tipo 3 and Codice_PacchettoM for Tipo 4.
                            If RsM!Totale_Web > 0 Then
                                If RsM!Tipo = 3 Then
                                    TotV = DCountQ("ID_Pacchetto", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Pacchetto=" & CChrQ(RsM!Codice) & " And Web_Pren<>0", 1)
                                Else
                                    TotV = DCountQ("ID_Pacchetto", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_PacchettoM=" & CChrQ(RsM!Codice) & " And Web_Pren<>0", 1)
                                End If
                                If TotV >= RsM!Totale_Web Then
                                    StrSQLC = 1
                                End If
                            End If
                    End Select

                    ' Items the customer has already bought up to Totale_Web are left out of the
                    ' list entirely.
                    If StrSQLC = 0 Then
                        ' The web group becomes Descrizione2 and is used to group the XML output.
                        ' Only the first matching group is used when a code belongs to several.
                        StrSQL = "SELECT Tabella_Gruppi_Web.Gruppo "
                        StrSQL = StrSQL & " FROM Tabella_Gruppi_Web INNER JOIN Gruppi_Dettaglio_Web ON Tabella_Gruppi_Web.Cd_Gruppo=Gruppi_Dettaglio_Web.Cd_Gruppo "
                        StrSQL = StrSQL & " WHERE Gruppi_Dettaglio_Web.Codice=" & CChrQ(RsM!Codice)
                        RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                        If RsTmpA.HasRows Then
                            Do While RsTmpA.Read()
                                Gruppo1 = RsTmpA!Gruppo
                                Exit Do
                            Loop
                        Else
                            ' Codes with no web group are listed under the literal group GENERICO.
                            Gruppo1 = "GENERICO"
                        End If
                        RsTmpA.Close()

                        ' Empty values become sentinels so the INSERT always has a number and a
                        ' date. The output phase turns -1 and the sentinel date back into empty
                        ' values.
                        If Nullo_Vuoto(Residuo) Then Residuo = -1
                        If Nullo_Vuoto(DataScad) Then DataScad = CDate("01/01/1900")

                        ' Column mapping used by the output phase: DataRif holds the expiry, Tipo
                        ' holds Residuo, Incassato holds the final price, Incassato1 holds the
                        ' list price, Modalita holds Trovato, Descrizione2 holds the web group,
                        ' and Descrizione3 holds Note_Web. Catalogue codes go into
                        ' Codice_Struttura.
                        StrSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia, Codice_Struttura, DataRif, Tipo, Incassato, Incassato1, Modalita, Descrizione, Descrizione2, Descrizione3, ID_Sessione) " & " VALUES (" & RsM!Tipo & ", " & CChrQ(RsM!Codice) & ", " & Data_SqlQ(DataScad) & ", " & Num_SqlQ(Residuo) & ", " & Num_SqlQ(Prezzo) & ", " & Num_SqlQ(RsM!Prezzo) & ", " & Num_SqlQ(Trovato) & ", " & CChrQ(RsM!Descrizione) & ", " & CChrQ(Gruppo1) & ", " & CChrQ(RsM!Note_Web) & ", " & ID_Sessione & ")"

                        RunCommandFromSQL(StrSQL, Nothing, 30)
                    End If
                Loop
            End If
            RsM.Close()

            ' When any warehouse is defined, an article is listed only if it has a
            ' Magazzini_Articoli row for its Cd_Magazzino_Web, and Cd_Magazzino_Web must be
            ' nonzero. Otherwise all active web articles qualify.
            If DCountQ("*", "Tabella_Magazzini", "(1=1)", 0) > 0 Then
                StrSQL = "SELECT 2 AS Tipo, Anagrafica_Articoli.Codice_Articolo AS Codice, Anagrafica_Articoli.Descrizione, Anagrafica_Articoli.Prezzo_Unitario AS Prezzo, Anagrafica_Articoli.Prezzo_Web, Anagrafica_Articoli.Note_Web, Anagrafica_Articoli.Totale_Web, Anagrafica_Articoli.Valido_Da_Web, Anagrafica_Articoli.Valido_A_Web, Anagrafica_Articoli.Foto, Anagrafica_Articoli.SitoWeb, Anagrafica_Articoli.VideoLink "
                ' The join is on both the article code and the warehouse chosen for web sales, so
                ' stock rows from other warehouses do not qualify the article.
                StrSQL = StrSQL & " FROM Anagrafica_Articoli INNER JOIN Magazzini_Articoli ON Anagrafica_Articoli.Codice_Articolo=Magazzini_Articoli.Codice_Articolo AND Anagrafica_Articoli.Cd_Magazzino_Web=Magazzini_Articoli.Cd_Magazzino "
                StrSQL = StrSQL & " WHERE Anagrafica_Articoli.Attivo<>0 AND Anagrafica_Articoli.Web<>0 AND Anagrafica_Articoli.Cd_Magazzino_Web<>0"
                If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                    StrSQL = StrSQL & " AND (Anagrafica_Articoli.Codice_Centro_Web=0 OR Anagrafica_Articoli.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                End If

                If SWeb <> 0 Then
                    StrSQL = StrSQL & " AND (Anagrafica_Articoli.Codice_Centro Is Not Null AND Anagrafica_Articoli.Codice_Centro<>'')"
                End If

                StrSQL = StrSQL & " ORDER BY Anagrafica_Articoli.Descrizione"
            Else
                StrSQL = "SELECT 2 AS Tipo, Anagrafica_Articoli.Codice_Articolo AS Codice, Anagrafica_Articoli.Descrizione, Anagrafica_Articoli.Prezzo_Unitario AS Prezzo, Anagrafica_Articoli.Prezzo_Web, Anagrafica_Articoli.Note_Web, Anagrafica_Articoli.Totale_Web, Anagrafica_Articoli.Valido_Da_Web, Anagrafica_Articoli.Valido_A_Web, Anagrafica_Articoli.Foto, Anagrafica_Articoli.SitoWeb, Anagrafica_Articoli.VideoLink "
                StrSQL = StrSQL & " FROM Anagrafica_Articoli "
                StrSQL = StrSQL & " WHERE Anagrafica_Articoli.Attivo<>0 AND Anagrafica_Articoli.Web<>0"
                If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                    StrSQL = StrSQL & " AND (Anagrafica_Articoli.Codice_Centro_Web=0 OR Anagrafica_Articoli.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                End If

                If SWeb <> 0 Then
                    StrSQL = StrSQL & " AND (Anagrafica_Articoli.Codice_Centro Is Not Null AND Anagrafica_Articoli.Codice_Centro<>'')"
                End If

                StrSQL = StrSQL & " ORDER BY Anagrafica_Articoli.Descrizione"

            End If
            ' Articles use Tipo 2 and go through the same promotion rules as above. They are
            ' written to the same temporary table under the same session.
            RsM = GetReaderFromSQL(StrSQL, Nothing, 30)

            If RsM.HasRows Then
                Do While RsM.Read()

                    Trovato = 0
                    Residuo = Nothing
                    DataScad = Nothing

                    ' This query has no TOP 1. The Exit Do at the end of the loop limits the work
                    ' to the first mode-1 promotion row.
                    StrSQL = "SELECT Modalita, Tipo_Promo, Codice_Promo, Tipologia, Codice, Importo, Sconto, Importo_Sconto, Inizio, Scadenza, Vendite, Gruppo "
                    StrSQL = StrSQL & " FROM wTmp_PromoWeb_SQL "
                    StrSQL = StrSQL & " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente)
                    StrSQL = StrSQL & " AND Codice=" & CChrQ(RsM!Codice)
                    RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                    If RsTmpA.HasRows Then
                        Do While RsTmpA.Read()

                            Trovato = 1

                            If Not Nullo_Vuoto(RsTmpA!Scadenza) Then
                                DataScad = Format(RsTmpA!Scadenza, "dd/MM/yyyy")
                            End If

                            ' Same Tipo_Promo, Scadenza and Gruppo rules as for subscriptions, but
                            ' matched on Codice_Articolo in Gestione_Bar and dated by Data_Reg.
                            If RsTmpA!Vendite > 0 Then
                                Select Case RsTmpA!Tipo_Promo
                                    Case 0 'Dal Prossimo Acquisto
                                        CondCancW = "Web_Pren<>0 AND Data_Reg >= " & Data_SqlQ(RsTmpA!Inizio)
                                    Case 2 'Vendite da Inizio Promo
                                        CondCancW = "Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Reg >= " & Data_SqlQ(RsTmpA!Inizio)
                                    Case 3 'Vendite Spontanee da Inizio Promo
                                        CondCancW = "Web_Pren<>0 AND Codice_Promo=" & CChrQ(RsTmpA!Codice_Promo) & " AND Data_Reg >= " & Data_SqlQ(RsTmpA!Inizio)
                                End Select

                                If Not Nullo_Vuoto(RsTmpA!Scadenza) Then
                                    CondCancW = CondCancW & " AND Data_Reg <= " & Data_SqlQ(RsTmpA!Scadenza)
                                End If

                                If Not Nullo_Vuoto(RsTmpA!Gruppo) Then
                                    CondCancW = CondCancW & " AND Codice_Articolo In " & " (SELECT Codice FROM wTmp_PromoWeb_SQL " & " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(RsTmpA!Gruppo) & ")"
                                Else
                                    CondCancW = CondCancW & " AND Codice_Articolo=" & CChrQ(RsTmpA!Codice)
                                End If

                                TotV = 0
                                ' The promotion quota counts Gestione_Bar rows, not quantities. A
                                ' single row with Qta 3 counts as 1 sale here.
                                StrSQL = "SELECT COUNT(Codice_Articolo) AS TotV "
                                StrSQL = StrSQL & " FROM Gestione_Bar "
                                StrSQL = StrSQL & " WHERE " & CondCancW
                                RsTmp = GetReaderFromSQL(StrSQL, Nothing, 30)
                                If RsTmp.HasRows Then
                                    Do While RsTmp.Read()
                                        TotV = RsTmp!TotV
                                        Exit Do
                                    Loop
                                End If
                                RsTmp.Close()

                                ' Quota used up: the promotion is dropped and the mode-2 fallback
                                ' below is tried.
                                If TotV >= RsTmpA!Vendite Then
                                    Trovato = 0
                                Else
                                    Residuo = RsTmpA!Vendite - TotV
                                End If
                            End If

                            If Trovato = 1 Then
                                If RsTmpA!Importo_Sconto = 0 Then
                                    Prezzo = Conversione_Euro_Dett(RsM!Prezzo - ((RsM!Prezzo / 100) * RsTmpA!Sconto))
                                Else
                                    Prezzo = Conversione_Euro_Dett(RsM!Prezzo - RsTmpA!Importo_Sconto)
                                End If
                            End If
                            Exit Do
                        Loop
                    End If
                    RsTmpA.Close()

                    ' Mode-2 fallback for articles, with the same discount formula. Without a
                    ' mode-2 promotion the list price is used.
                    If Trovato = 0 Then
                        StrSQL = "SELECT Modalita, Tipo_Promo, Codice_Promo, Tipologia, Codice, Importo, Sconto, Importo_Sconto, Inizio, Scadenza, Vendite, Gruppo "
                        StrSQL = StrSQL & " FROM wTmp_PromoWeb_SQL "
                        StrSQL = StrSQL & " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente)
                        StrSQL = StrSQL & " AND Codice=" & CChrQ(RsM!Codice)
                        RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                        If RsTmpA.HasRows Then
                            Do While RsTmpA.Read()
                                Trovato = 2

                                If RsTmpA!Importo_Sconto = 0 Then
                                    Prezzo = Conversione_Euro_Dett(RsM!Prezzo - ((RsM!Prezzo / 100) * RsTmpA!Sconto))
                                Else
                                    Prezzo = Conversione_Euro_Dett(RsM!Prezzo - RsTmpA!Importo_Sconto)
                                End If
                                Exit Do
                            Loop
                        Else
                            Prezzo = RsM!Prezzo
                        End If
                        RsTmpA.Close()
                    End If

                    StrSQLC = 0
                    ' The Totale_Web cap for articles sums Qta over the customer's web bookings.
                    ' For example, two bookings of Qta 2 reach a cap of 4.
                    If RsM!Totale_Web > 0 Then
                        TotV = DSumQ("Qta", "Gestione_Bar", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Articolo=" & CChrQ(RsM!Codice) & " And Web_Pren<>0")
                        If TotV >= RsM!Totale_Web Then
                            StrSQLC = 1
                        End If
                    End If

                    ' Article rows get the same web-group lookup, sentinel handling and INSERT
                    ' column mapping as the first loop.
                    If StrSQLC = 0 Then
                        StrSQL = "SELECT Tabella_Gruppi_Web.Gruppo "
                        StrSQL = StrSQL & " FROM Tabella_Gruppi_Web INNER JOIN Gruppi_Dettaglio_Web ON Tabella_Gruppi_Web.Cd_Gruppo=Gruppi_Dettaglio_Web.Cd_Gruppo "
                        StrSQL = StrSQL & " WHERE Gruppi_Dettaglio_Web.Codice=" & CChrQ(RsM!Codice)
                        RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                        If RsTmpA.HasRows Then
                            Do While RsTmpA.Read()
                                Gruppo1 = RsTmpA!Gruppo
                                Exit Do
                            Loop
                        Else
                            Gruppo1 = "GENERICO"
                        End If
                        RsTmpA.Close()

                        If Nullo_Vuoto(Residuo) Then Residuo = -1
                        If Nullo_Vuoto(DataScad) Then DataScad = CDate("01/01/1900")

                        StrSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia, Codice_Struttura, DataRif, Tipo, Incassato, Incassato1, Modalita, Descrizione, Descrizione2, Descrizione3, ID_Sessione) " & " VALUES (" & RsM!Tipo & ", " & CChrQ(RsM!Codice) & ", " & Data_SqlQ(DataScad) & ", " & Num_SqlQ(Residuo) & ", " & Num_SqlQ(Prezzo) & ", " & Num_SqlQ(RsM!Prezzo) & ", " & Num_SqlQ(Trovato) & ", " & CChrQ(RsM!Descrizione) & ", " & CChrQ(Gruppo1) & ", " & CChrQ(RsM!Note_Web) & ", " & ID_Sessione & ")"

                        RunCommandFromSQL(StrSQL, Nothing, 30)
                    End If
                Loop
            End If
            RsM.Close()

            ' Money cards use Tipo 9. Only cards with Attivo, Web_List and Vendita all set, and
            ' with at least one positive amount among T1 to T5, are selected. The IDCentro and
            ' SWeb filters are the same as for the other catalogues.
            StrSQL = "SELECT 9 AS Tipo, Tabella_MoneyCard.ID_TipoMC AS Codice, Tabella_MoneyCard.Descrizi AS Descrizione, Notes, T1, T2, T3, T4, T5 "
            StrSQL = StrSQL & " FROM Tabella_MoneyCard "
            StrSQL = StrSQL & " WHERE Tabella_MoneyCard.Attivo<>0 AND Tabella_MoneyCard.Web_List<>0 AND Tabella_MoneyCard.Vendita<>0 AND (Tabella_MoneyCard.T1>0 OR Tabella_MoneyCard.T2>0 OR Tabella_MoneyCard.T3>0 OR Tabella_MoneyCard.T4>0 OR Tabella_MoneyCard.T5>0)"
            If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                StrSQL = StrSQL & " AND (Tabella_MoneyCard.Codice_Centro_Web=0 OR Tabella_MoneyCard.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
            End If

            If SWeb <> 0 Then
                StrSQL = StrSQL & " AND (Tabella_MoneyCard.Codice_Centro Is Not Null AND Tabella_MoneyCard.Codice_Centro<>'')"
            End If

            StrSQL = StrSQL & " ORDER BY Tabella_MoneyCard.Descrizi"
            RsM = GetReaderFromSQL(StrSQL, Nothing, 30)
            If RsM.HasRows Then
                Do While RsM.Read()

                    ' Money-card top-ups never look up promotions, so they are always stored with
                    ' Modalita 0.
                    Trovato = 0
                    Residuo = -1    '708 "MONEYCARD" ignora i servizi/abbonamenti a residuo
                    DataScad = CDate("01/01/1900")
                    ' The card's own description is used as the group, so each card type forms its
                    ' own GRUPPO in the output.
                    Gruppo1 = RsM!Descrizione
                    Descr = Nothing

                    ' One row is written per positive amount. For example, T1 = 10, T2 = 0 and T3
                    ' = 25 give two rows, "Ricarica € 10.00" and "Ricarica € 25.00", in the
                    ' #,##0.00 format of the current culture.
                    For i As Integer = 1 To 5
                        If RsM("T" & i) > 0 Then
                            Descr = "Ricarica € " & Format(RsM("T" & i), "#,##0.00")
                            ' The numeric card type goes into the Codice column, not
                            ' Codice_Struttura. The output phase joins on Codice to reach
                            ' Tabella_MoneyCard. The top-up amount is stored as both the final
                            ' price and the list price.
                            StrSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia, Codice, DataRif, Tipo, Incassato, Incassato1, Modalita, Descrizione, Descrizione2, Descrizione3, ID_Sessione) " & " VALUES (" & RsM!Tipo & ", " & Num_SqlQ(RsM!Codice) & ", " & Data_SqlQ(DataScad) & ", " & Num_SqlQ(Residuo) & ", " & Num_SqlQ(RsM("T" & i)) & ", " & Num_SqlQ(RsM("T" & i)) & ", " & Num_SqlQ(Trovato) & ", " & CChrQ(Descr) & ", " & CChrQ(Gruppo1) & ", " & CChrQ(RsM!Notes) & ", " & ID_Sessione & ")"

                            RunCommandFromSQL(StrSQL, Nothing, 30)
                        End If
                    Next
                Loop
            End If
            RsM.Close()

            'ABBONAMENTI---------------------------------------------
            strTmp = strTmp & "<ABBONAMENTI>"
            ' Output phase for subscriptions and packages, Tipologia 1, 3 and 4. The XML nests
            ' PROMO by Modalita, highest first (2, then 1, then 0), then GRUPPO by Descrizione2,
            ' then one element per item.
            StrSQL = "SELECT DISTINCT Modalita " & " FROM wTmp_Vendite_SQL " & " WHERE Tipologia In (1,3,4) AND " & ID_SessioneW & " ORDER BY Modalita DESC"
            RsM = GetReaderFromSQL(StrSQL, Nothing, 30)
            If RsM.HasRows Then
                Do While RsM.Read()
                    ' Trovato is reused here to hold the Modalita currently being emitted, which
                    ' filters the inner queries.
                    Trovato = RsM!Modalita

                    strTmp = strTmp & "<PROMO>"
                    strTmp = strTmp & "<DESPROMO>" & BW_CStr(RsM!Modalita) & "</DESPROMO>"

                    ' Web groups within this promotion mode, in alphabetical order.
                    StrSQL = "SELECT DISTINCT Descrizione2 " & " FROM wTmp_Vendite_SQL " & " WHERE Tipologia In (1,3,4) And Modalita=" & Num_SqlQ(Trovato) & " And " & ID_SessioneW & " ORDER BY Descrizione2"
                    RsTmp = GetReaderFromSQL(StrSQL, Nothing, 30)
                    If RsTmp.HasRows Then
                        Do While RsTmp.Read()
                            Gruppo1 = RsTmp!Descrizione2
                            strTmp = strTmp & "<GRUPPO>"
                            strTmp = strTmp & "<DESGRUPPO><![CDATA[" & StringaZeroSeNullo(RsTmp!Descrizione2) & "]]></DESGRUPPO>"

                            StrSQL = "Select Tipologia, Codice_Struttura, DataRif, Tipo, Incassato, Incassato1, Modalita, Descrizione, Descrizione2, Descrizione3 "
                            StrSQL = StrSQL & " FROM wTmp_Vendite_SQL "
                            ' Rows of this mode and group, sorted by Descrizione. The Modalita and
                            ' Descrizione2 sort keys are constant within this filter.
                            StrSQL = StrSQL & " WHERE Tipologia In (1,3,4) And Modalita=" & Num_SqlQ(Trovato) & " And Descrizione2=" & CChrQ(Gruppo1) & " And " & ID_SessioneW & " ORDER BY Modalita DESC, Descrizione2, Descrizione"
                            RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                            If RsTmpA.HasRows Then
                                Do While RsTmpA.Read()

                                    ' The -1 stored for "no quota" becomes an empty value, so
                                    ' RESIDUI is filled only for quota-limited promotions.
                                    If RsTmpA!Tipo = -1 Then
                                        Residuo = Nothing
                                    Else
                                        Residuo = RsTmpA!Tipo
                                    End If

                                    ' The sentinel date becomes an empty value, so SCADENZA
                                    ' carries only real promotion expiries.
                                    If CDate(RsTmpA!DataRif) = CDate("01/01/1900") Then
                                        DataScad = Nothing
                                    Else
                                        DataScad = Format(RsTmpA!DataRif, "dd/MM/yyyy")
                                    End If

                                    strTmp = strTmp & "<ABBONAMENTO>"
                                    strTmp = strTmp & "<TIPO>" & BW_CStr(RsTmpA!Tipologia) & "</TIPO>"
                                    ' The code is a string column and is written as is, without a
                                    ' CDATA wrapper.
                                    strTmp = strTmp + "<CODICE>" + RsTmpA!Codice_Struttura + "</CODICE>"
                                    strTmp = strTmp & "<DESC><![CDATA[" & StringaZeroSeNullo(RsTmpA!Descrizione) & "]]></DESC>"
                                    strTmp = strTmp + "<SCADENZA><![CDATA[" + DataScad + "]]></SCADENZA>"
                                    strTmp = strTmp & "<RESIDUI>" & BW_CStr(Residuo) & "</RESIDUI>"
                                    strTmp = strTmp & "<IMPORTO>" & Format(RsTmpA!Incassato, "#,##0.00") & "</IMPORTO>"
                                    strTmp = strTmp & "<IMPORTOLIST>" & Format(RsTmpA!Incassato1, "#,##0.00") & "</IMPORTOLIST>"
                                    strTmp = strTmp & "<NOTE><![CDATA[" & StringaZeroSeNullo(RsTmpA!Descrizione3) & "]]></NOTE>"

                                    ' Foto1 is cleared so that no image name carries over from the
                                    ' previous item.
                                    Foto1 = Nothing
                                    ' The Tipologia stored for each row picks the catalogue table
                                    ' from which the image and links are read again.
                                    Select Case RsTmpA!Tipologia
                                        Case 1
                                            StrSQL = "SELECT TOP 1 Foto, SitoWeb, VideoLink " & " FROM Anagrafica_Abbonamenti " & " WHERE Codice_Abbonamento=" & CChrQ(RsTmpA!Codice_Struttura)
                                        Case 3
                                            StrSQL = "SELECT TOP 1 Foto, SitoWeb, VideoLink " & " FROM Anagrafica_Pacchetti " & " WHERE Codice_Pacchetto=" & CChrQ(RsTmpA!Codice_Struttura)
                                        Case 4
                                            StrSQL = "SELECT TOP 1 Foto, SitoWeb, VideoLink " & " FROM Anagrafica_Pacchetti_Multipli " & " WHERE Codice_PacchettoM=" & CChrQ(RsTmpA!Codice_Struttura)
                                    End Select
                                    RsTmpB = GetReaderFromSQL(StrSQL, Nothing, 30)
                                    If RsTmpB.HasRows Then
                                        Do While RsTmpB.Read()
                                            ' Only the file name is sent, cut after the last
                                            ' backslash. For "C:\img\a.jpg", InStrRev gives 7 and
                                            ' Mid(Foto1, 8, 12 - 7) gives "a.jpg". A path with no
                                            ' backslash gives Posiz 0 and keeps the whole string.
                                            If Not Nullo_Vuoto(RsTmpB!Foto) Then
                                                Foto1 = RsTmpB!Foto
                                                Posiz = InStrRev(Foto1, "\")
                                                Foto1 = Mid(Foto1, Posiz + 1, Len(Foto1) - Posiz)
                                            Else
                                                Foto1 = Nothing
                                            End If
                                            strTmp = strTmp & "<IMMAGINE><![CDATA[" & StringaZeroSeNullo(Foto1) & "]]></IMMAGINE>"
                                            ' IMMAGINE, SITOWEB, VIDEOLINK and the closing
                                            ' ABBONAMENTO tag are written from the first catalogue
                                            ' row found for this code.
                                            strTmp = strTmp & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(RsTmpB!SitoWeb) & "]]></SITOWEB>"
                                            strTmp = strTmp & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(RsTmpB!VideoLink) & "]]></VIDEOLINK>"
                                            strTmp = strTmp & "</ABBONAMENTO>"
                                            Exit Do
                                        Loop
                                    End If
                                    RsTmpB.Close()
                                Loop
                            End If
                            RsTmpA.Close()
                            strTmp = strTmp & "</GRUPPO>"
                        Loop
                    End If
                    RsTmp.Close()
                    strTmp = strTmp & "</PROMO>"
                Loop
            End If
            RsM.Close()
            strTmp = strTmp & "</ABBONAMENTI>"

            'ARTICOLI------------------------------------------------
            strTmp = strTmp & "<ARTICOLI>"
            ' Articles, Tipologia 2, use the same PROMO and GRUPPO nesting, emitted as ARTICOLO
            ' elements.
            StrSQL = "SELECT DISTINCT Modalita " & " FROM wTmp_Vendite_SQL " & " WHERE Tipologia=2 And " & ID_SessioneW & " ORDER BY Modalita DESC"
            RsM = GetReaderFromSQL(StrSQL, Nothing, 30)
            If RsM.HasRows Then
                Do While RsM.Read()
                    Trovato = RsM!Modalita

                    strTmp = strTmp & "<PROMO>"
                    strTmp = strTmp & "<DESPROMO>" & BW_CStr(RsM!Modalita) & "</DESPROMO>"

                    StrSQL = "SELECT DISTINCT Descrizione2  FROM wTmp_Vendite_SQL  WHERE Tipologia=2 And Modalita=" & Num_SqlQ(Trovato) & " And " & ID_SessioneW & " ORDER BY Descrizione2"
                    RsTmp = GetReaderFromSQL(StrSQL, Nothing, 30)
                    If RsTmp.HasRows Then
                        Do While RsTmp.Read()
                            Gruppo1 = RsTmp!Descrizione2
                            strTmp = strTmp & "<GRUPPO>"
                            strTmp = strTmp & "<DESGRUPPO><![CDATA[" & StringaZeroSeNullo(RsTmp!Descrizione2) & "]]></DESGRUPPO>"

                            ' Here the image and links come straight from a join with
                            ' Anagrafica_Articoli, instead of a separate lookup per row.
                            StrSQL = "SELECT wTmp_Vendite_SQL.Tipologia, wTmp_Vendite_SQL.Codice_Struttura, wTmp_Vendite_SQL.DataRif, wTmp_Vendite_SQL.Tipo, wTmp_Vendite_SQL.Incassato, wTmp_Vendite_SQL.Incassato1, wTmp_Vendite_SQL.Modalita, wTmp_Vendite_SQL.Descrizione, wTmp_Vendite_SQL.Descrizione2, wTmp_Vendite_SQL.Descrizione3, Anagrafica_Articoli.Foto, Anagrafica_Articoli.SitoWeb, Anagrafica_Articoli.VideoLink "
                            StrSQL = StrSQL & " FROM wTmp_Vendite_SQL INNER JOIN Anagrafica_Articoli ON wTmp_Vendite_SQL.Codice_Struttura=Anagrafica_Articoli.Codice_Articolo "
                            StrSQL = StrSQL & " WHERE wTmp_Vendite_SQL.Tipologia=2 AND wTmp_Vendite_SQL.Modalita=" & Num_SqlQ(Trovato) & " AND wTmp_Vendite_SQL.Descrizione2=" & CChrQ(Gruppo1) & " AND " & ID_SessioneW & " ORDER BY wTmp_Vendite_SQL.Modalita DESC, wTmp_Vendite_SQL.Descrizione2, wTmp_Vendite_SQL.Descrizione"
                            RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                            If RsTmpA.HasRows Then
                                Do While RsTmpA.Read()

                                    If RsTmpA!Tipo = -1 Then
                                        Residuo = Nothing
                                    Else
                                        Residuo = RsTmpA!Tipo
                                    End If

                                    If CDate(RsTmpA!DataRif) = CDate("01/01/1900") Then
                                        DataScad = Nothing
                                    Else
                                        DataScad = Format(RsTmpA!DataRif, "dd/MM/yyyy")
                                    End If

                                    ' The same file-name extraction as for subscriptions: only the
                                    ' text after the last backslash is kept.
                                    If Not Nullo_Vuoto(RsTmpA!Foto) Then
                                        Foto1 = RsTmpA!Foto
                                        Posiz = InStrRev(Foto1, "\")
                                        Foto1 = Mid(Foto1, Posiz + 1, Len(Foto1) - Posiz)
                                    Else
                                        Foto1 = Nothing
                                    End If
                                    strTmp = strTmp & "<ARTICOLO>"
                                    strTmp = strTmp & "<TIPO>" & BW_CStr(RsTmpA!Tipologia) & "</TIPO>"
                                    strTmp = strTmp + "<CODICE>" + RsTmpA!Codice_Struttura + "</CODICE>"
                                    strTmp = strTmp & "<DESC><![CDATA[" & StringaZeroSeNullo(RsTmpA!Descrizione) & "]]></DESC>"
                                    strTmp = strTmp + "<SCADENZA><![CDATA[" + DataScad + "]]></SCADENZA>"
                                    strTmp = strTmp & "<RESIDUI>" & BW_CStr(Residuo) & "</RESIDUI>"
                                    strTmp = strTmp & "<IMPORTO>" & Format(RsTmpA!Incassato, "#,##0.00") & "</IMPORTO>"
                                    strTmp = strTmp & "<IMPORTOLIST>" & Format(RsTmpA!Incassato1, "#,##0.00") & "</IMPORTOLIST>"
                                    strTmp = strTmp & "<NOTE><![CDATA[" & StringaZeroSeNullo(RsTmpA!Descrizione3) & "]]></NOTE>"

                                    strTmp = strTmp & "<IMMAGINE><![CDATA[" & StringaZeroSeNullo(Foto1) & "]]></IMMAGINE>"
                                    strTmp = strTmp & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(RsTmpA!SitoWeb) & "]]></SITOWEB>"
                                    strTmp = strTmp & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(RsTmpA!VideoLink) & "]]></VIDEOLINK>"
                                    strTmp = strTmp & "</ARTICOLO>"
                                Loop
                            End If
                            RsTmpA.Close()
                            strTmp = strTmp & "</GRUPPO>"
                        Loop
                    End If
                    RsTmp.Close()
                    strTmp = strTmp & "</PROMO>"
                Loop
            End If
            RsM.Close()
            strTmp = strTmp & "</ARTICOLI>"

            'RICARICHE CON MONEYCARD--------------------------------
            strTmp = strTmp & "<RICARICHE>"
            ' Money-card top-ups, Tipologia 9. They always have Modalita 0, so this loop yields at
            ' most one PROMO element.
            StrSQL = "SELECT DISTINCT Modalita " & " FROM wTmp_Vendite_SQL " & " WHERE Tipologia=9 AND " & ID_SessioneW & " ORDER BY Modalita DESC"
            RsM = GetReaderFromSQL(StrSQL, Nothing, 30)
            If RsM.HasRows Then
                Do While RsM.Read()
                    Trovato = RsM!Modalita

                    strTmp = strTmp & "<PROMO>"
                    strTmp = strTmp & "<DESPROMO>" & BW_CStr(RsM!Modalita) & "</DESPROMO>"

                    StrSQL = "SELECT DISTINCT Descrizione2 " & " FROM wTmp_Vendite_SQL " & " WHERE Tipologia=9 AND Modalita=" & Num_SqlQ(Trovato) & " AND " & ID_SessioneW & " ORDER BY Descrizione2"
                    RsTmp = GetReaderFromSQL(StrSQL, Nothing, 30)
                    If RsTmp.HasRows Then
                        Do While RsTmp.Read()
                            Gruppo1 = RsTmp!Descrizione2
                            strTmp = strTmp & "<GRUPPO>"
                            strTmp = strTmp & "<DESGRUPPO><![CDATA[" & StringaZeroSeNullo(RsTmp!Descrizione2) & "]]></DESGRUPPO>"
                            ' The empty Foto, SitoWeb and VideoLink columns only keep the column
                            ' list in line with the article query. Those elements are written
                            ' empty below in any case.
                            StrSQL = "SELECT wTmp_Vendite_SQL.Tipologia, " & "wTmp_Vendite_SQL.Codice, " & "wTmp_Vendite_SQL.DataRif, " & "wTmp_Vendite_SQL.Tipo, " & "wTmp_Vendite_SQL.Incassato, " & "wTmp_Vendite_SQL.Incassato1, " & "wTmp_Vendite_SQL.Modalita, " & "wTmp_Vendite_SQL.Descrizione, " & "wTmp_Vendite_SQL.Descrizione2, " & "wTmp_Vendite_SQL.Descrizione3, " & "'' AS Foto, " & "'' AS SitoWeb, " & "'' AS VideoLink " & " FROM wTmp_Vendite_SQL INNER JOIN Tabella_MoneyCard ON wTmp_Vendite_SQL.Codice=Tabella_MoneyCard.ID_TipoMC " & " WHERE wTmp_Vendite_SQL.Tipologia=9 AND wTmp_Vendite_SQL.Modalita=" & Num_SqlQ(Trovato) & " AND wTmp_Vendite_SQL.Descrizione2=" & CChrQ(Gruppo1) & " AND " & ID_SessioneW & " ORDER BY wTmp_Vendite_SQL.Modalita DESC, wTmp_Vendite_SQL.Descrizione2, wTmp_Vendite_SQL.Descrizione"
                            RsTmpA = GetReaderFromSQL(StrSQL, Nothing, 30)
                            If RsTmpA.HasRows Then
                                Do While RsTmpA.Read()

                                    ' Top-ups were stored with Residuo -1 and the sentinel date,
                                    ' so both values always come out empty here.
                                    If RsTmpA!Tipo = -1 Then
                                        Residuo = Nothing
                                    Else
                                        Residuo = RsTmpA!Tipo
                                    End If

                                    If CDate(RsTmpA!DataRif) = CDate("01/01/1900") Then
                                        DataScad = Nothing
                                    Else
                                        DataScad = Format(RsTmpA!DataRif, "dd/MM/yyyy")
                                    End If

                                    strTmp = strTmp & "<RICARICA>"
                                    strTmp = strTmp & "<TIPO>" & BW_CStr(RsTmpA!Tipologia) & "</TIPO>"
                                    ' Codice is numeric for money cards, so it goes through
                                    ' BW_CStr rather than being joined in as a string.
                                    strTmp = strTmp & "<CODICE>" & BW_CStr(RsTmpA!Codice) & "</CODICE>"
                                    strTmp = strTmp & "<DESC><![CDATA[" & StringaZeroSeNullo(RsTmpA!Descrizione) & "]]></DESC>"
                                    strTmp = strTmp + "<SCADENZA><![CDATA[" + DataScad + "]]></SCADENZA>"
                                    strTmp = strTmp & "<RESIDUI>" & BW_CStr(Residuo) & "</RESIDUI>"
                                    strTmp = strTmp & "<IMPORTO>" & Format(RsTmpA!Incassato, "#,##0.00") & "</IMPORTO>"
                                    strTmp = strTmp & "<IMPORTOLIST>" & Format(RsTmpA!Incassato1, "#,##0.00") & "</IMPORTOLIST>"
                                    strTmp = strTmp & "<NOTE><![CDATA[" & StringaZeroSeNullo(RsTmpA!Descrizione3) & "]]></NOTE>"

                                    ' Money cards have no image or links, but the empty elements
                                    ' keep each RICARICA shaped like the other item elements.
                                    strTmp = strTmp & "<IMMAGINE></IMMAGINE>"
                                    strTmp = strTmp & "<SITOWEB></SITOWEB>"
                                    strTmp = strTmp & "<VIDEOLINK></VIDEOLINK>"

                                    strTmp = strTmp & "</RICARICA>"
                                Loop
                            End If
                            RsTmpA.Close()
                            strTmp = strTmp & "</GRUPPO>"
                        Loop
                    End If

                    RsTmp.Close()
                    strTmp = strTmp & "</PROMO>"
                Loop
            End If
            RsM.Close()
            strTmp = strTmp & "</RICARICHE>"

            ' Two settings are added after the lists. Only the first row of
            ' Impostazioni_Funzionamento is read.
            StrSQL = "SELECT Canc_Web, Carrello_Registra_Web  FROM Impostazioni_Funzionamento"
            RsM = GetReaderFromSQL(StrSQL, Nothing, 30)
            If RsM.HasRows Then
                Do While RsM.Read()
                    ' A value of 0 or less is sent as an empty CONDCANC element rather than as a
                    ' number.
                    If RsM!Canc_Web > 0 Then
                        strTmp = strTmp & "<CONDCANC>" & BW_CStr(RsM!Canc_Web) & "</CONDCANC>"
                    Else
                        strTmp = strTmp & "<CONDCANC></CONDCANC>"
                    End If
                    ' Same rule for Carrello_Registra_Web: only positive values are written into
                    ' CONDREG.
                    If RsM!Carrello_Registra_Web > 0 Then
                        strTmp = strTmp & "<CONDREG>" & BW_CStr(RsM!Carrello_Registra_Web) & "</CONDREG>"
                    Else
                        strTmp = strTmp & "<CONDREG></CONDREG>"
                    End If
                    Exit Do
                Loop
            End If
            RsM.Close()

            ' Removes this call's rows from the temporary table. This runs only when everything
            ' above succeeded; after an exception, control passes to the Catch block and this
            ' session's rows stay in wTmp_Vendite_SQL.
            StrSQL = "DELETE FROM wTmp_Vendite_SQL WHERE " & ID_SessioneW
            RunCommandFromSQL(StrSQL, Nothing, 30)

        Catch ex As Exception
            ' The reply keeps whatever XML was built before the failure. ESITO 0 and ERRMSG,
            ' written in the Finally block, report the exception message, and the full log goes to
            ' WriteLog.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim log As String = GetErrorLog(ex)
            WriteLog(log)
        Finally
            ' These closing elements are appended in Finally, so every reply ends with ESITO,
            ' ERRMSG and </LISTINO>.
            strTmp = strTmp & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strTmp = strTmp & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            strTmp = strTmp & "</LISTINO>"
            Carrello_Vendite = strTmp

            ' The readers are only dereferenced here. Those left open by an exception are not
            ' closed explicitly.
            RsM = Nothing
            RsTmp = Nothing
            RsTmpA = Nothing
            RsTmpB = Nothing

            ' The shared connection is closed at the end of every call, even if it was already
            ' open when the method started.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try

    End Function
End Class
