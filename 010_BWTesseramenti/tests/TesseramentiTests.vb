' Runs BWTesseramenti.exe <server> <db> 1 <member ID> against a fresh database whose sports-body settings point at the
' stand-ins in stubs/Services (uisp: type 1, crsicilia: type 2), and checks the card number written and what the body got.
Public Class TesseramentiTests

    Private Const Servizi As String = "http://127.0.0.1:18000/"

    ''' <summary>A database with one member of the given body; returns the database name and the member's ID.</summary>
    Private Shared Function Socio(tipoEnte As Integer, url As String, utente As String, Optional rinnovo As String = "2025-03-15",
                                  Optional disciplina As String = "12", Optional qualifica As String = "AT") As Tuple(Of String, Integer)
        ' Each call makes a new database, so one test's member, settings and card number never
        ' meet another's.
        Dim db As String = NewDb("t010")
        Exec(db, "INSERT INTO ImpostazioniBW (Version) VALUES ('7.4.2')")
        ' Body settings row 3 with password 'segreta'. Tipo_Ente picks the service protocol, and
        ' Tipo_Credito 2 is what uisp receives as "credito". Only the opening's day and month are
        ' expected to count, since the season asserts use 2024 and 2025 years.
        Exec(db, "INSERT INTO Impostazioni_Enti_Tesseramento (ID, Utente, Password, Codice_Affiliazione, Codice_Comitato, URL, Inizio_Stagione, Tipo_Credito, Tipo_Ente) " &
                 "VALUES (3, '" & utente & "', 'segreta', 'AFF77', 'COM9', '" & url & "', '2020-09-01T00:00:00', 2, " & tipoEnte & ")")
        ' Links deadline 40 to body 3. The member row below carries ID_Scadenza 40, which is what
        ' connects the member to these settings.
        Exec(db, "INSERT INTO ScadenzeFisse_Dettaglio (ID_Scadenza, ID_Ente) VALUES (40, 3)")
        Exec(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Data_Nascita, Luogo_Nascita, Provincia_2, Sesso, Codice_Fisc) " &
                 "VALUES ('C1', 'Bianchi', 'Mario', '1990-02-07T00:00:00', 'Palermo', 'PA', 1, 'BNCMRA90B07G273X')")
        Exec(db, "INSERT INTO AnagraficaC_Clienti (Codice_Cliente, Data_Rinnovo, Agonista, ID_Disciplina, ID_Qualifica, ID_Assicurazione, ID_Scadenza) " &
                 "VALUES ('C1', '" & rinnovo & "T00:00:00', 1, '" & disciplina & "', '" & qualifica & "', 'B', 40)")
        ' Returns the database name and the identity ID of the C1 member row, which is the ID
        ' passed on the command line.
        Return Tuple.Create(db, CInt(Scalar(db, "SELECT ID FROM AnagraficaC_Clienti WHERE Codice_Cliente='C1'")))
    End Function

    Private Shared Sub Account(servizio As String, query As String)
        Using wc As New WebClient()
            wc.UploadString(Servizi & servizio & "/accounts?" & query, "")
        End Using
    End Sub

    Private Shared Function Registrazioni(servizio As String, chiave As String, utente As String) As List(Of Dictionary(Of String, Object))
        Dim stato = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(Path.Combine(RunDir("services"), servizio & ".json")))
        Return DirectCast(stato("registrations"), ArrayList).Cast(Of Dictionary(Of String, Object)).Where(Function(r) CStr(r(chiave)) = utente).ToList()
    End Function

    Private Shared Function Avvia(s As Tuple(Of String, Integer)) As Integer
        ' Arguments: server,port, database, mode 1, member ID. The run is limited to 60000 and
        ' returns the exit code.
        Return Harness.Run(Exe("010_BWTesseramenti", "BWTesseramenti"), "127.0.0.1,14330 " & s.Item1 & " 1 " & s.Item2, 60000)
    End Function

    <Fact>
    Public Sub Ente1_RegistraIlSocioEScriveLaTessera()
        Dim utente As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Account("uisp", "userid=" & utente & "&password=segreta&comitato=COM9")
        Dim s = Socio(1, Servizi & "uisp/tesseramento", utente)
        Assert.Equal(0, Avvia(s))
        Dim r = Assert.Single(Registrazioni("uisp", "userid", utente))
        ' The card number the service returned must be the one written into the member row.
        Assert.Equal(r("tessera"), Scalar(s.Item1, "SELECT Numero_Tessera FROM AnagraficaC_Clienti WHERE ID=" & s.Item2))
        ' Renewal on 15/03/2025 is before the season opening (1 September): season 2024.
        Assert.Equal("2024", r("stagione"))
        ' Birth date goes out as dd/MM/yyyy and Sesso 1 as "M". Qualifica AT goes as tipotess,
        ' Tipo_Credito 2 as credito, and discipline 12 as codiceatt1.
        Assert.Equal("Bianchi|Mario|07/02/1990|Palermo|PA|M|AT|2|12", String.Join("|", r("cognome"), r("nome"), r("nascita"), r("luogo"), r("provstatonascita"), r("sesso"), r("tipotess"), r("credito"), r("codiceatt1")))
    End Sub

    <Fact>
    Public Sub Ente2_LoginTokenERegistrazioneJson()
        Dim utente As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Account("crsicilia", "username=" & utente & "&password=segreta")
        ' For type 2 the URL is a base ending in "/", while the uisp URL names the endpoint
        ' itself.
        Dim s = Socio(2, Servizi & "crsicilia/", utente)
        Assert.Equal(0, Avvia(s))
        Dim r = Assert.Single(Registrazioni("crsicilia", "utente", utente))
        Assert.Equal(r("codice_tessera"), Scalar(s.Item1, "SELECT Numero_Tessera FROM AnagraficaC_Clienti WHERE ID=" & s.Item2))
        ' The discipline is sent as a JSON array of numbers, so "12" arrives as the number 12. The
        ' test further down shows a non-numeric value stops the send.
        Assert.Equal(12, DirectCast(r("disciplina"), ArrayList)(0))
        ' ID_Assicurazione B goes as tipo_tessera. The socio and privacy flags go as true and
        ' false.
        Assert.Equal("AT|AFF77|Mario|Bianchi|BNCMRA90B07G273X|B|true|false", String.Join("|", r("qualifica"), r("codice_affiliazione"), r("nome"), r("cognome"), r("codice_fiscale"), r("tipo_tessera"), r("socio"), r("privacy")))
    End Sub

    <Fact>
    Public Sub Stagione_DalGiornoDiAperturaEAnnoInCorso()
        Dim utente As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Account("uisp", "userid=" & utente & "&password=segreta&comitato=COM9")
        ' A renewal on the very opening day (1 September) already belongs to the new season, 2025.
        ' Qualifica NA is expected to send the discipline code "12" as codicequa1.
        Dim s = Socio(1, Servizi & "uisp/tesseramento", utente, rinnovo:="2025-09-01", qualifica:="NA")
        Assert.Equal(0, Avvia(s))
        Dim r = Assert.Single(Registrazioni("uisp", "userid", utente))
        Assert.Equal("2025", r("stagione"))
        Assert.Equal("12", r("codicequa1"))
    End Sub

    <Fact>
    Public Sub Ente1_NomiConSpaziApostrofiEAmpersandArrivanoInteri()
        Dim utente As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Account("uisp", "userid=" & utente & "&password=segreta&comitato=COM9")
        Dim db As String = Socio(1, Servizi & "uisp/tesseramento", utente).Item1
        ' A second customer in the same database. The SQL doubles the apostrophe, and the surname,
        ' name and birthplace carry spaces and an ampersand that must arrive whole at the service.
        Exec(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Data_Nascita, Luogo_Nascita, Provincia_2, Sesso) " &
                 "VALUES ('C2', 'D''Amico & Figli', 'Maria Rosa', '1991-03-08T00:00:00', 'Reggio Calabria', 'RC', 2)")
        Exec(db, "INSERT INTO AnagraficaC_Clienti (Codice_Cliente, Data_Rinnovo, Agonista, ID_Disciplina, ID_Qualifica, ID_Assicurazione, ID_Scadenza) " &
                 "VALUES ('C2', '2025-03-15T00:00:00', 1, '12', 'AT', 'B', 40)")
        Dim id As Integer = CInt(Scalar(db, "SELECT ID FROM AnagraficaC_Clienti WHERE Codice_Cliente='C2'"))
        ' Only C2 is run, so the fresh user has exactly one registration. Sesso 2 is expected to
        ' arrive as "F".
        Assert.Equal(0, Avvia(Tuple.Create(db, id)))
        Dim r = Assert.Single(Registrazioni("uisp", "userid", utente))
        Assert.Equal("D'Amico & Figli|Maria Rosa|08/03/1991|Reggio Calabria|F", String.Join("|", r("cognome"), r("nome"), r("nascita"), r("luogo"), r("sesso")))
        Assert.Equal(r("tessera"), Scalar(db, "SELECT Numero_Tessera FROM AnagraficaC_Clienti WHERE ID=" & id))
    End Sub

    <Fact>
    Public Sub Ente1_ServizioIrraggiungibileFallisceConLErroreDiRete()
        Dim log As String = Path.Combine(Path.GetDirectoryName(Exe("010_BWTesseramenti", "BWTesseramenti")), "BWTesseramenti.log")
        ' The log is shared across runs, so its length before the run marks where this run's text
        ' starts.
        Dim prima As Integer = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        ' Nothing listens on port 1, so the request fails at the network level.
        Dim s = Socio(1, "http://127.0.0.1:1/uisp/tesseramento", "nessuno")
        Assert.NotEqual(0, Avvia(s))
        ' A failed run leaves Numero_Tessera NULL.
        Assert.Equal(DBNull.Value, Scalar(s.Item1, "SELECT Numero_Tessera FROM AnagraficaC_Clienti WHERE ID=" & s.Item2))
        Dim righe As String = File.ReadAllText(log).Substring(prima)
        Assert.Contains("Errore funzione", righe)
        ' The failure must be reported as the function's error, not as a null-reference message.
        Assert.DoesNotContain("Object reference", righe)
    End Sub

    <Fact>
    Public Sub Rifiuto_CredenzialiErrateNessunaTessera()
        Dim utente As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Both services get password "altra", but Socio stores 'segreta', so each login is
        ' refused.
        Account("uisp", "userid=" & utente & "&password=altra&comitato=COM9")
        Account("crsicilia", "username=" & utente & "&password=altra")
        For Each ente In {Tuple.Create(1, "uisp/tesseramento"), Tuple.Create(2, "crsicilia/")}
            Dim s = Socio(ente.Item1, Servizi & ente.Item2, utente)
            Assert.NotEqual(0, Avvia(s))
            Assert.Equal(DBNull.Value, Scalar(s.Item1, "SELECT Numero_Tessera FROM AnagraficaC_Clienti WHERE ID=" & s.Item2))
        Next
        Dim log As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(Exe("010_BWTesseramenti", "BWTesseramenti")), "BWTesseramenti.log"))
        ' One message per body's refusal: uisp's, then crsicilia's.
        Assert.Contains("Errore: errore: utente o password non validi", log)
        Assert.Contains("Errore: Credenziali non valide", log)
    End Sub

    <Fact>
    Public Sub Ente2_DisciplinaNonNumericaNonInviaNulla()
        Dim utente As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Account("crsicilia", "username=" & utente & "&password=segreta")
        ' "NUOTO" cannot go into crsicilia's numeric discipline array. The run must fail before
        ' anything is registered.
        Dim s = Socio(2, Servizi & "crsicilia/", utente, disciplina:="NUOTO")
        Assert.NotEqual(0, Avvia(s))
        Assert.Empty(Registrazioni("crsicilia", "utente", utente))
    End Sub

End Class
