' Genera_Documenti, run by the cash-desk operations (7 for ServicePay, 107 for SmallPay): each payment made today
' gets a numbered receipt or invoice with its VAT breakdown and stamp duty, a PDF and a mail through RentaFen.exe.
Public Class DocumentTests

    ''' <summary>Sale 101 (subscription AB1, 600.00 at the VAT code given) with one card instalment of 300.00 paid
    ''' today, their movements, and the automatic counters R1 (receipts) and F1 (invoices).</summary>
    Private Shared Function PaidToday(Optional cdIva As String = "22", Optional fatture As Boolean = False) As String
        ' The sale uses payment type 2 with a single 300.00 instalment due 2026-02-10, so only
        ' half of the 600.00 sale is paid and documented.
        Dim db = NewShop()
        Sale(db, 101, 2, "300 2026-02-10")
        ' Every payment is marked paid today at 10:00. The payment movement (Tipologia 8) points
        ' through CodiceN at the payment's ID. The subscription movement (Tipologia 4) carries
        ' CodiceN 7, the Codice that Sale gives the sale, and subscription AB1, whose VAT code
        ' follows cdIva. Both counters are flagged -1 for Default and Gen_Aut.
        Seed(db, "UPDATE Gestione_Vendite SET Cd_Iva='" & cdIva & "'",
                 "UPDATE Gestione_Pagamenti SET Pagato=1, Data_Pagamento=" & Today() & ", Ora_Pagamento='1900-01-01 10:00:00'",
                 "INSERT INTO PN_Movimenti (Data_Mov, Data_Pagamento, Codice_Cliente, Tipologia, Qta, Importo, Prezzo_Unitario, Cd_Transazione, CodiceN, Pagato) " &
                 "SELECT " & Today() & ", " & Today() & ", 'CL1', 8, 1, 300, 300, 101, ID, 1 FROM Gestione_Pagamenti",
                 "INSERT INTO PN_Movimenti (Data_Mov, Codice_Cliente, Tipologia, Codice_Abbonamento, Qta, Importo, Prezzo_Unitario, Cd_Transazione, CodiceN) VALUES ('2026-01-10', 'CL1', 4, 'AB1', 1, 600, 600, 101, 7)",
                 "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Cd_Iva, Perc_Iva) VALUES ('AB1', '" & cdIva & "', 100)",
                 "INSERT INTO wCab_TipiMovimenti (Codice_Tipo, Descrizione) VALUES (4, 'Abbonamento')",
                 "INSERT INTO wCab_TipiMovimenti (Codice_Tipo, Descrizione) VALUES (8, 'Pagamento rata')",
                 "INSERT INTO Contatori_Fatture_Testate (TipoFattura, CodiceContatore, [Default], Gen_Aut, Note, Note_Stampa) VALUES ('RI', 'R1', -1, -1, '', 'Grazie')",
                 "INSERT INTO Contatori_Fatture_Testate (TipoFattura, CodiceContatore, [Default], Gen_Aut, Note, Note_Stampa) VALUES ('FA', 'F1', -1, -1, '', 'Grazie')")
        ' NewShop creates letterhead 1 with Gestione_Ricevute=2 and Gestione_Fatture=0. Swapping
        ' the two makes the run issue invoices on counter F1 instead of receipts.
        If fatture Then Seed(db, "UPDATE Anagrafica_Intestazioni_FA SET Gestione_Ricevute=0, Gestione_Fatture=2")
        ' The database name is returned because every helper keys on it, including CL1's mail
        ' address, which is the name followed by @example.it.
        Return db
    End Function

    ''' <summary>
    ''' The PDFs are looked for in the folder of the DorveVex executable, so each test that checks
    ''' one deletes it first.
    ''' </summary>
    Private Shared Function Pdf(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(Exe("003_DorveVex", "DorveVex")), name)
    End Function

    <Fact>
    Public Sub Receipt_NumberedWithVatSplit_PdfAndMail()
        Dim db = PaidToday()
        ' Deleting first means the header check below can only pass if this run wrote the file.
        File.Delete(Pdf("Ricevuta.pdf"))

        ' The arguments are operation, sale, instalment and operator. Operation 7 with sale and
        ' instalment 0 works over the payments made today.
        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))

        ' Document codes are the number, an underscore and the two-digit year, so receipt 1 in
        ' 2026 gets 1_26. The counter row checked below keeps the four-digit year.
        Dim year = Date.Today.ToString("yy")
        ' Bollo_Importo is 0 because VAT code 22 is not exempt, so no stamp duty applies.
        Assert.Equal("1_" & year & "|R1|1|CL1|0", Rows(db, "SELECT Codice, CodiceContatore, Numero, Codice_Cliente, Bollo_Importo FROM Ricevute"))
        ' The 300.00 paid is treated as gross at 22%: 300 / 1.22 = 245.90 taxable and 300 - 245.90
        ' = 54.10 VAT. Rows prints 245.90 as 245.9.
        Assert.Equal("300|245.9|54.1", Rows(db, "SELECT Importo, ROUND(Imponibile, 2), ROUND(Iva, 2) FROM Righe_Ricevute"))
        ' No counter row existed for RI/R1, so the run creates one for this year with Contatore 1.
        Assert.Equal("RI|R1|1|" & Date.Today.Year, Rows(db, "SELECT TipoFattura, CodiceContatore, Contatore, Anno FROM Contatori_Fatture"))
        Assert.Equal("%PDF", Encoding.ASCII.GetString(File.ReadAllBytes(Pdf("Ricevuta.pdf")), 0, 4))
        ' Assert.Single fails on zero or several mails, so exactly one went to CL1's address.
        Dim mail = Assert.Single(MailsTo(db & "@example.it"))
        Assert.Contains("filename=Ricevuta.pdf", mail)
        ' The send is logged in Clienti_Mailing for CL1 with Tipo_Mailing 3.
        Assert.Equal("3", Rows(db, "SELECT Tipo_Mailing FROM Clienti_Mailing WHERE Codice_Cliente='CL1'"))

        ' a payment already on a receipt gets no second one
        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))
        Assert.Equal(1, CInt(Scalar(db, "SELECT Count(*) FROM Ricevute")))
    End Sub

    <Fact>
    Public Sub Receipt_ExemptAmountOverThreshold_CarriesStampDuty()
        ' E10 has rate 0 and nature N4 in Tabella_Iva, so the subscription is exempt.
        Dim db = PaidToday("E10")
        ' the payment movement carries its own (exempt) VAT code
        Seed(db, "UPDATE PN_Movimenti SET Cd_IVA='E10' WHERE Tipologia=8")
        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))
        ' At rate 0 the whole 300 is taxable base and the VAT is 0.
        Assert.Equal("300|0", Rows(db, "SELECT Imponibile, Iva FROM Righe_Ricevute"))
        ' Stamp duty applies because the 300.00 exceeds the Bollo_ImportoRif of 77.47 that NewShop
        ' sets on letterhead 1, where Bollo_SuRic is on. The amount and the text are taken from
        ' that letterhead.
        Assert.Equal("2|Imposta di bollo", Rows(db, "SELECT Bollo_Importo, Bollo_Des FROM Ricevute"))
    End Sub

    <Fact>
    Public Sub Receipt_StampTextWithApostrophe_PrintedAsWritten()
        Dim db = PaidToday("E10")
        ' The doubled apostrophe is the SQL escape, so the letterhead holds a single apostrophe.
        Seed(db, "UPDATE PN_Movimenti SET Cd_IVA='E10' WHERE Tipologia=8",
                 "UPDATE Anagrafica_Intestazioni_FA SET Bollo_Des='Bollo assolto sull''originale'")
        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))
        ' The text is read back from the PDF attached to the one mail, so this checks what is
        ' printed rather than what is stored.
        Assert.Contains("Bollo assolto sull'originale", AttachedPdfText(Assert.Single(MailsTo(db & "@example.it")), "Ricevuta.pdf"))
        ' The stored Bollo_Des is expected with a double quote where the letterhead text has the
        ' apostrophe.
        Assert.Equal("Bollo assolto sull""originale", Rows(db, "SELECT Bollo_Des FROM Ricevute"))
    End Sub

    <Fact>
    Public Sub Invoice_NumberedAfterTheLastOne_WithVatSplit()
        Dim db = PaidToday(fatture:=True)
        ' The F1 counter stands at 41 for this year, so the invoice takes 41 + 1 = 42 and the code
        ' 42_yy.
        Seed(db, "INSERT INTO Contatori_Fatture (TipoFattura, CodiceContatore, Contatore, Anno) VALUES ('FA', 'F1', 41, " & Date.Today.Year & ")")
        File.Delete(Pdf("Fattura.pdf"))

        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))

        Assert.Equal("42_" & Date.Today.ToString("yy") & "|F1|42|CL1", Rows(db, "SELECT Codice, CodiceContatore, Numero, Codice_Cliente FROM Testate_FA"))
        ' This is the same split as on the receipt: 300 / 1.22 = 245.90 taxable and 54.10 VAT.
        Assert.Equal("245.9|54.1", Rows(db, "SELECT ROUND(Imponibile, 2), ROUND(Iva, 2) FROM Righe_FA"))
        Assert.Equal("%PDF", Encoding.ASCII.GetString(File.ReadAllBytes(Pdf("Fattura.pdf")), 0, 4))
        Assert.Contains("filename=Fattura.pdf", Assert.Single(MailsTo(db & "@example.it")))
    End Sub

    <Fact>
    Public Sub Invoice_NumberAlreadyTaken_LeavesThatInvoiceAlone()
        Dim db = PaidToday(fatture:=True)
        ' the counter is behind: invoice 42 of this year already exists, for another customer
        Seed(db, "INSERT INTO Contatori_Fatture (TipoFattura, CodiceContatore, Contatore, Anno) VALUES ('FA', 'F1', 41, " & Date.Today.Year & ")",
                 "INSERT INTO Testate_FA (Codice, CodiceContatore, Numero, Codice_Cliente) VALUES ('42_" & Date.Today.ToString("yy") & "', 'F1', 42, 'CL9')")

        ' The exit code is not checked here; only what is left in the tables and the mailbox is
        ' asserted.
        DorveVex(db, "7 0 0 OP1")

        ' A new header for CL1 would make Rows return two values, so the single CL9 shows that
        ' nothing was added or overwritten.
        Assert.Equal("CL9", Rows(db, "SELECT Codice_Cliente FROM Testate_FA"))
        ' No invoice lines exist, neither for CL9's invoice nor for a new one.
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(*) FROM Righe_FA")))
        Assert.Empty(MailsTo(db & "@example.it"))
    End Sub

    <Fact>
    Public Sub Receipts_ACustomerWithoutEmail_DoesNotStopTheNextCustomersMail()
        Dim db = PaidToday()
        ' CL1 has no e-mail address; CL2, with the same sale (102) and payment, is documented after him
        Seed(db, "UPDATE Anagrafica_Clienti SET EMail=NULL")
        SecondCustomer(db)

        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))

        ' The numbering goes on past CL1: the missing address stops only CL1's mail, and the two
        ' receipts still take 1 and 2 in order.
        Assert.Equal("CL1|1;CL2|2", Rows(db, "SELECT Codice_Cliente, Numero FROM Ricevute ORDER BY Numero"))
        Assert.Contains("filename=Ricevuta.pdf", Assert.Single(MailsTo(db & "-2@example.it")))
        ' Only CL2's send is logged, together with the name of the attached file.
        Assert.Equal("CL2|Ricevuta.pdf", Rows(db, "SELECT Codice_Cliente, Nome_File_Allegato FROM Clienti_Mailing"))
    End Sub

    <Fact>
    Public Sub Receipts_ACustomerWithoutStreetAddress_ShowsNoneOfThePreviousCustomers()
        Dim db = PaidToday()
        ' Only CL1 gets a street address; SecondCustomer inserts CL2 without one.
        Seed(db, "UPDATE Anagrafica_Clienti SET Indirizzo='Via Garibaldi 5'")
        SecondCustomer(db)

        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))

        Assert.Contains("Rossi Anna Via Garibaldi 5 ", AttachedPdfText(Assert.Single(MailsTo(db & "@example.it")), "Ricevuta.pdf"))
        Dim second = AttachedPdfText(Assert.Single(MailsTo(db & "-2@example.it")), "Ricevuta.pdf")
        Assert.Contains("Verdi Luca ", second)
        ' Any "Via" in CL2's PDF could only be text carried over from CL1's receipt.
        Assert.DoesNotContain("Via", second)
    End Sub

    <Fact>
    Public Sub Receipts_ALetterheadWithoutAutomaticDocuments_GetsNoneAfterOneWithThem()
        Dim db = PaidToday()
        ' CL2's sale 102 is under letterhead 2, which makes neither receipts nor invoices here
        SecondCustomer(db)
        ' Letterhead 2 has both document flags at 0, and only sale 102 is moved onto it.
        Seed(db, "INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Descrizione, Gestione_Fatture, Gestione_Ricevute) VALUES (2, 'Altra Srl', 0, 0)",
                 "UPDATE Gestione_Vendite SET Cd_Intestazione=2 WHERE Cd_Transazione=102")

        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))

        ' Only CL1 has a receipt, so letterhead 1's settings were not applied to CL2's sale.
        Assert.Equal("CL1", Rows(db, "SELECT Codice_Cliente FROM Ricevute"))
        Assert.Empty(MailsTo(db & "-2@example.it"))
    End Sub

    <Fact>
    Public Sub Receipts_NameFirstTemplateFilledIn_CustomerWithoutSendFlagGetsNoMail()
        Dim db = PaidToday()
        ' CL2, documented after CL1, has no Invio_Doc set
        SecondCustomer(db)
        ' The mail template gets %nome% replaced by the customer's first name.
        Seed(db, "UPDATE Anagrafica_Clienti SET Invio_Doc=NULL WHERE Codice_Cliente='CL2'",
                 "UPDATE Tabella_Modelli_SMS SET DesModello_SMS='%nome%, in allegato il documento.'")

        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))

        Assert.Equal("CL1|1;CL2|2", Rows(db, "SELECT Codice_Cliente, Numero FROM Ricevute ORDER BY Numero"))
        ' Only CL1 has a mailing row, and its text has %nome% filled in with CL1's first name.
        Assert.Equal("CL1|Anna, in allegato il documento.", Rows(db, "SELECT Codice_Cliente, TestoSMS FROM Clienti_Mailing"))
        ' CL2 still gets receipt 2, but with Invio_Doc NULL no mail is sent.
        Assert.Empty(MailsTo(db & "-2@example.it"))
    End Sub

    ''' <summary>Customer CL2 (mail to the database name with "-2"), no street address, with a copy of sale 101 as 102
    ''' and of its payment: documented after CL1.</summary>
    Private Shared Sub SecondCustomer(db As String)
        ' Each INSERT ... SELECT copies every row already in its table. This must therefore run
        ' after PaidToday and before any other sale, payment or movement is added. The subquery in
        ' the last statement needs CL2's payment to be the only one of sale 102. It repoints the
        ' payment movement's CodiceN at that new payment's ID, while the subscription movement
        ' keeps CodiceN 7.
        Seed(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, EMail, Codice_Fisc, Invio_Doc) VALUES ('CL2', 'Verdi', 'Luca', '" & db & "-2@example.it', 'VRDLCU80A01H501U', 1)",
                 "INSERT INTO Gestione_Vendite (Cd_Transazione, Codice_Cliente, Data_Transazione, DesVendita, Cd_Intestazione, Codice_Centro, Codice, Tipologia, Importo, Cd_Iva) SELECT 102, 'CL2', Data_Transazione, DesVendita, Cd_Intestazione, Codice_Centro, Codice, Tipologia, Importo, Cd_Iva FROM Gestione_Vendite",
                 "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Codice_Cliente, Tipo_Scadenza, Costo_Pagamento, Scadenza_Pagamento, Pagato, Data_Pagamento, Ora_Pagamento) SELECT 102, 'CL2', Tipo_Scadenza, Costo_Pagamento, Scadenza_Pagamento, Pagato, Data_Pagamento, Ora_Pagamento FROM Gestione_Pagamenti",
                 "INSERT INTO PN_Movimenti (Data_Mov, Data_Pagamento, Codice_Cliente, Tipologia, Codice_Abbonamento, Qta, Importo, Prezzo_Unitario, Cd_Transazione, CodiceN, Pagato) " &
                 "SELECT Data_Mov, Data_Pagamento, 'CL2', Tipologia, Codice_Abbonamento, Qta, Importo, Prezzo_Unitario, 102, CASE WHEN Tipologia=8 THEN (SELECT ID FROM Gestione_Pagamenti WHERE Cd_Transazione=102) ELSE CodiceN END, Pagato FROM PN_Movimenti")
    End Sub

    <Fact>
    Public Sub SmallPayDesk_DocumentsThePaymentsMadeToday()
        Dim db = PaidToday()
        ' Type 4 is the SmallPay instalment type in Tabella_Pagamento, so the paid instalment
        ' falls to the SmallPay desk.
        Seed(db, "UPDATE Gestione_Pagamenti SET Tipo_Scadenza=4")
        ' Operation 107 is the SmallPay desk run, with the same argument layout as operation 7.
        Assert.Equal(0, DorveVex(db, "107 0 0 OP1"))
        Assert.Equal("R1|1", Rows(db, "SELECT CodiceContatore, Numero FROM Ricevute"))
        ' Exactly one desk row is left without a closing date.
        Assert.Equal(1, CInt(Scalar(db, "SELECT Count(*) FROM Gestione_Cassa WHERE Data_Chiusura Is Null")))
    End Sub

End Class
