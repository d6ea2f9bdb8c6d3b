' Part of the server stand-in: the one place where the plug-ins' SQL (SQL Server's dialect) is
' adapted to SQLite, and where values go to and come from the database.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.DataManagement

    Public Module SQLAdapter

        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Private ReadOnly Rules As (Pattern As Regex, Replacement As String)() = {
            (New Regex("\s+WITH\s*\(\s*NOLOCK\s*\)", Opts), ""),
            (New Regex("(?<![\w'])N'", Opts), "'"),
            (New Regex("\bISNULL\s*\(", Opts), "IFNULL("),
            (New Regex("\bLEN\s*\(", Opts), "LENGTH("),
            (New Regex("\bSUBSTRING\s*\(", Opts), "SUBSTR("),
            (New Regex("\bDATE(ADD|DIFF)\s*\(\s*(day|dd|d)\s*,", Opts), "DATE$1('day',"),
            (New Regex("\bDATEADD\s*\(\s*(month|mm|m)\s*,", Opts), "DATEADD('month',"),
            (New Regex("(\bDATEADD\s*\((?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!))\)|\b[\w\.]*Date\b)\s*-\s*(\d+)\b", Opts), "DATEADD('day',-$2,$1)"), ' a date less days (DocDate-1)
            (New Regex("\bCAST\s*\(\s*([\w\.]+)\s+AS\s+INT\s*\)", Opts), "CAST(DAYNUMBER($1) AS INTEGER)"), ' a date as int: its day number
            (New Regex("IF\s+OBJECT_ID\s*\(\s*'([^']+)'\s*(,\s*'U'\s*)?\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+\S+", Opts), "DROP TABLE IF EXISTS $1")
        }

        ''' <summary>The statements with the SQL Server idioms that the plug-ins use put in SQLite's words.</summary>
        Public Function Adapt(ByVal SQL As String) As String
            Return String.Join(";", SplitTop(SQL, ";"c).Select(AddressOf AdaptStatement))
        End Function

        Private Function AdaptStatement(ByVal SQL As String) As String
            For Each r In Rules
                SQL = r.Pattern.Replace(SQL, r.Replacement)
            Next
            SQL = AdaptTop(SQL)
            SQL = JoinText(SQL)
            Dim m = Regex.Match(SQL, "^\s*SELECT\b", Opts)
            If m.Success Then
                Dim into = TopIndex(SQL, "\bINTO\s+([\w\.#]+)\s+", 0)
                If into.Success Then SQL = "CREATE TABLE " & into.Groups(1).Value & " AS " & SQL.Remove(into.Index, into.Length)
            End If
            m = Regex.Match(SQL, "^\s*DELETE\s+(\w+)\s+FROM\s+", Opts)
            If m.Success Then
                Dim rest = SQL.Substring(m.Length)
                Return "DELETE FROM " & TableOf(rest, m.Groups(1).Value) & " WHERE rowid IN (SELECT " & m.Groups(1).Value & ".rowid FROM " & rest & ")"
            End If
            m = Regex.Match(SQL, "^\s*UPDATE\s+(\w+)\s+SET\s+", Opts)
            Dim from = TopIndex(SQL, "\bFROM\b", m.Index + m.Length)
            If m.Success AndAlso from.Success Then Return AdaptUpdate(m.Groups(1).Value, SQL.Substring(m.Length, from.Index - m.Length), SQL.Substring(from.Index + from.Length))
            Return SQL
        End Function

        ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n, the limit closing the same select.</summary>
        Private Function AdaptTop(ByVal SQL As String) As String
            Dim m = Regex.Match(SQL, "\bSELECT\s+TOP\s+(\d+)\s+", Opts)
            While m.Success
                Dim depth = 0, i = m.Index + m.Length, quoted = False
                While i < SQL.Length AndAlso (quoted OrElse depth > 0 OrElse SQL(i) <> ")"c)
                    If SQL(i) = "'"c Then quoted = Not quoted
                    If Not quoted AndAlso SQL(i) = "("c Then depth += 1
                    If Not quoted AndAlso SQL(i) = ")"c Then depth -= 1
                    i += 1
                End While
                SQL = SQL.Substring(0, m.Index) & "SELECT " & SQL.Substring(m.Index + m.Length, i - m.Index - m.Length) & " LIMIT " & m.Groups(1).Value & SQL.Substring(i)
                m = Regex.Match(SQL, "\bSELECT\s+TOP\s+(\d+)\s+", Opts)
            End While
            Return SQL
        End Function

        ''' <summary>A + beside a text literal joins text, as in SQL Server: SQLite's ||.</summary>
        Private Function JoinText(ByVal SQL As String) As String
            For Each m As Match In Regex.Matches(SQL, "'\s*\+|\+(?=\s*')").Reverse()
                Dim plus = m.Index + m.Length - If(m.Value.StartsWith("'"), 1, m.Length)
                If Depth(SQL, plus) >= 0 Then SQL = SQL.Remove(plus, 1).Insert(plus, "||")
            Next
            Return SQL
        End Function

        ''' <summary>
        ''' UPDATE A SET .. FROM T A, X .. / T A JOIN X ON .. WHERE .. becomes SQLite's
        ''' UPDATE T AS A SET .. FROM X .. WHERE .., the join conditions of T moved to the WHERE.
        ''' </summary>
        Private Function AdaptUpdate(ByVal TargetAlias As String, ByVal Sets As String, ByVal Rest As String) As String
            Dim where = TopIndex(Rest, "\bWHERE\b", 0)
            Dim fromPart = If(where.Success, Rest.Substring(0, where.Index), Rest)
            Dim conditions As New List(Of String)
            If where.Success Then conditions.Add("(" & Rest.Substring(where.Index + where.Length) & ")")
            Dim table = TableOf(fromPart, TargetAlias)
            Dim items As New List(Of String)
            For Each item In SplitTop(fromPart, ","c)
                Dim parts = Regex.Split(item, "\b(?:INNER\s+)?JOIN\b", Opts)
                Dim kept As New List(Of String)
                For Each p In parts
                    Dim onAt = TopIndex(p, "\bON\b", 0)
                    Dim source = If(onAt.Success, p.Substring(0, onAt.Index), p).Trim()
                    If onAt.Success Then conditions.Add("(" & p.Substring(onAt.Index + onAt.Length) & ")")
                    If Not IsAlias(source, TargetAlias) Then kept.Add(source)
                Next
                If kept.Count > 0 Then items.Add(String.Join(" CROSS JOIN ", kept))
            Next
            Dim setList = SplitTop(Sets, ","c).Select(Function(s) Regex.Replace(s, "^\s*\w+\.", "", Opts))
            Return "UPDATE " & table & " AS " & TargetAlias & " SET " & String.Join(",", setList) &
                If(items.Count > 0, " FROM " & String.Join(", ", items), "") & If(conditions.Count > 0, " WHERE " & String.Join(" AND ", conditions), "")
        End Function

        Private Function IsAlias(ByVal Source As String, ByVal TargetAlias As String) As Boolean
            Dim words = Regex.Split(Source.Trim(), "\s+(?:AS\s+)?", Opts)
            Return String.Equals(words.Last(), TargetAlias, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The table that an alias (or a table's own name) stands for in a FROM clause.</summary>
        Private Function TableOf(ByVal FromClause As String, ByVal TargetAlias As String) As String
            Dim m = Regex.Match(FromClause, "([\w\.]+)\s+(?:AS\s+)?" & TargetAlias & "\b", Opts)
            Return If(m.Success AndAlso Not Regex.IsMatch(m.Groups(1).Value, "^(JOIN|FROM|ON|AND|WHERE)$", Opts), m.Groups(1).Value, TargetAlias)
        End Function

        ''' <summary>The first match of a pattern outside quotes and brackets, from Start on.</summary>
        Private Function TopIndex(ByVal SQL As String, ByVal Pattern As String, ByVal Start As Integer) As Match
            Dim m = Regex.Match(SQL.Substring(0), Pattern, Opts)
            While m.Success
                If m.Index >= Start AndAlso Depth(SQL, m.Index) = 0 Then Return m
                m = m.NextMatch()
            End While
            Return m
        End Function

        Private Function Depth(ByVal SQL As String, ByVal Position As Integer) As Integer
            Dim d = 0, quoted = False
            For i = 0 To Position - 1
                If SQL(i) = "'"c Then quoted = Not quoted
                If Not quoted AndAlso SQL(i) = "("c Then d += 1
                If Not quoted AndAlso SQL(i) = ")"c Then d -= 1
            Next
            Return If(quoted, -1, d)
        End Function

        ''' <summary>Splits at a separator that stands outside quotes and brackets.</summary>
        Private Function SplitTop(ByVal SQL As String, ByVal Separator As Char) As List(Of String)
            Dim parts As New List(Of String), d = 0, quoted = False, last = 0
            For i = 0 To SQL.Length - 1
                If SQL(i) = "'"c Then quoted = Not quoted
                If quoted Then Continue For
                If SQL(i) = "("c Then d += 1
                If SQL(i) = ")"c Then d -= 1
                If d = 0 AndAlso SQL(i) = Separator Then parts.Add(SQL.Substring(last, i - last)) : last = i + 1
            Next
            parts.Add(SQL.Substring(last))
            Return parts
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

        Private Function ParseDate(ByVal Value As Object) As Date
            Return Date.Parse(CStr(Value), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The SQL Server functions that SQLite lacks, on the connection.</summary>
        Public Sub Register(ByVal Db As SqliteConnection)
            Db.CreateFunction("GETDATE", Function() DateText(Now))
            Db.CreateFunction("DATEADD", Function(part As String, n As Double, d As Object) If(IsDBNull(d), Nothing, DateText(If(part = "month", ParseDate(d).AddMonths(CInt(n)), ParseDate(d).AddDays(n)))))
            ' cast(<date> as int): the days since 1900-01-01 (1899-12-30 gives -2); other values as they are.
            Db.CreateFunction("DAYNUMBER", Function(d As Object) If(TypeOf d Is String AndAlso LooksLikeDate(CStr(d)), CObj(CLng(Math.Floor((ParseDate(d) - #1/1/1900#).TotalDays + 0.5))), d))
            Db.CreateFunction("DAY", Function(d As Object) If(IsDBNull(d), Nothing, CObj(CLng(ParseDate(d).Day))))
            Db.CreateFunction("DATEDIFF", Function(part As String, a As Object, b As Object) If(IsDBNull(a) OrElse IsDBNull(b), Nothing, CObj(CLng((ParseDate(b).Date - ParseDate(a).Date).TotalDays))))
        End Sub
    End Module

End Namespace
