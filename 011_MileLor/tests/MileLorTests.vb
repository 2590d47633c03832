' Runs MileLor.exe against fresh databases of the SQL stand-in and checks the XML files, the rows and the log.
Public Class MileLorTests

    ''' <summary>
    ''' Issuer tax codes of 11 and 16 characters; the issuer's code is the part of the XML file name
    ''' that follows "IT".
    ''' </summary>
    Private Const CF_11 As String = "01234567890"
    Private Const CF_16 As String = "RSSMRA80A01H501U"

    Private Shared ReadOnly Exe As String = Harness.Exe("011_MileLor", "MileLor")
    ''' <summary>
    ''' The program appends to this log beside its executable; RunOp returns only the part a run
    ''' added.
    ''' </summary>
    Private Shared ReadOnly LogPath As String = Path.Combine(Path.GetDirectoryName(Exe), "MileLor.log")

    ' One invoice A_15 of 05/03/2024, number 42, to customer Rossi: a 22% line (2 at 61.00 VAT included: 100 + 22), an
    ' exempt N4 line (2 at 12.345), a virtual stamp of 2 and a bank-transfer due date of 148.69. Returns the output folder.
    Private Function Seed(db As String, Optional cfIssuer As String = CF_11) As String
        ' Each database gets its own output folder. Path_FE points the program at it, so file
        ' asserts see only this test's files.
        Dim dir = Path.Combine(RunDir("MileLor"), db)
        Directory.CreateDirectory(dir)
        Exec(db, "INSERT INTO Impostazioni_Funzionamento (User_FE, Pwd_FE, Licenza_FE, Path_FE) VALUES ('utente', 'segreta', 'LIC-1', '" & dir & "')")
        ' The issuer's Codice_Fisc goes into the file name, and its IBAN into the payment details.
        ' Clearing the IBAN stops the batch.
        Exec(db, "INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Nome, Indirizzo, CAP, Comune, Provincia, Partita_IVA, Codice_Fisc, Regime_Fiscale, IBAN) VALUES (1, 'Palestra Srl', 'Via Roma 1', '20100', 'Milano', 'MI', '01234567890', '" & cfIssuer & "', 'RF01', 'IT60X0542811101000000123456')")
        Exec(db, "INSERT INTO Anagrafica_Citta (Codice_Citta, Descrizione) VALUES (1, 'Torino')")
        ' Customer 7, the invoice's buyer. Clearing Cap is how the missing-data test makes the
        ' invoice skip.
        Exec(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Indirizzo, Cap, Provincia, Codice_Citta, Codice_Fisc) VALUES (7, 'Rossi', 'Mario', 'Via Po 2', '10100', 'TO', 1, 'RSSMRA80A01L219X')")
        Exec(db, "INSERT INTO Contatori_Fatture_Testate (CodiceContatore) VALUES ('A')")
        Exec(db, "INSERT INTO Tabella_IVA (Cd_IVA, Natura_FE) VALUES ('E10', 'N4')")
        Exec(db, "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Codice_FE) VALUES (1, 'Bonifico', 'MP05')")
        ' Sottotipo_FA 1 comes out as TD01; the credit-note test adds a header with 2, which comes
        ' out as TD04.
        Exec(db, "INSERT INTO Testate_FA (Codice, CodiceContatore, Sottotipo_FA, Data_Reg) VALUES ('15', 'A', 1, {d '2024-03-05'})")
        ' 2 at 61.00 VAT included is 122, or 100 taxable and 22 VAT, giving a unit price of 50.00.
        ' Cd_Transazione 900 ties this line to the payment row below.
        Exec(db, "INSERT INTO Righe_FA (Codice, CodiceContatore, Codice_Prodotto, Cd_IVA, Aliquota_IVA, Qta, Prezzo_Unitario, DesManuale, Cd_Transazione) VALUES ('15', 'A', 'ABB', '22', 22, 2, 61, 'Abbonamento trimestrale', 900)")
        ' Code E10 maps to nature N4. 2 × 12.345 = 24.69 taxable, with no VAT.
        Exec(db, "INSERT INTO Righe_FA (Codice, CodiceContatore, Codice_Prodotto, Cd_IVA, Aliquota_IVA, Qta, Prezzo_Unitario, DesManuale) VALUES ('15', 'A', 'NUO', 'E10', 0, 2, 12.345, 'Corso nuoto')")
        Exec(db, "INSERT INTO Gestione_Pagamenti (Tipo_Scadenza, Scadenza_Pagamento, Costo_Pagamento, Cd_Transazione) VALUES (1, {d '2024-03-31'}, 148.69, 900)")
        ' The selected movement. Cd_Transazione 42 becomes the file name's "_00042" (43 gives
        ' "_00043"), and Cd_Iva_S becomes CondizioniPagamento TP02. Importo 146.69 is 122 + 24.69;
        ' with the stamp of 2 the document total is 148.69.
        Exec(db, "INSERT INTO wTmp_MovimentiPN_SQL (Selezionato, Codice, Codice_Cliente, Codice_Struttura, Cd_Transazione, Data_Mov, DareAvere, Automatico, Importo, Fatturato, Nome, Cd_Intestazione, Cd_Iva_S) VALUES (1, '15', 7, 'A', 42, {d '2024-03-05'}, 1, 0, 146.69, 2, 'Imposta di bollo', 1, 'TP02')")
        Return dir
    End Function

    ''' <summary>
    ''' Command line: server,port, database, operation.
    ''' </summary>
    Private Shared Function Args(db As String, op As Integer) As String
        Return "127.0.0.1,14330 " & db & " " & op
    End Function

    ' Runs the program and returns its exit code and what it added to its log.
    Private Function RunOp(db As String, op As Integer, ByRef logAdded As String) As Integer
        Dim before = If(File.Exists(LogPath), New FileInfo(LogPath).Length, 0L)
        Dim rc = Run(Exe, Args(db, op))
        Dim all = File.ReadAllBytes(LogPath)
        ' Only the bytes past the log's earlier length are decoded, so logAdded holds this run's
        ' lines alone. A log missing before the run counts as length 0.
        logAdded = Text.Encoding.UTF8.GetString(all, CInt(before), CInt(all.Length - before))
        Return rc
    End Function

    Private Shared Function Descendants(doc As XDocument, name As String) As List(Of XElement)
        ' The string becomes an XName with no namespace, so this finds only unqualified elements,
        ' not the namespaced root.
        Return doc.Descendants(name).ToList()
    End Function

    Private Shared Function ChildValue(e As XElement, name As String) As String
        Dim c = e.Element(name)
        ' Returns Nothing for a missing child, so asserts can expect an element to be absent
        ' (Natura on the 22% line).
        Return If(c Is Nothing, Nothing, c.Value)
    End Function

    <Fact>
    Public Sub Op1_WritesInvoiceXmlAndMarksTheInvoice()
        Dim db = NewDb("mile"), dir = Seed(db), log As String = Nothing
        Assert.Equal(0, RunOp(db, 1, log))

        ' The name joins "IT", the issuer code, file digit 0, "24", "01" and "_" with
        ' Cd_Transazione 42 padded to five digits. The same name must be stored back in
        ' Nome_File_FE.
        Dim name = "IT" & CF_11 & "0" & "24" & "01" & "_00042.xml"
        Assert.Equal(name, Scalar(db, "SELECT Nome_File_FE FROM Testate_FA WHERE Codice='15' AND CodiceContatore='A'"))
        Dim doc = XDocument.Load(Path.Combine(dir, name))
        Assert.Equal("http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2", doc.Root.Name.NamespaceName)
        Assert.Equal("FPR12", doc.Root.Attribute("versione").Value)
        Assert.Equal("FPR12", Descendants(doc, "FormatoTrasmissione").Single().Value)
        ' Seven zeros as the recipient code under format FPR12.
        Assert.Equal("0000000", Descendants(doc, "CodiceDestinatario").Single().Value)
        ' ProgressivoInvio is counter and number with no separator (A15), while Numero below is
        ' A_15.
        Assert.Equal("A15", Descendants(doc, "ProgressivoInvio").Single().Value)
        Assert.Equal("Rossi", Descendants(doc, "Cognome").Single().Value)

        Dim gen = Descendants(doc, "DatiGeneraliDocumento").Single()
        Assert.Equal({"TD01", "EUR", "2024-03-05", "A_15", "148.69"},
                     {ChildValue(gen, "TipoDocumento"), ChildValue(gen, "Divisa"), ChildValue(gen, "Data"), ChildValue(gen, "Numero"), ChildValue(gen, "ImportoTotaleDocumento")})
        Assert.Equal("2.00", ChildValue(gen.Element("DatiBollo"), "ImportoBollo"))

        ' Lines numbered in order; the unit price comes from the taxable amount, rounded half up (24.69 / 2 = 12.345).
        Dim lines = Descendants(doc, "DettaglioLinee")
        Assert.Equal({"1", "2", "3"}, lines.Select(Function(l) ChildValue(l, "NumeroLinea")).ToArray())
        ' 100 / 2 = 50.00. 24.69 / 2 = 12.345 rounds half up to 12.35, where rounding half to even
        ' would give 12.34. The stamp line gives 2.00.
        Assert.Equal({"50.00", "12.35", "2.00"}, lines.Select(Function(l) ChildValue(l, "PrezzoUnitario")).ToArray())
        ' The taxable 22% line carries no Natura. The exempt line carries N4, and the stamp line
        ' N1.
        Assert.Equal({Nothing, "N4", "N1"}, lines.Select(Function(l) ChildValue(l, "Natura")).ToArray())
        Assert.Equal("Bollo in fattura", ChildValue(lines(2), "Descrizione"))

        ' One summary row per rate and nature, the stamp line included.
        Dim riep = Descendants(doc, "DatiRiepilogo").ToDictionary(Function(r) ChildValue(r, "AliquotaIVA") & "/" & ChildValue(r, "Natura"), Function(r) ChildValue(r, "ImponibileImporto") & "/" & ChildValue(r, "Imposta"))
        Assert.Equal(3, riep.Count)
        Assert.Equal("100.00/22.00", riep("22.00/"))
        Assert.Equal("24.69/0.00", riep("0.00/N4"))
        Assert.Equal("2.00/0.00", riep("0.00/N1"))

        Dim pag = Descendants(doc, "DettaglioPagamento").Single()
        Assert.Equal("TP02", Descendants(doc, "CondizioniPagamento").Single().Value)
        ' The mode comes from Tabella_Pagamento.Codice_FE, the due date and amount from
        ' Gestione_Pagamenti, and the IBAN from the issuer.
        Assert.Equal({"MP05", "2024-03-31", "148.69", "IT60X0542811101000000123456"},
                     {ChildValue(pag, "ModalitaPagamento"), ChildValue(pag, "DataScadenzaPagamento"), ChildValue(pag, "ImportoPagamento"), ChildValue(pag, "IBAN")})
    End Sub

    <Fact>
    Public Sub Op2AndOp3_StopAtTheRefusedLicence()
        Dim db = NewDb("mile"), dir = Seed(db), log As String = Nothing
        ' Marks the invoice as already queued (queue 5, status 1) so operations 2 and 3 have
        ' something to act on.
        Exec(db, "UPDATE Testate_FA SET ID_Coda_FE=5, Stato_FE=1")
        Exec(db, "UPDATE wTmp_MovimentiPN_SQL SET ID_Pacchetto=5, Tipologia=1")
        For Each op In {2, 3}
            ' A program exit of -1 is seen here as 255. Both operations stop at the licence
            ' request of the e-invoicing service.
            Assert.Equal(255, RunOp(db, op, log))
            Assert.Contains("richiesta della licenza di PA Digitale", log)
        Next
        Assert.Empty(Directory.GetFiles(dir))
        Dim row = Table(db, "SELECT Nome_File_FE, ID_Coda_FE, Stato_FE FROM Testate_FA").Rows(0)
        Assert.True(IsDBNull(row(0)))
        ' Neither operation changed the file name, queue or status.
        Assert.Equal({5, 1}, {CInt(row(1)), CInt(row(2))})
    End Sub

    ' A file already sent under digit 0 is rebuilt under digit 1, also with a 16-character issuer tax code.
    <Fact>
    Public Sub Op1_RaisesTheFileDigitOfASentInvoice()
        Dim db = NewDb("mile"), dir = Seed(db, CF_16), log As String = Nothing
        ' DesVendita holds the name already sent with digit 0, and a payment date is set on the
        ' movement.
        Exec(db, "UPDATE wTmp_MovimentiPN_SQL SET DesVendita='IT" & CF_16 & "02401_00042.xml', Data_Pagamento={d '2024-03-10'}")
        Assert.Equal(0, RunOp(db, 1, log))
        ' Same name as before, with the file digit raised from 0 to 1.
        Dim name = "IT" & CF_16 & "12401_00042.xml"
        Assert.True(File.Exists(Path.Combine(dir, name)))
        Assert.Equal(name, Scalar(db, "SELECT Nome_File_FE FROM Testate_FA"))
    End Sub

    ' Split-payment VAT gets its own summary row marked "S"; lines of one package merge into one line.
    <Fact>
    Public Sub Op1_SplitPaymentSummaryAndPackageLines()
        Dim db = NewDb("mile"), dir = Seed(db), log As String = Nothing
        ' The 22% line gets a split-payment VAT code and rate, so its 100/22 summary row must be
        ' marked "S".
        Exec(db, "UPDATE Righe_FA SET Cd_IVA_S='22S', Aliquota_IVA_S=22 WHERE Codice_Prodotto='ABB'")
        ' Two lines of package 3: 36.6 + 18.3 = 54.9 VAT included, which is 45.00 taxable and 9.90
        ' VAT.
        Exec(db, "INSERT INTO Righe_FA (Codice, CodiceContatore, Codice_Prodotto, Cd_IVA, Aliquota_IVA, Qta, Prezzo_Unitario, DesManuale, ID_Pacchetto) VALUES ('15', 'A', 'P1', '22', 22, 1, 36.6, 'Pacchetto estate', 3)")
        Exec(db, "INSERT INTO Righe_FA (Codice, CodiceContatore, Codice_Prodotto, Cd_IVA, Aliquota_IVA, Qta, Prezzo_Unitario, DesManuale, ID_Pacchetto) VALUES ('15', 'A', 'P2', '22', 22, 1, 18.3, 'Pacchetto estate', 3)")
        Assert.Equal(0, RunOp(db, 1, log))

        Dim doc = XDocument.Load(Directory.GetFiles(dir).Single())
        Dim pack = Descendants(doc, "DettaglioLinee").Last()
        ' The package appears as a single line numbered 4, the last one, priced at the 45.00
        ' taxable total.
        Assert.Equal({"4", "Pacchetto estate", "45.00", "45.00"}, {ChildValue(pack, "NumeroLinea"), ChildValue(pack, "Descrizione"), ChildValue(pack, "PrezzoUnitario"), ChildValue(pack, "PrezzoTotale")})
        Dim riep = Descendants(doc, "DatiRiepilogo").Where(Function(r) ChildValue(r, "AliquotaIVA") = "22.00").ToList()
        Assert.Equal(2, riep.Count)
        Dim split = riep.Single(Function(r) ChildValue(r, "EsigibilitaIVA") = "S")
        Assert.Equal({"100.00", "22.00"}, {ChildValue(split, "ImponibileImporto"), ChildValue(split, "Imposta")})
        Assert.NotNull(ChildValue(split, "RiferimentoNormativo"))
        Dim plain = riep.Single(Function(r) ChildValue(r, "EsigibilitaIVA") Is Nothing)
        ' The package's ordinary 22% summary stays separate from the split-payment one.
        Assert.Equal({"45.00", "9.90"}, {ChildValue(plain, "ImponibileImporto"), ChildValue(plain, "Imposta")})
    End Sub

    ' A credit note is a TD04 linked to the invoice it reverses, and takes that invoice's order and CIG (FPA12).
    <Fact>
    Public Sub Op1_CreditNoteLinksTheOriginalInvoice()
        Dim db = NewDb("mile"), dir = Seed(db), log As String = Nothing
        ' This runs before invoice 16 is inserted, so only the original invoice 15 gets the order
        ' number and CIG the credit note must take over.
        Exec(db, "UPDATE Testate_FA SET Num_Doc_FE='ORD-7', Codice_CIG_FE='Z123456789'")
        Exec(db, "INSERT INTO Testate_FA (Codice, CodiceContatore, Sottotipo_FA, Data_Reg) VALUES ('16', 'A', 2, {d '2024-03-20'})")
        ' The credit line points back at invoice 15 of counter A through the _Prov columns.
        Exec(db, "INSERT INTO Righe_FA (Codice, CodiceContatore, Codice_Prodotto, Cd_IVA, Aliquota_IVA, Qta, Prezzo_Unitario, DesManuale, Codice_Prov, CodiceContatore_Prov, ID_Prov) VALUES ('16', 'A', 'ABB', '22', 22, 1, 61, 'Storno abbonamento', '15', 'A', 1)")
        ' The movement now selects document 16, with transaction 43 (file "_00043") and a negative
        ' amount of -61, and no stamp data.
        Exec(db, "UPDATE wTmp_MovimentiPN_SQL SET Codice='16', Cd_Transazione=43, Data_Mov={d '2024-03-20'}, DareAvere=2, Importo=-61, Fatturato=0, Nome=NULL, Cd_Iva_S=NULL")
        Assert.Equal(0, RunOp(db, 1, log))

        Dim doc = XDocument.Load(Path.Combine(dir, "IT" & CF_11 & "02401_00043.xml"))
        Assert.Equal("TD04", Descendants(doc, "TipoDocumento").Single().Value)
        ' The negative movement of -61 is expected as a positive total of 61.00.
        Assert.Equal("61.00", Descendants(doc, "ImportoTotaleDocumento").Single().Value)
        Dim coll = Descendants(doc, "DatiFattureCollegate").Single()
        Assert.Equal({"A_15", "2024-03-05"}, {ChildValue(coll, "IdDocumento"), ChildValue(coll, "Data")})
        Dim contr = Descendants(doc, "DatiContratto").Single()
        Assert.Equal({"ORD-7", "Z123456789"}, {ChildValue(contr, "IdDocumento"), ChildValue(contr, "CodiceCIG")})
        ' With contract data present the format switches to FPA12.
        Assert.Equal("FPA12", doc.Root.Attribute("versione").Value)
        Assert.Equal("FPA12", Descendants(doc, "FormatoTrasmissione").Single().Value)
    End Sub

    ' Missing buyer data skip the invoice (exit 1); payment conditions without an IBAN stop the batch (exit -1).
    <Fact>
    Public Sub Op1_MissingDataSkipOrStop()
        Dim db = NewDb("mile"), dir = Seed(db), log As String = Nothing
        Exec(db, "UPDATE Anagrafica_Clienti SET Cap=NULL")
        ' Exit 1, the invoice is skipped, and the log names counter and number ("A 15").
        Assert.Equal(1, RunOp(db, 1, log))
        Assert.Contains("Dati anagrafici dell'utente mancanti per la fattura A 15", log)
        Assert.Empty(Directory.GetFiles(dir))
        Assert.True(IsDBNull(Scalar(db, "SELECT Nome_File_FE FROM Testate_FA")))

        ' A fresh database and folder, so the IBAN case starts from a clean seed.
        db = NewDb("mile") : dir = Seed(db)
        Exec(db, "UPDATE Anagrafica_Intestazioni_FA SET IBAN=NULL")
        ' Exit -1 (seen as 255): the whole batch stops and no file is written.
        Assert.Equal(255, RunOp(db, 1, log))
        Assert.Contains("IBAN mancante", log)
        Assert.Empty(Directory.GetFiles(dir))
    End Sub

End Class
