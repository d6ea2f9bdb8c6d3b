''' <summary>
''' Tests the VDVoucher records themselves. The header fields go to GDocument and the rest to
''' L_VDVOUCHER, and both are read back through VDVOUCHER. The tests cover a refused save that
''' returns its error text, the refusal to delete a certified voucher under four document kinds, and
''' how a deletion or a moved row resets its source invoice's state. They also check row amount
''' rules and rounding, and that an additional entry takes its voucher from its row. The Invoice
''' helper inserts an SDInvoice of total 100 in a given state, so the tests can watch that state
''' change.
''' </summary>
Public Class VoucherTests

    ''' <summary>An invoice (GDocument + L_SDInvoice) in the given state.</summary>
    Private Shared Sub Invoice(ByVal db As TestDb, ByVal ID As Integer, ByVal State As String)
        db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState, IDGRCurrency, TotalAmount) VALUES (" & ID & ", 'SDInvoice', '2026-01-02', '" & State & "', 1, 100)")
        db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (" & ID & ")")
    End Sub

    <Fact>
    Public Sub SavingKeepsTheHeaderInGDocumentAndTheRestInTheVoucherTable()
        Using db As New TestDb
            Dim id = CInt(db.NewRecord("VDVoucher", "DocDate", #2026-01-05#, "IDPartner", 7, "IsOutgo", True))
            Assert.Equal(7L, CLng(db.Value("SELECT IDPartner FROM GDocument WHERE ID=" & id)))
            ' When no partner name is given, the stored PartnerName is a single space.
            Assert.Equal(" ", CStr(db.Value("SELECT PartnerName FROM L_VDVOUCHER WHERE IDREF=" & id)))
            Dim guid = CStr(db.Value("SELECT DocGUID FROM GDocument WHERE ID=" & id))
            Assert.NotEqual("", guid)
            Dim o = db.Server.InitObject("VDVoucher", "", "ID=" & id)
            ' Save returns the record ID, and the DocGUID created on insert must not change when
            ' the record is saved again.
            Assert.Equal(id, CInt(db.Save(o, "PartnerName", "Acme")))
            Assert.Equal(guid, CStr(db.Value("SELECT DocGUID FROM VDVOUCHER WHERE ID=" & id)))
            Assert.Equal("Acme", CStr(db.Value("SELECT PartnerName FROM VDVOUCHER WHERE ID=" & id)))
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedDocUpdateCancelsTheSaveAndKeepsItsText()
        Using db As New TestDb
            ' With no DocDate, NewRecord returns the error text instead of an ID, and no GDocument
            ' row is left behind.
            Assert.Equal("Err_DocDateMissing", CStr(db.NewRecord("VDVoucher", "IDPartner", 7)))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM GDocument")))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingRefusesACertifiedVoucherAndEmptiesTheSourceDocuments()
        Using db As New TestDb
            Invoice(db, 501, "F")
            Dim certified = CInt(db.NewRecord("VDVoucher", "DocDate", #2026-01-05#, "IsCertified", True))
            ' Each kind refuses it before anything changes: the prepayment row keeps naming the voucher.
            db.Sql("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount) VALUES (" & certified & ", " & certified & ", 10)")
            For Each kind In {"VDVoucher", "VDBank", "VDCash", "VDBalanceDoc"}
                ' Renaming DocName makes InitObject build each of the four kinds on the same
                ' record, so each kind's delete is checked in turn.
                db.Sql("UPDATE GDocument SET DocName='" & kind & "' WHERE ID=" & certified)
                Dim ex = Assert.ThrowsAny(Of Exception)(Sub() db.Server.InitObject(kind, "", "ID=" & certified).Delete())
                Assert.Equal("Err_DeleteCertifiedDoc", ex.Message)
                Assert.Equal(CLng(certified), CLng(db.Value("SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=" & certified)))
            Next
            Dim id = CInt(db.NewRecord("VDVoucher", "DocDate", #2026-01-05#))
            db.NewRecord("VDVoucherRow", "IDVDVoucher", id, "IDSourceDoc", 501, "Amount", 10)
            ' Invoice 501 is put in state F right before the delete, so a reset to an empty state
            ' can be seen.
            db.Sql("UPDATE GDocument SET DocState='F' WHERE ID=501")
            Assert.True(db.Server.InitObject("VDVoucher", "", "ID=" & id).Delete())
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM GDocument WHERE ID=" & id)))
            Assert.Equal("", CStr(db.Value("SELECT DocState FROM GDocument WHERE ID=501")))
        End Using
    End Sub

    <Fact>
    Public Sub VoucherRowsNeedAnAmountAreRoundedAndLetGoOfTheirOldSource()
        Using db As New TestDb
            Invoice(db, 501, "F")
            Invoice(db, 502, "F")
            Dim voucher = CInt(db.NewRecord("VDVoucher", "DocDate", #2026-01-05#))
            ' A row with no Amount is refused with text that starts with Err_AOrQValueNeeded.
            Assert.StartsWith("Err_AOrQValueNeeded", CStr(db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 501)))
            Dim row = CInt(db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "IDSourceDoc", 501, "Amount", 40.456))
            ' The amount 40.456 is stored rounded to two decimals, which gives 40.46.
            Assert.Equal(40.46, CDbl(db.Value("SELECT Amount FROM VDVoucherRow WHERE ID=" & row)))
            ' Moving the row to another invoice sets the old one back to empty.
            db.Save(db.Server.InitObject("VDVoucherRow", "", "ID=" & row), "IDSourceDoc", 502)
            Assert.Equal("", CStr(db.Value("SELECT DocState FROM GDocument WHERE ID=501")))
            ' The new source, invoice 502, stays in state F.
            Assert.Equal("F", CStr(db.Value("SELECT DocState FROM GDocument WHERE ID=502")))
            ' Deleting it clears the links of warehouse document rows and empties its source.
            db.Sql("INSERT INTO WDocumentRow (ID, IDVDVoucherRow) VALUES (1, " & row & ")")
            Assert.True(db.Server.InitObject("VDVoucherRow", "", "ID=" & row).Delete())
            ' After the delete, the warehouse row's link is NULL rather than removed.
            Assert.True(IsDBNull(db.Value("SELECT IDVDVoucherRow FROM WDocumentRow WHERE ID=1")))
            Assert.Equal("", CStr(db.Value("SELECT DocState FROM GDocument WHERE ID=502")))
        End Using
    End Sub

    <Fact>
    Public Sub AnAdditionalEntryTakesItsVoucherFromItsRow()
        Using db As New TestDb
            Dim voucher = CInt(db.NewRecord("VDVoucher", "DocDate", #2026-01-05#))
            Dim row = CInt(db.NewRecord("VDVoucherRow", "IDVDVoucher", voucher, "Amount", 10))
            ' Only the row is given here, and the entry's IDVDVoucher is expected to be filled
            ' from that row's voucher.
            Dim entry = CInt(db.NewRecord("VDVoucherAddEntry", "IDVDVoucherRow", row, "Amount", 5))
            Assert.Equal(CLng(voucher), CLng(db.Value("SELECT IDVDVoucher FROM VDVoucherAddEntry WHERE ID=" & entry)))
        End Using
    End Sub

End Class
