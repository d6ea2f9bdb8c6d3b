''' <summary>
''' Checks the VPInvoicesMadeOut report header. Each test uses a fresh TestDb: rows are written
''' straight into GDocument and its side tables, a header is saved with NewRecord, and commands run
''' through Exec. The results are then read back with SQL from VPIMadeOutDoc, VPIMadeOutVoucher and
''' VPIKMDInf. Doc and Report build the shared data, and Report also runs MakeReport, so
''' SwitchBaseRefFields is only tried on a report already made. Other tests cover the period checks
''' made on save, the messages of a refused CalculateKMDInf or CreateSDInvoice, and the rebuild of
''' the penalty table by UpdateTableStruc.
''' </summary>
Public Class InvoicesMadeOutTests

    ''' <summary>A document straight into GDocument and its own table (L_SDInvoice, L_PDInvoice, L_VDVOUCHER); Ref is half of Base.</summary>
    Private Shared Sub Doc(ByVal db As TestDb, ByVal ID As Integer, ByVal DocName As String, ByVal DocDate As String, ByVal Partner As Integer, ByVal Amount As Double, Optional ByVal Tax As Double = 0)
        ' The invariant culture keeps a decimal point in the numbers written into the SQL, so an
        ' Amount of 15 puts 7.5 into TotalAmountRef in any locale. ID also serves as DocNo and as
        ' the number in SourceDocNo, and Partner fills both IDPartner and IDGRCompany.
        db.Sql(String.Format(Globalization.CultureInfo.InvariantCulture, "INSERT INTO GDocument (ID, DocName, DocNo, SourceDocNo, DocDate, DealDate, IDPartner, IDGRCompany, IDGRCurrency, TotalAmount, TotalAmountBase, TotalAmountRef, TaxAmountBase) VALUES ({0}, '{1}', {0}, 'N-{0}', '{2}', '{2}', {3}, {3}, 1, {4}, {4}, {5}, {6})",
                               ID, DocName, DocDate, Partner, Amount, Amount / 2, Tax))
        ' A name beginning with V goes into L_VDVOUCHER as an incoming voucher (ISOUTGO 0). Any
        ' other name must match a table L_<DocName>, which gets KMDInf 0.
        db.Sql(If(DocName.StartsWith("V"), "INSERT INTO L_VDVOUCHER (IDREF, ISOUTGO) VALUES (" & ID & ", 0)", "INSERT INTO L_" & DocName & " (IDRef, KMDInf) VALUES (" & ID & ", 0)"))
    End Sub

    ''' <summary>Alpha's invoice 101 (1000) partly paid by voucher 201 (row 301, 400), Beta's 102 (500) paid in full, and Alpha's prepayment 204 (150, its row naming itself).</summary>
    Private Shared Function Report(ByVal db As TestDb) As Integer
        Doc(db, 101, "SDInvoice", "2026-01-05", 1, 1000) : Doc(db, 102, "SDInvoice", "2026-01-08", 2, 500)
        Doc(db, 201, "VDBank", "2026-01-20", 1, 400) : Doc(db, 202, "VDCash", "2026-01-10", 2, 500) : Doc(db, 204, "VDBank", "2026-01-28", 1, 150)
        ' Row 302 pays 102 in full, so 102 drops out of a report that does not show paid invoices.
        ' Row 304 points at its own voucher with DocAmount 0, and the report lists it as a
        ' prepayment because CountPrepayments is set.
        db.Sql("INSERT INTO VDVOUCHERROW (ID, IDVDVoucher, IDSourceDoc, IsOutgo, Amount, AmountBase, AmountRef, DocAmount) VALUES (301, 201, 101, 0, 400, 400, 200, 400), (302, 202, 102, 0, 500, 500, 250, 500), (304, 204, 204, 0, 150, 150, 75, 0)")
        ' CInt throws when NewRecord returns an error text instead of an ID, so a refused header
        ' fails the test here.
        Dim id = CInt(db.NewRecord("VPInvoicesMadeOut", "EndDate", #2026-01-31#, "CountPrepayments", True))
        ' MakeReport hands back the header's own ID as ReturnID.
        Assert.Equal(id, CInt(ParamsValue(db.Exec("VPInvoicesMadeOut", "MakeReport", "ID/1", id), "ReturnID")))
        Return id
    End Function

    <Fact>
    Public Sub MakeReportListsWhatIsDueAndThePrepaymentWithTheRowsPayingThem()
        Using db As New TestDb
            Dim id = Report(db)
            ' Paying 400 leaves 1000 - 400 = 600 due on 101, and 102 is absent. Prepayment 204
            ' comes out as Income with nothing paid and 150 due, and its due total is -150,
            ' negative where the invoice's is a positive 600.
            Assert.Equal("101|SDInvoice|400|600|600,204|Income|0|150|-150", CStr(db.Value("SELECT group_concat(IDGDocument || '|' || DocType || '|' || CAST(PaidAmount AS INTEGER) || '|' || CAST(DueAmount AS INTEGER) || '|' || CAST(DueTotalAmount AS INTEGER)) FROM (SELECT * FROM VPIMadeOutDoc WHERE IDVPInvoicesMadeOut=" & id & " ORDER BY IDGDocument)")))
            ' Only the row paying an invoice is listed; row 304, which names its own voucher, is
            ' not.
            Assert.Equal("101|201|301|400", CStr(db.Value("SELECT group_concat(IDGDocument || '|' || IDVDVoucher || '|' || IDVDVoucherRow || '|' || CAST(DocAmountBase AS INTEGER)) FROM VPIMadeOutVoucher WHERE IDVPInvoicesMadeOut=" & id)))
        End Using
    End Sub

    <Fact>
    Public Sub SwitchBaseRefFieldsGivesTheReferenceAmountsOnceToAReportSetToReferenceCurrency()
        Using db As New TestDb
            Dim id = Report(db)
            ' The currency mode is written to the header before the command runs.
            db.Sql("UPDATE VPInvoicesMadeOut SET CurrencyMode='R' WHERE ID=" & id)
            db.Exec("VPInvoicesMadeOut", "SwitchBaseRefFields", "ID/1", id)
            ' The second call must leave the report as the first one left it, so the assertions
            ' below show a single swap, not a swap back.
            db.Exec("VPInvoicesMadeOut", "SwitchBaseRefFields", "ID/1", id)
            ' Base and ref trade places. 101 had base 1000 and ref 500 and now has base 500 and
            ' ref 1000. Its due amount likewise becomes 300 base and 600 ref, while Amount stays
            ' 1000.
            Assert.Equal("1000|500|1000|300|600", CStr(db.Value("SELECT CAST(Amount AS INTEGER) || '|' || CAST(AmountBase AS INTEGER) || '|' || CAST(AmountRef AS INTEGER) || '|' || CAST(DueAmountBase AS INTEGER) || '|' || CAST(DueAmountRef AS INTEGER) FROM VPIMadeOutDoc WHERE IDGDocument=101")))
            ' The paying row swaps the same way: its 400 base becomes 200 base and 400 ref.
            Assert.Equal("200|400", CStr(db.Value("SELECT CAST(DocAmountBase AS INTEGER) || '|' || CAST(DocAmountRef AS INTEGER) FROM VPIMadeOutVoucher WHERE IDVPInvoicesMadeOut=" & id)))
        End Using
    End Sub

    <Fact>
    Public Sub SavingRefusesAPeriodThatBeginsAfterItEnds()
        Using db As New TestDb
            ' A begin date after the end date is refused, and NewRecord returns the error text.
            Assert.Equal("Err_IncorrectPeriod", CStr(db.NewRecord("VPInvoicesMadeOut", "DocBegDate", #2026-02-01#, "DocEndDate", #2026-01-01#)))
            ' The days range gets the same error prefixed with DaysFrom, here for a From of 30
            ' above a To of 10.
            Assert.Equal("DaysFrom - Err_IncorrectPeriod", CStr(db.NewRecord("VPInvoicesMadeOut", "DaysFrom", 30, "DaysTo", 10)))
            ' Neither refused header reaches the table.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VPInvoicesMadeOut")))
        End Using
    End Sub

    <Fact>
    Public Sub SavingRefusesADaysToOfOneBelowDaysFrom()
        Using db As New TestDb
            ' A DaysTo of 1 under a DaysFrom of 5 is refused the same way as 10 under 30.
            Assert.Equal("DaysFrom - Err_IncorrectPeriod", CStr(db.NewRecord("VPInvoicesMadeOut", "DaysFrom", 5, "DaysTo", 1)))
        End Using
    End Sub

    <Fact>
    Public Sub CalculateKMDInfKeepsThePartnersOverTheLimitOrListsTheUnmetConditions()
        Using db As New TestDb
            ' Partners whose amounts reach this limit of 500 are kept. Partner 3's sales come to
            ' 300 base (360 with tax), which is below it, so invoice 102 is left out.
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'Export', 'KMDInfLimit', 500)")
            db.Sql("INSERT INTO GRCompany (ID, Name, DisableKMDInf, RegNo) VALUES (1, 'Alpha', 0, '111'), (2, 'Beta', 0, '222'), (3, 'Gamma', 0, '333')")
            db.Sql("INSERT INTO GRTax (ID, TaxRateS, TaxPercent, TaxCommentS, TaxCommentP) VALUES (1, '20', 20, '', '')")
            Doc(db, 101, "SDInvoice", "2026-01-05", 1, 1200, 200) : Doc(db, 102, "SDInvoice", "2026-01-06", 3, 360, 60) : Doc(db, 103, "PDInvoice", "2026-01-07", 2, 1800, 300)
            db.Sql("INSERT INTO SDInvoiceRow (IDSDInvoice, IDGRTax, AmountBase, TaxAmountBase) VALUES (101, 1, 1000, 200), (102, 1, 300, 60)")
            db.Sql("INSERT INTO PDInvoiceRow (IDPDInvoice, IDGRTax, AmountBase, TaxAmountBase) VALUES (103, 1, 1500, 300)")
            db.Sql("INSERT INTO GDTax (IDGDocument, AmountBase, TaxAmount) VALUES (101, 1000, 200), (102, 300, 60), (103, 1500, 300)")
            ' This header meets every condition that the second header below fails:
            ' ShowPaidInvoices and both deal dates are set, and EndDate is empty.
            Dim id = CInt(db.NewRecord("VPInvoicesMadeOut", "ShowPaidInvoices", True, "DealDateBegin", #2026-01-01#, "DealDateEnd", #2026-01-31#))
            db.Exec("VPInvoicesMadeOut", "MakeReport", "ID/1", id)
            ' Result carries True when the conditions hold.
            Assert.True(CBool(ParamsValue(db.Exec("VPInvoicesMadeOut", "CalculateKMDInf", "ID/1", id), "Result")))
            ' Sales are type A, with the base 1000 also in AmountA. Purchases are type B, with the
            ' total 1800 and the 300 of tax in AmountB. Each row carries the partner's RegNo.
            Assert.Equal("A|101|111|1000|1000|0,B|103|222|1800|0|300", CStr(db.Value("SELECT group_concat(Type || '|' || IDGDocument || '|' || RegNo || '|' || CAST(TotalAmount AS INTEGER) || '|' || CAST(AmountA AS INTEGER) || '|' || CAST(AmountB AS INTEGER)) FROM (SELECT * FROM VPIKMDInf ORDER BY Type)")))
            ' This header has EndDate set and the other conditions missing, and it never goes
            ' through MakeReport.
            id = CInt(db.NewRecord("VPInvoicesMadeOut", "EndDate", #2026-01-31#))
            db.Exec("VPInvoicesMadeOut", "CalculateKMDInf", "ID/1", id)
            ' Each unmet condition is listed in a single message, one per line after the general
            ' error.
            Assert.Equal({"Err_KMDInfConditions", "ShowPaidInvoicesErr_MustHaveaValue", "DealDateBeginErr_MustHaveaValue", "DealDateEndErr_MustHaveaValue", "EndDateErr_MustNotHaveaValue"},
                         Split(db.Callback.Messages.Single(), vbCrLf))
            ' Nothing is written for the refused header.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VPIKMDInf WHERE IDVPInvoicesMadeOut=" & id)))
        End Using
    End Sub

    <Fact>
    Public Sub CreateSDInvoiceStopsWhileNeitherPaymentsNorSalariesIsEnabled()
        Using db As New TestDb
            ' In a new database with no options added, the command stops with one message and
            ' creates no document.
            db.Exec("VPIMadeOutDoc", "CreateSDInvoice", "ID/1", 1)
            Assert.Equal({"Mes_NotEnabled"}, db.Callback.Messages)
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM GDocument")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucRebuildsThePenaltyTableOfAnOldDatabase()
        Using db As New TestDb
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'Database', 'LastStrucChange', 40000)")
            db.Sql("INSERT INTO SAFUser (ID, Name) VALUES (1, 'ivan')")
            ' The penalty table is replaced by one with a column the current structure lacks, and
            ' a row is put in it.
            db.Sql("DROP TABLE VPIMadeOutPenalty")
            db.Sql("CREATE TABLE VPIMadeOutPenalty (ID INTEGER PRIMARY KEY, OldColumn TEXT)")
            db.Sql("INSERT INTO VPIMadeOutPenalty (ID, OldColumn) VALUES (1, 'old')")
            db.Exec("VPIMadeOutPenalty", "UpdateTableStruc", "Action", "Update_Table")
            ' The table is rebuilt rather than altered: the old row is gone, the foreign column is
            ' dropped, and the current columns, CURINVPAMOUNTREF among them, are present.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VPIMadeOutPenalty")))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM pragma_table_info('VPIMadeOutPenalty') WHERE name='OldColumn'")))
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM pragma_table_info('VPIMadeOutPenalty') WHERE name='CURINVPAMOUNTREF'")))
        End Using
    End Sub

End Class
