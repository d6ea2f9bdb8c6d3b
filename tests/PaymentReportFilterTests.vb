''' <summary>The header fields that choose the rows of the payment reports (MakePaymentReport).</summary>
Public Class PaymentReportFilterTests

    ''' <summary>
    ''' Alpha (1, category 7) and Beta (2, category 8); accounts 411 (category 5) and 412 (6). Alpha's
    ''' sales invoice 101 (1000, account 411, department 10, project 20, registers 41-45 and 51-55,
    ''' employee 30, worker 31, state K, due 01-10 at 0.1 % a day) is paid 400 by 201 (state H) and 100
    ''' by 202; Beta's sales invoice 102 (500) is settled by the balancing document 203, its purchase
    ''' invoice 103 (300) is open. Prepayments: Alpha's income 204 (150), Beta's outgo 205 (80).
    ''' </summary>
    Private Shared Sub Data(ByVal db As TestDb)
        ' The category filters below match against these categories: company 7 and 8, and account
        ' 5 and 6.
        db.Sql("INSERT INTO GRCompany (ID, IDGRCompanyCat) VALUES (1, 7), (2, 8)")
        db.Sql("INSERT INTO BRAccount (ID, IDBRAccountCat) VALUES (411, 5), (412, 6)")
        db.Sql("INSERT INTO GRDepartment (ID, IDGRDepartmentCat) VALUES (10, 3)")
        db.Sql("INSERT INTO GRProject (ID, IDGRProjectCat) VALUES (20, 4)")
        db.Sql("INSERT INTO EREmployee (ID, IDEREmployeeCat) VALUES (30, 9), (31, 2)")
        ' Invoice 101 carries a value in every column a list filter checks, so each single filter
        ' in the first test can keep it on its own.
        db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, IDBRAccount, TotalAmount, TotalAmountBase, TotalAmountRef, DocState, PromptDate, PenaltyPercent, IDGRDepartment, IDGRProject" &
               ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5, IDEREmployee, IDWorker)" &
               " VALUES (101, 'SDInvoice', '2026-01-05', 1, 1, 411, 1000, 1000, 500, 'K', '2026-01-10', 0.1, 10, 20, 41, 42, 43, 44, 45, 51, 52, 53, 54, 55, 30, 31)")
        ' Voucher 201 has state H, and its 400 counts only with CountHalfPayments.
        db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, IDBRAccount, TotalAmount, TotalAmountBase, TotalAmountRef, DocState) VALUES (102, 'SDInvoice', '2026-01-06', 2, 1, 412, 500, 500, 250, NULL)" &
               ", (103, 'PDInvoice', '2026-01-07', 2, 1, 412, 300, 300, 150, NULL), (201, 'VDBank', '2026-01-20', 1, 1, 0, 400, 400, 200, 'H'), (202, 'VDBank', '2026-01-22', 1, 1, 0, 100, 100, 50, NULL)" &
               ", (203, 'VDBalanceDoc', '2026-01-25', 2, 1, 0, 500, 500, 250, NULL), (204, 'VDBank', '2026-01-26', 1, 1, 0, 150, 150, 75, NULL), (205, 'VDCash', '2026-01-27', 2, 1, 0, 80, 80, 40, NULL)")
        db.Sql("INSERT INTO L_SDInvoice (IDRef, KMDInf) VALUES (101, 0), (102, 0)")
        db.Sql("INSERT INTO L_PDInvoice (IDRef, KMDInf) VALUES (103, 0)")
        ' Voucher 205 is the only outgoing one.
        db.Sql("INSERT INTO L_VDVOUCHER (IDREF, ISOUTGO) VALUES (201, 0), (202, 0), (203, 0), (204, 0), (205, 1)")
        ' Rows 304 and 305 name their own voucher with DocAmount 0; these are the prepayments. Row
        ' 303 settles 102 through the balancing document 203.
        db.Sql("INSERT INTO VDVOUCHERROW (ID, IDVDVoucher, IDSourceDoc, IsOutgo, Amount, AmountBase, AmountRef, DocAmount, IDBRAccount) VALUES (301, 201, 101, 0, 400, 400, 200, 400, 411)" &
               ", (302, 202, 101, 0, 100, 100, 50, 100, 411), (303, 203, 102, 0, 500, 500, 250, 500, 412), (304, 204, 204, 0, 150, 150, 75, 0, 411), (305, 205, 205, 1, 80, 80, 40, 0, 412)")
    End Sub

    ''' <summary>The report of a new header as of 2026-01-31 with the fields "Name=Value": its document rows' Columns, "a|b;c|d".</summary>
    Private Shared Function Docs(ByVal db As TestDb, ByVal Type As String, ByVal Fields As String, Optional ByVal Columns As String = "IDGDocument") As String
        ' CompOrder sits right after EndDate so that it can be cut out by position below.
        Dim f As New List(Of Object) From {"EndDate", #2026-01-31#, "CompOrder", "A"}
        ' Split without a delimiter breaks Fields on spaces, so no value may contain one. Each
        ' Name=Value adds the name and then its value as a string.
        For Each pair In Split(Fields)
            f.AddRange(Split(pair, "="))
        Next
        ' Only VPBalanceDebt takes CompOrder; for every other type the pair at indices 2 and 3 is
        ' removed.
        If Type <> "VPBalanceDebt" Then f.RemoveRange(2, 2)
        Dim id = db.NewRecord(Type, f.ToArray())
        db.Exec(Type, "MakeReport", "ID/1", id)
        ' Any type other than the two named reads from VPBalanceDoc.
        Dim Table = If(Type = "VPInvoicesMadeOut", "VPIMadeOutDoc", If(Type = "VPSettlements", "VPSettlDoc", "VPBalanceDoc"))
        ' Columns are joined with a bar and rows with a semicolon, in IDGDocument order. An empty
        ' report makes group_concat return NULL, which Convert.ToString turns into an empty
        ' string.
        Return Convert.ToString(db.Value("SELECT group_concat(" & Replace(Columns, ",", " || '|' || ") & ", ';') FROM (SELECT * FROM " & Table & " WHERE ID" & Type & "=" & id & " ORDER BY IDGDocument)"))
    End Function

    <Fact>
    Public Sub ListsOfIDsAndCategoriesKeepTheDocumentsWhoseColumnTheyName()
        Using db As New TestDb
            Data(db)
            ' With paid invoices shown, all three invoices appear, and prepayments stay out
            ' because CountPrepayments is not set.
            Assert.Equal("101;102;103", Docs(db, "VPInvoicesMadeOut", "ShowPaidInvoices=1"))
            For Each f In Split("GRDepartmentIDs=10 GRProjectIDs=20 GARegister1IDs=41 GARegister2IDs=42 GARegister3IDs=43 GARegister4IDs=44 GARegister5IDs=45 GBRegister1IDs=51 GBRegister2IDs=52" &
                                " GBRegister3IDs=53 GBRegister4IDs=54 GBRegister5IDs=55 EREmployeeIDs=30 WorkerIDs=31 IDGRCompanyCat=7 IDBRAccountCat=5 IDGRDepartmentCat=3 IDGRProjectCat=4 IDEREmployeeCat=9 IDWorkerCat=2")
                ' The filter is prefixed to both sides so that a failing assertion names it.
                Assert.Equal(f & ":101", f & ":" & Docs(db, "VPInvoicesMadeOut", "ShowPaidInvoices=1 " & f))
            Next
            ' Filters that match no document leave the report empty.
            Assert.Equal("", Docs(db, "VPSettlements", "ShowBalanceDoc=1 CountHalfPayments=1 GRDepartmentIDs=99 GRProjectIDs=99 WorkerIDs=99"))
            ' Invoice account category 6 and company category 8 both lead to partner 2. That keeps
            ' its invoice 102, settled on account 412, and its outgoing prepayment 205.
            Assert.Equal("102;205", Docs(db, "VPSettlements", "ShowBalanceDoc=1 IDInvoiceAccountCat=6 IDGRCompanyCat=8"))
            ' Filtered by account category 6, the balance report keeps both of partner 2's
            ' invoices on account 412.
            Assert.Equal("102;103", Docs(db, "VPBalanceDebt", "ShowPaidInvoices=1 IDBRAccountCat=6"))
        End Using
    End Sub

    <Fact>
    Public Sub HalfPaymentsBalancingDocumentsSidePartnerTotalsAndTheDocumentsColumns()
        Using db As New TestDb
            Data(db)
            ' Without CountHalfPayments only the 100 of voucher 202 counts, and the 400 of state-H
            ' voucher 201 is left out.
            Assert.Equal("101|100.0", Docs(db, "VPInvoicesMadeOut", "ReportType=S GRCompanyIDs=1", "IDGDocument,PaidAmount"))
            ' With it, the paid amount is 400 + 100 = 500.
            Assert.Equal("101|500.0", Docs(db, "VPInvoicesMadeOut", "ReportType=S GRCompanyIDs=1 CountHalfPayments=1", "IDGDocument,PaidAmount"))
            ' Invoice 102, settled by a balancing document, is hidden unless ShowBalanceDoc is
            ' set.
            Assert.Equal("205", Docs(db, "VPSettlements", "GRCompanyIDs=2"))
            Assert.Equal("102;205", Docs(db, "VPSettlements", "ShowBalanceDoc=1 GRCompanyIDs=2"))
            ' Report type S keeps the sales invoices and the incoming prepayment, and type P keeps
            ' the purchase invoice and the outgoing one.
            Assert.Equal("101;102;204", Docs(db, "VPInvoicesMadeOut", "ShowPaidInvoices=1 CountPrepayments=1 ReportType=S"))
            Assert.Equal("103;205", Docs(db, "VPInvoicesMadeOut", "ShowPaidInvoices=1 CountPrepayments=1 ReportType=P"))
            ' Alpha's total is 1150, due 1050; Beta's 880, due 380.
            Assert.Equal("101;204", Docs(db, "VPInvoicesMadeOut", "ShowPaidInvoices=1 CountPrepayments=1 CDocAmountMin=1000"))
            ' The limits apply to partner totals. Partner 1 is due 1050, over the maximum of 1000,
            ' so only partner 2's documents pass, with a total of 880 and 380 due.
            Assert.Equal("102;103;205", Docs(db, "VPInvoicesMadeOut", "ShowPaidInvoices=1 CountPrepayments=1 CDocAmountMin=800 CDueAmountMax=1000"))
            ' With penalties computed from the penalty begin date, CurTotalAmount is 1010.1
            ' against an Amount of 1000. The account and state come from the invoice.
            Assert.Equal("101|411|K|1000.0|1010.1", Docs(db, "VPInvoicesMadeOut", "ComputePenalties=1 PenaltyBegin=2026-01-21 GRCompanyIDs=1", "IDGDocument,IDBRAccount,DocState,Amount,CurTotalAmount"))
        End Using
    End Sub

End Class
