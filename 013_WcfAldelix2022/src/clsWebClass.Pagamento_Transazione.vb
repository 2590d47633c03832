Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization
Imports System.Net.Mime.MediaTypeNames

Partial Public Class clsWebClass
    ''' <summary>
    ''' Confirms a paid web sale and returns an XML result. In one transaction on the shared
    ''' connection, it checks that the cart named by Codice_Vendita is still open and unexpired and
    ''' validates the payment. It then moves the cart from Stato 1 to 2 and writes one ticket or
    ''' shop row per cart detail, plus money card movements when Codice_PayP is "creditomc". Each
    ''' stage runs only while the shared TuttoOK flag is 1. The Finally block always closes the XML
    ''' with subject, e-mails, ESITO and ERRMSG, even after a failed check or an exception.
    ''' </summary>
    Public Function Pagamento_Transazione(ByRef Cliente As String, ByRef Codice_Vendita As String, ByRef Codice_PayP As String, ByRef EMail_PayP As String, ByRef Importo_PayP As String, ByRef Data_PayP As String) As String
        Dim Stringa_XML As String = ""
        Dim strSQL As String
        Dim rsElenco As SqlDataReader
        Dim MyReturnValue As Object
        Dim NomeFunzione As String = "Pagamento_Transazione"
        Dim OraReg As Object
        Dim DataReg As Object
        Dim Cd_CliFor As Object
        Dim Cd_Pagamento_PayP As Object
        Dim TipoDurata As Object
        Dim Durata As Object
        Dim DataFine As Object
        Dim Cd_Iva As Object
        Dim Cd_Intestazione As Object
        Dim Importo As Object
        Dim DataValidita As Object
        Dim Codice_Acquisto As Object
        Dim Email As Object
        Dim TotaleVendita As Object
        Dim MySql As String
        Dim ValidaDal As Object
        Dim ValidaAl As Object
        Dim Cd_Magazzino As Object
        Dim Num_Ingressi As Object
        Dim ID_BigliettoPN As Object
        Dim ValiditaOLD As Object
        Dim Note, Fascia_Ingresso, ID_BarPN, ID_BIGLIETTO_VENDUTO, ID_BAR_VENDUTO, ID_VENDITA_OP As Object
        Dim ID_Tipo_MC As Object
        Dim Importo_MagC, Cd_PagamentoC As Object
        Dim Nome_Cliente, Cognome_Cliente, Indirizzo_Cliente, Email_Cliente As Object
        Dim OggettoMail As Object
        Dim htmlBarcode As String
        Dim HTML_Item As Object


        ' Date and time are captured once as formatted strings, so every row written by this call
        ' shares the same registration date and minute whatever the time taken by the later
        ' queries.
        DataReg = Format(Today, "dd/MM/yyyy")
        ' OraReg keeps only hours and minutes, so two sales confirmed in the same minute get
        ' identical Ora values in every table written below.
        OraReg = Format(Now, "HH:mm")


        ' The root and BODYHTML elements are opened before the Try so that the Finally block can
        ' always close them, giving a well-formed envelope even when an exception is thrown early.
        Stringa_XML = "<PAGAMENTO>"
        Stringa_XML = Stringa_XML & "<BODYHTML>"
        Try

            ' cnGlob is shared with the rest of the class and may already be open from another
            ' call; it is only configured and opened when closed, and it is closed again at the
            ' end of this method.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Every write of the payment is kept in one transaction: an error midway leaves the
            ' transaction open, and closing the connection in Finally rolls it back.
            TransGlob = cnGlob.BeginTransaction()


            ' Only the first row of the settings table is read; if the table is empty
            ' Cd_Pagamento_PayP stays Nothing, which the non money card branch later reports as a
            ' payment configuration error.
            strSQL = "SELECT Cd_Pagamento_PayPal " & " FROM Impostazioni_Funzionamento"
            rsElenco = GetReaderFromSQL(strSQL, Nothing, 30)
            If rsElenco.HasRows Then
                While rsElenco.Read
                    Cd_Pagamento_PayP = rsElenco.Item("Cd_Pagamento_PayPal")
                    Exit While
                End While
            End If
            rsElenco.Close()

            '*****************************************************
            'EMAIL CENTRO/PALESTRA
            Email = DLookUpQ("Email", "Impostazioni_Palestra", "(1=1)")
            '*****************************************************


            TuttoOK = 1
            ' TuttoOK and MsgErrore are class-level state, so they are reset here before any
            ' check; otherwise a failure left over from an earlier call would skip the whole sale.
            MsgErrore = Nothing
            '*****************************************************
            'CONFERMA AVVENUTO ACQUISTO
            OggettoMail = "Conferma avvenuto acquisto"


            ' The caller's client code is only a starting value; the cart's own Codice_Cliente
            ' replaces it when the cart exists, so all later queries use the owner recorded on the
            ' cart.
            Cd_CliFor = Cliente
            strSQL = "SELECT TOP 1 Codice_Cliente " & _
                    " FROM Bigliettazione_Carrello " & _
                    " WHERE Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita)
            ' The cart lookup ignores Stato, so finding a row here only proves the sale code
            ' exists; whether it is still payable is decided by the Stato=2 checks further down.
            rsElenco = GetReaderFromSQL(strSQL, Nothing, 30)
            If rsElenco.HasRows Then
                While rsElenco.Read
                    Cd_CliFor = rsElenco.Item("Codice_Cliente")
                    Exit While
                End While
            Else
                ' No cart row for this sale code is treated as an expired session: TuttoOK drops
                ' to 0, every later stage is skipped, and the transaction is still committed with
                ' nothing written.
                TuttoOK = 0
                MsgErrore = "Attenzione! Non è più possibile procedere con la registrazione della vendita. Timeout scaduto."
            End If
            rsElenco.Close()

            'Dati sulla vendita ...
            If TuttoOK = 1 Then
                ' Carts still in Stato 1 whose sale date and time plus 15 minutes is before now
                ' are marked Stato 3. Example: a cart stamped 10:00 becomes Stato 3 once the clock
                ' passes 10:15. The Stato=1 filter on the following update then matches nothing,
                ' and the count check reports the timeout message.
                strSQL = "UPDATE Bigliettazione_Carrello " & _
                    " SET Stato=3 " & _
                    " WHERE Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) & _
                    " AND Stato=1" & _
                    " AND Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita) & _
                    " AND DATEADD(minute,15,Data_Vendita + ' ' + Ora_Vendita)<GETDATE()"
                ' This update runs before the payment branch and is committed even when a later
                ' check fails, because the commit is reached whenever no exception occurs.
                RunCommandFromSQL(strSQL, Nothing, 30)


                '*********************************************************
                'CONFERMATA LA REGISTRAZIONE SULLA TABELLA BIGLIETTAZIONE CARRELLO
                Select Case Codice_PayP
                    ' With the money card mode, EMail_PayP carries the card code and Importo_PayP
                    ' the credit available on it, not an e-mail address and a paid amount.
                    Case "creditomc"
                        '*****************************************
                        'PAGAMENTO CON MONEY CARD
                        ID_Tipo_MC = DLookUpQ("ID_TipoMC", "Gestione_MoneyCard", "Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) & " AND Cd_MoneyCard=" & modCommonFun.Num_SqlQ(EMail_PayP))

                        ' The cart total is the sum of the detail amounts for this sale code. The
                        ' result is converted with CDbl below, so an empty sum must still convert
                        ' to a number.
                        TotaleVendita = DSumQ("Importo", "Bigliettazione_Carrello_Dett", "Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita))
                        Importo_MagC = 0
                        ' Zeroing Cd_Pagamento_PayP here means the configured external payment
                        ' code is never used for money card sales; the label shown in the receipt
                        ' is fixed to MONEY CARD instead.
                        Cd_Pagamento_PayP = 0
                        Cd_PagamentoC = "MONEY CARD"
                        ' Credit only has to cover the total, not match it. Example: a total of 30
                        ' with 25 available fails, while a total of 30 with 40 available passes
                        ' and later charges 30 to the card.
                        If CDbl(TotaleVendita) > CDbl(Importo_PayP) Then
                            TuttoOK = 0
                            MsgErrore = "Attenzione! Il credito Money Card non è sufficiente per saldare l'importo del carrello vendite. Impossibile procedere."
                        End If

                        If TuttoOK = 1 Then
                            '----------------------------------------------
                            'CAMBIO IL SATO DA PREN A WEB-BIGL
                            strSQL = "UPDATE Bigliettazione_Carrello " &
                        " SET Stato=2, " &
                            "Data_PayP=" & modCommonFun.Data_SqlQ(Data_PayP) &
                        " WHERE Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) &
                        " AND Stato=1" &
                        " AND Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita)
                            ' Unlike the other branch, Codice_PayP is not stored on the cart here,
                            ' and the movements written later reference the card code instead.
                            RunCommandFromSQL(strSQL, Nothing, 30)


                            ' The count confirms that the update really moved this cart to Stato
                            ' 2. It returns zero when the cart had already expired or was taken by
                            ' another request, and that blocks every insert below.
                            If DCountQ("*", "Bigliettazione_Carrello", "Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) & " AND Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita) & " And Stato=2", 0) = 0 Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! Non è più possibile procedere con la registrazione della vendita. Timeout scaduto."
                            End If
                        End If

                    Case Else
                        '*****************************************

                        If modCommonFun.Nullo_Vuoto(Cd_Pagamento_PayP) OrElse Cd_Pagamento_PayP = 0 Then
                            TuttoOK = 0
                            MsgErrore = "Attenzione! Errore nelle impostazioni di pagamento con PayPal. Contattare la reception."
                        End If

                        ' The total is recomputed from the detail rows rather than trusted from
                        ' the caller, so the amount reported by the payment provider can be
                        ' checked against it.
                        TotaleVendita = DSumQ("Importo", "Bigliettazione_Carrello_Dett", "Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita))
                        Importo_MagC = 0
                        ' The payment description from Tabella_Pagamento is shown in the receipt
                        ' heading. The code is concatenated without quoting, so it is expected to
                        ' be numeric.
                        Cd_PagamentoC = DLookUpQ("Pagamento", "Tabella_Pagamento", "Cd_Pagamento=" & Cd_Pagamento_PayP)
                        ' External payments must match the cart exactly, unlike the money card
                        ' case, which only needs enough credit. Example: a paid 29.99 against a
                        ' total of 30.00 fails.
                        If CDbl(TotaleVendita) <> CDbl(Importo_PayP) Then
                            TuttoOK = 0
                            MsgErrore = "Attenzione! L'importo pagato non coincide con l'importo del carrello vendite. Impossibile procedere."
                        End If


                        If TuttoOK = 1 Then
                            '----------------------------------------------
                            'CAMBIO IL SATO DA PREN A WEB-BIGL
                            strSQL = "UPDATE Bigliettazione_Carrello " &
                        " SET Stato=2, " &
                            "Codice_PayP=" & modCommonFun.CChrQ(Codice_PayP) & ", " &
                            "Data_PayP=" & modCommonFun.Data_SqlQ(Data_PayP) &
                        " WHERE Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) &
                        " AND Stato=1" &
                        " AND Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita)
                            ' Codice_PayP, the provider's transaction code in this branch, is
                            ' stored on the cart together with the payment date, in the same
                            ' update that moves it to Stato 2.
                            RunCommandFromSQL(strSQL, Nothing, 30)


                            ' The count repeats the Stato 2 check for external payments. A cart
                            ' expired by the earlier update fails here, after a successful
                            ' payment, with the timeout message.
                            If DCountQ("*", "Bigliettazione_Carrello", "Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) & " AND Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita) & " And Stato=2", 0) = 0 Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! Non è più possibile procedere con la registrazione della vendita. Timeout scaduto."
                            End If
                        End If
                End Select
            End If

            '*******************************************************************
            'VAR PER FATTURAZIONE ...
            If TuttoOK = 1 Then
                ' Customer data comes through the cart joined to the client registry. The LEFT
                ' JOIN on the city table keeps the customer even without a city, which then leaves
                ' a blank in the assembled address.
                strSQL = "SELECT TOP 1 Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.Indirizzo, " &
                        "Anagrafica_Clienti.EMail, Anagrafica_Clienti.CAP, Anagrafica_Clienti.Provincia, Anagrafica_Citta.Descrizione AS Citta " &
                        " FROM Bigliettazione_Carrello INNER JOIN Anagrafica_Clienti ON Bigliettazione_Carrello.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                            "LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                        " WHERE Bigliettazione_Carrello.Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) &
                        " AND Bigliettazione_Carrello.Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita) &
                        " AND Bigliettazione_Carrello.Stato=2"
                ' At most one row is expected because of TOP 1. If the query returns nothing, the
                ' name, address and e-mail stay Nothing and the receipt is built with empty parts.
                rsElenco = GetReaderFromSQL(strSQL, Nothing, 30)
                If rsElenco.HasRows Then
                    While rsElenco.Read
                        Nome_Cliente = rsElenco.Item("Nome")
                        Cognome_Cliente = rsElenco.Item("Cognome")
                        ' The address line is built as street, city, province in brackets, then
                        ' postal code. Example: a street, a city, a province code and a postal
                        ' code become "street city (PR) 12345".
                        Indirizzo_Cliente = rsElenco.Item("Indirizzo") & " " & rsElenco.Item("Citta") & " (" & rsElenco.Item("Provincia") & ") " & rsElenco.Item("CAP")
                        ' Not applied to the Boolean result of Nullo_Vuoto gives False when the
                        ' e-mail is empty, and False compared with 0 is true. So an empty e-mail
                        ' exits without setting Email_Cliente, and a present one is copied in the
                        ' Else branch.
                        If (Not modCommonFun.Nullo_Vuoto(rsElenco.Item("Email"))) = 0 Then
                            Exit While
                        Else
                            Email_Cliente = rsElenco.Item("EMail")
                            Exit While
                        End If
                    End While
                End If
                ' The reader must be closed before the next GetReaderFromSQL, since the same
                ' connection is reused for every query in the transaction.
                rsElenco.Close()


                'Creazione HTML per visualizzazione immagine BarCode
                htmlBarcode = "*" & Codice_Vendita & "*"


                '***********************************************************************
                '**********************************************************HEADER BODY
                Stringa_XML = Stringa_XML & "<BODY><![CDATA["
                ' A minimal HTML document is written inside the CDATA section, so the receipt
                ' markup cannot break the surrounding XML.
                Stringa_XML = Stringa_XML & "<head>"
                Stringa_XML = Stringa_XML & "<meta charset='utf-8'>"
                Stringa_XML = Stringa_XML & "</head>"
                Stringa_XML = Stringa_XML & "<body>"

                'CONTENUTO NOTIFICA MAIL
                Stringa_XML = Stringa_XML & "<div style='padding: 20px; font-size: medium; font-family: Verdana, Geneva, Tahoma, sans-serif'>"
                Stringa_XML = Stringa_XML & "<br><br>"
                ' The receipt shows the registration date and time captured at the start, not the
                ' payment date passed in Data_PayP.
                Stringa_XML = Stringa_XML & "Data " & DataReg & " ora " & OraReg
                Stringa_XML = Stringa_XML & "<br><br>"
                Stringa_XML = Stringa_XML & "Gentile " & Nome_Cliente & " " & Cognome_Cliente & ","
                Stringa_XML = Stringa_XML & "<br>"
                Stringa_XML = Stringa_XML & "ti ringraziamo per l'ordine effettuato. Il tuo codice vendita è:"
                Stringa_XML = Stringa_XML & "<br><br><div>" & Codice_Vendita & "</div><br>"
                ' The sale code is appended unencoded to the query string of the barcode page
                ' link, so it must contain only URL-safe characters.
                Stringa_XML = Stringa_XML & "<a href='https://barcode.example/MyiClub_Conf/BarCodeGenerator/index.html?code=" & Codice_Vendita & "'>Ottieni il QR CODE: clicca QUI!</a>"

                Stringa_XML = Stringa_XML & "<br>"
                ' Cd_PagamentoC is either the fixed MONEY CARD label or the description looked up
                ' for the configured payment code.
                Stringa_XML = Stringa_XML & "<h3>Pagamento effettuato con " & Cd_PagamentoC & "</h3>"
                Stringa_XML = Stringa_XML & "<br>"
                Stringa_XML = Stringa_XML & "Presentati alla cassa con il codice vendita per il ritiro dei biglietti e degli extra acquistati."
                Stringa_XML = Stringa_XML & "<br>"
                Stringa_XML = Stringa_XML & "Di seguito i dettagli dell'ordine:"
                Stringa_XML = Stringa_XML & "<br>"
                Stringa_XML = Stringa_XML & "<hr>"
                ' The table receives one row per ticket and one per extra, then a total row. The
                ' total is recomputed from these rows, which is why TotaleVendita is zeroed next.
                Stringa_XML = Stringa_XML & "<table style='font-size: 1em;' width = 100%>"
                ' TotaleVendita is reused. It previously held the total used for validation and
                ' from here on accumulates the converted amounts of the printed lines.
                TotaleVendita = 0
                '*********************************************************************************************
                '********************************************************************************* BIGLIETTAZIONE


                strSQL = "SELECT Bigliettazione_Carrello_Dett.Codice_Acquisto, Bigliettazione_Carrello_Dett.Data_Validita, Bigliettazione_Carrello_Dett.Importo, Bigliettazione_Carrello_Dett.Notes, " &
                            "Anagrafica_Biglietti.Descrizione, Anagrafica_Biglietti.TipoDurata, Anagrafica_Biglietti.Durata, Anagrafica_Biglietti.Validita, Anagrafica_Biglietti.Valido_Da, Anagrafica_Biglietti.Valido_A, " &
                            "Bigliettazione_Carrello_Dett.Cd_Intestazione, Bigliettazione_Carrello_Dett.Cd_Iva, Bigliettazione_Carrello_Dett.Fascia_Ingresso, Bigliettazione_Carrello_Dett.ID " &
                        " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" &
                            " INNER JOIN Anagrafica_Biglietti ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto " &
                        " WHERE Bigliettazione_Carrello.Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) &
                        " AND Bigliettazione_Carrello.Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita) &
                        " AND Bigliettazione_Carrello.Stato=2"
                ' Only detail rows whose purchase code exists in the ticket catalogue are
                ' returned. Rows matching the shop catalogue are handled by the extras query
                ' below, so each detail row is routed by which table it joins.
                rsElenco = GetReaderFromSQL(strSQL, Nothing, 30)
                If rsElenco.HasRows Then
                    While rsElenco.Read
                        'Dati Carrello Dettagli
                        Codice_Acquisto = rsElenco.Item("Codice_Acquisto")
                        ' These values are overwritten for every row, so nothing from a previous
                        ' detail row survives except DataFine, which is set only in the validity
                        ' cases handled below.
                        DataValidita = rsElenco.Item("Data_Validita")
                        Importo = rsElenco.Item("Importo")
                        Note = rsElenco.Item("Notes")

                        'Dati Offerta Articolo
                        TipoDurata = rsElenco.Item("TipoDurata")
                        ' Durata means days when TipoDurata is 1 and a number of entries
                        ' otherwise, as the validity computation below shows.
                        Durata = rsElenco.Item("Durata")
                        ValiditaOLD = rsElenco.Item("Validita")
                        ValidaDal = rsElenco.Item("Valido_Da")
                        ValidaAl = rsElenco.Item("Valido_A")


                        'Dati Intestatario Fattura
                        Cd_Intestazione = rsElenco.Item("Cd_Intestazione")
                        Cd_Iva = rsElenco.Item("Cd_Iva")


                        'Sedute Entrate del biglietto
                        Fascia_Ingresso = rsElenco.Item("Fascia_Ingresso")

                        'PRENDO VALIDITA BIGLIETTO DATA INIZIO E DATAFINE
                        Num_Ingressi = 1
                        ' The detail row ID is stored as ID_Dett in the ticket row, linking each
                        ' issued ticket back to the cart line it came from.
                        ID_BigliettoPN = rsElenco.Item("ID")
                        ' Validita 0 or 1 counts from the chosen date. Validita 2 is bound to the
                        ' ticket's Valido_Da to Valido_A window. For other values no case matches,
                        ' and the dates are left as read.
                        Select Case ValiditaOLD
                            Case 0, 1
                                If TipoDurata = 1 Then
                                    ' A day-based ticket includes its first day. Example: starting
                                    ' on day 3 with Durata 7, DateAdd adds 6 days and the ticket
                                    ' ends on day 9.
                                    DataFine = DateAdd("d", Durata - 1, DataValidita)
                                Else
                                    ' An entry-based ticket has no end date. Data_SqlQ receives
                                    ' Nothing for Data_Fine, and the entry count becomes Durata
                                    ' instead of 1.
                                    DataFine = Nothing
                                    Num_Ingressi = Durata
                                End If
                            Case 2
                                If TipoDurata = 1 Then
                                    ' A start before the window is moved up to the window start
                                    ' before adding days. Example: a chosen day 1 with a window
                                    ' starting on day 5 and Durata 10 starts on day 5 and would
                                    ' end on day 14.
                                    If DataValidita < ValidaDal Then DataValidita = ValidaDal
                                    DataFine = DateAdd("d", Durata - 1, DataValidita)
                                    ' The end is then capped at the window end. In the example
                                    ' above, a window ending on day 10 cuts the day 14 end back to
                                    ' day 10.
                                    If DataFine > ValidaAl Then DataFine = ValidaAl
                                Else
                                    ' Entry-based tickets in a window ignore the chosen date
                                    ' entirely and take the whole window as their validity.
                                    DataValidita = ValidaDal
                                    DataFine = ValidaAl
                                    Num_Ingressi = Durata
                                End If
                        End Select



                        ' Each ticket row is written differently per payment mode. Money card rows
                        ' store Importo 0 with the amount in Importo_MC and Tipo_Scadenza -1,
                        ' while other payments store the amount in Importo and the payment code as
                        ' Tipo_Scadenza.
                        Select Case Codice_PayP
                            Case "creditomc"
                                '*****************************************
                                'PAGAMENTO CON MONEY CARD
                                MySql = "INSERT INTO Gestione_Biglietti (Codice_Cliente, Codice_Tessera, Codice_Biglietto, " &
                                    "Data_Inizio, Data_Fine, Sedute, Data_Acquisto, Ora_Acquisto, Codice_Operatore, Importo, " &
                                    "Tipo_Scadenza, Scaduta, Data_Scadenza, Cd_Intestazione, Sconto, Codice_Vendita, Codice_PayP, " &
                                    "Data_PayP, Notes, Cd_Iva, Fascia_Ingresso, ID_Dett, Importo_MC)  " &
                                "VALUES (" & modCommonFun.CChrQ(Cd_CliFor) & ", " &
                                    "Null, " &
                                    modCommonFun.CChrQ(Codice_Acquisto) & ", " &
                                    modCommonFun.Data_SqlQ(DataValidita) & "," &
                                    modCommonFun.Data_SqlQ(DataFine) & ", " &
                                    modCommonFun.Num_SqlQ(Num_Ingressi) & ", " &
                                    modCommonFun.Data_SqlQ(DataReg) & ", " &
                                    modCommonFun.Ora_SqlQ(OraReg) & ", " &
                                    "'WEB', " &
                                    "0, " &
                                    "-1, " &
                                    "0, " &
                                    "Null, " &
                                    modCommonFun.Num_SqlQ(Cd_Intestazione) & ", " &
                                    modCommonFun.Num_SqlQ(Importo_MagC) & ", " &
                                    modCommonFun.CChrQ(Codice_Vendita) & ", " &
                                    "Null, " &
                                    modCommonFun.Data_SqlQ(Data_PayP) & ", " &
                                    modCommonFun.CChrQ(rsElenco.Item("Notes")) & ", " &
                                    modCommonFun.CChrQ(Cd_Iva) & ", " &
                                    modCommonFun.Num_SqlQ(Fascia_Ingresso) & ", " &
                                    modCommonFun.Num_SqlQ(ID_BigliettoPN) & ", " &
                                    modCommonFun.Num_SqlQ(Importo) & ")"
                                ' The inserted ticket carries the sale code and detail ID, so the
                                ' ticket can be traced from both the sale and the cart line.
                                RunCommandFromSQL(MySql, Nothing, 30)

                                'recupero eventuale ID_Vendita
                                '---------------------------------------------------------------------------------
                                ID_BIGLIETTO_VENDUTO = DMaxQ("ID", "Gestione_Biglietti", "Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor))
                                ID_VENDITA_OP = ID_BIGLIETTO_VENDUTO
                                '---------------------------------------------------------------------------------


                                'AGGIORNO LO SCADUTO NON CONGELATO AGGIUNGENDO IL PAGAMENTO APPENA EFFETTUATO
                                '-----------------------------------------------------------------------------
                                MySql = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, ID_TipoMC)  " &
                            "VALUES (13, " & modCommonFun.CChrQ(Cd_CliFor) & ", " & modCommonFun.CChrQ(Codice_Acquisto) & ", " & modCommonFun.Num_SqlQ(EMail_PayP) & ", " & modCommonFun.Num_SqlQ(ID_VENDITA_OP) & ", " & modCommonFun.Data_SqlQ(DataReg) & ", " & modCommonFun.Ora_SqlQ(OraReg) & ", 1, " & modCommonFun.Num_SqlQ(Importo) & ", " & modCommonFun.Num_SqlQ(Importo) & "," &
                            "1 ," &
                            "-1 ," &
                            modCommonFun.Data_SqlQ(DataReg) & ", " & modCommonFun.Ora_SqlQ(OraReg) & ", 'WEB', " &
                            modCommonFun.Num_SqlQ(Importo) & ", -1, -1, 0, " & modCommonFun.Num_SqlQ(Cd_Intestazione) & ", " & modCommonFun.CChrQ(Cd_Iva) & ", 0, " & modCommonFun.Num_SqlQ(ID_Tipo_MC) & ")"
                                RunCommandFromSQL(MySql, Nothing, 30)

                                'Blocco il conto prepagato MONEY CARD per l'importo
                                MySql = "UPDATE Gestione_MoneyCard " &
                                " SET Importo_Usato=Importo_Usato+" & modCommonFun.Num_SqlQ(Importo) &
                                " WHERE Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) &
                                " AND Cd_MoneyCard=" & modCommonFun.Num_SqlQ(EMail_PayP)
                                RunCommandFromSQL(MySql, Nothing, 30)


                            Case Else
                                '*****************************************
                                'PAGAMENTO A VISTA
                                MySql = "INSERT INTO Gestione_Biglietti (Codice_Cliente, Codice_Tessera, Codice_Biglietto,     Data_Inizio,                   Data_Fine,                   Sedute,              Data_Acquisto,             Ora_Acquisto, Codice_Operatore,        Importo,                         Tipo_Scadenza, Scaduta, Data_Scadenza,    Cd_Intestazione,                   Sconto,                Codice_Vendita,                Codice_PayP,                    Data_PayP,                    Notes,                  Cd_Iva,                   Fascia_Ingresso,                   ID_Dett)  " &
                                "VALUES (" & modCommonFun.CChrQ(Cd_CliFor) & ", " &
                                    "Null, " &
                                    modCommonFun.CChrQ(Codice_Acquisto) & ", " &
                                    modCommonFun.Data_SqlQ(DataValidita) & "," &
                                    modCommonFun.Data_SqlQ(DataFine) & ", " &
                                    modCommonFun.Num_SqlQ(Num_Ingressi) & ", " &
                                    modCommonFun.Data_SqlQ(DataReg) & ", " &
                                    modCommonFun.Ora_SqlQ(OraReg) & ", " &
                                    "'WEB', " &
                                    modCommonFun.Num_SqlQ(Importo) & ", " &
                                    modCommonFun.Num_SqlQ(Cd_Pagamento_PayP) & ", " &
                                    "0, " &
                                    "Null, " &
                                    modCommonFun.Num_SqlQ(Cd_Intestazione) & ", " &
                                    modCommonFun.Num_SqlQ(Importo_MagC) & ", " &
                                    modCommonFun.CChrQ(Codice_Vendita) & ", " &
                                    modCommonFun.CChrQ(Codice_PayP) & ", " &
                                    modCommonFun.Data_SqlQ(Data_PayP) & ", " &
                                    modCommonFun.CChrQ(rsElenco.Item("Notes")) & ", " &
                                    modCommonFun.CChrQ(Cd_Iva) & ", " &
                                    modCommonFun.Num_SqlQ(Fascia_Ingresso) & ", " &
                                    modCommonFun.Num_SqlQ(ID_BigliettoPN) & ")"
                                RunCommandFromSQL(MySql, Nothing, 30)
                        End Select


                        'aggiungo alla tabella fatture l'articolo inserito
                        HTML_Item = rsElenco.Item("Descrizione") & " valido dal " & Format(CDate(DataValidita), "dd/MM/yyyy")
                        ' The end date is printed only when one exists, so entry-based tickets
                        ' without a window show just a start date.
                        If Not modCommonFun.Nullo_Vuoto(DataFine) Then
                            HTML_Item = HTML_Item & " al " & Format(CDate(DataFine), "dd/MM/yyyy")
                        End If
                        ' Num_Ingressi is at least 1 for day-based tickets, so this text is
                        ' printed for those too, as "ingressi consentiti: 1".
                        If Num_Ingressi > 0 Then
                            HTML_Item = HTML_Item & " ingressi consentiti: " & Num_Ingressi
                        End If

                        ' The amount passes through Conversione_Euro_Dett before it is added to
                        ' the total. The total therefore sums converted amounts, and FormatNumber
                        ' then turns Importo into a two-decimal string for display only.
                        Importo = Conversione_Euro_Dett(Importo)
                        TotaleVendita = TotaleVendita + Importo
                        Importo = FormatNumber(Importo, 2, Microsoft.VisualBasic.TriState.UseDefault,
                                                     Microsoft.VisualBasic.TriState.UseDefault,
                                                      Microsoft.VisualBasic.TriState.UseDefault)

                        ' Each ticket becomes a bold table row with the description cell on the
                        ' left and the amount, prefixed by the euro sign, floated right.
                        Stringa_XML = Stringa_XML & "<tr style='font-weight: bold;'>"
                        Stringa_XML = Stringa_XML & "<td>" & HTML_Item & "</td>"
                        Stringa_XML = Stringa_XML & "<td style='float: right;'>€" & Importo & "</td>"
                        Stringa_XML = Stringa_XML & "</tr>"

                    End While
                End If
                ' The ticket reader is closed before the extras reader is opened on the same
                ' connection.
                rsElenco.Close()
                '*********************************************************************************


                '*********************************************************************************************
                '********************************************************************************* EXTRA
                Cd_Magazzino = DLookUpQ("Cd_Magazzino", "Impostazioni_Funzionamento", "(1=1)")
                ' A missing warehouse setting defaults to 0, so the Cd_Magazzino column always
                ' gets a number in the shop and log rows.
                If modCommonFun.Nullo_Vuoto(Cd_Magazzino) Then Cd_Magazzino = 0

                ' The same cart detail rows are read again, this time joined to the shop article
                ' catalogue. Purchase codes found there are handled as extras.
                strSQL = "SELECT Bigliettazione_Carrello_Dett.Codice_Acquisto, Bigliettazione_Carrello_Dett.Data_Validita, Bigliettazione_Carrello_Dett.Importo, Bigliettazione_Carrello_Dett.Notes, " &
                            "Bigliettazione_Carrello_Dett.Cd_Intestazione, Bigliettazione_Carrello_Dett.Cd_Iva, Bigliettazione_Carrello_Dett.Fascia_Ingresso, Bigliettazione_Carrello_Dett.ID, Anagrafica_Articoli.Descrizione " &
                        " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" &
                            " INNER JOIN Anagrafica_Articoli ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Articoli.Codice_Articolo " &
                        " WHERE Bigliettazione_Carrello.Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) &
                        " AND Bigliettazione_Carrello.Codice_Vendita=" & modCommonFun.CChrQ(Codice_Vendita) &
                        " AND Bigliettazione_Carrello.Stato=2"
                rsElenco = GetReaderFromSQL(strSQL, Nothing, 30)
                If rsElenco.HasRows Then
                    While rsElenco.Read
                        'Dati Carrello Dettagli
                        Codice_Acquisto = rsElenco.Item("Codice_Acquisto")

                        DataValidita = rsElenco.Item("Data_Validita")
                        Importo = rsElenco.Item("Importo")
                        Note = rsElenco.Item("Notes")


                        'Dati Intestatario Fattura
                        Cd_Intestazione = rsElenco.Item("Cd_Intestazione")
                        Cd_Iva = rsElenco.Item("Cd_Iva")


                        Fascia_Ingresso = rsElenco.Item("Fascia_Ingresso")
                        ' The detail row ID becomes ID_Dett on the shop row, as with tickets.
                        ID_BarPN = rsElenco.Item("ID")

                        '----------------------------------------------------------------------
                        'INSERIMENTO SULLE PRENOTAZIONI CASSA
                        '*******************************************
                        Select Case Codice_PayP
                            Case "creditomc"
                                '*****************************************
                                'PAGAMENTO CON MONEY CARD
                                MySql = "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Data_Acquisto, Qta, Prezzo_Unitario, " &
                                         "Totale, Pagato, Data_Pagamento, Fatto, Codice_Operatore, Data_Reg, Tipo_Scadenza, " &
                                         "Cd_Intestazione, Sconto, Cd_Magazzino, Codice_Vendita, Codice_PayP, Data_PayP, Cd_Iva, Web_Pren, ID_Dett, Totale_MC)  " &
                                "VALUES(" & modCommonFun.CChrQ(Cd_CliFor) & ", " &
                                    modCommonFun.CChrQ(Codice_Acquisto) & ", " &
                                    modCommonFun.Data_SqlQ(DataReg) & ", " &   '"Data_Acquisto,
                                    "1, " &                        '"Qta
                                    "0, " &                        '"Prezzo_Unitario
                                    "0, " &                    'Totale
                                    "-1, " &                      '"Pagato
                                    modCommonFun.Data_SqlQ(DataReg) & ", " &                  'Data_Pagamento
                                    "1, " &                       '"Fatto
                                    "'WEB', " &         'Codice_Operatore
                                    modCommonFun.Data_SqlQ(DataReg) & ", " &                  'Data_Reg
                                    "0, " &                       '"Tipo_Scadenza
                                    modCommonFun.Num_SqlQ(Cd_Intestazione) & ", " &                       '"Cd_Intestazione
                                    modCommonFun.Num_SqlQ(Importo_MagC) & ", " &                '"Sconto
                                    modCommonFun.Num_SqlQ(Cd_Magazzino) & ", " &               '"Cd_Magazzino
                                    modCommonFun.CChrQ(Codice_Vendita) & ", " &         'Codice_Vendita, 
                                    "Null, " &         'Codice_PayP, 
                                    modCommonFun.Data_SqlQ(Data_PayP) & ", " &          'Data_PayP,
                                    modCommonFun.CChrQ(Cd_Iva) & ", 1, " &                       '"Cd_Iva
                                    modCommonFun.Num_SqlQ(ID_BarPN) & ", " &
                                    modCommonFun.Num_SqlQ(Importo) & ")"
                                RunCommandFromSQL(MySql, Nothing, 30)

                                'AGGIORNO LO SCADUTO NON CONGELATO AGGIUNGENDO IL PAGAMENTO APPENA EFFETTUATO
                                '-----------------------------------------------------------------------------

                                '---------------------------------------------------------------------------------
                                'recupero eventuale ID_Vendita
                                '---------------------------------------------------------------------------------
                                ID_BAR_VENDUTO = DMaxQ("ID", "Gestione_Bar", "Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor))
                                ID_VENDITA_OP = ID_BAR_VENDUTO
                                '---------------------------------------------------------------------------------


                                MySql = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, ID_TipoMC)  " &
                            "VALUES (13, " & modCommonFun.CChrQ(Cd_CliFor) & ", " & modCommonFun.CChrQ(Codice_Acquisto) & ", " & modCommonFun.Num_SqlQ(EMail_PayP) & ", " & modCommonFun.Num_SqlQ(ID_VENDITA_OP) & ", " & modCommonFun.Data_SqlQ(DataReg) & ", " & modCommonFun.Ora_SqlQ(OraReg) & ", 1, " & modCommonFun.Num_SqlQ(Importo) & ", " & modCommonFun.Num_SqlQ(Importo) & "," &
                            "1 ," &
                            "-1 ," &
                            modCommonFun.Data_SqlQ(DataReg) & ", " & modCommonFun.Ora_SqlQ(OraReg) & ", 'WEB', " &
                            modCommonFun.Num_SqlQ(Importo) & ", -1, 0, 0, " & modCommonFun.Num_SqlQ(Cd_Intestazione) & ", " & modCommonFun.CChrQ(Cd_Iva) & ", 0, " & modCommonFun.Num_SqlQ(ID_Tipo_MC) & ")"
                                RunCommandFromSQL(MySql, Nothing, 30)

                                'Blocco il conto prepagato MONEY CARD per l'importo
                                MySql = "UPDATE Gestione_MoneyCard " &
                                " SET Importo_Usato=Importo_Usato+" & modCommonFun.Num_SqlQ(Importo) &
                                " WHERE Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) &
                                " AND Cd_MoneyCard=" & modCommonFun.Num_SqlQ(EMail_PayP)
                                RunCommandFromSQL(MySql, Nothing, 30)


                            Case Else
                                '*****************************************
                                'PAGAMENTO A VISTA
                                MySql = "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Data_Acquisto, Qta, Prezzo_Unitario, " &
                                        "Totale, Pagato, Data_Pagamento, Fatto, Codice_Operatore, Data_Reg, Tipo_Scadenza, " &
                                        "Cd_Intestazione, Sconto, Cd_Magazzino, Codice_Vendita, Codice_PayP, Data_PayP, Cd_Iva, Web_Pren, ID_Dett)  " &
                               "VALUES(" & modCommonFun.CChrQ(Cd_CliFor) & ", " &
                                   modCommonFun.CChrQ(Codice_Acquisto) & ", " &
                                   modCommonFun.Data_SqlQ(DataReg) & ", " &   '"Data_Acquisto,
                                   "1, " &                        '"Qta
                                   modCommonFun.Num_SqlQ(Importo) & ", " &                        '"Prezzo_Unitario
                                   modCommonFun.Num_SqlQ(Importo) & ", " &                    'Totale
                                   "-1, " &                      '"Pagato
                                   modCommonFun.Data_SqlQ(DataReg) & ", " &                  'Data_Pagamento
                                   "1, " &                       '"Fatto
                                   "'WEB', " &         'Codice_Operatore
                                   modCommonFun.Data_SqlQ(DataReg) & ", " &                  'Data_Reg
                                   "0, " &                       '"Tipo_Scadenza
                                       modCommonFun.Num_SqlQ(Cd_Intestazione) & ", " &                       '"Cd_Intestazione
                                       modCommonFun.Num_SqlQ(Importo_MagC) & ", " &                '"Sconto
                                   modCommonFun.Num_SqlQ(Cd_Magazzino) & ", " &               '"Cd_Magazzino
                                   modCommonFun.CChrQ(Codice_Vendita) & ", " &         'Codice_Vendita, 
                                   modCommonFun.CChrQ(Codice_PayP) & ", " &         'Codice_PayP, 
                                   modCommonFun.Data_SqlQ(Data_PayP) & ", " &          'Data_PayP,
                                   modCommonFun.CChrQ(Cd_Iva) & ", 1, " &                       '"Cd_Iva
                                   modCommonFun.Num_SqlQ(ID_BarPN) & ")"
                                RunCommandFromSQL(MySql, Nothing, 30)
                        End Select

                        ' The highest PN_Movimenti ID of Tipologia 5 for this client becomes IDRif
                        ' in the log row. The movements written here use Tipologia 13, so they do
                        ' not change this value.
                        MyReturnValue = DMaxQ("ID", "PN_Movimenti", "Codice_Cliente=" & modCommonFun.CChrQ(Cd_CliFor) & " And Tipologia=5")

                        'Tracciamento LOG noleggio articoli
                        '----------------------------------------------------------------------
                        MySql = "INSERT INTO Log_Noleggi_Articoli (Tipo_Op, Codice_Articolo, Data_Op, Ora_Op, Codice_Operatore, IDRif, Cd_Magazzino, Fascia_Ingresso)  " &
                        "VALUES (0, " & modCommonFun.CChrQ(Codice_Acquisto) & ", " & Data_SqlQ(DataValidita) & ", " & Ora_SqlQ(OraReg) & ", " & "'WEB', " & modCommonFun.Num_SqlQ(MyReturnValue) & ", " & modCommonFun.Num_SqlQ(Cd_Magazzino) & ", " & modCommonFun.Num_SqlQ(Fascia_Ingresso) & ")"
                        RunCommandFromSQL(MySql, Nothing, 30)


                        ' Extras are listed with an "Extra:" prefix and no validity dates, unlike
                        ' tickets.
                        HTML_Item = "Extra: " & rsElenco.Item("Descrizione")

                        Importo = Conversione_Euro_Dett(Importo)
                        TotaleVendita = TotaleVendita + Importo
                        Importo = FormatNumber(Importo, 2, Microsoft.VisualBasic.TriState.UseDefault,
                                                     Microsoft.VisualBasic.TriState.UseDefault,
                                                      Microsoft.VisualBasic.TriState.UseDefault)

                        Stringa_XML = Stringa_XML & "<tr style='font-weight: bold;'>"
                        Stringa_XML = Stringa_XML & "<td>" & HTML_Item & "</td>"
                        Stringa_XML = Stringa_XML & "<td style='float: right;'>€" & Importo & "</td>"
                        Stringa_XML = Stringa_XML & "</tr>"

                    End While
                End If
                rsElenco.Close()
                '*********************************************************************************


                TotaleVendita = FormatNumber(TotaleVendita, 2, Microsoft.VisualBasic.TriState.UseDefault,
                                             Microsoft.VisualBasic.TriState.UseDefault,
                                              Microsoft.VisualBasic.TriState.UseDefault)

                Stringa_XML = Stringa_XML & "<tr style='font-weight: bold;'>"
                Stringa_XML = Stringa_XML & "<td>Totale</td>"
                Stringa_XML = Stringa_XML & "<td style='float: right;'>€" & TotaleVendita & "</td>"
                Stringa_XML = Stringa_XML & "</tr>"
                Stringa_XML = Stringa_XML & "</table>"
                Stringa_XML = Stringa_XML & "<hr>"


                Stringa_XML = Stringa_XML & "<br>"
                Stringa_XML = Stringa_XML & "<h3>Intestato a</h3>"
                ' + binds tighter than &, so the running string and the first name are joined
                ' first. The surname then follows after a space.
                Stringa_XML = Stringa_XML + Nome_Cliente & " " & Cognome_Cliente
                Stringa_XML = Stringa_XML & "<br>"
                Stringa_XML = Stringa_XML + Email_Cliente
                Stringa_XML = Stringa_XML & "<br>"
                Stringa_XML = Stringa_XML + Indirizzo_Cliente

                ' The issuer block uses Cd_Intestazione as last assigned by the detail loops,
                ' meaning the value from the last extra or, if there were none, the last ticket.
                MyReturnValue = DLookUpQ("Descrizione", "Anagrafica_Intestazioni_FA", "Cd_Intestazione=" & Num_SqlQ(Cd_Intestazione))
                ' Line feeds in the stored issuer description become HTML line breaks, so
                ' multi-line headings keep their layout in the receipt.
                MyReturnValue = Replace(MyReturnValue, vbLf, "<br>")
                Stringa_XML = Stringa_XML & "<h3>Emesso da</h3>"
                Stringa_XML = Stringa_XML + MyReturnValue

                Stringa_XML = Stringa_XML & "</div>"
                Stringa_XML = Stringa_XML & "</body>]]>"
                Stringa_XML = Stringa_XML & "</BODY>"
            End If 'SE TUTTO OK SUL CARRELLO
            ' Commit runs whenever no exception occurred, including after a failed check. Writes
            ' made before that check, such as expiry marking, are kept.
            TransGlob.Commit()

        Catch ex As Exception
            ' Any exception marks the result as failed. The message is written to the log together
            ' with the function name and Err.Number.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            MySql = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(MySql)

        Finally


            '-----------------------------------------------
            'AL TERMINE DELLE OPERAZIONI DI CONFERMA ACQUISTO E INVIO EMAIL
            Stringa_XML = Stringa_XML & "</BODYHTML>"

            'OGGETTO MAIL
            Stringa_XML = Stringa_XML & "<OGGETTO><![CDATA[" & StringaZeroSeNullo(OggettoMail) & "]]></OGGETTO>"

            'EMAIL CLIENTE
            Stringa_XML = Stringa_XML & "<EMAILCLIENTE><![CDATA[" & modCommonFun.StringaZeroSeNullo(Email_Cliente) & "]]></EMAILCLIENTE>" 'ATTENZIONE

            'EMAIL CENTRO
            Stringa_XML = Stringa_XML & "<EMAILCENTRO><![CDATA[" & modCommonFun.StringaZeroSeNullo(Email) & "]]></EMAILCENTRO>" 'ATTENZIONE

            'AGGIUNGO GLI ELEMENTI GENERALI DI RITORNO
            Stringa_XML = Stringa_XML & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"

            ' ERRMSG is empty on success, since MsgErrore is reset to Nothing at the start. On
            ' failure it carries the check message or the exception text.
            Stringa_XML = Stringa_XML & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            Stringa_XML = Stringa_XML & "</PAGAMENTO>"
            ' The function's return value is set inside Finally, so it is set on every path
            ' through the Try.
            Pagamento_Transazione = Stringa_XML

            rsElenco = Nothing
            ' Closing the shared connection ends this call's use of it. The next call reopens it
            ' in the check at the start of the method.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
            'fine finally
        End Try
    End Function
End Class
