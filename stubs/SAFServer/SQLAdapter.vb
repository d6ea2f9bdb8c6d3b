' Part of the server stand-in: the one place where the plug-ins' SQL (SQL Server's dialect) is
' adapted to SQLite, and where values go to and come from the database.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.DataManagement

    Public Module SQLAdapter

        Private ReadOnly Rules As (Pattern As Regex, Replacement As String)() = {
            (New Regex("\s+WITH\s*\(\s*NOLOCK\s*\)", RegexOptions.IgnoreCase), ""),
            (New Regex("(?<![\w'])N'", RegexOptions.IgnoreCase), "'"),
            (New Regex("\bISNULL\s*\(", RegexOptions.IgnoreCase), "IFNULL(")
        }

        ''' <summary>The statement with the SQL Server idioms that the plug-ins use put in SQLite's words.</summary>
        Public Function Adapt(ByVal SQL As String) As String
            For Each r In Rules
                SQL = r.Pattern.Replace(SQL, r.Replacement)
            Next
            Return SQL
        End Function

        ''' <summary>A value as SQLite stores it: dates as ISO text, Booleans as 0/1, decimals as doubles.</summary>
        Public Function ToDb(ByVal Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date Then Return DateText(CDate(Value))
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
            If TypeOf Value Is Decimal Then Return CDbl(Value)
            Return Value
        End Function

        Public Function DateText(ByVal d As Date) As String
            Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd"), d.ToString("yyyy-MM-dd HH:mm:ss"))
        End Function

        Public Function LooksLikeDate(ByVal s As String) As Boolean
            Return Regex.IsMatch(s, "^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2})?$")
        End Function

        ''' <summary>A value written into SQL text.</summary>
        Public Function Literal(ByVal Value As Object) As String
            Dim v = ToDb(Value)
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The column type of a field, "" for fields that are no column.</summary>
        Public Function ColumnType(ByVal f As SAFField) As String
            Select Case CInt(f.FType)
                Case 1, 2, 3, 4 : Return "INTEGER"
                Case 5, 6, 20 : Return "REAL"
                Case 8 : Return "DATETIME"
                Case 10, 12, 15 : Return "TEXT"
            End Select
            Return ""
        End Function

        ''' <summary>The SQL Server functions that SQLite lacks, on the connection.</summary>
        Public Sub Register(ByVal Db As SqliteConnection)
            Db.CreateFunction("GETDATE", Function() DateText(Now))
        End Sub
    End Module

End Namespace
