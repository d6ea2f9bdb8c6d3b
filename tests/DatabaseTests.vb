Imports Mellaria.SAF.DataManagement

Public Class DatabaseTests

    <Fact>
    Public Sub NewDatabaseHasTheTableOfEveryPluginClassWithItsFields()
        Using db As New TestDb
            ' Exactly 32 plugin classes are expected, and a new database must have a table for
            ' each of them.
            Assert.Equal(32, db.Server.PluginTypes.Count())
            For Each t In db.Server.PluginTypes
                Dim o = db.Server.NewObject(t.Name)
                ' The table is taken as the first word after FROM in the class's Query.
                Dim source = Text.RegularExpressions.Regex.Match(o.Query, "FROM\s+(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
                Dim cols As List(Of String) = Nothing
                ' LIMIT 0 fetches no rows and only fills cols with the column names.
                db.Server.Connection.Rows("SELECT * FROM " & source & " LIMIT 0", cols)
                For Each f As ISAFField In o.Fields
                    ' Fields of FType 1000 are skipped; every other field must match a column,
                    ' ignoring case.
                    If CInt(f.FType) <> 1000 Then Assert.True(cols.Contains(f.Name, StringComparer.OrdinalIgnoreCase), t.Name & "." & f.Name)
                Next
            Next
            Assert.Equal(0L, CLng(db.Value("SELECT COUNT(*) FROM VDBANK")))
        End Using
    End Sub

End Class
