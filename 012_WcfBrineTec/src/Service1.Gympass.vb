' Validates a customer's Gympass check-in by posting the customer's Gympass id to the service's
' "validate" endpoint and turning the JSON reply into a -1/0/1 result. Gestione_Gympass builds the
' request body, calls SendRequestGP and interprets the response. Failures and rejected check-ins
' are appended as text to the shared sError_Glo field rather than thrown, so callers must read
' both the return value and sError_Glo. SendRequest is a WebRequest-based sender with the same
' headers that takes an already encoded byte body.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Net
Imports Microsoft.Win32
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports s = System.Diagnostics
Imports symbols
Imports System.ServiceModel
Imports System.Web.Script.Serialization
Imports RestSharp
Imports Authentication

Partial Public Class Service1
    Implements IService1

#Region "Variabili Globali"
#End Region

#Region "Tipi Struttura"
    Private Structure TipoScadenzeFisse
        Dim DesScadenza As String
        Dim Gestisci As Integer
        Dim Importo As Double
        Dim Pagamento As Integer
        Dim Cd_Iva As Object
        Dim Durata As Integer
    End Structure
#End Region


    Private Function Gestione_Gympass(ByVal Codice_Cliente As String, ByVal URL_Gympass As String, ByVal APIKey_Gympass As String, ByVal IDGym_Gympass As String, ByVal ID_Gympass As String) As Integer
        'Questa funzione serve per effettuare tutte le funzionalità necessarie per Gympass
        'Restituisce -1 se ci sono stati errori (bloccanti) nella funzionalità
        'Restituisce 0 se il cliente non è Gympass
        'Restituisce 1 se il cliente è gympass e quindi importa gli accessi nella tabella apposita

        Try

            ' A customer without a Gympass id skips the call entirely and gets 0.
            If Nullo_Vuoto(ID_Gympass) = True Then
                Return 0
            End If

            'Preparazione JSON
            Dim JSSerializer As New JavaScriptSerializer()
            Dim JSData As String
            Dim aListData As New List(Of Dictionary(Of String, Object))
            Dim dataItem As Dictionary(Of String, Object) = Nothing


            ' The body is built as a one-element list so the serializer emits
            ' [{"gympass_id":"123"}]. The bracket trimming below then leaves the single object
            ' {"gympass_id":"123"}.
            dataItem = New Dictionary(Of String, Object)
            dataItem.Add("gympass_id", ID_Gympass)
            aListData.Add(dataItem)
            JSData = JSSerializer.Serialize(aListData)
            ' Mid from position 2 keeps everything after the leading bracket; the length argument
            ' only needs to be large enough.
            If Left(JSData, 1) = "[" Then
                JSData = Mid(JSData, 2, Len(JSData))
            End If
            If Right(JSData, 1) = "]" Then
                JSData = Mid(JSData, 1, Len(JSData) - 1)
            End If
            Dim bytesData() As Byte = System.Text.Encoding.UTF8.GetBytes(JSData)


            ' Appending the slash lets the base URL be configured with or without it, so both
            ' forms end in ".../validate".
            If Right(URL_Gympass, 1) <> "/" Then
                URL_Gympass = URL_Gympass & "/"
            End If

            Dim sChiamaGP As String, sURLAccessValidateGp As String
            Dim sGymPassErrorKeyResp As String, sGymPassErrorMessageResp As String

            sURLAccessValidateGp = URL_Gympass & "validate"
            ' Only the JSON string is used here; bytesData is not passed on.
            sChiamaGP = SendRequestGP(sURLAccessValidateGp, JSData, "application/json", "POST", APIKey_Gympass, IDGym_Gympass)


            If Not Nullo_Vuoto(sChiamaGP) Then
                Dim JSSerializerChiamaGP As New JavaScriptSerializer()
                Dim itemsChiamaGP As Object = JSSerializerChiamaGP.Deserialize(Of Dictionary(Of String, Object))(sChiamaGP)

                ' This is a plain substring test on the raw reply. A reply without the word
                ' "errors" anywhere is logged verbatim and treated as a failure.
                If InStr(sChiamaGP, "errors") > 0 Then
                    ' A reply with "errors" but a metadata.errors count of 0 is the success case.
                    ' Only the first entry of the errors array is read.
                    If CInt(itemsChiamaGP("metadata")("errors")) > 0 Then
                        sGymPassErrorKeyResp = itemsChiamaGP("errors")(0)("key")
                        sGymPassErrorMessageResp = itemsChiamaGP("errors")(0)("message")
                        ' A check-in that was already validated still counts as success (1), so
                        ' repeating the call for the same visit is not reported as an error.
                        If sGymPassErrorKeyResp = "checkin.already.validated" Then
                            Return 1
                        Else
                            sError_Glo = sError_Glo & " " & "INFO - Accesso Gympass utente: " & Codice_Cliente & " - " & sGymPassErrorKeyResp & " - " & sGymPassErrorMessageResp
                            Return -1
                        End If
                    Else
                        'Gestione normale
                        Return 1
                    End If
                Else
                    'Errore API gympass
                    sError_Glo = sError_Glo & " " & "INFO - Accesso Gympass utente: " & Codice_Cliente & " - " & sChiamaGP
                    Return -1
                End If
            Else
                'Errore API gympass
                Return -1
            End If

        Catch ex As Exception
            ' Any exception, including a malformed reply or a missing "metadata" or "errors" key
            ' during late-bound indexing, ends up here and yields -1.
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
            Return -1
        End Try

    End Function

    Private Function SendRequest(ByVal uri As String, ByVal jsonDataBytes As Byte(), ByVal contentType As String, ByVal method As String, ByVal APIKey As String, ByVal GymID As String) As String

        Try

            ' This sets the process-wide ServicePointManager protocol, so it affects every later
            ' WebRequest in the process, not only this one.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Dim req As WebRequest = WebRequest.Create(uri)
            req.ContentType = contentType
            req.Method = method
            req.Headers.Add("X-Api-Key", APIKey)
            req.Headers.Add("X-Gym-Id", GymID)


            Dim stream As Stream


            ' ContentLength must be set before GetRequestStream is called. An empty array sends no
            ' body at all.
            If jsonDataBytes.Length > 0 Then
                req.ContentLength = jsonDataBytes.Length
                stream = req.GetRequestStream()
                Try
                    stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                Finally
                    stream.Close()
                End Try
            End If

            Using resp As WebResponse = req.GetResponse()
                stream = resp.GetResponseStream()

                Dim reader As New StreamReader(stream)
                Try
                    Dim strReaderResults As String = reader.ReadToEnd()

                    Return strReaderResults
                Finally
                    reader.Close()
                    stream.Close()
                End Try
            End Using
        Catch ex As Exception
            Dim wex As WebException = TryCast(ex, WebException)
            ' For HTTP error statuses the WebException carries the error response, which is closed
            ' here to release the connection. The function then returns Nothing.
            If wex IsNot Nothing AndAlso wex.Response IsNot Nothing Then wex.Response.Close()
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
        End Try

    End Function

    Private Function SendRequestGP(ByVal uri As String, ByVal jsonData As String, ByVal contentType As String, ByVal method As String, ByVal APIKey As String, ByVal GymID As String) As String

        Try

            Dim client As RestClient = New RestClient(uri)
            client.Timeout = -1
            ' The request is always sent as POST with RestSharp, whatever the method argument
            ' says.
            Dim request As RestRequest = New RestRequest(RestSharp.Method.POST)
            request.AddHeader("X-Api-Key", APIKey)
            request.AddHeader("X-Gym-Id", GymID)
            request.AddHeader("Content-Type", contentType)
            Dim body = jsonData
            ' With ParameterType.RequestBody the first argument is used as the body's content
            ' type, and the JSON string is sent as-is.
            request.AddParameter("application/json", body, ParameterType.RequestBody)
            Dim response As IRestResponse = client.Execute(request)
            Console.WriteLine(response.Content)

            ' The raw content is returned even for non-success HTTP statuses, so Gestione_Gympass
            ' sees the service's error JSON. If an exception occurs, the function returns Nothing.
            Return response.Content
        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
        End Try

    End Function
End Class
