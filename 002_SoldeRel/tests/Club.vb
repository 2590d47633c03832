' Helpers for the SoldeRel tests: a seeded club database, a run of SoldeRel.exe, and the fitness platform stand-in's
' state (stubs/Services/mywellness.py writes it to .run/services/mywellness.json after every request).
Public Module Club

    ''' <summary>Exit code -1 as Mono reports it.</summary>
    Public Const Failed As Integer = 255
    Public Const Instructor As String = "a4e71fa1-dbd3-415e-a95d-368b52750f49"
    Public Const Consultant As String = "af2cbea8-388e-4eac-a12a-1ae6fd43f8c0"
    Public Const ApiKey As String = "key-002"

    ''' <summary>A fresh database with the platform settings; its name is also the facility URL. With facilities given,
    ''' it runs in chain mode: Tabella_Centri_MyWellness maps centre 1, 2, ... to each of them.</summary>
    Public Function NewClub(Optional pwd As String = "pwd", Optional facilities As String() = Nothing) As String
        Dim db = NewDb("sr")
        Seed(db, "INSERT INTO Impostazioni_Funzionamento (BaseURL_MyWellness, UserName_MyWellness, Pwd_MyWellness, FacilityURL_MyWellness, APIKey_MyWellness) " &
                 "VALUES ('http://127.0.0.1:18000/mywellness', 'club', '" & pwd & "', " & If(facilities Is Nothing, "'" & db & "'", "NULL") & ", '" & ApiKey & "')",
             "INSERT INTO Anagrafica_Citta (Codice_Citta, Descrizione) VALUES ('C1', 'Bologna')",
             "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, MyWellness) VALUES ('AB1', 1)",
             "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, MyWellness) VALUES ('AB2', 0)")
        If facilities IsNot Nothing Then
            For i = 0 To facilities.Length - 1
                Seed(db, "INSERT INTO Tabella_Centri_MyWellness (Cd_Centro, FacilityURL) VALUES (" & (i + 1) & ", '" & facilities(i) & "')")
            Next
        End If
        Return db
    End Function

    Public Sub Seed(db As String, ParamArray sqls As String())
        For Each s In sqls
            Exec(db, s)
        Next
    End Sub

    ''' <summary>Adds client Anna Rossi under the code given; cols and vals add further columns.</summary>
    Public Sub AddClient(db As String, code As String, Optional cols As String = "", Optional vals As String = "")
        Seed(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Nome, Cognome, Sesso, Data_Nascita, EMail, Indirizzo, CAP, Codice_Citta, Provincia, Telefono, Cellulare" & cols & ") " &
                 "VALUES ('" & code & "', 'Anna', 'Rossi', 2, '1990-05-04', 'anna@example.it', 'Via Roma 1', '40100', 'C1', 'BO', '051123456', '3331234567'" & vals & ")")
    End Sub

    ''' <summary>Adds active instructor (IS...) or consultant (CO...) Luca Bianchi; email Nothing leaves it out.</summary>
    Public Sub AddStaff(db As String, code As String, Optional email As String = "luca@example.it")
        Dim t = If(code.StartsWith("IS"), "Istruttori", "Consulenti"), k = If(code.StartsWith("IS"), "Codice_Istruttore", "Codice_Consulente")
        Seed(db, "INSERT INTO Anagrafica_" & t & " (" & k & ", Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Codice_Citta, CAP, Provincia, Telefono, Cellulare, Email, Attivo) " &
                 "VALUES ('" & code & "', 'Bianchi', 'Luca', '1985-03-02', 1, 'Via Po 2', 'C1', '40121', 'BO', '051654321', '3337654321', " & If(email Is Nothing, "NULL", "'" & email & "'") & ", 1)")
    End Sub

    Public Sub Enrol(db As String, code As String, abb As String, expired As Boolean, start As String, ends As String, Optional expiry As String = Nothing)
        Seed(db, "INSERT INTO Gestione_Iscrizioni (Codice_Iscrizione, Codice_Cliente, Codice_Abbonamento, Scaduta, Data_Inizio, Data_Fine, Data_Scadenza) " &
                 "VALUES ('" & code & abb & start & "', '" & code & "', '" & abb & "', " & If(expired, 1, 0) & ", '" & start & "', '" & ends & "', " & If(expiry Is Nothing, "NULL", "'" & expiry & "'") & ")")
    End Sub

    Public Function SoldeRel(db As String, args As String) As Integer
        Return Run(Exe("002_SoldeRel", "SoldeRel"), "127.0.0.1,14330 " & db & " " & args)
    End Function

    Public Function Photo() As String
        Return Path.Combine(Root(), "002_SoldeRel", "tests", "data", "foto.png")
    End Function

    ''' <summary>The platform's state for one facility URL (Nothing if it was never signed in to).</summary>
    Public Function Facility(url As String) As Object
        Dim file = Path.Combine(RunDir("services"), "mywellness.json")
        For i = 1 To 50
            Try
                Dim st = New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(IO.File.ReadAllText(file))
                Return If(st("facilities").ContainsKey(url.ToLower()), st("facilities")(url.ToLower()), Nothing)
            Catch ex As Exception When i < 50
                Threading.Thread.Sleep(100)   ' the stand-in may be rewriting the file
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>The facility user the platform holds under an external id (a client code), or Nothing.</summary>
    Public Function PlatformUser(url As String, externalId As String) As Object
        For Each u In Facility(url)("users").Values
            If u("externalId") = externalId Then Return u
        Next
        Return Nothing
    End Function

    Public Function PlatformStaff(url As String) As Object()
        Dim l As New List(Of Object)
        For Each s In Facility(url)("staff").Values
            l.Add(s)
        Next
        Return l.ToArray()
    End Function

    ''' <summary>One call of the platform's API, as another front desk of the club would make it.</summary>
    Public Function Post(url As String, op As String, body As Dictionary(Of String, Object)) As Object
        Using wc As New WebClient
            wc.Headers("X-MWAPPS-APIKEY") = ApiKey
            wc.Headers("Content-Type") = "application/json"
            Dim js As New JavaScriptSerializer
            Return js.DeserializeObject(wc.UploadString("http://127.0.0.1:18000/mywellness/" & url & "/" & op, js.Serialize(body)))
        End Using
    End Function

    ''' <summary>Signs in to the facility with the club's credentials; returns {token, facility id}.</summary>
    Public Function SignIn(url As String) As String()
        Dim r = Post(url, "application/app/AccessIntegration", New Dictionary(Of String, Object) From {{"apiKey", ApiKey}, {"username", "club"}, {"password", "pwd"}})
        Return {CStr(r("token")), CStr(r("data")("facilities")(0)("id"))}
    End Function

    ''' <summary>Puts a user on the platform (a member if asked) and returns its permanent token.</summary>
    Public Function NewPlatformUser(url As String, externalId As String, Optional member As Boolean = False) As String
        Dim s = SignIn(url)
        Dim r = Post(url, "core/facility/" & s(1) & "/CreateFacilityUserFromThirdParty", New Dictionary(Of String, Object) From {
            {"firstName", "Anna"}, {"lastName", "Rossi"}, {"dateOfBirth", "1990-05-04"}, {"gender", "F"}, {"externalId", externalId}, {"token", s(0)}})
        If member Then
            Post(url, "core/facilityuser/" & r("data")("facilityUserId") & "/SaveMembership", New Dictionary(Of String, Object) From {
                {"operation", "Subscribe"}, {"startOn", "2023-01-01"}, {"expiresOn", "2023-12-31"}, {"memberSince", "2023-01-01"}, {"token", s(0)}})
        End If
        Return r("data")("permanentToken")
    End Function

End Module
