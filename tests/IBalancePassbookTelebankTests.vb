''' <summary>
''' Tests for the VPIBalance report, the bank and cash passbooks and the telebank report, each
''' seeding GDocument, L_SDInvoice, L_VDVOUCHER and VDVoucherRow directly in SQL on a fresh TestDb
''' and then calling MakeReport through db.Exec with the record's ID as ID/1. Penalties are checked
''' as the due amount times the number of days times the rate in PenaltyPercent (0.1 % a day, so
''' 1000 for 11 days gives 11). The passbook tests first store balance snapshots with
''' VBalanceBank.ComputeBalance, and the report starts from the latest snapshot of its own account.
''' Refusals show up as Mes_ReportError in db.Callback.Messages rather than as exceptions.
''' </summary>
Public Class IBalancePassbookTelebankTests

    <Fact>
    Public Sub IBalanceMakeReportSplitsInvoicesPaymentsAndPenaltiesIntoPeriods()
        Using db As New TestDb
            ' Invoice 201 (due 01-20, 0.1 % a day) is paid 400 on 02-10 and 150 by the balancing
            ' document 303, which also offsets the prepayment 302; 202 is the invoice reported on.
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDPartner, PromptDate, PenaltyPercent, TotalAmount, TotalAmountBase, TotalAmountRef) VALUES " &
                   "(201, 'SDInvoice', '2026-01-10', '', 5, '2026-01-20', 0.1, 1000, 1000, 500), (202, 'SDInvoice', '2026-03-15', '', 5, '2026-03-25', 0.1, 200, 200, 100), " &
                   "(203, 'SDInvoice', '2026-02-01', '', 6, '2026-02-10', 0.1, 777, 777, 777)")
            db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (201), (202), (203)")
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDPartner) VALUES (301, 'VDBank', '2026-02-10', '', 5), (302, 'VDBank', '2026-03-01', '', 5), (303, 'VDBalanceDoc', '2026-03-05', '', 5)")
            db.Sql("INSERT INTO L_VDVOUCHER (IDREF, IsOutgo) VALUES (301, 0), (302, 0), (303, 0)")
            ' 301 pays 400 of 201; 302 has no source; 303 takes 150 out of 302 and puts 150 on
            ' 201, so 201 ends with 1000 - 400 - 150 = 450 due.
            db.Sql("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IsOutgo, DocAmount, AmountBase, AmountRef, ApproxDifferenceBase, ApproxDifferenceRef, PAmount, PAmountBase, PAmountRef, RateDiffProfit, RateDiffLoss, RateDiffProfitRef, RateDiffLossRef) VALUES " &
                   "(301, 201, 0, 400, 400, 200, 0,0,0,0,0,0,0,0,0), (302, NULL, 0, 150, 150, 75, 0,0,0,0,0,0,0,0,0), (303, 302, 1, 150, 150, 75, 0,0,0,0,0,0,0,0,0), (303, 201, 0, 150, 150, 75, 0,0,0,0,0,0,0,0,0)")
            ' Only invoice 202 is named, and the report covers its partner.
            Dim id = db.NewRecord("VPIBalance", "SDInvoiceIDs", "202", "ComputePenalties", True)
            db.Exec("VPIBalance", "MakeReport", "ID/1", id)

            ' The four dated rows without a document are the end of January, the end of February,
            ' the day before 202's date and 202's date itself.
            Assert.Equal("2026-01-31 2026-02-28 2026-03-14 2026-03-15", CStr(db.Value("SELECT group_concat(DocDate, ' ') FROM (SELECT DocDate FROM VPIBalanceDoc WHERE IDGDocument IS NULL ORDER BY DocDate)")))
            ' The bank payment appears as P 400, followed by C rows of 150, 150 and -150.
            Assert.Equal("P 400|C 150|C 150|C -150", CStr(db.Value("SELECT group_concat(Type || ' ' || CAST(VAmount AS INTEGER), '|') FROM (SELECT * FROM VPIBalanceDoc WHERE VAmount IS NOT NULL ORDER BY ID)")))
            ' Penalty of 201 at 0.1 % a day: 1000 x 11 days to 01-31 (B); 1000 x 10 + 600 x 18 to
            ' 02-28 (previous month); 600 x 5 to 03-05 (current); 450 x 9 + 450 x 1 to 03-15 (last).
            Assert.Equal("11.0|20.8|4.5|7.5|3.75", CStr(db.Value("SELECT BPAmount || '|' || PPAmount || '|' || LPAmount || '|' || CPAmount || '|' || CPAmountRef FROM VPIBalanceDoc WHERE IDGDocument=201 AND DocName='SDInvoice'")))
            ' The payment row's penalty span starts at the January period end and stops at the
            ' payment's own date.
            Assert.Equal("2026-01-31|2026-02-10", CStr(db.Value("SELECT PenaltyBegin || '|' || PenaltyEnd FROM VPIBalanceDoc WHERE IDGDocument=301")))
            ' 1011.0 = 1000 + 11; 631.8 = 600 + 11 + 20.8; 689.3 = 450 + 200 + 11 + 20.8 + 7.5;
            ' 684.8 leaves out the last 4.5; the reference is half, 344.65.
            Assert.Equal("1011.0|631.8|689.3|684.8|344.65", CStr(db.Value("SELECT PrevBAmount || '|' || BAmount || '|' || FAmount || '|' || LastFAmount || '|' || FAmountRef FROM VPIBalanceRow WHERE IDVPIBalance=" & CStr(id) & " AND IDGDocument=202")))

            ' A list with anything but digits, commas and spaces is never spliced into SQL.
            Dim bad = db.NewRecord("VPIBalance", "SDInvoiceIDs", "202) OR (1=1", "ComputePenalties", True)
            db.Exec("VPIBalance", "MakeReport", "ID/1", bad)
            ' The refused list produces no detail rows for its record.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VPIBalanceDoc WHERE IDVPIBalance=" & CStr(bad))))
        End Using
    End Sub

    <Fact>
    Public Sub IBalancePenaltiesNetTheChargedOneStopWhenOverpaidAndFillTheDetail()
        Using db As New TestDb
            ' Invoice 201 (1000, ref 500) has a penalty of 4 (ref 2) charged to 02-15; 203 (300) is
            ' paid 450 with a penalty of 5 on 03-10, overpaid by 150. 0.1 % a day, reported on 202.
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDPartner, PromptDate, PenaltyPercent, TotalAmount, TotalAmountBase, TotalAmountRef) VALUES " &
                   "(201, 'SDInvoice', '2026-01-10', '', 5, '2026-01-20', 0.1, 1000, 1000, 500), (202, 'SDInvoice', '2026-03-15', '', 5, '2026-03-25', 0.1, 200, 200, 100), " &
                   "(203, 'SDInvoice', '2026-01-05', '', 5, '2026-01-15', 0.1, 300, 300, 150), (301, 'VDBank', '2026-03-10', '', 5, NULL, NULL, NULL, NULL, NULL)")
            db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (201), (202), (203)")
            db.Sql("INSERT INTO L_VDVOUCHER (IDREF, IsOutgo) VALUES (301, 0)")
            db.Sql("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IsOutgo, DocAmount, AmountBase, AmountRef, ApproxDifferenceBase, ApproxDifferenceRef, PAmount, PAmountBase, PAmountRef, RateDiffProfit, RateDiffLoss, RateDiffProfitRef, RateDiffLossRef) VALUES " &
                   "(301, 203, 0, 450, 450, 225, 0, 0, 5, 5, 2.5, 0, 0, 0, 0)")
            ' A penalty of 4 (reference 2) is already charged on 201 up to the middle of February.
            db.Sql("INSERT INTO SDInvoiceRowPenalty (IDSourceDoc, EndPeriod, Amount, AmountBase, AmountRef) VALUES (201, '2026-02-15', 4, 4, 2)")
            ' With CountFineExaction set, the penalty already charged is netted against the
            ' penalty computed for the same days.
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'SDInvoice', 'CountFineExaction', 1)")
            Dim id = db.NewRecord("VPIBalance", "SDInvoiceIDs", "202", "ComputePenalties", True)
            db.Exec("VPIBalance", "MakeReport", "ID/1", id)

            ' 1000 (ref 500) x 28 days to 02-28, less the penalty charged in them.
            Assert.Equal("24.0|12.0", CStr(db.Value("SELECT PPAmount || '|' || PPAmountRef FROM VPIBalanceDoc WHERE IDGDocument=201 AND DocName='SDInvoice'")))
            ' 300 x 10 days to 03-10, then nothing more once overpaid.
            Assert.Equal("3.0|0.0", CStr(db.Value("SELECT CPAmount || '|' || LPAmount FROM VPIBalanceDoc WHERE IDGDocument=203 AND DocName='SDInvoice'")))
            ' One penalty row per charged period: begin, end, due, penalty, penalty paid, what it adds.
            Assert.Equal("201 2026-01-20 2026-01-31 1000.0 11.0 0.0 11.0|201 2026-01-31 2026-02-28 1000.0 28.0 0.0 24.0|201 2026-02-28 2026-03-14 1000.0 14.0 0.0 14.0|201 2026-03-14 2026-03-15 1000.0 1.0 0.0 1.0|" &
                         "203 2026-01-15 2026-01-31 300.0 4.8 0.0 4.8|203 2026-01-31 2026-02-28 300.0 8.4 0.0 8.4|203 2026-02-28 2026-03-10 300.0 3.0 5.0 3.0",
                         CStr(db.Value("SELECT group_concat(S, '|') FROM (SELECT D.IDGDocument || ' ' || P.BeginPeriod || ' ' || P.EndPeriod || ' ' || P.DueAmount || ' ' || P.PAmount || ' ' || P.PaidPAmount || ' ' || P.Amount AS S " &
                                       "FROM VPIBalancePenalty P JOIN VPIBalanceDoc D ON D.ID=P.IDVPIBalanceDoc WHERE P.IDVPIBalance=" & CStr(id) & " ORDER BY D.IDGDocument, P.EndPeriod)")))
        End Using
    End Sub

    <Fact>
    Public Sub IBalanceWithoutPenaltiesSumsTheBalancesWithNone()
        Using db As New TestDb
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDPartner, PromptDate, PenaltyPercent, TotalAmount, TotalAmountBase, TotalAmountRef) VALUES (401, 'SDInvoice', '2026-03-10', '', 7, '2026-03-20', 0.1, 100, 100, 50)")
            db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (401)")
            Dim id = db.NewRecord("VPIBalance", "SDInvoiceIDs", "401", "ComputePenalties", False)
            db.Exec("VPIBalance", "MakeReport", "ID/1", id)

            ' Without penalties, the earlier and penalty amounts stay at 0, and the closing equals
            ' invoice 401's 100, reference 50.
            Assert.Equal("0.0|0.0|0.0|100.0|50.0|100.0", CStr(db.Value("SELECT PrevBAmount || '|' || PrevPAmount || '|' || PAmount || '|' || FAmount || '|' || FAmountRef || '|' || LastFAmount FROM VPIBalanceRow WHERE IDVPIBalance=" & CStr(id))))
        End Using
    End Sub

    <Fact>
    Public Sub PassbookMakeReportAddsVouchersAfterTheSnapshotPerDateAndCurrency()
        Using db As New TestDb
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDGRCurrency, IDOwnerBAcc, TotalAmount, TotalAmountBase, TotalAmountRef) VALUES " &
                   "(101,'VDBank','2026-01-05','',1,10,100,100,50), (102,'VDBank','2026-01-06','',1,10,30,30,15), (103,'VDBank','2026-01-06','',2,10,20,40,20), " &
                   "(104,'VDBank','2026-01-12','',1,10,50,50,25), (105,'VDBank','2026-01-13','H',1,10,500,500,250), (106,'VDBank','2026-01-14','P',1,10,7,7,3), " &
                   "(107,'VDBank','2026-01-15','',1,10,20,20,10), (108,'VDBank','2026-01-12','',1,11,999,999,999)")
            db.Sql("INSERT INTO L_VDVOUCHER (IDREF, IsOutgo) VALUES (101,0),(102,1),(103,0),(104,0),(105,0),(106,1),(107,1),(108,0)")
            ' Snapshot up to the 10th: for account 10, currency 1 stands at 100 - 30 = 70 and
            ' currency 2 at 40.
            db.Exec("VBalanceBank", "ComputeBalance", "Date", #2026-01-10#)
            Dim id = db.NewRecord("VPPassbook", "IDGRBankAccount", 10, "DocBegDate", #2026-01-12#, "DocEndDate", #2026-01-31#)
            Dim p = db.Exec("VPPassbook", "MakeReport", "ID/1", id)

            Assert.Equal(id, ParamsValue(p, "ReturnID"))
            ' Currency 1 goes from 70 to 120 with 104 on the 12th, and from 120 to 100 with 107's
            ' outgoing 20 on the 15th; currency 2 carries 40 unchanged on both dates.
            Assert.Equal("2026-01-12 1 70.0 120.0|2026-01-12 2 40.0 40.0|2026-01-15 1 120.0 100.0|2026-01-15 2 40.0 40.0",
                         CStr(db.Value("SELECT group_concat(DocDate || ' ' || IDGRCurrency || ' ' || IBalanceBase || ' ' || FBalanceBase, '|') FROM (SELECT * FROM VPPassbookRow WHERE IDVPPassbook=" & CStr(id) & " ORDER BY DocDate, IDGRCurrency)")))
            ' 105 (state H), 106 (state P) and 108 (account 11) are left out, so only 104 and 107
            ' appear.
            Assert.Equal("104 50.0 0.0|107 0.0 20.0", CStr(db.Value("SELECT group_concat(IDVDVoucher || ' ' || DebitAmount || ' ' || CreditAmount, '|') FROM (SELECT * FROM VPPassbookAmount WHERE IDVPPassbook=" & CStr(id) & " ORDER BY IDVDVoucher)")))

            ' A bank account and a cash desk together make MakeReport refuse with a single error
            ' message.
            Dim both = db.NewRecord("VPPassbook", "IDGRBankAccount", 10, "IDVRCashDesk", 30)
            db.Exec("VPPassbook", "MakeReport", "ID/1", both)
            Assert.Equal("Mes_ReportError", db.Callback.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub CashPassbookWithoutDatesTakesNoCutOffFromTheBanksFixedDate()
        Using db As New TestDb
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDGRCurrency, TotalAmount, TotalAmountBase) VALUES (101,'VDCash','2026-01-05','',1,100,100), (102,'VDCash','2026-01-12','',1,30,30)")
            db.Sql("INSERT INTO L_VDVOUCHER (IDREF, IsOutgo, IDVRCashDesk) VALUES (101,0,30),(102,1,30)")
            ' The bank's fixed date is stored as an OLE Automation date number.
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'DateFixed', 'Bank', " & CStr(#2026-01-05#.ToOADate()) & ")")
            db.Exec("VPPassbook", "MakeReport", "ID/1", db.NewRecord("VPPassbook", "IDVRCashDesk", 30))
            ' Both vouchers appear, including the one on the fixed date itself: 100, then 100 - 30
            ' = 70.
            Assert.Equal("2026-01-05 100|2026-01-12 70", CStr(db.Value("SELECT group_concat(DocDate || ' ' || CAST(FBalance AS INTEGER), '|') FROM (SELECT * FROM VPPassbookRow ORDER BY DocDate)")))
        End Using
    End Sub

    <Fact>
    Public Sub PassbookCutOffIsTheLatestSnapshotOfItsOwnAccount()
        Using db As New TestDb
            ' 103 is half done when the snapshots are stored, so account 10 has none on 01-09.
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDGRCurrency, IDOwnerBAcc, TotalAmount, TotalAmountBase) VALUES " &
                   "(101,'VDBank','2026-01-05','',1,10,100,100), (102,'VDBank','2026-01-08','',1,11,20,20), (103,'VDBank','2026-01-08','H',1,10,50,50)")
            db.Sql("INSERT INTO L_VDVOUCHER (IDREF, IsOutgo) VALUES (101,0),(102,0),(103,0)")
            ' 103 is still in state H for both snapshots.
            db.Exec("VBalanceBank", "ComputeBalance", "Date", #2026-01-07#)
            db.Exec("VBalanceBank", "ComputeBalance", "Date", #2026-01-10#)
            ' 103 is finished only after the snapshots were taken.
            db.Sql("UPDATE GDocument SET DocState='' WHERE ID=103")
            db.Exec("VPPassbook", "MakeReport", "ID/1", db.NewRecord("VPPassbook", "IDGRBankAccount", 10, "DocBegDate", #2026-01-12#, "DocEndDate", #2026-01-31#))
            ' The 150 is account 10's 100 from its latest snapshot plus 103's 50; account 11's 20
            ' does not enter it.
            Assert.Equal("2026-01-12 150", CStr(db.Value("SELECT group_concat(DocDate || ' ' || CAST(IBalance AS INTEGER), '|') FROM VPPassbookRow")))
        End Using
    End Sub

    <Fact>
    Public Sub TelebankMakeReportListsTheUnlinkedTransactionsWithinTheFilters()
        Using db As New TestDb
            db.Sql("INSERT INTO SAFBTransaction (ID, BookingDate, IDGDocument, IDGRBankAccount, IDGRCurrency) VALUES (1,'2026-02-01',NULL,10,1), (2,'2026-02-05',500,10,1), " &
                   "(3,'2026-02-10',NULL,11,1), (4,'2026-02-10',NULL,12,1), (5,'2026-03-01',NULL,10,1), (6,'2026-01-31',NULL,10,1), (7,'2026-02-15',NULL,10,2)")
            ' The filters are February, currency 1 and accounts 10 and 11, given as a comma list
            ' with a space.
            Dim id = db.NewRecord("VPTelebank", "BeginDate", #2026-02-01#, "EndDate", #2026-02-28#, "IDGRCurrency", 1, "GRBankAccountIDs", "10, 11", "ReportFilter", "P")
            db.Exec("VPTelebank", "MakeReport", "ID/1", id)
            ' A rerun replaces the rows of the run before.
            Dim p = db.Exec("VPTelebank", "MakeReport", "ID/1", id)

            Assert.True(CBool(ParamsValue(p, "Result")))
            ' 1 and 3 remain: 2 is linked to a document, 4 is on account 12, and 5 and 6 fall
            ' outside February, while the query itself keeps only currency 1.
            Assert.Equal("1 10|3 11", CStr(db.Value("SELECT group_concat(IDSAFBTransaction || ' ' || IDGRBankAccount, '|') FROM (SELECT * FROM VPTelebankRow WHERE IDVPTelebank=" & CStr(id) & " AND IDGRCurrency=1 ORDER BY IDSAFBTransaction)")))
            Assert.Empty(db.Callback.Messages)
        End Using
    End Sub

End Class
