Imports System.Globalization

''' <summary>The debt balance, settlement and flow reports over January 2026.</summary>
Public Class DebtSettlementFlowTests

    ''' <summary>
    ''' Sales invoices of company 1 (reference amount half the base): 100 of 2025-12-01 (300) never
    ''' paid; 101 of 2025-12-20 (1000) paid 300 by 201 on 2025-12-28 and 700 by 202 on 2026-01-10;
    ''' 102 of 2026-01-05 (600) paid 200 by 203 on 01-15 and 400 by 204 on 01-25. Voucher 206 of
    ''' 01-29 is a prepayment of 150: its row names 206 itself.
    ''' </summary>
    Private Shared Sub Data(ByVal db As TestDb)
        db.Sql("INSERT INTO GRCompany (ID, Code, Name) VALUES (1, 'A', 'Alpha')")
        ' Each tuple is ID, date and base total; the reference total is half of the base, from
        ' d.Item3 / 2.
        For Each d In {(100, "2025-12-01", 300), (101, "2025-12-20", 1000), (102, "2026-01-05", 600)}
            ' The invoices are booked to account 411, the account the flow report filters on.
            db.Sql(String.Format("INSERT INTO GDocument (ID, DocName, DocNo, DocDate, IDPartner, IDGRCurrency, IDBRAccount, TotalAmount, TotalAmountBase, TotalAmountRef) VALUES ({0}, 'SDInvoice', {0}, '{1}', 1, 1, 411, {2}, {2}, {3})", d.Item1, d.Item2, d.Item3, d.Item3 / 2))
            db.Sql(String.Format("INSERT INTO L_SDInvoice (IDRef, KMDInf) VALUES ({0}, 0)", d.Item1))
        Next
        ' Each tuple is voucher ID, date, source document and amount.
        For Each v In {(201, "2025-12-28", 101, 300), (202, "2026-01-10", 101, 700), (203, "2026-01-15", 102, 200), (204, "2026-01-25", 102, 400), (206, "2026-01-29", 206, 150)}
            db.Sql(String.Format("INSERT INTO GDocument (ID, DocName, DocNo, DocDate, IDPartner, IDGRCurrency, TotalAmount, TotalAmountBase, TotalAmountRef) VALUES ({0}, 'VDBank', {0}, '{1}', 1, 1, {2}, {2}, {3})", v.Item1, v.Item2, v.Item4, v.Item4 / 2))
            db.Sql(String.Format("INSERT INTO L_VDVOUCHER (IDREF, ISOUTGO) VALUES ({0}, 0)", v.Item1))
            ' The row ID equals the voucher ID, so each voucher has one row; DocAmount is 0 for
            ' the prepayment and equals the amount for the others.
            db.Sql(String.Format("INSERT INTO VDVOUCHERROW (ID, IDVDVoucher, IDSourceDoc, IsOutgo, Amount, AmountBase, AmountRef, DocAmount, IDBRAccount) VALUES ({0}, {0}, {1}, 0, {2}, {2}, {3}, {4}, 411)",
                                   v.Item1, v.Item3, v.Item4, v.Item4 / 2, If(v.Item1 = v.Item3, 0, v.Item4)))
        Next
    End Sub

    ''' <summary>The rows of a select, "a|b;c|d", NULL as "-".</summary>
    Private Shared Function Rows(ByVal db As TestDb, ByVal Query As String) As String
        Dim cols As List(Of String) = Nothing
        ' The invariant culture makes decimals print with a point on any machine, which the
        ' expected strings rely on.
        Return String.Join(";", db.Server.Connection.Rows(Query, cols).Select(Function(r) String.Join("|", r.Select(Function(v) If(IsDBNull(v), "-", Convert.ToString(v, CultureInfo.InvariantCulture))))))
    End Function

    Private Shared Function NewFlow(ByVal db As TestDb, ByVal ShowNullFlows As Boolean, Optional ByVal CurrencyMode As String = "B") As Integer
        ' The report covers all of January for company 1 and account 411, with both lists given as
        ' strings; CurrencyMode defaults to B.
        Return CInt(db.NewRecord("VPFlow", "BeginDate", #2026-01-01#, "EndDate", #2026-01-31#, "ShowNullFlows", ShowNullFlows, "ReportType", "A",
                                 "CurrencyMode", CurrencyMode, "GRCompanyIDs", "1", "BRAccountIDs", "411"))
    End Function

    <Fact>
    Public Sub BalanceDebtListsWhatIsDueAtEndDateWithItsPayments()
        Using db As New TestDb
            Data(db)
            ' Without EndDate, NewRecord returns that field's error key instead of an ID.
            Assert.Equal("EndDateErr_MustHaveAValue", CStr(db.NewRecord("VPBalanceDebt", "CompOrder", "A")))
            Dim id = db.NewRecord("VPBalanceDebt", "CompOrder", "A", "EndDate", #2026-01-20#)
            ' MakeReport takes the report's ID as parameter ID/1 and returns the same ID as
            ' ReturnID.
            Dim p = db.Exec("VPBalanceDebt", "MakeReport", "ID/1", id)
            Assert.Equal(id, ParamsValue(p, "ReturnID"))
            ' 101 is paid by 01-10; 102 has 200 of its 600 paid by 01-20.
            Assert.Equal("100|300|0|300|150;102|600|200|400|200", Rows(db, "SELECT IDGDocument, Amount, PaidAmount, DueTotalAmount, DueTotalAmountRef FROM VPBalanceDoc ORDER BY IDGDocument"))
            ' Only payment 203 (200, reference 100) is listed: 202 settled 101 completely, and 204
            ' comes after the end date.
            Assert.Equal("102|203|200|100", Rows(db, "SELECT IDGDocument, IDVDVoucher, DocAmountBase, DocAmountRef FROM VPBalanceVoucher"))
        End Using
    End Sub

    <Fact>
    Public Sub SettlementsListTheInvoicesAndPrepaymentsOfThePaymentPeriod()
        Using db As New TestDb
            Data(db)
            Dim id = db.NewRecord("VPSettlements", "EndDate", #2026-01-31#, "PaymentBegDate", #2026-01-12#, "PaymentEndDate", #2026-01-31#)
            Assert.Equal(id, ParamsValue(db.Exec("VPSettlements", "MakeReport", "ID/1", id), "ReturnID"))
            ' 101's last payment (01-10) is before the period; the prepayment is owed back.
            Assert.Equal("102|SDInvoice|600|600|0;206|Income|150|0|-150", Rows(db, "SELECT IDGDocument, DocType, Amount, PaidAmount, DueTotalAmount FROM VPSettlDoc ORDER BY IDGDocument"))
            ' Both payments of 102 fall in the period, 200 + 400 = 600, so nothing of it is due;
            ' 100, never paid, is not listed at all.
            Assert.Equal("102|203|200;102|204|400", Rows(db, "SELECT IDGDocument, IDVDVoucher, DocAmount FROM VPSettlVoucher ORDER BY IDVDVoucher"))
        End Using
    End Sub

    <Fact>
    Public Sub FlowGivesOpeningPaidAndClosingAmountsAndRemovesItsSnapshots()
        Using db As New TestDb
            Data(db)
            Dim id = NewFlow(db, True)
            ' The report is made twice on the same record, and the assertions below check that
            ' only one set of rows and links remains.
            db.Exec("VPFlow", "MakeReport", "ID/1", id)
            Dim p = db.Exec("VPFlow", "MakeReport", "ID/1", id)
            ' In the rows that follow, 101 opens at 1000 - 300 = 700 and closes at 0 after 202's
            ' 700, and the last row is the prepayment at -150, reference -75.
            Assert.Equal(id, ParamsValue(p, "ReturnID"))
            ' Opening, amount, paid, closing; documents dated in the period lose their link.
            Assert.Equal("100|300|0|0|300|150;101|700|0|700|0|0;-|0|600|600|0|0;-|0|0|150|-150|-75",
                         Rows(db, "SELECT IDGDocument, IBalance, Amount, PaidAmount, FBalance, FBalanceRef FROM VPFlowRow WHERE IDVPFlow=" & id & " ORDER BY ID"))
            ' A second run replaces the links of the first.
            Assert.Equal("101|202|700;-|102|600;-|203|200;-|204|400;-|206|150",
                         Rows(db, "SELECT R.IDGDocument, D.IDGDocument, D.AmountBase FROM VPFlowDoc D JOIN VPFlowRow R ON R.ID=D.IDVPFlowRow ORDER BY R.ID, D.IDGDocument"))
            ' The working tables VPInvoicesMadeOut, VPIMadeOutDoc and VPIMadeOutVoucher are left
            ' empty after the run.
            Assert.Equal(0L, CLng(db.Value("SELECT (SELECT COUNT(*) FROM VPInvoicesMadeOut)+(SELECT COUNT(*) FROM VPIMadeOutDoc)+(SELECT COUNT(*) FROM VPIMadeOutVoucher)")))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsComeOutInTheirHeadersCurrencyModeAndSwitchBaseRefFieldsBringsThemToIt()
        Using db As New TestDb
            Data(db)
            ' All three reports are made in reference mode R, and the settlements record has no
            ' PaymentEndDate.
            Dim debt = db.NewRecord("VPBalanceDebt", "CompOrder", "A", "EndDate", #2026-01-20#, "CurrencyMode", "R")
            Dim settl = db.NewRecord("VPSettlements", "EndDate", #2026-01-31#, "PaymentBegDate", #2026-01-12#, "CurrencyMode", "R")
            Dim flow = NewFlow(db, False, "R")
            ' Each tuple names the report class, its record, its head table and its detail table.
            For Each r In {("VPBalanceDebt", debt, "VPBalanceDoc", "VPBalanceVoucher"), ("VPSettlements", settl, "VPSettlDoc", "VPSettlVoucher"), ("VPFlow", flow, "VPFlowRow", "VPFlowDoc")}
                ' 0 for Check(1, 2) when the ...Base columns hold base values, for Check(2, 1) when they hold reference values.
                Dim Check = Function(Base As Integer, Ref As Integer) CLng(db.Value("SELECT (SELECT COUNT(*) FROM " & r.Item3 & " WHERE " & If(r.Item1 = "VPFlow", "FBalanceBase*" & Base & "<>FBalanceRef*" & Ref, "DueTotalAmountBase*" & Base & "<>DueTotalAmountRef*" & Ref) &
                                                                                 ")+(SELECT COUNT(*) FROM " & r.Item4 & " WHERE AmountBase*" & Base & "<>AmountRef*" & Ref & ")+(SELECT COUNT(*)=0 FROM " & r.Item4 & ")"))
                ' When a report is made in mode R, its Base columns already hold reference
                ' amounts, which are half of the Ref columns.
                db.Exec(r.Item1, "MakeReport", "ID/1", r.Item2)
                ' The last term adds 1 when the detail table is empty, so this check also requires
                ' the report to have written detail rows.
                Assert.Equal(0L, Check(2, 1))
                ' A switch while the header is still R leaves the values as they are.
                db.Exec(r.Item1, "SwitchBaseRefFields", "ID/1", r.Item2)
                Assert.Equal(0L, Check(2, 1))
                ' The header is set to B directly in SQL, so only the next switch moves the values
                ' back.
                db.Sql("UPDATE " & r.Item1 & " SET CurrencyMode='B' WHERE ID=" & r.Item2)
                db.Exec(r.Item1, "SwitchBaseRefFields", "ID/1", r.Item2)
                Assert.Equal(0L, Check(1, 2))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub IBalanceSwitchBaseRefFieldsBringsItsDetailTablesToTheHeadersCurrencyMode()
        Using db As New TestDb
            Dim id = CInt(db.NewRecord("VPIBalance", "CurrencyMode", "R"))
            ' The second row belongs to header id + 1, so the switch must leave it untouched.
            db.Sql("INSERT INTO VPIBalanceRow (IDVPIBalance, IAmountBase, IAmountRef) VALUES (" & id & ", 10, 5), (" & id + 1 & ", 10, 5)")
            db.Sql("INSERT INTO VPIBalanceDoc (IDVPIBalance, AmountBase, AmountRef) VALUES (" & id & ", 20, 8)")
            db.Sql("INSERT INTO VPIBalancePenalty (IDVPIBalance, PAmountBase, PAmountRef) VALUES (" & id & ", 3, 1)")
            Dim Values = Function() Rows(db, "SELECT IDVPIBalance, IAmountBase, IAmountRef FROM VPIBalanceRow UNION ALL SELECT 'D', AmountBase, AmountRef FROM VPIBalanceDoc UNION ALL SELECT 'P', PAmountBase, PAmountRef FROM VPIBalancePenalty")
            ' Two switches in mode R give the same result as one.
            db.Exec("VPIBalance", "SwitchBaseRefFields", "ID/1", id)
            db.Exec("VPIBalance", "SwitchBaseRefFields", "ID/1", id)
            ' The header's row, document and penalty rows now hold reference values first; id +
            ' 1's row keeps 10|5.
            Assert.Equal(id & "|5|10;" & id + 1 & "|10|5;D|8|20;P|1|3", Values())
            db.Sql("UPDATE VPIBalance SET CurrencyMode='B' WHERE ID=" & id)
            ' In mode B, a single switch puts the base values back in the Base columns.
            db.Exec("VPIBalance", "SwitchBaseRefFields", "ID/1", id)
            Assert.Equal(id & "|10|5;" & id + 1 & "|10|5;D|20|8;P|3|1", Values())
        End Using
    End Sub

    <Fact>
    Public Sub FlowDropsRowsWithoutMovementUnlessShowNullFlowsAndStopsWithoutDates()
        Using db As New TestDb
            Data(db)
            Dim hidden = NewFlow(db, False)
            db.Exec("VPFlow", "MakeReport", "ID/1", hidden)
            ' Invoice 100 has no movement in January (it opens and closes at 300), so it is
            ' dropped when ShowNullFlows is off.
            Assert.Null(db.Value("SELECT ID FROM VPFlowRow WHERE IDGDocument=100"))
            db.Exec("VPFlow", "MakeReport", "ID/1", NewFlow(db, True))
            ' With ShowNullFlows on, the same invoice appears with its closing 300.
            Assert.Equal(300.0, CDbl(db.Value("SELECT FBalance FROM VPFlowRow WHERE IDGDocument=100")))
            ' Record 99 has no BeginDate or EndDate.
            db.Sql("INSERT INTO VPFlow (ID, ShowNullFlows, ReportType, CurrencyMode) VALUES (99, 1, 'A', 'B')")
            Dim p = db.Exec("VPFlow", "MakeReport", "ID/1", 99)
            ' The missing dates are reported as a message through the callback rather than an
            ' exception; no ReturnID is set and no rows are written.
            Assert.Equal({"Mes_ReportError"}, db.Callback.Messages)
            Assert.Null(ParamsValue(p, "ReturnID"))
            Assert.Null(db.Value("SELECT ID FROM VPFlowRow WHERE IDVPFlow=99"))
        End Using
    End Sub

End Class
