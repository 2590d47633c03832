' Checkout of the web cart by money card: the items become sales paid from the card and the receipt is mailed to the client.

Partial Public Class ServiceTests

    <Fact>
    Public Sub Money_card_checkout_charges_the_card_and_mails_the_receipt()
        ' The six-character tag keeps every code apart on the shared database; the client's
        ' address uses it lowercased, and the same address later picks out the receipt.
        Dim t = Tag(), cli = "CL" & t, mail = "cl" & t.ToLower() & "@cliente.test"
        Exec(S.Db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, EMail, Indirizzo, Provincia, CAP, Codice_Citta, Stato) VALUES ('" & cli & "', 'ROSSI', 'MARIO', '" & mail & "', 'VIA ROMA 1', 'BO', '40100', 'BO" & t & "', 1)")
        Exec(S.Db, "INSERT INTO Anagrafica_Citta (Codice_Citta, Descrizione) VALUES ('BO" & t & "', 'BOLOGNA')")
        ' The settings and centre rows are inserted only when none exist, so rows left by earlier
        ' tests are kept.
        If CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Impostazioni_Funzionamento")) = 0 Then
            Exec(S.Db, "INSERT INTO Impostazioni_Funzionamento (APIKey_ServicePay, SecretKey_ServicePay, DB_Unico, Vendite_Singole) VALUES ('', '', 0, 0)")
        End If
        If CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Impostazioni_Palestra")) = 0 Then
            Exec(S.Db, "INSERT INTO Impostazioni_Palestra (Palestra, Email) VALUES ('PALESTRA', 'centro@palestra.test')")
        End If
        ' Every issuer row is replaced by issuer 1, flagged default with -1, which both cart lines
        ' name.
        Exec(S.Db, "DELETE FROM Anagrafica_Intestazioni_FA")
        Exec(S.Db, "INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Descrizione, [Default]) VALUES (1, 'SOCIETA UNO', -1)")
        ' Each entry splits on commas into code suffix, quoted description and price;
        ' "2,'TELO',20" yields article A2<tag> at 20 and an unpaid web cart line of one unit
        ' totalling 20.
        For Each a In {"1,'BORRACCIA',12.5", "2,'TELO',20"}
            Dim p = a.Split(","c)
            Exec(S.Db, "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo, Cd_IVA) VALUES ('A" & p(0) & t & "', " & p(1) & ", " & p(2) & ", -1, 1)")
            Exec(S.Db, "INSERT INTO Gestione_Bar (Codice_Cliente, Codice_Articolo, Prezzo_Unitario, Qta, Totale, Data_Acquisto, Sconto, Web_Pren, Fatto, Pagato, Codice_Centro, Cd_Intestazione) VALUES ('" & cli & "', 'A" & p(0) & t & "', " & p(2) & ", 1, " & p(2) & ", '2026-12-15', 0, 1, 0, 0, 'C1', 1)")
        Next
        Exec(S.Db, "INSERT INTO Tabella_MoneyCard (ID_TipoMC, Descrizi, Cd_Iva) VALUES (1, 'CARD', 1)")
        ' The card number comes from the tag's hash (0 to 999999), with 100 of credit and nothing
        ' used.
        Exec(S.Db, "INSERT INTO Gestione_MoneyCard (Cd_MoneyCard, Codice_Cliente, ID_TipoMC, Importo, Importo_Usato, Importo_Omaggio, Data_Inizio) VALUES (" & (Math.Abs(t.GetHashCode()) Mod 1000000) & ", '" & cli & "', 1, 100, 0, 0, '2026-01-01')")

        Dim r = S.Xml("Carrello_Vendite_Regolarizza", "op", "2", "Cliente", cli)
        Assert.Equal("1", r.Element("PAGAMENTO").Element("ESITO").Value)
        Assert.Equal("1", r.Element("MAIL").Element("ESITO_MAIL").Value)
        Dim receipt = Site.MailsTo(mail).Single()
        Assert.Contains("Conferma pagamento con money card", receipt)
        ' The two lines are charged to the card: 12.5 + 20 = 32.5.
        Assert.Equal(32.5, Num(Scalar(S.Db, "SELECT Importo_Usato FROM Gestione_MoneyCard WHERE Codice_Cliente='" & cli & "'")))
        ' No cart line of the client may stay undone.
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_Bar WHERE Codice_Cliente='" & cli & "' AND Fatto=0")))
    End Sub

End Class
