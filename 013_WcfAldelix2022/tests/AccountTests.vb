' Groups A-C of the web service through the web host: utilities and mails, accounts, home and communications.

Partial Public Class ServiceTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' The shared fixture is injected once for the whole test class. Every test therefore works
    ''' against the same database, and that is why each test tags its own data.
    ''' </summary>
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
    End Sub

    ''' <summary>
    ''' Six uppercase hex characters taken from a new GUID. Prefixed into codes, user names and mail
    ''' addresses, they keep each test's rows and mails apart from other tests using the shared
    ''' database.
    ''' </summary>
    Private Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
    End Function

    ''' <summary>A number read back from the database.</summary>
    Private Shared Function Num(v As Object) As Double
        ' Converts with the invariant culture, so numeric columns such as discounts and answer
        ' values compare as plain doubles, e.g. 10.0, whatever their column type.
        Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Inserts a client with fixed personal data. The mail address is the lowercased code at
    ''' cliente.test and the tax code is CF followed by the code. Other tests assert the fixed
    ''' landline number. The optional extra text "Column=Value" is split on the equals sign: for
    ''' example, "ID_Conv=77" adds the column ID_Conv and the raw value 77 to the statement.
    ''' </summary>
    Private Sub AddClient(code As String, user As String, pwd As String, Optional extra As String = "")
        Exec(S.Db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, EMail, Cliente_User, Cliente_Pwd, Codice_Fisc, Telefono, Cellulare, Indirizzo, Stato" &
                   If(extra = "", "", ", " & extra.Split("="c)(0)) & ") VALUES ('" & code & "', 'ROSSI', 'MARIO', '" & code.ToLower() & "@cliente.test', '" & user & "', '" & pwd &
                   "', 'CF" & code & "', '0511234567', '3331234567', 'VIA VECCHIA 1', 1" & If(extra = "", "", ", " & extra.Split("="c)(1)) & ")")
    End Sub

    <Fact>
    Public Sub Utilities_answer_from_config_and_database()
        ' The table is emptied first, so the reported version and service pack can only come from
        ' the row inserted next.
        Exec(S.Db, "DELETE FROM AutoAgg")
        Exec(S.Db, "INSERT INTO AutoAgg (Ver_Prog, Service_Pack) VALUES ('7.3.1', '12')")
        Assert.Equal("YES", S.Xml("TestConnectionWCF_NEW").Element("MSG").Value)
        Assert.Equal("http://127.0.0.1:8013/immagini/", S.Xml("ParamGenerali").Element("PATHIMMAGINI").Value)
        Dim info = S.Xml("InfoSys").Element("MSG").Value
        Assert.Contains("VER. ALDELIX: 7.3.1  S.P.:12", info)
        Assert.Contains("DB: " & S.Db, info)
    End Sub

    <Fact>
    Public Sub With_the_database_down_operations_answer_their_document_with_ESITO_0()
        ' The host is pointed at a database address it cannot reach, so every operation below
        ' fails at the database step.
        Using down As New Site("127.0.0.1,9")
            ' Each array holds an operation name followed by its parameter name/value pairs.
            ' Skip(1) passes just the pairs.
            Dim calls = {({"Carrello_Vendite_Visualizza", "Clienteid", "CL1"}), ({"CancellaPrenotazione", "Clienteid", "CL1", "op", "2", "Prenid", "1", "Orarioid", "1"}),
                         ({"Lettura_WebMobile", "op", "1", "Id", "1"}), ({"Gestione_Questionari", "op", "0", "Cliente", "CL1", "Cd_Q", "", "ID_Domanda", "", "Val_Risposta", "", "Notes", ""}),
                         ({"PrenotazioniCliente", "clienteId", "CL1"}), ({"Elenco_Attivita_Addetto", "op", "1", "addettoId", "IS1", "DataAttivita", "05/02/2027", "IDAgenda", "0"}),
                         ({"Gestione_Video", "op", "1", "Cliente", "CL1", "ID_Video", ""}), ({"Gestione_Partner", "op", "1", "Cliente", "CL1", "ID_Partner", "", "ID_Offerta", ""}),
                         ({"Calendario_Biglietti", "Mese", "2", "Anno", "2027"}), ({"CaricaNominativo", "clienteId", "CL1"}), ({"Carrello_Vendite", "Cliente", "CL1", "IDCentro", ""}),
                         ({"SchedaCliente", "clienteId", "CL1"}), ({"Nuovo_Utente", "ID", "", "Cognome", "Neri", "Nome", "Paola", "Indirizzo", "", "EMail", "", "Cellulare", "", "CodFisc", "NRIPLA",
                                                                  "Citta", "", "Provincia", "", "Cap", "", "NoteD", "", "Sesso", "F", "Data_Nascita", "", "Luogo_Nascita", "", "IDUtente", "n1", "PwdUtente", "q1", "Tipo_Prov", "1"})}
            For Each c In calls
                Dim r = down.Xml(c(0), c.Skip(1).ToArray())
                ' Even on failure each operation must answer its document with ESITO 0 and a
                ' non-empty ERRMSG, as the Finally block of Visualizza_Azioni_Addetto does.
                Assert.Equal("0", r.Element("ESITO").Value)
                Assert.NotEmpty(r.Element("ERRMSG").Value)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Booking_confirmation_mails_client_and_centre_and_logs_them()
        Dim t = Tag(), cli = "CL" & t
        ' The tagged addresses mean the mails counted below can only come from this call. The two
        ' Clienti_Mailing rows checked afterwards carry the same Tipo_Mailing as the flagEmail
        ' value sent here.
        Dim r = S.Xml("InvioMailConferma", "emailCentro", "centro" & t & "@palestra.test", "emailCliente", "cli" & t & "@cliente.test",
                      "orario", "18:00-19:00", "data", "20/01/2027", "istruttore", "LUCA", "corso", "PILATES", "sala", "SALA 1",
                      "lezioneId", "5", "clienteId", cli, "nomeCliente", "ROSSI MARIO", "flagEmail", "3", "Is_Acquisto", "false", "desc_Acquisto", "")
        Assert.Equal("1", r.Element("ESITO").Value)
        Dim toClient = Site.MailsTo("cli" & t & "@cliente.test")
        Assert.Single(toClient)
        Assert.Contains("PILATES", toClient(0))
        Assert.Single(Site.MailsTo("centro" & t & "@palestra.test"))
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Clienti_Mailing WHERE Codice_Cliente='" & cli & "' AND Tipo_Mailing=3")))
    End Sub

    <Fact>
    Public Sub Cancellation_mails_the_centre_and_the_client_promoted_from_the_waiting_list()
        Dim t = Tag()
        Dim r = S.Xml("InvioMailCancellazione", "emailCentro", "centro" & t & "@palestra.test", "emailCliente", "cli" & t & "@cliente.test",
                      "emailLista", "lista" & t & "@cliente.test", "orario", "18:00-19:00", "data", "20/01/2027", "istruttore", "LUCA",
                      "corso", "PILATES", "sala", "SALA 1", "lezioneId", "5", "clienteId", "CL" & t, "nomeCliente", "ROSSI MARIO",
                      "flagEmail", "3", "clienteIdLISTA", "CLL" & t, "nomeClienteLista", "BIANCHI ANNA", "Is_Canc_Acquisto", "false", "desc_Acquisto", "")
        Assert.Equal("1", r.Element("ESITO").Value)
        ' The centre's mail must name the promoted waiting-list client by code, and that client
        ' gets a mail announcing the confirmed booking.
        Assert.Contains("CLL" & t, Site.MailsTo("centro" & t & "@palestra.test").Single())
        Assert.Contains("Prenotazione Effettiva", Site.MailsTo("lista" & t & "@cliente.test").Single())
    End Sub

    <Fact>
    Public Sub Free_text_mail_is_sent()
        Dim t = Tag()
        Dim r = S.Xml("InvioMail", "mittente", "centro" & t & "@palestra.test", "destinatario", "dest" & t & "@cliente.test", "oggetto", "Avviso " & t, "corpo", "Chiusura straordinaria")
        Assert.Equal("1", r.Element("ESITO").Value)
        Dim m = Site.MailsTo("dest" & t & "@cliente.test")
        Assert.Single(m)
        Assert.Contains("Avviso " & t, m(0))
    End Sub

    <Fact>
    Public Sub Activation_mail_writes_the_platform_name_as_html_text()
        Dim t = Tag()
        Exec(S.Db, "INSERT INTO Registrazioni_Web (ID_Web, TipoOp, EMail) VALUES (77, 1, 'isola" & t & "@cliente.test')")
        Dim c = S.Xml("EMail_Conferma", "EMail", "isola" & t & "@cliente.test", "URL_Attiva", "http://127.0.0.1:8013/attiva.html", "Piattaforma", "L'Isola")
        Assert.Equal("1", c.Element("MAIL").Element("ESITO_MAIL").Value)
        ' The replacements undo quoted-printable soft line breaks and the escaped equals sign.
        ' Once they are undone, the apostrophe in the platform name must appear HTML-encoded
        ' inside quotes.
        Assert.Contains("""L&#39;Isola""", Site.MailsTo("isola" & t & "@cliente.test").Single().Replace("=" & vbCrLf, "").Replace("=3D", "="))
    End Sub

    <Fact>
    Public Sub Login_of_client_staff_and_wrong_password()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        ' Staff members log in through the same operation with their Web_User and Web_Pwd
        ' credentials.
        Exec(S.Db, "INSERT INTO Anagrafica_Istruttori (Codice_Istruttore, Cognome, Nome, Web_User, Web_Pwd) VALUES ('IS" & t & "', 'VERDI', 'LUCA', 'i" & t & "', 'x" & t & "')")
        Dim r = S.Xml("IdentificazioneCliente", "userName", "u" & t, "password", "p" & t)
        Assert.Equal("1", r.Element("ISAUTH").Value)
        Assert.Equal("CL" & t, r.Element("USERID").Value)
        ' A client who has never had a first access recorded is reported with PRIMOACC 1.
        Assert.Equal("1", r.Element("PRIMOACC").Value)
        Assert.Equal("IS" & t, S.Xml("IdentificazioneCliente", "userName", "i" & t, "password", "x" & t).Element("USERID").Value)
        ' CStr is applied to the element rather than its Value, so the check also passes when a
        ' failed login returns no ISAUTH element at all.
        Assert.NotEqual("1", CStr(S.Xml("IdentificazioneCliente", "userName", "u" & t, "password", "wrong").Element("ISAUTH")))
    End Sub

    <Fact>
    Public Sub First_access_and_password_change()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Assert.Equal("1", S.Xml("Registra_Primo_Accesso", "Codice", "CL" & t).Element("ESITO").Value)
        ' Recording the first access must store a date in PrimoAcc_Web. After that, the login
        ' below reports PRIMOACC 0.
        Assert.IsType(Of Date)(Scalar(S.Db, "SELECT PrimoAcc_Web FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'"))
        Assert.Equal("1", S.Xml("Cambio_Pwd", "UserID", "u" & t, "Pwd_New", "n" & t).Element("ESITO").Value)
        Assert.Equal("n" & t, CStr(Scalar(S.Db, "SELECT Cliente_Pwd FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'")))
        Assert.Equal("0", S.Xml("IdentificazioneCliente", "userName", "u" & t, "password", "n" & t).Element("PRIMOACC").Value)
    End Sub

    <Fact>
    Public Sub Credentials_recovery_stores_and_returns_a_new_password()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Dim r = S.Xml("Recupero_Credenziali", "EMail", "cl" & t.ToLower() & "@cliente.test", "CodFisc", "CFCL" & t)
        Assert.Equal("1", r.Element("ISAUTH").Value)
        Dim pwd = r.Element("PWD").Value
        ' The generated password must be eight letters or digits and differ from the old one. The
        ' assertion that follows checks that it is the value now stored for the client.
        Assert.Matches("^[A-Za-z0-9]{8}$", pwd)
        Assert.NotEqual("p" & t, pwd)
        Assert.Equal(pwd, CStr(Scalar(S.Db, "SELECT Cliente_Pwd FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'")))
    End Sub

    <Fact>
    Public Sub Credentials_recovery_takes_the_email_as_typed_and_finds_staff_sharing_the_tax_code()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Anagrafica_Istruttori (Codice_Istruttore, Cognome, Nome, Email, Web_User, Web_Pwd, Codice_Fisc) VALUES ('IS" & t & "', 'ROSSI', 'MARIO', 'is" & t & "@palestra.test', 'i" & t & "', 'x" & t & "', 'CFCL" & t & "')")
        ' The mail address is sent with a leading space and different capitalisation, yet it must
        ' still find the client.
        Dim typed = S.Xml("Recupero_Credenziali", "EMail", " CL" & t & "@Cliente.Test", "CodFisc", "CFCL" & t)
        Assert.Equal("1", typed.Element("ISAUTH").Value)
        Assert.Equal("CL" & t, typed.Element("CODICE").Value)
        ' A staff member sharing the client's tax code is found by the staff member's own address,
        ' and the new password is written to Web_Pwd rather than to the client table.
        Dim staff = S.Xml("Recupero_Credenziali", "EMail", "is" & t & "@palestra.test", "CodFisc", "CFCL" & t)
        Assert.Equal("1", staff.Element("ISAUTH").Value)
        Assert.Equal("IS" & t, staff.Element("CODICE").Value)
        Assert.Equal(staff.Element("PWD").Value, CStr(Scalar(S.Db, "SELECT Web_Pwd FROM Anagrafica_Istruttori WHERE Codice_Istruttore='IS" & t & "'")))
    End Sub

    <Fact>
    Public Sub Web_registration_awaits_activation_then_confirmation_makes_the_client()
        Dim t = Tag()
        ' The client counter is reset to a known value so that registration can generate a new
        ' client code from it, checked below to start with CL.
        Exec(S.Db, "DELETE FROM Contatori WHERE Cd_Tipo=1")
        Exec(S.Db, "INSERT INTO Contatori (Cd_Tipo, Contatore, ContatoreN) VALUES (1, 'CLAAAA1', 0)")
        Dim r = S.Xml("Nuovo_Utente", "ID", "", "Cognome", "Neri", "Nome", "Paola", "Indirizzo", "Via Roma 2", "EMail", "neri" & t & "@cliente.test",
                      "Cellulare", "3339876543", "CodFisc", "NRIPLA" & t, "Citta", "Bologna", "Provincia", "BO", "Cap", "40100", "NoteD", "",
                      "Sesso", "F", "Data_Nascita", "01/02/1990", "Luogo_Nascita", "Bologna", "IDUtente", "n" & t, "PwdUtente", "q" & t, "Tipo_Prov", "1")
        Assert.Equal("1", r.Element("ESITO").Value)
        ' ATTIVAZ 1 means the registration waits for activation. The data sits in a
        ' Registrazioni_Web row with TipoOp 1 and no client exists yet.
        Assert.Equal("1", r.Element("ATTIVAZ").Value)
        Dim idWeb = CStr(Scalar(S.Db, "SELECT ID_Web FROM Registrazioni_Web WHERE TipoOp=1 AND Cliente_User='n" & t & "'"))
        Assert.NotNull(idWeb)

        Dim c = S.Xml("EMail_Conferma", "EMail", "neri" & t & "@cliente.test", "URL_Attiva", "http://127.0.0.1:8013/attiva.html", "Piattaforma", "APP")
        Assert.Equal("1", c.Element("MAIL").Element("ESITO_MAIL").Value)
        ' The activation link in the mail must carry the pending registration's ID_Web as cod.
        Assert.Contains("cod=" & idWeb, Site.MailsTo("neri" & t & "@cliente.test").Single().Replace("=" & vbCrLf, "").Replace("=3D", "="))

        ' Calling Nuovo_Utente with only the pending ID completes the registration. The client row
        ' is created with the surname uppercased, the pending row is deleted and the chosen
        ' credentials start working.
        Assert.Equal("1", S.Xml("Nuovo_Utente", "ID", idWeb, "Cognome", "", "Nome", "", "Indirizzo", "", "EMail", "", "Cellulare", "", "CodFisc", "",
                                "Citta", "", "Provincia", "", "Cap", "", "NoteD", "", "Sesso", "", "Data_Nascita", "", "Luogo_Nascita", "",
                                "IDUtente", "", "PwdUtente", "", "Tipo_Prov", "").Element("ESITO").Value)
        Dim code = CStr(Scalar(S.Db, "SELECT Codice_Cliente FROM Anagrafica_Clienti WHERE Cliente_User='n" & t & "'"))
        Assert.StartsWith("CL", code)
        Assert.Equal("NERI", CStr(Scalar(S.Db, "SELECT Cognome FROM Anagrafica_Clienti WHERE Codice_Cliente='" & code & "'")))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Registrazioni_Web WHERE ID_Web=" & idWeb)))
        Assert.Equal("1", S.Xml("IdentificazioneCliente", "userName", "n" & t, "password", "q" & t).Element("ISAUTH").Value)
    End Sub

    <Fact>
    Public Sub Registration_keeps_the_notes_without_a_city_and_gives_a_known_tax_code_its_web_account()
        Dim t = Tag()
        ' City, province and postcode are left empty on purpose, to show the notes are stored even
        ' without them.
        Dim reg = Function(cf As String, user As String, notes As String) S.Xml("Nuovo_Utente", "ID", "", "Cognome", "Bianchi", "Nome", "Luca", "Indirizzo", "Via Po 3",
                      "EMail", user & "@cliente.test", "Cellulare", "3331112222", "CodFisc", cf, "Citta", "", "Provincia", "", "Cap", "", "NoteD", notes,
                      "Sesso", "M", "Data_Nascita", "03/04/1985", "Luogo_Nascita", "", "IDUtente", user, "PwdUtente", "w" & t, "Tipo_Prov", "1")
        Assert.Equal("1", reg("BNCLCU" & t, "b" & t, "Allergico al lattice").Element("ESITO").Value)
        Assert.Equal("Allergico al lattice", CStr(Scalar(S.Db, "SELECT Notes FROM Registrazioni_Web WHERE TipoOp=1 AND Cliente_User='b" & t & "'")))
        ' A client of the centre without a web account registers with his tax code: the account goes to him.
        Exec(S.Db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Codice_Fisc) VALUES ('CK" & t & "', 'VERDI', 'ANNA', 'VRDNNA" & t & "')")
        ' The tax code already belongs to a client without a web account. The answer reports the
        ' code as already present, yet the new credentials are attached to that existing client,
        ' as the login that follows shows.
        Assert.Contains("già presente", reg("VRDNNA" & t, "v" & t, "").Element("ERRMSG").Value)
        Dim login = S.Xml("IdentificazioneCliente", "userName", "v" & t, "password", "w" & t)
        Assert.Equal("1", login.Element("ISAUTH").Value)
        Assert.Equal("CK" & t, login.Element("USERID").Value)
    End Sub

    ''' <summary>
    ''' Builds a Gestisci_Utente call. It sends the op and the client code, then all thirteen fields
    ''' in a fixed order, using "" for any field not named in the name/value pairs. For example,
    ''' Utente("5", code, "Pwd_new", "z") sends Pwd_new=z and twelve empty fields. An unpaired
    ''' trailing item is ignored.
    ''' </summary>
    Private Function Utente(op As String, code As String, ParamArray more As String()) As XElement
        Dim args As New List(Of String) From {"op", op, "Codice_Cliente", code}
        Dim values As New Dictionary(Of String, String)
        For i = 0 To more.Length - 2 Step 2
            values(more(i)) = more(i + 1)
        Next
        For Each n In {"Cognome", "Nome", "Indirizzo", "Citta", "Provincia", "Cap", "EMail", "Cellulare", "Cliente_User", "Cliente_Pwd", "ID", "Email_new", "Pwd_new"}
            args.Add(n) : args.Add(If(values.ContainsKey(n), values(n), ""))
        Next
        Return S.Xml("Gestisci_Utente", args.ToArray())
    End Function

    <Fact>
    Public Sub Account_email_change_waits_for_confirmation_and_password_change_checks_the_old_one()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        ' Changing the mail address through op 2 does not overwrite it: the old address stays in
        ' place and a TipoOp 2 pending row waits for confirmation.
        Dim r = Utente("2", "CL" & t, "Indirizzo", "VIA NUOVA 9", "Provincia", "BO", "Cap", "40100", "Cellulare", "3470000000", "Email_new", "nuova" & t & "@cliente.test")
        Assert.Equal("1", r.Element("ATTIVAZ").Value)
        Assert.Equal("cl" & t.ToLower() & "@cliente.test", CStr(Scalar(S.Db, "SELECT EMail FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'")))
        Dim idWeb = CStr(Scalar(S.Db, "SELECT ID_Web FROM Registrazioni_Web WHERE TipoOp=2 AND Codice_Cliente='CL" & t & "'"))
        ' The same completion call used for new registrations confirms the pending address change.
        Assert.Equal("1", S.Xml("Nuovo_Utente", "ID", idWeb, "Cognome", "", "Nome", "", "Indirizzo", "", "EMail", "", "Cellulare", "", "CodFisc", "",
                                "Citta", "", "Provincia", "", "Cap", "", "NoteD", "", "Sesso", "", "Data_Nascita", "", "Luogo_Nascita", "",
                                "IDUtente", "", "PwdUtente", "", "Tipo_Prov", "").Element("ESITO").Value)
        Assert.Equal("nuova" & t & "@cliente.test", CStr(Scalar(S.Db, "SELECT EMail FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'")))
        Assert.Equal("VIA NUOVA 9", Utente("1", "CL" & t).Element("INDIRIZZO").Value)

        ' The password change fails with ESITO 0 and leaves the stored password untouched when the
        ' old password does not match.
        Assert.Equal("0", Utente("5", "CL" & t, "Cliente_Pwd", "sbagliata", "Pwd_new", "z" & t).Element("ESITO").Value)
        Assert.Equal("p" & t, CStr(Scalar(S.Db, "SELECT Cliente_Pwd FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'")))
        Assert.Equal("1", Utente("5", "CL" & t, "Cliente_Pwd", "p" & t, "Pwd_new", "z" & t).Element("ESITO").Value)
        Assert.Equal("z" & t, CStr(Scalar(S.Db, "SELECT Cliente_Pwd FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'")))
    End Sub

    <Fact>
    Public Sub Purchase_history_lists_paid_articles()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione) VALUES ('AR" & t & "', 'BORRACCIA " & t & "')")
        ' Only this sale has a Codice_Vendita. The second one has none and must not be listed, so
        ' exactly one VENDITA element is expected.
        Exec(S.Db, "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Data_Acquisto, Qta, Prezzo_Unitario, Totale, Sconto, Codice_Vendita) VALUES ('CL" & t & "', 'AR" & t & "', '2026-11-20', 1, 12.5, 12.5, 0, 'V" & t & "')")
        Exec(S.Db, "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Data_Acquisto, Qta, Prezzo_Unitario, Totale, Sconto) VALUES ('CL" & t & "', 'AR" & t & "', '2026-11-21', 1, 9, 9, 0)")
        Dim v = Utente("4", "CL" & t).Descendants("VENDITA").Single()
        Assert.Equal("BORRACCIA " & t, v.Element("DESVENDITA").Value)
        ' The amount is expected with a comma decimal separator and two decimals: 12.5 becomes
        ' "12,50".
        Assert.Equal("12,50", v.Element("IMPORTO").Value)
    End Sub

    <Fact>
    Public Sub Profile_update_keeps_the_phone_and_asks_to_confirm_a_new_email()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        ' The landline is not among the fields sent, so the update must keep the value set by
        ' AddClient while changing the address and mobile.
        Dim r = S.Xml("Gestisci_Utente_Web", "op", "2", "Codice_Cliente", "CL" & t, "Cognome", "ROSSI", "Nome", "MARIO", "Indirizzo", "VIA NUOVA 9",
                      "Citta", "", "Provincia", "BO", "Cap", "40100", "EMail", "cl" & t.ToLower() & "@cliente.test", "Cellulare", "3470000000",
                      "Cliente_User", "u" & t, "Cliente_Pwd", "p" & t, "ID", "", "Email_new", "", "Pwd_new", "")
        Assert.Equal("1", r.Element("ESITO").Value)
        Dim row = Table(S.Db, "SELECT Indirizzo, Cellulare, Telefono FROM Anagrafica_Clienti WHERE Codice_Cliente='CL" & t & "'").Rows(0)
        Assert.Equal("VIA NUOVA 9", CStr(row("Indirizzo")))
        Assert.Equal("3470000000", CStr(row("Cellulare")))
        Assert.Equal("0511234567", CStr(row("Telefono")))
        Dim p = S.Xml("Gestisci_Utente_Web", "op", "1", "Codice_Cliente", "CL" & t, "Cognome", "", "Nome", "", "Indirizzo", "", "Citta", "", "Provincia", "",
                      "Cap", "", "EMail", "", "Cellulare", "", "Cliente_User", "", "Cliente_Pwd", "", "ID", "", "Email_new", "", "Pwd_new", "")
        Assert.Equal("0511234567", p.Descendants("TELEFONO").Single().Value)
    End Sub

    <Fact>
    Public Sub Home_reports_the_client_and_rebuilds_his_convention_prices()
        Dim t = Tag()
        ' The convention is valid from 2000 to 2099 and gives a 10 percent discount on one tagged
        ' item. The client is linked to it through the extra column of AddClient.
        Exec(S.Db, "INSERT INTO Anagrafica_Convenzioni (ID_Conv, Descrizione, Data_Inizio, Data_Fine) VALUES (77, 'CRAL', '2000-01-01', '2099-12-31')")
        Exec(S.Db, "INSERT INTO Convenzioni_Righe (ID_Conv, Tipologia, Codice, Sconto, Importo_Sconto) VALUES (77, 1, 'ABB" & t & "', 10, 0)")
        AddClient("CL" & t, "u" & t, "p" & t, "ID_Conv=77")
        Dim r = S.Xml("CaricaNominativo", "clienteId", "CL" & t)
        Assert.Equal("1", r.Element("ESITO").Value)
        Assert.Equal("1", r.Element("CONV").Value)
        ' Loading the client rebuilds the client's convention prices as Modalita 2 rows, carrying
        ' the discount from the convention row.
        Assert.Equal(10.0, Num(Scalar(S.Db, "SELECT Sconto FROM wTmp_PromoWeb_SQL WHERE Modalita=2 AND Codice_Cliente='CL" & t & "' AND Codice='ABB" & t & "'")))
        ' Once the link is removed, the same call must report CONV 0.
        Exec(S.Db, "UPDATE Anagrafica_Clienti SET ID_Conv=0 WHERE Codice_Cliente='CL" & t & "'")
        Assert.Equal("0", S.Xml("CaricaNominativo", "clienteId", "CL" & t).Element("CONV").Value)
    End Sub

    <Fact>
    Public Sub Questionnaire_is_started_answered_and_then_finished()
        Dim t = Tag()
        ' Derives a numeric id from the tag, used for the questionnaire, its question and its
        ' answer set. For example, a hash of -123456789 gives 123456789 mod 100000 = 56789, plus
        ' 1000 = 57789.
        Dim q = CInt(Math.Abs(t.GetHashCode()) Mod 100000) + 1000
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Anagrafica_Questionari_Q (Cd_Q, Descrizi, Attivo) VALUES (" & q & ", 'Gradimento " & t & "', -1)")
        Exec(S.Db, "INSERT INTO Anagrafica_Domande_Q (Cd_Domanda, Descrizi) VALUES (" & q & ", 'Ti piace la sala?')")
        Exec(S.Db, "INSERT INTO Anagrafica_Questionari_Righe_Q (Cd_Q, Cd_Domanda, Cd_Risposta, Ord) VALUES (" & q & ", " & q & ", " & q & ", 1)")
        Exec(S.Db, "INSERT INTO Anagrafica_Risposte_Righe_Q (Cd_Risposta, Des_Risposta, Val_Risposta) VALUES (" & q & ", 'Molto', 5)")
        Dim args = Function(op As String, dom As String, v As String) New String() {"op", op, "Cliente", "CL" & t, "Cd_Q", CStr(q), "ID_Domanda", dom, "Val_Risposta", v, "Notes", "ok"}
        ' Op 0 lists the questionnaire and op 1 returns its question with the answer value 5. Op 2
        ' stores the answer for the returned question id.
        Assert.Contains("Gradimento " & t, S.CallOp("Gestione_Questionari", args("0", "", "")))
        Dim d = S.Xml("Gestione_Questionari", args("1", "", ""))
        Dim idDom = d.Descendants("IDDOM").First().Value
        Assert.Equal("5", d.Descendants("VALRISP").First().Value)
        Assert.Equal("1", S.Xml("Gestione_Questionari", args("2", idDom, "5")).Element("ESITO").Value)
        Assert.Equal(5.0, Num(Scalar(S.Db, "SELECT Val_Risposta FROM Gestione_Questionari_Risposte_Q WHERE ID_Domanda=" & idDom)))
        ' After the only question is answered, op 1 must return no question id that is non-empty.
        Assert.Empty(S.Xml("Gestione_Questionari", args("1", "", "")).Descendants("IDDOM").Where(Function(e) e.Value <> ""))
    End Sub

    <Fact>
    Public Sub Member_card_lists_contacts_and_running_memberships()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Gest_Sosp_Web) VALUES ('AB" & t & "', 'OPEN', -1)")
        Exec(S.Db, "INSERT INTO Gestione_Iscrizioni (Codice_Iscrizione, Codice_Cliente, Codice_Abbonamento, Descrizione, Data_Inizio, Data_Fine, Scaduta) VALUES ('IS" & t & "', 'CL" & t & "', 'AB" & t & "', 'OPEN ANNUALE " & t & "', '2026-01-01', '2099-12-31', 0)")
        ' An expired membership is added beside the running one, so the single ABBONAMENTO element
        ' proves that expired memberships are left out.
        Exec(S.Db, "INSERT INTO Gestione_Iscrizioni (Codice_Iscrizione, Codice_Cliente, Codice_Abbonamento, Descrizione, Data_Inizio, Data_Fine, Scaduta) VALUES ('IX" & t & "', 'CL" & t & "', 'AB" & t & "', 'SCADUTO " & t & "', '2020-01-01', '2020-12-31', -1)")
        Dim r = S.Xml("SchedaCliente", "clienteId", "CL" & t)
        Assert.Equal("1", r.Element("ESITO").Value)
        Assert.Equal("0511234567", r.Descendants("TELEFONO").First().Value)
        Dim abb = r.Descendants("ABBONAMENTO").Single()
        Assert.Equal("OPEN ANNUALE " & t, abb.Element("DESC").Value)
        Assert.Equal("31/12/2099", abb.Element("DATAFINE").Value)
        Assert.Equal("1", abb.Element("GESTSOSP").Value)
    End Sub

    <Fact>
    Public Sub Partner_and_offer_clicks_are_counted_once_per_client()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Partner_WebCom (Nome_Partner, Descrizi, Attivo, Click_WebCom) VALUES ('Ottica " & t & "', 'sconti', -1, 0)")
        ' MAX(ID) picks the row just inserted, whose id the test does not know in advance.
        Dim idp = CStr(Scalar(S.Db, "SELECT MAX(ID) FROM Partner_WebCom"))
        Exec(S.Db, "INSERT INTO Partner_Offerte_WebCom (ID_Partner, Titolo_Offerta, Descrizi, DaData, AData, Click_WebCom) VALUES (" & idp & ", 'Occhiali -20%', 'x', '2000-01-01', '2099-12-31', 0)")
        Dim ido = CStr(Scalar(S.Db, "SELECT MAX(ID) FROM Partner_Offerte_WebCom"))
        Dim args = Function(op As String) New String() {"op", op, "Cliente", "CL" & t, "ID_Partner", idp, "ID_Offerta", ido}
        Assert.Contains("Ottica " & t, S.CallOp("Gestione_Partner", args("1")))
        Assert.Equal("Occhiali -20%", S.Xml("Gestione_Partner", args("2")).Descendants("NOMEOFFERTA").Single().Value)
        ' Op 3 is called twice and op 4 once. Afterwards the partner counter reads 2 and the offer
        ' counter reads 1. The client has a single Tipologia 5 row in Clienti_WebCom, whose
        ' counter reads 2.
        S.CallOp("Gestione_Partner", args("3"))
        S.CallOp("Gestione_Partner", args("3"))
        S.CallOp("Gestione_Partner", args("4"))
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Click_WebCom FROM Partner_WebCom WHERE ID=" & idp)))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Click_WebCom FROM Partner_Offerte_WebCom WHERE ID=" & ido)))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Clienti_WebCom WHERE Tipologia=5 AND Codice_Cliente='CL" & t & "'")))
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Click_WebCom FROM Clienti_WebCom WHERE Tipologia=5 AND Codice_Cliente='CL" & t & "'")))
    End Sub

    <Fact>
    Public Sub Communications_are_listed_and_marked_read()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Clienti_WebCom (Codice_Cliente, Tipologia, Testo_WebCom, Letto, Data_Reg, Data_Inizio, Data_Fine) VALUES ('CL" & t & "', 2, 'Orari festivi', 0, '2026-12-01', '2000-01-01', '2099-12-31')")
        Dim id = CInt(Scalar(S.Db, "SELECT MAX(ID) FROM Clienti_WebCom WHERE Codice_Cliente='CL" & t & "'"))
        Assert.Contains("Orari festivi", S.CallOp("Carica_WebMobile", "op", "2", "Clienteid", "CL" & t))
        ' Marking the communication read by its id must set Letto to 1.
        Assert.Equal("1", S.Xml("Lettura_WebMobile", "op", "1", "Id", CStr(id)).Element("ESITO").Value)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Letto FROM Clienti_WebCom WHERE ID=" & id)))
    End Sub

    <Fact>
    Public Sub Video_click_is_counted_and_feedback_stored()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Video_WebCom (Titolo_Video, Descrizione, VideoLink, Attivo, Click_WebCom, Data_Reg) VALUES ('Stretching " & t & "', 'x', 'http://video/1', -1, 0, '2026-01-01')")
        Dim idv = CInt(Scalar(S.Db, "SELECT MAX(ID) FROM Video_WebCom"))
        Assert.Contains("Stretching " & t, S.CallOp("Gestione_Video", "op", "1", "Cliente", "CL" & t, "ID_Video", ""))
        ' Op 2 with the video id must add one click to the video's counter, which starts at 0.
        Assert.Equal("1", S.Xml("Gestione_Video", "op", "2", "Cliente", "CL" & t, "ID_Video", CStr(idv)).Element("ESITO").Value)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Click_WebCom FROM Video_WebCom WHERE ID=" & idv)))
        ' The feedback value sent as text must be stored numerically for the client in
        ' Feedback_Analisi.
        Assert.Equal("1", S.Xml("Registra_Feedback", "Cliente", "CL" & t, "Attivita", "CO" & t, "ID_Feed", "3", "FeedB", "4").Element("ESITO").Value)
        Assert.Equal(4.0, Num(Scalar(S.Db, "SELECT FeedB FROM Feedback_Analisi WHERE Codice_Cliente='CL" & t & "'")))
    End Sub

End Class
