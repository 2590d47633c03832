' Helpers in clsWebClass for calls to a payment institution and to a push server. Most procedures
' catch their own exceptions: they set TuttoOK to 0, store the text in MsgErrore and log it with
' WriteLog. SendRequest performs an HTTP call and returns the body as text. Get_Stato_ServicePay
' turns the payment service's status words into numeric codes, and AES_Encrypt and URLEncode
' prepare values for sending. Test_ServicePay is the public entry: it opens the shared connection
' cnGlob, records a session row, hands off to Gestione_ServicePay and wraps the outcome in an XML
' string.
Imports System.Data.SqlClient
Imports System.IO
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.ServiceModel.Activation
Imports System.Security.Cryptography
Imports System.Text

Imports System.Net
Imports System.Net.Mail
Imports MimeKit
Imports MailKit.Net.Smtp
Imports System.Web.UI.WebControls
Imports System.Web.Script
Imports System.Web.Script.Serialization

Partial Public Class clsWebClass

#Region "CHIAMATE ISTITUTI DI PAGAMENTO"
    ''' <summary>
    ''' Returns Base64 text of everything written through the encryptor: the 16 random IV bytes
    ''' followed by the UTF-8 data. The key bytes are the ASCII codes of sKey, so a 16-character key
    ''' gives a 128-bit key. A length AES does not accept makes the Key assignment throw, and with
    ''' no Try here the exception reaches the caller. The return type is Object.
    ''' </summary>
    Private Function AES_Encrypt(ByVal dataToEncrypt As String, ByVal sKey As String)
        Dim aesEncryptor As System.Security.Cryptography.AesCryptoServiceProvider = New System.Security.Cryptography.AesCryptoServiceProvider()
        aesEncryptor.KeySize = 128
        aesEncryptor.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
        Dim rn As New RNGCryptoServiceProvider()
        Dim IV(15) As Byte
        rn.GetBytes(IV)
        aesEncryptor.IV = IV
        Dim e As System.Security.Cryptography.ICryptoTransform = aesEncryptor.CreateEncryptor()

        Dim mStream As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim cStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(mStream, e, System.Security.Cryptography.CryptoStreamMode.Write)

        ' Encrypts the data to encrypt.
        Dim c As System.Text.UTF8Encoding = New System.Text.UTF8Encoding(True)
        ' UTF8Encoding(True) only affects GetPreamble; GetBytes emits no byte-order mark, so only
        ' the text's own bytes are encrypted.
        Dim dataToEncBytes() As Byte = c.GetBytes(dataToEncrypt)

        ' Writes encrypted data to the memory stream.
        cStream.Write(IV, 0, IV.Length)
        cStream.Write(dataToEncBytes, 0, dataToEncBytes.Length)

        ' Closing the CryptoStream flushes the final padded block into mStream, so the stream must
        ' be closed before ToArray or the last block would be missing.
        cStream.Close()
        ' Returns the encrypted data as string.
        Return Convert.ToBase64String(mStream.ToArray())
    End Function

    ''' <summary>
    ''' Returns the response body as text for both successful and HTTP-error replies, so callers
    ''' must inspect the content. A failure with no response, or any other exception, returns "-1".
    ''' </summary>
    Private Function SendRequest(ByVal uri As String, ByVal jsonDataBytes As Byte(), ByVal contentType As String, ByVal method As String, ByVal token As String) As String
        Dim reader As StreamReader
        Dim dataStream As Stream
        Dim NomeFunzione As String = "SendRequest"

        Try
            ' TLS 1.2 Forzo protocollo di sicurezza 
            ServicePointManager.SecurityProtocol = CType(3072, SecurityProtocolType)

            ' Invio la richiesta verso il servizio
            Dim req As WebRequest = WebRequest.Create(uri)

            req.ContentType = contentType
            req.Method = method

            If Not Nullo_Vuoto(token) Then
                req.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & token)
            End If

            ' An empty array sends no body. A Nothing array raises an exception, which the general
            ' handler turns into "-1".
            If jsonDataBytes.Length > 0 Then
                req.ContentLength = jsonDataBytes.Length
                dataStream = req.GetRequestStream()
                ' Scrivo i dati da inviare nel Body della Chiamata
                dataStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                dataStream.Close()
            End If

            Using response As WebResponse = req.GetResponse()
                dataStream = response.GetResponseStream()

                ' Leggo la risposta
                reader = New StreamReader(dataStream)
                ' Converto la risposta in una stringa 
                Dim responseFromServer As String = reader.ReadToEnd()

                reader.Close()
                dataStream.Close()

                SendRequest = responseFromServer
            End Using
        Catch ex As WebException
            ' WebException is thrown by the WebRequest for any (HTTP) status code other than 200 OK: the response content holds the error details.

            If ex.Response Is Nothing Then
                TuttoOK = 0 : MsgErrore = ex.Message.ToString
                SendRequest = -1
                WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
                Exit Function
            End If

            ' For an HTTP error status the server's body is returned like a normal reply and
            ' TuttoOK is left unchanged, so only the content tells the caller that the call
            ' failed.
            Dim responseStream As Stream = CType(ex.Response, HttpWebResponse).GetResponseStream()
            Using sr As StreamReader = New StreamReader(responseStream)
                SendRequest = sr.ReadToEnd()
            End Using

        Catch ex As Exception
            TuttoOK = 0 : MsgErrore = ex.Message.ToString
            ' The integer becomes the string "-1". TuttoOK is set to 0 only here and for a
            ' WebException without a response.
            SendRequest = -1

            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 for any op other than 1 or 2 and for any text not listed, and the match is
    ''' case-sensitive. Example: op = 2 with "PAID" gives 3, while op = 1 with "PAID" gives 0
    ''' because the operation list has no such state. CLOSED and CANCELED map to 4 and 5 in both
    ''' lists.
    ''' </summary>
    Private Function Get_Stato_ServicePay(ByVal op As Integer, ByVal DesStato As String) As Integer
        Dim NomeFunzione As String = "Get_Stato_ServicePay"

        Try
            ' Trasforma il testo relativo allo stato pagamento ricevuto 
            ' dall'Istituto in un codice 

            Get_Stato_ServicePay = 0

            If op = 1 Then
                ' Operazione
                Select Case DesStato
                    Case "NEW"
                        Get_Stato_ServicePay = 1
                    Case "ACTIVE"
                        Get_Stato_ServicePay = 2
                    Case "BLOCKED"
                        Get_Stato_ServicePay = 3
                    Case "CLOSED"
                        Get_Stato_ServicePay = 4
                    Case "CANCELED"
                        Get_Stato_ServicePay = 5
                    Case Else

                End Select
            ElseIf op = 2 Then
                ' Messaggio 
                Select Case DesStato
                    Case "PLANNED"
                        Get_Stato_ServicePay = 1
                    Case "UNSOLVED"
                        Get_Stato_ServicePay = 2
                    Case "PAID"
                        Get_Stato_ServicePay = 3
                    Case "CLOSED"
                        Get_Stato_ServicePay = 4
                    Case "CANCELED"
                        Get_Stato_ServicePay = 5
                    Case "ERROR"
                        Get_Stato_ServicePay = 6
                    Case Else

                End Select
            End If

        Catch ex As Exception
            TuttoOK = 0 : MsgErrore = ex.Message.ToString

            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        End Try

    End Function
    ''' <summary>
    ''' The XML reply is built in Finally, so it is produced even after an error. ESITO carries
    ''' TuttoOK (1 on success, 0 after a caught exception) and ERRMSG carries the message. A
    ''' non-numeric IDTrans makes CInt throw before the insert, which gives ESITO 0. cnGlob is
    ''' opened here if needed and is closed at the end whatever its state was on entry.
    ''' </summary>
    Public Function Test_ServicePay(ByRef IDTrans As String) As String
        Dim NomeFunzione As String = "Test_ServicePay"
        Dim ListaParam As String = Nothing
        Dim Sql As String
        Dim Cd_Transazione As Integer

        Try
            ' Accede alla tabella wtmp_VenditeIncas e scrive il campo ListaVenditeInCassa 
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Reset before the work so that a failure left by an earlier call does not appear in
            ' this reply.
            TuttoOK = 1
            MsgErrore = Nothing

            ListaParam = "<SERVICEPAY>"

            ID_Sessione = Genera_Random()

            ' Scrive i dati sulla tabella wTmp_VenditeIncas 
            Cd_Transazione = CInt(IDTrans)

            Sql = "INSERT INTO wTmp_VenditeIncas (Cd_Transazione, ID_Sessione) " &
                " VALUES (" & Num_SqlQ(Cd_Transazione) & " , " & Num_SqlQ(ID_Sessione) & ")"

            ' The session row is written before Gestione_ServicePay is called, so it already
            ' exists during that call.
            RunCommandFromSQL(Sql, Nothing, 30)


            ' Effettua una prima chiamata verso ServicePay
            Gestione_ServicePay(0)

        Catch ex As Exception
            TuttoOK = 0 : MsgErrore = ex.Message.ToString

            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally

            ListaParam &= "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            ListaParam &= "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            ListaParam &= "<PATH>" & BW_CStr(AppPath) & "</PATH>"
            ListaParam &= "</SERVICEPAY>"

            ' Restituisco il valore alla funzione 
            Test_ServicePay = ListaParam

            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns 1 when the reply contains "recipients". It returns -1 when a setting is missing, the
    ''' reply is empty or the reply lacks that word, and 0 after an exception.
    ''' </summary>
    Private Function Invia_Push(ByRef Codice_Cliente As String, ByRef Msg As String)
        Dim NomeFunzione As String = "Invia_Push"
        Dim Server_Push As Object
        Dim Str As Object
        Dim UrlPush As Object
        Dim Centro_Push As Object

        Try
            ' Invio messaggio push al singolo cliente 
            TuttoOK = 1

            ' Componi URL di Connessione Servizio Push 
            UrlPush = DLookUpQ("IP_Push", "Impostazioni_Funzionamento", "(1=1)")
            Centro_Push = DLookUpQ("Centro_Push", "Impostazioni_Funzionamento", "(1=1)")

            ' Exit Function still runs the Finally block. The -1 survives because the result is no
            ' longer Nothing and TuttoOK is still 1.
            If Nullo_Vuoto(UrlPush) Or Nullo_Vuoto(Centro_Push) Then Invia_Push = -1 : Exit Function

            Server_Push = CreateObject("MSXML2.ServerXMLHTTP")

            Str = "http://" & UrlPush & "/WcfSignalPush/service1.svc/wbh/sendPushAldelix?UserCode=" & Codice_Cliente & "&Msg=" & Msg & "&NomeCentro=" & Centro_Push

            Server_Push.Open("GET", Str)
            Server_Push.Send("")

            ' Attesa della risposta 
            Do While Server_Push.ReadyState <> 4
                ' waitForResponse takes a timeout in seconds, so the loop keeps waiting in
                ' 60-second steps until ReadyState 4, which means the request is complete.
                Server_Push.waitForResponse(60)
            Loop
            If Not Nullo_Vuoto(Server_Push.ResponseText) Then

                Dim response As String = Server_Push.ResponseText

                Dim InsPoint1 As Integer

                ' Cerca i destinatari nella risposta 
                InsPoint1 = InStr(1, response, "recipients")

                ' Operazione non eseguita 
                If InsPoint1 = 0 Then Invia_Push = -1
            Else
                Invia_Push = -1
            End If

            Server_Push = Nothing

        Catch ex As Exception
            TuttoOK = 0 : MsgErrore = ex.Message.ToString

            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally
            ' Example: a successful send leaves the Object result as Nothing, so it becomes
            ' TuttoOK = 1. After an exception TuttoOK is 0, and that value replaces any -1 set
            ' earlier.
            If Invia_Push Is Nothing OrElse TuttoOK = 0 Then Invia_Push = TuttoOK

        End Try
    End Function

    ' Funzione per il calcolo dell'URLEncode come nella pagina 
    '    http://forum.apogeo.interconnessioni.com/archiviofun/2279.asp
    Private Function URLEncode(ByRef Text As String) As String
        Dim NomeFunzione As String = "UrlEncode"

        Dim Index As Integer = 0
        Dim Cod As String = Nothing
        Dim sHex As String = Nothing

        ' Escaping happens before the Try, so a Nothing Text throws ArgumentNullException to the
        ' caller instead of being logged.
        Dim sTesto As String = System.Uri.EscapeDataString(Text)
        Dim Risultato As String = Nothing

        ' encode any NON Alphanumeric characters except % 
        Try

Repeat:
            For Index = 1 To Len(sTesto)
                Cod = Mid(sTesto, Index, 1)

                ' EscapeDataString leaves unreserved marks such as - . _ ~ unescaped. Each one
                ' found is replaced everywhere by % and its hex code, then scanning restarts from
                ' the first character because the string length changed. Example: "a-b c" becomes
                ' "a-b%20c" and then "a%2Db%20c".
                If Not (Cod Like "[0-9A-Za-z]" Or Cod = "%") Then
                    sHex = "%" & Hex(Asc(Cod))
                    sTesto = Replace(sTesto, Cod, sHex)

                    GoTo Repeat
                End If
            Next

            Risultato = sTesto

        Catch ex As Exception
            TuttoOK = 0 : MsgErrore = ex.Message.ToString

            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally
            ' After an exception Risultato is still Nothing, so Nothing is returned.
            URLEncode = Risultato

        End Try
    End Function

#End Region

End Class
