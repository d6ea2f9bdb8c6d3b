''' <summary>
''' Checks the bank and cash balance snapshots. A shared helper writes vouchers straight into
''' GDocument and L_VDVOUCHER. ComputeBalance, GetBalance and UpdateTableStruc are then run through
''' db.Exec, and their tables or output parameters are read back. ComputeBalance has to run before
''' GetBalance, because GetBalance starts from the stored snapshot and adds only vouchers dated
''' after it. Each test opens its own TestDb, and the vouchers with state H or P are expected to
''' count in no sum.
''' </summary>
Public Class BalanceTests

    ''' <summary>A bank (account) or cash (desk) voucher put straight into GDocument and L_VDVOUCHER.</summary>
    Private Shared Sub Voucher(ByVal db As TestDb, ByVal ID As Integer, ByVal DocName As String, ByVal DocDate As String, ByVal State As String, ByVal Currency As Integer,
                               ByVal Account As Integer, ByVal Amount As Double, ByVal AmountBase As Double, ByVal IsOutgo As Integer)
        ' The document name decides where the account goes: bank vouchers carry it in IDOwnerBAcc
        ' with cash desk 0, and cash vouchers carry it in IDVRCashDesk with bank account 0.
        Dim bank = DocName = "VDBank"
        ' InvariantCulture keeps a point as the decimal separator inside the SQL text.
        ' TotalAmountRef is always half of AmountBase, so ref balances in these tests come out at
        ' half the base ones.
        db.Sql(String.Format(Globalization.CultureInfo.InvariantCulture, "INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDGRCurrency, IDOwnerBAcc, TotalAmount, TotalAmountBase, TotalAmountRef) VALUES ({0}, '{1}', '{2}', '{3}', {4}, {5}, {6}, {7}, {8})",
                               ID, DocName, DocDate, State, Currency, If(bank, Account, 0), Amount, AmountBase, AmountBase / 2))
        ' IsOutgo 1 marks an outgoing voucher, which the tests expect to be summed as credit flow.
        db.Sql(String.Format("INSERT INTO L_VDVOUCHER (IDREF, IsOutgo, IDVRCashDesk) VALUES ({0}, {1}, {2})", ID, IsOutgo, If(bank, 0, Account)))
    End Sub

    <Fact>
    Public Sub ComputeBalanceStoresTheFlowsUpToTheDayBeforePerAccountAndCurrency()
        Using db As New TestDb
            Voucher(db, 101, "VDBank", "2026-01-05", "", 1, 10, 100, 100, 0)
            Voucher(db, 102, "VDBank", "2026-01-06", "", 1, 10, 30, 30, 1)
            Voucher(db, 103, "VDBank", "2026-01-06", "", 2, 10, 20, 40, 0)
            Voucher(db, 104, "VDBank", "2026-01-07", "H", 1, 10, 500, 500, 0)
            Voucher(db, 105, "VDBank", "2026-01-10", "", 1, 10, 7, 7, 0)
            ' Running it once before the asserted call shows that a second run for the same date
            ' still leaves two rows, not four.
            db.Exec("VBalanceBank", "ComputeBalance", "Date", #2026-01-10#)
            Assert.True(CBool(ParamsValue(db.Exec("VBalanceBank", "ComputeBalance", "Date", #2026-01-10#), "Result")))
            Assert.Equal(2L, CLng(db.Value("SELECT COUNT(*) FROM VBalanceBank")))
            ' A date of the 10th gives a snapshot dated the 9th. Voucher 101 (debit 100) and
            ' voucher 102 (credit 30) count, while 104 (state H) and 105 (dated the 10th) do not.
            Assert.Equal("2026-01-09|100|30", CStr(db.Value("SELECT DocDate || '|' || CAST(DebitFlow AS INTEGER) || '|' || CAST(CreditFlow AS INTEGER) FROM VBalanceBank WHERE IDGRCurrency=1")))
            ' Currency 2 keeps its own row, with base flow 40 taken from voucher 103.
            Assert.Equal(40.0, CDbl(db.Value("SELECT DebitFlowBase FROM VBalanceBank WHERE IDGRCurrency=2")))
        End Using
    End Sub

    <Fact>
    Public Sub GetBalanceAddsTheDocumentsAfterTheLastSnapshot()
        Using db As New TestDb
            Voucher(db, 101, "VDBank", "2026-01-05", "", 1, 10, 100, 100, 0)
            Voucher(db, 102, "VDBank", "2026-01-06", "", 2, 10, 20, 40, 0)
            Voucher(db, 103, "VDBank", "2026-01-12", "", 1, 10, 30, 30, 1)
            Voucher(db, 104, "VDBank", "2026-01-13", "P", 1, 10, 900, 900, 0)
            db.Exec("VBalanceBank", "ComputeBalance", "Date", #2026-01-10#)
            ' The snapshot holds currency 1 at 100 and currency 2 at 20 (base 40), and only
            ' vouchers 103 and 104 are dated after it.
            Dim p = db.Exec("VBalanceBank", "GetBalance", "IDGRBankAccount", 10, "Date", #2026-01-20#, "CurBalance", True, "IDGRCurrency", 1, "BalanceBase", 0, "BalanceRef", 0)
            ' The result is 100 minus the outgoing 30 of voucher 103, and voucher 104 with state P
            ' is not added.
            Assert.Equal(70D, CDec(ParamsValue(p, "Balance")))
            ' Ref amounts are half the base ones, so 70 gives 35.
            Assert.Equal(35D, CDec(ParamsValue(p, "BalanceRef")))
            ' Without CurBalance an account with two currencies has no balance in one currency.
            p = db.Exec("VBalanceBank", "GetBalance", "IDGRBankAccount", 10, "Date", #2026-01-20#, "CurBalance", False, "IDGRCurrency", 1, "BalanceBase", 0, "BalanceRef", 0)
            Assert.True(IsDBNull(ParamsValue(p, "Balance")))
            ' The base balance sums all currencies: 100 + 40 - 30 = 110.
            Assert.Equal(110D, CDec(ParamsValue(p, "BalanceBase")))
        End Using
    End Sub

    <Fact>
    Public Sub CashBalanceComesFromSnapshotsAndLaterCashVouchers()
        Using db As New TestDb
            Voucher(db, 101, "VDCash", "2026-01-05", "", 1, 30, 80, 80, 0)
            Voucher(db, 102, "VDCash", "2026-01-12", "", 1, 30, 5, 5, 1)
            Voucher(db, 103, "VDCash", "2026-01-12", "", 1, 31, 9, 9, 0)
            ' The cash snapshot is built the same way, keyed by IDVRCashDesk instead of the bank
            ' account.
            Assert.True(CBool(ParamsValue(db.Exec("VBalanceCash", "ComputeBalance", "Date", #2026-01-10#), "Result")))
            Assert.Equal(80.0, CDbl(db.Value("SELECT DebitFlow FROM VBalanceCash WHERE IDVRCashDesk=30 AND DocDate='2026-01-09'")))
            Dim p = db.Exec("VBalanceCash", "GetBalance", "IDVRCashDesk", 30, "Date", #2026-01-20#, "CurBalance", True, "IDGRCurrency", 1, "BalanceBase", 0, "BalanceRef", 0)
            ' The result is 80 from the snapshot minus the later outgoing 5, and the voucher of
            ' desk 31 does not count.
            Assert.Equal(75D, CDec(ParamsValue(p, "Balance")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucRemovesRowsWithoutCurrency()
        Using db As New TestDb
            ' The row with currency 0 is expected to be removed and the one with currency 1 to
            ' stay.
            db.Sql("INSERT INTO VBalanceBank (DocDate, IDGRBankAccount, IDGRCurrency) VALUES ('2026-01-01', 10, 0), ('2026-01-01', 10, 1)")
            ' A NULL currency is expected to be removed as well.
            db.Sql("INSERT INTO VBalanceCash (DocDate, IDVRCashDesk, IDGRCurrency) VALUES ('2026-01-01', 30, NULL)")
            db.Exec("VBalanceBank", "UpdateTableStruc", "Action", "Update_Table")
            db.Exec("VBalanceCash", "UpdateTableStruc", "Action", "Update_Table")
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM VBalanceBank")))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VBalanceCash")))
        End Using
    End Sub

End Class
