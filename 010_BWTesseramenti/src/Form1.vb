' Runs as a command-line batch job that registers one client's sports membership with an external
' registration service and stores the card number it returns. Form1_Load reads server, database,
' record ID and entity type from the command line and opens dbConnection with Windows
' authentication. It calls Gestione_Tesseramenti only when the record ID argument is 1.
' Gestione_Tesseramenti loads the membership row, the entity settings and the personal data, then
' either sends one GET with query-string parameters or logs in and posts JSON, in both cases
' through SendRequest. Results go to a log file beside the executable, and the process exit code
' is 0 or -1.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Data.Odbc
Imports System.Net
Imports System.Text
Imports System.Web

''' <summary>
''' The form does all its work inside its Load handler and then closes itself, so it acts as a
''' short-lived window for a single job.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' VB names ignore case, so Form1_Load declares a local ConnString and Gestione_Tesseramenti
    ''' declares a local token; inside those methods the locals hide these fields.
    ''' </summary>
    Dim ConnString As String
    Dim Token As String
    Dim BaseUrl As String
    Private strSQL As String

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Index 0 of the command-line array is the executable path, so the loop below starts at 1.
        Dim sp_Args() As String = Environment.GetCommandLineArgs()
        Dim DB_Adapter As New SqlDataAdapter()

        sp_Args = Environment.GetCommandLineArgs()
        Dim Server As String
        Dim DataBase As String
        Dim IDRifScadenza As Long
        Dim res As Integer
        Dim Op As Integer
        Dim Tipo_Ente As Integer
        Dim ConnString As String

        ' The arguments are positional: 1 is the server, 2 the database, 3 IDRifScadenza and 4
        ' Tipo_Ente. Arguments past the fourth are ignored, and missing ones leave the variable at
        ' its default (Nothing or 0).
        For i As Integer = 1 To UBound(sp_Args)
            Select Case i
                Case 1
                    Server = CType(sp_Args(i), String)
                Case 2
                    DataBase = CType(sp_Args(i), String)
                Case 3
                    IDRifScadenza = CType(sp_Args(i), Long)
                Case 4
                    Tipo_Ente = CType(sp_Args(i), Integer)
            End Select
        Next

        ' The log file path is built from the startup folder, so every run appends to the same
        ' file beside the executable.
        LogFile = "BWTesseramenti.log"
        LogFile = Application.StartupPath + "\" + LogFile
        ' This check runs before the Try block, so it ends the process with exit code -1 without
        ' touching the database.
        If Nullo_Vuoto(Server) Or Nullo_Vuoto(DataBase) Or Nullo_Vuoto(IDRifScadenza) Then
            WriteToFile(Now.ToString + " - Impossibile avviare ALDELIX Tesseramenti" + vbCrLf, LogFile)
            Environment.ExitCode = -1
            Me.Close()
            Exit Sub
        End If

        ' Integrated Security=SSPI connects as the Windows account running the process.
        ' MultipleActiveResultSets lets several readers and commands share the one dbConnection.
        ConnString = "Server=" + Server + ";DataBase=" + DataBase + ";Integrated Security=SSPI;MultipleActiveResultSets=True"

        Try
            ' The form is shown and DoEvents pumps pending messages so the window paints before
            ' the long, blocking work runs on the UI thread.
            Me.Visible = True
            Application.DoEvents()
            WriteToFile(Now.ToString + " - Avviato ALDELIX Tesseramenti " + vbCrLf, LogFile)

            dbConnection.ConnectionString = ConnString
            dbConnection.Open()

            ' Only the first character of Version is kept. For example, "8.2.1" becomes "8", and
            ' an empty value falls back to "7".
            Versione_Aldelix = DLookupQ("Version", "ImpostazioniBW", Nothing, Nothing)
            If Not Nullo_Vuoto(Versione_Aldelix) Then
                Versione_Aldelix = Strings.Left(Versione_Aldelix, 1)
            Else
                Versione_Aldelix = "7"
            End If

            ' When IDRifScadenza is not 1, no registration is attempted, res stays 0, and
            ' completion is logged.
            If IDRifScadenza = 1 Then
                res = Gestione_Tesseramenti(IDRifScadenza, Op, Tipo_Ente)
            End If

            If res = 0 Then
                WriteToFile("Elaborazione completata." + vbCrLf, LogFile)
            ElseIf res = -1 Then
                WriteToFile("Elaborazione non riuscita." + vbCrLf, LogFile)
            End If

            ' The UI thread is blocked for three seconds, so the form stays on screen that long
            ' before closing.
            Threading.Thread.Sleep(3000)

            ' The exit code passes Gestione_Tesseramenti's result (0 success, -1 failure) back to
            ' whatever process launched this program.
            Environment.ExitCode = res

            Me.Close()

        Catch ex As SqlException
            ' Connection or SQL failures raised directly in Form1_Load end here; the connection is
            ' closed and the exit code is set to -1.
            WriteToFile(Now.ToString + " - ERRORE di connessione " + ex.Message + vbCrLf, LogFile)
            dbConnection.Close()
            Me.Close()
            Environment.ExitCode = -1

        Catch ex As Exception
            ' Any other failure is logged twice, first with the message and then with the generic
            ' failure line, before the exit code is set to -1.
            WriteToFile(Now.ToString + " - " + ex.Message + vbCrLf, LogFile)
            WriteToFile(Now.ToString + " - Elaborazione non riuscita." + vbCrLf, LogFile)
            Application.DoEvents()
            Threading.Thread.Sleep(3000)
            Me.Close()
            Environment.ExitCode = -1

        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 after logging on any validation, service or exception failure. On success it
    ''' returns 0, because the function value is never assigned on that path and an Integer defaults
    ''' to 0. Tipo_Ente values other than 1 and 2 also return 0 without sending anything.
    ''' </summary>
    Function Gestione_Tesseramenti(Op As Integer, Tipo_Ente As Integer, IDRifScadenza As Integer) As Integer
        Try
            Dim strSQL As String
            Dim username As String = ""
            Dim password As String = ""
            Dim fd() As String

            'tesseramento
            Dim DISCIPLINAS As String ' disciplina
            Dim QUALIFICA As String
            Dim token As String = ""
            Dim codaff As String = ""
            Dim TIPTESS As String = ""
            Dim Credito As Integer
            Dim Agonista As Integer
            Dim res As String = ""
            Dim url As String = ""
            Dim urlApi As String
            Dim Codice_cliente As String
            Dim codcom As String
            Dim inistag As Date
            Dim DataScad As Date
            Dim Codice_Fisc As String

            'dati personali
            Dim cognome As String = ""
            Dim nome As String = ""
            Dim nascita As Date
            Dim luogo As String = ""
            Dim ProvStatoN As String = ""

            Dim sesso As Integer
            Dim dtrSQL As SqlDataReader

            ' Joins the client's membership record to its deadline detail and to the entity
            ' settings through ID_Ente. The IDRifScadenza parameter is matched against
            ' AnagraficaC_Clienti.ID.
            strSQL = "SELECT AnagraficaC_Clienti.Codice_Cliente, AnagraficaC_Clienti.Data_Rinnovo, " &
                     "AnagraficaC_Clienti.Agonista, AnagraficaC_Clienti.ID_Disciplina, AnagraficaC_Clienti.ID_Qualifica, " &
                     "AnagraficaC_Clienti.ID_Assicurazione, Impostazioni_Enti_Tesseramento.Utente, " &
                     "Impostazioni_Enti_Tesseramento.Password, Impostazioni_Enti_Tesseramento.Codice_Affiliazione, " &
                     "Impostazioni_Enti_Tesseramento.Codice_Comitato, Impostazioni_Enti_Tesseramento.Inizio_Stagione, " &
                     "Impostazioni_Enti_Tesseramento.URL, Impostazioni_Enti_Tesseramento.Tipo_Credito, " &
                     "Impostazioni_Enti_Tesseramento.Tipo_Ente " &
                     " FROM AnagraficaC_Clienti INNER JOIN ScadenzeFisse_Dettaglio ON " &
                     "AnagraficaC_Clienti.ID_Scadenza = ScadenzeFisse_Dettaglio.ID_Scadenza INNER JOIN " &
                     "Impostazioni_Enti_Tesseramento ON ScadenzeFisse_Dettaglio." &
                     "ID_Ente = Impostazioni_Enti_Tesseramento.ID " &
                     " WHERE AnagraficaC_Clienti.ID=" & Num_SqlQ(IDRifScadenza)

            dtrSQL = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)

            ' Only non-null columns overwrite the locals, so a null column keeps the default (""
            ' for initialised strings, Nothing, 0 or Date.MinValue). If several rows match, the
            ' last row read wins.
            If dtrSQL.HasRows Then
                While dtrSQL.Read()
                    If Not IsDBNull(dtrSQL("Codice_Cliente")) Then Codice_cliente = dtrSQL("Codice_Cliente")
                    If Not IsDBNull(dtrSQL("Data_Rinnovo")) Then DataScad = dtrSQL("Data_Rinnovo")
                    If Not IsDBNull(dtrSQL("Agonista")) Then Agonista = dtrSQL("Agonista")
                    If Not IsDBNull(dtrSQL("ID_Disciplina")) Then DISCIPLINAS = dtrSQL("ID_Disciplina")
                    If Not IsDBNull(dtrSQL("ID_Qualifica")) Then QUALIFICA = dtrSQL("ID_Qualifica")
                    If Not IsDBNull(dtrSQL("ID_Assicurazione")) Then TIPTESS = dtrSQL("ID_Assicurazione")
                    If Not IsDBNull(dtrSQL("Utente")) Then username = dtrSQL("Utente")
                    If Not IsDBNull(dtrSQL("Password")) Then password = dtrSQL("Password")
                    If Not IsDBNull(dtrSQL("Codice_Affiliazione")) Then codaff = dtrSQL("Codice_Affiliazione")
                    If Not IsDBNull(dtrSQL("Codice_Comitato")) Then codcom = dtrSQL("Codice_Comitato")
                    If Not IsDBNull(dtrSQL("Inizio_Stagione")) Then inistag = dtrSQL("Inizio_Stagione")
                    If Not IsDBNull(dtrSQL("URL")) Then url = dtrSQL("URL")
                    If Not IsDBNull(dtrSQL("Tipo_Credito")) Then Credito = dtrSQL("Tipo_Credito")
                    ' The entity type stored in the settings replaces the Tipo_Ente argument, so
                    ' the database row chooses the branch below. The argument survives only when
                    ' the column is null.
                    If Not IsDBNull(dtrSQL("Tipo_Ente")) Then Tipo_Ente = dtrSQL("Tipo_Ente")
                End While
            End If
            dtrSQL.Close()
            dtrSQL = Nothing

            ' Personal data comes from a second table keyed by the client code found above.
            ' Provincia_2 is aliased to Provincia_Nascita so the reader can access it under that
            ' name.
            strSQL = "SELECT Cognome, Nome, Data_Nascita, Luogo_Nascita, Provincia_2 AS Provincia_Nascita, Sesso, Codice_Fisc " &
                     " FROM Anagrafica_Clienti " &
                     " WHERE Codice_Cliente=" & CChrQ(Codice_cliente)

            dtrSQL = GetReaderFromSQL(dbConnection, strSQL, Nothing, 30)

            If dtrSQL.HasRows Then
                While dtrSQL.Read()
                    If Not IsDBNull(dtrSQL("Cognome")) Then cognome = dtrSQL("Cognome")
                    If Not IsDBNull(dtrSQL("Nome")) Then nome = dtrSQL("Nome")
                    If Not IsDBNull(dtrSQL("Data_Nascita")) Then nascita = dtrSQL("Data_Nascita")
                    If Not IsDBNull(dtrSQL("Luogo_Nascita")) Then luogo = dtrSQL("Luogo_Nascita")
                    If Not IsDBNull(dtrSQL("Provincia_Nascita")) Then ProvStatoN = dtrSQL("Provincia_Nascita")
                    If Not IsDBNull(dtrSQL("Sesso")) Then sesso = dtrSQL("Sesso")
                    If Not IsDBNull(dtrSQL("Codice_Fisc")) Then Codice_Fisc = dtrSQL("Codice_Fisc")
                End While
            End If
            dtrSQL.Close()
            dtrSQL = Nothing

            ' Case 1 sends a single GET whose parameters are all in the query string. Case 2 makes
            ' a JSON login call and then a JSON registration call authorised by the returned
            ' token.
            Select Case Tipo_Ente
                Case 1
                    '1 – Uisp
                    'NON compilati CODICEATT1 e CODICEATT2 - Seleziona SOLO una qualifica (campo 1, UISP); nel caso in cui vuoi attribuire una qualifica sia ad allenatore che ad atleta, selezionare la qualifica di ATLETA nel campo CODICEQUA1 e quella di ALLENATORE nel campo CODICEALL - In Inizio Stagione deve essere indicata la DATA_INISTAG -> la verifica se l'atleta è nuovo oppure un rinnovo viene effettuata prendendo in considerazione se quest'ultimo ha effettuato un tesseramento nella stagione precedente'
                    If Nullo_Vuoto(nascita) Or Nullo_Vuoto(luogo) Or Nullo_Vuoto(ProvStatoN) Then
                        ' Birth data is checked before the service settings, so a record missing
                        ' both logs only the personal-data message.
                        WriteToFile(Now.ToString + " - Dati utente mancanti" + vbCrLf, LogFile)
                        Gestione_Tesseramenti = -1
                        Exit Function
                    End If
                    If Nullo_Vuoto(username) Or Nullo_Vuoto(password) Or Nullo_Vuoto(url) Or Nullo_Vuoto(codcom) Or Nullo_Vuoto(inistag) Then
                        WriteToFile(Now.ToString + " - Verificare le impostazioni del tesseramento." + vbCrLf, LogFile)
                        Gestione_Tesseramenti = -1
                        Exit Function
                    End If
                    '1-Disciplina
                    Dim disciplina As String
                    '2-Qualifica
                    Dim Qualifica_Tess As String
                    '3-Cognome tesserato
                    Dim S As String
                    '4-Nome tesserato
                    Dim N As String
                    '5-Data di nascita
                    Dim D As String
                    '6-Luogo di nascita
                    Dim U As String
                    '7-Provincia/stato nascita (se estero)
                    Dim P As String
                    '8-Sesso: M(aschio), F(emmina)
                    Dim sx As String
                    '9-Indicatore di tipo tesseramento:
                    '       N – Nuovo tesseramento
                    '       O – Qualifica Oper. sportivo
                    '       A - Rinnovo allievo
                    Dim TTT As String
                    '10-Indicatore di operazione:
                    '       “” – Nuovo tesseramento
                    '       “W” – Rinnovo tesserato
                    Dim TT As String
                    '11-Giorno di apertura stagione sportiva
                    Dim GiornoApertura As Integer
                    '12-Mese di apertura della stagione sportiva
                    Dim MeseApertura As Integer
                    Dim AA_Rinnovo As String
                    '13-Data limite entro cui effettuare il tesseramento (data_text + data_textg – se sono vuoti saranno completati in automatico)
                    Dim dateg As Date

                    ' Only sesso 1 maps to "M"; any other value, including 0 from a null column,
                    ' becomes "F".
                    If sesso = 1 Then
                        sx = "M"
                    Else
                        sx = "F"
                    End If

                    U = luogo
                    D = Format(nascita, "dd/MM/yyyy")
                    P = ProvStatoN
                    S = cognome
                    N = nome

                    disciplina = DISCIPLINAS
                    Qualifica_Tess = QUALIFICA

                    TTT = "N"
                    GiornoApertura = DateAndTime.Day(inistag)
                    MeseApertura = Month(inistag)

                    ' The season opening day and month come from inistag, and the year comes from
                    ' the renewal date. For example, with inistag 1 September and DataScad 15
                    ' March 2024, dateg is 1 September 2024; DataScad is earlier, so the season is
                    ' 2023. With DataScad 10 October 2024 the season is 2024.
                    dateg = DateSerial(Year(DataScad), MeseApertura, GiornoApertura)

                    If DataScad < dateg Then
                        AA_Rinnovo = Year(DataScad) - 1
                    Else
                        AA_Rinnovo = Year(DataScad)
                    End If
                    ' The birth date is sent as D, the dd/MM/yyyy text computed above.
                    url = url + "?userid=" + Uri.EscapeDataString(username) + "&password=" + Uri.EscapeDataString(password) + "&comitato=" + Uri.EscapeDataString(codcom) + "&stagione=" + AA_Rinnovo +
                        "&operazione=" + TTT + "&cognome=" + Uri.EscapeDataString(cognome) +
                        "&nome=" + Uri.EscapeDataString(nome) +
                        "&nascita=" & Uri.EscapeDataString(D) &
                        "&provstatonascita=" + Uri.EscapeDataString(ProvStatoN) +
                        "&luogo=" + Uri.EscapeDataString(luogo) +
                        "&sesso=" + sx +
                        "&tipotess=" + Qualifica_Tess +
                        "&credito=" & Credito

                    ' The discipline goes into codicequa1 for qualification "NA" and into
                    ' codiceatt1 for "AT". Any other qualification sends no discipline parameter.
                    If Qualifica_Tess = "NA" Then
                        url = url + "&codicequa1=" + disciplina
                    ElseIf Qualifica_Tess = "AT" Then
                        url = url + "&codiceatt1=" + disciplina
                    End If
                    ' An empty byte array makes SendRequest skip writing a request body, which a
                    ' GET cannot carry.
                    Dim jsonDataBytes = System.Text.Encoding.UTF8.GetBytes("")
                    res = SendRequest(url, jsonDataBytes, "application/x-www-form-urlencoded", "GET", "")

                    If Not Nullo_Vuoto(res) Then
                        ' Any response containing the text "errore" counts as a failure, whatever
                        ' else it holds.
                        If InStr(1, res, "errore") Then
                            WriteToFile(Now.ToString + " - Errore: " + res + vbCrLf, LogFile)
                            Gestione_Tesseramenti = -1
                            Exit Function
                        Else
                            WriteToFile(Now.ToString + " - " + res + vbCrLf, LogFile)
                            ' The card number is the first comma-separated field of the second
                            ' response line. For example, "OK" + CRLF + "12345,X" gives fd(1) =
                            ' "12345,X" and NumeroTessera = "12345". A single-line reply is
                            ' treated as an error.
                            fd = Split(res, vbCrLf)
                            If fd.Length > 1 Then
                                Dim NumeroTessera As String
                                NumeroTessera = Split(fd(1), ",")(0)
                                If Not Nullo_Vuoto(NumeroTessera) Then
                                    ' An empty response skips this whole block, so the function
                                    ' returns 0 without storing a card number.
                                    strSQL = "UPDATE AnagraficaC_Clienti " &
                                             " SET Numero_Tessera=" & CChrQ(NumeroTessera) &
                                             " WHERE ID=" & Num_SqlQ(IDRifScadenza)
                                    RunCommandFromSQL(strSQL, 30)
                                End If
                            Else
                                WriteToFile(Now.ToString + " - Errore: " + res + vbCrLf, LogFile)
                                Gestione_Tesseramenti = -1
                                Exit Function

                            End If

                        End If
                    End If
                Case 2
                    'comitato regionale sicilia
                    If Nullo_Vuoto(username) Or Nullo_Vuoto(password) Or Nullo_Vuoto(url) Or Nullo_Vuoto(codaff) Then
                        WriteToFile(Now.ToString + " - Verificare le impostazioni del tesseramento." + vbCrLf, LogFile)
                        Gestione_Tesseramenti = -1
                        Exit Function
                    End If
                    If Nullo_Vuoto(Codice_Fisc) Then
                        WriteToFile(Now.ToString + " - Dati utente mancanti" + vbCrLf, LogFile)
                        Gestione_Tesseramenti = -1
                        Exit Function
                    End If
                    ' IsNumeric guards the later CType of the discipline to Integer, which would
                    ' otherwise throw into the outer Catch.
                    If Not IsNumeric(DISCIPLINAS) Then
                        WriteToFile(Now.ToString + " - Il codice della disciplina " + DISCIPLINAS + " non è valido" + vbCrLf, LogFile)
                        Gestione_Tesseramenti = -1
                        Exit Function
                    End If
                    QUALIFICA = QUALIFICA
                    TIPTESS = TIPTESS
                    urlApi = url & "login"
                    Dim json As String

                    Dim listUserProfiles As New List(Of Dictionary(Of String, Object))
                    Dim profile As Dictionary(Of String, Object) = Nothing
                    profile = New Dictionary(Of String, Object)()
                    profile.Add("username", username)
                    profile.Add("password", password)
                    listUserProfiles.Add(profile)
                    ' JavaScriptSerializer turns the one-element list into a JSON array. The next
                    ' two lines strip the brackets so a single object is sent; for example,
                    ' [{"username":"u","password":"p"}] becomes {"username":"u","password":"p"}.
                    json = New JavaScriptSerializer().Serialize(listUserProfiles)

                    If Strings.Left(json, 1) = "[" Then json = Mid(json, 2, Len(json))
                    If Strings.Right(json, 1) = "]" Then json = Mid(json, 1, Len(json) - 1)
                    Dim jsonDataBytes = System.Text.Encoding.UTF8.GetBytes(json)
                    res = SendRequest(urlApi, jsonDataBytes, "application/json", "POST", "")

                    Dim jsonSerial As New JavaScriptSerializer
                    ' If the reply lacks an "auth" key, the dictionary lookup throws and the outer
                    ' Catch returns -1.
                    Dim jresult As Object = jsonSerial.Deserialize(Of Dictionary(Of String, Object))(res)

                    ' CStr of a JSON Boolean yields "True" or "False", which is why the
                    ' comparisons use those strings.
                    Dim isAuth As String = CStr(jresult("auth"))
                    If isAuth = "True" Then
                        ' Because VB is case-insensitive, Token here is the local token declared
                        ' in this function, which is later sent as the bearer token.
                        Token = CStr(jresult("token"))
                    End If

                    ' An auth value that is neither "True" nor "False" passes both checks and
                    ' continues with an empty token.
                    If isAuth = "False" Then
                        Dim errvalidation As String
                        errvalidation = (CStr(jresult("message")))
                        WriteToFile(Now.ToString + " - Errore: " + errvalidation + vbCrLf, LogFile)
                        Gestione_Tesseramenti = -1
                        Exit Function
                    End If

                    Dim listUserProfiles1 As New List(Of Dictionary(Of String, Object))
                    Dim profile1 As Dictionary(Of String, Object) = Nothing
                    profile1 = New Dictionary(Of String, Object)()
                    ' The discipline is sent as a one-element integer list. For example,
                    ' DISCIPLINAS "12" becomes "disciplina":[12].
                    Dim disciplinacoll As New List(Of Integer)
                    disciplinacoll.Add(CType(DISCIPLINAS, Integer))
                    profile1.Add("disciplina", disciplinacoll)
                    profile1.Add("qualifica", QUALIFICA)
                    profile1.Add("codice_affiliazione", codaff)
                    profile1.Add("nome", nome)
                    profile1.Add("cognome", cognome)
                    profile1.Add("codice_fiscale", Codice_Fisc)
                    profile1.Add("disabile", 0)
                    profile1.Add("tipo_tessera", TIPTESS)
                    ' socio and privacy are sent as the JSON strings "true" and "false", not as
                    ' Booleans, while disabile is the number 0.
                    profile1.Add("socio", "true")
                    profile1.Add("privacy", "false")
                    listUserProfiles1.Add(profile1)
                    json = New JavaScriptSerializer().Serialize(listUserProfiles1)
                    If Strings.Left(json, 1) = "[" Then json = Mid(json, 2, Len(json))
                    If Strings.Right(json, 1) = "]" Then json = Mid(json, 1, Len(json) - 1)
                    jsonDataBytes = System.Text.Encoding.UTF8.GetBytes(json)

                    urlApi = url & "tesseramento"
                    res = SendRequest(urlApi, jsonDataBytes, "application/json", "POST", token)
                    If Not Nullo_Vuoto(res) Then
                        Dim jsonSerializer1 As New JavaScriptSerializer
                        Dim jsonObject As Object = jsonSerializer1.Deserialize(Of Dictionary(Of String, Object))(res)
                        Dim isTessid As Boolean
                        ' The presence of codice_tessera alone decides success; without it, the
                        ' reply's message is logged as the error.
                        If jsonObject.ContainsKey("codice_tessera") Then
                            isTessid = True
                        Else
                            isTessid = False
                        End If
                        If isTessid = False Then
                            Dim errvalidation As String
                            errvalidation = (CStr(jsonObject("message")))
                            WriteToFile(Now.ToString + " - Errore: " + errvalidation + vbCrLf, LogFile)
                            Gestione_Tesseramenti = -1
                            Exit Function
                        Else
                            'aggiorna con tesseramento id
                            If isTessid = True Then
                                Dim cod_tessera As String
                                cod_tessera = CStr(jsonObject("codice_tessera"))
                                ' The card number is stored only when non-empty, and the function
                                ' then returns 0.
                                If Not Nullo_Vuoto(cod_tessera) Then
                                    strSQL = "UPDATE AnagraficaC_Clienti " &
                                             " SET Numero_Tessera=" & CChrQ(cod_tessera) &
                                             " WHERE ID=" & Num_SqlQ(IDRifScadenza)
                                    RunCommandFromSQL(strSQL, 30)
                                End If
                            End If
                        End If
                    Else
                        ' An empty reply from the registration call is a failure here, unlike
                        ' branch 1 where it returns 0.
                        Gestione_Tesseramenti = -1
                        Exit Function
                    End If
            End Select

    Exit Function

        Catch ex As Exception
            ' The log line names the method via reflection, and every exception inside the
            ' function becomes a -1 result.
            WriteToFile(Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod.ToString + ": " + ex.Message + vbCrLf, LogFile)
            Gestione_Tesseramenti = -1
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns the response body as text, including the body of HTTP error responses. It rethrows
    ''' when no response arrived, and returns Nothing after logging any other exception.
    ''' </summary>
    Private Function SendRequest(ByVal uri As String, ByVal jsonDataBytes As Byte(),
                                 ByVal contentType As String, ByVal method As String,
                                 ByVal token As String) As String

        Try
            ' This assignment is process-wide and replaces any other enabled protocols, so every
            ' later request in the process uses TLS 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim request As WebRequest = WebRequest.Create(uri)
            request.ContentType = contentType ' "application/json"
            request.Method = method ' "POST"
            ' The Authorization header is added only for a non-empty token; branch 1 passes "" so
            ' its GET carries none.
            If Not Nullo_Vuoto(token) Then request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & token)

            If jsonDataBytes.Length > 0 Then
                ' ContentLength must be set before GetRequestStream is called, or the request
                ' cannot be sent with that length.
                request.ContentLength = jsonDataBytes.Length
                Dim stream = request.GetRequestStream()
                stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                stream.Close()
            End If

            Using response As WebResponse = request.GetResponse()
                Dim responseStream As System.IO.Stream = response.GetResponseStream
                Dim sr As System.IO.StreamReader = New System.IO.StreamReader(responseStream)
                Dim data As String = sr.ReadToEnd
                sr.Close()
                responseStream.Close()

                Return data
            End Using
        Catch ex As WebException
            ' A failure with no response, such as a timeout or unreachable host, is rethrown, so
            ' the caller's Catch logs it and returns -1.
            If ex.Response Is Nothing Then Throw
            ' For an HTTP error status the server's body is returned as if it were a normal reply.
            ' The callers then read it for "errore" or a JSON message.
            Dim httpResponse = DirectCast(ex.Response, HttpWebResponse)
            Using streamReader = New StreamReader(httpResponse.GetResponseStream())
                Return streamReader.ReadToEnd
            End Using
        Catch ex As Exception
            ' After logging, the function falls off its end and returns Nothing.
            WriteToFile(Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod.ToString + ": " + ex.Message + vbCrLf, LogFile)
        End Try
    End Function

End Class
