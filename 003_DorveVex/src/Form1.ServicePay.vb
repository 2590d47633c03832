' Keeps local sales and their instalment rows in step with a remote sale service reached through
' BaseUrl, using one Form1 method that branches on an operation code. Each branch signs its HTTP
' calls with a token built at entry. It sends JSON built from dictionaries through SendRequest,
' reads the replies with JavaScriptSerializer, and writes the returned sale ids, instalment ids
' and mapped states back into Gestione_Vendite and Gestione_Pagamenti. The work table
' wTmp_VenditeIncas is the queue shared between steps: batch operations fill it, loop over it, and
' delete each transaction once its sale has been stored. The form-level fields strSQL, Token and
' Merchant_ServicePay are overwritten here, and failures show up only as negative return codes and
' lines in LogFile.
Imports System.Net.Dns
Imports System.Data.SqlClient
Imports DorveVex.modGeneral
Imports System.Text
Imports System.Web
Imports System.Net.Mail
Imports Microsoft.Reporting.WinForms
Imports System.Linq
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports DorveVex.PagoPa
Imports DorveVex.CodeQR
Imports System.Xml.Serialization
Imports System.Web.Script
Imports System.Web.Script.Serialization
Imports System.Security


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns 0 when the chosen operation ran without a recorded failure. It returns -1 for
    ''' failures such as a missing e-mail, a reply with success false in the create, check and
    ''' cancel paths, or any exception, and -100 to -103 when a cancel or instalment change is
    ''' refused because of the remote states. op 1 and 10 create sales, 4 checks whether an
    ''' instalment may be changed, 2, 5 and 22 cancel a sale or close an instalment, and 6, 7 and 8
    ''' pull remote states. Any other op does nothing and returns 0. IDRifTrans and IDRifRata are
    ''' local transaction and payment row keys.
    ''' </summary>
    Public Function Gestione_ServicePay(op As Integer, IDRifTrans As Long, IDRifRata As Long, Codice_Operatore As String) As Integer
        Try
            Dim Outcome_Success As String
            Dim Outcome_Code As String
            Dim Outcome_Message As String
            Dim Outcome_Details As String

            Dim Codice_Cliente As String
            Dim DesOut As String
            Dim ImpTotale As Decimal
            Dim Data_Transazione As Date
            Dim ID_ServicePay As Long
            Dim ID_ServicePay_Vend As Long
            Dim ID_ServicePay_Rata As Long
            Dim ID_Pagamento As Long
            Dim IDRifTrans_Corrente As Long
            Dim Stato_ServicePay As Integer
            Dim Cognome As String
            Dim Nome As String
            Dim Cognome_G As String
            Dim Nome_G As String
            Dim EMail As String
            Dim Scadenza_Pagamento As Date
            Dim CostoPagamento As Decimal

            Dim utilizzo_intestazione As Boolean
            Dim Data_Scadenza As Date
            Dim ID_ServicePay_Rata_Inizio As Long

            Dim strStatoServicePayVend As String
            Dim Stato_ServicePay_New As Integer
            Dim strStatoServicePayRata As String
            Dim strtipo_sepa As String
            Dim sepa As Boolean
            Dim flag_abort As Boolean
            Dim strIDSessione As String
            Dim Importo As Decimal
            Dim cd_int As Long

            Dim cod_intestazione As Long
            Dim J_instalments As Integer

            Dim url As String
            Dim jsonStr As String
            Dim data As Byte()
            Dim body As String
            Dim content As Object

            Dim daTemp As New SqlDataAdapter
            Dim drTemp As SqlDataReader
            Dim drTemp1 As SqlDataReader
            Dim drTemp2 As SqlDataReader

            ' Three commands share dbConnection: cmdTemp2 drives the outer loop over the work
            ' table, cmdTemp runs the short lookups inside it, and cmdTemp1 runs the updates.
            ' Several commands therefore execute while a reader is still open, which SqlClient
            ' permits only when the connection allows multiple active result sets. None of the
            ' commands opens or closes the connection, so it has to be open already.
            Dim cmdTemp As New SqlCommand
            Dim cmdTemp1 As New SqlCommand
            Dim cmdTemp2 As New SqlCommand

            cmdTemp.Connection = dbConnection
            cmdTemp.CommandType = CommandType.Text
            cmdTemp1.Connection = dbConnection
            cmdTemp1.CommandType = CommandType.Text
            cmdTemp2.Connection = dbConnection
            cmdTemp2.CommandType = CommandType.Text

            ' Milliseconds elapsed since the Unix epoch, measured from the local clock rather than
            ' from UTC. Math.Round rounds halves to even and CULng then narrows the value to Long.
            ' For example, 1.5 seconds after the origin gives 1500.
            Dim origin As New DateTime(1970, 1, 1)
            Dim dtNow As DateTime = DateTime.Now
            Dim diff As TimeSpan = dtNow - origin
            ' The token sent with every request in this call is AES_Encrypt of the API key, a
            ' question mark and this timestamp, keyed with SecretKey_ServicePay. It is computed
            ' once here, so a long op 6, 7 or 8 batch reuses the same token for every request in
            ' the loop.
            Dim timestamp As Long = CULng(Math.Round(diff.TotalMilliseconds))
            ' calcolo del token
            Token = AES_Encrypt(APIKey_ServicePay & "?" & timestamp, SecretKey_ServicePay)

            Select Case op
                ' Create path. When IDRifTrans is non-zero the work table is cleared and that
                ' transaction is queued; otherwise whatever is already in the work table is sent.
                ' op 10 with a non-zero ID_Sessione restricts the loop to that session's rows.
                Case 1, 10 ' insert
                    url = BaseUrl & "sale"

                    If Not (Nullo_Vuoto(IDRifTrans) Or IDRifTrans = 0) Then
                        strSQL = "DELETE FROM wTmp_VenditeIncas "
                        RunCommandFromSQL(strSQL, 30)

                        strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione) " &
                                    " SELECT " & Num_SqlQ(IDRifTrans)
                        cmdTemp1.CommandText = strSQL
                        cmdTemp1.ExecuteNonQuery()
                    End If
                    ' strIDSessione stays Nothing unless it is set here, and concatenating Nothing
                    ' yields an empty string, so in that case the query below has no WHERE clause
                    ' and reads every queued row.
                    If op = 10 And Not (Nullo_Vuoto(ID_Sessione) Or ID_Sessione = 0) Then
                        strIDSessione = " WHERE ID_Sessione=" & ID_Sessione
                    End If

                    strSQL = "SELECT Cd_Transazione, Cd_Intestazione " &
                        " FROM wTmp_VenditeIncas " & strIDSessione
                    cmdTemp2.CommandText = strSQL
                    daTemp.SelectCommand = cmdTemp2
                    drTemp2 = daTemp.SelectCommand.ExecuteReader

                    ' One remote sale is created per queued transaction. Each iteration resets
                    ' DesOut, utilizzo_intestazione and sepa, but not the client fields, ImpTotale
                    ' or Merchant_ServicePay. Those keep the previous row's values whenever the
                    ' next lookup returns no row or a NULL.
                    Do While drTemp2.Read()
                        IDRifTrans = drTemp2.Item("Cd_Transazione")
                        cod_intestazione = drTemp2.Item("Cd_Intestazione")

                        DesOut = ""
                        utilizzo_intestazione = True
                        sepa = False
                        strSQL = "SELECT Codice_Cliente, Data_Transazione, DesVendita, ID_ServicePay, Stato_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                                " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                        cmdTemp.CommandText = strSQL
                        daTemp.SelectCommand = cmdTemp
                        drTemp = daTemp.SelectCommand.ExecuteReader
                        Do While drTemp.Read()
                            If Not IsDBNull(drTemp.Item("Codice_Cliente")) Then Codice_Cliente = drTemp.Item("Codice_Cliente")
                            If Not IsDBNull(drTemp.Item("Data_Transazione")) Then Data_Transazione = drTemp.Item("Data_Transazione")
                            ' DesVendita from every matching row is appended with a trailing
                            ' space, so several rows are joined into one text that is later cut to
                            ' 120 characters.
                            If Not IsDBNull(drTemp.Item("DesVendita")) Then DesOut = DesOut & drTemp.Item("DesVendita") & " "
                            If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                            If Not IsDBNull(drTemp.Item("Stato_ServicePay")) Then Stato_ServicePay = drTemp.Item("Stato_ServicePay")
                            ' Merchant_ServicePay is a form field, not a local, so a NULL merchant
                            ' leaves in place the value from an earlier sale or an earlier call.
                            If Not IsDBNull(drTemp.Item("Merchant_ServicePay")) Then Merchant_ServicePay = drTemp.Item("Merchant_ServicePay")
                        Loop
                        drTemp.Close()
                        drTemp = Nothing
                        ' sale_amount is the sum of all integration type 2 and 5 payments of the
                        ' transaction, paid or not, while the instalment list further down keeps
                        ' only unpaid rows with a positive cost. A SUM over no rows returns NULL,
                        ' which leaves ImpTotale at its previous value.
                        strSQL = " SELECT SUM(Costo_Pagamento) AS Importo FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & " AND Tipo_Integrazione IN (2,5)"
                        cmdTemp.CommandText = strSQL
                        daTemp.SelectCommand = cmdTemp
                        drTemp = daTemp.SelectCommand.ExecuteReader
                        Do While drTemp.Read()
                            If Not IsDBNull(drTemp.Item("Importo")) Then ImpTotale = drTemp.Item("Importo")
                        Loop
                        drTemp.Close()
                        drTemp = Nothing

                        ' Any payment whose type has Tipo_Integrazione 5 marks the sale with the
                        ' sepa flag. Only the presence of a row matters, so HasRows is tested and
                        ' nothing is read.
                        strSQL = " SELECT TOP 1 ID " &
                                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & " AND Tipo_Integrazione=5"
                        cmdTemp.CommandText = strSQL
                        daTemp.SelectCommand = cmdTemp
                        drTemp = daTemp.SelectCommand.ExecuteReader
                        If drTemp.HasRows Then
                            sepa = True
                        End If
                        drTemp.Close()
                        drTemp = Nothing

                        ' Cognome and Nome are assigned only when they are not NULL, while EMail,
                        ' Cognome_G and Nome_G fall back to empty strings. When no client row
                        ' exists, none of them is touched, so the values from the previous sale
                        ' remain.
                        strSQL = "SELECT Cognome, Nome, EMail, Cognome_G, Nome_G " &
                            " FROM Anagrafica_Clienti " &
                            " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                        cmdTemp.CommandText = strSQL
                        daTemp.SelectCommand = cmdTemp
                        drTemp = daTemp.SelectCommand.ExecuteReader
                        Do While drTemp.Read()
                            If Not IsDBNull(drTemp.Item("Cognome")) Then Cognome = drTemp.Item("Cognome")
                            If Not IsDBNull(drTemp.Item("Nome")) Then Nome = drTemp.Item("Nome")
                            If Not IsDBNull(drTemp.Item("EMail")) Then
                                EMail = drTemp.Item("EMail")
                            Else
                                EMail = ""
                            End If
                            If Not IsDBNull(drTemp.Item("Cognome_G")) Then
                                Cognome_G = drTemp.Item("Cognome_G")
                            Else
                                Cognome_G = ""
                            End If
                            If Not IsDBNull(drTemp.Item("Nome_G")) Then
                                Nome_G = drTemp.Item("Nome_G")
                            Else
                                Nome_G = ""
                            End If
                        Loop
                        drTemp.Close()
                        drTemp = Nothing

                        ' Without an e-mail the sale is skipped. utilizzo_intestazione becomes
                        ' False so no request is built, the row stays in the work table, and the
                        ' return value becomes -1.
                        If Nullo_Vuoto(EMail) Then
                            WriteToFile(dtNow.ToString & " - Indirizzo email mancante per l'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                            ' Gestione_ServicePay starts at 0 and no path raises it again. One
                            ' failing sale therefore makes the whole batch return -1 even if later
                            ' sales succeed.
                            Gestione_ServicePay = -1
                            utilizzo_intestazione = False
                        End If
                        ' intestatario della fattura da intestazione
                        If Not Nullo_Vuoto(Cognome_G) And Not Nullo_Vuoto(Nome_G) Then
                            ' The invoice holder replaces the customer's own name only when both
                            ' its surname and its first name are present; a single filled field is
                            ' ignored.
                            Cognome = Cognome_G
                            Nome = Nome_G
                        End If
                        ' inizio la preparazione della risposta
                        If utilizzo_intestazione Then

                            Dim jsonSerialiser = New JavaScriptSerializer()
                            Dim lstMain = New List(Of Dictionary(Of [String], Object))()
                            Dim recordSet As Dictionary(Of [String], Object) = Nothing
                            recordSet = New Dictionary(Of String, Object)
                            ' A positive Cd_Intestazione from the work row triggers a lookup of
                            ' Gestione_Vendite using that value as Cd_Transazione. A non-zero
                            ' ID_ServicePay then links the new sale through previous_sale_id with
                            ' replace_sale N. If the lookup finds no row, ID_ServicePay still
                            ' holds the value read for the current sale above, and that value is
                            ' what gets sent.
                            If cod_intestazione > 0 Then
                                strSQL = "SELECT ID_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                                            " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(cod_intestazione)
                                cmdTemp.CommandText = strSQL
                                daTemp.SelectCommand = cmdTemp
                                drTemp = daTemp.SelectCommand.ExecuteReader
                                Do While drTemp.Read()
                                    If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                                    If Not IsDBNull(drTemp.Item("Merchant_ServicePay")) Then Merchant_ServicePay = drTemp.Item("Merchant_ServicePay")
                                Loop
                                drTemp.Close()
                                drTemp = Nothing
                                If Not (Nullo_Vuoto(ID_ServicePay) Or ID_ServicePay = 0) Then
                                    recordSet.Add("previous_sale_id", ID_ServicePay)
                                    recordSet.Add("replace_sale", "N")
                                    recordSet.Add("replace_sale_send_doc", "false")
                                End If
                            End If

                            ' Caps the service text at 120 characters. A shorter text keeps the
                            ' trailing space added while concatenating.
                            DesOut = Strings.Left(DesOut, 120)

                            recordSet.Add("merchant_code", Merchant_ServicePay)
                            recordSet.Add("customer_email", EMail)
                            recordSet.Add("service", DesOut)
                            recordSet.Add("sale_date", Format(Data_Transazione, "yyyy-MM-dd"))
                            recordSet.Add("sale_amount", (Conversione_Euro_Dett(ImpTotale, 0)))
                            recordSet.Add("name", Nome)
                            recordSet.Add("surname", Cognome)
                            ' The sepa key is added only when it is true; it is left out rather
                            ' than sent as false.
                            If sepa Then
                                recordSet.Add("sepa", "true")
                            End If

                            Dim lstRate = New List(Of Dictionary(Of [String], Object))()
                            Dim recordSetRate As Dictionary(Of [String], Object) = Nothing

                            ' Each unpaid type 2 or 5 row with a positive amount becomes one
                            ' instalment with an empty instalment_id, so a payment of cost 0 is
                            ' never sent. previous_sale_id was added to recordSet before this
                            ' loop, so overwriting ID_ServicePay here does not change the payload.
                            strSQL = " Select ID, Scadenza_Pagamento, Costo_Pagamento, ID_ServicePay, Stato_ServicePay " &
                                    " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento On Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                    " And Tipo_Integrazione IN (2,5) And Pagato=0 And Costo_Pagamento>0"
                            cmdTemp.CommandText = strSQL
                            daTemp.SelectCommand = cmdTemp
                            drTemp = daTemp.SelectCommand.ExecuteReader
                            Do While drTemp.Read()
                                If Not IsDBNull(drTemp.Item("ID")) Then ID_Pagamento = drTemp.Item("ID")
                                If Not IsDBNull(drTemp.Item("Scadenza_Pagamento")) Then Scadenza_Pagamento = drTemp.Item("Scadenza_Pagamento")
                                If Not IsDBNull(drTemp.Item("Costo_Pagamento")) Then CostoPagamento = drTemp.Item("Costo_Pagamento")
                                If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                                If Not IsDBNull(drTemp.Item("Stato_ServicePay")) Then Stato_ServicePay = drTemp.Item("Stato_ServicePay")

                                recordSetRate = New Dictionary(Of String, Object)
                                recordSetRate.Add("instalment_id", "")
                                recordSetRate.Add("amount", (Conversione_Euro_Dett(CostoPagamento, 0)))
                                ' The due date travels as yyyy-MM-dd text, and the reply's
                                ' expiry_date is later matched back against Scadenza_Pagamento to
                                ' locate the local rows.
                                recordSetRate.Add("expiry_date", Format(Scadenza_Pagamento, "yyyy-MM-dd"))
                                lstRate.Add(recordSetRate)

                            Loop
                            drTemp.Close()
                            drTemp = Nothing

                            recordSet.Add("instalments", lstRate)
                            lstMain.Add(recordSet)

                            jsonStr = jsonSerialiser.Serialize(lstMain)

                            ' JavaScriptSerializer renders the one-item list as a JSON array, so
                            ' the first and last characters are dropped to send a bare object. For
                            ' example, [{"a":1}] becomes {"a":1}. Each test strips a bracket only
                            ' when it is really there.
                            If Strings.Left(jsonStr, 1) = "[" Then
                                jsonStr = Mid(jsonStr, 2, Len(jsonStr))
                            End If

                            If Strings.Right(jsonStr, 1) = "]" Then
                                jsonStr = Mid(jsonStr, 1, Len(jsonStr) - 1)
                            End If

                            WriteToFile(dtNow.ToString & " - nuova vendita:  " & IDRifTrans & " - " & jsonStr & vbCrLf, LogFile)

                            data = Encoding.UTF8.GetBytes(jsonStr)

                            body = SendRequest(url, data, "application/json", "POST", Token)

                            ' An empty reply skips all of the handling below. The row stays
                            ' queued, and in this path the return value is not changed.
                            If Not Nullo_Vuoto(body) Then
                                ' The reply is read late-bound. outcome.success deserialises as a
                                ' Boolean and becomes the text True or False when it is assigned
                                ' to a String, which is why it is compared with the string False.
                                ' A missing key throws, and the outer Catch then ends the whole
                                ' batch with -1.
                                content = New JavaScriptSerializer().Deserialize(Of Dictionary(Of [String], Object))(body)
                                Outcome_Success = content("outcome")("success")

                                If Outcome_Success = "False" Then
                                    Outcome_Code = content("outcome")("code")
                                    Outcome_Message = content("outcome")("message")
                                    Outcome_Details = content("outcome")("description")
                                    WriteToFile(dtNow.ToString & " - Errore: " & Outcome_Code & " " & Outcome_Message & " " & Outcome_Details & vbCrLf, LogFile)
                                    WriteToFile(dtNow.ToString & " - Errore sulla vendita " & IDRifTrans & " dell'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                    Gestione_ServicePay = -1
                                End If

                                ' On success, the remote sale_id and the mapped sale_status are
                                ' stored on the sale. Throughout the method, Get_Stato_ServicePay
                                ' is called with 1 for sale statuses and 2 for instalment
                                ' statuses.
                                If Outcome_Success <> "False" Then
                                    ID_ServicePay_Vend = content("data")("sale_id")

                                    strStatoServicePayVend = content("data")("sale_status").ToString()
                                    Stato_ServicePay_New = Get_Stato_ServicePay(1, strStatoServicePayVend)

                                    strSQL = "UPDATE Gestione_Vendite " &
                                            " SET ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Vend) & ", Stato_ServicePay=" & Num_SqlQ(Stato_ServicePay_New) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    cmdTemp1.CommandText = strSQL
                                    cmdTemp1.ExecuteNonQuery()

                                    ' count - 1 is the last index, so an empty instalments array
                                    ' gives -1 and the loop body never runs. Each remote
                                    ' instalment is matched to local rows only by transaction and
                                    ' expiry_date. Every local type 2 or 5 payment due on that
                                    ' day, paid or not, receives the same remote id and state.
                                    Dim JMaxvar_instalments As Integer = content("data")("instalments").count - 1
                                    J_instalments = 0
                                    While (J_instalments <= JMaxvar_instalments)
                                        ID_ServicePay_Rata_Inizio = content("data")("instalments")(J_instalments)("instalment_id")
                                        Data_Scadenza = content("data")("instalments")(J_instalments)("expiry_date")
                                        strStatoServicePayRata = content("data")("instalments")(J_instalments)("instalment_status")
                                        Stato_ServicePay_New = Get_Stato_ServicePay(2, strStatoServicePayRata)

                                        strSQL = "UPDATE Gestione_Pagamenti " &
                                            " SET ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Rata_Inizio) & ", Stato_ServicePay=" & Num_SqlQ(Stato_ServicePay_New) &
                                            " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & " AND Scadenza_Pagamento=" & Data_SqlQ(Data_Scadenza) &
                                            " AND Tipo_Integrazione IN (2,5)"
                                        cmdTemp1.CommandText = strSQL
                                        cmdTemp1.ExecuteNonQuery()
                                        J_instalments = J_instalments + 1
                                    End While
                                    ' aggiorna la temporanea
                                    strSQL = "DELETE FROM wTmp_VenditeIncas " &
                                        " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    ' The transaction leaves the work table only after its remote
                                    ' ids are stored, so skipped or refused sales stay queued in
                                    ' wTmp_VenditeIncas.
                                    cmdTemp.CommandText = strSQL
                                    cmdTemp.ExecuteNonQuery()
                                End If
                            Else
                                ' Reached when the e-mail was missing. The row remains queued and
                                ' the return value is -1.
                                Gestione_ServicePay = -1

                            End If
                        End If
                    Loop
                    drTemp2.Close()
                    drTemp2 = Nothing


                ' Only reads the sale and decides; nothing is written locally or remotely. It
                ' returns 0 when the sale is CLOSED and the target instalment is in ERROR or
                ' missing from the reply. It returns -102 when the sale is in any other state,
                ' -103 when the instalment is found in another state, and -1 on an empty or failed
                ' reply.
                Case 4 ' verifica modifica rata
                    strSQL = "SELECT ID_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                            " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                    cmdTemp.CommandText = strSQL
                    daTemp.SelectCommand = cmdTemp
                    drTemp = daTemp.SelectCommand.ExecuteReader
                    Do While drTemp.Read()
                        If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                        If Not IsDBNull(drTemp.Item("Merchant_ServicePay")) Then Merchant_ServicePay = drTemp.Item("Merchant_ServicePay")
                    Loop
                    drTemp.Close()
                    drTemp = Nothing
                    ' DLookupQ fetches the remote instalment id stored on the local payment row
                    ' IDRifRata. It is compared below with each instalment_id in the reply.
                    ID_ServicePay_Rata = DLookupQ("ID_ServicePay", "Gestione_Pagamenti", "ID=" & Num_SqlQ(IDRifRata), Nothing)
                    ' ID_ServicePay is a fresh local here and is set only from a non-NULL column,
                    ' so a sale without a remote id, or with no matching row, produces a request
                    ' to sale/0.
                    url = BaseUrl & "sale/" & ID_ServicePay

                    ' The GET carries an empty body; UTF8.GetBytes of an empty string returns a
                    ' zero-length array.
                    data = Encoding.UTF8.GetBytes("")

                    body = SendRequest(url, data, "application/json", "GET", Token)

                    If Nullo_Vuoto(body) Then
                        Gestione_ServicePay = -1
                    Else
                        content = New JavaScriptSerializer().Deserialize(Of Dictionary(Of [String], Object))(body)
                        Outcome_Success = content("outcome")("success")
                        If Outcome_Success = "False" Then
                            flag_abort = True
                            Outcome_Code = content("outcome")("code")
                            Outcome_Message = content("outcome")("message")
                            Outcome_Details = content("outcome")("description")
                            WriteToFile(dtNow.ToString & " - Errore: " & Outcome_Code & " " & Outcome_Message & " " & Outcome_Details & vbCrLf, LogFile)
                            Gestione_ServicePay = -1
                        Else
                            ' controllo se la vendita è chiusa
                            strStatoServicePayVend = content("data")("sale_status").ToString()

                            If strStatoServicePayVend <> "CLOSED" Then
                                flag_abort = True
                                WriteToFile(dtNow.ToString & " - Impossibile modificare una rata di una vendita che non è in stato CHIUSA - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                Gestione_ServicePay = -102
                            End If

                        End If
                        ' Reached only when the sale is CLOSED. The scan stops at the first
                        ' instalment whose id equals the stored one. If none matches, the loop
                        ' ends with flag_abort still False and the result stays 0.
                        If Not flag_abort Then
                            Dim JMaxvar_instalments As Integer = content("data")("instalments").count - 1
                            J_instalments = 0
                            While (J_instalments <= JMaxvar_instalments)
                                ID_ServicePay_Rata_Inizio = content("data")("instalments")(J_instalments)("instalment_id")
                                strStatoServicePayRata = content("data")("instalments")(J_instalments)("instalment_status")
                                If ID_ServicePay_Rata_Inizio = ID_ServicePay_Rata Then
                                    If strStatoServicePayRata = "ERROR" Then
                                        ' rata in stato ERRORE
                                        Exit While
                                    Else
                                        ' rata PAID Or NEW Or CANCELED - NON PUOI FARE NULLA
                                        flag_abort = True
                                        WriteToFile(dtNow.ToString & " - Impossibile modificare una rata che non è in stato ERRORE - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                        Gestione_ServicePay = -103
                                        Exit While
                                    End If
                                End If
                                J_instalments = J_instalments + 1
                            End While
                        End If

                    End If

                ' All three operations first read the sale's remote id and merchant code. op 2
                ' cancels the whole sale and op 5 closes the instalment IDRifRata. op 22 reads the
                ' sale like op 2 but skips the op 2 status checks, and is then turned into op 2
                ' for the cancel call.
                Case 2, 5, 22 ' elimina vendita o rata
                    strSQL = "SELECT ID_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                            " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                    cmdTemp.CommandText = strSQL
                    daTemp.SelectCommand = cmdTemp
                    drTemp = daTemp.SelectCommand.ExecuteReader
                    Do While drTemp.Read()
                        If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                        If Not IsDBNull(drTemp.Item("Merchant_ServicePay")) Then Merchant_ServicePay = drTemp.Item("Merchant_ServicePay")
                    Loop
                    drTemp.Close()
                    drTemp = Nothing

                    ' The condition repeats the Case list, so the remote sale is always read
                    ' before any cancel or close. A failed or empty read sets flag_abort and stops
                    ' the second request.
                    If op = 2 Or op = 5 Or op = 22 Then
                        ID_ServicePay_Rata = DLookupQ("ID_ServicePay", "Gestione_Pagamenti", "ID=" & Num_SqlQ(IDRifRata), Nothing)
                        ' lettura della vendita
                        url = BaseUrl & "sale/" & ID_ServicePay

                        data = Encoding.UTF8.GetBytes("")

                        body = SendRequest(url, data, "application/json", "GET", Token)

                        If Not Nullo_Vuoto(body) Then
                            content = New JavaScriptSerializer().Deserialize(Of Dictionary(Of [String], Object))(body)
                            Outcome_Success = content("outcome")("success")
                            If Outcome_Success = "False" Then
                                flag_abort = True
                                Outcome_Code = content("outcome")("code")
                                Outcome_Message = content("outcome")("message")
                                Outcome_Details = content("outcome")("description")
                                WriteToFile(dtNow.ToString & " - Errore: " & Outcome_Code & " " & Outcome_Message & " " & Outcome_Details & vbCrLf, LogFile)
                                Gestione_ServicePay = -1
                            Else
                                ' A NEW sale may be cancelled at once. An ACTIVE or CANCELED sale
                                ' is scanned for any PAID instalment, and finding one refuses the
                                ' cancel with -100. Any other sale status also refuses with -100.
                                If op = 2 Then
                                    strStatoServicePayVend = content("data")("sale_status").ToString()
                                    If strStatoServicePayVend = "NEW" Then
                                        ' delete is legal and safe: goes ahead to delete the open sale and exit
                                    ElseIf strStatoServicePayVend = "ACTIVE" Or strStatoServicePayVend = "CANCELED" Then
                                        Dim JMaxvar_instalments As Integer = content("data")("instalments").count - 1
                                        J_instalments = 0
                                        While (J_instalments <= JMaxvar_instalments)
                                            strStatoServicePayRata = content("data")("instalments")(J_instalments)("instalment_status")
                                            If strStatoServicePayRata = "PAID" Then
                                                flag_abort = True
                                                WriteToFile(dtNow.ToString & " - Impossibile eliminare una vendita con rate già incassate - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                                Gestione_ServicePay = -100
                                                Exit While
                                            End If

                                            J_instalments = J_instalments + 1
                                        End While
                                    Else
                                        ' sale cannot be deleted, print a descriptive message in the application log 
                                        flag_abort = True
                                        WriteToFile(dtNow.ToString & " - Impossibile eliminare una vendita che non è in stato ATTIVA o ANNULLATA - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                        Gestione_ServicePay = -100
                                    End If
                                    ' An already CANCELED sale with no paid instalment is not sent
                                    ' again. flag_abort stops the request, yet the return value
                                    ' stays 0.
                                    If strStatoServicePayVend = "CANCELED" Then
                                        flag_abort = True
                                    End If
                                End If
                                ' Only the instalment whose remote id matches the stored one is
                                ' checked. PAID refuses with -101, and any other status allows the
                                ' close. When no instalment matches, the close request is still
                                ' sent.
                                If op = 5 Then
                                    Dim JMaxvar_instalments As Integer = content("data")("instalments").count - 1

                                    J_instalments = 0
                                    While (J_instalments <= JMaxvar_instalments)
                                        ID_ServicePay_Rata_Inizio = content("data")("instalments")(J_instalments)("instalment_id")
                                        strStatoServicePayRata = content("data")("instalments")(J_instalments)("instalment_status")

                                        If ID_ServicePay_Rata_Inizio = ID_ServicePay_Rata Then
                                            If strStatoServicePayRata = "PAID" Then
                                                flag_abort = True
                                                WriteToFile(dtNow.ToString & " - Impossibile eliminare una rata pagata - Transazione: " & IDRifTrans & vbCrLf, LogFile)
                                                Gestione_ServicePay = -101
                                            End If
                                            Exit While
                                        End If
                                        J_instalments = J_instalments + 1
                                    End While
                                End If

                            End If

                        Else
                            flag_abort = True
                            Gestione_ServicePay = -1
                        End If
                    End If

                    ' op 22 becomes op 2 only after the status checks above have been skipped for
                    ' it. It therefore cancels without the NEW, ACTIVE and PAID rules, although a
                    ' failed or empty read still stops it.
                    If op = 22 Then
                        op = 2
                    End If
                    ' fine lettura vendita
                    If Not flag_abort Then
                        If op = 2 Then
                            url = BaseUrl & "sale/cancel"
                        ElseIf op = 5 Then
                            url = BaseUrl & "instalment/close"
                        End If

                        Dim lstMainD = New JavaScriptSerializer()
                        Dim lst_main = New List(Of Dictionary(Of [String], Object))()
                        Dim recordSetD As Dictionary(Of [String], Object) = Nothing
                        recordSetD = New Dictionary(Of String, Object)
                        ' A cancel needs the sale id and merchant code, and a close also needs the
                        ' instalment id. Merchant_ServicePay may still hold an earlier value if
                        ' the sale row had a NULL merchant.
                        If op = 2 Then
                            recordSetD.Add("sale_id", ID_ServicePay)
                            recordSetD.Add("merchant_code", Merchant_ServicePay)
                        ElseIf op = 5 Then
                            recordSetD.Add("sale_id", ID_ServicePay)
                            recordSetD.Add("instalment_id", ID_ServicePay_Rata)
                            recordSetD.Add("merchant_code", Merchant_ServicePay)
                        End If

                        lst_main.Add(recordSetD)
                        jsonStr = lstMainD.Serialize(lst_main)

                        ' Unwraps the single-item array into a bare object, the same way as in the
                        ' create path.
                        If Strings.Left(jsonStr, 1) = "[" Then
                            jsonStr = Mid(jsonStr, 2, Len(jsonStr))
                        End If

                        If Strings.Right(jsonStr, 1) = "]" Then
                            jsonStr = Mid(jsonStr, 1, Len(jsonStr) - 1)

                        End If

                        Select Case op
                            Case 2
                                WriteToFile(dtNow.ToString & " - elimina vendita: " & IDRifTrans & " - BODY: " & jsonStr & " - URL: " & url & vbCrLf, LogFile)
                            Case 5
                                WriteToFile(dtNow.ToString & " - elimina rata: " & IDRifTrans & " - " & jsonStr & vbCrLf, LogFile)
                        End Select

                        data = Encoding.UTF8.GetBytes(jsonStr)

                        body = SendRequest(url, data, "application/json", "POST", Token)

                        If Not Nullo_Vuoto(body) Then
                            content = New JavaScriptSerializer().Deserialize(Of Dictionary(Of [String], Object))(body)
                            Outcome_Success = content("outcome")("success")
                            If Outcome_Success = "False" Then
                                Outcome_Code = content("outcome")("code")
                                Outcome_Message = content("outcome")("message")
                                Outcome_Details = content("outcome")("description")
                                WriteToFile(dtNow.ToString & " - Errore: " & Outcome_Code & " " & Outcome_Message & " " & Outcome_Details & vbCrLf, LogFile)
                                If op = 2 Then
                                    WriteToFile(dtNow.ToString & " - Errore nell'eliminazione della vendita " & vbCrLf, LogFile)
                                ElseIf op = 5 Then
                                    WriteToFile(dtNow.ToString & " - Errore nell'eliminazione della rata " & vbCrLf, LogFile)
                                End If
                                Gestione_ServicePay = -1
                            Else
                                ' aggiornamento dello stato previsto in caso di elimina vendita
                                If op = 2 Then
                                    ' After a successful cancel, the sale gets local state 5
                                    ' without the remote state being read back. A successful
                                    ' instalment close writes nothing locally, so that payment row
                                    ' keeps its old state until a later status sync.
                                    Stato_ServicePay_New = 5
                                    strSQL = "UPDATE Gestione_Vendite " &
                                            " SET Stato_ServicePay=" & Num_SqlQ(Stato_ServicePay_New) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    cmdTemp1.CommandText = strSQL
                                    cmdTemp1.ExecuteNonQuery()
                                End If
                            End If

                        Else
                            Gestione_ServicePay = -1
                        End If
                    End If

                ' Status sync. op 6 refreshes one transaction. op 7 refreshes every eligible sale,
                ' optionally for one Codice_Centro, and then handles cash desks. op 8 works only
                ' on rows already queued and updates only the work table's Tipologia, leaving
                ' sales and payments untouched.
                Case 6, 7, 8
                    ' Captured before the long sync runs, so a desk opened at the end of op 7 gets
                    ' the time the sync started.
                    Dim data_ora As DateTime = Date.Now
                    ' deve essere forzato qui altrimenti lo asincrono non lo vede 
                    If op = 7 Then
                        ' For op 7 the Codice_Operatore argument is replaced by the stored
                        ' setting; op 6 and 8 keep the value passed in.
                        Codice_Operatore = DLookupQ("Codice_Operatore_Incassi", "Impostazioni_Funzionamento", Nothing, Nothing)
                    End If
                    If op = 6 Or op = 7 Then
                        strSQL = "DELETE FROM wTmp_VenditeIncas "
                        cmdTemp.CommandText = strSQL
                        cmdTemp.ExecuteNonQuery()

                        ' The work table is refilled with the transaction key, the remote sale id
                        ' as IDRif and the local state as Tipologia. Only sales with a remote id
                        ' and a state of 1, 2 or 3 qualify.
                        strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione, IDRif, Tipologia) " &
                            " SELECT Cd_Transazione, ID_ServicePay, Stato_ServicePay " &
                            " FROM Gestione_Vendite "
                        If op = 6 Then
                            strSQL = strSQL & " WHERE ID_ServicePay<>0 AND Stato_ServicePay IN (1,2,3) AND Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                        ElseIf op = 7 Then
                            strSQL = strSQL & " WHERE ID_ServicePay<>0 AND Stato_ServicePay IN (1,2,3)"
                            ' When Nullo_Vuoto reports Codice_Centro as empty, no centre filter is
                            ' added and every centre is synced.
                            If Not Nullo_Vuoto(Codice_Centro) Then
                                strSQL = strSQL & " AND Codice_Centro=" & CChrQ(Codice_Centro)
                            End If
                        End If
                        cmdTemp.CommandText = strSQL
                        cmdTemp.ExecuteNonQuery()

                        If op = 6 Then
                            ' For op 6, the transaction is dropped again when any of its payments
                            ' has a remote id and a state of 2 or 6, so such a sale is not
                            ' refreshed by this call.
                            strSQL = "DELETE FROM wTmp_VenditeIncas " &
                                " WHERE Cd_Transazione In (SELECT TOP 1 Cd_Transazione FROM Gestione_Pagamenti WHERE Gestione_Pagamenti.Cd_Transazione=wTmp_VenditeIncas.Cd_Transazione AND ID_ServicePay>0 AND Stato_ServicePay In(2,6)) "
                            cmdTemp.CommandText = strSQL
                            cmdTemp.ExecuteNonQuery()
                        End If
                    End If
                    ' Only op 8 can match here, since op 10 is handled in the create Case. op 6
                    ' and 7 therefore always loop over the whole work table.
                    If (op = 10 Or op = 8) And Not (Nullo_Vuoto(ID_Sessione) Or ID_Sessione = 0) Then
                        strIDSessione = " WHERE ID_Sessione=" & ID_Sessione
                    End If

                    Dim rsNumVendite As Integer
                    ' The count only sizes the progress bar. When it is zero a line is logged and
                    ' both loops below simply read no rows.
                    strSQL = "SELECT Count(*) " &
                        " FROM wTmp_VenditeIncas " & strIDSessione
                    cmdTemp.CommandText = strSQL
                    daTemp.SelectCommand = cmdTemp
                    drTemp = daTemp.SelectCommand.ExecuteReader
                    Do While drTemp.Read()
                        rsNumVendite = drTemp.Item(0)
                    Loop
                    drTemp.Close()
                    drTemp = Nothing
                    If rsNumVendite = 0 Then
                        WriteToFile(dtNow.ToString & " - Aggiornamento stato: nessuna vendita da elaborare" & vbCrLf, LogFile)
                    End If
                    ProgressBar1.Maximum = rsNumVendite
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Value = 0
                    LblMessaggi.Text = ""
                    Dim IndVendita As Integer = 1
                    strSQL = " SELECT Cd_Transazione, IDRif AS ID_ServicePay, Tipologia AS Stato_ServicePay " &
                            " FROM wTmp_VenditeIncas " & strIDSessione
                    cmdTemp.CommandText = strSQL
                    daTemp.SelectCommand = cmdTemp
                    drTemp = daTemp.SelectCommand.ExecuteReader
                    Do While drTemp.Read()
                        ' Value is set before IndVendita is incremented, so the bar runs from 1 up
                        ' to the counted total. Application.DoEvents keeps the form repainting and
                        ' responsive between the remote calls.
                        ProgressBar1.Value = IndVendita
                        ProgressBar1.Refresh()
                        LblMessaggi.Text = "Elaborate vendite: " & IndVendita & " di " & rsNumVendite
                        Application.DoEvents()
                        ' The current key goes into IDRifTrans_Corrente, not IDRifTrans, so the
                        ' argument is still intact for the op 6 rebuild after this loop.
                        If Not IsDBNull(drTemp.Item("Cd_Transazione")) Then IDRifTrans_Corrente = drTemp.Item("Cd_Transazione")
                        If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                        If Not IsDBNull(drTemp.Item("Stato_ServicePay")) Then Stato_ServicePay = drTemp.Item("Stato_ServicePay")

                        ' The remote sale id comes from the IDRif column, so the work table row,
                        ' not Gestione_Vendite, decides which sale is read.
                        url = BaseUrl & "sale/" & ID_ServicePay

                        data = Encoding.UTF8.GetBytes("")

                        body = SendRequest(url, data, "application/json", "GET", Token)

                        If Not Nullo_Vuoto(body) Then
                            content = New JavaScriptSerializer().Deserialize(Of Dictionary(Of [String], Object))(body)
                            Outcome_Success = content("outcome")("success")
                            ' A refused read is only logged together with the transaction key.
                            ' Unlike the other paths it leaves the return value unchanged, and the
                            ' loop moves on.
                            If Outcome_Success = "False" Then
                                Outcome_Code = content("outcome")("code")
                                Outcome_Message = content("outcome")("message")
                                Outcome_Details = content("outcome")("description")
                                WriteToFile(dtNow.ToString & " - Errore: " & Outcome_Code & " " & Outcome_Message & " " & Outcome_Details & " - Transazione: " & IDRifTrans_Corrente & vbCrLf, LogFile)
                            Else
                                strStatoServicePayVend = content("data")("sale_status").ToString()
                                Stato_ServicePay_New = Get_Stato_ServicePay(1, strStatoServicePayVend)

                                ' Writes happen only when the mapped state differs from the queued
                                ' Tipologia. Updating Tipologia as well keeps the work table
                                ' current for op 8, which writes nothing else.
                                If Stato_ServicePay_New <> Stato_ServicePay Then

                                    If op <> 8 Then
                                        strSQL = "UPDATE Gestione_Vendite " &
                                            " SET Stato_ServicePay=" & Num_SqlQ(Stato_ServicePay_New) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans_Corrente)
                                        cmdTemp1.CommandText = strSQL
                                        cmdTemp1.ExecuteNonQuery()
                                    End If

                                    strSQL = "UPDATE wTmp_VenditeIncas " &
                                        " SET Tipologia=" & Num_SqlQ(Stato_ServicePay_New) &
                                        " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans_Corrente)
                                    cmdTemp1.CommandText = strSQL
                                    cmdTemp1.ExecuteNonQuery()
                                End If
                                ' Here each remote instalment is matched to local payments by its
                                ' instalment_id, not by date as in the create path. The first
                                ' update skips rows already in the mapped state. The second marks
                                ' as paid any unpaid row now in state 3, stamping the current date
                                ' and time and, when given, Codice_Operatore.
                                Dim JMaxvar_instalments As Integer = content("data")("instalments").count - 1
                                J_instalments = 0
                                While (J_instalments <= JMaxvar_instalments)
                                    ID_ServicePay_Rata_Inizio = content("data")("instalments")(J_instalments)("instalment_id")
                                    Data_Scadenza = content("data")("instalments")(J_instalments)("expiry_date")
                                    strStatoServicePayRata = content("data")("instalments")(J_instalments)("instalment_status")
                                    strtipo_sepa = content("data")("instalments")(J_instalments)("payment_method_type")
                                    Stato_ServicePay_New = Get_Stato_ServicePay(2, strStatoServicePayRata)

                                    If op <> 8 Then
                                        strSQL = "UPDATE Gestione_Pagamenti " &
                                            " SET Stato_ServicePay=" & Num_SqlQ(Stato_ServicePay_New) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans_Corrente) & " AND ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Rata_Inizio) &
                                            " AND Stato_ServicePay<>" & Num_SqlQ(Stato_ServicePay_New)
                                        cmdTemp1.CommandText = strSQL
                                        cmdTemp1.ExecuteNonQuery()

                                        strSQL = "UPDATE Gestione_Pagamenti " &
                                                " SET Pagato=1, Data_Pagamento=" & Data_SqlQ(Date.Now) & ", Ora_Pagamento=" & Ora_SqlG(Date.Now)
                                        If Not Nullo_Vuoto(Codice_Operatore) Then
                                            strSQL = strSQL & ", Codice_Operatore=" & CChrQ(Codice_Operatore)
                                        End If
                                        strSQL = strSQL & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans_Corrente) & " AND ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Rata_Inizio) & " AND Stato_ServicePay=3 AND Pagato=0"
                                        cmdTemp1.CommandText = strSQL
                                        cmdTemp1.ExecuteNonQuery()

                                        ' payment_method_type decides which integration type the
                                        ' payment row uses. SEPA moves a type 2 row to the payment
                                        ' code with Tipo_Integrazione 5, and CARD moves a type 5
                                        ' row to the code with type 2. Any other text, or a lookup
                                        ' that returns 0, leaves Tipo_Scadenza unchanged.
                                        If strtipo_sepa = "SEPA" Then
                                            cd_int = DLookupQ("Cd_Pagamento", "Tabella_Pagamento", "Tipo_Integrazione=5", Nothing)
                                            If Not cd_int = 0 Then
                                                ' aggiorna la scadenza dell'incasso come pagopa
                                                strSQL = "UPDATE Gestione_Pagamenti " &
                                                    " SET Tipo_Scadenza=" & Num_SqlQ(cd_int) &
                                                    " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans_Corrente) & " AND ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Rata_Inizio) &
                                                    " AND Tipo_Integrazione=2"
                                                cmdTemp1.CommandText = strSQL
                                                cmdTemp1.ExecuteNonQuery()
                                            End If
                                        Else
                                            If strtipo_sepa = "CARD" Then
                                                'aggiorna la scadenza dell'incasso come domiciliato
                                                cd_int = DLookupQ("Cd_Pagamento", "Tabella_Pagamento", "Tipo_Integrazione=2", Nothing)
                                                If Not cd_int = 0 Then
                                                    strSQL = "UPDATE Gestione_Pagamenti " &
                                                    " SET Tipo_Scadenza=" & Num_SqlQ(cd_int) &
                                                    " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans_Corrente) & " AND ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Rata_Inizio) &
                                                    " AND Tipo_Integrazione=5"
                                                    cmdTemp1.CommandText = strSQL
                                                    cmdTemp1.ExecuteNonQuery()
                                                End If
                                            End If
                                        End If
                                    End If

                                    J_instalments = J_instalments + 1
                                End While
                            End If
                        End If
                        IndVendita = IndVendita + 1
                    Loop
                    drTemp.Close()
                    drTemp = Nothing
                    ' Apart from op 8, a second pass re-sends sales that have gained payments with
                    ' no remote id. For this pass, op 6 and 7 rebuild the work table from sales in
                    ' state 1 to 4 that have a remote id and a non-NULL Data_ServicePay. op 6
                    ' again drops a transaction that has a payment in state 2 or 6.
                    If op <> 8 Then
                        If op = 6 Or op = 7 Then
                            strSQL = "DELETE FROM wTmp_VenditeIncas "
                            cmdTemp.CommandText = strSQL
                            cmdTemp.ExecuteNonQuery()

                            strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione, IDRif, Tipologia) " &
                                " SELECT Cd_Transazione, ID_ServicePay, Stato_ServicePay " &
                                " FROM Gestione_Vendite "
                            If op = 6 Then
                                strSQL = strSQL & " WHERE Stato_ServicePay IN (1,2,3,4) AND ID_ServicePay<>0 AND Not Data_ServicePay Is Null AND Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                            ElseIf op = 7 Then
                                strSQL = strSQL & " WHERE Stato_ServicePay IN (1,2,3,4) AND ID_ServicePay<>0 AND Not Data_ServicePay Is Null"
                                If Not Nullo_Vuoto(Codice_Centro) Then
                                    strSQL = strSQL & " AND Codice_Centro=" & CChrQ(Codice_Centro)
                                End If
                            End If
                            cmdTemp.CommandText = strSQL
                            cmdTemp.ExecuteNonQuery()

                            If op = 6 Then
                                strSQL = "DELETE FROM wTmp_VenditeIncas " &
                                    " WHERE Cd_Transazione In (SELECT TOP 1 Cd_Transazione FROM Gestione_Pagamenti WHERE Gestione_Pagamenti.Cd_Transazione=wTmp_VenditeIncas.Cd_Transazione AND ID_ServicePay>0 AND Stato_ServicePay In(2,6)) "
                                cmdTemp.CommandText = strSQL
                                cmdTemp.ExecuteNonQuery()
                            End If
                        End If
                        ' The work table is read as it now stands. The session filter applies only
                        ' when strIDSessione was set earlier, which happens only for op 8, and op
                        ' 8 never reaches this block.
                        strSQL = "SELECT Cd_Transazione " &
                            " FROM wTmp_VenditeIncas " & strIDSessione
                        cmdTemp2.CommandText = strSQL
                        daTemp.SelectCommand = cmdTemp2
                        drTemp2 = daTemp.SelectCommand.ExecuteReader

                        Do While drTemp2.Read()
                            IDRifTrans = drTemp2.Item("Cd_Transazione")
                            DesOut = ""
                            utilizzo_intestazione = True
                            sepa = False
                            ' Only transactions with at least one type 2 or 5 payment still
                            ' lacking a remote id go further. The others are left in the work
                            ' table untouched.
                            strSQL = " SELECT TOP 1 ID " &
                                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                " AND Tipo_Integrazione IN (2,5) AND ID_ServicePay=0 "
                            cmdTemp.CommandText = strSQL
                            daTemp.SelectCommand = cmdTemp
                            drTemp = daTemp.SelectCommand.ExecuteReader
                            If Not drTemp.HasRows Then
                                utilizzo_intestazione = False
                            End If
                            drTemp.Close()
                            drTemp = Nothing
                            If utilizzo_intestazione Then
                                strSQL = "SELECT Codice_Cliente, Data_Transazione, DesVendita, ID_ServicePay, Stato_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                                    " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                cmdTemp.CommandText = strSQL
                                daTemp.SelectCommand = cmdTemp
                                drTemp = daTemp.SelectCommand.ExecuteReader
                                Do While drTemp.Read()
                                    If Not IsDBNull(drTemp.Item("Codice_Cliente")) Then Codice_Cliente = drTemp.Item("Codice_Cliente")
                                    If Not IsDBNull(drTemp.Item("Data_Transazione")) Then Data_Transazione = drTemp.Item("Data_Transazione")
                                    If Not IsDBNull(drTemp.Item("DesVendita")) Then DesOut = DesOut & drTemp.Item("DesVendita") & " "
                                    If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                                    If Not IsDBNull(drTemp.Item("Stato_ServicePay")) Then Stato_ServicePay = drTemp.Item("Stato_ServicePay")
                                    If Not IsDBNull(drTemp.Item("Merchant_ServicePay")) Then Merchant_ServicePay = drTemp.Item("Merchant_ServicePay")
                                Loop
                                drTemp.Close()
                                drTemp = Nothing
                                ' Unlike the create path, sale_amount here sums only unpaid
                                ' payments, matching the instalments that will be sent.
                                strSQL = " SELECT SUM(Costo_Pagamento) AS Importo FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & " AND Tipo_Integrazione IN (2,5) AND Pagato=0"
                                cmdTemp.CommandText = strSQL
                                daTemp.SelectCommand = cmdTemp
                                drTemp = daTemp.SelectCommand.ExecuteReader
                                Do While drTemp.Read()
                                    If Not IsDBNull(drTemp.Item("Importo")) Then ImpTotale = drTemp.Item("Importo")
                                Loop
                                drTemp.Close()
                                drTemp = Nothing

                                ' ParamRun binds IDRifTrans to @p0 and its result is used as a
                                ' count. Any type 5 payment, paid or not, sets sepa.
                                If ParamRun("SELECT Count(*) FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento WHERE Cd_Transazione=@p0 AND Tipo_Integrazione=5", IDRifTrans) > 0 Then
                                    sepa = True
                                End If
                                strSQL = "SELECT Cognome, Nome, EMail, Cognome_G, Nome_G " &
                                    " FROM Anagrafica_Clienti " &
                                    " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                                cmdTemp.CommandText = strSQL
                                daTemp.SelectCommand = cmdTemp
                                drTemp = daTemp.SelectCommand.ExecuteReader
                                Do While drTemp.Read()
                                    If Not IsDBNull(drTemp.Item("Cognome")) Then Cognome = drTemp.Item("Cognome")
                                    If Not IsDBNull(drTemp.Item("Nome")) Then Nome = drTemp.Item("Nome")
                                    If Not IsDBNull(drTemp.Item("EMail")) Then
                                        EMail = drTemp.Item("EMail")
                                    Else
                                        EMail = ""
                                    End If
                                    If Not IsDBNull(drTemp.Item("Cognome_G")) Then
                                        Cognome_G = drTemp.Item("Cognome_G")
                                    Else
                                        Cognome_G = ""
                                    End If
                                    If Not IsDBNull(drTemp.Item("Nome_G")) Then
                                        Nome_G = drTemp.Item("Nome_G")
                                    Else
                                        Nome_G = ""
                                    End If
                                Loop
                                drTemp.Close()
                                drTemp = Nothing
                                ' The e-mail rule is the same as in the create path: the sale is
                                ' not re-sent, the return value becomes -1, and the row stays in
                                ' the work table.
                                If Nullo_Vuoto(EMail) Then
                                    WriteToFile(dtNow.ToString & " - Indirizzo email mancante per l'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                    Gestione_ServicePay = -1
                                    utilizzo_intestazione = False
                                End If
                                ' intestatario della fattura da intestazione
                                If Not Nullo_Vuoto(Cognome_G) And Not Nullo_Vuoto(Nome_G) Then
                                    Cognome = Cognome_G
                                    Nome = Nome_G
                                End If
                            End If
                            ' inizio la preparazione della risposta
                            If utilizzo_intestazione Then

                                Dim jsonSerialiser = New JavaScriptSerializer()
                                Dim lstMain = New List(Of Dictionary(Of [String], Object))()
                                Dim recordSet As Dictionary(Of [String], Object) = Nothing
                                recordSet = New Dictionary(Of String, Object)
                                ' previous_sale_id is the sale's current remote id, and
                                ' replace_sale is Y where the create path sends N. Both are added
                                ' before the instalment loop below overwrites ID_ServicePay.
                                recordSet.Add("previous_sale_id", ID_ServicePay)
                                recordSet.Add("replace_sale", "Y")
                                recordSet.Add("replace_sale_send_doc", "false")
                                DesOut = Strings.Left(DesOut, 120)
                                recordSet.Add("merchant_code", Merchant_ServicePay)
                                recordSet.Add("customer_email", EMail)
                                recordSet.Add("service", DesOut)
                                recordSet.Add("sale_date", Format(Data_Transazione, "yyyy-MM-dd"))
                                recordSet.Add("sale_amount", (Conversione_Euro_Dett(ImpTotale, 0)))
                                recordSet.Add("name", Nome)
                                recordSet.Add("surname", Cognome)
                                If sepa Then
                                    recordSet.Add("sepa", "true")
                                End If

                                Dim lstRate = New List(Of Dictionary(Of [String], Object))()
                                Dim recordSetRate As Dictionary(Of [String], Object) = Nothing

                                ' The new instalment list again holds only unpaid rows with a
                                ' positive amount and empty ids, so paid instalments are not part
                                ' of the replacement sale.
                                strSQL = " SELECT ID, Scadenza_Pagamento, Costo_Pagamento, ID_ServicePay, Stato_ServicePay " &
                                    " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                    " AND Tipo_Integrazione IN (2,5) AND Pagato=0 AND Costo_Pagamento>0"
                                cmdTemp.CommandText = strSQL
                                daTemp.SelectCommand = cmdTemp
                                drTemp = daTemp.SelectCommand.ExecuteReader
                                Do While drTemp.Read()
                                    If Not IsDBNull(drTemp.Item("ID")) Then ID_Pagamento = drTemp.Item("ID")
                                    If Not IsDBNull(drTemp.Item("Scadenza_Pagamento")) Then Scadenza_Pagamento = drTemp.Item("Scadenza_Pagamento")
                                    If Not IsDBNull(drTemp.Item("Costo_Pagamento")) Then CostoPagamento = drTemp.Item("Costo_Pagamento")
                                    If Not IsDBNull(drTemp.Item("ID_ServicePay")) Then ID_ServicePay = drTemp.Item("ID_ServicePay")
                                    If Not IsDBNull(drTemp.Item("Stato_ServicePay")) Then Stato_ServicePay = drTemp.Item("Stato_ServicePay")

                                    recordSetRate = New Dictionary(Of String, Object)
                                    recordSetRate.Add("instalment_id", "")
                                    recordSetRate.Add("amount", (Conversione_Euro_Dett(CostoPagamento, 0)))
                                    recordSetRate.Add("expiry_date", Format(Scadenza_Pagamento, "yyyy-MM-dd"))
                                    lstRate.Add(recordSetRate)

                                Loop
                                drTemp.Close()
                                drTemp = Nothing
                                recordSet.Add("instalments", lstRate)
                                lstMain.Add(recordSet)

                                jsonStr = jsonSerialiser.Serialize(lstMain)
                                If Strings.Left(jsonStr, 1) = "[" Then
                                    jsonStr = Mid(jsonStr, 2, Len(jsonStr))
                                End If

                                If Strings.Right(jsonStr, 1) = "]" Then
                                    jsonStr = Mid(jsonStr, 1, Len(jsonStr) - 1)

                                End If
                                WriteToFile(dtNow.ToString & " - allinea vendita: " & IDRifTrans & " - " & jsonStr & vbCrLf, LogFile)

                                url = BaseUrl & "sale"
                                data = Encoding.UTF8.GetBytes(jsonStr)

                                body = SendRequest(url, data, "application/json", "POST", Token)

                                If Not Nullo_Vuoto(body) Then
                                    content = New JavaScriptSerializer().Deserialize(Of Dictionary(Of [String], Object))(body)
                                    Outcome_Success = content("outcome")("success")
                                    If Outcome_Success = "False" Then
                                        Outcome_Code = content("outcome")("code")
                                        Outcome_Message = content("outcome")("message")
                                        Outcome_Details = content("outcome")("description")
                                        WriteToFile(dtNow.ToString & " - Errore: " & Outcome_Code & " " & Outcome_Message & " " & Outcome_Details & vbCrLf, LogFile)
                                        WriteToFile(dtNow.ToString & " - Errore sulla vendita " & IDRifTrans & " dell'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                        Gestione_ServicePay = -1
                                    End If

                                    If Outcome_Success <> "False" Then
                                        ID_ServicePay_Vend = content("data")("sale_id")

                                        strStatoServicePayVend = content("data")("sale_status").ToString()
                                        Stato_ServicePay_New = Get_Stato_ServicePay(1, strStatoServicePayVend)
                                        strSQL = "UPDATE Gestione_Vendite " &
                                            " SET ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Vend) & ", Stato_ServicePay=" & Num_SqlQ(Stato_ServicePay_New) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                        cmdTemp1.CommandText = strSQL
                                        cmdTemp1.ExecuteNonQuery()

                                        ' Remote ids and states are written back by due date, as
                                        ' in the create path, so payments sharing a date on this
                                        ' transaction receive the same instalment id.
                                        Dim JMaxvar_instalments As Integer = content("data")("instalments").count - 1
                                        J_instalments = 0
                                        While (J_instalments <= JMaxvar_instalments)
                                            ID_ServicePay_Rata_Inizio = content("data")("instalments")(J_instalments)("instalment_id")
                                            Data_Scadenza = content("data")("instalments")(J_instalments)("expiry_date")
                                            strStatoServicePayRata = content("data")("instalments")(J_instalments)("instalment_status")
                                            Stato_ServicePay_New = Get_Stato_ServicePay(2, strStatoServicePayRata)

                                            strSQL = "UPDATE Gestione_Pagamenti " &
                                                " SET ID_ServicePay=" & Num_SqlQ(ID_ServicePay_Rata_Inizio) & ", Stato_ServicePay=" & Num_SqlQ(Stato_ServicePay_New) &
                                                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & " AND Scadenza_Pagamento=" & Data_SqlQ(Data_Scadenza) &
                                                " AND Tipo_Integrazione In (2,5)"
                                            cmdTemp1.CommandText = strSQL
                                            cmdTemp1.ExecuteNonQuery()
                                            J_instalments = J_instalments + 1
                                        End While


                                        ' Once stored, the transaction leaves the work table and
                                        ' its Data_ServicePay is cleared to NULL. The rebuild
                                        ' above requires a non-NULL Data_ServicePay, so the sale
                                        ' is not picked for re-sending again until that column
                                        ' holds a value once more.
                                        strSQL = "DELETE FROM wTmp_VenditeIncas " &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                        cmdTemp.CommandText = strSQL
                                        cmdTemp.ExecuteNonQuery()

                                        ' svuoto il data_servicepay in modo che reinizializza tutto
                                        strSQL = "UPDATE Gestione_Vendite " &
                                            " SET Data_ServicePay=Null " &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                        cmdTemp.CommandText = strSQL
                                        cmdTemp.ExecuteNonQuery()
                                    End If
                                Else

                                    ' In this pass an empty reply counts as a failure, and the
                                    ' transaction stays queued.
                                    Gestione_ServicePay = -1

                                End If
                            End If

                        Loop
                        drTemp2.Close()
                        drTemp2 = Nothing
                    End If
                    ' Cash desk handling runs only for op 7, and only when the form-level
                    ' Codice_Operatore_Incassi is set. That field is separate from the
                    ' Codice_Operatore argument loaded from settings at the start.
                    If op = 7 Then
                        ' apertura cassa automatica in incassi
                        If Multi_Cassa = 0 Then
                            ' singolo punto cassa
                            If Not Nullo_Vuoto(Codice_Operatore_Incassi) Then
                                ' forzatura attiva
                                If DCountQ("*", "Gestione_Cassa", "Not Data_Apertura Is Null AND Data_Chiusura Is Null AND Multi_Cassa=0", 0) = 0 Then
                                    ' Creazione cassa (in automatico - solo se non c'è nulla aperto)
                                    strSQL = "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura) " &
                                        " VALUES (" & Data_SqlQ(Date.Now) & ", " & Ora_SqlG(data_ora) & " ," & CChrQ(Codice_Operatore_Incassi) & ")"
                                    ' With Multi_Cassa 0, a desk row is inserted only when no
                                    ' Multi_Cassa 0 desk is currently open. The opening date is
                                    ' today and the time is data_ora.
                                    RunCommandFromSQL(strSQL, 30)
                                End If
                                ' Genera_Documenti runs whenever any invoice counter has a
                                ' non-zero Gen_Aut, whether or not a desk was just opened.
                                If DCountQ("*", "Contatori_Fatture_Testate", "Gen_Aut<>0", 0) > 0 Then
                                    Genera_Documenti()
                                End If
                            End If
                        Else
                            If Not Nullo_Vuoto(Codice_Operatore_Incassi) Then
                                'multi punto cassa
                                strSQL = "SELECT ID, Data_Apertura " &
                                    " FROM Gestione_Cassa " &
                                    " WHERE Data_Apertura<" & Data_SqlQ(Date.Now) & " AND Data_Chiusura Is Null AND Operatore_Apertura=" & CChrQ(Codice_Operatore_Incassi) & " ORDER BY Data_Apertura"
                                ' Every desk this operator opened before today and never closed
                                ' gets closed here, one at a time in opening order.
                                drTemp2 = GetReaderFromSQL(strSQL, 30)
                                If drTemp2.HasRows Then
                                    Do While drTemp2.Read()
                                        ' The closing amount is the sum of paid type 2 and 5
                                        ' payments dated on the desk's opening day, for all
                                        ' operators, and it is written both as Importo_Movimenti
                                        ' and as Importo_Chiusura. Importo is reset to 0 first, so
                                        ' a day without payments closes at 0 rather than at the
                                        ' previous desk's total.
                                        strSQL = " SELECT SUM(Costo_Pagamento) AS TotImporto FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                            " WHERE Data_Pagamento=" & Data_SqlQ(drTemp2!Data_Apertura) & " AND Tabella_Pagamento.Tipo_Integrazione IN (2,5) AND Pagato<>0"
                                        Importo = 0
                                        drTemp1 = GetReaderFromSQL(strSQL, 30)
                                        If drTemp1.HasRows Then
                                            Do While drTemp1.Read()
                                                If Not IsDBNull(drTemp1.Item("TotImporto")) Then Importo = drTemp1.Item("TotImporto")
                                            Loop
                                        End If
                                        drTemp1.Close()
                                        ' The two branches differ only in the base date
                                        ' carried with the fixed closing time, chosen by
                                        ' Versione_Aldelix.
                                        If Versione_Aldelix = "7" Then
                                            ' Data_Chiusura is the desk's own opening date, so
                                            ' each stale desk is closed on the day it was opened,
                                            ' at a fixed end-of-day time.
                                            strSQL = "UPDATE Gestione_Cassa " &
                                                " SET Data_Chiusura=" & Data_SqlQ(drTemp2!Data_Apertura) & ", Ora_Chiusura='1900-01-01 23:59:59.000', Operatore_Chiusura=" & CChrQ(Codice_Operatore_Incassi) &
                                                ", Importo_Movimenti=" & Num_SqlQ(Importo) & ", Importo_Chiusura=" & Num_SqlQ(Importo) &
                                                " WHERE ID=" & Num_SqlQ(drTemp2!ID)
                                        Else
                                            strSQL = "UPDATE Gestione_Cassa " &
                                                " SET Data_Chiusura=" & Data_SqlQ(drTemp2!Data_Apertura) & ", Ora_Chiusura='1899-12-30 23:59:59.000', Operatore_Chiusura=" & CChrQ(Codice_Operatore_Incassi) &
                                                ", Importo_Movimenti=" & Num_SqlQ(Importo) & ", Importo_Chiusura=" & Num_SqlQ(Importo) &
                                                " WHERE ID=" & Num_SqlQ(drTemp2!ID)
                                        End If

                                        RunCommandFromSQL(strSQL, 30)
                                    Loop
                                End If
                                drTemp2.Close()

                                ' ricerca cassa del giorno attuale aperta dall'utente in quel giorno 
                                ' In caso di cassa stato PUNTO CASSA 
                                If DCountQ("*", "Gestione_Cassa", "Data_Apertura=" & Data_SqlQ(Date.Now) & " AND Operatore_Apertura=" & CChrQ(Codice_Operatore_Incassi), 0) = 0 Then
                                    ' A new desk for today is inserted only when this operator has
                                    ' no desk opened today, whether that desk is open or closed.
                                    ' It carries Multi_Cassa -1 and a fixed start-of-day time,
                                    ' with the same Versione_Aldelix split as the closing step.
                                    If Versione_Aldelix = "7" Then
                                        strSQL = "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura, Multi_Cassa) " &
                                            " VALUES (" & Data_SqlQ(Date.Now) & ", '1900-01-01 00:00:00.000'," & CChrQ(Codice_Operatore_Incassi) & ", -1)"
                                    Else
                                        strSQL = "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura, Multi_Cassa) " &
                                            " VALUES (" & Data_SqlQ(Date.Now) & ", '1899-12-30 00:00:00.000'," & CChrQ(Codice_Operatore_Incassi) & ", -1)"
                                    End If
                                    RunCommandFromSQL(strSQL, 30)
                                End If
                                If DCountQ("*", "Contatori_Fatture_Testate", "Gen_Aut<>0", 0) > 0 Then
                                    Genera_Documenti()
                                End If
                            End If
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' Any exception ends the whole call, including a missing key in a reply, a failed
            ' conversion or a database error. Statements already run stay applied, since none of
            ' them is inside a transaction. Queued rows not yet reached are left for a later run,
            ' and the result is -1.
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
            Gestione_ServicePay = -1
        End Try
    End Function

End Class
