' SmallPay operations of DorveVex.exe (codes 101-122): a fresh database set up for SmallPay only, a run, then the
' rows, the plans the SmallPay stand-in keeps and the mails RentaFen.exe sent.
Public Class SmallPayTests

    ''' <summary>Sale 101 with three SmallPay instalments, its plan created (op 101).</summary>
    Private Shared Function PlanCreated() As String
        ' The ServicePay settings are left NULL, so only SmallPay is configured.
        Dim db = NewShop(servicePay:=False)
        ' Three type-4 instalments of 200.00 each; type 4 carries SmallPay service SVC-1.
        Sale(db, 101, 4, "200 2026-02-10", "200 2026-03-10", "200 2026-04-10")
        ' Operation 101 creates the plan for sale 101, and the tests built on it need it to
        ' succeed.
        Assert.Equal(0, DorveVex(db, "101 101 0 OP1"))
        Return db
    End Function

    Private Shared Sub SetPlan(db As String, Optional status As String = Nothing, Optional installment As Object = Nothing, Optional state As String = Nothing)
        ' The service keys plans by the database name as domain and payment id 101. Status and
        ' instalment state go only when given, and an installment id needs its state sent with it.
        Post("smallpay/test/state", "{""domain"":""" & db & """,""paymentId"":101" &
             If(status Is Nothing, "", ",""status"":""" & status & """") &
             If(installment Is Nothing, "", ",""installmentId"":" & installment & ",""transactionStatus"":""" & state & """") & "}")
    End Sub

    Private Shared Function InstallmentId(db As String, n As Integer) As Object
        ' The instalment at index n of the remote plan's list.
        Return RemotePlan(db, 101)("installments")(n)("installmentId")
    End Function

    <Fact>
    Public Sub CreatePlan_StoresOperationAndMailsPaymentLink()
        Dim db = PlanCreated()

        Dim p = RemotePlan(db, 101)
        ' Merchant SPM-1 and service SVC-1 come from the settings and the payment type. The 600.00
        ' goes as 60000 cents, with first payment 0 and three instalments.
        Assert.Equal("SPM-1|SVC-1|60000|0|3|Anna|" & db & "@example.it", String.Join("|", p("merchant"), p("service"), p("totalAmount"), p("firstPaymentAmount"), p("installments").Count, p("payer")("firstName"), p("payer")("eMailAddress")))
        ' The plan's operationId is stored as ID_SmallPay, and the sale takes state 1.
        Assert.Equal(p("operationId") & "|1", Rows(db, "SELECT ID_SmallPay, Stato_SmallPay FROM Gestione_Vendite"))
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(*) FROM wTmp_VenditeIncas")))
        Dim mail = Assert.Single(MailsTo(db & "@example.it"))
        ' The mail carries the payment link built from the operationId.
        Assert.Contains("smallpay/pay/" & p("operationId"), mail)
    End Sub

    <Fact>
    Public Sub CreatePlans_ASaleWithoutClient_IsNotSentToThePreviousSalesClient()
        Dim db = NewShop(servicePay:=False)
        Sale(db, 101, 4, "200 2026-02-10")
        Sale(db, 102, 4, "200 2026-02-10")
        ' Sale 102 loses its client, and both sales are queued in the session table.
        Seed(db, "UPDATE Gestione_Vendite SET Codice_Cliente=NULL WHERE Cd_Transazione=102",
                 "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione) VALUES (101)",
                 "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione) VALUES (102)")

        ' the queue is worked (sale 0): 101 is sent, 102 has no one to mail and stays queued
        Assert.Equal(256 - 1, DorveVex(db, "101 0 0 OP1"))

        ' Only one mail goes to CL1's address, so sale 102 was not mailed there in place of its
        ' missing client.
        Assert.Single(MailsTo(db & "@example.it"))
        ' Only sale 102 remains queued.
        Assert.Equal("102", Rows(db, "SELECT Cd_Transazione FROM wTmp_VenditeIncas"))
    End Sub

    <Fact>
    Public Sub CreatePlans_ASaleWithoutSmallPayInstalments_IsNotSentWithThePreviousSalesService()
        Dim db = NewShop(servicePay:=False)
        Sale(db, 101, 4, "200 2026-02-10")
        ' sale 102 is paid in cash: it has no instalment of a SmallPay payment type, so no service
        Sale(db, 102, 1, "50 2026-02-10")
        Seed(db, "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione) VALUES (101)",
                 "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione) VALUES (102)")

        ' The run ends with 255 (256 - 1) because one of the queued sales failed.
        Assert.Equal(256 - 1, DorveVex(db, "101 0 0 OP1"))

        ' No plan was created for sale 102.
        Assert.False(Billing("smallpay")("plans").ContainsKey(db & "/102"))
        ' Sale 101 went out with state 1, while 102 stayed at 0.
        Assert.Equal("101|1;102|0", Rows(db, "SELECT Cd_Transazione, Stato_SmallPay FROM Gestione_Vendite ORDER BY Cd_Transazione"))
        Assert.Equal("102", Rows(db, "SELECT Cd_Transazione FROM wTmp_VenditeIncas"))
    End Sub

    <Fact>
    Public Sub DeleteCheck_AllowedOnlyBeforeActivation()
        Dim db = PlanCreated()
        ' Operation 102 checks whether the plan can be deleted; this is allowed while the plan is
        ' not active.
        Assert.Equal(0, DorveVex(db, "102 101 0 OP1"))
        SetPlan(db, "ATTIVO")
        ' Reason 100 once the plan is ATTIVO, and the remote plan keeps its status.
        Assert.Equal(256 - 100, DorveVex(db, "102 101 0 OP1"))
        Assert.Equal("ATTIVO", RemotePlan(db, 101)("status"))
    End Sub

    <Fact>
    Public Sub DeleteInstalments_OneUnpaidOrAllUnpaid()
        Dim db = PlanCreated()
        ' The plan is active and its first instalment is paid.
        SetPlan(db, "ATTIVO", InstallmentId(db, 0), "PAGATO")
        ' The sync runs first, so the local instalments hold the remote ids that the lookups below
        ' use.
        Assert.Equal(0, DorveVex(db, "106 101 0 OP1"))
        Dim second = Scalar(db, "SELECT ID FROM Gestione_Pagamenti WHERE ID_SmallPay=" & InstallmentId(db, 1))
        Dim first = Scalar(db, "SELECT ID FROM Gestione_Pagamenti WHERE ID_SmallPay=" & InstallmentId(db, 0))

        ' Operation 105 deletes one instalment; it is refused with reason 101 for the paid one.
        Assert.Equal(256 - 101, DorveVex(db, "105 101 " & first & " OP1"))
        Assert.Equal(0, DorveVex(db, "105 101 " & second & " OP1"))
        ' The result in list order is paid, deleted, still due.
        Assert.Equal("PAGATO|ELIMINATO|DA PAGARE", String.Join("|", CType(RemotePlan(db, 101)("installments"), ArrayList).Cast(Of Object).Select(Function(i) i("transactionStatus"))))

        ' Operation 122 deletes every unpaid instalment and leaves the paid one.
        Assert.Equal(0, DorveVex(db, "122 101 0 OP1"))
        Assert.Equal("PAGATO|ELIMINATO|ELIMINATO", String.Join("|", CType(RemotePlan(db, 101)("installments"), ArrayList).Cast(Of Object).Select(Function(i) i("transactionStatus"))))
    End Sub

    <Fact>
    Public Sub Sync_ActivationReplacesLocalInstalments_LaterPaymentsAreRecorded()
        Dim db = PlanCreated()
        SetPlan(db, "ATTIVO")

        ' With the plan active, the sync replaces the local instalments with the remote ones.
        Assert.Equal(0, DorveVex(db, "106 101 0 OP1"))
        Assert.Equal("2", Rows(db, "SELECT Stato_SmallPay FROM Gestione_Vendite"))
        ' Each instalment, in due-date order, takes its remote id, state 1 and unpaid.
        Assert.Equal(InstallmentId(db, 0) & "|1|0;" & InstallmentId(db, 1) & "|1|0;" & InstallmentId(db, 2) & "|1|0",
                     Rows(db, "SELECT ID_SmallPay, Stato_SmallPay, Pagato FROM Gestione_Pagamenti ORDER BY Scadenza_Pagamento"))

        ' Only the second instalment is marked paid remotely.
        SetPlan(db, installment:=InstallmentId(db, 1), state:="PAGATO")
        Assert.Equal(0, DorveVex(db, "106 101 0 CASSA2"))
        ' Only the second instalment becomes state 2, paid and recorded with operator CASSA2.
        Assert.Equal("1|0|;2|1|CASSA2;1|0|", Rows(db, "SELECT Stato_SmallPay, Pagato, Codice_Operatore FROM Gestione_Pagamenti ORDER BY Scadenza_Pagamento"))
    End Sub

    <Fact>
    Public Sub CashDesk_MultiDeskClosesEarlierSessions_TodaysStaysOpenThroughTheDay()
        Dim db = NewShop(servicePay:=False)
        ' Multi-desk is on, with one desk opened on 2026-01-05 and a 40.00 type-4 payment made
        ' that day.
        Seed(db, "UPDATE Impostazioni_Funzionamento SET Multi_Cassa=-1",
                 "INSERT INTO Gestione_Cassa (Data_Apertura, Ora_Apertura, Operatore_Apertura, Multi_Cassa) VALUES ('2026-01-05', '1900-01-01 00:00:00', 'OP1', -1)",
                 "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Codice_Cliente, Tipo_Scadenza, Costo_Pagamento, Pagato, Data_Pagamento) VALUES (101, 'CL1', 4, 40, 1, '2026-01-05')")

        Assert.Equal(0, DorveVex(db, "107 0 0 OP1"))
        ' The second run of the day opens no third desk.
        Assert.Equal(0, DorveVex(db, "107 0 0 OP1"))

        ' The old desk is closed on its opening date with 40, and today's desk is open at 0.
        Assert.Equal("1|40;0|0", Rows(db, "SELECT CASE WHEN Data_Chiusura=Data_Apertura THEN 1 ELSE 0 END, Importo_Chiusura FROM Gestione_Cassa ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub RegenerateFirstPayment_RefusedOnceItIsPaid()
        Dim db = PlanCreated()
        ' Operation 111 regenerates the first payment, and the service counts each regeneration.
        Assert.Equal(0, DorveVex(db, "111 101 0 OP1"))
        Assert.Equal(1, RemotePlan(db, 101)("regenerated"))
        ' the service answers 409 {"error": ...}: the run fails
        SetPlan(db, "ATTIVO", InstallmentId(db, 0), "PAGATO")
        ' Once the first instalment is paid, the run fails with 255 (256 - 1).
        Assert.Equal(256 - 1, DorveVex(db, "111 101 0 OP1"))
    End Sub

End Class
