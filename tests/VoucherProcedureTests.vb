''' <summary>
''' Tests the voucher procedures that create a bank-in voucher from selected sales invoices, total
''' and number it on AfterUpdate, and invoice the unassigned part of an incoming voucher. Each test
''' opens its own TestDb in a Using block and calls Data first. It then drives the procedures
''' through db.Exec and reads the results back with SQL through db.Value. Refusals are checked
''' through the messages collected in db.Callback, and TargetID is read from the parameters that
''' db.Exec returns.
''' </summary>
Public Class VoucherProcedureTests

    ''' <summary>Currency, partners, the owner's bank account, the VDBankIn options and two open sales invoices (100 of 1000, 101 of 500).</summary>
    Private Shared Sub Data(ByVal db As TestDb)
        db.Sql("INSERT INTO GRCurrency (ID, Code, DivThreshold, FixedRate) VALUES (1, 'ALL', 0, 1)")
        db.Sql("INSERT INTO GRCompany (ID, Code, Name, LocationAddr) VALUES (10, 'P1', 'Partner One', 'Street 1'), (5, 'OWN', 'Us', '')")
        db.Sql("INSERT INTO BRAccount (ID, Code) VALUES (7, '5120')")
        db.Sql("INSERT INTO GRBankAccount (ID, IDBRAccount, IDGRCompany, IDGRCurrency, IsDefault, Name, ReferenceNo) VALUES (3, 7, 5, 1, 1, 'BANK1', 'AL01')")
        ' The user-0 options give base currency 1, owner company 5, and document type 1 and series
        ' 2 for VDBankIn; bank account 3 is the owner's default account, so a created voucher is
        ' expected to carry IDOwnerBAcc 3.
        db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'GRCurrency', 'BaseCurrency', 1), (0, 'Owner', 'GRCompany', 5), (0, 'VDBankIn', 'GRDocType', 1), (0, 'VDBankIn', 'GRDocSeries', 2)")
        ' Both invoices use exchange rate 1, so the base totals equal the totals, and an empty
        ' DocState is the starting state that the tests later see turn into F.
        db.Sql("INSERT INTO GDocument (ID, DocName, DocNo, DocDate, PromptDate, IDPartner, IDGRCurrency, ExchangeRate, TotalAmount, TotalAmountBase, DocState) VALUES (100, 'SDInvoice', 1, '2026-01-10', '2026-02-10', 10, 1, 1, 1000, 1000, ''), (101, 'SDInvoice', 2, '2026-01-11', '2026-02-11', 10, 1, 1, 500, 500, '')")
        db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (100), (101)")
    End Sub

    <Fact>
    Public Sub CreateVoucherPaysTheSelectedInvoicesAndRefusesPaidOnes()
        Using db As New TestDb
            Data(db)
            ' "ID/1" followed by 100 passes one selected document, invoice 100; the returned
            ' parameters carry the new voucher's ID under TargetID.
            Dim p = db.Exec("VDVoucher", "CreateVoucher", "VTypeName", "VDBankIn", "ID/1", 100)
            Dim voucher = CLng(ParamsValue(p, "TargetID", "1"))
            ' The expected text joins DocName VDBank, partner 10 taken from the invoice, the
            ' owner's bank account 3, and a total of 1000, the whole of invoice 100.
            Assert.Equal("VDBank|10|3|1000", CStr(db.Value("SELECT DocName || '|' || IDPartner || '|' || IDOwnerBAcc || '|' || CAST(TotalAmount AS INTEGER) FROM VDVoucher WHERE ID=" & voucher)))
            Assert.Equal(100L, CLng(db.Value("SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=" & voucher)))
            Assert.Equal("F", CStr(db.Value("SELECT DocState FROM GDocument WHERE ID=100")))
            ' No table whose name starts with tmp may remain in sqlite_master once the procedure
            ' has finished.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmp%'")))
            db.Exec("VDVoucher", "CreateVoucher", "VTypeName", "VDBankIn", "ID/1", 100)
            ' A second run on invoice 100, now in state F, must yield exactly one message,
            ' Err_PaidInvoices.
            Assert.Equal({"Err_PaidInvoices"}, db.Callback.Messages)
            ' Without a document series for the payment type nothing is made.
            db.Sql("DELETE FROM SAF_OPTION WHERE Name='GRDocSeries'")
            db.Exec("VDVoucher", "CreateVoucher", "VTypeName", "VDBankIn", "ID/1", 101)
            ' The count stays 1, which is the voucher from the first call, so invoice 101 got no
            ' voucher.
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM VDVoucher")))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateTotalsTheVoucherWritesItsNumbersAndEntersIt()
        Using db As New TestDb
            Data(db)
            ' Series 2 has the formula BI-, and the number written to SourceDocNo is expected to
            ' start with it.
            db.Sql("INSERT INTO GRDocSeries (ID, Formula) VALUES (2, 'BI-')")
            ' With EnterDocument set to 1, AfterUpdate is expected to leave exactly one BBooking
            ' row for the voucher.
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'GDocument', 'EnterDocument', 1)")
            Dim voucher = CInt(db.NewRecord("VDBank", "DocDate", #2026-01-20#, "IDPartner", 10, "IDOwnerBAcc", 3, "IDGRCurrency", 1, "ExchangeRate", 1, "IDGRDocSeries", 2))
            db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 101, "Amount", 500, "IDGRCurrency", 1)
            db.Exec("VDBank", "AfterUpdate", "ID/1", voucher)
            Assert.Equal("500|F", CStr(db.Value("SELECT CAST(V.TotalAmount AS INTEGER) || '|' || I.DocState FROM VDVoucher V, GDocument I WHERE V.ID=" & voucher & " AND I.ID=101")))
            Assert.StartsWith("BI-", CStr(db.Value("SELECT SourceDocNo FROM GDocument WHERE ID=" & voucher)))
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM BBooking WHERE IDDoc=" & voucher)))
        End Using
    End Sub

    <Fact>
    Public Sub CreateAPInvoiceInvoicesTheUnassignedPartOfAnIncomingVoucherOnly()
        Using db As New TestDb
            Data(db)
            ' The prompted Amount is answered with 650 against invoice 101 of 500, so 650 − 500 =
            ' 150 is left unassigned and becomes the AP invoice total.
            db.Callback.Answers("Amount") = 650
            Dim voucher = CLng(ParamsValue(db.Exec("VDVoucher", "CreateVoucher", "VTypeName", "VDBankIn", "ID/1", 101), "TargetID", "1"))
            Dim p = db.Exec("VDVoucher", "CreateAPInvoice", "ID/1", voucher)
            Assert.Equal(150.0, CDbl(db.Value("SELECT TotalAmount FROM PDInvoice WHERE ID=" & CLng(ParamsValue(p, "TargetID", "1")))))
            ' Marking the voucher as outgoing must make CreateAPInvoice refuse it, even when it is
            ' called through the VDBank class.
            db.Sql("UPDATE L_VDVOUCHER SET IsOutgo=1 WHERE IDREF=" & voucher)
            db.Exec("VDBank", "CreateAPInvoice", "ID/1", voucher)
            Assert.Equal("Err_APInvoiceNotAllowed", db.Callback.Messages.Last())
            ' Only the first PDInvoice exists, so the refusal created nothing.
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM PDInvoice")))
        End Using
    End Sub

End Class
