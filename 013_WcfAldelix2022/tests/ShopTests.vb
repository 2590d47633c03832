' Groups G-K of the web service through the web host, on a database of their own: web shop cart and money card,
' tickets, video on demand, the staff app and the manager dashboards.

Public Class ShopTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' xUnit builds one Site for the whole class and passes it to every test, so database rows
    ''' persist between tests; tags and the resets in Settings keep the tests apart.
    ''' </summary>
    Private ReadOnly S As Site

    Public Sub New(site As Site)
        S = site
    End Sub

    ''' <summary>
    ''' The first six hex digits of a new GUID, upper-cased (e.g. "3F9A0C"), are appended to each
    ''' code a test inserts to keep its rows apart from other tests' rows.
    ''' </summary>
    Private Shared Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
    End Function

    ''' <summary>A number read back from the database.</summary>
    Private Shared Function Num(v As Object) As Double
        ' Invariant culture reads text such as "32.5" with a dot decimal whatever the machine's
        ' culture; numeric column values convert directly.
        Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Quoted ISO form: 3 Feb 2027 gives '2027-02-03', ready to splice into SQL text.
    ''' </summary>
    Private Shared Function SqlDate(d As Date) As String
        Return "'" & d.ToString("yyyy-MM-dd") & "'"
    End Function

    ''' <summary>
    ''' Statements run in the order given, so later ones may rely on rows the earlier ones wrote.
    ''' </summary>
    Private Sub Seed(ParamArray sql As String())
        For Each q In sql
            Exec(S.Db, q)
        Next
    End Sub

    ''' <summary>The one settings row the service reads, with the given columns set; and the centre's name and e-mail.</summary>
    Private Sub Settings(columns As String, values As String)
        ' Rebuilds the settings row from scratch, with seven flags at 0 and the caller's columns
        ' and values appended after them: Settings("Biglietti_Giorni", "30") adds that column with
        ' 30 after the seven zeros, and empty strings add nothing. Both strings must list the same
        ' number of items. Service Pay keys left out become empty text instead of NULL. The centre
        ' and issuer tables are reset too, leaving issuer 1 as the only default, with a merchant
        ' code that includes S.Db.
        Seed("DELETE FROM Impostazioni_Funzionamento",
             "INSERT INTO Impostazioni_Funzionamento (DB_Unico, Vendite_Singole, Canc_Web, Carrello_Registra_Web, Limite_Web, Giorni_Riac, Giorni_Rinnovo" & If(columns = "", "", ", " & columns) &
             ") VALUES (0, 0, 0, 0, 0, 0, 0" & If(values = "", "", ", " & values) & ")",
             "UPDATE Impostazioni_Funzionamento SET APIKey_ServicePay='' WHERE APIKey_ServicePay IS NULL",
             "UPDATE Impostazioni_Funzionamento SET SecretKey_ServicePay='' WHERE SecretKey_ServicePay IS NULL",
             "DELETE FROM Impostazioni_Palestra",
             "INSERT INTO Impostazioni_Palestra (Palestra, Email, Telefono) VALUES ('PALESTRA', 'centro@palestra.test', '051123456')",
             "DELETE FROM Anagrafica_Intestazioni_FA",
             "INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Descrizione, [Default], Merchant_ServicePay) VALUES (1, 'SOCIETA UNO', -1, 'MERCH-" & S.Db & "')")
    End Sub

    Private Sub Client(code As String)
        Seed("INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, EMail, Cliente_User, Cliente_Pwd, Codice_Fisc, Indirizzo, Stato) VALUES ('" & code & "', 'ROSSI', 'MARIO', '" &
             code.ToLower() & "@cliente.test', 'u" & code & "', 'p" & code & "', 'CF" & code & "', 'VIA ROMA 1', 1)")
    End Sub

    ' ---------------------------------------------------------------- G. web shop cart and money card

    <Fact>
    Public Sub Price_list_and_item_summary_apply_the_client_promotion()
        ' The card type id is the tag's hash folded into 1 to 100000, giving each test its own
        ' key.
        Dim t = Tag(), cli = "CL" & t, mc = (Math.Abs(t.GetHashCode()) Mod 100000) + 1
        Settings("", "")
        Client(cli)
        ' Seeds a 300 membership lasting 365 days, a 12.50 article, a card type offering top-ups
        ' of 50 and 100 (T3 to T5 at 0), and a client promotion of 10 on the membership, which the
        ' expected 270 shows is a percentage.
        Seed("INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Costo_Abbonamento, Attivo, Web, Note_Web, Periodo_Attivazione, Vendita_Esclusiva, Limite_Web) VALUES ('AB" & t & "', 'ANNUALE', 300, -1, -1, 'sala e corsi', 365, 0, 0)",
             "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo, Web, Limite_Web) VALUES ('AR" & t & "', 'BORRACCIA', 12.5, -1, -1, 0)",
             "INSERT INTO Tabella_MoneyCard (ID_TipoMC, Descrizi, Cd_Iva, Attivo, Web_List, Vendita, T1, T2, T3, T4, T5) VALUES (" & mc & ", 'CARD " & t & "', 1, -1, -1, -1, 50, 100, 0, 0, 0)",
             "INSERT INTO wTmp_PromoWeb_SQL (Codice_Cliente, Modalita, Tipo_Promo, Codice_Promo, Tipologia, Codice, Sconto, Importo_Sconto, Vendite, Inizio, Notes) VALUES ('" & cli & "', 1, 0, 'PR" & t & "', 1, 'AB" & t & "', 10, 0, 0, '2026-01-01', 'sconto')")

        ' The list groups memberships, articles and card top-ups under separate elements; IDCentro
        ' is left empty.
        Dim list = S.Xml("Carrello_Vendite", "Cliente", cli, "IDCentro", "")
        Assert.Equal("1", list.Element("ESITO").Value)
        Dim abb = list.Element("ABBONAMENTI").Descendants("ABBONAMENTO").Single(Function(x) x.Element("CODICE").Value = "AB" & t)
        ' 300 less 10% gives 270, while IMPORTOLIST keeps the list price; amounts come back with a
        ' comma decimal and two places.
        Assert.Equal("270,00", abb.Element("IMPORTO").Value)
        Assert.Equal("300,00", abb.Element("IMPORTOLIST").Value)
        Assert.Equal("12,50", list.Element("ARTICOLI").Descendants("ARTICOLO").Single(Function(x) x.Element("CODICE").Value = "AR" & t).Element("IMPORTO").Value)
        Dim topUps = list.Element("RICARICHE").Descendants("GRUPPO").Single(Function(g) g.Element("DESGRUPPO").Value = "CARD " & t).Elements("RICARICA").Select(Function(x) x.Element("IMPORTO").Value).ToList()
        ' Ordering by length and then by descending text puts "100,00" before "50,00", so the
        ' check does not depend on the order the top-ups come back in; the zero amounts T3 to T5
        ' must not appear.
        Assert.Equal({"100,00", "50,00"}, topUps.OrderByDescending(Function(x) x.Length).ThenByDescending(Function(x) x))
        ' The top-up's code is stored as a float into a text column: SQL Server's text of it is the plain number.
        Assert.Equal(CStr(mc), list.Element("RICARICHE").Descendants("RICARICA").First().Element("CODICE").Value)

        ' The summary applies the same promotion to the 300 passed in, giving 270.
        Assert.Equal("270,00", S.Xml("Carrello_Vendite_Riepilogo", "Tipo", "1", "Codice", "AB" & t, "Cliente", cli, "Importo", "300").Element("IMPORTO").Value)
        Dim dates = S.Xml("Carrello_Vendite_Riepilogo_Date", "Tipo", "1", "Codice", "AB" & t, "Cliente", cli)
        ' Start is today and end is today plus Periodo_Attivazione, 365 days, both as dd/MM/yyyy.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), dates.Element("DATAI").Value)
        Assert.Equal(Date.Today.AddDays(365).ToString("dd/MM/yyyy"), dates.Element("DATAF").Value)
    End Sub

    <Fact>
    Public Sub Membership_for_new_clients_only_is_refused_to_a_returning_client()
        Dim t = Tag()
        Settings("", "")
        Client("CN" & t)
        Client("CR" & t)
        ' AN is sold only to new clients (Vendita_Esclusiva 1). CN has no membership, while CR had
        ' AO, which ended and expired in 2025.
        Seed("INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Costo_Abbonamento, Attivo, Web, Vendita_Esclusiva, Pass, Limite_Web) VALUES ('AN" & t & "', 'SOLO NUOVI', 100, -1, -1, 1, 0, 0)",
             "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Costo_Abbonamento, Attivo, Web, Vendita_Esclusiva, Pass, Limite_Web) VALUES ('AO" & t & "', 'ANNUALE', 300, -1, -1, 0, 0, 0)",
             "INSERT INTO Gestione_Iscrizioni (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Descrizione, Data_Inizio, Data_Fine, Scaduta, Data_Scadenza) VALUES ('CR" & t & "', 'IO" & t & "', 'AO" & t & "', 'ANNUALE', '2025-01-01', '2025-12-31', -1, '2025-12-31')")
        ' The lambda runs the same summary for the client it is given, so the two calls differ
        ' only in the client's history.
        Dim sell = Function(cli As String) S.Xml("Carrello_Vendite_Riepilogo", "Tipo", "1", "Codice", "AN" & t, "Cliente", cli, "Importo", "100")
        Dim newClient = sell("CN" & t)
        Assert.Equal("1", newClient.Element("ESITO").Value)
        Assert.Equal("100,00", newClient.Element("IMPORTO").Value)
        Dim returning = sell("CR" & t)
        ' CR's expired membership is enough to refuse the sale, with a message naming NUOVI.
        Assert.Equal("0", returning.Element("ESITO").Value)
        Assert.Contains("NUOVI", returning.Element("ERRMSG").Value)
    End Sub

    <Fact>
    Public Sub Membership_for_renewals_only_is_refused_while_the_running_one_is_far_from_its_end()
        Dim t = Tag()
        Settings("", "")
        ' Renewal window of 30 days; AR is sold only as a renewal (Vendita_Esclusiva 2).
        Seed("UPDATE Impostazioni_Funzionamento SET Giorni_Rinnovo=30",
             "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Costo_Abbonamento, Attivo, Web, Vendita_Esclusiva, Pass, Limite_Web) VALUES ('AR" & t & "', 'SOLO RINNOVI', 250, -1, -1, 2, 0, 0)")
        ' CV's running membership ends in 10 days, inside the 30-day window; CF's ends in 90 days,
        ' outside it.
        For Each c In {New With {.Code = "CV" & t, .Fine = Date.Today.AddDays(10)}, New With {.Code = "CF" & t, .Fine = Date.Today.AddDays(90)}}
            Client(c.Code)
            Seed("INSERT INTO Gestione_Iscrizioni (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Descrizione, Data_Inizio, Data_Fine, Scaduta) VALUES ('" & c.Code & "', 'I" & c.Code &
                 "', 'AR" & t & "', 'SOLO RINNOVI', '2025-01-01', " & SqlDate(c.Fine) & ", 0)")
        Next
        Dim sell = Function(cli As String) S.Xml("Carrello_Vendite_Riepilogo", "Tipo", "1", "Codice", "AR" & t, "Cliente", cli, "Importo", "250")
        Assert.Equal("1", sell("CV" & t).Element("ESITO").Value)
        Dim early = sell("CF" & t)
        ' CF is 60 days too early to renew (90 - 30), so the summary refuses with a message naming
        ' RINNOVO.
        Assert.Equal("0", early.Element("ESITO").Value)
        Assert.Contains("RINNOVO", early.Element("ERRMSG").Value)
    End Sub

    <Fact>
    Public Sub Membership_goes_into_the_cart_with_its_dates_and_is_removed_from_it()
        Dim t = Tag(), cli = "CL" & t
        Settings("Canc_Web", "30")
        Client(cli)
        ' A 150 membership lasting 90 days.
        Seed("INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Costo_Abbonamento, Attivo, Web, Periodo_Attivazione, Vendita_Esclusiva, Limite_Web) VALUES ('AB" & t & "', 'TRIMESTRALE', 150, -1, -1, 90, 0, 0)")
        ' Confirming puts the membership in the cart starting on DataRif, today, so it ends today
        ' plus 90 days.
        Dim put = S.Xml("Carrello_Vendite_Conferma", "Tipo", "1", "Codice", "AB" & t, "Cliente", cli, "DataRif", Date.Today.ToString("dd/MM/yyyy"), "Importo", "150")
        Assert.Equal("1", put.Element("ESITO").Value)
        ' Single() requires the client's cart to hold exactly this one line.
        Dim line = S.Xml("Carrello_Vendite_Visualizza", "Clienteid", cli).Descendants("OGGETTO").Single()
        Assert.Equal("1", line.Element("TIPO").Value)
        Assert.Equal("150,00", line.Element("IMPORTO").Value)
        ' The description carries the end date: starting 03/02/2027, it would read al 04/05/2027.
        Assert.Contains("al " & Date.Today.AddDays(90).ToString("dd/MM/yyyy"), line.Element("DESC").Value)
        Assert.Equal("1", line.Element("FLAGCANC").Value)

        ' The removal names the line by the ID and CODICE the cart view returned, so it has to
        ' follow the view.
        Dim gone = S.Xml("Carrello_Vendite_Elimina", "Cliente", cli, "Tipo", "1", "ID", line.Element("ID").Value, "Codice", line.Element("CODICE").Value)
        Assert.Equal("1", gone.Element("ESITO").Value)
        Assert.Equal("TRIMESTRALE", gone.Element("DESVENDITA").Value)
        ' Removing deletes the Gestione_Iscrizioni row the confirm wrote and logs its description
        ' in Log_Operatore; the cart view is then empty.
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_Iscrizioni WHERE Codice_Cliente='" & cli & "'")))
        Assert.Equal("TRIMESTRALE", CStr(Scalar(S.Db, "SELECT Descrizi FROM Log_Operatore WHERE Codice_Cliente='" & cli & "'")))
        Assert.Empty(S.Xml("Carrello_Vendite_Visualizza", "Clienteid", cli).Descendants("OGGETTO"))
    End Sub

    <Fact>
    Public Sub Service_Pay_checkout_stages_the_sale_at_Service_Pay_mails_the_client_and_shows_in_the_history()
        Dim t = Tag(), cli = "CL" & t
        ' Service Pay keys, merchant and an endpoint on the local host, with all four EasyP flags
        ' on; the cart view is then expected to report EASYP 1.
        Settings("APIKey_ServicePay, SecretKey_ServicePay, Merchant_ServicePay, URL_ServicePay, EasyP_Abb, EasyP_Art, EasyP_Pac, EasyP_MC",
                 "'KEY-1', '0123456789abcdef', 'MERCH', 'http://127.0.0.1:18000/servicepay/', -1, -1, -1, -1")
        Client(cli)
        ' Payment type 7 (Tipo_Integrazione 2) is the only one left, and the cart holds one 20
        ' article line not yet done or paid.
        Seed("DELETE FROM Tabella_Pagamento",
             "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Attivo, Tipo_Integrazione) VALUES (7, 'SERVICE PAY', -1, 2)",
             "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo, Web, Limite_Web) VALUES ('AR" & t & "', 'TELO " & t & "', 20, -1, -1, 0)",
             "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Prezzo_Unitario, Qta, Totale, Data_Acquisto, Sconto, Web_Pren, Fatto, Pagato, Cd_Intestazione) VALUES ('" & cli & "', 'AR" & t & "', 20, 1, 20, " & SqlDate(Date.Today) & ", 0, 1, 0, 0, 1)")
        Assert.Equal("1", S.Xml("Carrello_Vendite_Visualizza", "Clienteid", cli).Element("EASYP").Value)

        ' op 1 checks out through Service Pay: the payment must get a positive Service Pay id, the
        ' sale must record 20, one mail goes to the client and the sale appears in the history.
        Dim r = S.Xml("Carrello_Vendite_Regolarizza", "op", "1", "Cliente", cli)
        Assert.Equal("1", r.Element("PAGAMENTO").Element("ESITO").Value)
        Assert.True(Num(Scalar(S.Db, "SELECT ID_ServicePay FROM Gestione_Pagamenti WHERE Codice_Cliente='" & cli & "'")) > 0)
        Assert.Equal(20, Num(Scalar(S.Db, "SELECT Importo FROM Gestione_Vendite WHERE Codice_Cliente='" & cli & "'")))
        Assert.Contains("Conferma attivazione procedura di pagamento", Site.MailsTo(cli.ToLower() & "@cliente.test").Single())
        Dim sale = S.Xml("Carrello_Vendite_Storico", "Cliente", cli).Element("VENDITA")
        Assert.Equal("20,00", sale.Element("IMPORTOTOT").Value)
        ' The history shows the article's description, which carries the tag, so it can only match
        ' this test's sale.
        Assert.Equal("TELO " & t, sale.Element("OGGETTO").Element("DESOGGETTO").Value)
    End Sub

    <Fact>
    Public Sub Money_card_checkout_is_refused_beyond_the_card_credit_and_the_card_lists_its_movements()
        ' Card and card type share the derived number; the card holds 30, while the cart holds one
        ' 45 article, 15 beyond the credit.
        Dim t = Tag(), cli = "CL" & t, card = (Math.Abs(t.GetHashCode()) Mod 100000) + 1
        Settings("", "")
        Client(cli)
        Seed("INSERT INTO Tabella_MoneyCard (ID_TipoMC, Descrizi, Cd_Iva, Attivo, Web_List, Vendita, T1, T2, T3, T4, T5) VALUES (" & card & ", 'CARD', 1, -1, 0, 0, 0, 0, 0, 0, 0)",
             "INSERT INTO Gestione_MoneyCard (Cd_MoneyCard, Codice_Cliente, ID_TipoMC, Importo, Importo_Usato, Importo_Omaggio, Data_Inizio) VALUES (" & card & ", '" & cli & "', " & card & ", 30, 0, 0, '2026-01-01')",
             "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo, Web, Limite_Web, Cd_IVA) VALUES ('AR" & t & "', 'ZAINO', 45, -1, -1, 0, 1)",
             "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Prezzo_Unitario, Qta, Totale, Data_Acquisto, Sconto, Web_Pren, Fatto, Pagato, Cd_Intestazione, Codice_Centro) VALUES ('" & cli & "', 'AR" & t & "', 45, 1, 45, " & SqlDate(Date.Today) & ", 0, 1, 0, 0, 1, 'C1')")
        Dim refused = S.Xml("Carrello_Vendite_Regolarizza", "op", "2", "Cliente", cli).Element("PAGAMENTO")
        ' A refusal must leave the card untouched (Importo_Usato 0) and the cart line not done
        ' (Fatto 0).
        Assert.Equal("0", refused.Element("ESITO").Value)
        Assert.Contains("Credito insufficiente", refused.Element("ERRMSG").Value)
        Assert.Equal(0, Num(Scalar(S.Db, "SELECT Importo_Usato FROM Gestione_MoneyCard WHERE Cd_MoneyCard=" & card)))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT Fatto FROM Gestione_Bar WHERE Codice_Cliente='" & cli & "'")))

        ' The card's history: its last top-up and what it paid.
        Seed("INSERT INTO Gestione_MoneyCard_Ricarica (Cd_MoneyCard, Codice_Cliente, Data_Ricarica, Last_Date, Importo, Ricarica_BE, Ricarica_Omaggio, Fatto, Web_Pren) VALUES (" & card & ", '" & cli & "', '2026-11-02', '1900-01-01 10:30:00', 30, 0, 0, -1, 0)")
        ' The top-up's generated ID is read back because the top-up movement below points at it
        ' through CodiceN and Codice2N.
        Dim topUp = CStr(Scalar(S.Db, "SELECT MAX(ID) FROM Gestione_MoneyCard_Ricarica WHERE Cd_MoneyCard=" & card))
        ' The first movement (Tipologia 9) is the 30 top-up. The second (Tipologia 13) is 12.50
        ' paid by the card for article AR<tag>, whose description ZAINO comes back as its causal.
        Seed("INSERT INTO PN_Movimenti (Cd_Transazione, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Tipologia, DareAvere, Importo, Importo_MC, Data_Mov, Ora_Mov, Pagato) VALUES (0, '" & cli & "', NULL, " & topUp & ", " & topUp & ", 9, 1, 30, 0, '2026-11-02', '1900-01-01 10:30:00', -1)",
             "INSERT INTO PN_Movimenti (Cd_Transazione, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Tipologia, DareAvere, Importo, Importo_MC, Data_Mov, Ora_Mov, Pagato) VALUES (0, '" & cli & "', 'AR" & t & "', " & card & ", 1, 13, 1, 12.5, 12.5, '2026-11-03', '1900-01-01 18:05:00', -1)")
        Dim m = S.Xml("Movimenti_MoneyCard", "Cliente", cli, "ID", CStr(card))
        Assert.Equal("1", m.Element("ESITO").Value)
        ' The top-up comes back as ULTIMARC with its date as dd/MM/yyyy, while MOVIMENTI holds the
        ' payment alone.
        Assert.Equal("02/11/2026", m.Element("ULTIMARC").Element("DATA").Value)
        Assert.Equal("RICARICA MONEY CARD", m.Element("ULTIMARC").Element("CAUSALE").Value)
        Dim paid = m.Element("MOVIMENTI").Elements("MOVIMENTO").Single()
        Assert.Equal("12,50", paid.Element("IMPORTO").Value)
        Assert.Equal("ZAINO", paid.Element("CAUSALE").Value)
    End Sub

    <Fact>
    Public Sub Service_Pay_checkout_that_Service_Pay_does_not_take_leaves_no_sale_and_no_open_payment()
        Dim t = Tag(), cli = "CL" & t
        ' Service Pay does not answer (nothing listens at its address).
        Settings("APIKey_ServicePay, SecretKey_ServicePay, Merchant_ServicePay, URL_ServicePay, EasyP_Abb, EasyP_Art, EasyP_Pac, EasyP_MC",
                 "'KEY-1', '0123456789abcdef', 'MERCH', 'http://127.0.0.1:9/servicepay/', -1, -1, -1, -1")
        Client(cli)
        Seed("DELETE FROM Tabella_Pagamento",
             "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Attivo, Tipo_Integrazione) VALUES (7, 'SERVICE PAY', -1, 2)",
             "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo, Web, Limite_Web) VALUES ('AR" & t & "', 'TELO " & t & "', 20, -1, -1, 0)",
             "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Prezzo_Unitario, Qta, Totale, Data_Acquisto, Sconto, Web_Pren, Fatto, Pagato, Cd_Intestazione) VALUES ('" & cli & "', 'AR" & t & "', 20, 1, 20, " & SqlDate(Date.Today) & ", 0, 1, 0, 0, 1)")
        ' op 1 fails when Service Pay cannot be reached, and the client must then have neither a
        ' sale nor a payment row.
        Dim r = S.Xml("Carrello_Vendite_Regolarizza", "op", "1", "Cliente", cli)
        Assert.Equal("0", r.Element("PAGAMENTO").Element("ESITO").Value)
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_Vendite WHERE Codice_Cliente='" & cli & "'")))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_Pagamenti WHERE Codice_Cliente='" & cli & "'")))
    End Sub

    <Fact>
    Public Sub Money_card_checkout_bills_an_article_without_issuer_to_the_default_one_and_the_receipt_names_each_issuer()
        Dim t = Tag(), cli = "CL" & t, card = (Math.Abs(t.GetHashCode()) Mod 100000) + 1
        Settings("", "")
        Client(cli)
        ' Issuer 2 is added next to default issuer 1; the 12.50 line has no issuer (NULL), the 20
        ' line names issuer 2, and the card holds 100.
        Seed("INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Descrizione, [Default]) VALUES (2, 'SOCIETA DUE', 0)",
             "INSERT INTO Tabella_MoneyCard (ID_TipoMC, Descrizi, Cd_Iva, Attivo, Web_List, Vendita, T1, T2, T3, T4, T5) VALUES (" & card & ", 'CARD', 1, -1, 0, 0, 0, 0, 0, 0, 0)",
             "INSERT INTO Gestione_MoneyCard (Cd_MoneyCard, Codice_Cliente, ID_TipoMC, Importo, Importo_Usato, Importo_Omaggio, Data_Inizio) VALUES (" & card & ", '" & cli & "', " & card & ", 100, 0, 0, '2026-01-01')",
             "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo, Web, Limite_Web, Cd_IVA) VALUES ('A1" & t & "', 'BORRACCIA', 12.5, -1, -1, 0, 1)",
             "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo, Web, Limite_Web, Cd_IVA) VALUES ('A2" & t & "', 'TELO', 20, -1, -1, 0, 1)",
             "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Prezzo_Unitario, Qta, Totale, Data_Acquisto, Sconto, Web_Pren, Fatto, Pagato, Cd_Intestazione, Codice_Centro) VALUES ('" & cli & "', 'A1" & t & "', 12.5, 1, 12.5, " & SqlDate(Date.Today) & ", 0, 1, 0, 0, NULL, 'C1')",
             "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Prezzo_Unitario, Qta, Totale, Data_Acquisto, Sconto, Web_Pren, Fatto, Pagato, Cd_Intestazione, Codice_Centro) VALUES ('" & cli & "', 'A2" & t & "', 20, 1, 20, " & SqlDate(Date.Today) & ", 0, 1, 0, 0, 2, 'C1')")
        Dim r = S.Xml("Carrello_Vendite_Regolarizza", "op", "2", "Cliente", cli)
        Assert.Equal("1", r.Element("PAGAMENTO").Element("ESITO").Value)
        ' Both lines are charged: 12.50 + 20 = 32.50 of the 100 credit.
        Assert.Equal(32.5, Num(Scalar(S.Db, "SELECT Importo_Usato FROM Gestione_MoneyCard WHERE Cd_MoneyCard=" & card)))
        ' One sale per issuer: the NULL line is billed to default issuer 1, so the ordered issuers
        ' read 1 and 2.
        Assert.Equal({"1", "2"}, Table(S.Db, "SELECT Cd_Intestazione FROM Gestione_Vendite WHERE Codice_Cliente='" & cli & "' ORDER BY Cd_Intestazione").Rows.Cast(Of DataRow)().Select(Function(x) CStr(x(0))))
        ' Dropping quoted-printable soft line breaks (an = at a line's end) rejoins names the mail
        ' body may have split across lines.
        Dim receipt = Site.MailsTo(cli.ToLower() & "@cliente.test").Single().Replace("=" & vbCrLf, "").Replace("=" & vbLf, "")
        Assert.Contains("SOCIETA UNO", receipt)
        Assert.Contains("SOCIETA DUE", receipt)
    End Sub

    ' ---------------------------------------------------------------- H. tickets

    ''' <summary>Area A&lt;t&gt; with one structure selling ticket BI&lt;t&gt; (10.00, one day) with room for the given number a day.</summary>
    Private Sub TicketArea(t As String, places As Integer)
        ' Validita 1 here carries no validity dates, and Durata 1 gives the ticket a length; later
        ' tests switch to Validita 2 with Valido_Da and Valido_A, or leave Durata NULL.
        Seed("INSERT INTO Anagrafica_Aree (Codice_Area, Descrizi) VALUES ('A" & t & "', 'PISCINA " & t & "')",
             "INSERT INTO Anagrafica_Strutture (Codice_Struttura, Descrizione, Codice_Area, Max_Biglietti, Attivo) VALUES ('ST" & t & "', 'VASCA', 'A" & t & "', " & places & ", -1)",
             "INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Descrizione_E, Codice_Struttura, EasyT, Validita, Tipo_Gestione, Importo, MaxClienti, Fascia_Ingresso, Cd_Iva, Emissione_Da, Emissione_A, TipoDurata, Durata) " &
             "VALUES ('BI" & t & "', 'INGRESSO', 'INGRESSO GIORNALIERO', 'ST" & t & "', -1, 1, 0, 10, 1, 0, '22', '1900-01-01 00:00:00', '1900-01-01 23:59:00', 1, 1)")
    End Sub

    Private Function Area(list As XElement, t As String) As XElement
        ' The list must contain exactly one AREA with code A<t>; Single() fails otherwise.
        Return list.Elements("AREA").Single(Function(a) a.Element("CODAREA").Value = "A" & t)
    End Function

    <Fact>
    Public Sub Tickets_are_bought_within_the_daily_capacity_and_paid_by_money_card()
        ' The day is three days ahead, and Easy_Ticket_MC names the card type seeded below, with
        ' 100 of credit.
        Dim t = Tag(), cli = "CL" & t, card = (Math.Abs(t.GetHashCode()) Mod 100000) + 1, day = Date.Today.AddDays(3).ToString("dd/MM/yyyy")
        Settings("Easy_Ticket_MC, Biglietti_Giorni", card & ", 30")
        Client(cli)
        TicketArea(t, 2)
        Seed("INSERT INTO Tabella_MoneyCard (ID_TipoMC, Descrizi, Cd_Iva, Attivo, Web_List, Vendita, T1, T2, T3, T4, T5) VALUES (" & card & ", 'CARD', 1, -1, 0, 0, 0, 0, 0, 0, 0)",
             "INSERT INTO Gestione_MoneyCard (Cd_MoneyCard, Codice_Cliente, ID_TipoMC, Importo, Importo_Usato, Importo_Omaggio, Data_Inizio) VALUES (" & card & ", '" & cli & "', " & card & ", 100, 0, 0, '2026-01-01')")

        ' With nothing sold, the day shows both places free, and the offer reports the client's
        ' card and its 100 credit.
        Dim offer = S.Xml("Elenco_Biglietti_Disp", "Cliente", cli, "Datarif", day)
        Assert.Equal("2", Area(offer, t).Element("BIGLIETTO").Element("DISP").Value)
        Assert.Equal(CStr(card), offer.Element("IDMC").Value)
        Assert.Equal("100,00", offer.Element("CREDITOMC").Value)

        ' One purchase line gives area, Fascia_Ingresso 0, ticket code, price 10 and an empty last
        ' field; doubling it buys two tickets for 20.
        Dim line = "[A" & t & "][0][BI" & t & "][10][]"
        ' V1 takes both of the day's two places, so V2, asking for one more, is refused and leaves
        ' no cart row.
        Assert.Equal("1", S.Xml("Registra_Transazione", "Cliente", cli, "Codice_Vendita", "V1" & t, "Datarif", day, "Stato", "1", "Importo", "20", "Acquisti", line & line).Element("ESITO").Value)
        Dim full = S.Xml("Registra_Transazione", "Cliente", cli, "Codice_Vendita", "V2" & t, "Datarif", day, "Stato", "1", "Importo", "10", "Acquisti", line)
        Assert.Equal("0", full.Element("ESITO").Value)
        Assert.Contains("disponibilità giornaliera", full.Element("ERRMSG").Value)
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Bigliettazione_Carrello WHERE Codice_Vendita='V2" & t & "'")))

        ' Code creditomc pays from the card whose number goes in EMail_PayP. The result must be
        ' two tickets with Importo_MC 10 each, 20 drawn from the card, one mail naming V1, and no
        ' place left that day.
        Dim paid = S.Xml("Pagamento_Transazione", "Cliente", cli, "Codice_Vendita", "V1" & t, "Codice_PayP", "creditomc", "EMail_PayP", CStr(card), "Importo_PayP", "100", "Data_PayP", Date.Today.ToString("dd/MM/yyyy"))
        Assert.Equal("1", paid.Element("PAGAMENTO").Element("ESITO").Value)
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_Biglietti WHERE Codice_Cliente='" & cli & "' AND Codice_Biglietto='BI" & t & "' AND Importo_MC=10")))
        Assert.Equal(20, Num(Scalar(S.Db, "SELECT Importo_Usato FROM Gestione_MoneyCard WHERE Cd_MoneyCard=" & card)))
        Assert.Contains("V1" & t, Site.MailsTo(cli.ToLower() & "@cliente.test").Single())
        Assert.Equal("0", Area(S.Xml("Elenco_Biglietti_Disp", "Cliente", cli, "Datarif", day), t).Element("BIGLIETTO").Element("DISP").Value)

        ' A payment failing on the cart's second ticket (a ticket type with no duration) writes nothing.
        Seed("INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Descrizione_E, Codice_Struttura, EasyT, Validita, Tipo_Gestione, Importo, MaxClienti, Fascia_Ingresso, Cd_Iva, Emissione_Da, Emissione_A, TipoDurata, Durata) " &
             "VALUES ('BN" & t & "', 'INGRESSO', 'SENZA DURATA', 'ST" & t & "', -1, 1, 0, 10, 1, 0, '22', '1900-01-01 00:00:00', '1900-01-01 23:59:00', 1, NULL)")
        ' V3, for the next day, pairs a valid BI ticket with BN, whose Durata is NULL; the cart is
        ' still accepted.
        Assert.Equal("1", S.Xml("Registra_Transazione", "Cliente", cli, "Codice_Vendita", "V3" & t, "Datarif", Date.Today.AddDays(4).ToString("dd/MM/yyyy"), "Stato", "1", "Importo", "20", "Acquisti", line & "[A" & t & "][0][BN" & t & "][10][]").Element("ESITO").Value)
        ' The raw answer must start with a PAGAMENTO whose ESITO is 0.
        Assert.StartsWith("<RISPO><PAGAMENTO><ESITO>0</ESITO>", S.CallOp("Pagamento_Transazione", "Cliente", cli, "Codice_Vendita", "V3" & t, "Codice_PayP", "creditomc", "EMail_PayP", CStr(card), "Importo_PayP", "80", "Data_PayP", Date.Today.ToString("dd/MM/yyyy")))
        ' The cart stays at Stato 1, no V3 ticket exists and the card still shows 20 used, so even
        ' BI, listed before BN, is not written.
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Stato FROM Bigliettazione_Carrello WHERE Codice_Vendita='V3" & t & "'")))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_Biglietti WHERE Codice_Vendita='V3" & t & "'")))
        Assert.Equal(20, Num(Scalar(S.Db, "SELECT Importo_Usato FROM Gestione_MoneyCard WHERE Cd_MoneyCard=" & card)))
    End Sub

    <Fact>
    Public Sub Running_dated_ticket_is_offered_in_the_generic_area_which_holds_only_structures_without_an_area()
        Dim t = Tag(), cli = "CL" & t, day = Date.Today.AddDays(3)
        Settings("Biglietti_Giorni", "30")
        Client(cli)
        TicketArea(t, 2)
        ' SG has no area and room for 3 a day; BG is a dated ticket valid from ten days ago to
        ' sixty days ahead, so it is running on the test day.
        Seed("INSERT INTO Anagrafica_Strutture (Codice_Struttura, Descrizione, Max_Biglietti, Attivo) VALUES ('SG" & t & "', 'PARCO', 3, -1)",
             "INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Descrizione_E, Codice_Struttura, EasyT, Validita, Valido_Da, Valido_A, Tipo_Gestione, Importo, MaxClienti, Fascia_Ingresso, Cd_Iva, Emissione_Da, Emissione_A, TipoDurata, Durata) " &
             "VALUES ('BG" & t & "', 'ESTATE', 'INGRESSO ESTATE', 'SG" & t & "', -1, 2, " & SqlDate(Date.Today.AddDays(-10)) & ", " & SqlDate(Date.Today.AddDays(60)) & ", 0, 8, 1, 0, '22', '1900-01-01 00:00:00', '1900-01-01 23:59:00', 1, 1)")
        ' One BG and one BI are already sold for that day.
        For Each sold In {"BG" & t, "BI" & t}
            Seed("INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Cliente, Data_Inizio, Scaduta) VALUES ('" & sold & "', '" & cli & "', " & SqlDate(day) & ", 0)")
        Next
        ' Structures without an area are offered under the generic area with code 000.
        Dim generic = S.Xml("Elenco_Biglietti_Disp", "Cliente", cli, "Datarif", day.ToString("dd/MM/yyyy")).Elements("AREA").Single(Function(a) a.Element("CODAREA").Value = "000")
        Dim ticket = generic.Elements("BIGLIETTO").Single(Function(b) b.Element("CODICE").Value = "BG" & t)
        ' BG's 3 places less the one sold give 2. BI belongs to area A<t>, so it is absent here
        ' and its sale does not reduce BG's count.
        Assert.Equal("2", ticket.Element("DISP").Value)
        Assert.DoesNotContain(generic.Elements("BIGLIETTO"), Function(b) b.Element("CODICE").Value = "BI" & t)
        ' Empty month and year must still answer ESITO 1.
        Assert.Equal("1", S.Xml("Calendario_Biglietti", "Mese", "", "Anno", "").Element("ESITO").Value)
    End Sub

    <Fact>
    Public Sub PayPal_payment_must_match_the_cart_and_an_unpaid_cart_can_be_cancelled()
        Dim t = Tag(), cli = "CL" & t, day = Date.Today.AddDays(5)
        ' Payment code 5 is named as PayPal's in the settings and recreated in Tabella_Pagamento;
        ' the area has room for 5 a day.
        Settings("Cd_Pagamento_PayPal, Biglietti_Giorni", "5, 30")
        Client(cli)
        TicketArea(t, 5)
        Seed("DELETE FROM Tabella_Pagamento WHERE Cd_Pagamento=5",
             "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Attivo, Tipo_Integrazione) VALUES (5, 'PAYPAL', -1, 0)")
        Dim line = "[A" & t & "][0][BI" & t & "][10][]"
        ' Carts P and X each hold one 10 ticket for the same day.
        For Each v In {"P", "X"}
            S.Xml("Registra_Transazione", "Cliente", cli, "Codice_Vendita", v & t, "Datarif", day.ToString("dd/MM/yyyy"), "Stato", "1", "Importo", "10", "Acquisti", line)
        Next
        ' The lambda pays cart P with a PayPal code carrying the tag and the given amount.
        Dim pay = Function(amount As String) S.Xml("Pagamento_Transazione", "Cliente", cli, "Codice_Vendita", "P" & t, "Codice_PayP", "PAY-" & t, "EMail_PayP", "paga@paypal.test", "Importo_PayP", amount, "Data_PayP", Date.Today.ToString("dd/MM/yyyy"))
        ' 9 against a cart of 10 is refused with a mismatch message; 10 succeeds, stores the
        ' PayPal code on the ticket and moves the cart to Stato 2.
        Assert.Contains("non coincide", pay("9").Element("PAGAMENTO").Element("ERRMSG").Value)
        Assert.Equal("1", pay("10").Element("PAGAMENTO").Element("ESITO").Value)
        Assert.Equal("PAY-" & t, CStr(Scalar(S.Db, "SELECT Codice_PayP FROM Gestione_Biglietti WHERE Codice_Cliente='" & cli & "'")))
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Stato FROM Bigliettazione_Carrello WHERE Codice_Vendita='P" & t & "'")))

        ' Cancelling the unpaid cart X removes its row.
        Assert.Equal("1", S.Xml("Annulla_Transazione", "Cliente", cli, "Codice_Vendita", "X" & t).Element("ESITO").Value)
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Bigliettazione_Carrello WHERE Codice_Vendita='X" & t & "'")))

        Dim cal = S.Xml("Calendario_Biglietti", "Mese", CStr(day.Month), "Anno", CStr(day.Year))
        Assert.Equal("1", cal.Element("ESITO").Value)
        ' Unlike the offer list, where DISP counted free places, the calendar shows DISP 1 for a
        ' day with four of five places still free.
        Assert.Equal("1", cal.Elements("GIORNO").Single(Function(g) g.Element("DATA").Value = day.ToString("dd/MM/yyyy")).Element("DISP").Value)
    End Sub

    <Fact>
    Public Sub Unpaid_ticket_cart_stops_holding_its_place_after_15_minutes()
        Dim t = Tag(), cli = "CL" & t, day = Date.Today.AddDays(4)
        Settings("Biglietti_Giorni", "30")
        Client(cli)
        TicketArea(t, 2)
        ' OLD was opened 20 minutes ago and NEW 5 minutes ago, both unpaid (Stato 1) with one
        ' ticket for the same day; the time is written on the 1900-01-01 base date the other time
        ' columns use.
        For Each c In {New With {.Code = "OLD" & t, .At = Date.Now.AddMinutes(-20)}, New With {.Code = "NEW" & t, .At = Date.Now.AddMinutes(-5)}}
            Seed("INSERT INTO Bigliettazione_Carrello (Codice_Cliente, Data_Vendita, Ora_Vendita, Codice_Vendita, Stato, Importo) VALUES ('" & cli & "', " & SqlDate(c.At) & ", '1900-01-01 " & c.At.ToString("HH:mm:ss") & "', '" & c.Code & "', 1, 10)",
                 "INSERT INTO Bigliettazione_Carrello_Dett (Codice_Vendita, Codice_Acquisto, Data_Validita, Importo, Codice_Area, Fascia_Ingresso) VALUES ('" & c.Code & "', 'BI" & t & "', " & SqlDate(day) & ", 10, 'A" & t & "', 0)")
        Next
        ' Capacity 2 less NEW's held place leaves 1, since OLD, past 15 minutes, no longer counts;
        ' reading the offer must also leave OLD at Stato 3 while NEW stays at 1.
        Assert.Equal("1", Area(S.Xml("Elenco_Biglietti_Disp", "Cliente", cli, "Datarif", day.ToString("dd/MM/yyyy")), t).Element("BIGLIETTO").Element("DISP").Value)
        Assert.Equal(3, CInt(Scalar(S.Db, "SELECT Stato FROM Bigliettazione_Carrello WHERE Codice_Vendita='OLD" & t & "'")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Stato FROM Bigliettazione_Carrello WHERE Codice_Vendita='NEW" & t & "'")))
    End Sub

    <Fact>
    Public Sub Daily_capacity_counts_tickets_valid_since_an_earlier_day_and_the_generic_area_only_its_own()
        Dim t = Tag(), cli = "CL" & t, day = Date.Today.AddDays(9).ToString("dd/MM/yyyy")
        Settings("Biglietti_Giorni", "30")
        Client(cli)
        TicketArea(t, 1)
        ' BI becomes a dated ticket valid since 2020 with one place a day; SG, without an area,
        ' gets its own one-place ticket BG.
        Seed("UPDATE Anagrafica_Biglietti SET Validita=2, Valido_Da='2020-01-01' WHERE Codice_Biglietto='BI" & t & "'",
             "INSERT INTO Anagrafica_Strutture (Codice_Struttura, Descrizione, Max_Biglietti, Attivo) VALUES ('SG" & t & "', 'SOLARIUM', 1, -1)",
             "INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Descrizione_E, Codice_Struttura, EasyT, Validita, Tipo_Gestione, Importo, MaxClienti, Fascia_Ingresso, Cd_Iva, Emissione_Da, Emissione_A, TipoDurata, Durata) " &
             "VALUES ('BG" & t & "', 'LAMPADA', 'LAMPADA', 'SG" & t & "', -1, 1, 0, 10, 1, 0, '22', '1900-01-01 00:00:00', '1900-01-01 23:59:00', 1, 1)")
        Dim buy = Function(code As String, line As String) S.Xml("Registra_Transazione", "Cliente", cli, "Codice_Vendita", code & t, "Datarif", day, "Stato", "1", "Importo", "10", "Acquisti", line)
        ' V1 takes BI's only place, so V2 is refused, even though BI's validity began years before
        ' the day.
        Assert.Equal("1", buy("V1", "[A" & t & "][0][BI" & t & "][10][]").Element("ESITO").Value)
        Assert.Contains("disponibilità giornaliera", buy("V2", "[A" & t & "][0][BI" & t & "][10][]").Element("ERRMSG").Value)
        ' BG in generic area 000 still has its place, so area A<t>'s sale does not use it up.
        Assert.Equal("1", buy("V3", "[000][0][BG" & t & "][10][]").Element("ESITO").Value)
    End Sub

    ' ---------------------------------------------------------------- I. video on demand

    <Fact>
    Public Sub Video_on_demand_login_needs_the_token_and_lists_the_folders_the_plan_opens()
        Dim t = Tag(), cli = "CL" & t
        Client(cli)
        ' Structure VD<t> is flagged for video on demand with a folder link; the client's
        ' membership running to 2099 opens it, with 4 of 10 sessions done.
        Seed("INSERT INTO Anagrafica_Strutture (Codice_Struttura, Descrizione, Attivo, Video_OnDemand, Link_Folder, Msg2_Web) VALUES ('VD" & t & "', 'YOGA', -1, -1, 'http://video.test/" & t & "/', 'Yoga a casa')",
             "INSERT INTO Gestione_Iscrizioni (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Descrizione, Data_Inizio, Data_Fine) VALUES ('" & cli & "', 'IS" & t & "', 'AB" & t & "', 'ANNUALE VIDEO', '2026-01-01', '2099-12-31')",
             "INSERT INTO Iscrizioni_Strutture (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Codice_Struttura, Data_Inizio, Data_Fine, Sedute, SeduteFatte, Scaduta, Tipologia) VALUES ('" & cli & "', 'IS" & t & "', 'AB" & t & "', 'VD" & t & "', '2026-01-01', '2099-12-31', 10, 4, 0, 1)")
        ' The lambda calls the login fresh each time, so the first call runs before a token is set
        ' and the later ones after.
        Dim login = Function(pwd As String) S.Xml("OnDemand_Login", "UserID", "u" & cli, "Pwd", pwd, "Token_Sessione", "S" & t)

        Settings("", "")
        ' Without Token_OnDemand the login is refused as not enabled.
        Assert.Contains("non abilitato", login("p" & cli).Element("ERRMSG").Value)

        Settings("Token_OnDemand", "'TOK" & t & "'")
        ' With a token set, the credentials Client derived authorise the client, and the answer
        ' echoes the token.
        Dim ok = login("p" & cli)
        Assert.Equal("1", ok.Element("ISAUTH").Value)
        Assert.Equal("TOK" & t, ok.Element("TOKENOD").Value)
        ' The folder carries the structure's link, the membership description and SeduteFatte as
        ' SEDUTEF.
        Dim folder = ok.Elements("FOLDER").Single(Function(f) f.Element("CODICEFOLDER").Value = "VD" & t)
        Assert.Equal("http://video.test/" & t & "/", folder.Element("LINKFOLDER").Value)
        Assert.Equal("ANNUALE VIDEO", folder.Element("DESABB").Value)
        Assert.Equal("4", folder.Element("SEDUTEF").Value)
        ' A wrong password gives ISAUTH 0; logout takes the client code and the session token used
        ' at login.
        Assert.Equal("0", login("wrong").Element("ISAUTH").Value)
        Assert.Equal("1", S.Xml("OnDemand_Logout", "Cliente", cli, "Token_Sessione", "S" & t).Element("ESITO").Value)
    End Sub

    ' ---------------------------------------------------------------- J. staff app

    <Fact>
    Public Sub Staff_adds_lists_and_deletes_a_manual_appointment_but_not_a_course_lesson()
        ' The seeded 18:00 PILATES entry is a course lesson (Manuale 0, Tipologia 2) on the fixed
        ' day 2027-02-03.
        Dim t = Tag(), inst = "IS" & t, day = "2027-02-03"
        Seed("INSERT INTO Anagrafica_Istruttori (Codice_Istruttore, Cognome, Nome, Indisponibile) VALUES ('" & inst & "', 'VERDI', 'LUCA', 0)",
             "INSERT INTO Agenda_Istruttore (Codice_Istruttore, Data_Appuntamento, DaOre, AOre, Codice2, Descrizione, IDProv, Tipologia, Sostituto, Manuale, ID_PivotPrenotazione) VALUES ('" & inst & "', '" & day & "', '1900-01-01 18:00:00', '1900-01-01 19:00:00', 'CS" & t & "', 'PILATES', 7, 2, 0, 0, 0)")
        Dim agenda = Function() S.Xml("Elenco_Attivita_Addetto", "op", "1", "addettoId", inst, "DataAttivita", "03/02/2027", "IDAgenda", "0")
        ' op 1 adds a manual 10:00 to 11:00 appointment.
        Assert.Equal("1", S.Xml("Ins_Canc_Appuntamento", "op", "1", "addettoId", inst, "DataAttivita", "03/02/2027", "oraInizio", "10:00", "oraFine", "11:00", "Descrizione", "Colloquio " & t, "IDAgenda", "0").Element("ESITO").Value)
        Dim items = agenda().Elements("ATTIVITA").ToList()
        ' Entries come back by start time, the 10:00 one before the 18:00 lesson; ADDETTO joins
        ' surname and name, and ENCANC is 1 for the manual entry and 0 for the lesson.
        Assert.Equal({"Colloquio " & t, "PILATES"}, items.Select(Function(a) a.Element("DESC").Value))
        Assert.Equal("10:00", items(0).Element("ORAINIZIO").Value)
        Assert.Equal("VERDI LUCA", items(0).Element("ADDETTO").Value)
        Assert.Equal({"1", "0"}, items.Select(Function(a) a.Element("ENCANC").Value))

        ' op 2 deletes by IDAgenda: deleting the lesson is refused, deleting the manual entry
        ' succeeds, and only PILATES is left.
        Dim lesson = S.Xml("Ins_Canc_Appuntamento", "op", "2", "addettoId", inst, "DataAttivita", "03/02/2027", "oraInizio", "", "oraFine", "", "Descrizione", "", "IDAgenda", items(1).Element("IDAGENDA").Value)
        Assert.Equal("0", lesson.Element("ESITO").Value)
        Assert.Equal("1", S.Xml("Ins_Canc_Appuntamento", "op", "2", "addettoId", inst, "DataAttivita", "03/02/2027", "oraInizio", "", "oraFine", "", "Descrizione", "", "IDAgenda", items(0).Element("IDAGENDA").Value).Element("ESITO").Value)
        Assert.Equal({"PILATES"}, agenda().Elements("ATTIVITA").Select(Function(a) a.Element("DESC").Value))
    End Sub

    <Fact>
    Public Sub Trainer_registers_and_cancels_the_attendance_of_a_booked_client()
        Dim t = Tag(), cli = "CL" & t, inst = "IS" & t, cs = "CS" & t
        ' Maps DayOfWeek (Sunday 0) to Monday 1 through Sunday 7: 2027-02-03 is a Wednesday, 3,
        ' giving (3 + 6) Mod 7 + 1 = 3.
        Dim day = New Date(2027, 2, 3), weekDay = ((CInt(day.DayOfWeek) + 6) Mod 7) + 1
        Settings("AnticipoPren", "0")
        Client(cli)
        Seed("INSERT INTO Anagrafica_Istruttori (Codice_Istruttore, Cognome, Nome, Indisponibile) VALUES ('" & inst & "', 'VERDI', 'LUCA', 0)",
             "INSERT INTO Anagrafica_Corsi (Codice_Corso, Descrizione, APrenotazione, Tolleranza, Presenze_Web, Presenze_Web_Periodo, Gratuito, NoLista_Web, Data_Inizio, Data_Fine) VALUES ('" & cs & "', 'PILATES', -1, 0, 0, 0, 0, 0, '2026-01-01', '2099-12-31')",
             "INSERT INTO Orario_Istruttori_Corsi (Codice_Corso, DaData, AData, GiornoSettimana, DaOre, AOre, Web, Web_Vis, MaxClienti) VALUES ('" & cs & "', '2026-01-01', '2099-12-31', " & weekDay & ", '1900-01-01 18:00:00', '1900-01-01 19:00:00', -1, -1, 10)")
        ' The timetable row's generated ID links the agenda entry and the booking to the weekly
        ' slot.
        Dim slot = CStr(Scalar(S.Db, "SELECT MAX(ID) FROM Orario_Istruttori_Corsi WHERE Codice_Corso='" & cs & "'"))
        ' Counter type 22 is reset to 700, and the registration below is expected to take 701 as
        ' its presence ID.
        Seed("INSERT INTO Agenda_Istruttore (Codice_Istruttore, Data_Appuntamento, DaOre, AOre, Codice2, Descrizione, IDProv, Tipologia, Sostituto, Manuale, ID_PivotPrenotazione) VALUES ('" & inst & "', " & SqlDate(day) & ", '1900-01-01 18:00:00', '1900-01-01 19:00:00', '" & cs & "', 'PILATES', " & slot & ", 2, 0, 0, 0)",
             "INSERT INTO Gestione_Prenotazioni_Corsi (Codice_Cliente, Codice_Corso, ID_Corso, Data_Prenotazione, Enroll, Codice_Iscrizione, Codice_Abbonamento, ID_Iscrizione, ID_Aggiunta, ID_Pacchetto, Ingresso_Scalato, Usata, Punti_Uti, Ingresso) " &
             "VALUES ('" & cli & "', '" & cs & "', " & slot & ", " & SqlDate(day) & ", -1, 'IS" & t & "', 'AB" & t & "', 0, 0, 0, 0, 0, 0, 0)",
             "DELETE FROM Contatori WHERE Cd_Tipo=22",
             "INSERT INTO Contatori (Cd_Tipo, Contatore, ContatoreN) VALUES (22, 0, 700)")

        ' The trainer's day lists the single PILATES activity with its slot ID and 18:00 start.
        Dim act = S.Xml("Elenco_Attivita_Presenze", "Addetto", inst, "DataRif", "03/02/2027").Elements("ATTIVITA").Single()
        Assert.Equal(cs, act.Element("CODICE").Value)
        Assert.Equal(slot, act.Element("IDORARIO").Value)
        Assert.Equal("18:00", act.Element("ORAINIZIO").Value)
        ' The lambda reruns the booked-client list, so PRESENZA can be read before and after each
        ' registration.
        Dim clients = Function() S.Xml("Clienti_Attivita_Presenze", "Addetto", inst, "DataRif", "03/02/2027", "Attivita", cs, "TipoAttivita", "1", "IDOrario", slot, "DaOre", "18:00", "AOre", "19:00", "APren", "-1")
        Dim booked = clients().Elements("CLIENTE").Single()
        Assert.Equal(cli, booked.Element("CODICE").Value)
        ' PRESENZA is 0 while no presence exists; after registering it carries the presence ID.
        Assert.Equal("0", booked.Element("PRESENZA").Value)

        ' op 1 registers with IDPresenza 0; op 2 cancels the presence whose ID is passed.
        Dim reg = Function(op As String, presence As String) S.Xml("Registra_Attivita_Presenze", "op", op, "Cliente", cli, "DataRif", "03/02/2027", "Attivita", cs, "TipoAttivita", "1",
                                                                   "IDPren", booked.Element("ID").Value, "DaOre", "18:00", "APren", "-1", "IDPresenza", presence, "Recupero", "0")
        Assert.Equal("1", reg("1", "0").Element("ESITO").Value)
        ' Registration writes a Presenze row with ID 701 and a Presenze_Strutture row for the
        ' course, and advances the counter to 701.
        Assert.Equal(701, CInt(Scalar(S.Db, "SELECT ID_Presenza FROM Presenze WHERE Codice_Cliente='" & cli & "'")))
        Assert.Equal(cs, CStr(Scalar(S.Db, "SELECT Codice_Struttura FROM Presenze_Strutture WHERE ID_Presenza=701")))
        Assert.Equal(701, CInt(Scalar(S.Db, "SELECT ContatoreN FROM Contatori WHERE Cd_Tipo=22")))
        Assert.Equal("701", clients().Elements("CLIENTE").Single().Element("PRESENZA").Value)

        Assert.Equal("1", reg("2", "701").Element("ESITO").Value)
        ' Cancelling 701 removes the presence, and PRESENZA goes back to 0.
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Presenze WHERE Codice_Cliente='" & cli & "'")))
        Assert.Equal("0", clients().Elements("CLIENTE").Single().Element("PRESENZA").Value)
    End Sub

    <Fact>
    Public Sub Staff_finds_clients_notes_exercises_and_sees_plans_actions_and_quotes_of_the_day()
        Dim t = Tag(), cli = "CL" & t, co = "CO" & t, day = "2027-02-04"
        Client(cli)
        ' CX's surname carries the tag, so the search finds only that client. The hash-derived
        ' number serves as action type, quote, plan and exercise ID. The client's action is done,
        ' CX's is not, and both belong to consultant CO<t> on the same day.
        Seed("INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Stato) VALUES ('CX" & t & "', 'BIANCHI" & t & "', 'ANNA', 1)",
             "INSERT INTO Anagrafica_Consulenti (Codice_Consulente, Cognome, Nome) VALUES ('" & co & "', 'NERI', 'ADA')",
             "INSERT INTO Anagrafica_Azioni (Cd_Azione, Descrizione) VALUES (" & (Math.Abs(t.GetHashCode()) Mod 100000) + 1 & ", 'RICHIAMO " & t & "')",
             "INSERT INTO Gestione_Azioni_Clienti (Codice_Cliente, Codice, Tipo_Azione, Eseguita, Data_Azione, Data_Eseguita) VALUES ('" & cli & "', '" & co & "', " & (Math.Abs(t.GetHashCode()) Mod 100000) + 1 & ", -1, '" & day & "', '" & day & "')",
             "INSERT INTO Gestione_Azioni_Clienti (Codice_Cliente, Codice, Tipo_Azione, Eseguita, Data_Azione) VALUES ('CX" & t & "', '" & co & "', " & (Math.Abs(t.GetHashCode()) Mod 100000) + 1 & ", 0, '" & day & "')",
             "INSERT INTO Testate_Preventivi (ID_Preventivo, Codice_Cliente, Codice_Consulente, Confermato, Data_Reg, Data_Fine) VALUES (" & (Math.Abs(t.GetHashCode()) Mod 100000) + 1 & ", '" & cli & "', '" & co & "', 0, '" & day & "', '2027-03-04')",
             "INSERT INTO Righe_Preventivi (ID_Preventivo) VALUES (" & (Math.Abs(t.GetHashCode()) Mod 100000) + 1 & ")",
             "INSERT INTO WO_Piani_Lavoro (Cd_Piano, Codice_Cliente, Codice_Istruttore, Descrizione, Data_Inizio, Data_Fine) VALUES (" & (Math.Abs(t.GetHashCode()) Mod 100000) + 1 & ", '" & cli & "', 'IS" & t & "', 'TONIFICAZIONE', '" & day & "', '2027-05-04')",
             "INSERT INTO WO_Esercizi (Codice_Esercizio, ID_Esercizio, NRiga) VALUES ('ES" & t & "', " & (Math.Abs(t.GetHashCode()) Mod 100000) + 1 & ", 1)")

        Dim found = S.Xml("Ricerca_Cliente_Addetto", "Cognome", "BIANCHI" & t, "Nome", "", "Data_Nascita", "", "CF", "").Elements("CLIENTE").Single()
        Assert.Equal("CX" & t, found.Element("CODICE").Value)

        ' The exercise is found by its ID_Esercizio, the derived number, and the note is stored in
        ' Note_Istruttore.
        Assert.Equal("1", S.Xml("Registra_Note_Esercizio", "ID_Esercizio", CStr((Math.Abs(t.GetHashCode()) Mod 100000) + 1), "Note_Esercizio", "schiena dritta").Element("ESITO").Value)
        Assert.Equal("schiena dritta", CStr(Scalar(S.Db, "SELECT Note_Istruttore FROM WO_Esercizi WHERE Codice_Esercizio='ES" & t & "'")))

        ' op 2 lists the work plans starting that day for trainer IS<t>, with the client as
        ' surname and name.
        Dim plans = S.Xml("Elenco_Attivita_Addetto", "op", "2", "addettoId", "IS" & t, "DataAttivita", "04/02/2027", "IDAgenda", "0")
        Assert.Equal("TONIFICAZIONE", plans.Element("INIZIOPIANI").Element("ATTIVITA").Element("DESC").Value)
        Assert.Equal("ROSSI MARIO", plans.Element("INIZIOPIANI").Element("ATTIVITA").Element("CLIENTE").Value)

        Dim crm = S.Xml("Visualizza_Azioni_Addetto", "Datarif", "04/02/2027", "Addetto", co)
        Assert.Equal("1", crm.Element("ESITO").Value)
        ' Two actions on the day, one done and one not, give totals 2, 1 and 1; both clients are
        ' listed, and there is one unconfirmed quote.
        Assert.Equal({"2", "1", "1"}, {crm.Element("TOTAZIONI").Value, crm.Element("TOTAZIONISI").Value, crm.Element("TOTAZIONINO").Value})
        Assert.Equal(2, crm.Element("AZIONE").Elements("CLIENTE").Count())
        Assert.Equal("1", crm.Element("PREVENTIVI").Element("TOTPREV").Value)
    End Sub

    <Fact>
    Public Sub Consultant_with_areas_finds_his_own_appointments_in_his_agenda()
        Dim t = Tag(), co = "CO" & t
        ' The consultant is linked to an area and has a manual 11:00 appointment on 2027-02-05.
        Seed("INSERT INTO Anagrafica_Consulenti (Codice_Consulente, Cognome, Nome) VALUES ('" & co & "', 'NERI', 'ADA')",
             "INSERT INTO Personale_Aree (Codice_Area, Codice_Personale) VALUES ('AR" & t & "', '" & co & "')",
             "INSERT INTO Agenda_Consulente (Codice_Consulente, Data_Appuntamento, DaOre, AOre, Descrizione, Sostituto, Manuale, ID_PivotPrenotazione) VALUES ('" & co & "', '2027-02-05', '1900-01-01 11:00:00', '1900-01-01 12:00:00', 'Colloquio " & t & "', 0, -1, 0)")
        Dim own = S.Xml("Elenco_Attivita_Addetto", "op", "1", "addettoId", co, "DataAttivita", "05/02/2027", "IDAgenda", "0").Elements("ATTIVITA").Single()
        Assert.Equal("Colloquio " & t, own.Element("DESC").Value)
        ' An entry from Agenda_Consulente comes back with TIPOAGENDA 1 and the consultant's
        ' surname and name.
        Assert.Equal("1", own.Element("TIPOAGENDA").Value)
        Assert.Equal("NERI ADA", own.Element("ADDETTO").Value)
    End Sub

    ' ---------------------------------------------------------------- K. manager dashboards

    <Fact>
    Public Sub Dashboards_count_the_day_sales_collections_entries_and_actions()
        ' n also supplies the enrolment, transaction, package and presence IDs, with n + 1 and n +
        ' 2 for the later presences.
        Dim t = Tag(), cli = "CL" & t, day = "2027-03-10", n = (Math.Abs(t.GetHashCode()) Mod 100000) + 1
        Settings("Escludi_Carrello", "0")
        Client(cli)
        Client("CX" & t)
        ' One 300 membership sold on 2027-03-10, with 200 paid that day and 100 due in April; an
        ' 80 add-on package; three entries, two by the client and one by CX flagged irregular; and
        ' one action done.
        Seed("INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Costo_Abbonamento, Attivo, Web, Pass) VALUES ('AB" & t & "', 'ANNUALE', 300, -1, 0, 0)",
             "INSERT INTO Gestione_Iscrizioni (Codice_Cliente, Codice_Iscrizione, Cd_Iscrizione, Codice_Abbonamento, Descrizione, Costo_Iscrizione, Data_Reg, Data_Inizio, Data_Fine, Fatto, Scaduta) VALUES ('" & cli & "', 'IS" & t & "', " & n & ", 'AB" & t & "', 'ANNUALE', 300, '" & day & "', '" & day & "', '2028-03-09', -1, 0)",
             "INSERT INTO Gestione_Vendite (Cd_Transazione, Codice_Cliente, Data_Transazione, Codice, Tipologia, Importo, Sconto, DesVendita) VALUES (" & n & ", '" & cli & "', '" & day & "', '" & n & "', 1, 300, 0, 'ANNUALE')",
             "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Codice_Cliente, Pagato, Costo_Pagamento, Data_Pagamento, Scadenza_Pagamento) VALUES (" & n & ", '" & cli & "', -1, 200, '" & day & "', '" & day & "')",
             "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Codice_Cliente, Pagato, Costo_Pagamento, Scadenza_Pagamento) VALUES (" & n & ", '" & cli & "', 0, 100, '2027-04-10')",
             "INSERT INTO PN_Movimenti (Cd_Transazione, Codice_Cliente, DareAvere, Tipologia, Codice_Abbonamento, Codice_Struttura, Importo, Provvigione, CodiceN, Data_Mov, Pagato) VALUES (" & n & ", '" & cli & "', 1, 4, 'AB" & t & "', 'IS" & t & "', 300, 0, " & n & ", '" & day & "', -1)",
             "INSERT INTO PN_Movimenti (Cd_Transazione, Codice_Cliente, DareAvere, Tipologia, Importo, Provvigione, Data_Mov, Data_Pagamento, Pagato) VALUES (" & n & ", '" & cli & "', 1, 8, 200, 0, '" & day & "', '" & day & "', -1)",
             "INSERT INTO Gestione_Aggiunte (Codice_Cliente, Codice_Struttura, Tipologia, Codice_Pacchetto, ID_Pacchetto, Data_Acquisto, Data_Inizio, Data_Fine, Costo_Aggiunta, Singola, Singola_Corsi, Singola_Servizi, Sedute, SeduteFatte, Scaduta) VALUES ('" & cli & "', 'ST" & t & "', 1, 'PA" & t & "', " & n & ", '" & day & "', '" & day & "', '2027-09-10', 80, 0, 0, 0, 10, 0, 0)",
             "INSERT INTO Presenze (Codice_Cliente, Data_Presenza, Ora_Presenza, ID_Presenza) VALUES ('" & cli & "', '" & day & "', '1900-01-01 09:00:00', " & n & ")",
             "INSERT INTO Presenze (Codice_Cliente, Data_Presenza, Ora_Presenza, ID_Presenza) VALUES ('" & cli & "', '" & day & "', '1900-01-01 19:00:00', " & n + 1 & ")",
             "INSERT INTO Presenze (Codice_Cliente, Data_Presenza, Ora_Presenza, ID_Presenza) VALUES ('CX" & t & "', '" & day & "', '1900-01-01 10:00:00', " & n + 2 & ")",
             "INSERT INTO Storia_Clienti_Irregolari (Codice_Cliente, ID_Presenza, Data_Presenza) VALUES ('CX" & t & "', " & n + 2 & ", '" & day & "')",
             "INSERT INTO Anagrafica_Consulenti (Codice_Consulente, Cognome, Nome) VALUES ('CO" & t & "', 'NERI', 'ADA')",
             "INSERT INTO Anagrafica_Azioni (Cd_Azione, Descrizione) VALUES (" & n & ", 'RICHIAMO')",
             "INSERT INTO Gestione_Azioni_Clienti (Codice_Cliente, Codice, Tipo_Azione, Eseguita, Data_Azione, Data_Eseguita) VALUES ('" & cli & "', 'CO" & t & "', " & n & ", -1, '" & day & "', '" & day & "')")

        Dim abb = S.Xml("Abbonamenti_Per_Periodo", "DataRif", "10/03/2027")
        ' One membership, 300 sold, 200 collected (the April instalment is unpaid) and 1 new
        ' client.
        Assert.Equal({"1", "300,00", "200,00", "1"}, {abb.Element("TOTABB").Value, abb.Element("VENDUTO").Value, abb.Element("INCASSATO").Value, abb.Element("TOTNUOVI").Value})
        Dim integ = S.Xml("Integrazioni_Per_Periodo", "DataRif", "10/03/2027")
        Assert.Equal({"1", "80,00"}, {integ.Element("TOTINT").Value, integ.Element("VENDUTO").Value})
        Dim entries = S.Xml("Visualizza_Accessi", "DataRif", "10/03/2027")
        Assert.Equal("1", entries.Element("ESITO").Value)
        ' Three entry rows from two clients must total 2, with 1 irregular.
        Assert.Equal({"2", "1"}, {entries.Element("TOTALE").Value, entries.Element("IRREGOLARI").Value})
        Dim money = S.Xml("FatturatoIncassato", "DataRif", "10/03/2027")
        ' Turnover matches the 300 sale movement, and collection matches the 200 payment movement.
        Assert.Equal({"300,00", "200,00"}, {money.Element("VENDUTO").Value, money.Element("INCASSATO").Value})
        Dim crm = S.Xml("Visualizza_Azioni", "DataRif", "10/03/2027")
        ' One action done; ADDETTO names the consultant who did it.
        Assert.Equal("1", crm.Element("TOTAZIONISI").Value)
        Assert.Equal("NERI", crm.Element("ADDETTO").Element("COGNOME").Value)
    End Sub

    <Fact>
    Public Sub Membership_without_Cambio_that_follows_another_counts_as_a_renewal()
        Dim t = Tag(), cli = "CL" & t, day = "2027-06-15", n = (Math.Abs(t.GetHashCode()) Mod 100000) + 1
        Settings("Escludi_Carrello", "0")
        Client(cli)
        ' The earlier membership ran from 2026-06-15 to 2027-06-14, and the new one starts the
        ' next day; only the new one has a sale movement on the reference day.
        Seed("INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Costo_Abbonamento, Attivo, Web, Pass) VALUES ('AB" & t & "', 'ANNUALE', 300, -1, 0, 0)",
             "INSERT INTO Gestione_Iscrizioni (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Descrizione, Costo_Iscrizione, Data_Reg, Data_Inizio, Data_Fine, Fatto, Scaduta) VALUES ('" & cli & "', 'IA" & t & "', 'AB" & t & "', 'ANNUALE', 300, '2026-06-15', '2026-06-15', '2027-06-14', -1, 0)",
             "INSERT INTO Gestione_Iscrizioni (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Descrizione, Costo_Iscrizione, Data_Reg, Data_Inizio, Data_Fine, Fatto, Scaduta) VALUES ('" & cli & "', 'IS" & t & "', 'AB" & t & "', 'ANNUALE', 300, '" & day & "', '" & day & "', '2028-06-14', -1, 0)",
             "INSERT INTO PN_Movimenti (Cd_Transazione, Codice_Cliente, DareAvere, Tipologia, Codice_Abbonamento, Codice_Struttura, Importo, Provvigione, CodiceN, Data_Mov, Pagato) VALUES (" & n & ", '" & cli & "', 1, 4, 'AB" & t & "', 'IS" & t & "', 300, 0, " & n & ", '" & day & "', -1)")
        Dim abb = S.Xml("Abbonamenti_Per_Periodo", "DataRif", "15/06/2027")
        ' With no Cambio, the follow-up counts as a renewal: total 1, new 0, renewals 1, changes
        ' 0.
        Assert.Equal({"1", "0", "1", "0"}, {abb.Element("TOTABB").Value, abb.Element("TOTNUOVI").Value, abb.Element("TOTRINNOVI").Value, abb.Element("TOTCAMBI").Value})
    End Sub

End Class
