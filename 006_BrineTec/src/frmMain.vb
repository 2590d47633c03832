Imports System.IO
Imports System.Data.OleDb
Imports System.Threading
Imports System.Timers
Imports System.Net.Sockets
Imports System.Text
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.ComponentModel

''' <summary>
''' Runs a gateway between network card readers and a remote web service, shown as a form that hides
''' to the system tray. At load it reads the settings, fetches the reader list from the service,
''' probes each reader, reports which ones answered, and starts an HttpListener whose callback chain
''' handles each reader request. Badge codes from those requests are queued in tblMessaggi and sent
''' one per tick by Timer2, while Timer1 polls the service for commands and delivers them through
''' Invio_Comando. TipoDispositivo picks one of two protocols throughout: HTTP replies and
''' keepalives on port 8080, or exchanges framed with Chr(2)/Chr(3) on port 10001. ResponseList,
''' SendCommand_IP, Messaggio and MessaggiDataSet are shared between listener threads and the form's
''' timer code.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Set once from the Tipo_Dispositivo setting and compared with TipoDevice.SP and
    ''' TipoDevice.PW1000 to choose the listener port, the probe, the request parsing and the reply
    ''' format.
    ''' </summary>
    Private TipoDispositivo As Integer
    Private Lettori() As String

    ''' <summary>
    ''' Stored as "/" &amp; setting &amp; "/?"; the TipoDevice.PW1000 branch of ListenerCallback
    ''' cuts this many leading characters off each RawUrl.
    ''' </summary>
    Private HTTPURL As String
    ''' <summary>
    ''' IP of a reader whose command waits for its next keepalive reply; Invio_Comando sets it when
    ''' that reader has no parked response, and ListenerCallback clears it once the command is sent.
    ''' </summary>
    Private SendCommand_IP As String
    ''' <summary>
    ''' Text of that waiting command, already formatted by Invio_Comando; only one command can wait
    ''' at a time, so a second call before the keepalive replaces both values.
    ''' </summary>
    Private Messaggio As String

    ''' <summary>
    ''' Centre code passed as the first argument of every web service call.
    ''' </summary>
    Private ID_Centro As String

    ''' <summary>
    ''' Endpoint address; each method builds its own service client from it with a new
    ''' BasicHttpBinding instead of keeping one client open.
    ''' </summary>
    Private ServiceURL As String
    Private Conta_Semaforo As Integer
    ''' <summary>
    ''' Optional comma-separated list of reader addresses from the settings; when blank,
    ''' Lista_Lettori stays Nothing and every reader from the service is kept.
    ''' </summary>
    Private Lettori_Collegati As String
    Private Lista_Lettori() As String
    ''' <summary>
    ''' Only ToolStripChiudiApp_Click sets it; frmMain_Closing cancels every other close and hides
    ''' the form instead.
    ''' </summary>
    Private ExitApplication As Boolean = False
    Private aTimer1 As System.Timers.Timer
    Private aTimer2 As System.Timers.Timer

    ''' <summary>
    ''' Parked responses of readers that sent an "online" request, at most one per IP because
    ''' ListenerCallback closes and drops the older entry before adding. Invio_Comando answers and
    ''' removes an entry to push a command at once. All access sits inside SyncLock ResponseList
    ''' because the listener callbacks and the timer code run on different threads.
    ''' </summary>
    Private ResponseList As New List(Of ResponseStruct)

    ''' <summary>
    ''' One parked reply: the reader IP taken from the remote endpoint, the still-open response, and
    ''' a Send flag stored as False.
    ''' </summary>
    Public Structure ResponseStruct
        Public IP As String
        Public response As HttpListenerResponse
        Public Send As Boolean
    End Structure

    Private Lettura_Glo As Boolean
    ''' <summary>
    ''' Value written as keepaliveperiod= in the default replies to TipoDevice.SP readers.
    ''' </summary>
    Private Const KEEPALIVEPERIOD = 15
    Private Const TITOLO As String = "*** ALDELIX Controllo Accessi ***"

    ''' <summary>
    ''' Reads the required settings and stops the whole process with End after a message box when
    ''' ID_Centro, Tipo_Dispositivo, httpurl or ServiceURL is missing or blank; Lettori_Collegati is
    ''' optional. The reader filter must be split before Inizializza_Lettori, which uses it, and the
    ''' timers start only after the readers are loaded and the listener is running.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ' Under Mono, Load comes again when ShowInTaskbar (ToolStripShouUI_Click) re-creates the handle.
            ' The gateway is set up once, by the Load that read ID_Centro.
            If ID_Centro IsNot Nothing Then Exit Sub

            If Nullo_Vuoto(System.Configuration.ConfigurationManager.AppSettings("ID_Centro")) Then
                MsgBox("Inserire l'identificativo del centro nel file di configurazione.", MsgBoxStyle.Critical, TITOLO)
                End
            End If
            'Codice centro
            ID_Centro = System.Configuration.ConfigurationManager.AppSettings("ID_Centro").ToString


            If Nullo_Vuoto(System.Configuration.ConfigurationManager.AppSettings("Tipo_Dispositivo")) Then
                MsgBox("Inserire il tipo di lettori nel file di configurazione.", MsgBoxStyle.Critical, TITOLO)
                End
            End If
            'codice terminali
            TipoDispositivo = CType(System.Configuration.ConfigurationManager.AppSettings("Tipo_Dispositivo"), Integer)

            'Controllo limitazione lettori
            If Nullo_Vuoto(System.Configuration.ConfigurationManager.AppSettings("Lettori_Collegati")) = False Then
                Lettori_Collegati = System.Configuration.ConfigurationManager.AppSettings("Lettori_Collegati").ToString
            End If

            If Nullo_Vuoto(System.Configuration.ConfigurationManager.AppSettings("httpurl")) Then
                MsgBox("Inserire l'indirizzo IP nel file di configurazione.", MsgBoxStyle.Critical, TITOLO)
                End
            End If

            HTTPURL = System.Configuration.ConfigurationManager.AppSettings("httpurl").ToString
            ' With httpurl set to pw the prefix becomes "/pw/?", six characters long.
            HTTPURL = "/" & HTTPURL & "/?"


            If Nullo_Vuoto(System.Configuration.ConfigurationManager.AppSettings("ServiceURL")) Then
                MsgBox("Inserire l'indirizzo del web service nel file di configurazione.", MsgBoxStyle.Critical, TITOLO)
                End
            End If
            'imposta l'URL del web service
            ServiceURL = System.Configuration.ConfigurationManager.AppSettings("ServiceURL").ToString

            'Pulisci il DataTable
            Me.MessaggiDataSet.Tables("tblMessaggi").Clear()

            If Nullo_Vuoto(Lettori_Collegati) = False Then
                ' Entries must equal the service's indirizzo text exactly; the split keeps any
                ' spaces around them.
                Lista_Lettori = Lettori_Collegati.Split(",")
            End If

            Call Inizializza_Lettori()

            Timer1.Enabled = True
            Timer2.Enabled = True

            LabelVersion.Text = "Ver. " + GetAppVersion()

        Catch ex As Exception
            ' Any failure during start-up is logged and stops the process.
            GenerateErrorLog(ex, True)
            End
        End Try

    End Sub

    ''' <summary>
    ''' Builds tblLettori from the settings JSON returned by GetImpostazioni, probes each loaded
    ''' reader, reports the reachable ones with Stato_Terminali, and finally starts the HTTP
    ''' listener. A blank settings reply, a service error text or any exception ends the process, so
    ''' the form never runs without its reader table.
    ''' </summary>
    Private Sub Inizializza_Lettori()

        Dim Ultimo_Errore As String
        Dim Impostazioni As String
        Dim i As Short
        Dim k As Integer
        Dim indirizzo As String
        Dim row_lettore As DataRow
        Dim ListenerUrl As String
        Dim JS As New JavaScriptSerializer

        Dim D As Dictionary(Of String, Object) = Nothing
        Dim ldatas As DataRow()


        Try

            ' imposta la connessione col web service
            Dim ws_Gestione =
        New ServRefBrineTec.Service1Client(New ServiceModel.BasicHttpBinding(), New ServiceModel.EndpointAddress(ServiceURL))


            ' Ultimo_Errore is read back after the call as the service's error text; a blank
            ' settings reply is fatal whether or not an error text came back.
            Impostazioni = ws_Gestione.GetImpostazioni(ID_Centro, Ultimo_Errore)

            If Nullo_Vuoto(Impostazioni) Then
                If Nullo_Vuoto(Ultimo_Errore) = False Then
                    WriteLogOnFile(Ultimo_Errore)
                End If
                MsgBox("Impossibile avviare il controllo accessi")

                End
            End If

            'Carica lettori()
            Dim parser3 As New JavaScriptSerializer
            ' Expected shape: an object with a "lettori" array whose items hold a numeric
            ' "indirizzo" and an "indirizzo_ip"; the late-bound Item calls throw if a key is
            ' missing.
            Dim res As Object = parser3.Deserialize(Of Dictionary(Of String, Object))(Impostazioni)

            LettoriDataSet.Tables("tblLettori").Clear()

            ' i is a Short, so the count is narrowed to Short for the loop bound.
            For i = 0 To CType(res.Item("lettori").count - 1, Short)

                row_lettore = LettoriDataSet.Tables("tblLettori").NewRow

                row_lettore.Item("Indirizzo") = CType(res.Item("lettori")(i).Item("indirizzo"), Integer)
                row_lettore.Item("Indirizzo_ip") = res.Item("lettori")(i).Item("indirizzo_ip")

                indirizzo = CType(res.Item("lettori")(i).Item("indirizzo"), String)
                ' With a filter, the row is added when a list entry equals the address text, e.g.
                ' indirizzo 3 is kept only if "3" is in Lettori_Collegati; without a filter every
                ' reader is kept.
                If IsNothing(Lista_Lettori) = False Then
                    For k = 0 To UBound(Lista_Lettori)
                        If indirizzo = Lista_Lettori(k) Then
                            LettoriDataSet.Tables("tblLettori").Rows.Add(row_lettore)
                        End If
                    Next
                Else
                    LettoriDataSet.Tables("tblLettori").Rows.Add(row_lettore)
                End If
            Next

            ' Listener prefix: port 8080 for TipoDevice.SP and port 10001 for TipoDevice.PW1000,
            ' on any host name.
            Select Case TipoDispositivo
                Case TipoDevice.SP

                    ListenerUrl = "http://*:8080/"

                Case TipoDevice.PW1000

                    ListenerUrl = "http://*:10001/"


            End Select

            Dim dv = LettoriDataSet.Tables("tblLettori")

            If LettoriDataSet.Tables("tblLettori").Rows.Count > 0 Then
                ' Columns are used by position from here on: 0 is the address, 1 the IP, 2 the
                ' reachability flag set below.
                ldatas = dv.Select
                Dim IPAddress As String
                Dim idx As Short


                For idx = 0 To ldatas.GetUpperBound(0)

                    ' Probe with a GET of keepalive_req.cgi using a NetworkCredential and a
                    ' 5-second timeout; any response counts as reachable and its body is
                    ' discarded, while an exception marks the reader 0 and is logged without
                    ' stopping the loop.
                    If TipoDispositivo = TipoDevice.SP Then

                        Dim username As String = "admin"
                        Dim password As String = "admin"

                        ' Use StringBuilder because it is more efficient if there are a lot of changes. Otherwise a regular string would do.
                        Dim stringbuilder As New StringBuilder 'Memorizza la stringa da passare al dispositivo all'interno dello string builder

                        IPAddress = ldatas(idx).Item(1)

                        stringbuilder.Append("http://" & IPAddress & "/keepalive_req.cgi")

                        Dim myrequest As WebRequest
                        myrequest = WebRequest.Create(stringbuilder.ToString) 'Crea la webrequest
                        myrequest.PreAuthenticate = True 'optional
                        myrequest.Timeout = 5000 'optional
                        myrequest.Proxy = WebRequest.GetSystemWebProxy
                        Dim myCred As New NetworkCredential(username, password)
                        myrequest.Credentials = myCred

                        Try
                            Dim responseStream As Stream = myrequest.GetResponse.GetResponseStream
                            Dim myStreamReader As New StreamReader(responseStream)

                            ' Read the entire stream content.
                            Dim newContent As String = myStreamReader.ReadToEnd

                            myStreamReader.Close()
                            responseStream.Close()

                            ldatas(idx).Item(2) = 1

                            Console.Write("Lettore trovato: " & IPAddress & vbNewLine)

                        Catch ex As Exception
                            ldatas(idx).Item(2) = 0

                            WriteLog("Lettore non trovato: " & IPAddress, True)
                            Console.Write("Lettore non trovato: " & IPAddress & vbNewLine)
                        End Try
                    End If


                    'SE DISPOSITIVO PW1000
                    If TipoDispositivo = TipoDevice.PW1000 Then

                        IPAddress = ldatas(idx).Item(1)

                        ' Probe through Invio_Comando's TCP path with "17" framed by Chr(2) and
                        ' Chr(3); it returns False when the connection is not made within 2
                        ' seconds or the exchange throws.
                        If Invio_Comando(Chr(2) + "17" + Chr(3), IPAddress) = True Then
                            ldatas(idx).Item(2) = 1
                            Console.Write("Lettore trovato: " & IPAddress & vbNewLine)
                        Else
                            ldatas(idx).Item(2) = 0
                            WriteLog("Lettore non trovato: " & IPAddress, True)
                            Console.Write("Lettore non trovato: " & IPAddress & vbNewLine)
                        End If

                    End If
                Next

                Dim dictionary_list As New List(Of Dictionary(Of String, Object))()
                Dim dictionary_item As Dictionary(Of String, Object) = Nothing

                Dim dictionary_list1 As New List(Of Dictionary(Of String, Object))()
                D = New Dictionary(Of String, Object)
                ' Only rows flagged 1 go into the status list, each as an object with its
                ' "indirizzo".
                For idx = 0 To ldatas.GetUpperBound(0)

                    If CInt(ldatas(idx).Item(2)) <> 0 Then 'Se è =1 

                        dictionary_item = New Dictionary(Of String, Object)()

                        dictionary_item.Add("indirizzo", ldatas(idx)(0))
                        dictionary_list.Add(dictionary_item)
                    End If


                Next

                D.Add("lettori", dictionary_list)
                dictionary_list1.Add(D)

                ' The serializer receives a list holding one dictionary, so the JSON is an array
                ' with one element; the outer brackets are stripped to send the single object,
                ' e.g. [{"lettori":[{"indirizzo":3}]}] becomes {"lettori":[{"indirizzo":3}]}.
                Dim JSON = JS.Serialize(dictionary_list1)
                If Strings.Left(JSON, 1) = "[" Then
                    JSON = Mid(JSON, 2, Len(JSON))

                End If
                If Strings.Right(JSON, 1) = "]" Then
                    JSON = Mid(JSON, 1, Len(JSON) - 1)

                End If


                ' Sent only when at least one reader row was loaded; a returned error text is
                ' thrown and ends the process through the Catch below.
                ws_Gestione.Stato_Terminali(ID_Centro, TipoDispositivo, JSON, Ultimo_Errore)
                If Nullo_Vuoto(Ultimo_Errore) = False Then
                    Throw New Exception(Ultimo_Errore)
                End If

            End If

            ' Reached even with an empty reader table, so the listener runs regardless.
            Call NonblockingListener(ListenerUrl)

        Catch ex As Exception
            GenerateErrorLog(ex, True)
            End
        End Try

    End Sub

    ''' <summary>
    ''' Starts the HttpListener on the given prefix and posts the first BeginGetContext, then waits
    ''' at most 5 seconds for that first request and returns either way. Later requests are accepted
    ''' because ListenerCallback posts a new BeginGetContext in its Finally, handing the listener
    ''' along through AsyncState.
    ''' </summary>
    Private Sub NonblockingListener(ByVal prefixes As String)
        ' Create a listener. 
        Dim Ascolto As New HttpListener()

        Try
            ' Add the prefixes. 
            Ascolto.Prefixes.Add(prefixes)

            ' Start the listener 
            Ascolto.Start()

            Console.WriteLine("Listening...")
            ' Create a new result object. This object will be used by 
            ' ListenerCallback() to get the incoming HttpListenerContext object 
            ' and to answer the remote client over its HttpListenerResponse 
            ' object (the Response property on the HttpListenerContext object). 
            ' 
            Dim result As IAsyncResult = Ascolto.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), Ascolto)
            Console.WriteLine("Waiting for request to be processed asyncronously.")

            ' The wait only delays start-up; the next message prints whether or not a request came
            ' in.
            result.AsyncWaitHandle.WaitOne(5000)
            Console.WriteLine("Request processed asyncronously.")

        Catch ex As Exception

            GenerateErrorLog(ex, True)
            End

        End Try
    End Sub

    ''' <summary>
    ''' Handles one reader request: ends the pending accept, parses the request according to
    ''' TipoDispositivo, queues any badge code in tblMessaggi, then answers or parks the response,
    ''' and always re-arms the listener in Finally.
    ''' </summary>
    Private Sub ListenerCallback(ByVal result As IAsyncResult)

        Dim rawUrl As String
        Dim StrIP As String
        Dim IPRemote As String
        Dim row_lettore As DataRow
        Dim Id_lettore As Integer
        Dim rowLettore() As DataRow
        Dim responseString As String = Nothing
        Dim strCodiceMessaggio As String

        Dim Trovato As Boolean
        Dim Trovato1 As Boolean
        Dim idx As Short

        Dim bData As Byte()
        Dim output As System.IO.Stream


        Try

            Dim listener As HttpListener

            listener = CType(result.AsyncState, HttpListener)

            ' The context's Response stays open until it is written and closed here or, for parked
            ' "online" requests, by Invio_Comando.
            Dim context As HttpListenerContext = listener.EndGetContext(result)
            Dim request As HttpListenerRequest = context.Request
            Dim respStruct As ResponseStruct

            Dim response As HttpListenerResponse = context.Response


            'RawUrl = percorso e messaggio 
            rawUrl = request.RawUrl.ToString

            If TipoDispositivo = TipoDevice.SP Then

                Dim LenIP As Integer

                ' RemoteEndPoint text is host:port; keeping what precedes the first colon gives
                ' the reader IP used as the key in ResponseList and SendCommand_IP.
                IPRemote = request.RemoteEndPoint.ToString
                LenIP = InStr(IPRemote, ":") - 1
                If LenIP > 0 Then
                    StrIP = Strings.Left(IPRemote, LenIP)
                Else
                    StrIP = IPRemote
                End If

                'STEP di DEBUG per verificare se il messaggio arriva al Servizio Aldelix
                WriteLog("Lettore: " & StrIP & " - dati ricevuti: " & rawUrl, True)

                ' Batch uploads are logged and acknowledged with ack=1 only; their content is not
                ' queued.
                If InStr(1, rawUrl, "/batch") Then

                    Console.WriteLine("lettore: " & StrIP & " - batch: " & rawUrl)
                    responseString = "ack=1" + vbNewLine

                ElseIf InStr(rawUrl, "keepalive") > 0 Then
                    Console.WriteLine("lettore: " & StrIP & " - keepalive" & " - IP: " & SendCommand_IP)
                    WriteLog("Lettore: " & StrIP & " - keepalive", True)

                    ' A command waits for this reader only when SendCommand_IP matches; it goes
                    ' out in place of the time reply, and both shared fields are cleared so it is
                    ' sent once.
                    If Nullo_Vuoto(SendCommand_IP) = False And SendCommand_IP = StrIP Then
                        responseString = "X1 HTTP Demo" & Environment.NewLine & Messaggio & Environment.NewLine & Environment.NewLine

                        SendCommand_IP = ""
                        Messaggio = ""
                        Console.WriteLine("IP: " & StrIP & vbNewLine & "SendCommand:" & Replace(responseString, vbNewLine, " "))
                    Else
                        ' Default reply: the date as yyyyMMdd, the time as HHmmss and the
                        ' keepalive period, ending with a blank line.
                        responseString = "X1 HTTP Demo" & Environment.NewLine &
                    "Date=" & System.DateTime.Now.ToString("yyyyMMdd") & Environment.NewLine &
                    "time=" & System.DateTime.Now.ToString("HHmmss") & Environment.NewLine &
                    "keepaliveperiod=" & CStr(KEEPALIVEPERIOD) & Environment.NewLine &
                    Environment.NewLine
                    End If

                ElseIf InStr(rawUrl, "online") > 0 Then

                    Dim apos1 As String
                    Dim apos2 As String
                    Dim rdatatrsn As String
                    Dim rdataID As String

                    ' Each value starts right after its key: InStr gives the 1-based position of
                    ' the key and adding the key's length skips it.
                    apos1 = InStr(1, rawUrl, "trsn=") + 5
                    apos2 = InStr(1, rawUrl, "id=") + 3

                    rdatatrsn = ReadUntil(rawUrl, "&", apos1)
                    rdataID = ReadUntil(rawUrl, "&", apos2)
                    ' CType throws for a non-numeric id; the outer Catch logs it and no reply is
                    ' written, though the listener is still re-armed.
                    Id_lettore = CType(rdataID, Integer)

                    Console.WriteLine("lettore: " & rdataID & " - rData: " & rawUrl)

                    WriteLog("Lettore: " & StrIP & " - dati: " & rawUrl, True)

                    If Nullo_Vuoto(rdatatrsn) = False Then
                        Dim buffer As String()

                        ' trsn is comma-separated; the badge is field 4 unless field 14 exists
                        ' and, after dropping its first character, is longer than field 4.
                        ' Example: field 14 "X12345678" gives "12345678" (8 characters), which
                        ' beats a 4-character field 4.
                        buffer = Split(rdatatrsn, ",")

                        If UBound(buffer) >= 14 Then
                            If Nullo_Vuoto(buffer(14)) = False Then
                                If Len(Strings.Right(buffer(14), Len(buffer(14)) - 1)) > Len(buffer(4)) Then
                                    strCodiceMessaggio = Strings.Right(buffer(14), Len(buffer(14)) - 1)
                                Else
                                    strCodiceMessaggio = buffer(4)
                                End If
                            Else
                                strCodiceMessaggio = buffer(4)
                            End If
                        Else
                            strCodiceMessaggio = buffer(4)
                        End If

                    End If

                    responseString = "X1 HTTP Demo" & Environment.NewLine &
                    "Date=" & System.DateTime.Now.ToString("yyyyMMdd") & Environment.NewLine &
                    "time=" & System.DateTime.Now.ToString("HHmmss") & Environment.NewLine &
                    "keepaliveperiod=" & CStr(KEEPALIVEPERIOD) & Environment.NewLine &
                    Environment.NewLine

                    ' A previous parked response for this IP is closed and removed before this
                    ' request's response is stored, so Invio_Comando always writes to the newest
                    ' request.
                    SyncLock ResponseList
                    If IsNothing(ResponseList) = False Then
                        If ResponseList.Count > 0 Then
                            For idx = 0 To (ResponseList.Count - 1)
                                If ResponseList(idx).IP = StrIP Then
                                    Trovato1 = True
                                    Exit For
                                End If
                            Next
                            If Trovato1 Then
                                Try
                                    ResponseList(idx).response.Close()
                                Catch ex As Exception
                                    GenerateErrorLog(ex, True)
                                End Try
                                ResponseList.RemoveAt(idx)
                            End If

                        End If
                    End If
                    respStruct.IP = StrIP
                    respStruct.response = context.Response
                    respStruct.Send = False

                    ResponseList.Add(respStruct)
                    End SyncLock

                    Console.WriteLine("lettore: " & rdataID & " - codice: " & strCodiceMessaggio)

                    ' Only a non-blank code is queued, with the id parameter as the reader address
                    ' that Timer2 passes to the service.
                    If Nullo_Vuoto(strCodiceMessaggio) = False Then
                        SyncLock MessaggiDataSet
                        row_lettore = MessaggiDataSet.Tables("tblMessaggi").NewRow
                        row_lettore.Item("Indirizzo") = rdataID
                        row_lettore.Item("Messaggio") = strCodiceMessaggio

                        MessaggiDataSet.Tables("tblMessaggi").Rows.Add(row_lettore)
                        End SyncLock
                    End If

                End If

            ElseIf TipoDispositivo = TipoDevice.PW1000 Then

                Dim LenIP As Integer

                ' Same host:port split as in the branch above.
                IPRemote = request.RemoteEndPoint.ToString
                LenIP = InStr(IPRemote, ":") - 1
                If LenIP > 0 Then
                    StrIP = Strings.Left(IPRemote, LenIP)
                Else
                    StrIP = IPRemote
                End If

                Dim dv2 As DataTable
                Dim rowLettore1() As DataRow

                ' Reader address looked up in tblLettori by IP; if several rows share the IP the
                ' last one wins, and with none Id_lettore stays 0.
                rowLettore1 = LettoriDataSet.Tables("tblLettori").Select("Indirizzo_IP='" & StrIP & "'")
                For idx = 0 To rowLettore1.GetUpperBound(0)
                    Id_lettore = CType(rowLettore1(idx).Item(0), Integer)
                Next

                ' Drops the HTTPURL prefix, e.g. with "/pw/?" (6 characters) the text from the 7th
                ' character on remains.
                rawUrl = Mid(rawUrl, Len(HTTPURL) + 1, Len(rawUrl))

                Console.WriteLine("lettore: " & StrIP & " - rData: " & rawUrl)
                WriteLog("Lettore: " & StrIP & " - rData: " & rawUrl, True)

                ' Only requests containing ev=2M carry a badge; the text is split on "|" and field
                ' 2 tells how fields 3 and 5 are read.
                If InStr(rawUrl, "ev=2M") > 0 Then

                    Dim Array1() As String

                    Array1 = Split(rawUrl, "|")

                    Select Case Array1(2)

                        Case "H"

                            'badge in esadecimale.
                            strCodiceMessaggio = Strings.Left(Array1(5), 8)

                            ' An 8-digit field is read as four hex bytes in reverse order, e.g.
                            ' "04030201" becomes "01020304", then 16909060, then "0016909060". A
                            ' 14-digit field is read directly as hex into a Decimal and padded to
                            ' 20, e.g. "00000000000010" gives 16, then "00000000000000000016".
                            ' Other lengths keep the first 8 characters unconverted.
                            Select Case Len(Array1(5))
                                Case 8
                                    strCodiceMessaggio = Strings.Left(Array1(5), 8)

                                    If Nullo_Vuoto(strCodiceMessaggio) = False Then

                                        'capovolge strCodiceMessaggio = "FFEEDDCC" e ottiene  = "CCDDEEFF"
                                        strCodiceMessaggio = HexInverti(strCodiceMessaggio)

                                        'converte strCodiceMessaggio = "CCDDEEFF" e ottiene  = "3435569791"
                                        strCodiceMessaggio = HextoDec(strCodiceMessaggio)

                                        'inserisce zeri iniziali "10 zeri" in strCodiceMessaggio = "3435569791" e ottiene  = "3435569791"
                                        strCodiceMessaggio = RiempiTronca(strCodiceMessaggio, 10, "0", "s")
                                    End If

                                Case 14
                                    strCodiceMessaggio = Strings.Left(Array1(5), 14)
                                    If Nullo_Vuoto(strCodiceMessaggio) = False Then

                                        strCodiceMessaggio = CType("&H" & strCodiceMessaggio, Decimal)
                                        strCodiceMessaggio = RiempiTronca(strCodiceMessaggio, 20, "0", "s")

                                    End If
                            End Select

                        ' Field 3's first 10 characters go through HextoDec, which reads them as
                        ' hex digits, and are padded to 14, e.g. "0000000010" gives 16, then
                        ' "00000000000016".
                        Case "L"
                            'badge in decimale.
                            strCodiceMessaggio = Strings.Left(Array1(3), 10)
                            If Nullo_Vuoto(strCodiceMessaggio) = False Then
                                strCodiceMessaggio = HextoDec(strCodiceMessaggio)
                                strCodiceMessaggio = RiempiTronca(strCodiceMessaggio, 14, "0", "s")
                            End If

                    End Select

                End If
                '----------------------------------------------------------------------------------------------------------------------------

                Console.WriteLine("lettore: " & Id_lettore & " - codice: " & strCodiceMessaggio)

                ' Duplicate check under the lock: a code already queued from any reader is not
                ' queued again, and Timer2 cannot remove rows during the scan.
                SyncLock MessaggiDataSet
                dv2 = MessaggiDataSet.Tables("tblMessaggi")
                If MessaggiDataSet.Tables("tblMessaggi").Rows.Count > 0 Then
                    rowLettore = dv2.Select

                    For idx = 0 To rowLettore.GetUpperBound(0)

                        Messaggio = rowLettore(idx).Item(1)

                        If Messaggio = strCodiceMessaggio Then

                            Trovato = True

                        End If

                    Next

                End If

                If Trovato = False Then

                    row_lettore = MessaggiDataSet.Tables("tblMessaggi").NewRow
                    row_lettore.Item("Indirizzo") = Id_lettore
                    row_lettore.Item("Messaggio") = strCodiceMessaggio


                    MessaggiDataSet.Tables("tblMessaggi").Rows.Add(row_lettore)

                End If
                End SyncLock
            End If

            '---------------------------------------------------------------------------------------------------------------------------
            If TipoDispositivo = TipoDevice.PW1000 Then

                ' Each TipoDevice.PW1000 request gets this fixed framed reply, whether or not it
                ' carried a badge.
                responseString = Chr(2) + "06|000255000|020|0|0000" + Chr(3)

            End If

            If TipoDispositivo = TipoDevice.SP Then
                ' "online" responses are not written here; they stay parked in ResponseList for
                ' Invio_Comando.
                If Not (responseString Is Nothing) And InStr(rawUrl, "online") = 0 Then
                    Console.WriteLine("IP: " & IPRemote & "- responseString: " & Replace(responseString, vbNewLine, " "))
                    Try
                        'prepara tutte le risposte.    SE DISPOSITIVO E' PL200

                        bData = System.Text.Encoding.UTF8.GetBytes(responseString)
                        ' ContentLength64 is set before the output stream is written; closing the
                        ' stream completes the response.
                        response.ContentLength64 = bData.Length

                        output = response.OutputStream
                        output.Write(bData, 0, bData.Length)
                        output.Close()


                    Catch ex As Exception
                        Console.WriteLine("IP: " & IPRemote & "- error: " & ex.Message)
                        output.Dispose()
                        GenerateErrorLog(ex, True)
                    End Try
                End If
            Else
                If TipoDispositivo = TipoDevice.PW1000 Then
                    If Not (responseString Is Nothing) Then
                        Console.WriteLine("IP: " & IPRemote & "- responseString: " & Replace(responseString, vbNewLine, " "))

                        Try
                            'prepara tutte le risposte.    SE DISPOSITIVO E' PW1000

                            bData = System.Text.Encoding.UTF8.GetBytes(responseString)
                            response.ContentLength64 = bData.Length

                            output = response.OutputStream
                            output.Write(bData, 0, bData.Length)
                            output.Close()

                        Catch ex As Exception
                            Console.WriteLine("IP: " & IPRemote & "- error: " & ex.Message)
                            output.Dispose()
                            GenerateErrorLog(ex, True)
                        End Try



                    End If
                End If
            End If


        Catch ex As Exception
            GenerateErrorLog(ex, True)
        Finally
            ' Call BeginGetContext in order to start the next asynchronous operation. 
            Try
                ' Re-armed in Finally so that a failure in one request does not stop the listener
                ' from accepting the next one.
                Dim listener As HttpListener = CType(result.AsyncState, HttpListener)
                listener.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), listener)
            Catch ex As Exception
                GenerateErrorLog(ex, True)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Invio del comando ai terminali
    ''' </summary>
    ''' <param name="Comando"></param>
    ''' <param name="IP"></param>

    Private Function Invio_Comando(ByVal Comando As String, ByVal IP As String) As Boolean

        ' Returns True once the command is handed over, and False when the TCP connection is not
        ' made within 2 seconds or anything throws, since the Boolean result starts as False. For
        ' TipoDevice.SP there is no reply to wait for: the command is written into a parked
        ' response or left for the next keepalive. For TipoDevice.PW1000 it is a direct TCP
        ' exchange on port 10001.
        Dim Trovato As Boolean = False
        Dim Trovato1 As Boolean = False
        Dim res As HttpListenerResponse
        Dim output As System.IO.Stream


        Try
            WriteLog("Invio_Comando inizio - IP: " & IP & " - comando: " & Replace(Comando, vbNewLine, " "), True)

            ' SE IL DISPOSITIVO E' UN PL200

            If TipoDispositivo = TipoDevice.SP Then

                ' A command starting with "relay" is wrapped with a screen line and beep=1; one
                ' containing neither "relay" nor "screen" becomes a screen= line; anything else is
                ' sent as given.
                If Strings.Left(Comando, 5) = "relay" Then
                    Messaggio = "screen=" & Chr(24) & "RAPERTURA DISPOSITIVO" & vbCrLf & Comando & vbCrLf & "beep=1" & vbCrLf

                ElseIf InStr(Comando, "relay") = 0 And InStr(Comando, "screen") = 0 Then
                    Messaggio = "screen=" & Comando

                Else
                    Messaggio = Comando


                End If

                ' If several entries had this IP the last would be used, but ListenerCallback
                ' keeps one per IP.
                SyncLock ResponseList
                If ResponseList.Count > 0 Then

                    For Each rs In ResponseList

                        If rs.IP = IP Then
                            Trovato1 = True
                            res = rs.response

                        End If
                    Next
                End If
                End SyncLock


                ' A parked response exists, so the command goes out at once as the reply to the
                ' reader's pending online request, and the entry is removed because that response
                ' is now closed.
                If Trovato1 Then

                    Dim responseString = "X1 HTTP Demo" & Environment.NewLine & Messaggio & Environment.NewLine & Environment.NewLine

                    Try

                        'Risponde immediatamente all'IP 
                        Dim bData As Byte() = System.Text.Encoding.UTF8.GetBytes(responseString)
                        res.ContentLength64 = bData.Length

                        output = res.OutputStream

                        output.Write(bData, 0, bData.Length)

                        output.Close()

                    Catch ex As Exception
                        output.Dispose()
                        GenerateErrorLog(ex, True)

                    End Try
                    Dim idx2 As Integer

                    SyncLock ResponseList
                    If ResponseList.Count > 0 Then

                        For idx2 = 0 To (ResponseList.Count - 1)
                            If ResponseList(idx2).IP = IP Then
                                Trovato = True

                                Exit For

                            End If
                        Next

                    End If

                    If Trovato Then
                        ResponseList.RemoveAt(idx2)
                    End If
                    End SyncLock
                Else
                    ' No parked response: the command waits in SendCommand_IP and Messaggio, and
                    ' the GET of keepalive_req.cgi below is made so that the reader's next
                    ' keepalive, answered in ListenerCallback, carries it.
                    SendCommand_IP = IP
                    Console.WriteLine("Invio_Comando: " & Replace(Messaggio, vbNewLine, " "))

                    'FORZO un keepalive

                    Dim username As String = "admin"
                    Dim password As String = "admin"

                    ' Use StringBuilder because it is more efficient if there are a lot of changes. Otherwise a regular string would do.
                    Dim stringbuilder As New StringBuilder 'Memorizza la stringa da passare al dispositivo all'interno dello string builder
                    Dim devicename As String

                    devicename = IP
                    stringbuilder.Append("http://" & devicename & "/keepalive_req.cgi")

                    Dim request As WebRequest
                    request = WebRequest.Create(stringbuilder.ToString) 'Crea la webrequest
                    request.PreAuthenticate = True 'optional
                    request.Timeout = 5000 'optional
                    request.Proxy = WebRequest.GetSystemWebProxy
                    Dim myCred As New NetworkCredential(username, password)
                    request.Credentials = myCred

                    Console.WriteLine("Forced keepalive. Msg: " & stringbuilder.ToString)


                    ' A failed GET throws to the outer Catch, so the function returns False while
                    ' SendCommand_IP and Messaggio stay set for the next keepalive.
                    Dim responseStream As Stream = request.GetResponse.GetResponseStream
                    Dim myStreamReader As New StreamReader(responseStream)

                    ' Read the entire stream content.
                    Dim newContent As String = myStreamReader.ReadToEnd

                    myStreamReader.Close()
                    responseStream.Close()

                End If
                WriteLog("Invio_Comando fine IP: " & IP, True)

                Invio_Comando = True

            Else

                If TipoDispositivo = TipoDevice.PW1000 Then

                    Dim Client As TcpClient
                    Dim Stream As NetworkStream

                    Client = New TcpClient()
                    Try

                    ' ConnectAsync is waited for at most 2 seconds; on timeout the function
                    ' returns False and the Finally closes the client.
                    If Not (Client.ConnectAsync(IP, 10001).Wait(2000)) Then

                        Invio_Comando = False
                        Exit Function
                    End If

                    Client.SendTimeout = 2000

                    Stream = Client.GetStream()

                    ' Reads one reply of up to 1025 bytes (bytes(1024) has 1025 elements) with a
                    ' 1-second timeout; the reply is only logged, and a read timeout throws to the
                    ' outer Catch, so the result is False.
                    Stream.ReadTimeout = 1000
                    Stream.WriteTimeout = 10
                    Dim sendBytes As [Byte]() = Encoding.UTF8.GetBytes(Comando)
                    Stream.Write(sendBytes, 0, sendBytes.Length)

                    Dim bytes(1024) As Byte

                    Dim readCount = Stream.Read(bytes, 0, bytes.Length)

                    Dim returnData As String = Encoding.ASCII.GetString(bytes, 0, readCount)

                    Console.WriteLine("lettore: " & IP & " - risposta: " & Replace(returnData, vbNewLine, " "))
                    WriteLog("lettore: " & IP & " - risposta: " & returnData, True)

                    Client.Close()

                    Stream.Close()
                    Stream.Dispose()

                    WriteLog("Invio_Comando fine IP: " & IP, True)
                    Console.WriteLine("Invio_Comando fine")

                    Invio_Comando = True
                    Finally
                        Client.Close()
                    End Try
                End If
            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Legge dal web service i comandi da inviare ai terminali
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick


        ' Polls Timer_Terminali for pending commands, sends each through Invio_Comando to the IP
        ' mapped from its indirizzo, and confirms each delivered one with Aggiorna_Stato_Terminali
        ' by id_riga. The timer is stopped for the whole run and restarted in Finally, so ticks
        ' never overlap even when sends take seconds.
        Dim Ultimo_Errore As String
        Dim Response As String
        Dim JS As New JavaScriptSerializer
        Dim Messaggio As String
        Dim Indirizzo As Integer
        Dim ID_riga As Long
        Dim i As Integer

        Dim dv As DataTable
        Dim rowLettori() As DataRow
        Dim j As Integer
        Dim IPLettore As String


        Try
            Me.Timer1.Stop()
            ' imposta la connessione col web service
            Dim ws_Gestione =
        New ServRefBrineTec.Service1Client(New ServiceModel.BasicHttpBinding(), New ServiceModel.EndpointAddress(ServiceURL))

            ' Lista_Lettori goes to the service as it is, Nothing when no filter is configured.
            Response = ws_Gestione.Timer_Terminali(ID_Centro, 1, TipoDispositivo, Lista_Lettori, Ultimo_Errore)
            If Nullo_Vuoto(Ultimo_Errore) = False Then
                Throw New Exception(Ultimo_Errore)
            End If


            If Nullo_Vuoto(Response) = True Then
            Else

                Console.WriteLine("JSON: " & Response)

                ' Expected shape: a "comandi" array whose items hold "messaggio", "indirizzo" and
                ' "id_riga".
                Dim res As Object = JS.Deserialize(Of Dictionary(Of String, Object))(Response)
                ' Valorizzazione dataset

                For i = 0 To CType(res.Item("comandi").count - 1, Integer)

                    IPLettore = ""
                    Messaggio = CType(res.Item("comandi")(i).Item("messaggio"), String)
                    Indirizzo = CType(res.Item("comandi")(i).Item("indirizzo"), Integer)
                    ID_riga = CType(res.Item("comandi")(i).Item("id_riga"), Long)

                    'cerca IP con indirizzo
                    dv = LettoriDataSet.Tables("tblLettori")
                    ' Address-to-IP lookup in tblLettori, first match only; commands for addresses
                    ' not loaded at start-up are skipped and not confirmed.
                    If LettoriDataSet.Tables("tblLettori").Rows.Count > 0 Then
                        rowLettori = dv.Select

                        For j = 0 To rowLettori.GetUpperBound(0)
                            If Indirizzo = rowLettori(j).Item(0) Then
                                IPLettore = rowLettori(j).Item(1)
                                Exit For
                            End If
                        Next
                    End If


                    If Nullo_Vuoto(IPLettore) = False Then
                        ' Only delivered commands are confirmed; an error from the confirmation
                        ' throws and ends this tick, skipping the remaining commands of the reply.
                        If Invio_Comando(Messaggio, IPLettore) Then
                            Response = ws_Gestione.Aggiorna_Stato_Terminali(ID_Centro, 1, ID_riga, "", 0, Ultimo_Errore)
                            If Nullo_Vuoto(Ultimo_Errore) = False Then
                                Throw New Exception(Ultimo_Errore)
                            End If
                        End If

                    End If
                Next


            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True)
        Finally
            Me.Timer1.Start()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the text from PosStart up to but not including the next sDelim, or to the end when
    ''' none follows. Example: for "?id=42&amp;x" the key "id=" is at 2, so PosStart is 5; "&amp;"
    ''' is at 7, giving Mid(…, 5, 2) = "42".
    ''' </summary>
    Private Function ReadUntil(ByVal sIn As String, ByVal sDelim As String, ByVal PosStart As Integer) As String

        'legge il valore di un parametro da messaggio url

        Dim pos As String

        Try

            pos = InStr(PosStart, sIn, sDelim)

            If pos > 0 Then
                Return (Mid(sIn, PosStart, CType(pos - PosStart, Double)))
            Else
                Return Mid(sIn, PosStart)
            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' True for DBNull and for values that are blank after trimming; Nothing also counts as blank
    ''' because the VB string functions treat it as "". If Trim cannot convert the value, the error
    ''' is logged and False is returned.
    ''' </summary>
    Public Function Nullo_Vuoto(ByVal NomeVar As Object) As Boolean

        ' Controlla se il parametro passatogli è null o in bianco.

        Try

            Nullo_Vuoto = False

            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
                Exit Function
            End If


            If Trim(NomeVar) = "" Then
                Nullo_Vuoto = True
                Exit Function
            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Pads or cuts the text of POggetto to exactly PLunghezza characters. Input that is longer or
    ''' equal keeps its leftmost characters when PVerso is "d" and its rightmost otherwise; shorter
    ''' input is padded with PCarattere on the left when PVerso is "s" and on the right otherwise.
    ''' Example: "31", 10, "0", "s" gives "0000000031"; "123456", 4, "0", "s" gives "3456". Blank or
    ''' null input is padded from an empty string.
    ''' </summary>
    Public Function RiempiTronca(ByVal POggetto As Object,
        ByVal PLunghezza As Object,
        ByVal PCarattere As Object,
        ByVal PVerso As Object) As String

        ''' <summary>
        ''' [ RIEMPITRONCA ]
        ''' aggiunge nr. PCarattere prima di Num
        ''' tronca a funzione del valore di PVerso
        ''' 
        ''' NON USARE PER STRINGE CHE CONTENGONO SPAZI O CARARACTERI SPECIALI
        ''' 
        ''' Num è la stringa
        ''' PLunghezza rappresenta di quanti caratteri deve essere lunga
        ''' PCarattere rappresenta il carattere da aggiungere quando 
        ''' Num non possiede tutti i caratteri pari a PLunghezza
        ''' PVerso se <> "s" troncherà da destra a sinistra
        ''' Ritorna l'oggetto valorizzato con i caratteri aggiunti 
        ''' e tronca il risultato se maggiore di PLunghezza
        ''' </summary>
        ''' <param name="POggetto"></param>
        ''' <param name="PLunghezza"></param>
        ''' <param name="PCarattere"></param>
        ''' <param name="PVerso"></param>
        ''' <returns></returns>
        Try

            Dim Str_PCarattere As String

            Dim oggetto_x As Object


            If Nullo_Vuoto(POggetto) Then

                oggetto_x = ""

            Else

                oggetto_x = POggetto
            End If

            ' controlla la lunghezza del valore nella variabile

            If Len(oggetto_x) >= PLunghezza Then
                If PVerso = "d" Then
                    Return Strings.Left(oggetto_x, PLunghezza)
                End If

                Return Strings.Right(oggetto_x, PLunghezza)

            Else
                If PVerso = "s" Then
                    Str_PCarattere = New String(PCarattere, PLunghezza - Len(oggetto_x))
                    Return Str_PCarattere & oggetto_x

                End If

                Str_PCarattere = New String(PCarattere, PLunghezza - Len(oggetto_x))
                Return oggetto_x & Str_PCarattere

            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the string two characters at a time from the end, reversing the byte order while
    ''' keeping each pair intact, e.g. "A1B2" gives "B2A1"; it expects an even length.
    ''' </summary>
    Public Function HexInverti(ByVal NumHex As String) As String

        'capovolge il numero esadecimale es: da "FFEEDDCC" ad "CCDDEEFF" 

        Dim Posizione As Integer
        Dim Risultato As String
        Dim Coppia As String

        Try

            Posizione = Len(NumHex)

            Do While Posizione >= 1
                Coppia = Mid(NumHex, Posizione - 1, 2)
                Risultato = Risultato & Coppia
                Posizione = Posizione - 2
            Loop

            Return Risultato

        Catch ex As Exception
            GenerateErrorLog(ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Sums each digit times 16 to the power of its position from the right, ignoring case, e.g.
    ''' "1F" gives 1×16 + 15 = 31. Characters other than 0-9 and A-F add nothing but still count as
    ''' positions. The result is a Double.
    ''' </summary>
    Public Function HextoDec(ByVal HexNum As String) As Double

        'Converte da esadecimale a decimale

        Dim HN As Double
        Dim DN As Integer
        Dim X As Integer

        Try

            HN = 0

            For X = 1 To Len(HexNum)
                DN = Asc(UCase(Mid(HexNum, X, 1)))
                Select Case DN
                    Case 65 To 70 'Lettera da A - F
                        HN = HN + (DN - 55) * 16 ^ (Len(HexNum) - X)
                    Case 48 To 57 ' &H00 to &H0F
                        HN = HN + (DN - 48) * 16 ^ (Len(HexNum) - X)
                End Select
            Next

            HextoDec = HN

        Catch ex As Exception
            GenerateErrorLog(ex, True)
        End Try

    End Function


    ''' <summary>
    ''' Sends queued badge codes to Elabora_Messaggi one row per tick. The first row is copied under
    ''' the lock, and the service call runs outside it so the listener can keep queuing. Unless the
    ''' service returns -2, the row is then removed through Rows.Find on the value read from its
    ''' third column. When that value is 0 or the queue is empty, nothing is sent.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        Dim Ultimo_Errore As String
        Dim idx As Integer
        Dim CodiceMessaggio As Integer

        Dim strCodiceMessaggio As String


        Try

            Dim dv As DataTable
            dv = MessaggiDataSet.Tables("tblMessaggi")

            Dim row As DataRow
            SyncLock MessaggiDataSet
            If MessaggiDataSet.Tables("tblMessaggi").Rows.Count > 0 Then

                For Each row In dv.Select

                    idx = row.Item(0)
                    strCodiceMessaggio = row.Item(1)
                    ' Rows.Find below searches the table's primary key with this value.
                    CodiceMessaggio = row.Item(2)

                    'esce senza processare il resto delle righe, 
                    'l'elaborazione delle successive sarà effettuata 
                    'alla prossima iterazione del timer
                    Exit For

                Next

            End If
            End SyncLock

            If CodiceMessaggio <> 0 Then

                Console.WriteLine("Elabora messaggi - codice: " & Replace(strCodiceMessaggio, vbNewLine, " "))
                WriteLog("Elabora messaggi inizio - codice: " & Replace(strCodiceMessaggio, vbNewLine, " "), True)
                Dim ws_Gestione =
        New ServRefBrineTec.Service1Client(New ServiceModel.BasicHttpBinding(), New ServiceModel.EndpointAddress(ServiceURL))


                Dim retCode = ws_Gestione.Elabora_Messaggi(ID_Centro, 1, strCodiceMessaggio, idx, TipoDispositivo, Ultimo_Errore)

                WriteLog("Elabora messaggi fine - codice: " & Replace(strCodiceMessaggio, vbNewLine, " "), True)

                '-2 non processato processarlo alla prossima iterazione.
                If retCode <> -2 Then
                    SyncLock MessaggiDataSet
                    ' Delete followed by AcceptChanges takes the row out of the table, so the next
                    ' tick's Select reaches the following row.
                    MessaggiDataSet.Tables("tblMessaggi").Rows.Find(CodiceMessaggio).Delete()
                    MessaggiDataSet.Tables("tblMessaggi").AcceptChanges()
                    End SyncLock
                End If

                ' The row is already removed when this error text is thrown; the exception is only
                ' logged.
                If Nullo_Vuoto(Ultimo_Errore) = False Then
                    Throw New Exception(Ultimo_Errore)
                End If

            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Major, two-digit Minor and three-digit Revision, e.g. 1, 2, 5 gives "1.02.005"; the Build
    ''' number is not included, and any error yields "0.00.000".
    ''' </summary>
    Public Function GetAppVersion() As String

        On Error GoTo L0

        GetAppVersion = My.Application.Info.Version.Major & "." &
                    Format(My.Application.Info.Version.Minor, "00") & "." &
                    Format(My.Application.Info.Version.Revision, "000")

        Exit Function
L0:

        GetAppVersion = "0.00.000"

    End Function

    ''' <summary>
    ''' Leaves only the notify icon visible; ToolStripShouUI_Click brings the window back.
    ''' </summary>
    Private Sub HideInSysTray()
        Me.Hide()
        Me.Visible = False
        Me.ShowInTaskbar = False
        BrineTecNotifyIcon.Visible = True
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.WindowState = FormWindowState.Minimized
        Call HideInSysTray()
    End Sub

    ''' <summary>
    ''' A close from the window is turned into hiding; only the tray menu's close item, which sets
    ''' ExitApplication first, reaches End, and that stops the process together with the listener
    ''' and the timers.
    ''' </summary>
    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'close from systray icon
        If ExitApplication Then
            On Error Resume Next
            End
        Else
            'ignore customer and hide application from taksbar and mintray
            e.Cancel = True

            Me.WindowState = FormWindowState.Minimized
            Call HideInSysTray()
        End If
    End Sub

    Private Sub ToolStripChiudiApp_Click(sender As Object, e As EventArgs) Handles ToolStripChiudiApp.Click

        ' Must be set before Close so that frmMain_Closing ends the process instead of cancelling.
        ExitApplication = True

        Me.Close()
    End Sub

    Private Sub ToolStripShouUI_Click(sender As Object, e As EventArgs) Handles ToolStripShouUI.Click
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Minimizing by any means sends the form to the tray.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        'detect if window has been restore
        If (Me.WindowState = FormWindowState.Minimized) Then
            Call HideInSysTray()
        End If
    End Sub
End Class
