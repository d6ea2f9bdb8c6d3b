''' <summary>Jobs of the plug-ins that rest on the server and its database behaving as the plug-ins expect.</summary>
Public Class ServerStandInJobTests

    <Fact>
    Public Sub UpdateTableStrucOfAnOldDatabaseWithoutPayerNameAddsTheMissingColumns()
        Using db As New TestDb
            db.Sql("INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'Database', 'LastStrucChange', 30000)")
            db.Sql("ALTER TABLE L_VDVOUCHER DROP COLUMN PartnerCodes")
            db.Exec("VDVoucher", "UpdateTableStruc", "Action", "Update_Table")
            Assert.Equal(1L, CLng(db.Value("SELECT COUNT(*) FROM pragma_table_info('L_VDVOUCHER') WHERE name LIKE 'PartnerCodes'")))
        End Using
    End Sub

End Class
