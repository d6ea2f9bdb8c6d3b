''' <summary>
''' Tests for the bank, cash and balancing voucher kinds and for the generator that pairs invoices
''' with their credit notes, each run on a fresh TestDb that is disposed at the end. Records are
''' made through db.NewRecord, which returns the new ID or, when the record is refused, its error
''' key, and stored rows are then checked with raw SQL through db.Value. The Bank helper fills in
''' what a bank voucher needs, so a test passes only its extra fields. Pair seeds an invoice and its
''' linked credit note for the generator test.
''' </summary>
Public Class BankCashTests

    ''' <summary>
    ''' Returns Object because the result is an ID on success and an error key on refusal; callers
    ''' apply CInt or CStr to match.
    ''' </summary>
    Private Shared Function Bank(ByVal db As TestDb, ByVal ParamArray More() As Object) As Object
        ' The defaults are name/value pairs, and More is appended after them, so a caller can add
        ' pairs such as IsCertified without repeating the partner, currency and owner bank
        ' account.
        Return db.NewRecord("VDBank", New Object() {"DocDate", #2026-01-05#, "IDPartner", 7, "IDGRCurrency", 1, "IDOwnerBAcc", 3}.Concat(More).ToArray())
    End Function

    <Fact>
    Public Sub KindsAreSavedThroughTheVoucherStorage()
        Using db As New TestDb
            Dim bankID = CInt(Bank(db))
            Dim cash = CInt(db.NewRecord("VDCash", "DocDate", #2026-01-05#, "IDPartner", 7, "IDVRCashDesk", 1))
            Dim balance = CInt(db.NewRecord("VDBalanceDoc", "DocDate", #2026-01-05#, "IDPartner", 7))
            ' A bank voucher's GDocument row carries DocName VDBank and REFTYPE VDVoucher, so it
            ' is kept in the shared voucher storage while VDBANK still finds it by ID.
            Assert.Equal("VDBank|VDVoucher", CStr(db.Value("SELECT DocName || '|' || REFTYPE FROM GDocument WHERE ID=" & bankID)))
            ' Each kind's own source returns the single record just made for that kind.
            Assert.Equal(CLng(bankID), CLng(db.Value("SELECT ID FROM VDBANK")))
            Assert.Equal(CLng(cash), CLng(db.Value("SELECT ID FROM VDCASH")))
            Assert.Equal(CLng(balance), CLng(db.Value("SELECT ID FROM VDBALANCEDOC")))
            ' The cash desk is stored in the shared L_VDVOUCHER table, keyed by IDREF to the
            ' document's ID.
            Assert.Equal(1L, CLng(db.Value("SELECT IDVRCashDesk FROM L_VDVOUCHER WHERE IDREF=" & cash)))
        End Using
    End Sub

    <Fact>
    Public Sub IsValidRefusesWhatEachKindLacks()
        Using db As New TestDb
            ' Each call leaves out one required value, and the asserted keys show which check
            ' refuses it: no partner, no owner bank account, no cash desk.
            Assert.Equal("Err_PartnerIDNeeded", CStr(db.NewRecord("VDBank", "DocDate", #2026-01-05#, "IDOwnerBAcc", 3)))
            Assert.Equal("OwnerBAccErr_MustBeAssign", CStr(db.NewRecord("VDBank", "DocDate", #2026-01-05#, "IDPartner", 7)))
            Assert.Equal("VRCashDeskErr_MustBeAssign", CStr(db.NewRecord("VDCash", "DocDate", #2026-01-05#, "IDPartner", 7)))
            ' A total of 10 is refused with the balance key even though no partner is given.
            Assert.Equal("Err_VDBalanceNotEqual", CStr(db.NewRecord("VDBalanceDoc", "DocDate", #2026-01-05#, "TotalAmount", 10)))
            ' An otherwise complete bank voucher that is marked certified is refused as a change
            ' to a certified document.
            Assert.Equal("Err_ChangeCertifiedDoc", CStr(Bank(db, "IsCertified", True)))
            ' None of the refused saves leaves a GDocument row behind.
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM GDocument")))
        End Using
    End Sub

    <Fact>
    Public Sub AVoucherUsedOnABalancingDocumentKeepsItsPartnerAndCannotBeDeleted()
        Using db As New TestDb
            Dim bankID = CInt(Bank(db))
            Dim balance = CInt(db.NewRecord("VDBalanceDoc", "DocDate", #2026-01-05#, "IDPartner", 7))
            ' This row names the bank voucher as its source, and that is what locks the voucher.
            db.NewRecord("VDVoucherRow", "IDVDVoucher", balance, "IDSourceDoc", bankID, "Amount", 50)
            ' Save returns the error key instead of writing the new partner.
            Assert.Equal("Err_UsedOnVDBalanceDoc", CStr(db.Save(db.Server.InitObject("VDBank", "", "ID=" & bankID), "IDPartner", 8)))
            ' Delete reports the same refusal by throwing, with the key as the exception message.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() db.Server.InitObject("VDBank", "", "ID=" & bankID).Delete())
            Assert.Equal("Err_UsedOnVDBalanceDoc", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingACashVoucherEmptiesItsSourcesAndClearsWarehouseLinks()
        Using db As New TestDb
            db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, DocState) VALUES (501, 'SDInvoice', '2026-01-02', 'F')")
            Dim cash = CInt(db.NewRecord("VDCash", "DocDate", #2026-01-05#, "IDPartner", 7, "IDVRCashDesk", 1))
            Dim row = CInt(db.NewRecord("VDVoucherRow", "IDVDVoucher", cash, "IDSourceDoc", 501, "Amount", 50))
            ' DocState is set to 'F' again after the row exists, so an empty state later can only
            ' come from the deletion.
            db.Sql("UPDATE GDocument SET DocState='F' WHERE ID=501")
            ' A warehouse row linked to the voucher row, which the deletion must unlink.
            db.Sql("INSERT INTO WDocumentRow (ID, IDVDVoucherRow) VALUES (1, " & row & ")")
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=" & cash)
            ' Certification is set directly in SQL, so the refusal comes from Delete itself.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() db.Server.InitObject("VDCash", "", "ID=" & cash).Delete())
            Assert.Equal("Err_DeleteCertifiedDoc", ex.Message)
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=" & cash)
            Assert.True(db.Server.InitObject("VDCash", "", "ID=" & cash).Delete())
            ' Deleting the voucher empties the state of its source invoice.
            Assert.Equal("", CStr(db.Value("SELECT DocState FROM GDocument WHERE ID=501")))
            ' The warehouse row survives, and only its link becomes NULL.
            Assert.True(IsDBNull(db.Value("SELECT IDVDVoucherRow FROM WDocumentRow WHERE ID=1")))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VDVOUCHER")))
        End Using
    End Sub

    ''' <summary>Two sales invoices of a partner, the second a credit note of the first (GDocRel).</summary>
    Private Shared Sub Pair(ByVal db As TestDb, ByVal ID As Integer, ByVal Partner As Integer, ByVal Amount As Integer, ByVal Credit As Integer, ByVal CreditDate As String)
        db.Sql("INSERT INTO GRCompany (ID, Name) VALUES (" & Partner & ", 'P" & Partner & "')")
        ' The invoice gets ID and the credit note ID + 1, both in currency 1 at rate 1 with
        ' reference rate 0.5, with the amount written to both TotalAmount and TotalAmountBase.
        db.Sql("INSERT INTO GDocument (ID, DocName, DocDate, IDGRCurrency, ExchangeRate, ExchangeRateRef, IDPartner, TotalAmount, TotalAmountBase) VALUES (" &
               ID & ", 'SDInvoice', '2026-01-02', 1, 1, 0.5, " & Partner & ", " & Amount & ", " & Amount & "), (" &
               ID + 1 & ", 'SDInvoice', '" & CreditDate & "', 1, 1, 0.5, " & Partner & ", " & Credit & ", " & Credit & ")")
        db.Sql("INSERT INTO L_SDInvoice (IDRef) VALUES (" & ID & "), (" & ID + 1 & ")")
        ' The pairing asserted below follows this link from ID as the previous document to ID + 1
        ' as the next.
        db.Sql("INSERT INTO GDocRel (IDPrevDoc, IDNextDoc, PrevDocName, NextDocName) VALUES (" & ID & ", " & ID + 1 & ", 'SDInvoice', 'SDInvoice')")
    End Sub

    <Fact>
    Public Sub CreateVDBalanceDocPairsInvoicesWithTheirCreditNotesPerGroup()
        Using db As New TestDb
            ' Partner 7 has invoice 501 for 100 and credit note 502 for -60; partner 8 has 503 for
            ' 50 and 504 for -20.
            Pair(db, 501, 7, 100, -60, "2026-01-04")
            Pair(db, 503, 8, 50, -20, "2026-01-06")
            Dim p = db.Server.newISAFParams()
            ParamsValue(p, "RefType") = "SDInvoice"
            ' Only the invoices are selected; their credit notes are reached through GDocRel.
            ParamsValue(p, "ID", "1") = 501
            ParamsValue(p, "ID", "2") = 503
            ' Without the document type and series options nothing is made.
            db.Server.NewObject("VDBalanceDoc").Execute("CreateVDBalanceDoc", p)
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VDBALANCEDOC")))
            ' Options with IDUser 0 supply the document type and series that the generator
            ' requires.
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'VDBalanceDoc', 'GRDocType', 1), (0, 'VDBalanceDoc', 'GRDocSeries', 1)")
            Assert.True(CBool(db.Server.NewObject("VDBalanceDoc").Execute("CreateVDBalanceDoc", p)))
            ' TargetID/1 and TargetID/2 give the balancing documents made for the first and second
            ' selected IDs.
            Dim first = CInt(ParamsValue(p, "TargetID", "1")), second = CInt(ParamsValue(p, "TargetID", "2"))
            ' The smaller absolute amount is offset on both sides: 100 against -60 gives rows of
            ' 60 and -60 that net to zero, leaving 40 of the invoice open.
            Assert.Equal("501:60 502:-60", CStr(db.Value("SELECT GROUP_CONCAT(IDSourceDoc || ':' || CAST(Amount AS INTEGER), ' ') FROM (SELECT * FROM VDVoucherRow WHERE IDVDVoucher=" & first & " ORDER BY IDSourceDoc)")))
            ' 50 against -20 gives 20 and -20 in the same way.
            Assert.Equal("503:20 504:-20", CStr(db.Value("SELECT GROUP_CONCAT(IDSourceDoc || ':' || CAST(Amount AS INTEGER), ' ') FROM (SELECT * FROM VDVoucherRow WHERE IDVDVoucher=" & second & " ORDER BY IDSourceDoc)")))
            ' The second document takes partner 8 and the credit note's date, which is later than
            ' the invoice's.
            Assert.Equal("2026-01-06|8", CStr(db.Value("SELECT DocDate || '|' || IDPartner FROM VDBALANCEDOC WHERE ID=" & second)))
        End Using
    End Sub

End Class
