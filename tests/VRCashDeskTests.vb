''' <summary>
''' Tests the cash desk register VRCashDesk through TestDb.NewRecord, which returns the new ID or
''' the error text of a refused save. The tests cover what saving fills in, a Code that is required
''' and unique, and AggregateRecords. AggregateRecords merges one desk into another and writes to
''' SAF_LOG when the register is audited.
''' </summary>
Public Class VRCashDeskTests

    <Fact>
    Public Sub SavingFillsDXCodeAndFlagsAndRefusesARepeatedCode()
        Using db As New TestDb
            ' SYS_FLAGS is passed as 260 and DXCode as DBNull, and both are replaced on save.
            Dim id = db.NewRecord("VRCashDesk", "Code", "K1", "Name", "Main", "SYS_FLAGS", 260, "DXCode", DBNull.Value)
            ' A successful save returns the ID as an Integer, not an error text.
            Assert.IsType(Of Integer)(id)
            Assert.NotEqual("", CStr(db.Value("SELECT DXCode FROM VRCashDesk WHERE ID=" & id)))
            ' Of the 260 passed in, 4 is what is stored.
            Assert.Equal(4L, CLng(db.Value("SELECT SYS_FLAGS FROM VRCashDesk WHERE ID=" & id)))
            Assert.NotNull(db.Value("SELECT TS FROM VRCashDesk WHERE ID=" & id))
            ' A second K1 is refused and not stored.
            Dim refused = db.NewRecord("VRCashDesk", "Code", "K1", "Name", "Again")
            Assert.Contains("Err_NotUnique", CStr(refused))
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM VRCashDesk")))
        End Using
    End Sub

    <Fact>
    Public Sub CodeMustHaveAValue()
        Using db As New TestDb
            ' Without a code, the save returns the field name joined to the error.
            Assert.Equal("CodeErr_MustHaveAValue", CStr(db.NewRecord("VRCashDesk", "Name", "No code")))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VRCashDesk")))
        End Using
    End Sub

    <Fact>
    Public Sub AggregateRecordsMergesIntoTargetAndLogsWhenAudited()
        Using db As New TestDb
            Dim target = db.NewRecord("VRCashDesk", "Code", "K1")
            Dim source = db.NewRecord("VRCashDesk", "Code", "K2")
            Dim other = db.NewRecord("VRCashDesk", "Code", "K3")
            ' This audit row for the VRCashDesk register makes the merge write a log entry.
            db.Sql("INSERT INTO SAF_AUDIT (Kind, Name, Level) VALUES ('REGISTER', 'VRCashDesk', 4)")
            Dim p = db.Server.newISAFParams()
            ParamsValue(p, "ID", "1") = source
            ParamsValue(p, "TargetID") = target
            ' The source desk is deleted once merged, and the log names the target by its code.
            Assert.True(CBool(db.Server.NewObject("VRCashDesk").Execute("AggregateRecords", p)))
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VRCashDesk WHERE ID=" & source)))
            Assert.Equal("K1", CStr(db.Value("SELECT Code FROM SAF_LOG WHERE IDObject=" & target)))
            ' A record cannot be merged into itself, and nothing is logged then.
            ParamsValue(p, "ID", "1") = other
            ' The same parameters are reused with the ID and the target made equal.
            ParamsValue(p, "TargetID") = other
            Assert.Null(db.Server.NewObject("VRCashDesk").Execute("AggregateRecords", p))
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM SAF_LOG")))
        End Using
    End Sub

End Class
