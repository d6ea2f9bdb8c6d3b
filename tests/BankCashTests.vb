Public Class BankCashTests

    Private Shared Function Bank(ByVal db As TestDb, ByVal ParamArray More() As Object) As Object
        Return db.NewRecord("VDBank", New Object() {"DocDate", #2026-01-05#, "IDPartner", 7, "IDGRCurrency", 1, "IDOwnerBAcc", 3}.Concat(More).ToArray())
    End Function

    <Fact>
    Public Sub KindsAreSavedThroughTheVoucherStorage()
        Using db As New TestDb
            Dim bankID = CInt(Bank(db))
            Dim cash = CInt(db.NewRecord("VDCash", "DocDate", #2026-01-05#, "IDPartner", 7, "IDVRCashDesk", 1))
            Dim balance = CInt(db.NewRecord("VDBalanceDoc", "DocDate", #2026-01-05#, "IDPartner", 7))
            Assert.Equal("VDBank|VDVoucher", CStr(db.Value("SELECT DocName || '|' || REFTYPE FROM GDocument WHERE ID=" & bankID)))
            Assert.Equal(CLng(bankID), CLng(db.Value("SELECT ID FROM VDBANK")))
            Assert.Equal(CLng(cash), CLng(db.Value("SELECT ID FROM VDCASH")))
            Assert.Equal(CLng(balance), CLng(db.Value("SELECT ID FROM VDBALANCEDOC")))
            Assert.Equal(1L, CLng(db.Value("SELECT IDVRCashDesk FROM L_VDVOUCHER WHERE IDREF=" & cash)))
        End Using
    End Sub

    <Fact>
    Public Sub IsValidRefusesWhatEachKindLacks()
        Using db As New TestDb
            Assert.Equal("Err_PartnerIDNeeded", CStr(db.NewRecord("VDBank", "DocDate", #2026-01-05#, "IDOwnerBAcc", 3)))
            Assert.Equal("OwnerBAccErr_MustBeAssign", CStr(db.NewRecord("VDBank", "DocDate", #2026-01-05#, "IDPartner", 7)))
            Assert.Equal("VRCashDeskErr_MustBeAssign", CStr(db.NewRecord("VDCash", "DocDate", #2026-01-05#, "IDPartner", 7)))
            Assert.Equal("Err_VDBalanceNotEqual", CStr(db.NewRecord("VDBalanceDoc", "DocDate", #2026-01-05#, "TotalAmount", 10)))
            Assert.Equal("Err_ChangeCertifiedDoc", CStr(Bank(db, "IsCertified", True)))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM GDocument")))
        End Using
    End Sub

    <Fact>
    Public Sub AVoucherUsedOnABalancingDocumentKeepsItsPartnerAndCannotBeDeleted()
        Using db As New TestDb
            Dim bankID = CInt(Bank(db))
            Dim balance = CInt(db.NewRecord("VDBalanceDoc", "DocDate", #2026-01-05#, "IDPartner", 7))
            db.NewRecord("VDVoucherRow", "IDVDVoucher", balance, "IDSourceDoc", bankID, "Amount", 50)
            Assert.Equal("Err_UsedOnVDBalanceDoc", CStr(db.Save(db.Server.InitObject("VDBank", "", "ID=" & bankID), "IDPartner", 8)))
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
            db.Sql("UPDATE GDocument SET DocState='F' WHERE ID=501")
            db.Sql("INSERT INTO WDocumentRow (ID, IDVDVoucherRow) VALUES (1, " & row & ")")
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=" & cash)
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() db.Server.InitObject("VDCash", "", "ID=" & cash).Delete())
            Assert.Equal("Err_DeleteCertifiedDoc", ex.Message)
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=" & cash)
            Assert.True(db.Server.InitObject("VDCash", "", "ID=" & cash).Delete())
            Assert.Equal("", CStr(db.Value("SELECT DocState FROM GDocument WHERE ID=501")))
            Assert.True(IsDBNull(db.Value("SELECT IDVDVoucherRow FROM WDocumentRow WHERE ID=1")))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VDVOUCHER")))
        End Using
    End Sub

End Class
