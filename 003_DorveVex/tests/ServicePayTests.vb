' ServicePay operations of DorveVex.exe (codes 0-10, 22): a fresh database, a run, then the rows and what the
' ServicePay stand-in keeps.
Public Class ServicePayTests

    ''' <summary>
    ''' Pairs the remote sale id stored locally on sale 101 with the record the service keeps under
    ''' that id.
    ''' </summary>
    Private Shared Function SentSale(db As String) As Tuple(Of Long, Dictionary(Of String, Object))
        Dim id = CLng(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101"))
        Return Tuple.Create(id, RemoteSale(id))
    End Function

    ''' <summary>A sale of two card instalments already sent (op 1), as the service keeps it.</summary>
    Private Shared Function SaleSent(db As String) As Long
        ' Two type-2 instalments, 250.00 and 350.00, add up to the sale's 600.00.
        Sale(db, 101, 2, "250 2026-02-10", "350 2026-03-10")
        ' Operation 1 sends sale 101; a non-zero exit here fails every test built on this helper.
        Assert.Equal(0, DorveVex(db, "1 101 0 OP1"))
        ' The remote id written back by the send is what the tests use to read and alter the
        ' remote sale.
        Return CLng(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101"))
    End Function

    Private Shared Function Instalment(saleId As Long, n As Integer) As Object
        ' Instalments are taken by position in the remote list. Index 0 is the one due 2026-02-10
        ' and index 1 the one due 2026-03-10, as the ordering check in
        ' NewSale_IsSentAndTakesTheServiceIds shows.
        Return RemoteSale(saleId)("instalments")(n)("instalment_id")
    End Function

    <Fact>
    Public Sub NewSale_IsSentAndTakesTheServiceIds()
        Dim db = NewShop()
        Dim saleId = SaleSent(db)

        Dim s = RemoteSale(saleId)
        ' The merchant code and the e-mail address both come from the database name set in
        ' NewShop. The service is the sale description with a trailing space. sepa is False
        ' because payment type 2 is not the SEPA type 5.
        Assert.Equal(db & "|" & db & "@example.it|Abbonamento annuale |2026-01-10|600|Anna|Rossi|False",
                     String.Join("|", s("merchant_code"), s("customer_email"), s("service"), s("sale_date"), s("sale_amount"), s("name"), s("surname"), s("sepa")))
        ' A successful send sets state 1 on the sale.
        Assert.Equal("1", Rows(db, "SELECT Stato_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101"))
        ' Local instalments ordered by due date take the remote ids in list order, each with state
        ' 1.
        Assert.Equal(Instalment(saleId, 0) & "|1;" & Instalment(saleId, 1) & "|1",
                     Rows(db, "SELECT ID_ServicePay, Stato_ServicePay FROM Gestione_Pagamenti ORDER BY Scadenza_Pagamento"))
        ' A sent sale leaves the wTmp_VenditeIncas queue.
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(*) FROM wTmp_VenditeIncas")))
    End Sub

    <Fact>
    Public Sub NewSale_WithoutEmail_FailsAndStaysQueued()
        Dim db = NewShop()
        Sale(db, 101, 2, "600 2026-02-10")
        Seed(db, "UPDATE Anagrafica_Clienti SET EMail=NULL")

        ' 255 is the general failure code (256 - 1); the refusals further on are written as 256
        ' minus a reason number.
        Assert.Equal(255, DorveVex(db, "1 101 0 OP1"))

        ' ID_ServicePay stays 0 and the sale remains in the queue.
        Assert.Equal("0", Rows(db, "SELECT ID_ServicePay FROM Gestione_Vendite"))
        Assert.Equal("101", Rows(db, "SELECT Cd_Transazione FROM wTmp_VenditeIncas"))
    End Sub

    <Fact>
    Public Sub InstalmentChange_OnlyOnClosedSaleWithInstalmentInError()
        Dim db = NewShop()
        Dim saleId = SaleSent(db)
        ' The local instalment ID is passed as the third argument.
        Dim rata = Scalar(db, "SELECT ID FROM Gestione_Pagamenti WHERE Scadenza_Pagamento='2026-02-10'")

        ' The change is refused with reason 102 while the remote sale is not closed.
        Assert.Equal(256 - 102, DorveVex(db, "4 101 " & rata & " OP1"))
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""sale_status"":""CLOSED""}")
        ' Once the sale is closed, the change is refused with reason 103 while the instalment is
        ' not in error.
        Assert.Equal(256 - 103, DorveVex(db, "4 101 " & rata & " OP1"))
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""instalment_id"":" & Instalment(saleId, 0) & ",""instalment_status"":""ERROR""}")
        ' The change is accepted only when both conditions hold.
        Assert.Equal(0, DorveVex(db, "4 101 " & rata & " OP1"))
        ' nothing verified when the read of the sale comes back empty or with an error outcome
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""read_reply"":""empty""}")
        Assert.Equal(255, DorveVex(db, "4 101 " & rata & " OP1"))
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""read_reply"":""error""}")
        Assert.Equal(255, DorveVex(db, "4 101 " & rata & " OP1"))
    End Sub

    <Fact>
    Public Sub CancelSale_RefusedOncePaid_ElseCanceledBothSides()
        Dim db = NewShop()
        Dim saleId = SaleSent(db)
        ' The sale is active and its first instalment is paid.
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""sale_status"":""ACTIVE"",""instalment_id"":" & Instalment(saleId, 0) & ",""instalment_status"":""PAID""}")

        ' Reason 100 means a sale with a paid instalment is not cancelled; the next line checks
        ' that the remote state stays ACTIVE.
        Assert.Equal(256 - 100, DorveVex(db, "2 101 0 OP1"))
        Assert.Equal("ACTIVE", RemoteSale(saleId)("sale_status"))
        ' a read of the sale that comes back empty (gateway timeout) or with an error outcome: a failure, nothing cancelled
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""read_reply"":""empty""}")
        Assert.Equal(255, DorveVex(db, "2 101 0 OP1"))
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""read_reply"":""error""}")
        Assert.Equal(255, DorveVex(db, "2 101 0 OP1"))
        Assert.Equal("ACTIVE", RemoteSale(saleId)("sale_status"))

        ' An empty read_reply puts reads back to normal, and the first instalment goes back to
        ' PLANNED, so no instalment is paid any more.
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""read_reply"":"""",""instalment_id"":" & Instalment(saleId, 0) & ",""instalment_status"":""PLANNED""}")
        Assert.Equal(0, DorveVex(db, "2 101 0 OP1"))
        Assert.Equal("CANCELED", RemoteSale(saleId)("sale_status"))
        ' After the remote cancel, the local sale takes state 5.
        Assert.Equal("5", Rows(db, "SELECT Stato_ServicePay FROM Gestione_Vendite"))
    End Sub

    <Fact>
    Public Sub CloseInstalment_RefusedWhenPaid()
        Dim db = NewShop()
        Dim saleId = SaleSent(db)
        Dim first = Scalar(db, "SELECT ID FROM Gestione_Pagamenti WHERE Scadenza_Pagamento='2026-02-10'")
        Dim second = Scalar(db, "SELECT ID FROM Gestione_Pagamenti WHERE Scadenza_Pagamento='2026-03-10'")
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""instalment_id"":" & Instalment(saleId, 0) & ",""instalment_status"":""PAID""}")

        ' Reason 101 for the first instalment, which is paid.
        Assert.Equal(256 - 101, DorveVex(db, "5 101 " & first & " OP1"))
        Assert.Equal(0, DorveVex(db, "5 101 " & second & " OP1"))

        Dim inst = RemoteSale(saleId)("instalments")
        ' The paid instalment stays PAID and only the second becomes CLOSED.
        Assert.Equal("PAID|CLOSED", inst(0)("instalment_status") & "|" & inst(1)("instalment_status"))
    End Sub

    <Fact>
    Public Sub Sync_MarksPaidInstalmentWithTheOperator()
        Dim db = NewShop()
        Dim saleId = SaleSent(db)
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""sale_status"":""ACTIVE"",""instalment_id"":" & Instalment(saleId, 0) & ",""instalment_status"":""PAID""}")

        ' The operator argument CASSA2 is what the paid instalment records.
        Assert.Equal(0, DorveVex(db, "6 101 0 CASSA2"))

        Assert.Equal("2", Rows(db, "SELECT Stato_ServicePay FROM Gestione_Vendite"))
        ' The first instalment gets state 3, paid, CASSA2 and today's date. The second keeps state
        ' 1, unpaid, with no operator and no date.
        Assert.Equal("3|1|CASSA2|1;1|0||0", Rows(db, "SELECT Stato_ServicePay, Pagato, Codice_Operatore, CASE WHEN Data_Pagamento=" & Today & " THEN 1 ELSE 0 END FROM Gestione_Pagamenti ORDER BY Scadenza_Pagamento"))
    End Sub

    <Fact>
    Public Sub Sync_ResendsSepaSaleMissingRemoteIds()
        Dim db = NewShop()
        Dim saleId = SaleSent(db)
        ' an instalment added locally after the sale went out, on SEPA, has no remote id yet
        Seed(db, "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Codice_Cliente, Tipo_Scadenza, Costo_Pagamento, Scadenza_Pagamento) VALUES (101, 'CL1', 5, 100, '2026-04-10')",
                 "UPDATE Gestione_Vendite SET Data_ServicePay='2026-01-11'")

        ' The sync sends the sale again as a new remote sale that replaces the old one.
        Assert.Equal(0, DorveVex(db, "6 101 0 OP1"))

        Dim newId = CLng(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite"))
        Assert.NotEqual(saleId, newId)
        Dim s = RemoteSale(newId)
        ' The new remote sale names the old one as previous_sale_id with replace_sale Y. It is
        ' flagged SEPA because of the type-5 instalment and carries all 3 instalments: the two
        ' sent before plus the new one.
        Assert.Equal(saleId & "|Y|True|3", s("previous_sale_id") & "|" & s("replace_sale") & "|" & s("sepa") & "|" & s("instalments").Count)
        ' The old remote sale is cancelled.
        Assert.Equal("CANCELED", RemoteSale(saleId)("sale_status"))
        ' Locally, Data_ServicePay is cleared and no instalment is left with ID_ServicePay 0.
        Assert.Equal("|0", Rows(db, "SELECT Data_ServicePay, (SELECT Count(*) FROM Gestione_Pagamenti WHERE ID_ServicePay=0) FROM Gestione_Vendite"))
    End Sub

    <Fact>
    Public Sub Session_SyncWritesOnlyTheQueueState()
        Dim db = NewShop()
        Dim saleId = SaleSent(db)
        Post("servicepay/test/state", "{""sale_id"":" & saleId & ",""sale_status"":""ACTIVE""}")
        ' A queue row for sale 101 with Tipologia 1, under session 77.
        Seed(db, "INSERT INTO wTmp_VenditeIncas_SQL (Codice_Cliente, Cd_Transazione, IDRif, Tipologia, ID_Sessione) VALUES ('CL1', 101, " & saleId & ", 1, 77)")

        ' This argument form ends with the session id, 77, which matches the queue row's
        ' ID_Sessione.
        Assert.Equal(0, DorveVex(db, "8 0 0 0 sa x 77"))

        ' Reading the ACTIVE sale moves the queue row's Tipologia from 1 to 2.
        Assert.Equal("2", Rows(db, "SELECT Tipologia FROM wTmp_VenditeIncas"))
        ' The sale's own Stato_ServicePay stays 1.
        Assert.Equal("1", Rows(db, "SELECT Stato_ServicePay FROM Gestione_Vendite"))
    End Sub

    <Fact>
    Public Sub SettingsCheck_AsTheWebServiceCallsIt()
        Dim db = NewShop()
        ' Operation 0 checks the settings and passes while the ServicePay key is set.
        Assert.Equal(0, DorveVex(db, "0 0 0 0 sa x 0"))
        Seed(db, "UPDATE Impostazioni_Funzionamento SET APIKey_ServicePay=NULL")
        ' Without APIKey_ServicePay, the check fails with 255.
        Assert.Equal(255, DorveVex(db, "0 0 0 0 sa x 0"))
    End Sub

    <Fact>
    Public Sub CashDesk_OpensOneDesk_MultiDeskClosesEachWithItsOwnTotal()
        Dim db = NewShop()
        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))
        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))
        ' With Multi_Cassa at 0, two runs leave a single desk row, opened today by OP1; a second
        ' row would make Rows return two values.
        Assert.Equal("OP1|1", Rows(db, "SELECT Operatore_Apertura, CASE WHEN Data_Apertura=" & Today & " THEN 1 ELSE 0 END FROM Gestione_Cassa"))

        db = NewShop()
        ' Multi-desk is on, with desks opened on 2026-01-05 and 2026-01-06 and a 50.00 payment
        ' made on the 5th.
        Seed(db, "UPDATE Impostazioni_Funzionamento SET Multi_Cassa=-1",
                 "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura, Multi_Cassa) VALUES ('2026-01-05', '1900-01-01 08:00:00', 'OP1', -1)",
                 "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura, Multi_Cassa) VALUES ('2026-01-06', '1900-01-01 08:00:00', 'OP1', -1)",
                 "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Codice_Cliente, Tipo_Scadenza, Costo_Pagamento, Pagato, Data_Pagamento) VALUES (101, 'CL1', 2, 50, 1, '2026-01-05')")

        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))
        ' a later run of the same day leaves today's desk open
        Assert.Equal(0, DorveVex(db, "7 0 0 OP1"))

        ' Each earlier desk is closed on its own opening date with that day's takings: 50 for the
        ' 5th and 0 for the 6th. The third row, opened today, is still open with zeros.
        Assert.Equal("1|50|50;1|0|0;0|0|0",
                     Rows(db, "SELECT CASE WHEN Data_Chiusura=Data_Apertura THEN 1 ELSE 0 END, Importo_Movimenti, Importo_Chiusura FROM Gestione_Cassa ORDER BY ID"))
    End Sub

End Class
