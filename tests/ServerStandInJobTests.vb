''' <summary>Jobs of the plug-ins that rest on the server and its database behaving as the plug-ins expect.</summary>
Public Class ServerStandInJobTests

    <Fact>
    Public Sub DeletingABankVoucherDeletesItsRowsSoTheInvoiceCanBePaidAgain()
        Using db As New TestDb
            ' Owner company 5, its default bank account, and the VDBankIn document type and series
            ' are set so that CreateVoucher has what it reads.
            db.Sql("INSERT INTO GRBankAccount (ID, IDGRCompany, IDGRCurrency, IsDefault, Name) VALUES (3, 5, 1, 1, 'BANK1')")
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'Owner', 'GRCompany', 5), (0, 'VDBankIn', 'GRDocType', 1), (0, 'VDBankIn', 'GRDocSeries', 2)")
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, ExchangeRate, TotalAmount, TotalAmountBase, DocState) VALUES (100, 'SDInvoice', '2026-01-10', 10, 1, 1, 1000, 1000, '')")
            db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (100)")
            ' TargetID/1 holds the ID of the voucher created for invoice 100.
            Dim voucher = ParamsValue(db.Exec("VDVoucher", "CreateVoucher", "VTypeName", "VDBankIn", "ID/1", 100), "TargetID", "1")
            ' Delete on the loaded VDBank has to succeed before the invoice can be paid again.
            Assert.True(db.Server.InitObject("VDBank", "", "ID=" & CStr(voucher)).Delete())
            db.Exec("VDVoucher", "CreateVoucher", "VTypeName", "VDBankIn", "ID/1", 100)
            ' No message means the second run did not take the invoice as already paid.
            Assert.Empty(db.Callback.Messages)
            ' Only one voucher row is left, paying the full 1000, and the invoice's state is F.
            Assert.Equal("1000|F", CStr(db.Value("SELECT group_concat(CAST(R.Amount AS INTEGER) || '|' || D.DocState) FROM VDVoucherRow R, GDocument D WHERE D.ID=R.IDSourceDoc")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucOfAnOldDatabaseWithoutPayerNameAddsTheMissingColumns()
        Using db As New TestDb
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'Database', 'LastStrucChange', 30000)")
            ' The column is dropped to leave an older structure behind.
            db.Sql("ALTER TABLE L_VDVOUCHER DROP COLUMN PartnerCodes")
            db.Exec("VDVoucher", "UpdateTableStruc", "Action", "Update_Table")
            ' LIKE matches without regard to case in SQLite, so the column is counted whatever
            ' case it is added in.
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM pragma_table_info('L_VDVOUCHER') WHERE name LIKE 'PartnerCodes'")))
        End Using
    End Sub

    <Fact>
    Public Sub NoPenaltyWithoutAPromptDateAndTaxComment03ForARowWithoutVAT()
        Using db As New TestDb
            ' The invoice has a PenaltyPercent of 0.1 but the prompt date given here, so no
            ' penalty may come out of it.
            db.Sql("INSERT INTO GDocument (ID, DocName, DocNo, SourceDocNo, DocDate, DealDate, IDPartner, IDGRCurrency, PromptDate, PenaltyPercent, TotalAmount, TotalAmountBase, TotalAmountRef, DocState) VALUES " &
                   "(101, 'SDInvoice', 1, 'N-1', '2026-01-05', '2026-01-05', 1, 1, '1899-12-30', 0.1, 1100, 1100, 550, '')")
            db.Sql("INSERT INTO L_SDInvoice (IDRef, KMDInf) VALUES (101, 0)")
            ' NewRecord's result goes straight to MakeReport as the ID.
            db.Exec("VPIBalance", "MakeReport", "ID/1", db.NewRecord("VPIBalance", "SDInvoiceIDs", "101", "ComputePenalties", True))
            ' None of the four penalty amounts may be non-zero on any row.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VPIBalanceDoc WHERE IFNULL(BPAmount,0)+IFNULL(PPAmount,0)+IFNULL(LPAmount,0)+IFNULL(CPAmount,0)<>0")))
            db.Sql("INSERT INTO GRCompany (ID, Name, DisableKMDInf, RegNo) VALUES (1, 'Alpha', 0, '111')")
            ' Tax 2 has no rate text and 0 percent.
            db.Sql("INSERT INTO GRTax (ID, TaxRateS, TaxPercent, TaxCommentS) VALUES (1, '20', 20, ''), (2, '', 0, '')")
            ' The second row of invoice 101 has 100 base and no tax.
            db.Sql("INSERT INTO SDInvoiceRow (IDSDInvoice, IDGRTax, AmountBase, TaxAmountBase) VALUES (101, 1, 1000, 200), (101, 2, 100, 0)")
            db.Sql("INSERT INTO GDTax (IDGDocument, AmountBase, TaxAmount) VALUES (101, 1000, 200)")
            Dim id = db.NewRecord("VPInvoicesMadeOut", "ShowPaidInvoices", True, "DealDateBegin", #2026-01-01#, "DealDateEnd", #2026-01-31#)
            db.Exec("VPInvoicesMadeOut", "MakeReport", "ID/1", id)
            db.Exec("VPInvoicesMadeOut", "CalculateKMDInf", "ID/1", id)
            ' The row without VAT gives the tax comment 03.
            Assert.Equal("03", CStr(db.Value("SELECT TaxComment FROM VPIKMDInf")))
        End Using
    End Sub

    <Fact>
    Public Sub PassbookWithoutDatesGivesEveryDateOfItsAccount()
        Using db As New TestDb
            ' Both vouchers belong to bank account 10: 101 brings in 100 and 102 pays out 30.
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDGRCurrency, IDOwnerBAcc, TotalAmount, TotalAmountBase) VALUES (101,'VDBank','2026-01-05','',1,10,100,100), (102,'VDBank','2026-01-06','',1,10,30,30)")
            db.Sql("INSERT INTO L_VDVOUCHER (IDREF, IsOutgo) VALUES (101,0),(102,1)")
            ' The header names the bank account only, with no dates.
            db.Exec("VPPassbook", "MakeReport", "ID/1", db.NewRecord("VPPassbook", "IDGRBankAccount", 10))
            ' The running balance is 100 after the income and 100 - 30 = 70 after the outgo.
            Assert.Equal("2026-01-05 100|2026-01-06 70", CStr(db.Value("SELECT group_concat(DocDate || ' ' || CAST(FBalance AS INTEGER), '|') FROM (SELECT * FROM VPPassbookRow ORDER BY DocDate)")))
        End Using
    End Sub

    <Fact>
    Public Sub ACashDeskCodeIsUniqueWithoutCase()
        Using db As New TestDb
            db.NewRecord("VRCashDesk", "Code", "K1")
            ' k1 is refused because K1 already exists, since codes are compared without case.
            Assert.Contains("Err_NotUnique", CStr(db.NewRecord("VRCashDesk", "Code", "k1")))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateConvertsAPaymentOfAForeignInvoiceAtTheVoucherDatesRate()
        Using db As New TestDb
            ' Currency 2 is quoted at 100 on the voucher date.
            db.Sql("INSERT INTO GRCurValue (IDGRCurrency, ChangeDate, ConversionRate) VALUES (2, '2026-01-20', 100)")
            ' The invoice is for 200 units of currency 2 at rate 95, or 19000 base.
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, ExchangeRate, TotalAmount, TotalAmountBase, DocState) VALUES (100, 'SDInvoice', '2026-01-10', 10, 2, 95, 200, 19000, '')")
            Dim voucher = db.NewRecord("VDBank", "DocDate", #2026-01-20#, "IDPartner", 10, "IDOwnerBAcc", 3, "IDGRCurrency", 1, "ExchangeRate", 1)
            ' The row pays 10000 in base currency.
            db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 100, "Amount", 10000, "IDGRCurrency", 1)
            db.Exec("VDBank", "AfterUpdate", "ID/1", voucher)
            ' At the voucher date's rate, 10000 / 100 = 100 units of the invoice are paid. Those
            ' 100 units were booked at 95, which is 9500, so the 500 difference is a profit and
            ' the loss is 0.
            Assert.Equal("100.0|500.0|0.0", CStr(db.Value("SELECT DocAmount || '|' || RateDiffProfit || '|' || RateDiffLoss FROM VDVoucherRow")))
        End Using
    End Sub

End Class
