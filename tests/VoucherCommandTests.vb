''' <summary>
''' Tests the voucher commands run through VDVoucher or VDBank: CreateBookingOrder and
''' CreateBDBookingO, ConvertSettlement, CreateVoucher and the Update_View action of
''' UpdateTableStruc. Registers fills in the currencies, accounts, owner company, bank accounts and
''' document type options that most tests need. IncomingBank saves an incoming base-currency bank
''' voucher of partner 200 on bank account 50. Dialog answers go into TestCallback.Answers before a
''' command runs, and the command's messages are read from its Messages afterwards. CancellingUser
''' replaces the Notify answer so that a run checking for termination is stopped.
''' </summary>
Public Class VoucherCommandTests

    ''' <summary>Currencies BGN (base), EUR, USD (quoted 1.75 on 2026-03-10), accounts, the owner company and its bank accounts, partner 200.</summary>
    Private Shared Sub Registers(ByVal db As TestDb)
        ' USD has a fixed rate of 1.8 and a DivThreshold of 1, but ConvertSettlement uses the
        ' dated quote of 1.75.
        db.Sql("INSERT INTO GRCurrency (ID, Code, FixedRate, DivThreshold) VALUES (1, 'BGN', 1, 0), (2, 'EUR', 1.95583, 0), (3, 'USD', 1.8, 1)")
        db.Sql("INSERT INTO GRCurValue (ID, IDGRCurrency, ChangeDate, ConversionRate) VALUES (1, 3, '2026-03-10', 1.75)")
        ' BGN is the base currency, EUR the reference currency, and company 100 the owner.
        db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'GRCurrency', 'BaseCurrency', 1), (0, 'GRCurrency', 'RefCurrency', 2), (0, 'Owner', 'GRCompany', 100)")
        db.Sql("INSERT INTO BRAccount (ID, Code) VALUES (10, '411'), (11, '401'), (12, '503'), (13, '486'), (14, '499')")
        ' Partner 200 has debt account 11 and purchase account 10.
        db.Sql("INSERT INTO GRCompany (ID, Code, Name, IDDebtAccount, IDPurchaseAccount) VALUES (100, 'OWN', 'Own', NULL, NULL), (200, 'P1', 'Partner', 11, 10)")
        ' Both owner bank accounts are booked to account 12; 52 is the USD account that the
        ' conversion tests choose by name.
        db.Sql("INSERT INTO GRBankAccount (ID, IDGRCompany, IDGRCurrency, IsDefault, Name, ReferenceNo, IDBRAccount) VALUES (50, 100, 1, 1, 'BANK-BGN', 'BG01', 12), (52, 100, 3, 0, 'BANK-USD', 'BG03', 12)")
        ' Booking orders get document type and series 1, and an incoming bank booking uses account
        ' 13 as its interim account. Outgoing bank vouchers get type and series 3, but no type is
        ' set for VDBankIn itself.
        db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'BDBookingO', 'GRDocType', 1), (0, 'BDBookingO', 'GRDocSeries', 1), (0, 'VDBankIn.BDBookingO', 'InterimAccount', 13), (0, 'VDBankOut', 'GRDocType', 3), (0, 'VDBankOut', 'GRDocSeries', 3)")
    End Sub

    Private Shared Function IncomingBank(ByVal db As TestDb, ByVal Amount As Integer) As Integer
        ' CInt throws if the save returns an error text, so a refused voucher fails the test.
        Return CInt(db.NewRecord("VDBank", "DocDate", #2026-03-10#, "IDPartner", 200, "IDOwnerBAcc", 50, "IDGRCurrency", 1, "ExchangeRate", 1, "TotalAmount", Amount, "TotalAmountBase", Amount))
    End Function

    <Fact>
    Public Sub CreateBookingOrderMakesOneOrderPerVoucherAndRebuildsItOnARerun()
        Using db As New TestDb
            Registers(db)
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, ExchangeRate, TotalAmount, TotalAmountBase) VALUES (501, 'SDInvoice', '2026-03-01', 200, 1, 1, 1000, 1000)")
            db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (501)")
            Dim voucher = IncomingBank(db, 600)
            Dim row = CInt(db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 501, "IsOutgo", False, "Amount", 600, "DocAmount", 600, "AmountBase", 600, "IDGRCurrency", 1, "IDGRCompany", 200))
            ' SourceDoc names the kind of voucher the IDs belong to.
            db.Exec("VDVoucher", "CreateBookingOrder", "ID/1", voucher, "SourceDoc", "VDBank")
            Dim order = CLng(db.Value("SELECT ID FROM BDBookingO WHERE IDSourceDoc=" & voucher))
            ' One row of 600 debits interim account 13 and credits account 10, partner 200's
            ' purchase account.
            Assert.Equal("600|13|10", CStr(db.Value("SELECT CAST(Amount AS INTEGER) || '|' || IDD_Account || '|' || IDC_Account FROM BDBookingORow WHERE IDBDBookingO=" & order)))
            ' Save on the loaded row lowers the payment to 250 without touching the order.
            db.Save(db.Server.InitObject("VDVoucherRow", "", "ID=" & row), "Amount", 250, "DocAmount", 250, "AmountBase", 250)
            ' A rerun for it and a second ordinary payment at once: its order rebuilt, one new for the other.
            Dim second = IncomingBank(db, 300)
            db.NewRecord("VDVoucherRow", "IDVDVoucher", second, "IDSourceDoc", 501, "IsOutgo", False, "Amount", 300, "DocAmount", 300, "AmountBase", 300, "IDGRCurrency", 1, "IDGRCompany", 200)
            ' Both vouchers go into one run, as ID/1 and ID/2.
            db.Exec("VDVoucher", "CreateBookingOrder", "ID/1", voucher, "ID/2", second, "SourceDoc", "VDBank")
            ' There is one order per voucher: the first order is rebuilt, not doubled.
            Assert.Equal(2L, CLng(db.Value("SELECT COUNT(DISTINCT IDSourceDoc) FROM BDBookingO")))
            ' The rebuilt 250 plus the new 300 give 550.
            Assert.Equal(550.0, CDbl(db.Value("SELECT SUM(Amount) FROM BDBookingORow")))
            ' The run leaves no lock row behind.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM SAF_LOCK")))
            Assert.Empty(db.Callback.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub CreateBookingOrderTakesTheEnteredDateAndLeavesCertifiedDocumentsAlone()
        Using db As New TestDb
            Registers(db)
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, ExchangeRate, TotalAmount, TotalAmountBase) VALUES (501, 'SDInvoice', '2026-03-01', 200, 1, 1, 1000, 1000)")
            db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (501)")
            ' Two incoming vouchers, of 600 and 300, pay the same invoice.
            Dim voucher = IncomingBank(db, 600), certified = IncomingBank(db, 300)
            Dim row = CInt(db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 501, "IsOutgo", False, "Amount", 600, "DocAmount", 600, "AmountBase", 600, "IDGRCurrency", 1, "IDGRCompany", 200))
            db.NewRecord("VDVoucherRow", "IDVDVoucher", certified, "IDSourceDoc", 501, "IsOutgo", False, "Amount", 300, "DocAmount", 300, "AmountBase", 300, "IDGRCurrency", 1, "IDGRCompany", 200)
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=" & certified)
            ' The certified voucher is skipped; the other order is dated as entered, in the voucher's own currency and rate.
            db.Callback.Answers("DocDate") = "Current"
            db.Callback.Answers("DocDateValue") = #2026-03-20#
            db.Exec("VDVoucher", "CreateBookingOrder", "ID/1", voucher, "ID/2", certified, "SourceDoc", "VDBank")
            Assert.Equal("1|2026-03-20|1|1", CStr(db.Value("SELECT COUNT(*) || '|' || substr(MAX(DocDate), 1, 10) || '|' || MAX(IDGRCurrency) || '|' || CAST(MAX(ExchangeRate) AS INTEGER) FROM BDBookingO")))
            ' Every order row belongs to an order, so no row of the skipped voucher is left loose.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM BDBookingORow WHERE IDBDBookingO IS NULL")))
            ' A certified order of a single voucher is not rebuilt, and only that is said.
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE DocName='BDBookingO'")
            ' The payment is lowered to 250 after the order has been certified.
            db.Save(db.Server.InitObject("VDVoucherRow", "", "ID=" & row), "Amount", 250, "DocAmount", 250, "AmountBase", 250)
            ' Earlier messages are cleared so that only the rerun's messages are checked.
            db.Callback.Messages.Clear()
            db.Exec("VDVoucher", "CreateBookingOrder", "ID/1", voucher, "SourceDoc", "VDBank")
            ' The certified order keeps its 600.
            Assert.Equal(600.0, CDbl(db.Value("SELECT SUM(Amount) FROM BDBookingORow")))
            Assert.Equal({"Mes_NoRecreate_IsCertified"}, db.Callback.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertSettlementMakesTheOppositeVoucherInTheChosenCurrency()
        Using db As New TestDb
            Registers(db)
            ' An incoming voucher of 1750 BGN is split over two rows that name the voucher itself,
            ' on account 14.
            Dim voucher = IncomingBank(db, 1750)
            For Each amount In {1050, 700}
                db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", voucher, "IsOutgo", False, "Amount", amount, "DocAmount", amount, "AmountBase", amount, "IDGRCurrency", 1, "IDGRCompany", 200, "IDBRAccount", 14)
            Next
            ' The bank account dialog is answered with the USD account by name.
            db.Callback.Answers("GRBankAccount") = "BANK-USD"
            Dim p = db.Exec("VDVoucher", "ConvertSettlement", "ID/1", voucher, "SourceDoc", "VDBank")
            Dim target = CLng(ParamsValue(p, "TargetID", "1"))
            ' The new voucher is outgoing, in USD on bank account 52 at the dated rate of 1.75,
            ' for 1750 / 1.75 = 1000.
            Assert.Equal("1|3|52|1.75|1000", CStr(db.Value("SELECT IsOutgo || '|' || IDGRCurrency || '|' || IDOwnerBAcc || '|' || ExchangeRate || '|' || CAST(TotalAmount AS INTEGER) FROM VDVoucher WHERE ID=" & target)))
            ' Each row takes its share of the new amount: 600 + 400, with no rate difference.
            Assert.Equal("600|0", CStr(db.Value("SELECT CAST(MAX(Amount) AS INTEGER) || '|' || CAST(SUM(RateDiffLoss + RateDiffProfit) AS INTEGER) FROM VDVoucherRow WHERE IDVDVoucher=" & target)))
            ' GDocRel links the new voucher back to the voucher that was converted.
            Assert.Equal(CLng(voucher), CLng(db.Value("SELECT IDPrevDoc FROM GDocRel WHERE IDNextDoc=" & target)))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateViewMakesThePaymentsView()
        Using db As New TestDb
            Dim voucher = CInt(db.NewRecord("VDVoucher", "DocDate", #2026-03-10#))
            ' Two payments of one source document sit on one voucher.
            db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 501, "Amount", 40, "DocAmount", 40, "AmountBase", 40)
            db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 501, "Amount", 2.5, "DocAmount", 2.5, "AmountBase", 2.5)
            db.Exec("VDVoucher", "UpdateTableStruc", "Action", "Update_View")
            ' The view sums them per source document: 40 + 2.5 = 42.5.
            Assert.Equal(42.5, CDbl(db.Value("SELECT Amount FROM Q_Payment WHERE IDSourceDoc=501")))
        End Using
    End Sub

    <Fact>
    Public Sub ABankVoucherHandsItsCommandsToTheVoucherWithItsOwnKind()
        Using db As New TestDb
            Registers(db)
            Dim voucher = IncomingBank(db, 1750)
            db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", voucher, "IsOutgo", False, "Amount", 1750, "DocAmount", 1750, "AmountBase", 1750, "IDGRCurrency", 1, "IDGRCompany", 200, "IDBRAccount", 14)
            db.Callback.Answers("GRBankAccount") = "BANK-USD"
            ' The params carry no SourceDoc, and the loaded VDBank runs both commands itself.
            For Each commandName As String In {"ConvertSettlement", "CreateBDBookingO"}
                Dim p = db.Server.newISAFParams()
                ParamsValue(p, "ID", "1") = voucher
                ParamsValue(p, "CallBack") = db.Callback
                db.Server.InitObject("VDBank", "", "ID=" & voucher).Execute(commandName, p)
            Next
            ' The voucher made by the conversion is linked with VDBank as both the previous and
            ' the next document name.
            Assert.Equal("VDBank", CStr(db.Value("SELECT PrevDocName FROM GDocRel WHERE IDPrevDoc=" & voucher & " AND NextDocName='VDBank'")))
            ' The booking order is made for this voucher.
            Assert.Equal(CLng(voucher), CLng(db.Value("SELECT IDSourceDoc FROM BDBookingO")))
        End Using
    End Sub

    <Fact>
    Public Sub CreateVoucherWithoutADocumentTypeShowsOnlyThatMessage()
        Using db As New TestDb
            Registers(db)
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, ExchangeRate, TotalAmount, TotalAmountBase) VALUES (501, 'SDInvoice', '2026-03-01', 200, 1, 1, 1000, 1000)")
            ' Registers sets no document type for VDBankIn, so CreateVoucher stops with that one
            ' message.
            db.Exec("VDVoucher", "CreateVoucher", "VTypeName", "VDBankIn", "ID/1", 501)
            Assert.Equal({"VDBankIn - Err_DocTypeMissing"}, db.Callback.Messages)
        End Using
    End Sub

    ''' <summary>A user who answers every "go on?" with no, for the first 20 notices, so that an endless run ends.</summary>
    Private Class CancellingUser
        Inherits TestCallback
        Implements ISAFCallback

        Public ReadOnly Notices As New List(Of enuSAFNotifies)

        ''' <summary>
        ''' Answer is mapped onto ISAFCallback.Notify by implementing the interface again, so it
        ''' replaces the inherited Notify for calls made through the interface.
        ''' </summary>
        Public Function Answer(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            ' Every notice is recorded in order, so the test can compare the sequence.
            Notices.Add(eNotify)
            ' A termination check is answered False until more than 20 notices have come in, and
            ' every other notice is answered True.
            Return eNotify <> enuSAFNotifies.enuSAFCheckTerminate OrElse Notices.Count > 20
        End Function
    End Class

    <Fact>
    Public Sub CreateVoucherCancelledByTheUserEndsAtOnce()
        Using db As New TestDb
            Registers(db)
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDPartner, IDGRCurrency, ExchangeRate, TotalAmount, TotalAmountBase) VALUES (501, 'SDInvoice', '2026-03-01', 200, 1, 1, 1000, 1000)")
            Dim user As New CancellingUser
            Dim p = db.Server.newISAFParams()
            ParamsValue(p, "VTypeName") = "VDBankIn"
            ParamsValue(p, "ID", "1") = 501
            ' The CancellingUser goes into the params directly, in place of the callback that Exec
            ' would add.
            ParamsValue(p, "CallBack") = user
            db.Server.NewObject("VDVoucher").Execute("CreateVoucher", p)
            ' The command marks the params as Cancelled.
            Assert.True(CBool(ParamsValue(p, "Cancelled")))
            ' Between the start and the end of progress come two termination checks, both answered
            ' False.
            Assert.Equal({enuSAFNotifies.enuSAFProgress, enuSAFNotifies.enuSAFCheckTerminate, enuSAFNotifies.enuSAFCheckTerminate, enuSAFNotifies.enuSAFProgressEnd}, user.Notices)
        End Using
    End Sub

End Class
