Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Script.Serialization
Imports System.Web.Hosting
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit
Imports System.Threading
Imports System.Xml
Imports System.IO

<ServiceContract(Namespace:="ServiceAjaxBehavior")>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed)>
Public Class Service

    ''' <summary>
    ''' Reply buffer used by every public operation: each one writes the text it is about to return
    ''' here and then returns it.
    ''' </summary>
    Private oReturnObject As String

    ''' <summary>
    ''' Builds a diagnostic report with three parts: the product version of a DLL in the bin folder,
    ''' the single AutoAgg row requested with TOP 1, and the server and database names cut out of
    ''' the configured connection string. The lines are joined with &lt;br&gt; and wrapped in
    ''' INFOSYS/MSG inside CDATA. The database read has its own Try, so when it fails the report
    ''' still carries the file version and the parsed names.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function InfoSys()

        ' Read before any database work, so the file version is reported even when the database
        ' cannot be reached. An empty result means the DLL was not found in bin.
        Dim strFilename As String = GetInfoFile("WcfAldelix2022.dll")

        Dim strVerAldelix As String = ""
        Dim strMessage As String = ""

        ' Outer guard. An exception not handled by the inner blocks replaces the whole report with
        ' its message, which is still wrapped in the INFOSYS envelope below.
        Try
            'verifica accesso al DB
            Try
                ' If reading the connection string, opening the connection or running the query
                ' throws, the catch below stores ex.Message in strMessage. That text becomes the
                ' start of the report, and strVerAldelix stays empty.
                Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
                Dim oConnection As SqlConnection = New SqlConnection(strConnection)

                Dim oCommand As SqlCommand = oConnection.CreateCommand
                ' TOP 1 asks for one row, so the read loop runs at most once. With no row at all,
                ' Risposta stays empty and the version line shows nothing after its label.
                oCommand.CommandText = "SELECT TOP 1 Ver_Prog, Service_Pack FROM AutoAgg"

                oConnection.Open()
                Dim Data As SqlDataReader = oCommand.ExecuteReader
                Dim Risposta As String = ""
                Try
                    ' Errors raised while reading are turned into a NON TROVATO text instead of
                    ' propagating. The connection is then still closed and the version line is
                    ' still produced.
                    While Data.Read
                        Dim Ver_Prog As Object = Data.Item(0)
                        Dim Service_Pack As Object = Data.Item(1)
                        ' Joins the two columns with a fixed separator. For example, values 5.2
                        ' and 3 give "5.2  S.P.:3", with two spaces before S.P.
                        Risposta = Convert.ToString(Ver_Prog & "  S.P.:" & Service_Pack)
                    End While
                Catch ex As Exception
                    Risposta = "NON TROVATO: " & ex.Message.ToString()
                End Try
                oConnection.Close()
                strVerAldelix = Risposta

            Catch ex As Exception
                strMessage = ex.Message
            End Try

            ' strMessage may already hold an exception text from the database block. The version
            ' lines are appended after it, each closed by <br> for the client to render.
            strMessage = strMessage & "VER. ALDELIX: " & strVerAldelix & "<br>"
            strMessage = strMessage & "VER. WCF: " & strFilename & "<br>"

            'restituisce il server DB
            Dim strWhat As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            ' The server name is found by plain text search, not by a connection string parser.
            ' With "Server=srv;Initial Catalog=db;..." the key is found at 0, so intStart = 0 + 7
            ' = 7. The next ';' is at 10, which gives Substring(7, 3) = "srv".
            Dim strSource As String = "Server="
            Dim strTarget As String = ";"

            Dim strValueDS As String = ""
            Try
                ' Contains matches case-sensitively, so a string written with "server=" or "Data
                ' Source=" leaves strValueDS empty, and the DS line then ends right after its
                ' label.
                If strWhat.Contains(strSource) Then
                    Dim intStart As Integer = strWhat.IndexOf(strSource, 0) + strSource.Length
                    Dim intEnd As Integer = strWhat.IndexOf(strTarget, intStart)

                    ' If Server= is the last key and has no closing ';', IndexOf returns -1, which
                    ' is not greater than intStart, so NESSUNA INFO is reported. An empty value
                    ' such as "Server=;" gives intEnd equal to intStart and ends the same way.
                    If intEnd > intStart Then
                        strValueDS = strWhat.Substring(intStart, intEnd - intStart)
                    Else
                        strValueDS = "NESSUNA INFO"
                    End If
                End If
            Catch ex As Exception
                ' Reached only if the index arithmetic throws. The message is shown in place of
                ' the value, so the DB line is still produced.
                strValueDS = "error: " & ex.Message
            End Try
            strMessage = strMessage & "DS: " & strValueDS & "<br>"

            'restituisce il DB
            Dim strSourceDB As String = "Initial Catalog="

            Dim strValueDB As String = ""
            Try
                ' Same extraction for the database key. In "Server=srv;Initial Catalog=db;...",
                ' Initial Catalog= starts at 11 and is 16 characters long, so intStart = 27. The
                ' next ';' is at 29, which gives Substring(27, 2) = "db".
                If strWhat.Contains(strSourceDB) Then
                    Dim intStart As Integer = strWhat.IndexOf(strSourceDB, 0) + strSourceDB.Length
                    Dim intEnd As Integer = strWhat.IndexOf(strTarget, intStart)

                    If intEnd > intStart Then
                        strValueDB = strWhat.Substring(intStart, intEnd - intStart)
                    Else
                        strValueDB = "NESSUNA INFO"
                    End If
                End If
            Catch ex As Exception
                strValueDB = "error: " & ex.Message
            End Try
            ' If Initial Catalog= is absent, strValueDB stays empty and the DB line shows only its
            ' label.
            strMessage = strMessage & "DB: " & strValueDB & "<br>"

        Catch ex As Exception
            ' This replaces, rather than appends to, what was gathered so far, so a failure at
            ' this level discards the partial report.
            strMessage = ex.Message
        End Try

        ' CDATA lets the <br> separators and any exception text pass through without being parsed
        ' as markup, provided none of them contains the sequence ]]>.
        oReturnObject = "<INFOSYS>" + "<MSG>" + "<![CDATA[" + strMessage + "]]>" + "</MSG>" + "</INFOSYS>"

        Return oReturnObject
    End Function

    ''' <summary>
    ''' Returns one of three things: the ProductVersion of a file in the application's bin folder,
    ''' an empty string when the file is missing, or the exception message when reading the version
    ''' fails. Callers can tell a message from a version only by its content.
    ''' </summary>
    Private Function GetInfoFile(ByVal files As String) As String
        Dim strResult As String = ""

        Dim files_path As String

        ' Combines the site's physical root, the bin folder and the given bare file name. Only
        ' that one folder is checked.
        files_path = HostingEnvironment.ApplicationPhysicalPath & "\bin\" & files

        Try
            If System.IO.File.Exists(files_path) Then

                Dim fvi As FileVersionInfo

                fvi = FileVersionInfo.GetVersionInfo(files_path)

                ' ProductVersion comes from the file's version resource and can be Nothing if the
                ' resource does not define it.
                strResult = fvi.ProductVersion

            End If
        Catch ex As Exception
            strResult = ex.Message
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Forwards Cognome, Nome, Data_Nascita and CF, in that order, to
    ''' clsWebClass.Ricerca_Cliente_Addetto and returns its string unchanged. Like most operations
    ''' below, it creates a new clsWebClass for each call and gives it only the configured
    ''' connection string.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Ricerca_Cliente_Addetto(ByVal Cognome As String, ByVal Nome As String, _
                                    ByVal Data_Nascita As String, ByVal CF As String)

        Try
            ' Every pass-through operation repeats these two steps. Reading ConnectionStrings
            ' inside the Try means a missing connection entry, whose ConnectionString access then
            ' throws on Nothing, ends up as an exception message in the reply rather than a
            ' service fault.
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Ricerca_Cliente_Addetto(Cognome, Nome, Data_Nascita, CF)
        Catch ex As Exception
            ' On failure the caller gets the bare exception text with no XML envelope. Clients
            ' must therefore treat any reply that is not the expected XML as an error message.
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Connectivity probe that touches neither the database nor configuration. It returns the fixed
    ''' ACCESS/MSG document containing YES, so a reply only proves that the endpoint is reachable.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function TestConnectionWCF_NEW()

        Try
            oReturnObject = "<ACCESS>" + "<MSG>" + "<![CDATA[YES]]>" + "</MSG>" + "</ACCESS>"
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Codice to clsWebClass.Registra_Primo_Accesso and relays its reply. Codice is not
    ''' checked at this layer, so an empty or missing query value reaches clsWebClass as it is.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Registra_Primo_Accesso(ByVal Codice As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Registra_Primo_Accesso(Codice)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' The public name CaricaNominativo maps to clsWebClass.Carica_Nominativo, with clienteId as
    ''' the only argument. Search for the underscored name when looking for the implementation.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function CaricaNominativo(ByVal clienteId As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carica_Nominativo(clienteId)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Passes DataRif through as text to clsWebClass.Abbonamenti_Per_Periodo. Any date parsing or
    ''' period logic happens there, not here.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Abbonamenti_Per_Periodo(ByVal DataRif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Abbonamenti_Per_Periodo(DataRif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Cliente and then Codice_Vendita to clsWebClass.Annulla_Transazione and returns its
    ''' reply.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Annulla_Transazione(ByVal Cliente As String, ByVal Codice_Vendita As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Annulla_Transazione(Cliente, Codice_Vendita)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Returns configuration rather than database data: the pathImmagini application setting
    ''' wrapped in PARAMETRI/PATHIMMAGINI. No connection string or clsWebClass is involved.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function ParamGenerali()

        Try

            ' If pathImmagini is absent, Item returns Nothing and ToString throws. The reply then
            ' becomes the bare exception message instead of the PARAMETRI document.
            Dim path As String = ConfigurationManager.AppSettings.Item("pathImmagini").ToString

            Dim Risp As String = "<PARAMETRI>"
            ' CDATA keeps characters such as & or < in the configured path from breaking the XML
            ' reply.
            Risp = Risp + "<PATHIMMAGINI>" + "<![CDATA[" + path + "]]>" + "</PATHIMMAGINI>"
            Risp = Risp + "</PARAMETRI>"
            oReturnObject = Risp

        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays a single clienteId to clsWebClass.Calcola_PuntiFedelta. The calculation itself
    ''' happens in that class.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Calcola_PuntiFedelta(ByVal clienteId As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Calcola_PuntiFedelta(clienteId)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards UserID and Pwd_New to clsWebClass.Cambio_Pwd. Because this is a WebGet operation,
    ''' both values arrive in the query string of the request.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Cambio_Pwd(ByVal UserID As String, ByVal Pwd_New As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Cambio_Pwd(UserID, Pwd_New)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' CancellaPrenotazione maps to clsWebClass.Cancella_Prenotazione. The order Clienteid, op,
    ''' Prenid, Orarioid must match that method's parameters: all four are strings, so a swap would
    ''' still compile.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function CancellaPrenotazione(ByVal Clienteid As String, ByVal op As String,
                                        ByVal Prenid As String, ByVal Orarioid As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Cancella_Prenotazione(Clienteid, op, Prenid, Orarioid)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' op comes before Clienteid here, the reverse of several other operations that take the
    ''' customer first. The two values are relayed to clsWebClass.Carica_WebMobile in that order.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carica_WebMobile(ByVal op As String, ByVal Clienteid As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carica_WebMobile(op, Clienteid)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards six strings to clsWebClass.Caricamento_Calendario. codiceS is passed before codiceP
    ''' here, whereas ConfermaPrenotazione and RiepilogoPrenotazione pass codiceP before codiceS.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Caricamento_Calendario(ByVal clienteId As String, ByVal corsoId As String,
                                           ByVal dataInizio As String, ByVal dataFine As String, ByVal codiceS As String, ByVal codiceP As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Caricamento_Calendario(clienteId, corsoId, dataInizio, dataFine, codiceS, codiceP)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays op, Cliente, DataRif, OraRif, IDGruppo and IDCentro by position to
    ''' clsWebClass.Caricamento_Calendario_Next. OraRif is passed as the caller's text, with no time
    ''' parsing.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Caricamento_Calendario_Next(ByVal op As String, ByVal Cliente As String,
                                                ByVal DataRif As String, ByVal OraRif As String,
                                                ByVal IDGruppo As String, ByVal IDCentro As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Caricamento_Calendario_Next(op, Cliente, DataRif, OraRif, IDGruppo, IDCentro)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays Cliente, Attivita, Data1, Data2, codiceS and codiceP to
    ''' clsWebClass.Caricamento_Giorni. As in Caricamento_Calendario, codiceS comes before codiceP.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Caricamento_Giorni(ByVal Cliente As String, ByVal Attivita As String,
                                        ByVal Data1 As String, ByVal Data2 As String, ByVal codiceS As String, ByVal codiceP As String)
        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Caricamento_Giorni(Cliente, Attivita, Data1, Data2, codiceS, codiceP)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Cliente and IDCentro to clsWebClass.Carrello_Vendite and returns its string reply.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite(ByVal Cliente As String, ByVal IDCentro As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carrello_Vendite(Cliente, IDCentro)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays Tipo, Codice, Cliente, DataRif and Importo to clsWebClass.Carrello_Vendite_Conferma.
    ''' Importo arrives as text and is not converted here, so its number format is whatever the
    ''' client sends.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite_Conferma(ByVal Tipo As String, ByVal Codice As String,
                                              ByVal Cliente As String, ByVal DataRif As String,
                                              ByVal Importo As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carrello_Vendite_Conferma(Tipo, Codice, Cliente, DataRif, Importo)
        Catch ex As Exception
            ' This catch has no early Return, unlike its siblings, but the result is the same: the
            ' final Return hands back the exception message stored in oReturnObject.
            oReturnObject = ex.Message
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Cliente, Tipo, ID and Codice to clsWebClass.Carrello_Vendite_Elimina. Cliente is
    ''' first here, while Carrello_Vendite_Conferma takes it third.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite_Elimina(ByVal Cliente As String, ByVal Tipo As String,
                                             ByVal ID As String, ByVal Codice As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carrello_Vendite_Elimina(Cliente, Tipo, ID, Codice)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Settles the cart through clsWebClass.Carrello_Vendite_Regolarizza and parses the reply as a
    ''' PAGAMENTO document. On ESITO 1 it sends one HTML mail per PAGAMENTO/BODYHTML/BODY node, from
    ''' EMAILCENTRO to EMAILCLIENTE. The reply is a RISPO element holding a PAGAMENTO part, either
    ''' the clsWebClass text or a fixed substitute, followed by a MAIL part that reports the mail
    ''' outcome in ESITO_MAIL and ERRMSG_MAIL.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite_Regolarizza(ByVal op As String, ByVal Cliente As String)

        Dim StrRC As String = "<RISPO>"
        Dim StrRS As String = "</RISPO>"

        Dim RispDLL As String = ""
        Dim strMess As String

        'Per evitare problemi con l'invio della e-mail, frazionare i comandi con le varie TRY ecc.
        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            ' RispDLL keeps the raw text so it can be embedded in the reply and appended to error
            ' messages. It is initialised empty so the catch can still use it when this call
            ' itself fails.
            RispDLL = oWeb.Carrello_Vendite_Regolarizza(op, Cliente)

            Dim doc As XmlDocument = New XmlDocument()
            ' LoadXml throws on any text that is not well-formed XML, for example a plain error
            ' message. Control then goes to the outer catch, which answers ESITO 0 with EX-MESSAGE
            ' and puts the raw text into ERRMSG_MAIL.
            doc.LoadXml(RispDLL)

            ' All five nodes are required. SelectSingleNode returns Nothing for a missing path,
            ' and reading InnerText then throws into the outer catch. The paths are evaluated from
            ' the document node, so PAGAMENTO must be the root element.
            Dim smailcentro As String = doc.SelectSingleNode("PAGAMENTO/EMAILCENTRO").InnerText
            Dim smailcliente As String = doc.SelectSingleNode("PAGAMENTO/EMAILCLIENTE").InnerText
            Dim sOggetto As String = doc.SelectSingleNode("PAGAMENTO/OGGETTO").InnerText
            Dim sEsito As String = doc.SelectSingleNode("PAGAMENTO/ESITO").InnerText
            Dim sErrmsg As String = doc.SelectSingleNode("PAGAMENTO/ERRMSG").InnerText


            'ellenco dei bodyhtml... certamente più di 1.
            If sEsito = "0" Then
                ' ESITO 0 means no mail is attempted. The flag is cleared, and the reply carries
                ' the clsWebClass text unchanged plus a fixed INVIO MAIL NON ESEGUITO notice.
                ' sErrmsg is not added because it is already inside RispDLL.
                VariabiliGlobali.Globals.ChkInvioMail = 0
                VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[INVIO MAIL NON ESEGUITO]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
                oReturnObject = StrRC + RispDLL + VariabiliGlobali.Globals.InvioMailMessage + StrRS
                Return oReturnObject
            End If

            ' ESITO is compared as exact text. Values such as " 1" or "01" match neither branch
            ' and fall through to the NO-CODE reply after the Try.
            If sEsito = "1" Then

                Dim Elenco_E_Mail As String = "PAGAMENTO/BODYHTML/BODY"
                ' SelectNodes returns every BODY under BODYHTML in document order. Each one
                ' becomes a separate mail with the same subject, sender and recipient.
                Dim ElencoHTML As XmlNodeList = doc.SelectNodes(Elenco_E_Mail)
                ' Verifico la lista dei valori trovati corrispondenti al filtro
                For Each XN As XmlNode In ElencoHTML
                    Dim HTML_E_Mail As String = XN.InnerText
                    Try
                        ' The flag is raised before each send. SendMail_html lowers it and records
                        ' InvioMailErr if the SMTP exchange fails, so after the call the flag
                        ' shows whether this body went out.
                        VariabiliGlobali.Globals.ChkInvioMail = 1
                        ' Both addresses must be non-empty and contain '@'; AndAlso stops IndexOf
                        ' from running on an empty or Nothing value. If either test fails, no mail
                        ' is sent, but the flag stays 1 and the reply reports ESITO_MAIL 1.
                        If Not smailcentro = "" AndAlso smailcentro.IndexOf("@") >= 0 AndAlso
                                Not smailcliente = "" AndAlso smailcliente.IndexOf("@") >= 0 Then
                            Call SendMail_html(smailcentro, smailcliente, sOggetto, HTML_E_Mail, "NoCode")
                        End If

                    Catch exmail As Exception
                        ' Reached only for exceptions that SendMail_html does not catch itself,
                        ' such as an unreadable smtpPort setting. The raw clsWebClass reply is
                        ' appended to the message so the payment data appears next to the error.
                        VariabiliGlobali.Globals.ChkInvioMail = 0
                        VariabiliGlobali.Globals.InvioMailErr = exmail.Message + "  -->Resp DLL: " + RispDLL
                    End Try
                    ' The MAIL fragment is rebuilt after every body, and the flag is reset to 1 at
                    ' the start of each pass. So a failed first body followed by a successful
                    ' second one still ends as ESITO_MAIL 1: only the last send decides.
                    If VariabiliGlobali.Globals.ChkInvioMail = 1 Then
                        VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "1" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
                    ElseIf VariabiliGlobali.Globals.ChkInvioMail = 0 Then
                        VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]>" + "</ERRMSG_MAIL></MAIL>"
                    End If
                    oReturnObject = StrRC + RispDLL + VariabiliGlobali.Globals.InvioMailMessage + StrRS
                Next
                Return oReturnObject

            End If


        Catch ex As Exception
            ' Every parsing or lookup failure ends here. The clsWebClass text is not embedded; a
            ' fixed PAGAMENTO with ESITO 0 and EX-MESSAGE takes its place, while the real
            ' exception text and the raw reply go into ERRMSG_MAIL.
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message + "  -->Resp DLL: " + RispDLL
            strMess = "<PAGAMENTO><ESITO>0</ESITO><ERRMSG><![CDATA[EX-MESSAGE]]></ERRMSG></PAGAMENTO>"
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
            oReturnObject = StrRC + strMess + VariabiliGlobali.Globals.InvioMailMessage + StrRS
            Return oReturnObject
        End Try
        ' Reached only when ESITO is neither "0" nor "1". Both the PAGAMENTO part and the MAIL
        ' part then carry NO-CODE instead of the clsWebClass text.
        strMess = "<PAGAMENTO><ESITO>0</ESITO><ERRMSG><![CDATA[NO-CODE]]></ERRMSG></PAGAMENTO>"
        VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[NO-CODE]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
        oReturnObject = StrRC + strMess + VariabiliGlobali.Globals.InvioMailMessage + StrRS
        Return oReturnObject
    End Function


    ''' <summary>
    ''' Forwards Tipo, Codice, Cliente and Importo to clsWebClass.Carrello_Vendite_Riepilogo.
    ''' Carrello_Vendite_Riepilogo_Date takes the same values except Importo.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite_Riepilogo(ByVal Tipo As String, ByVal Codice As String,
                                               ByVal Cliente As String, ByVal Importo As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carrello_Vendite_Riepilogo(Tipo, Codice, Cliente, Importo)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays Tipo, Codice and Cliente to clsWebClass.Carrello_Vendite_Riepilogo_Date and returns
    ''' its text.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite_Riepilogo_Date(ByVal Tipo As String, ByVal Codice As String,
                                               ByVal Cliente As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carrello_Vendite_Riepilogo_Date(Tipo, Codice, Cliente)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Single-argument relay of Cliente to clsWebClass.Carrello_Vendite_Storico.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite_Storico(ByVal Cliente As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carrello_Vendite_Storico(Cliente)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Passes Clienteid unchanged to clsWebClass.Carrello_Vendite_Visualizza.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Carrello_Vendite_Visualizza(ByVal Clienteid As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Carrello_Vendite_Visualizza(Clienteid)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays eight strings, op first, in order to clsWebClass.Clienti_Attivita_Lista. DaOre and
    ''' AOre are passed as the caller's text, with no time parsing.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Clienti_Attivita_Lista(ByVal op As String, ByVal Cliente As String, ByVal DataRif As String,
                                           ByVal Attivita As String, ByVal TipoAttivita As String, ByVal IDOrario As String,
                                           ByVal DaOre As String, ByVal AOre As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Clienti_Attivita_Lista(op, Cliente, DataRif, Attivita, TipoAttivita, IDOrario, DaOre, AOre)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Same shape as Clienti_Attivita_Lista, but it starts with Addetto instead of op and Cliente
    ''' and adds APren at the end. The values go to clsWebClass.Clienti_Attivita_Presenze.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Clienti_Attivita_Presenze(ByVal Addetto As String, ByVal DataRif As String,
                                           ByVal Attivita As String, ByVal TipoAttivita As String, ByVal IDOrario As String,
                                           ByVal DaOre As String, ByVal AOre As String, ByVal APren As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Clienti_Attivita_Presenze(Addetto, DataRif, Attivita, TipoAttivita, IDOrario, DaOre, AOre, APren)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' ConfermaPrenotazione maps to clsWebClass.Conferma_Prenotazione. It takes the same nine
    ''' values in the same order as RiepilogoPrenotazione, so a client can send one parameter set to
    ''' both.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function ConfermaPrenotazione(ByVal clienteId As String, ByVal corsoId As String,
                                         ByVal orarioId As String, ByVal data As String,
                                         ByVal oraInizio As String, ByVal oraFine As String, ByVal codiceP As String,
                                         ByVal codiceS As String, ByVal codiceM As String)


        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Conferma_Prenotazione(clienteId, corsoId, orarioId, data, oraInizio, oraFine, codiceP, codiceS, codiceM)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' ElencoAttivita maps to clsWebClass.Elenco_Attivita. SeekStr is forwarded as given, and
    ''' whatever it selects is decided in clsWebClass.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function ElencoAttivita(ByVal op As String, ByVal clienteId As String, ByVal IDGruppo As String, ByVal SeekStr As String, ByVal IDCentro As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Elenco_Attivita(op, clienteId, IDGruppo, SeekStr, IDCentro)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays op, addettoId, DataAttivita and IDAgenda to clsWebClass.Elenco_Attivita_Addetto.
    ''' Ins_Canc_Appuntamento takes parameters with these same names.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Elenco_Attivita_Addetto(ByVal op As String, ByVal addettoId As String, ByVal DataAttivita As String, ByVal IDAgenda As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Elenco_Attivita_Addetto(op, addettoId, DataAttivita, IDAgenda)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Addetto and then DataRif to clsWebClass.Elenco_Attivita_Presenze.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Elenco_Attivita_Presenze(ByVal Addetto As String, ByVal DataRif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Elenco_Attivita_Presenze(Addetto, DataRif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Cliente, ID_Iscrizione and ID_Aggiunta to clsWebClass.Elenco_Attivita_Rec.
    ''' Ins_Canc_Recupero also accepts these two identifiers.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Elenco_Attivita_Rec(ByVal Cliente As String, ByVal ID_Iscrizione As String,
                                           ByVal ID_Aggiunta As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Elenco_Attivita_Rec(Cliente, ID_Iscrizione, ID_Aggiunta)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Relays op, Cliente and IDCentro to clsWebClass.Elenco_Gruppi_Web.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Elenco_Gruppi_Web(ByVal op As String, ByVal Cliente As String, ByVal IDCentro As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Elenco_Gruppi_Web(op, Cliente, IDCentro)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards DataRif to clsWebClass.FatturatoIncassato. Like the other DataRif-only reports, it
    ''' does no date handling here.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function FatturatoIncassato(ByVal DataRif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.FatturatoIncassato(DataRif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays op, Cliente, QRCode, CodiceUID and sValidita to clsWebClass.Generazione_QRCode.
    ''' Nothing is encoded or rendered in this class.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Generazione_QRCode(ByVal op As String, ByVal Cliente As String, ByVal QRCode As String, ByVal CodiceUID As String, ByVal sValidita As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Generazione_QRCode(op, Cliente, QRCode, CodiceUID, sValidita)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards op, Cliente and ID_Doc to clsWebClass.Gestione_Doc.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Gestione_Doc(ByVal op As String, ByVal Cliente As String, ByVal ID_Doc As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Gestione_Doc(op, Cliente, ID_Doc)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays six values, ending with Notes, to clsWebClass.Gestione_Livelli_Natatori. Notes is
    ''' free text in the query string, so the client must URL-encode it for characters such as &amp;
    ''' or # to arrive intact.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Gestione_Livelli_Natatori(ByVal op As String, ByVal Cliente As String, ByVal ID As String,
                                            ByVal Datarif As String, ByVal IDLivello As String, ByVal Notes As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Gestione_Livelli_Natatori(op, Cliente, ID, Datarif, IDLivello, Notes)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards op, Cliente, ID_Partner and ID_Offerta to clsWebClass.Gestione_Partner.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Gestione_Partner(ByVal op As String, ByVal Cliente As String, ByVal ID_Partner As String,
                                     ByVal ID_Offerta As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Gestione_Partner(op, Cliente, ID_Partner, ID_Offerta)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays op, Cliente, Cd_Q, ID_Domanda, Val_Risposta and Notes to
    ''' clsWebClass.Gestione_Questionari.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Gestione_Questionari(ByVal op As String, ByVal Cliente As String, ByVal Cd_Q As String,
                                            ByVal ID_Domanda As String, ByVal Val_Risposta As String, ByVal Notes As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Gestione_Questionari(op, Cliente, Cd_Q, ID_Domanda, Val_Risposta, Notes)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards op, Cliente and ID_Video to clsWebClass.Gestione_Video.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Gestione_Video(ByVal op As String, ByVal Cliente As String, ByVal ID_Video As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Gestione_Video(op, Cliente, ID_Video)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays fifteen strings, in declaration order, to clsWebClass.Gestisci_Utente_Web.
    ''' Gestisci_Utente below has the identical parameter list but calls a different clsWebClass
    ''' method, so the two operations are not interchangeable.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Gestisci_Utente_Web(ByVal op As String, ByVal Codice_Cliente As String, ByVal Cognome As String,
                                        ByVal Nome As String, ByVal Indirizzo As String, ByVal Citta As String,
                                        ByVal Provincia As String, ByVal Cap As String, ByVal EMail As String,
                                        ByVal Cellulare As String, ByVal Cliente_User As String, ByVal Cliente_Pwd As String,
                                        ByVal ID As String, ByVal Email_new As String, ByVal Pwd_new As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Gestisci_Utente_Web(op, Codice_Cliente, Cognome,
                                            Nome, Indirizzo, Citta,
                                            Provincia, Cap, EMail,
                                            Cellulare, Cliente_User, Cliente_Pwd,
                                            ID, Email_new, Pwd_new)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Forwards seven values, from op to IDAgenda, to clsWebClass.Ins_Canc_Appuntamento. oraInizio
    ''' and oraFine stay as text.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Ins_Canc_Appuntamento(ByVal op As String, ByVal addettoId As String, ByVal DataAttivita As String,
                                          ByVal oraInizio As String, ByVal oraFine As String, ByVal Descrizione As String,
                                          ByVal IDAgenda As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Ins_Canc_Appuntamento(op, addettoId, DataAttivita, oraInizio, oraFine, Descrizione, IDAgenda)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays nine values to clsWebClass.Ins_Canc_Recupero. ID_Iscrizione and ID_Aggiunta are the
    ''' identifiers also accepted by Elenco_Attivita_Rec, and Data1 and Data2 come last.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Ins_Canc_Recupero(ByVal op As String, ByVal Cliente As String,
                                      ByVal Attivita As String, ByVal Datarif As String, ByVal IDOrario As String,
                                      ByVal ID_Iscrizione As String,
                                      ByVal ID_Aggiunta As String, ByVal Data1 As String, ByVal Data2 As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Ins_Canc_Recupero(op, Cliente, Attivita, Datarif, IDOrario,
                                            ID_Iscrizione,
                                            ID_Aggiunta, Data1, Data2)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Forwards nine values to clsWebClass.Inserisci_Sospensione_Attiva. NDay is passed as text, so
    ''' any numeric check on it is left to clsWebClass.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Inserisci_Sospensione_Attiva(ByVal op As String, ByVal Cliente As String, ByVal DataRif As String, ByVal NDay As String,
                                                 ByVal DesSosp As String, ByVal Iscrizione As String, ByVal ID_Aggiunta As String, ByVal ID_Pacchetto As String,
                                                 ByVal ID As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Inserisci_Sospensione_Attiva(op, Cliente, DataRif, NDay, DesSosp, Iscrizione, ID_Aggiunta, ID_Pacchetto, ID)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards DataRif to clsWebClass.Integrazioni_Per_Periodo, in the same way
    ''' Abbonamenti_Per_Periodo does.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Integrazioni_Per_Periodo(ByVal DataRif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Integrazioni_Per_Periodo(DataRif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays op and Id to clsWebClass.Lettura_WebMobile. Carica_WebMobile takes a Clienteid here
    ''' instead of Id.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Lettura_WebMobile(ByVal op As String, ByVal Id As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Lettura_WebMobile(op, Id)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Cliente and ID to clsWebClass.Movimenti_MoneyCard.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Movimenti_MoneyCard(ByVal Cliente As String, ByVal ID As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Movimenti_MoneyCard(Cliente, ID)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' ParamAttivita maps to clsWebClass.Param_Attivita with the single attivitaId. SceltaAttivita
    ''' takes the same argument but calls Scelta_Attivita.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function ParamAttivita(ByVal attivitaId As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Param_Attivita(attivitaId)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays clienteId and data to clsWebClass.Piani_Lavoro_Cliente.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Piani_Lavoro_Cliente(ByVal clienteId As String, ByVal data As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Piani_Lavoro_Cliente(clienteId, data)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' PrenotazioniCliente maps to clsWebClass.Prenotazioni_Cliente for one clienteId.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function PrenotazioniCliente(ByVal clienteId As String)


        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Prenotazioni_Cliente(clienteId)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays ten values, ending with IDPresenza and Recupero, to
    ''' clsWebClass.Registra_Attivita_Presenze. Unlike Clienti_Attivita_Presenze, it takes Cliente
    ''' and IDPren rather than Addetto and IDOrario.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Registra_Attivita_Presenze(ByVal op As String, ByVal Cliente As String, ByVal DataRif As String,
                                           ByVal Attivita As String, ByVal TipoAttivita As String, ByVal IDPren As String,
                                           ByVal DaOre As String, ByVal APren As String, ByVal IDPresenza As String, ByVal Recupero As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Registra_Attivita_Presenze(op, Cliente, DataRif, Attivita, TipoAttivita, IDPren, DaOre, APren, IDPresenza, Recupero)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Forwards Cliente, Attivita, ID_Feed and FeedB to clsWebClass.Registra_Feedback.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Registra_Feedback(ByVal Cliente As String, ByVal Attivita As String,
                                      ByVal ID_Feed As String, ByVal FeedB As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Registra_Feedback(Cliente, Attivita, ID_Feed, FeedB)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards ID_Esercizio and Note_Esercizio to clsWebClass.Registra_Note_Esercizio.
    ''' Note_Esercizio is free text carried in the query string.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Registra_Note_Esercizio(ByVal ID_Esercizio As String, ByVal Note_Esercizio As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Registra_Note_Esercizio(ID_Esercizio, Note_Esercizio)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' RiepilogoPrenotazione maps to clsWebClass.Riepilogo_Prenotazione with the same nine
    ''' arguments as ConfermaPrenotazione, in the same order: codiceP before codiceS, and codiceM
    ''' last.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function RiepilogoPrenotazione(ByVal clienteId As String, ByVal corsoId As String,
                                       ByVal orarioId As String, ByVal data As String,
                                       ByVal oraInizio As String, ByVal oraFine As String, ByVal codiceP As String,
                                        ByVal codiceS As String, ByVal codiceM As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Riepilogo_Prenotazione(clienteId, corsoId, orarioId, data, oraInizio, oraFine, codiceP, codiceS, codiceM)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays cliente, tipos, tipoid and datarif to clsWebClass.Rinnovo_ScadenzeFisse.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Rinnovo_ScadenzeFisse(ByVal cliente As String, ByVal tipos As String, ByVal tipoid As String, ByVal datarif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Rinnovo_ScadenzeFisse(cliente, tipos, tipoid, datarif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' SceltaAttivita maps to clsWebClass.Scelta_Attivita with the single attivitaId.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function SceltaAttivita(ByVal attivitaId As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Scelta_Attivita(attivitaId)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function


    ''' <summary>
    ''' SchedaCliente maps to clsWebClass.Scheda_Cliente for one clienteId.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function SchedaCliente(ByVal clienteId As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Scheda_Cliente(clienteId)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function


    ''' <summary>
    ''' Forwards DataRif to clsWebClass.Visualizza_Accessi.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Visualizza_Accessi(ByVal DataRif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Visualizza_Accessi(DataRif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Forwards DataRif to clsWebClass.Visualizza_Azioni. Visualizza_Azioni_Addetto adds an Addetto
    ''' argument.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Visualizza_Azioni(ByVal DataRif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Visualizza_Azioni(DataRif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Relays Datarif and then Addetto to clsWebClass.Visualizza_Azioni_Addetto. The date comes
    ''' first, unlike Elenco_Attivita_Presenze, which puts Addetto first.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Visualizza_Azioni_Addetto(ByVal Datarif As String, ByVal Addetto As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Visualizza_Azioni_Addetto(Datarif, Addetto)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays Data1, Data2 and IDCentro to clsWebClass.Caricamento_Calendario_Live. The success
    ''' path returns inside the Try, and both exits return, so no Return follows the block.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Caricamento_Calendario_Live(ByVal Data1 As String, ByVal Data2 As String, ByVal IDCentro As String)
        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Caricamento_Calendario_Live(Data1, Data2, IDCentro)
            Return oReturnObject
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
    End Function

    ''' <summary>
    ''' Forwards op and IDCentro to clsWebClass.Caricamento_Calendario_Live_Filtri, returning from
    ''' inside the Try as Caricamento_Calendario_Live does.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Caricamento_Calendario_Live_Filtri(ByVal op As String, ByVal IDCentro As String)
        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Caricamento_Calendario_Live_Filtri(op, IDCentro)
            Return oReturnObject
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
    End Function

    ''' <summary>
    ''' Relays UserID, Pwd and Token_Sessione to clsWebClass.OnDemand_Login. OnDemand_Logout takes a
    ''' parameter of the same name, Token_Sessione.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function OnDemand_Login(ByVal UserID As String, ByVal Pwd As String, ByVal Token_Sessione As String)

        Try

            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.OnDemand_Login(UserID, Pwd, Token_Sessione)

        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards eleven values, from op to ScaloP, to clsWebClass.OnDemand_VideoSel in declaration
    ''' order.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function OnDemand_VideoSel(ByVal op As String, ByVal Cliente As String, ByVal Link_Folder As String, ByVal Link_Video As String, ByVal Titolo_Video As String,
                                      ByVal Addetto As String, ByVal Abbonamento As String, ByVal Iscrizione As String,
                                       ByVal IDIscrizione As String, ByVal ID_Pacchetto As String,
                                       ByVal ScaloP As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.OnDemand_VideoSel(op, Cliente, Link_Folder, Link_Video, Titolo_Video,
                                      Addetto, Abbonamento, Iscrizione,
                                       IDIscrizione, ID_Pacchetto,
                                       ScaloP)

        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays Cliente, IDRif and op to clsWebClass.OnDemand_Cronologia. Here op is the last
    ''' argument rather than the first.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function OnDemand_Cronologia(ByVal Cliente As String, ByVal IDRif As String, ByVal op As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.OnDemand_Cronologia(Cliente, IDRif, op)

        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Forwards Cliente and Token_Sessione to clsWebClass.OnDemand_Logout.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function OnDemand_Logout(ByVal Cliente As String, ByVal Token_Sessione As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.OnDemand_Logout(Cliente, Token_Sessione)

        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function


    ''' <summary>
    ''' Relays EMail and CodFisc to clsWebClass.Recupero_Credenziali and returns its text. No mail
    ''' is sent from this class for this operation.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Recupero_Credenziali(ByVal EMail As String, ByVal CodFisc As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Recupero_Credenziali(EMail, CodFisc)

        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' IdentificazioneCliente maps to clsWebClass.Identificazione_Cliente with userName and
    ''' password. Like the calendar-live operations, it returns from inside the Try.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function IdentificazioneCliente(ByVal userName As String, ByVal password As String)

        'restituisco un oggetto che contiene sia il cliente che la lista delle attività del cliente

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Identificazione_Cliente(userName, password)
            Return oReturnObject

        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
    End Function

    ''' <summary>
    ''' Forwards seventeen values, from ID through Tipo_Prov, to clsWebClass.Nuovo_Utente in
    ''' declaration order. All of them are strings, so reordering either side would compile and
    ''' silently misassign fields.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Nuovo_Utente(ByVal ID As String, ByVal Cognome As String,
                                     ByVal Nome As String, ByVal Indirizzo As String, ByVal EMail As String, ByVal Cellulare As String, ByVal CodFisc As String,
                                     ByVal Citta As String, ByVal Provincia As String, ByVal Cap As String, ByVal NoteD As String,
                                     ByVal Sesso As String, ByVal Data_Nascita As String, ByVal Luogo_Nascita As String, ByVal IDUtente As String, ByVal PwdUtente As String, ByVal Tipo_Prov As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Nuovo_Utente(ID, Cognome,
                                       Nome, Indirizzo, EMail, Cellulare, CodFisc,
                                       Citta, Provincia, Cap, NoteD,
                                      Sesso, Data_Nascita, Luogo_Nascita, IDUtente, PwdUtente, Tipo_Prov)


        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Asks clsWebClass.EMail_Conferma for an activation code and link, builds an HTML verification
    ''' mail around them, and sends it from the smtpUser account to EMail. Piattaforma appears in
    ''' the subject and body; for one specific value it also selects another template, whose link
    ''' comes from the htmlPageAttivazione setting. The reply is a RISPO element holding a MAIL
    ''' fragment, preceded by a fixed CONFERMA element only on the exception path and the
    ''' unrecognised-ESITO path.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function EMail_Conferma(ByVal EMail As String, ByVal URL_Attiva As String, ByVal Piattaforma As String)

        Dim StrRC As String = "<RISPO>"
        Dim StrRS As String = "</RISPO>"

        Dim RispDLL As String

        'Per evitare problemi con l'invio della e-mail, frazionare i comandi con le varie TRY ecc.
        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            ' URL_Attiva is only handed to clsWebClass. The link in the mail is read back from its
            ' reply (URLATTIVAZ), not taken from this parameter directly.
            RispDLL = oWeb.EMail_Conferma(EMail, URL_Attiva)

            Dim doc As XmlDocument = New XmlDocument()
            ' The reply must be well-formed XML with root CONFEMAIL; otherwise LoadXml throws and
            ' the outer catch answers with ESITO 0.
            doc.LoadXml(RispDLL)

            ' The sender is the configured SMTP account, not an address from the database reply. A
            ' missing smtpUser setting throws here and ends in the outer catch.
            Dim smailcentro As String = ConfigurationManager.AppSettings.Item("smtpUser").ToString
            ' ATTIVAZ, URLATTIVAZ, ESITO and ERRMSG must all exist. A missing node makes InnerText
            ' throw on Nothing, which routes to the outer catch.
            Dim sAttiva As String = doc.SelectSingleNode("CONFEMAIL/ATTIVAZ").InnerText
            Dim sURLAttiva As String = doc.SelectSingleNode("CONFEMAIL/URLATTIVAZ").InnerText
            Dim sEmail As String = EMail
            ' For example, Piattaforma "Web" gives the subject "Verifica Email - Web".
            Dim sOggetto As String = "Verifica Email - " & Piattaforma

            Dim sEsito As String = doc.SelectSingleNode("CONFEMAIL/ESITO").InnerText
            Dim sErrmsg As String = doc.SelectSingleNode("CONFEMAIL/ERRMSG").InnerText

            ' On ESITO 0 no mail is attempted, and ERRMSG from clsWebClass becomes ERRMSG_MAIL.
            ' Unlike the payment operations, the clsWebClass reply itself is not embedded.
            If sEsito = "0" Then
                VariabiliGlobali.Globals.ChkInvioMail = 0
                VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[" + sErrmsg + "]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
                Dim RispMail = StrRC + VariabiliGlobali.Globals.InvioMailMessage + StrRS
                oReturnObject = RispMail
                Return oReturnObject
            End If

            ' ESITO is matched as exact text. Any other value skips both blocks and reaches the
            ' NO-CODE reply after the Try.
            If sEsito = "1" Then

                ' Default template. Piattaforma is HTML-encoded before it goes into the heading.
                ' The button's href is the HTML-encoded URLATTIVAZ, then ?cod=, then the ATTIVAZ
                ' text appended without encoding: with URLATTIVAZ u and ATTIVAZ ABC, the link is
                ' u?cod=ABC.
                Dim sHTML As String

                'QUI CREO IL CORPO HTML DELLa mail e lo invio

                sHTML =
                "<!DOCTYPE html>" +
                     "<html>" +
                "<head>" +
                    "<meta content=" & Chr(34) & "text/html; charset=utf-8" & Chr(34) & " http-equiv=" & Chr(34) & "Content-Type" & Chr(34) & ">" +
                      "<title>Verifica Email</title>" +
                "</head>" +
                "<body>" +
                      "<table border=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " height=" & Chr(34) & "100%" & Chr(34) & " style=" & Chr(34) & "background-color: #f2f2f2" & Chr(34) & " width=" & Chr(34) & "100%" & Chr(34) & ">" +
                      "<tr>" +
                      "<td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "padding: 40px 20px" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & ">" +
                      "<table border=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " style=" & Chr(34) & "width: 600px" & Chr(34) & ">" +
                      "<tr>" +
                      "<td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "padding-bottom: 30px" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & ">" +
                      "<table border=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " style=" & Chr(34) & "background-color: #ffffff; border-collapse: separate!important; border-radius: 4px" & Chr(34) & " width=" & Chr(34) & "100%" & Chr(34) & ">" +
                      "<tr>" +
                      "<td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "padding-top: 40px; padding-right: 40px; padding-bottom: 0; padding-left: 40px" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & ">" +
                      "<table border=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "100%" & Chr(34) & "><tr><td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "text-align: center;" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & ">" +
                      Chr(34) & System.Net.WebUtility.HtmlEncode(Piattaforma) & Chr(34) +
                      "</td></tr><tr><td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "padding-bottom: 40px; color: #606060; font-family: Helvetica,Arial,sans-serif; font-size: 15px; line-height: 150%; text-align: center" & Chr(34) & " valign=" & Chr(34) & "middle" & Chr(34) & ">" +
                      "<h1 style=" & Chr(34) & "color: #202020!important; font-family: Helvetica,Arial,sans-serif; font-size: 26px; font-weight: bold; letter-spacing: -1px; line-height: 115%; margin: 0; padding: 0; text-align: center" & Chr(34) & ">" +
                      "Verifica la tua Email</h1></td></tr></table></td></tr><tr><td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "color: #606060; font-family: Helvetica,Arial,sans-serif; font-size: 15px; line-height: 150%; padding-top: 40px; padding-right: 40px; padding-bottom: 20px; padding-left: 40px; text-align: center" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & ">" +
                      "Per attivare il tuo nuovo account devi confermare il tuo indirizzo email cliccando sul bottone sottostante:" +
                      "</td></tr><tr><td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "padding-right: 40px; padding-bottom: 40px; padding-left: 40px" & Chr(34) & " valign=" & Chr(34) & "middle" & Chr(34) & ">" +
                      "<table border=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " style=" & Chr(34) & "background-color:#1D6DC1; border-collapse: separate!important; border-radius: 3px" & Chr(34) & ">" +
                      "<tr>" +
                      "<td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "color: #ffffff; font-family: Helvetica,Arial,sans-serif; font-size: 15px; font-weight: bold; line-height: 100%" & Chr(34) & " valign=" & Chr(34) & "middle" & Chr(34) & ">" +
                      "<a href=" & Chr(34) & System.Net.WebUtility.HtmlEncode(sURLAttiva) &
                        "?cod=" & sAttiva &
                      Chr(34) & " style=" & Chr(34) & "color:white; text-decoration: none; padding-top: 15px; padding-right: 20px; padding-bottom: 15px; padding-left: 20px; display: block;" & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">" +
                      "Verifica Email</a>" +
                      "</td>" +
                      "</tr>" +
                      "</table>" +
                      "</td></tr></table></td></tr></table></td></tr></table>" +
                "</body>" +
            "</html>"

                Dim sHTML_Mail As String
                ' For this one Piattaforma value, the template above is discarded and rebuilt. Its
                ' link comes from the htmlPageAttivazione setting instead of URLATTIVAZ and is
                ' shown twice, as a button and as plain text. Piattaforma is inserted unencoded
                ' here, which works because this branch only runs for that fixed value.
                If Piattaforma = "MYICLUB" Then
                    ' A missing htmlPageAttivazione setting makes ToString throw here. That ends
                    ' in the outer catch with ESITO 0, even though clsWebClass succeeded.
                    Dim urlAttiva = ConfigurationManager.AppSettings.Item("htmlPageAttivazione").ToString + "?cod=" & sAttiva

                    sHTML =
"<!DOCTYPE html>" +
"<html>" +
"<head>" +
    "<meta content=text/html; charset=utf-8 http-equiv=Content-Type>" +
    "<title>Verifica Email</title>" +
"</head>" +
"<body style=" & Chr(34) & "font - family:'Segoe UI', Tahoma, Geneva, Verdana, sans - serif; background - color:rgb(230, 230, 230)" & Chr(34) & ">" +
      "<h3 style=" & Chr(34) & "text - align:center; font - weight:normal; " & Chr(34) & ">" +
      Piattaforma +
      "</h3>" +
      "<h1 style=" & Chr(34) & "text - align:center; font - weight:bolder; " & Chr(34) & ">" +
      "Verifica la tua Email" +
      "</h1>" +
      "<h4 style=" & Chr(34) & "text - align:center; font - weight:normal;" & Chr(34) & ">" +
      "Per attivare il tuo nuovo account devi confermare il tuo indirizzo email cliccando sul bottone sottostante:" +
      "</h4>" +
      "<table align=" & Chr(34) & "center" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "100 %" & Chr(34) & ">" +
      "<tr><td align=" & Chr(34) & "center" & Chr(34) & " style=" & Chr(34) & "padding: 10px; " & Chr(34) & ">" +
     "<table border=" & Chr(34) & "0" & Chr(34) & " class=" & Chr(34) & "mobile - button" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & ">" +
                        "<tr><td align=" & Chr(34) & "center" & Chr(34) & " bgcolor=" & Chr(34) & "#000000" & Chr(34) & " style=" & Chr(34) & "background-color:#000000; " &
                                "margin:auto; max-width:600px;" +
                                "-webkit-border-radius:5px; " &
                                "-moz-border-radius:5px; " &
                                "border-radius:5px; " &
                                "padding:15px 20px; " & Chr(34) & "width=" & Chr(34) & "100%" & Chr(34) & ">" +
                        "<a href=" & Chr(34) & urlAttiva & Chr(34) & " target =" & Chr(34) & "_blank" & Chr(34) & " style=" & Chr(34) & "font-size:16px; font-family:Helvetica, Arial, sans-serif; color:#ffc001; font-weight:normal; text-align:center; background-color:#000000; text-decoration:none; border:none; -webkit-border-radius:5px; -moz-border-radius:5px; border-radius:5px; display:inline-block;" & Chr(34) & ">" +
                        "<span style=" & Chr(34) & "font-size:16px; font-family:Helvetica, Arial, sans-serif; color:#ffc001; font-weight:normal; line-height:1.5em; text-align:center;" & Chr(34) & ">Verifica Email</span>" +
                        "</a>" +
                        "</td></tr></table>" +
                        "</td></tr></table>" +
                   "<h4 style = " & Chr(34) & "text-align: left; font-weight:normal;" & Chr(34) & "> Se non funziona, copia e incolla il seguente link nel tuo browser:</h4>" +
                   "<a href=" & Chr(34) & urlAttiva & Chr(34) & " target =" & Chr(34) & "_blank" & Chr(34) & " style =" & Chr(34) & "color: #1746e0;" & Chr(34) & ">" & urlAttiva &
                      "</a>" +
                      "</body>" +
                      "</html>"
                End If
                ' sHTML_Mail takes whichever template was built last, so the platform check above
                ' must stay before this assignment.
                sHTML_Mail = sHTML

                Try
                    ' The flag starts at 1. SendMail_html lowers it on an SMTP failure, so its
                    ' value after the call decides the ESITO_MAIL reported below.
                    VariabiliGlobali.Globals.ChkInvioMail = 1
                    ' And evaluates all four tests, so IndexOf runs even when an address is empty.
                    ' Both addresses must be non-empty and contain '@'. If not, no mail is sent,
                    ' yet the flag stays 1 and ESITO_MAIL 1 is returned.
                    If Not smailcentro.ToString = "" And
                   smailcentro.ToString.IndexOf("@") >= 0 And
                   Not sEmail = "" And
                   sEmail.IndexOf("@") >= 0 Then
                        Call SendMail_html(smailcentro.ToString, sEmail, sOggetto, sHTML_Mail, "NoCode")
                    End If

                Catch exmail As Exception
                    ' Catches only what escapes SendMail_html, such as a bad smtpPort value. Here,
                    ' unlike the payment operations, the error text is not followed by the
                    ' clsWebClass reply.
                    VariabiliGlobali.Globals.ChkInvioMail = 0
                    VariabiliGlobali.Globals.InvioMailErr = exmail.Message
                End Try
                If VariabiliGlobali.Globals.ChkInvioMail = 1 Then
                    VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "1" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
                ElseIf VariabiliGlobali.Globals.ChkInvioMail = 0 Then
                    VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]>" + "</ERRMSG_MAIL></MAIL>"
                End If
                Dim RispMail = StrRC + VariabiliGlobali.Globals.InvioMailMessage + StrRS
                oReturnObject = RispMail
                Return oReturnObject

            End If
        Catch ex As Exception
            ' On any failure, a fixed CONFERMA element with ESITO 0 and EX-MESSAGE comes before
            ' the MAIL fragment, whose ERRMSG_MAIL carries the actual exception text.
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message
            Dim sMsg = "<CONFERMA><ESITO>0</ESITO><ERRMSG><![CDATA[EX-MESSAGE]]></ERRMSG></CONFERMA>"
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
            Dim RispMail = StrRC + sMsg + VariabiliGlobali.Globals.InvioMailMessage + StrRS
            oReturnObject = RispMail
            Return oReturnObject
        End Try
        ' Fallback for an ESITO other than "0" or "1": both the CONFERMA part and the MAIL part
        ' say NO-CODE.
        Dim strMess = "<CONFERMA><ESITO>0</ESITO><ERRMSG><![CDATA[NO-CODE]]></ERRMSG></CONFERMA>"
        VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[NO-CODE]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
        Dim RispMail_2 = StrRC + strMess + VariabiliGlobali.Globals.InvioMailMessage + StrRS
        oReturnObject = RispMail_2
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays Mese and Anno to clsWebClass.Calendario_Biglietti. Both stay text, so any month or
    ''' year validation happens there.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Calendario_Biglietti(ByVal Mese As String, ByVal Anno As String)
        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Calendario_Biglietti(Mese, Anno)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function

    ''' <summary>
    ''' Forwards Cliente and Datarif to clsWebClass.Elenco_Biglietti_Disp.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Elenco_Biglietti_Disp(ByVal Cliente As String, ByVal Datarif As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Elenco_Biglietti_Disp(Cliente, Datarif)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Relays six values, ending with Importo and Acquisti, to clsWebClass.Registra_Transazione.
    ''' Pagamento_Transazione and Annulla_Transazione take Cliente and Codice_Vendita in the same
    ''' first two positions.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Registra_Transazione(ByVal Cliente As String, ByVal Codice_Vendita As String, ByVal Datarif As String, ByVal Stato As String,
                                         ByVal Importo As String, ByVal Acquisti As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Registra_Transazione(Cliente, Codice_Vendita, Datarif, Stato, Importo, Acquisti)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Records a payment through clsWebClass.Pagamento_Transazione, then follows the same reply
    ''' parsing, mail loop and RISPO/PAGAMENTO/MAIL envelope as Carrello_Vendite_Regolarizza. ESITO
    ''' 0 returns without mail, ESITO 1 sends one HTML mail per BODY node, exceptions give
    ''' EX-MESSAGE, and any other ESITO gives NO-CODE.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Pagamento_Transazione(ByVal Cliente As String, ByVal Codice_Vendita As String, ByVal Codice_PayP As String,
                                          ByVal EMail_PayP As String, ByVal Importo_PayP As String, ByVal Data_PayP As String)

        Dim StrRC As String = "<RISPO>"
        Dim StrRS As String = "</RISPO>"

        Dim RispDLL As String = ""
        Dim strMess As String

        'Per evitare problemi con l'invio della e-mail, frazionare i comandi con le varie TRY ecc.
        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            ' The four *_PayP values are passed through as text after Cliente and Codice_Vendita.
            ' No amount or date conversion happens in this class.
            RispDLL = oWeb.Pagamento_Transazione(Cliente, Codice_Vendita, Codice_PayP, EMail_PayP, Importo_PayP, Data_PayP)

            Dim doc As XmlDocument = New XmlDocument()
            doc.LoadXml(RispDLL)

            Dim smailcentro As String = doc.SelectSingleNode("PAGAMENTO/EMAILCENTRO").InnerText
            Dim smailcliente As String = doc.SelectSingleNode("PAGAMENTO/EMAILCLIENTE").InnerText
            Dim sOggetto As String = doc.SelectSingleNode("PAGAMENTO/OGGETTO").InnerText
            Dim sEsito As String = doc.SelectSingleNode("PAGAMENTO/ESITO").InnerText
            Dim sErrmsg As String = doc.SelectSingleNode("PAGAMENTO/ERRMSG").InnerText


            'ellenco dei bodyhtml... certamente più di 1.
            If sEsito = "0" Then
                VariabiliGlobali.Globals.ChkInvioMail = 0
                VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[INVIO MAIL NON ESEGUITO]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
                oReturnObject = StrRC + RispDLL + VariabiliGlobali.Globals.InvioMailMessage + StrRS
                Return oReturnObject
            End If

            If sEsito = "1" Then

                Dim Elenco_E_Mail As String = "PAGAMENTO/BODYHTML/BODY"
                Dim ElencoHTML As XmlNodeList = doc.SelectNodes(Elenco_E_Mail)
                ' Verifico la lista dei valori trovati corrispondenti al filtro
                For Each XN As XmlNode In ElencoHTML
                    Dim HTML_E_Mail As String = XN.InnerText
                    Try
                        VariabiliGlobali.Globals.ChkInvioMail = 1
                        If Not smailcentro = "" AndAlso smailcentro.IndexOf("@") >= 0 AndAlso
                                Not smailcliente = "" AndAlso smailcliente.IndexOf("@") >= 0 Then
                            Call SendMail_html(smailcentro, smailcliente, sOggetto, HTML_E_Mail, "NoCode")
                        End If

                    Catch exmail As Exception
                        VariabiliGlobali.Globals.ChkInvioMail = 0
                        ' The raw payment reply is appended so the transaction data shows up next
                        ' to the mail error in ERRMSG_MAIL.
                        VariabiliGlobali.Globals.InvioMailErr = exmail.Message + "  -->Resp DLL: " + RispDLL
                    End Try
                    If VariabiliGlobali.Globals.ChkInvioMail = 1 Then
                        VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "1" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
                    ElseIf VariabiliGlobali.Globals.ChkInvioMail = 0 Then
                        VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]>" + "</ERRMSG_MAIL></MAIL>"
                    End If
                    ' Overwritten on every pass, so with several BODY nodes the returned MAIL part
                    ' describes only the final send.
                    oReturnObject = StrRC + RispDLL + VariabiliGlobali.Globals.InvioMailMessage + StrRS
                Next
                Return oReturnObject

            End If


        Catch ex As Exception
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message + "  -->Resp DLL: " + RispDLL
            strMess = "<PAGAMENTO><ESITO>0</ESITO><ERRMSG><![CDATA[EX-MESSAGE]]></ERRMSG></PAGAMENTO>"
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
            oReturnObject = StrRC + strMess + VariabiliGlobali.Globals.InvioMailMessage + StrRS
            Return oReturnObject
        End Try
        strMess = "<PAGAMENTO><ESITO>0</ESITO><ERRMSG><![CDATA[NO-CODE]]></ERRMSG></PAGAMENTO>"
        VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO_MAIL>" + "0" + "</ESITO_MAIL>" + "<ERRMSG_MAIL>" + "<![CDATA[NO-CODE]]>" + "</ERRMSG_MAIL>" + "</MAIL>"
        oReturnObject = StrRC + strMess + VariabiliGlobali.Globals.InvioMailMessage + StrRS
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Takes the same fifteen parameters as Gestisci_Utente_Web and relays them in the same order,
    ''' but to clsWebClass.Gestisci_Utente.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function Gestisci_Utente(ByVal op As String, ByVal Codice_Cliente As String, ByVal Cognome As String,
                                        ByVal Nome As String, ByVal Indirizzo As String, ByVal Citta As String,
                                        ByVal Provincia As String, ByVal Cap As String, ByVal EMail As String,
                                        ByVal Cellulare As String, ByVal Cliente_User As String, ByVal Cliente_Pwd As String,
                                        ByVal ID As String, ByVal Email_new As String, ByVal Pwd_new As String)

        Try
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            Dim oWeb As New clsWebClass With {.strConnection = strConnection}
            oReturnObject = oWeb.Gestisci_Utente(op, Codice_Cliente, Cognome,
                                            Nome, Indirizzo, Citta,
                                            Provincia, Cap, EMail,
                                            Cellulare, Cliente_User, Cliente_Pwd,
                                            ID, Email_new, Pwd_new)
        Catch ex As Exception
            oReturnObject = ex.Message
            Return oReturnObject
        End Try
        Return oReturnObject

    End Function


    ''' <summary>
    ''' Sends plain-text mails about a booking or, when Is_Acquisto is True, about a purchase
    ''' commitment. flagEmail picks the recipients: "3" sends to the customer plus a copy to the
    ''' centre, "2" only to the customer, "1" only to the centre, and any other value sends nothing.
    ''' Every mail is sent from emailCentro. The reply is a MAIL element with ESITO and ERRMSG, tag
    ''' names that differ from the ESITO_MAIL/ERRMSG_MAIL used inside RISPO replies.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function InvioMailConferma(ByVal emailCentro As String, ByVal emailCliente As String,
                                      ByVal orario As String, ByVal data As String, ByVal istruttore As String,
                                      ByVal corso As String, ByVal sala As String, ByVal lezioneId As String,
                                      ByVal clienteId As String, ByVal nomeCliente As String, ByVal flagEmail As String, ByVal Is_Acquisto As Boolean,
                                      ByVal desc_Acquisto As String)

        Try

            ' The flag starts at 1 and can only be lowered, by SendMail or by the catch below;
            ' nothing raises it again. So when two mails go out and the first fails, the reply
            ' reports ESITO 0 even if the second succeeds.
            VariabiliGlobali.Globals.ChkInvioMail = 1

            Dim mailOggetto As String
            Dim mailTesto As String

            Dim StrMess As String
            ' Closing notice, preceded by two line feeds. It is appended only to the customer's
            ' purchase-commitment mail; booking mails and the centre's copies leave it out.
            StrMess = vbLf + vbLf
            StrMess = StrMess + "ATTENZIONE: PER I TERMINI DI PAGAMENTO E CANCELLAZIONE, CONSULTARE L’AREA - CONDIZIONI GENERALI - , ALL’INTERNO DELL’APP. "


            ' Is_Acquisto is bound from the query string as a Boolean, so the request value must
            ' parse as one before this method runs.
            If Is_Acquisto = False Then

                If flagEmail = "3" Then

                    'E-mail al cliente
                    mailOggetto = "Prenotazione Lezione"
                    ' Lines are separated by vbLf alone. The customer text has no Nominativo line.
                    mailTesto = "E' stata prenotata la seguente lezione:" + vbLf + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                        Not emailCliente = "" AndAlso emailCliente.IndexOf("@") >= 0 Then
                        Call SendMail(emailCentro, emailCliente, mailOggetto, mailTesto, clienteId)
                    End If

                    'E-mail al centro
                    mailTesto = "E' stata prenotata la seguente lezione:" + vbLf + vbLf
                    ' Centre copy. mailOggetto is reused, and the text is rebuilt from scratch
                    ' with clienteId and nomeCliente joined by " -- ", for example "Nominativo:
                    ' 123 -- name".
                    mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    ' Only the centre address is checked, because it is both sender and recipient
                    ' of this copy.
                    If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 Then
                        Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                    End If
                End If


                ' "2" is the customer-only branch, with the same text and address checks as the
                ' customer mail of "3".
                If flagEmail = "2" Then

                    'E-mail al cliente
                    mailOggetto = "Prenotazione Lezione"
                    mailTesto = "E' stata prenotata la seguente lezione:" + vbLf + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                       Not emailCliente = "" AndAlso emailCliente.IndexOf("@") >= 0 Then
                        Call SendMail(emailCentro, emailCliente, mailOggetto, mailTesto, clienteId)
                    End If
                End If

                ' "1" is the centre-only branch, with the same text as the centre copy of "3".
                If flagEmail = "1" Then
                    'E-mail al centro
                    mailOggetto = "Prenotazione Lezione"
                    mailTesto = "E' stata prenotata la seguente lezione:" + vbLf + vbLf
                    mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 Then
                        Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                    End If
                End If
            Else
                If Is_Acquisto = True Then

                    If flagEmail = "3" Then

                        'E-mail al cliente
                        mailOggetto = "CONFERMA IMPEGNO ALL’ACQUISTO"
                        ' Purchase texts carry only Data and Descrizione; orario, istruttore,
                        ' corso and sala are ignored on this path.
                        mailTesto = "E stato registrato il seguente impegno all’acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf + vbLf
                        ' The notice goes only into the customer mail; the centre copy built next
                        ' does not include it.
                        mailTesto = mailTesto + StrMess
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                            Not emailCliente = "" AndAlso emailCliente.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCliente, mailOggetto, mailTesto, clienteId)
                        End If

                        'E-mail al centro
                        mailTesto = "E stato registrato il seguente impegno all’acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                        End If

                    End If

                    If flagEmail = "2" Then

                        'E-mail al cliente
                        mailOggetto = "CONFERMA IMPEGNO ALL’ACQUISTO"
                        mailTesto = "E stato registrato il seguente impegno all’acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf + vbLf
                        mailTesto = mailTesto + StrMess
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                        Not emailCliente = "" AndAlso emailCliente.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCliente, mailOggetto, mailTesto, clienteId)
                        End If
                    End If

                    If flagEmail = "1" Then
                        'E-mail al centro
                        mailOggetto = "CONFERMA IMPEGNO ALL’ACQUISTO"
                        mailTesto = "E stato registrato il seguente impegno all’acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Catches exceptions raised outside SendMail's own handler, for example a missing SMTP
            ' setting or an invalid smtpPort value, both read before SendMail's Try.
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message
        End Try
        ' Turns the flag into the reply: 1 gives an empty ERRMSG, and 0 gives the last recorded
        ' InvioMailErr. When nothing was sent because of the address checks or an unmatched
        ' flagEmail, the flag is still 1 and ESITO 1 is returned.
        If VariabiliGlobali.Globals.ChkInvioMail = 1 Then
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO>" + "1" + "</ESITO>" + "<ERRMSG><![CDATA[" + "]]></ERRMSG>" + "</MAIL>"
        ElseIf VariabiliGlobali.Globals.ChkInvioMail = 0 Then
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO>" + "0" + "</ESITO>" + "<ERRMSG><![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]></ERRMSG>" + "</MAIL>"
        End If
        oReturnObject = VariabiliGlobali.Globals.InvioMailMessage
        Return oReturnObject
    End Function

    ''' <summary>
    ''' Sends plain-text mails after a booking or purchase-commitment cancellation, chosen by
    ''' flagEmail and Is_Canc_Acquisto. For bookings, "3" notifies the centre and tells emailLista
    ''' that a waiting-list booking became effective, "2" sends only that waiting-list mail, and "1"
    ''' only the centre notice. For purchases, emailCliente and the centre follow the same 3/2/1
    ''' pattern as InvioMailConferma. The reply and flag rules match InvioMailConferma.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function InvioMailCancellazione(ByVal emailCentro As String, ByVal emailCliente As String, ByVal emailLista As String,
                                           ByVal orario As String, ByVal data As String, ByVal istruttore As String,
                                           ByVal corso As String, ByVal sala As String, ByVal lezioneId As String,
                                           ByVal clienteId As String, ByVal nomeCliente As String,
                                           ByVal flagEmail As String, ByVal clienteIdLISTA As String, ByVal nomeClienteLista As String, ByVal Is_Canc_Acquisto As Boolean,
                                            ByVal desc_Acquisto As String)
        Try

            VariabiliGlobali.Globals.ChkInvioMail = 1
            Dim mailOggetto As String
            Dim mailTesto As String

            If Is_Canc_Acquisto = False Then

                If flagEmail = "3" Then
                    'E-mail al centro
                    mailOggetto = "Cancellazione Prenotazione"
                    mailTesto = "E' stata cancellata la seguente prenotazione:" + vbLf + vbLf
                    mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    ' A blank or missing clienteIdLISTA (Nothing compares equal to "" in Visual
                    ' Basic) leaves out the waiting-list line. Otherwise the line reads, for
                    ' example, "Entra dalla lista d’attesa: 456 -- name".
                    If Not clienteIdLISTA = "" Then
                        mailTesto = mailTesto + vbLf
                        mailTesto = mailTesto + "Entra dalla lista d’attesa: " + clienteIdLISTA + " -- " + nomeClienteLista + vbLf
                    End If

                    ' This centre mail only checks that emailCentro is non-empty, not that it
                    ' contains '@'; every other send in this class also requires the '@'.
                    If Not emailCentro = "" Then
                        Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                    End If

                    'E-mail al cliente dei lista d'attesa la promozione
                    mailOggetto = "Prenotazione Effettiva"
                    mailTesto = "La tua prenotazione in lista d'attesa è diventata effettiva." + vbLf + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    ' The waiting-list mail depends only on the two addresses, not on whether
                    ' clienteIdLISTA was filled in above. It passes the cancelling customer's
                    ' clienteId, so Invia_EMail records it under that code.
                    If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                        Not emailLista = "" AndAlso emailLista.IndexOf("@") >= 0 Then
                        Call SendMail(emailCentro, emailLista, mailOggetto, mailTesto, clienteId)
                    End If

                End If

                If flagEmail = "2" Then

                    ' "2" sends only the waiting-list promotion mail, with the same text and
                    ' checks as in "3".
                    mailOggetto = "Prenotazione Effettiva"
                    mailTesto = "La tua prenotazione in lista d'attesa è diventata effettiva." + vbLf + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                        Not emailLista = "" AndAlso emailLista.IndexOf("@") >= 0 Then
                        Call SendMail(emailCentro, emailLista, mailOggetto, mailTesto, clienteId)
                    End If
                End If

                ' "1" sends the centre notice only, without the waiting-list line even when
                ' clienteIdLISTA is set.
                If flagEmail = "1" Then

                    'E-mail al centro
                    mailOggetto = "Cancellazione Prenotazione"
                    mailTesto = "E' stata cancellata la seguente prenotazione:" + vbLf + vbLf
                    mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                    mailTesto = mailTesto + "Attività: " + corso + vbLf
                    mailTesto = mailTesto + "Data: " + data + vbLf
                    mailTesto = mailTesto + "Orario: " + orario + vbLf
                    mailTesto = mailTesto + "Addetto: " + istruttore + vbLf
                    mailTesto = mailTesto + "Area: " + sala + vbLf
                    If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 Then
                        Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                    End If
                End If

            Else
                If Is_Canc_Acquisto = True Then

                    If flagEmail = "3" Then
                        ' Purchase cancellation texts list only Data and Descrizione and, unlike
                        ' InvioMailConferma, append no closing notice.
                        mailOggetto = "CONFERMA CANCELLAZIONE IMPEGNO ALL’ACQUISTO"
                        mailTesto = "E' stato cancellato il seguente impegno all'acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf + vbLf
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                        Not emailCliente = "" AndAlso emailCliente.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCliente, mailOggetto, mailTesto, clienteId)
                        End If

                        ' Centre copy. It reuses mailOggetto and adds the Nominativo line with
                        ' clienteId and nomeCliente.
                        mailTesto = "E' stato cancellato il seguente impegno all'acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                        End If
                    End If

                    If flagEmail = "2" Then

                        mailOggetto = "CONFERMA CANCELLAZIONE IMPEGNO ALL’ACQUISTO"
                        mailTesto = "E' stato cancellato il seguente impegno all'acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf + vbLf
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 AndAlso
                        Not emailCliente = "" AndAlso emailCliente.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCliente, mailOggetto, mailTesto, clienteId)
                        End If
                    End If

                    If flagEmail = "1" Then

                        'E-mail al centro
                        mailOggetto = "CONFERMA CANCELLAZIONE IMPEGNO ALL’ACQUISTO"
                        mailTesto = "E' stato cancellato il seguente impegno all'acquisto:" + vbLf + vbLf
                        mailTesto = mailTesto + "Nominativo: " + clienteId + " -- " + nomeCliente + vbLf
                        mailTesto = mailTesto + "Data: " + data + vbLf
                        mailTesto = mailTesto + "Descrizione: " + desc_Acquisto + vbLf
                        If Not emailCentro = "" AndAlso emailCentro.IndexOf("@") >= 0 Then
                            Call SendMail(emailCentro, emailCentro, mailOggetto, mailTesto, clienteId)
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message
        End Try
        If VariabiliGlobali.Globals.ChkInvioMail = 1 Then
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO>" + "1" + "</ESITO>" + "<ERRMSG><![CDATA[" + "]]></ERRMSG>" + "</MAIL>"
        ElseIf VariabiliGlobali.Globals.ChkInvioMail = 0 Then
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO>" + "0" + "</ESITO>" + "<ERRMSG><![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]></ERRMSG>" + "</MAIL>"
        End If
        oReturnObject = VariabiliGlobali.Globals.InvioMailMessage
        Return oReturnObject
    End Function

    ''' <summary>
    ''' General relay: sends one plain-text mail with the caller's sender, recipient, subject and
    ''' body through SendMail, then returns MAIL/ESITO/ERRMSG. If an address fails the check,
    ''' nothing is sent but ESITO 1 is still returned.
    ''' </summary>
    <OperationContract, Web.WebGet(ResponseFormat:=ServiceModel.Web.WebMessageFormat.Json)>
    Public Function InvioMail(ByVal mittente As String, ByVal destinatario As String, ByVal oggetto As String, ByVal corpo As String)

        Try

            VariabiliGlobali.Globals.ChkInvioMail = 1

            'invio e-mail al cliente
            If Not mittente = "" AndAlso mittente.IndexOf("@") >= 0 AndAlso
               Not destinatario = "" AndAlso destinatario.IndexOf("@") >= 0 Then
                ' The fixed text NoCode is what Invia_EMail receives as the customer code for this
                ' mail.
                Call SendMail(mittente, destinatario, oggetto, corpo, "NoCode")
            End If

        Catch ex As Exception
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message
        End Try
        If VariabiliGlobali.Globals.ChkInvioMail = 1 Then
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO>" + "1" + "</ESITO>" + "<ERRMSG><![CDATA[" + "]]></ERRMSG>" + "</MAIL>"
        ElseIf VariabiliGlobali.Globals.ChkInvioMail = 0 Then
            VariabiliGlobali.Globals.InvioMailMessage = "<MAIL>" + "<ESITO>" + "0" + "</ESITO>" + "<ERRMSG><![CDATA[" + VariabiliGlobali.Globals.InvioMailErr + "]]></ERRMSG>" + "</MAIL>"
        End If
        oReturnObject = VariabiliGlobali.Globals.InvioMailMessage
        Return oReturnObject
    End Function

    'NUOVA MODALITà ESEGUITA
    Private Shared Sub SendMail(ByVal mailFrom As String, ByVal mailTo As String, ByVal mailSubject As String, ByVal msgBody As String, ByVal Cod_Cliente As String)

        'per l’invio della prenotazione gestire e inviare la mail tramite questo servizio evittando di utilizzare il “ Task”.
        Dim getUrl As String = ConfigurationManager.AppSettings.Item("smtpHost").ToString
        ' SendMail reads the SMTP host, account, password, port and SSL switch from appSettings on
        ' every call. These reads and the port conversion come before the Try, so a missing key or
        ' a bad port throws to the caller instead of being recorded in InvioMailErr.
        Dim getUser As String = ConfigurationManager.AppSettings.Item("smtpUser").ToString
        Dim getPwd As String = ConfigurationManager.AppSettings.Item("smtpPassword").ToString
        ' The port text is converted with Convert.ToInt16 just below, so it must be a number from
        ' -32768 to 32767. "587" gives 587, while "abc" or "70000" throws.
        Dim getPort As String = ConfigurationManager.AppSettings.Item("smtpPort").ToString
        Dim getenableSsl As String = ConfigurationManager.AppSettings.Item("smtpEnableSsl").ToString
        'check della porte.
        Dim intPort As Integer = Convert.ToInt16(getPort)
        ' Declared outside the Try so the cleanup after the Try can still reach it.
        Dim client As SmtpClient = Nothing

        Try

            ' Builds the message: the subject as given and the body as plain text through
            ' BodyBuilder.TextBody.
            Dim message As MimeMessage = New MimeMessage()
            message.Subject = mailSubject

            Dim BodyBuild As New BodyBuilder
            BodyBuild.TextBody = msgBody
            message.Body = BodyBuild.ToMessageBody
            ' Each MailboxAddress uses the address as its display name too, so recipients see the
            ' raw address as the sender name.
            message.From.Add(New MailboxAddress(mailFrom, mailFrom))
            message.To.Add(New MailboxAddress(mailTo, mailTo))

            client = New SmtpClient()
            ' Starts with Default; TLS 1.1 and 1.2 are added only on the SSL branch below.
            client.SslProtocols = System.Security.Authentication.SslProtocols.Default
            ' MailKit's Timeout is in milliseconds, so 15000 gives each network operation 15
            ' seconds before it throws into the catch.
            client.Timeout = 15000

            ' Asks for full-message delivery status notifications. MailKit adds the DSN request
            ' only when the server advertises DSN support.
            client.DeliveryStatusNotificationType = MailKit.Net.Smtp.DeliveryStatusNotificationType.Full

            ' The SSL options apply only when the port is 465, 587, 995 or 993 and smtpEnableSsl
            ' is the text "true". For example, 587 with "true" connects with Auto, while port 25
            ' connects with None.
            If (intPort = 465 Or intPort = 587 Or intPort = 995 Or intPort = 993) And getenableSsl = "true" Then
                client.CheckCertificateRevocation = True
                client.SslProtocols = System.Security.Authentication.SslProtocols.Default Or
                                         System.Security.Authentication.SslProtocols.Tls11 Or
                                         System.Security.Authentication.SslProtocols.Tls12
                ' Auto lets MailKit choose: implicit SSL on port 465, otherwise STARTTLS if the
                ' server offers it. Certificate revocation checking is turned on only on this
                ' branch.
                client.Connect(getUrl, intPort, MailKit.Security.SecureSocketOptions.Auto)
            Else
                ' None keeps the session unencrypted even if the server offers STARTTLS.
                client.Connect(getUrl, intPort, MailKit.Security.SecureSocketOptions.None)
            End If

            ' Authentication runs on both branches, so the smtpUser and smtpPassword settings must
            ' be accepted by the server.
            client.Authenticate(getUser, getPwd)
            client.Send(message)

            ' Waits one second after sending before disconnecting, so each mail adds at least a
            ' second to the request; operations that send several mails pay it for each one.
            Threading.Thread.Sleep(1000)

            client.Disconnect(True)

            ' client is set to Nothing after a clean disconnect, so the Dispose call after the Try
            ' only runs when an exception left the client assigned. The Invia_EMail call that
            ' follows is skipped whenever sending throws.
            message = Nothing
            BodyBuild = Nothing
            client = Nothing

            'dopo che ho inviato la mail, invio quella sul database.
            Invia_EMail(Cod_Cliente, mailSubject, msgBody)

        Catch ex As Exception
            ' Failures are recorded in the flag and the error text and are not rethrown. Callers
            ' learn of them only through ChkInvioMail and InvioMailErr.
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message
        End Try
        If client IsNot Nothing Then client.Dispose()
    End Sub

    ''' <summary>
    ''' HTML twin of SendMail. Configuration, connection, authentication, delay, logging and error
    ''' recording are the same; the only difference is that msgBody goes into BodyBuilder.HtmlBody.
    ''' </summary>
    Private Shared Sub SendMail_html(ByVal mailFrom As String, ByVal mailTo As String, ByVal mailSubject As String, ByVal msgBody As String, ByVal Cod_Cliente As String)

        'per l’invio della prenotazione gestire e inviare la mail tramite questo servizio evittando di utilizzare il “ Task”.
        Dim getUrl As String = ConfigurationManager.AppSettings.Item("smtpHost").ToString
        Dim getUser As String = ConfigurationManager.AppSettings.Item("smtpUser").ToString
        Dim getPwd As String = ConfigurationManager.AppSettings.Item("smtpPassword").ToString
        Dim getPort As String = ConfigurationManager.AppSettings.Item("smtpPort").ToString
        Dim getenableSsl As String = ConfigurationManager.AppSettings.Item("smtpEnableSsl").ToString
        'check della porte.
        Dim intPort As Integer = Convert.ToInt16(getPort)
        Dim client As SmtpClient = Nothing

        Try

            Dim message As MimeMessage = New MimeMessage()
            message.Subject = mailSubject

            Dim BodyBuild As New BodyBuilder
            ' Only HtmlBody is set, so the message carries an HTML part and no plain-text
            ' alternative.
            BodyBuild.HtmlBody = msgBody
            message.Body = BodyBuild.ToMessageBody
            message.From.Add(New MailboxAddress(mailFrom, mailFrom))
            message.To.Add(New MailboxAddress(mailTo, mailTo))

            client = New SmtpClient()
            client.SslProtocols = System.Security.Authentication.SslProtocols.Default
            client.Timeout = 15000

            client.DeliveryStatusNotificationType = MailKit.Net.Smtp.DeliveryStatusNotificationType.Full

            ' Same port and SSL rule as SendMail: one of 465, 587, 995 or 993 together with "true"
            ' selects Auto; anything else selects None.
            If (intPort = 465 Or intPort = 587 Or intPort = 995 Or intPort = 993) And getenableSsl = "true" Then
                client.CheckCertificateRevocation = True
                client.SslProtocols = System.Security.Authentication.SslProtocols.Default Or
                                         System.Security.Authentication.SslProtocols.Tls11 Or
                                         System.Security.Authentication.SslProtocols.Tls12
                client.Connect(getUrl, intPort, MailKit.Security.SecureSocketOptions.Auto)
            Else
                client.Connect(getUrl, intPort, MailKit.Security.SecureSocketOptions.None)
            End If

            client.Authenticate(getUser, getPwd)
            client.Send(message)

            Threading.Thread.Sleep(1000)

            client.Disconnect(True)

            message = Nothing
            BodyBuild = Nothing
            client = Nothing

            'dopo che ho inviato la mail, invio quella sul database.
            Invia_EMail(Cod_Cliente, mailSubject, msgBody)

        Catch ex As Exception
            VariabiliGlobali.Globals.ChkInvioMail = 0
            VariabiliGlobali.Globals.InvioMailErr = ex.Message
        End Try
        If client IsNot Nothing Then client.Dispose()
    End Sub

    ''' <summary>
    ''' Hands the customer code, subject and body of a mail that was just sent to
    ''' clsWebClass.Invia_EMail, using a clsWebClass instance of its own. Any exception here,
    ''' including a missing connection string, is swallowed, so this step neither changes
    ''' ChkInvioMail nor affects the reply.
    ''' </summary>
    Private Shared Sub Invia_EMail(ByVal Cliente As String, ByVal OggettoM As String, ByVal TestoM As String)

        '----------------------------------------------------------------------------
        'INVIO DELLA E-MAIL AL CENTRO
        '----------------------------------------------------------------------------
        Try

            Dim oWeb As clsWebClass
            Dim RispDLL2 As String

            'invio dell'email alla scheda
            Dim strConnection As String = ConfigurationManager.ConnectionStrings("dbAldelixConnection").ConnectionString
            oWeb = New clsWebClass With {.strConnection = strConnection}
            RispDLL2 = oWeb.Invia_EMail(Cliente, OggettoM, TestoM)

        Catch ex As Exception

        End Try

    End Sub

End Class
