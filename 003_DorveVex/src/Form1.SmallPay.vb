' Drives a sale's instalment plan on a remote payment service through one dispatcher,
' Gestione_SmallPay, whose op code picks the action: create recurrences for queued sales (1, 10),
' check or delete a recurrence's instalments (2, 5, 22), copy the service's states back into the
' sale and payment tables (6, 7, 8), or regenerate a first payment (11). Every call follows the
' same path: a getSHA1Hash value built from the sale id, domain, service code and
' uniqueId_SmallPay signs a JSON body, SendRequest posts it, and a reply holding an "error" key is
' logged as a failure. The sales to handle are queued in wTmp_VenditeIncas, which ops 1 and 10
' refill with one sale when IDRifTrans is not 0, ops 6 and 7 refill from sales already linked to
' the service, and op 8 reads as it stands. A failing sale does not stop the loop over the others,
' but any exception ends the call with -1.
Imports System.Data.SqlClient

Imports System.Security.Cryptography
Imports System.Text


Imports System.Web.Script.Serialization
Imports System.Data
Imports DorveVex.modGeneral

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns 0, the default of the Integer result, when no step records a failure; -1 marks a
    ''' missing setting, a service error, an empty reply or an exception, -100 a recurrence in the
    ''' wrong activation state for op 2 or 22, and -101 an instalment no longer DA PAGARE for op 5.
    ''' IDRifRata is read only by op 5, and Codice_Operatore only by the status sync, where op 7
    ''' replaces it.
    ''' </summary>
    Function Gestione_SmallPay(ByVal op As Integer, ByVal IDRifTrans As Long, ByVal IDRifRata As Long, ByVal Codice_Operatore As String) As Integer
        ' Stato_SmallPay_DB holds the state stored for the current sale, compared with the state
        ' the service reports; Esito_Transazione decides whether op 1 and 10 send a request. All
        ' locals here are shared by every branch of the Select below.
        Dim Stato_SmallPay_DB As Integer, Esito_Transazione As Boolean

        ' WhereOp stays Nothing unless a session filter applies, and concatenating Nothing adds no
        ' text, so the queue query is then unfiltered; with ID_Sessione 7 it becomes " WHERE
        ' ID_Sessione=7".
        Dim WhereOp As String
        Dim Transaction_Id_IN As String
        Dim Descrizione As String, CodiceCliente As String, Cognome As String, Nome As String, Ragione_Sociale As String, PartitaIva As String
        Dim Tipo_Scadenza As Integer, Operatore_Pagamento As String, Cd_Iva As String
        Dim Mail_Address As String, MailBody As String
        Dim ImportoVendita As Decimal, ImportoFirstRata As Decimal
        Dim ImportoVenditaCents As Decimal, ImportoFirstRataCents As Decimal
        Dim NumeroRate As Integer, NumeroRate_SmallPay As Integer, Result As Boolean
        Dim Servizio As String
        ' connStr receives the connection string handed to the external program started after a
        ' mail is queued.
        Dim connStr As String
        Dim tokenSmallPay As String
        Dim IDTrans As Integer, ID_SmallPay_Rata As Integer, ID_SmallPay_DB As Integer
        ' Esito_Negativo records a failed precondition in ops 2, 5 and 22, so the delete request
        ' that follows is skipped.
        Dim StatoPagamento As String, Esito_Negativo As Boolean
        Dim reader1 As SqlDataReader

        ' Any exception in any branch lands in the single Catch at the end, which logs it and
        ' returns -1.
        Try

            Select Case op

                ' Ops 1 and 10 send one recurrence request per queued sale and, on success, link
                ' the sale to the service, queue a notification mail holding the payment link and
                ' run an external program. Op 10 can restrict the queue to the current session; op
                ' 1 reads every queued row.
                Case 1, 10
                    ' A non-zero IDRifTrans empties wTmp_VenditeIncas and inserts that sale
                    ' through wTmp_VenditeIncas_SQL before the queue is read; with 0 the queue is
                    ' read as it already stands.
                    If Nullo_Vuoto(IDRifTrans) = False And IDRifTrans <> 0 Then

                        strSQL = "DELETE FROM wTmp_VenditeIncas "
                        RunCommandFromSQL(strSQL, 30)
                        strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione) " _
                            & " SELECT " & Num_SqlQ(IDRifTrans)
                        RunCommandFromSQL(strSQL, 30)

                    End If

                    ' Only op 10 filters by session, and only when ID_Sessione is set and not 0.
                    If op = 10 And Nullo_Vuoto(ID_Sessione) = False And ID_Sessione <> 0 Then

                        WhereOp = " WHERE ID_Sessione=" & ID_Sessione

                    End If

                    Dim reader As SqlDataReader

                    strSQL = "SELECT Cd_Transazione, Cd_Intestazione " _
                        & " FROM wTmp_VenditeIncas " & WhereOp
                    reader = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)

                    ' The outer reader stays open through the whole loop while nested readers and
                    ' commands run on the same connection, including the delete of the current
                    ' sale's row from this very table.
                    Do While reader.Read

                        ' IDRifTrans is reused as the current sale's id, so from here on it no
                        ' longer holds the caller's argument.
                        IDRifTrans = reader("Cd_Transazione")

                        ' Descrizione is built by appending, and Esito_Transazione decides whether
                        ' the request is sent, so both start fresh for each sale. So do the client's
                        ' code, names and address: a sale without a client found has none.
                        Descrizione = ""
                        Esito_Transazione = True
                        CodiceCliente = ""
                        Cognome = ""
                        Nome = ""
                        Mail_Address = ""
                        Servizio = ""

                        strSQL = "SELECT Codice_Cliente, Data_Transazione, DesVendita, ID_SmallPay, Stato_SmallPay " _
                            & " FROM Gestione_Vendite " _
                            & "  WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                        ' Reads the sale's client, description and any service link already
                        ' stored; with several rows each DesVendita is appended with a trailing
                        ' space, so "Quota" and "Corso" give "Quota Corso ".
                        reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                        If reader1.HasRows Then

                            Do While reader1.Read

                                If IsDBNull(reader1("Codice_Cliente")) = False Then CodiceCliente = reader1("Codice_Cliente")
                                If IsDBNull(reader1("DesVendita")) = False Then _
                                    Descrizione = Descrizione & reader1("DesVendita") & " "
                                If IsDBNull(reader1("ID_SmallPay")) = False Then _
                                    Transaction_Id_IN = reader1("ID_SmallPay")
                                If IsDBNull(reader1("Stato_SmallPay")) = False Then Stato_SmallPay_DB = reader1("Stato_SmallPay")

                            Loop

                        End If

                        ' Each nested reader is closed and cleared before the next query reuses
                        ' reader1 on the connection.
                        reader1.Close()
                        reader1 = Nothing

                        '
                        ' verifica se la vendita è a credito a scadenza e l'importo in caso affermativo
                        '
                        Dim flexPay As Boolean = False

                        ' flexPay is set when the sale has Tipologia 1 and its linked
                        ' Gestione_Iscrizioni row has Rinnovo_Aut not 0 and NRinnovo_Aut 0; only
                        ' the existence of a row matters, so TOP 1 is enough.
                        strSQL = "SELECT TOP 1 Cd_Transazione " _
                            & " FROM Gestione_Vendite INNER JOIN Gestione_Iscrizioni ON Gestione_Vendite.Codice=Gestione_Iscrizioni.Cd_Iscrizione " _
                            & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) _
                            & " AND Gestione_Vendite.Tipologia=1" _
                            & " AND Gestione_Iscrizioni.Rinnovo_Aut<>0 AND Gestione_Iscrizioni.NRinnovo_Aut=0"
                        reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                        If reader1.HasRows Then flexPay = True
                        reader1.Close()
                        reader1 = Nothing

                        ' The amount sent is the sum of Costo_Pagamento over the sale's payment
                        ' rows whose payment type has Tipo_Integrazione 4, the same filter used
                        ' for the count and the service code below; rows of 30, 30 and 40 give
                        ' 100.
                        strSQL = " SELECT SUM(Costo_Pagamento) AS Importo" _
                            & " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " _
                            & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) _
                            & " AND Tipo_Integrazione=4"
                        reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                        If reader1.HasRows Then

                            Do While reader1.Read

                                If IsDBNull(reader1("Importo")) = False Then _
                                    ImportoVendita = reader1("Importo")

                            Loop

                        End If

                        reader1.Close()
                        reader1 = Nothing

                        ' Without flexPay the plan mirrors the stored rows: their count becomes
                        ' totalRecurrences and nothing is charged up front, so three rows give 3
                        ' recurrences and a first payment of 0.
                        If flexPay = False Then

                            strSQL = " SELECT Count(*) AS NumRate" _
                                & " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " _
                                & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) _
                                & " AND Tipo_Integrazione=4"
                            reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                            If reader1.HasRows Then

                                Do While reader1.Read

                                    If IsDBNull(reader1("NumRate")) = False Then _
                                        NumeroRate = reader1("NumRate")

                                Loop

                            End If

                            reader1.Close()
                            reader1 = Nothing

                            If NumeroRate > 0 Then

                                If NumeroRate = 1 Then

                                    NumeroRate_SmallPay = 1
                                    ImportoFirstRata = 0

                                Else

                                    NumeroRate_SmallPay = NumeroRate
                                    ImportoFirstRata = 0

                                End If

                            End If

                        Else

                            ' With flexPay the service gets 2 recurrences and a first payment
                            ' equal to the whole amount, so a total of 100 is sent as both
                            ' totalAmount and firstPaymentAmount.
                            NumeroRate_SmallPay = 2
                            ImportoFirstRata = ImportoVendita

                        End If

                        ' Both amounts go through Conversione_Euro_Dett, are formatted with two
                        ' decimals and have any comma stripped before they are placed in the JSON
                        ' as totalAmount and firstPaymentAmount.
                        ImportoVenditaCents = Format(Conversione_Euro_Dett(ImportoVendita, 0), "###0.00")
                        ImportoVenditaCents = Replace(ImportoVenditaCents, ",", "")

                        ImportoFirstRataCents = Format(Conversione_Euro_Dett(ImportoFirstRata, 0), "###0.00")
                        ImportoFirstRataCents = Replace(ImportoFirstRataCents, ",", "")

                        ' The service code comes from the first matching payment type; when a sale
                        ' mixes several types only one code is sent.
                        strSQL = " SELECT TOP 1 Tabella_Pagamento.Servizio_SmallPay " _
                            & " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " _
                            & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) _
                            & " AND Tipo_Integrazione=4"
                        reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                        If reader1.HasRows Then

                            Do While reader1.Read

                                If IsDBNull(reader1("Servizio_SmallPay")) = False Then _
                                    Servizio = reader1("Servizio_SmallPay")

                            Loop

                        End If

                        reader1.Close()
                        reader1 = Nothing

                        ' A missing service code marks the sale as not sendable and sets the
                        ' result to -1, but the client lookup still runs, so a missing address is
                        ' logged in the same pass.
                        If Nullo_Vuoto(Servizio) = True Then

                            WriteToFile(Now.ToString & " - Servizio Small Pay non specificato per la modalità di pagamento" & vbCrLf, LogFile)
                            Gestione_SmallPay = -1

                            Esito_Transazione = False

                        End If

                        strSQL = "SELECT Cognome, Nome, EMail, Cognome_G, Nome_G " _
                            & " FROM Anagrafica_Clienti " _
                            & " WHERE Codice_Cliente=" & CChrQ(CodiceCliente)
                        ' Reads the payer's names and address; Cognome_G and Nome_G are held as
                        ' Ragione_Sociale and PartitaIva for the substitution below.
                        reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                        If reader1.HasRows Then

                            Do While reader1.Read

                                If IsDBNull(reader1("Cognome")) = False Then Cognome = reader1("Cognome")
                                If IsDBNull(reader1("Nome")) = False Then Nome = reader1("Nome")
                                If IsDBNull(reader1("EMail")) = False Then
                                    Mail_Address = reader1("EMail")
                                Else
                                    Mail_Address = ""
                                End If
                                If IsDBNull(reader1("Cognome_G")) = False Then
                                    Ragione_Sociale = reader1("Cognome_G")
                                Else
                                    Ragione_Sociale = ""
                                End If
                                If IsDBNull(reader1("Nome_G")) = False Then
                                    PartitaIva = reader1("Nome_G")
                                Else
                                    PartitaIva = ""
                                End If

                            Loop

                        End If

                        reader1.Close()
                        reader1 = Nothing

                        ' Without an e-mail address the sale is logged with the client's code and
                        ' names, the result becomes -1 and the request is not sent; the address is
                        ' both the payer's eMailAddress and the recipient of the payment link
                        ' mailed after success.
                        If Nullo_Vuoto(Mail_Address) = True Then

                            WriteToFile(Now.ToString & " - Indirizzo email mancante per l'utente " & CodiceCliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                            Gestione_SmallPay = -1
                            Esito_Transazione = False

                        End If

                        ' When both Cognome_G and Nome_G hold values they replace the payer's last
                        ' and first name in the request and in later log lines; with only one of
                        ' them filled the personal names are kept.
                        If Nullo_Vuoto(Ragione_Sociale) = False And Nullo_Vuoto(PartitaIva) = False Then

                            Cognome = Ragione_Sociale
                            Nome = PartitaIva

                        End If

                        ' Only a sale that passed both checks is sent; a skipped or failed sale
                        ' stays in the queue, because only a successful send deletes its row.
                        If Esito_Transazione = True Then

                            ' si genera il messaggio in formato json e si imposta la richiesta
                            tokenSmallPay = getSHA1Hash("paymentId=" & IDRifTrans & "domain=" & Dominio_SmallPay & "serviceSmallpay=" & Servizio & "uniqueId=" & uniqueId_SmallPay)
                            Dim json_serializer_1 As New JavaScriptSerializer
                            ' The body is built as a one-element list of dictionaries, nested
                            ' dictionaries becoming nested JSON objects, and the list brackets are
                            ' removed after serialising.
                            Dim oRootObject_1 As New List(Of Dictionary(Of String, Object))
                            Dim oChildRow_1 As Dictionary(Of String, Object) = Nothing

                            oChildRow_1 = New Dictionary(Of String, Object)

                            ' The description is cut to its first 120 characters; Strings.Left
                            ' returns shorter text unchanged.
                            Descrizione = Strings.Left(Descrizione, 120)

                            Dim merchantInfo_1 As Dictionary(Of String, Object) = Nothing

                            merchantInfo_1 = New Dictionary(Of String, Object)
                            merchantInfo_1.Add("idMerchant", Merchant_SmallPay)
                            merchantInfo_1.Add("hashPass", tokenSmallPay)
                            oChildRow_1.Add("merchantInfo", merchantInfo_1)

                            Dim oPayer As Dictionary(Of String, Object) = Nothing

                            oPayer = New Dictionary(Of String, Object)
                            ' Payer names follow the substitution above, so a company's Cognome_G
                            ' goes into lastName and its Nome_G into firstName.
                            oPayer.Add("firstName", Nome)
                            oPayer.Add("lastName", Cognome)
                            oPayer.Add("eMailAddress", Mail_Address)
                            oChildRow_1.Add("payer", oPayer)

                            oChildRow_1.Add("serviceSmallpay", Servizio)
                            oChildRow_1.Add("totalRecurrences", NumeroRate_SmallPay)
                            oChildRow_1.Add("totalAmount", ImportoVenditaCents)
                            oChildRow_1.Add("firstPaymentAmount", ImportoFirstRataCents)
                            oChildRow_1.Add("description", Descrizione)
                            oChildRow_1.Add("redirectUrl", "https://www.return-page.example/")
                            ' modifyInstallments is sent as the text "false", not a JSON boolean,
                            ' and FlexPay likewise as the text "true" only when flexPay is set;
                            ' otherwise that key is absent.
                            oChildRow_1.Add("modifyInstallments", "false")
                            If flexPay = True Then

                                oChildRow_1.Add("FlexPay", "true")

                            End If

                            oRootObject_1.Add(oChildRow_1)

                            Dim jsonString_1 As String
                            ' Serialize yields an array like [{"merchantInfo":{...},...}]; the two
                            ' checks below drop the first and last character so the service
                            ' receives the bare object. Mid from position 2 with length Len(s)
                            ' simply runs to the end.
                            jsonString_1 = json_serializer_1.Serialize(oRootObject_1)

                            If Strings.Left(jsonString_1, 1) = "[" Then

                                jsonString_1 = Mid(jsonString_1, 2, Len(jsonString_1))

                            End If

                            If Strings.Right(jsonString_1, 1) = "]" Then

                                jsonString_1 = Mid(jsonString_1, 1, Len(jsonString_1) - 1)

                            End If

                            ' The log keeps the full request body, with every occurrence of the
                            ' hash replaced by "***".
                            WriteToFile(Now.ToString & " - nuova vendita: " & IDRifTrans & " - " & Replace(jsonString_1, tokenSmallPay, "***") & vbCrLf, LogFile)

                            ' The recurrence is addressed by the sale id in the URL path, under
                            ' the configured base URL and domain.
                            Dim requestUri = BaseUrl_SmallPay & "public/api/sites/" & Dominio_SmallPay & "/recurrences/" & IDRifTrans
                            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonString_1)
                            ' SendRequest is called with method POST and content type
                            ' application/json on the UTF-8 bytes; an empty reply is counted as a
                            ' failure (-1) below with no log line from this function.
                            Dim Answer As String = SendRequest(requestUri, data, "application/json", "POST", "")

                            If Nullo_Vuoto(Answer) = False Then

                                Dim oRootObject_2 As Object

                                ' The reply is parsed into a dictionary held as Object, so its
                                ' members are reached by late binding; any "error" key, whatever
                                ' its value, means failure.
                                oRootObject_2 = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Answer)
                                If oRootObject_2.ContainsKey("error") Then

                                    Result = False

                                Else

                                    Result = True

                                End If

                                If Result = False Then

                                    ' Failure replies are read for status and error; a status of
                                    ' "Validation Error" takes its detail from errorsDescription,
                                    ' any other from message, and all three go into one log line.
                                    Dim status As String = oRootObject_2("status")
                                    Dim error_message As String = oRootObject_2("error")
                                    Dim validation_error As String

                                    If status = "Validation Error" Then

                                        validation_error = oRootObject_2("errorsDescription")

                                    Else

                                        validation_error = oRootObject_2("message")

                                    End If

                                    WriteToFile(Now.ToString & " - Errore: " & status & " " & validation_error & " " & error_message & vbCrLf, LogFile)

                                    WriteToFile(Now.ToString & " - Errore sulla vendita " & IDRifTrans & " dell'utente " & CodiceCliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                                    Gestione_SmallPay = -1

                                End If

                                If Result = True Then

                                    ' On success operationId, as text, becomes the sale's
                                    ' ID_SmallPay and its state is set to 1; ops 6 and 7 later
                                    ' queue only sales with a non-null ID_SmallPay in state 1, 2
                                    ' or 3, so this link is what brings the sale into the status
                                    ' sync.
                                    Dim ID_SmallPay As String = CStr(oRootObject_2("operationId"))
                                    Dim PaymentUrl As String = oRootObject_2("paymentUrl")

                                    ' aggiornamento del record
                                    strSQL = "UPDATE Gestione_Vendite " _
                                        & " SET ID_SmallPay=" & CChrQ(ID_SmallPay) _
                                        & ", Stato_SmallPay=1 " _
                                        & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    RunCommandFromSQL(strSQL, 30)

                                    ' rimozione della vendita dalla tabella wTmp_VenditeIncas
                                    strSQL = "DELETE FROM wTmp_VenditeIncas " _
                                        & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    ' Removing the sale from the queue after the update means a
                                    ' later run over the same queue meets only the sales that were
                                    ' not sent.
                                    RunCommandFromSQL(strSQL, 30)

                                    ' invio della mail di notificazione
                                    Dim Messaggio As String = "acquisto di beni e/o servizi con pagamento dilazionato ricorrente tramite Carta di Credito"

                                    ' creazione della mail
                                    MailBody = PaymentUrl

                                    ' aggiunta della mail alla tabella wTmp_Mailing
                                    strSQL = "DELETE FROM wTmp_Mailing"
                                    ' wTmp_Mailing is emptied before each mail and the new message
                                    ' is inserted through wTmp_Mailing_SQL, one sale at a time.
                                    RunCommandFromSQL(strSQL, 30)

                                    strSQL = "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Oggetto_Messaggio, Testo_Messaggio, EMail, Conferma, Formato_Messaggio) VALUES (" _
                                        & CChrQ(CodiceCliente) _
                                        & ", " & CChrQ(Messaggio) _
                                        & ", " & CChrQ(MailBody) _
                                        & ", " & CChrQ(Mail_Address) & ", 1, 1)"
                                    ' Conferma and Formato_Messaggio are both stored as 1; the
                                    ' subject is the fixed Messaggio text and the body is only the
                                    ' payment URL.
                                    RunCommandFromSQL(strSQL, 30)

                                    Dim poz_1 As Integer
                                    ' connStr is ConnString cut just before
                                    ' ";MultipleActiveResultSets=True", dropping that option and
                                    ' anything after it:
                                    ' "Server=a;Database=b;MultipleActiveResultSets=True" becomes
                                    ' "Server=a;Database=b".
                                    poz_1 = InStr(ConnString, ";MultipleActiveResultSets=True")
                                    If poz_1 > 0 Then

                                        connStr = Strings.Left(ConnString, poz_1 - 1)

                                    End If

                                    Dim psInfo As New ProcessStartInfo
                                    ' The program is started from the application's own folder,
                                    ' after the mail row is written, with the connection string as
                                    ' its only argument; the surrounding quotes keep spaces in it
                                    ' from splitting the argument.
                                    psInfo.FileName = IO.Path.Combine(Application.StartupPath, "RentaFen.exe")
                                    psInfo.Arguments = """" + connStr + """"
                                    psInfo.UseShellExecute = False
                                    psInfo.WindowStyle = ProcessWindowStyle.Normal

                                    Dim p2 As Process = Process.Start(psInfo)
                                    ' The loop blocks this thread until the program exits: each
                                    ' WaitForExit(10000) waits up to 10 seconds, and between waits
                                    ' the process is refreshed and written to the console as
                                    ' Running or Not Responding. The next queued sale is handled
                                    ' only afterwards.
                                    Do
                                        If Not p2.HasExited Then
                                            'Refresh the current process property values.
                                            p2.Refresh()

                                            If p2.Responding Then
                                                Console.WriteLine("Status = Running")
                                            Else
                                                Console.WriteLine("Status = Not Responding")
                                            End If
                                        End If
                                    Loop Until p2.WaitForExit(10000)

                                    Dim ExitCode As Integer = p2.ExitCode

                                End If ' Fine verifica

                            Else

                                Gestione_SmallPay = -1

                            End If

                        End If

                    Loop

                    reader.Close()
                    reader = Nothing

                ' Ops 2, 5 and 22 first fetch the recurrence of sale IDRifTrans from the service;
                ' op 2 then only checks that it is still being activated, op 5 deletes one unpaid
                ' instalment and op 22 deletes every unpaid instalment of an activated recurrence.
                ' None of them writes to the local tables.
                Case 2, 5, 22

                    Dim json_serializer_2G As New JavaScriptSerializer
                    Dim oRootObject_2G As New List(Of Dictionary(Of String, Object))
                    Dim oChildRow_2G As Dictionary(Of String, Object) = Nothing
                    Dim json_serializer_2G1 As New JavaScriptSerializer

                    IDTrans = IDRifTrans
                    ' This hash leaves the service empty, so the hashed text reads
                    ' "...serviceSmallpay=uniqueId=..." with the two labels adjacent.
                    tokenSmallPay = getSHA1Hash("paymentId=" & IDTrans & "domain=" & Dominio_SmallPay & "serviceSmallpay=uniqueId=" & uniqueId_SmallPay)

                    oChildRow_2G = New Dictionary(Of String, Object)
                    ' The retrieve body holds idMerchant and hashPass at top level, while the
                    ' create and delete bodies nest them under merchantInfo.
                    oChildRow_2G.Add("idMerchant", Merchant_SmallPay)
                    oChildRow_2G.Add("hashPass", tokenSmallPay)
                    oRootObject_2G.Add(oChildRow_2G)

                    Dim jsonString_2G As String
                    jsonString_2G = json_serializer_2G.Serialize(oRootObject_2G)

                    If Strings.Left(jsonString_2G, 1) = "[" Then

                        jsonString_2G = Mid(jsonString_2G, 2, Len(jsonString_2G))

                    End If

                    If Strings.Right(jsonString_2G, 1) = "]" Then

                        jsonString_2G = Mid(jsonString_2G, 1, Len(jsonString_2G) - 1)

                    End If

                    Dim requestUri_2G = BaseUrl_SmallPay & "public/api/sites/" & Dominio_SmallPay & "/retrieveRecurrences/" & IDTrans
                    Dim data_2G As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonString_2G)
                    ' Ops 6, 7 and 8 call the same retrieve endpoint with the same kind of body
                    ' for each queued sale.
                    Dim Answer_2G As String = SendRequest(requestUri_2G, data_2G, "application/json", "POST", "")

                    Dim StatoPagamento_5 As String

                    If Nullo_Vuoto(Answer_2G) = False Then

                        Dim oRootObject_2G2 As Object

                        ' A second serializer parses this reply and is reused for the replies of
                        ' the delete calls below.
                        oRootObject_2G2 = json_serializer_2G1.Deserialize(Of Dictionary(Of String, Object))(Answer_2G)
                        If oRootObject_2G2.ContainsKey("error") Then

                            Result = False

                        Else

                            Result = True

                        End If

                        If Result = False Then

                            Dim status As String = oRootObject_2G2("status")
                            Dim error_message As String = oRootObject_2G2("error")
                            Dim validation_error As String

                            If status = "Validation Error" Then

                                validation_error = oRootObject_2G2("errorsDescription")

                            Else

                                validation_error = oRootObject_2G2("message")

                            End If

                            WriteToFile(Now.ToString & " - Errore: " & status & " " & validation_error & " " & error_message & vbCrLf, LogFile)

                            WriteToFile(Now.ToString & " - Errore sulla vendita " & IDTrans & " dell'utente " & CodiceCliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                            Gestione_SmallPay = -1

                        End If

                        If Result = True Then

                            ' The recurrence's overall status text is kept in StatoPagamento for
                            ' the op 2 and op 22 checks.
                            StatoPagamento = oRootObject_2G2("status").ToString()

                            ' Op 2 is a check only: it returns -100 unless the status is exactly
                            ' "IN ATTIVAZIONE", and returns 0 without contacting the service again
                            ' when it is.
                            If op = 2 AndAlso StatoPagamento <> "IN ATTIVAZIONE" Then

                                Esito_Negativo = True

                                WriteToFile(Now.ToString & " - Impossibile eliminare una vendita che non è in stato IN ATTIVAZIONE - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                Gestione_SmallPay = -100

                            End If

                            ' Op 5 maps the local instalment IDRifRata of sale IDRifTrans to the
                            ' service's installmentId held in its ID_SmallPay column; when the row
                            ' or the column is missing, ID_SmallPay_Rata stays 0.
                            If op = 5 Then

                                strSQL = " SELECT Gestione_Pagamenti.ID_SmallPay, Tabella_Pagamento.Servizio_SmallPay " _
                                    & " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " _
                                    & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) _
                                    & " AND ID=" & Num_SqlQ(IDRifRata)
                                reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                                If reader1.HasRows Then

                                    Do While reader1.Read

                                        If IsDBNull(reader1("ID_SmallPay")) = False Then _
                                            ID_SmallPay_Rata = reader1("ID_SmallPay")
                                        If IsDBNull(reader1("Servizio_SmallPay")) = False Then _
                                            Servizio = reader1("Servizio_SmallPay")

                                    Loop

                                End If

                                reader1.Close()
                                reader1 = Nothing

                                ' The reply's installments list is scanned for that id and the
                                ' first match decides: any status other than "DA PAGARE" gives
                                ' -101 and blocks the delete. When no installment matches, nothing
                                ' is blocked and the delete is still sent.
                                For i_2G = 0 To oRootObject_2G2("installments").count - 1

                                    StatoPagamento_5 = oRootObject_2G2("installments")(i_2G)("transactionStatus")
                                    ID_SmallPay_DB = oRootObject_2G2("installments")(i_2G)("installmentId")

                                    If ID_SmallPay_DB = ID_SmallPay_Rata Then

                                        If StatoPagamento_5 <> "DA PAGARE" Then

                                            Esito_Negativo = True

                                            WriteToFile(Now.ToString & " - Impossibile eliminare una rata che non sia in stato DA PAGARE - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                            Gestione_SmallPay = -101
                                            Exit For

                                        Else

                                            Exit For

                                        End If
                                    End If

                                Next

                            End If

                            ' The delete is signed with a hash whose paymentId and service are
                            ' both empty, unlike the per-sale hashes above.
                            If op = 5 And Esito_Negativo = False Then

                                tokenSmallPay = getSHA1Hash("paymentId=" & "domain=" & Dominio_SmallPay & "serviceSmallpay=" & "uniqueId=" & uniqueId_SmallPay)

                                Dim json_serializer_2 As New JavaScriptSerializer
                                Dim oRootObject_2 As New List(Of Dictionary(Of String, Object))

                                Dim oChildRow_2 As Dictionary(Of String, Object) = Nothing

                                oChildRow_2 = New Dictionary(Of String, Object)

                                Dim merchantInfo_2 As Dictionary(Of String, Object) = Nothing

                                merchantInfo_2 = New Dictionary(Of String, Object)
                                merchantInfo_2.Add("idMerchant", Merchant_SmallPay)
                                merchantInfo_2.Add("hashPass", tokenSmallPay)
                                oChildRow_2.Add("merchantInfo", merchantInfo_2)

                                ' The body carries merchantInfo and an installments array with one
                                ' object, giving
                                ' {"merchantInfo":{...},"installments":[{"installmentId":42}]}
                                ' once the outer brackets are stripped.
                                Dim installments_2 As New List(Of Dictionary(Of String, Object))

                                Dim oPayer_2 As Dictionary(Of String, Object) = Nothing

                                oPayer_2 = New Dictionary(Of String, Object)
                                oPayer_2.Add("installmentId", ID_SmallPay_Rata)

                                installments_2.Add(oPayer_2)
                                oChildRow_2.Add("installments", installments_2)

                                oRootObject_2.Add(oChildRow_2)

                                Dim jsonString_2 As String
                                jsonString_2 = json_serializer_2.Serialize(oRootObject_2)

                                If Strings.Left(jsonString_2, 1) = "[" Then

                                    jsonString_2 = Mid(jsonString_2, 2, Len(jsonString_2))

                                End If

                                If Strings.Right(jsonString_2, 1) = "]" Then

                                    jsonString_2 = Mid(jsonString_2, 1, Len(jsonString_2) - 1)

                                End If

                                WriteToFile(Now.ToString & " - elimina rata della vendita: " & IDTrans & " - " & Replace(jsonString_2, tokenSmallPay, "***") & vbCrLf, LogFile)

                                ' The delete goes to one endpoint for the whole domain; which
                                ' instalments go depends only on the ids in the body.
                                Dim requestUri_2 = BaseUrl_SmallPay & "public/api/sites/" & Dominio_SmallPay & "/installments/delete"
                                Dim data_2 As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonString_2)
                                Dim Answer_2 As String = SendRequest(requestUri_2, data_2, "application/json", "POST", "")

                                If Nullo_Vuoto(Answer_2) = False Then

                                    Dim oRootObject_2G3 As Object

                                    ' Judged like the other replies: an "error" key is logged and
                                    ' gives -1, a reply without it leaves 0, and no local row is
                                    ' changed here.
                                    oRootObject_2G3 = json_serializer_2G1.Deserialize(Of Dictionary(Of String, Object))(Answer_2)
                                    If oRootObject_2G3.ContainsKey("error") Then

                                        Result = False

                                    Else

                                        Result = True

                                    End If

                                    If Result = False Then

                                        Dim status As String = oRootObject_2G3("status")
                                        Dim error_message As String = oRootObject_2G3("error")
                                        Dim validation_error As String

                                        If status = "Validation Error" Then

                                            validation_error = oRootObject_2G3("errorsDescription")

                                        Else

                                            validation_error = oRootObject_2G3("message")

                                        End If

                                        WriteToFile(Now.ToString & " - Errore: " & status & " " & validation_error & " " & error_message & vbCrLf, LogFile)

                                        WriteToFile(Now.ToString & " - Errore sulla vendita " & IDTrans & " dell'utente " & CodiceCliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                                        Gestione_SmallPay = -1

                                    End If

                                Else

                                    Gestione_SmallPay = -1

                                End If

                            End If

                            ' Op 22 refuses a recurrence still "IN ATTIVAZIONE" with -100; in any
                            ' other status its unpaid instalments are deleted.
                            If op = 22 AndAlso StatoPagamento = "IN ATTIVAZIONE" Then

                                Esito_Negativo = True

                                WriteToFile(Now.ToString & " - Vendita ancora in stato IN ATTIVAZIONE - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                Gestione_SmallPay = -100

                            End If

                            If op = 22 And Esito_Negativo = False Then

                                ' eliminazione di tutte le rate non pagate
                                tokenSmallPay = getSHA1Hash("paymentId=" & "domain=" & Dominio_SmallPay & "serviceSmallpay=" & "uniqueId=" & uniqueId_SmallPay)

                                Dim json_serializer_20 As New JavaScriptSerializer
                                Dim oRootObject_20 As New List(Of Dictionary(Of String, Object))

                                Dim oChildRow_20 As Dictionary(Of String, Object) = Nothing

                                oChildRow_20 = New Dictionary(Of String, Object)

                                Dim merchantInfo_20 As Dictionary(Of String, Object) = Nothing

                                merchantInfo_20 = New Dictionary(Of String, Object)
                                merchantInfo_20.Add("idMerchant", Merchant_SmallPay)
                                merchantInfo_20.Add("hashPass", tokenSmallPay)
                                oChildRow_20.Add("merchantInfo", merchantInfo_20)

                                Dim installments_20 As New List(Of Dictionary(Of String, Object))

                                Dim oPayer_20 As Dictionary(Of String, Object) = Nothing

                                ' Every instalment reported as "DA PAGARE" is added to the delete
                                ' list and the others stay: four instalments with the first in
                                ' another status give a list of three ids. With none unpaid the
                                ' list is empty and the request is still sent.
                                For i_20 = 0 To oRootObject_2G2("installments").count - 1

                                    StatoPagamento_5 = oRootObject_2G2("installments")(i_20)("transactionStatus")
                                    ID_SmallPay_DB = oRootObject_2G2("installments")(i_20)("installmentId")

                                    If StatoPagamento_5 = "DA PAGARE" Then

                                        oPayer_20 = New Dictionary(Of String, Object)
                                        oPayer_20.Add("installmentId", ID_SmallPay_DB)

                                        installments_20.Add(oPayer_20)

                                    End If

                                Next

                                ' The list is attached after the scan, so all selected ids travel
                                ' in a single request.
                                oChildRow_20.Add("installments", installments_20)

                                oRootObject_20.Add(oChildRow_20)

                                Dim jsonString_20 As String
                                jsonString_20 = json_serializer_20.Serialize(oRootObject_20)

                                If Strings.Left(jsonString_20, 1) = "[" Then

                                    jsonString_20 = Mid(jsonString_20, 2, Len(jsonString_20))

                                End If

                                If Strings.Right(jsonString_20, 1) = "]" Then

                                    jsonString_20 = Mid(jsonString_20, 1, Len(jsonString_20) - 1)

                                End If

                                WriteToFile(Now.ToString & " - elimina rate non pagate della vendita: " & IDTrans & " - " & Replace(jsonString_20, tokenSmallPay, "***") & vbCrLf, LogFile)

                                Dim requestUri_20 = BaseUrl_SmallPay & "public/api/sites/" & Dominio_SmallPay & "/installments/delete"
                                Dim data_20 As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonString_20)
                                Dim Answer_20 As String = SendRequest(requestUri_20, data_20, "application/json", "POST", "")

                                If Nullo_Vuoto(Answer_20) = False Then

                                    Dim oRootObject_2000 As Object

                                    oRootObject_2000 = json_serializer_2G1.Deserialize(Of Dictionary(Of String, Object))(Answer_20)
                                    If oRootObject_2000.ContainsKey("error") Then

                                        Result = False

                                    Else

                                        Result = True

                                    End If

                                    If Result = False Then

                                        Dim status As String = oRootObject_2000("status")
                                        Dim error_message As String = oRootObject_2000("error")
                                        Dim validation_error As String

                                        If status = "Validation Error" Then

                                            validation_error = oRootObject_2000("errorsDescription")

                                        Else

                                            validation_error = oRootObject_2000("message")

                                        End If

                                        WriteToFile(Now.ToString & " - Errore: " & status & " " & validation_error & " " & error_message & vbCrLf, LogFile)

                                        WriteToFile(Now.ToString & " - Errore sulla vendita " & IDTrans & " dell'utente " & CodiceCliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                                        Gestione_SmallPay = -1

                                    End If

                                Else

                                    Gestione_SmallPay = -1

                                End If
                            End If

                        End If

                    Else

                        ' An empty reply to the retrieve call ends ops 2, 5 and 22 with -1 before
                        ' any check.
                        Gestione_SmallPay = -1

                    End If

                Case 3

                Case 4

                ' Ops 6, 7 and 8 copy the service's view of each queued sale into
                ' Gestione_Vendite, Gestione_Pagamenti and the queue itself: 6 for one sale, 7 for
                ' every linked sale followed by cash-register handling, 8 over the queue as it
                ' stands.
                Case 6, 7, 8

                    If op = 7 Then

                        ' Op 7 replaces the caller's operator with the Codice_Operatore_Incassi
                        ' setting; this operator is written on payments marked paid below.
                        Codice_Operatore = DLookupQ("Codice_Operatore_Incassi", "Impostazioni_Funzionamento", Nothing, Nothing)

                    End If

                    If op = 6 Or op = 7 Then

                        strSQL = "DELETE FROM wTmp_VenditeIncas "
                        RunCommandFromSQL(strSQL, 30)

                        ' The queue is rebuilt from linked sales in states 1, 2 or 3, reusing
                        ' wTmp_VenditeIncas columns: Codice carries ID_SmallPay and Tipologia
                        ' carries Stato_SmallPay, and the SELECT below aliases them back.
                        strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Codice_Cliente, Cd_Transazione, Codice, Tipologia) " _
                            & " SELECT Codice_Cliente, Cd_Transazione, ID_SmallPay, Stato_SmallPay " _
                            & " FROM Gestione_Vendite "

                        If op = 6 Then

                            strSQL = strSQL _
                            & " WHERE Not ID_SmallPay Is Null" _
                            & " AND Stato_SmallPay IN (1,2,3)" _
                            & " AND Cd_Transazione=" & Num_SqlQ(IDRifTrans)

                        ElseIf op = 7 Then

                            strSQL = strSQL _
                            & " WHERE Not ID_SmallPay Is Null" _
                            & " AND Stato_SmallPay IN (1,2,3)"

                            ' Op 7 restricts the rebuild to Codice_Centro when that is set;
                            ' otherwise every centre's sales are queued.
                            If Nullo_Vuoto(Codice_Centro) = False Then

                                strSQL = strSQL _
                                & " AND Codice_Centro=" & CChrQ(Codice_Centro)

                            End If

                        End If

                        RunCommandFromSQL(strSQL, 30)

                    End If

                    ' Op 8 reads the queue left by an earlier call, limited to ID_Sessione when
                    ' that is set and not 0.
                    If (op = 10 Or op = 8) And Nullo_Vuoto(ID_Sessione) = False And ID_Sessione <> 0 Then

                        WhereOp = " WHERE ID_Sessione=" & ID_Sessione

                    End If

                    Dim reader As SqlDataReader

                    Dim NumRecord As Integer

                    ' The count is read first only to size the progress bar; with 0 rows a line is
                    ' logged and the loop below reads nothing.
                    strSQL = "SELECT Count(*) " _
                        & " FROM wTmp_VenditeIncas " & WhereOp
                    reader = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)

                    If reader.HasRows Then

                        Do While reader.Read

                            NumRecord = reader(0)

                        Loop

                    End If

                    reader.Close()
                    reader = Nothing

                    If NumRecord = 0 Then

                        WriteToFile(Now.ToString & " - Aggiornamento stato: nessuna vendita da elaborare" & vbCrLf, LogFile)

                    End If

                    ' The bar runs from 0 to the counted rows, and LblMessaggi is cleared before
                    ' the first sale.
                    ProgressBar1.Maximum = NumRecord
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Value = 0

                    LblMessaggi.Text = ""

                    Dim ii As Integer = 1

                    strSQL = " SELECT Codice_Cliente, Cd_Transazione, Codice AS ID_SmallPay, Tipologia AS Stato_SmallPay " _
                        & " FROM wTmp_VenditeIncas " & WhereOp

                    reader = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)

                    Do While reader.Read

                        ' ii counts from 1, so the bar and label show the sale being handled, as
                        ' "Elaborate vendite: 3 di 10"; DoEvents lets the form repaint between the
                        ' network calls.
                        ProgressBar1.Value = ii
                        ProgressBar1.Refresh()
                        LblMessaggi.Text = "Elaborate vendite: " & ii & " di " & NumRecord
                        Application.DoEvents()

                        ' Stato_SmallPay receives the state the service reports for the current
                        ' sale.
                        Dim Stato_SmallPay As Integer, ID_SmallPay As String

                        If IsDBNull(reader("Codice_Cliente")) = False Then CodiceCliente = reader("Codice_Cliente")
                        If IsDBNull(reader("Cd_Transazione")) = False Then IDTrans = reader("Cd_Transazione")
                        If IsDBNull(reader("ID_SmallPay")) = False Then ID_SmallPay = reader("ID_SmallPay")
                        ' Stato_SmallPay_DB is the state as stored when the queue row was written,
                        ' compared below with the reported state.
                        If IsDBNull(reader("Stato_SmallPay")) = False Then Stato_SmallPay_DB = reader("Stato_SmallPay")

                        ' The first unpaid type-4 payment row supplies the payment type, operator,
                        ' VAT code and service reused for every instalment inserted below.
                        strSQL = "SELECT TOP 1 Gestione_Pagamenti.Tipo_Scadenza, Gestione_Pagamenti.Codice_Operatore, Gestione_Pagamenti.Cd_Iva, Tabella_Pagamento.Servizio_SmallPay " _
                            & " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " _
                            & " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans) _
                            & " AND Tipo_Integrazione=4 AND Pagato=0"
                        reader1 = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)
                        If reader1.HasRows Then

                            Do While reader1.Read

                                If IsDBNull(reader1("Tipo_Scadenza")) = False Then _
                                    Tipo_Scadenza = reader1("Tipo_Scadenza")
                                If IsDBNull(reader1("Codice_Operatore")) = False Then _
                                    Operatore_Pagamento = reader1("Codice_Operatore")
                                If IsDBNull(reader1("Cd_IVA")) = False Then _
                                    Cd_Iva = reader1("Cd_IVA")
                                If IsDBNull(reader1("Servizio_SmallPay")) = False Then _
                                    Servizio = reader1("Servizio_SmallPay")

                            Loop

                        End If

                        reader1.Close()
                        reader1 = Nothing

                        ' The retrieve call is signed per sale, with the service left empty as in
                        ' ops 2, 5 and 22.
                        tokenSmallPay = getSHA1Hash("paymentId=" & IDTrans & "domain=" & Dominio_SmallPay & "serviceSmallpay=uniqueId=" & uniqueId_SmallPay)

                        Dim json_serializer_51 As New JavaScriptSerializer
                        Dim oRootObject_51 As New List(Of Dictionary(Of String, Object))
                        Dim oChildRow_51 As Dictionary(Of String, Object) = Nothing

                        oChildRow_51 = New Dictionary(Of String, Object)
                        oChildRow_51.Add("idMerchant", Merchant_SmallPay)
                        oChildRow_51.Add("hashPass", tokenSmallPay)

                        oRootObject_51.Add(oChildRow_51)

                        Dim jsonString_51 As String
                        jsonString_51 = json_serializer_51.Serialize(oRootObject_51)

                        If Strings.Left(jsonString_51, 1) = "[" Then

                            jsonString_51 = Mid(jsonString_51, 2, Len(jsonString_51))

                        End If

                        If Strings.Right(jsonString_51, 1) = "]" Then

                            jsonString_51 = Mid(jsonString_51, 1, Len(jsonString_51) - 1)

                        End If

                        Dim requestUri_51 As String = BaseUrl_SmallPay & "public/api/sites/" & Dominio_SmallPay & "/retrieveRecurrences/" & IDTrans
                        Dim data_51 As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonString_51)
                        ' The reply gives the recurrence's overall status and its installments,
                        ' the two parts used below.
                        Dim Answer_51 As String = SendRequest(requestUri_51, data_51, "application/json", "POST", "")
                        '
                        ' gestione risposta
                        '
                        If Nullo_Vuoto(Answer_51) = False Then

                            Dim oRootObject_61 As Object

                            oRootObject_61 = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Answer_51)
                            If oRootObject_61.ContainsKey("error") Then

                                Result = False

                            Else

                                Result = True

                            End If

                            If Result = False Then

                                Dim status As String = oRootObject_61("status")
                                Dim error_message As String = oRootObject_61("error")
                                Dim validation_error As String

                                If status = "Validation Error" Then

                                    validation_error = oRootObject_61("errorsDescription")

                                Else

                                    validation_error = oRootObject_61("message")

                                End If

                                WriteToFile(Now.ToString & " - Errore: " & status & " " & validation_error & " " & error_message & vbCrLf, LogFile)

                                WriteToFile(Now.ToString & " - Errore sulla vendita " & IDTrans & " dell'utente " & CodiceCliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                                Gestione_SmallPay = -1

                            End If

                            If Result = True Then

                                Dim StatoPagamento_2 As String
                                StatoPagamento_2 = oRootObject_61("status").ToString
                                ' Get_Stato_SmallPay with 1 turns the recurrence's status text
                                ' into the numeric sale state compared with the stored one.
                                Stato_SmallPay = Get_Stato_SmallPay(1, StatoPagamento_2)

                                ' The sale's state is rewritten only when it changed, and never
                                ' for op 8, which leaves Gestione_Vendite untouched.
                                If Stato_SmallPay <> Stato_SmallPay_DB AndAlso op <> 8 Then

                                    ' aggiornamento del record
                                    strSQL = "UPDATE Gestione_Vendite " _
                                        & " SET Stato_SmallPay=" & Num_SqlQ(Stato_SmallPay) _
                                        & " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans)
                                    RunCommandFromSQL(strSQL, 30)

                                End If

                                Dim Data_Pagamento As Date
                                Dim DataPagamento_Dilazionato As String
                                Dim Importo_Dilazionato As Decimal
                                Dim StatoPagamento_7 As String, Stato_SmallPay_dil As Integer

                                ' Each instalment in the reply is handled on its own; its id, due
                                ' date, amount and status feed the inserts and updates below.
                                For i = 0 To oRootObject_61("installments").count - 1

                                    ID_SmallPay_DB = oRootObject_61("installments")(i)("installmentId")
                                    DataPagamento_Dilazionato = oRootObject_61("installments")(i)("payableBy")
                                    ' payableBy and transactionDate arrive as text and are
                                    ' converted to Date by assignment, using the current culture.
                                    If Nullo_Vuoto(DataPagamento_Dilazionato) = False Then Data_Pagamento = DataPagamento_Dilazionato

                                    Dim VenditaDataTransazione As String = oRootObject_61("installments")(i)("transactionDate")
                                    Dim Pagato As Integer
                                    ' A non-empty transactionDate sets Pagato to 1, otherwise 0; a
                                    ' paid row inserted below records the current date and time as
                                    ' its payment moment.
                                    If Nullo_Vuoto(VenditaDataTransazione) = False Then

                                        Dim Data_Transazione As Date
                                        Data_Transazione = VenditaDataTransazione
                                        Pagato = 1

                                    Else

                                        Pagato = 0

                                    End If

                                    Importo_Dilazionato = oRootObject_61("installments")(i)("amount")
                                    StatoPagamento_7 = oRootObject_61("installments")(i)("transactionStatus")

                                    ' Get_Stato_SmallPay with 2 maps the instalment's own status
                                    ' text to the state kept on its payment row.
                                    Stato_SmallPay_dil = Get_Stato_SmallPay(2, StatoPagamento_7)

                                    ' On the sync where the service reports 2 for a sale stored at
                                    ' 1, every instalment is copied into Gestione_Pagamenti with
                                    ' Tipologia 0, its due date as both original and current due
                                    ' date, and the service's installmentId; op 8 never inserts.
                                    ' The stored state is updated in the same pass, so later syncs
                                    ' find 2 and do not insert again.
                                    If Stato_SmallPay = 2 And Stato_SmallPay_DB = 1 AndAlso op <> 8 Then

                                        ' An unpaid instalment gets no payment fields; a paid one
                                        ' also gets today's date, the current time and Pagato 1.
                                        If Pagato = 0 Then

                                            strSQL = "INSERT INTO Gestione_Pagamenti (Codice_Cliente, Tipologia, Cd_Transazione," _
                                                & " Tipo_Scadenza, Scadenza_Pagamento_Orig, Scadenza_Pagamento," _
                                                & " Costo_Pagamento, Codice_Operatore, Cd_IVA, ID_SmallPay, Stato_SmallPay) " _
                                                & " VALUES (" _
                                                & CChrQ(CodiceCliente) & ", " _
                                                & "0 ," _
                                                & Num_SqlQ(IDTrans) & " ," _
                                                & Num_SqlQ(Tipo_Scadenza) & "," _
                                                & Data_SqlQ(Data_Pagamento) & " ," _
                                                & Data_SqlQ(Data_Pagamento) & " ," _
                                                & Num_SqlQ(Importo_Dilazionato) & "," _
                                                & CChrQ(Operatore_Pagamento) & "," _
                                                & CChrQ(Cd_Iva) & " ," _
                                                & Num_SqlQ(ID_SmallPay_DB) & " ," _
                                                & Num_SqlQ(Stato_SmallPay_dil) _
                                                & ")"

                                        Else

                                            strSQL = "INSERT INTO Gestione_Pagamenti (Codice_Cliente, Tipologia, Cd_Transazione," _
                                                & " Tipo_Scadenza, Scadenza_Pagamento_Orig, Scadenza_Pagamento, Data_Pagamento, Ora_Pagamento," _
                                                & " Pagato, Costo_Pagamento, Codice_Operatore, Cd_IVA, ID_SmallPay, Stato_SmallPay) " _
                                                & " VALUES (" _
                                                & CChrQ(CodiceCliente) & ", " _
                                                & "0 ," _
                                                & Num_SqlQ(IDTrans) & " ," _
                                                & Num_SqlQ(Tipo_Scadenza) & "," _
                                                & Data_SqlQ(Data_Pagamento) & " ," _
                                                & Data_SqlQ(Data_Pagamento) & ", " _
                                                & Data_SqlQ(Date.Now) & ", " _
                                                & Ora_SqlG(Date.Now) & ", " _
                                                & Num_SqlQ(Pagato) & " ," _
                                                & Num_SqlQ(Importo_Dilazionato) & "," _
                                                & CChrQ(Operatore_Pagamento) & "," _
                                                & CChrQ(Cd_Iva) & " ," _
                                                & Num_SqlQ(ID_SmallPay_DB) & " ," _
                                                & Num_SqlQ(Stato_SmallPay_dil) _
                                                & ")"

                                        End If

                                        ' One insert per instalment, so a recurrence of 3
                                        ' instalments adds 3 rows on that sync.
                                        RunCommandFromSQL(strSQL, 30)

                                    End If

                                    ' la vendita era stata rifiutata dall'utente o la carta di credito era scaduta
                                    If Stato_SmallPay = 4 And Stato_SmallPay_dil = 4 Then

                                        ' Only when both the sale and this instalment are in state
                                        ' 4 is the instalment's stored state set to 4; the <>
                                        ' filter skips rows already there.
                                        strSQL = "UPDATE Gestione_Pagamenti " _
                                            & " SET Stato_SmallPay=" & Num_SqlQ(Stato_SmallPay_dil) _
                                            & " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans) _
                                            & " AND ID_SmallPay=" & Num_SqlQ(ID_SmallPay_DB) _
                                            & " AND Stato_SmallPay<>" & Num_SqlQ(Stato_SmallPay_dil)
                                        RunCommandFromSQL(strSQL, 30)

                                    End If

                                    If Stato_SmallPay = 2 Then

                                        ' Each instalment takes its own state, and one the service
                                        ' reports PAGATO is then marked paid in the same pass.
                                        strSQL = "UPDATE Gestione_Pagamenti " _
                                            & " SET Stato_SmallPay=@p0" _
                                            & " WHERE Cd_Transazione=@p1" _
                                            & " AND ID_SmallPay=@p2" _
                                            & " AND Stato_SmallPay<>@p0"
                                        ' The values follow the order @p0, @p1, @p2: instalment
                                        ' state, sale id, installmentId; @p0 appears twice and
                                        ' takes the same value in both places.
                                        ParamRun(strSQL, Stato_SmallPay_dil, IDTrans, ID_SmallPay_DB)

                                        strSQL = "UPDATE Gestione_Pagamenti " _
                                            & " SET Pagato=1, Data_Pagamento=@p0" _
                                            & ", Ora_Pagamento=@p1"
                                        If Nullo_Vuoto(Codice_Operatore) = False Then

                                            strSQL = strSQL _
                                                & ", Codice_Operatore=@p4"

                                        End If
                                        strSQL = strSQL _
                                            & " WHERE Cd_Transazione=@p2" _
                                            & " AND ID_SmallPay=@p3" _
                                            & " AND Stato_SmallPay=2 AND Pagato=0"
                                        ' Only rows of this instalment already at state 2 and
                                        ' still unpaid are stamped with today's date and the
                                        ' TimeBW time, so a paid row is never stamped again; rows
                                        ' inserted a moment earlier with Pagato 0 are covered too.
                                        ' @p4 sets the operator only when one is known, otherwise
                                        ' it is passed and not referenced.
                                        ParamRun(strSQL, Date.Today, TimeBW(Date.Now), IDTrans, ID_SmallPay_DB, If(Codice_Operatore, ""))

                                    End If

                                Next

                                ' la vendita è andata a buon fine ma la prima rata è stata pagata automaticamente con contanti o carta ecc.
                                If Stato_SmallPay = 2 And Stato_SmallPay_DB = 1 Then

                                    ' The sale's original unpaid rows of the same payment type are
                                    ' removed; the ID_SmallPay Is Null filter spares the rows just
                                    ' inserted, which carry an installmentId, and paid rows are
                                    ' kept.
                                    strSQL = "DELETE FROM Gestione_Pagamenti " _
                                        & " FROM Gestione_Pagamenti " _
                                        & " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans) _
                                        & " AND Tipo_Scadenza=" & Num_SqlQ(Tipo_Scadenza) _
                                        & " AND Pagato=0 AND ID_SmallPay Is Null"
                                    RunCommandFromSQL(strSQL, 30)

                                End If

                                ' aggiorna lo stato sulla tabella temporanea
                                strSQL = "UPDATE wTmp_VenditeIncas " _
                                    & " SET Tipologia=" & Num_SqlQ(Stato_SmallPay) _
                                    & " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans)
                                ' The queue row takes the new state, so a later op 8 over the same
                                ' queue compares against it.
                                RunCommandFromSQL(strSQL, 30)

                            End If

                        End If

                        ii = ii + 1

                    Loop

                    reader.Close()
                    reader = Nothing

                    ' After the sync, op 7 makes sure a cash session is open for the collections
                    ' operator and may run Genera_Documenti; nothing here happens when
                    ' Codice_Operatore_Incassi is empty.
                    If op = 7 Then

                        ' ora_pagamento is taken once and used as the opening time of a
                        ' single-register session.
                        Dim ora_pagamento As DateTime = Date.Now

                        If Multi_Cassa = 0 Then

                            If Nullo_Vuoto(Codice_Operatore_Incassi) = False Then

                                ' With a single register, a session opened now is inserted only
                                ' when no Multi_Cassa 0 session is open, that is one with an
                                ' opening date and no closing date.
                                If DCountQ("*", "Gestione_Cassa", "Not Data_Apertura Is Null AND Data_Chiusura Is Null AND Multi_Cassa=0", 0) = 0 Then

                                    strSQL = "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura) " _
                                        & " VALUES (" & Data_SqlQ(Date.Now) & ", " _
                                        & Ora_SqlG(ora_pagamento) & " ," _
                                        & CChrQ(Codice_Operatore_Incassi) & ")"
                                    RunCommandFromSQL(strSQL, 30)

                                End If

                                ' Genera_Documenti runs when at least one
                                ' Contatori_Fatture_Testate row has Gen_Aut not 0, whether or not
                                ' a session had to be opened.
                                If DCountQ("*", "Contatori_Fatture_Testate", "Gen_Aut<>0", 0) > 0 Then Genera_Documenti()

                            End If

                        Else

                            If Nullo_Vuoto(Codice_Operatore_Incassi) = False Then

                                ' Multi-register mode closes, oldest first, every session this
                                ' operator left open with an opening before today.
                                strSQL = "SELECT ID, Data_Apertura " _
                                    & " FROM Gestione_Cassa " _
                                    & " WHERE Data_Apertura<" & Data_SqlQ(Date.Now) & " AND Data_Chiusura Is Null AND Operatore_Apertura=" & CChrQ(Codice_Operatore_Incassi) _
                                    & " ORDER BY Data_Apertura"
                                reader = GetReaderFromSQL(strSQL, 30)

                                If reader.HasRows Then

                                    ' Sessions are closed one by one in order of opening date; a
                                    ' nested reader sums each day's payments while the outer one
                                    ' stays open.
                                    Do While reader.Read

                                        ' Each old session closes with the total of paid type-4
                                        ' payments dated on its opening day, summed over all
                                        ' operators, written as both Importo_Movimenti and
                                        ' Importo_Chiusura: payments of 50 and 70 that day close
                                        ' it at 120, and a day with none closes at 0.
                                        strSQL = " SELECT SUM(Costo_Pagamento) AS TotImporto" _
                                            & " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " _
                                            & " WHERE Data_Pagamento=" & Data_SqlQ(reader("Data_Apertura")) _
                                            & " AND Tabella_Pagamento.Tipo_Integrazione=4 AND Pagato<>0"

                                        reader1 = GetReaderFromSQL(strSQL, 30)

                                        Dim TotImportoPag As Decimal = 0

                                        If reader1.HasRows Then

                                            Do While reader1.Read

                                                If IsDBNull(reader1("TotImporto")) = False Then TotImportoPag = reader1("TotImporto")

                                            Loop

                                        End If

                                        reader1.Close()

                                        ' Times are stored as datetimes on a fixed base day:
                                        ' Versione_Aldelix "7" selects 1900-01-01, and any other
                                        ' value selects 1899-12-30. The session is closed at the
                                        ' last second of its opening day.
                                        If Versione_Aldelix = "7" Then

                                            strSQL = "UPDATE Gestione_Cassa " _
                                                & " SET Data_Chiusura=" & Data_SqlQ(reader("Data_Apertura")) _
                                                & ", Ora_Chiusura='1900-01-01 23:59:59.000'" _
                                                & ", Operatore_Chiusura=" & CChrQ(Codice_Operatore_Incassi) _
                                                & ", Importo_Movimenti=" & Num_SqlQ(TotImportoPag) _
                                                & ", Importo_Chiusura=" & Num_SqlQ(TotImportoPag) _
                                                & " WHERE ID=" & Num_SqlQ(reader("ID"))

                                        Else

                                            strSQL = "UPDATE Gestione_Cassa " _
                                                & " SET Data_Chiusura=" & Data_SqlQ(reader("Data_Apertura")) _
                                                & ", Ora_Chiusura='1899-12-30 23:59:59.000'" _
                                                & ", Operatore_Chiusura=" & CChrQ(Codice_Operatore_Incassi) _
                                                & ", Importo_Movimenti=" & Num_SqlQ(TotImportoPag) _
                                                & ", Importo_Chiusura=" & Num_SqlQ(TotImportoPag) _
                                                & " WHERE ID=" & Num_SqlQ(reader("ID"))

                                        End If

                                        RunCommandFromSQL(strSQL, 30)

                                    Loop

                                End If

                                reader.Close()

                                ' Today's session for this operator is opened unless one with
                                ' today's opening date already exists; it gets Multi_Cassa -1 and
                                ' an opening time at the start of the same base day used for
                                ' closings.
                                If DCountQ("*", "Gestione_Cassa", "Data_Apertura=" & Data_SqlQ(Date.Now) _
                                               & " AND Operatore_Apertura=" & CChrQ(Codice_Operatore_Incassi), 0) = 0 Then

                                    If Versione_Aldelix = "7" Then

                                        strSQL = "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura, Multi_Cassa) " _
                                        & " VALUES (" & Data_SqlQ(Date.Now) & ", '1900-01-01 00:00:00.000'," _
                                        & CChrQ(Codice_Operatore_Incassi) & ", -1)"

                                    Else

                                        strSQL = "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura, Multi_Cassa) " _
                                        & " VALUES (" & Data_SqlQ(Date.Now) & ", '1899-12-30 00:00:00.000'," _
                                        & CChrQ(Codice_Operatore_Incassi) & ", -1)"

                                    End If

                                    RunCommandFromSQL(strSQL, 30)

                                End If

                                ' Document generation runs after the registers are settled, as in
                                ' the single-register branch.
                                If DCountQ("*", "Contatori_Fatture_Testate", "Gen_Aut<>0", 0) > 0 Then Genera_Documenti()

                            End If

                        End If

                    End If

                Case 9

                ' Op 11 asks the service to regenerate the first payment of sale IDRifTrans; the
                ' hash leaves the service empty.
                Case 11

                    Esito_Transazione = True
                    If Esito_Transazione = True Then

                        Dim requestUri As String
                        Dim data As Byte()
                        Dim Answer As String

                        tokenSmallPay = getSHA1Hash("paymentId=" & IDRifTrans & "domain=" & Dominio_SmallPay & "serviceSmallpay=" & "uniqueId=" & uniqueId_SmallPay)
                        Dim json_serializer_1G As New JavaScriptSerializer
                        Dim oRootObject_1G As New List(Of Dictionary(Of String, Object))
                        Dim oChildRow_1G As Dictionary(Of String, Object) = Nothing

                        oChildRow_1G = New Dictionary(Of String, Object)

                        Dim merchantInfo_1G As Dictionary(Of String, Object) = Nothing

                        merchantInfo_1G = New Dictionary(Of String, Object)
                        merchantInfo_1G.Add("idMerchant", Merchant_SmallPay)
                        merchantInfo_1G.Add("hashPass", tokenSmallPay)
                        oChildRow_1G.Add("merchantInfo", merchantInfo_1G)
                        ' paymentId is sent in the body as well as in the hash, and the URL names
                        ' no sale.
                        oChildRow_1G.Add("paymentId", IDRifTrans)
                        oRootObject_1G.Add(oChildRow_1G)

                        Dim jsonString_1G As String
                        jsonString_1G = json_serializer_1G.Serialize(oRootObject_1G)

                        If Strings.Left(jsonString_1G, 1) = "[" Then

                            jsonString_1G = Mid(jsonString_1G, 2, Len(jsonString_1G))

                        End If

                        If Strings.Right(jsonString_1G, 1) = "]" Then

                            jsonString_1G = Mid(jsonString_1G, 1, Len(jsonString_1G) - 1)

                        End If

                        WriteToFile(Now.ToString & " - rigenerazione primo pagamento: " & IDRifTrans & " - " & Replace(jsonString_1G, tokenSmallPay, "***") & vbCrLf, LogFile)

                        requestUri = BaseUrl_SmallPay & "public/api/sites/" & Dominio_SmallPay & "/payments/regenerate"
                        data = System.Text.Encoding.UTF8.GetBytes(jsonString_1G)
                        Answer = SendRequest(requestUri, data, "application/json", "POST", "")

                        ' Only an error reply is acted on: it is logged and gives -1. A successful
                        ' reply leaves 0, and an empty reply here also leaves 0.
                        If Nullo_Vuoto(Answer) = False Then

                            Dim oRootObject_2G4 As Object

                            oRootObject_2G4 = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Answer)
                            If oRootObject_2G4.ContainsKey("error") Then

                                Result = False

                            Else

                                Result = True

                            End If

                            If Result = False Then

                                Dim status As String = oRootObject_2G4("status")
                                Dim error_message As String = oRootObject_2G4("error")
                                Dim validation_error As String

                                If status = "Validation Error" Then

                                    validation_error = oRootObject_2G4("errorsDescription")

                                Else

                                    validation_error = oRootObject_2G4("message")

                                End If

                                WriteToFile(Now.ToString & " - Errore: " & status & " " & validation_error & " " & error_message & vbCrLf, LogFile)

                                WriteToFile(Now.ToString & " - Errore sulla vendita " & IDRifTrans & " dell'utente " & CodiceCliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                                Gestione_SmallPay = -1

                            End If

                        End If

                    End If

            End Select

        Catch ex As Exception

            ' Any exception ends the whole call: the method's signature and the message go to the
            ' log and the result is -1, so sales not yet reached wait for a later call.
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
            Gestione_SmallPay = -1

        End Try

    End Function

End Class
