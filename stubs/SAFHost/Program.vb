' Stand-in for the application server's host: opens the database through the server stand-in,
' loads the Payments plug-in and runs a script of commands on it (see README.md).
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.DataManagement
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SAFHost <database.sqlite> [script]")
            Return 2
        End If
        If Environment.GetEnvironmentVariable("SAF_TRACE") = "1" Then AddHandler AppDomain.CurrentDomain.FirstChanceException, Sub(s, e) Console.Error.WriteLine("TRACE " & e.Exception.GetType().Name & ": " & e.Exception.Message & " @ " & New Diagnostics.StackTrace(1, True).GetFrames().Select(Function(f) f.GetMethod()?.Name & ":" & f.GetFileLineNumber()).Take(4).Aggregate(Function(a, b) a & " < " & b))
        Dim server As New SAFServer(args(0), GetType(Mellaria.SAF.SAFPayments.VRCashDesk).Assembly)
        Dim runner As New ScriptRunner(server, Console.Out)
        Using reader As TextReader = If(args.Length > 1, New StreamReader(args(1)), Console.In)
            Dim line = reader.ReadLine()
            While line IsNot Nothing
                runner.Run(line)
                line = reader.ReadLine()
            End While
        End Using
        Return 0
    End Function

End Module

''' <summary>Runs script lines: sql, new, edit, delete, exec and answer.</summary>
Public Class ScriptRunner
    Private ReadOnly mServer As SAFServer
    Private ReadOnly mOut As TextWriter
    Private ReadOnly mCallback As ConsoleCallback

    Public Sub New(ByVal Server As SAFServer, ByVal Out As TextWriter)
        mServer = Server
        mOut = Out
        mCallback = New ConsoleCallback(Out)
    End Sub

    Public Sub Run(ByVal Line As String)
        Line = Line.Trim()
        If Line = "" OrElse Line.StartsWith("#") Then Return
        mOut.WriteLine("> " & Line)
        Dim words = Split(Line)
        Try
            Select Case words(0).ToLowerInvariant()
                Case "sql" : RunSQL(Line.Substring(3).Trim())
                Case "new"
                    Dim o = mServer.NewObject(words(1))
                    o.AddNew()
                    Save(o, words.Skip(2))
                Case "edit"
                    Dim o = Open(words(1), words(2))
                    If o IsNot Nothing Then Save(o, words.Skip(3))
                Case "delete"
                    Dim o = Open(words(1), words(2))
                    If o IsNot Nothing Then mOut.WriteLine(If(o.Delete(), "deleted " & words(2), "error: " & ErrorText(o)))
                Case "exec" : Exec(words(1), words(2), words.Skip(3))
                Case "answer" : mCallback.Answers = words.Skip(1).Select(AddressOf Pair).ToList()
                Case Else : mOut.WriteLine("error: unknown command " & words(0))
            End Select
        Catch ex As Exception
            mOut.WriteLine("error: " & If(ex.InnerException, ex).Message)
        End Try
    End Sub

    Private Function Open(ByVal TypeName As String, ByVal ID As String) As ISAFObject
        Dim o = mServer.InitObject(TypeName, "", "ID=" & CLng(ID), "", 0)
        If o.EOF Then mOut.WriteLine("error: " & TypeName & " " & ID & " not found") : Return Nothing
        Return o
    End Function

    Private Sub Save(ByVal o As ISAFObject, ByVal Assignments As IEnumerable(Of String))
        For Each a In Assignments
            Dim p = Pair(a)
            o.Field(p.Key) = p.Value
        Next
        Dim valid = o.IsValid
        If valid AndAlso o.Update() Then
            mOut.WriteLine("saved " & o.SAFType & " " & CStr(o.Field("ID")))
        Else
            mOut.WriteLine("error: " & ErrorText(o))
            If Not valid Then o.CancelUpdate()
        End If
    End Sub

    Private Shared Function ErrorText(ByVal o As ISAFObject) As String
        Dim unused = o.IsValid
        Return CStr(o.Attributes(ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION))
    End Function

    Private Sub Exec(ByVal TypeName As String, ByVal Command As String, ByVal Assignments As IEnumerable(Of String))
        Dim p = mServer.newISAFParams()
        For Each a In Assignments
            Dim kv = Pair(a)
            Dim m = Regex.Match(kv.Key, "^(\w+)\[(\w+)\]$")
            If m.Success Then ParamsValue(p, m.Groups(1).Value, m.Groups(2).Value) = kv.Value Else ParamsValue(p, kv.Key) = kv.Value
        Next
        ParamsValue(p, "CallBack") = mCallback
        ' The object stands on the record that the command is for, as a form's object would.
        Dim target = mServer.NewObject(TypeName)
        If ParamsValue(p, "ID", "1") IsNot Nothing Then target.Filter = "ID=" & CLng(ParamsValue(p, "ID", "1")) : target.Init()
        Dim result = target.Execute(Command, p)
        mOut.WriteLine("result: " & Show(result))
        WriteParams(p, "")
    End Sub

    Private Sub WriteParams(ByVal p As ISAFParams, ByVal Prefix As String)
        For Each c As ISAFParams In p
            Dim name = If(Prefix = "", c.Name, Prefix & "[" & c.Name & "]")
            If c.Value IsNot Nothing AndAlso Not TypeOf c.Value Is ConsoleCallback Then mOut.WriteLine("  " & name & " = " & Show(c.Value))
            WriteParams(c, name)
        Next
    End Sub

    Private Sub RunSQL(ByVal SQL As String)
        If Not SAFServer.IsSelect(SQL) Then
            mServer.Connection.ExecuteSQL(SQL)
            mOut.WriteLine("ok")
            Return
        End If
        Dim cols As List(Of String) = Nothing
        Dim data = mServer.Connection.Rows(SQL, cols)
        mOut.WriteLine(String.Join(" | ", cols))
        For Each r In data
            mOut.WriteLine(String.Join(" | ", r.Select(Function(v) Show(v))))
        Next
        mOut.WriteLine("(" & data.Count & " rows)")
    End Sub

    Friend Shared Function Show(ByVal v As Object) As String
        If v Is Nothing Then Return "Nothing"
        If IsDBNull(v) Then Return "NULL"
        If TypeOf v Is Date Then Return SQLAdapter.DateText(CDate(v))
        If TypeOf v Is Array Then Return "[" & String.Join("; ", CType(v, Array).Cast(Of Object).Select(Function(x) Show(x))) & "]"
        If TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v).ToString("0.######", Globalization.CultureInfo.InvariantCulture)
        Return CStr(If(TypeOf v Is ISAFObject OrElse TypeOf v Is ISAFParams, v.GetType().Name, v))
    End Function

    ''' <summary>Splits a line at blanks, keeping text in double quotes together.</summary>
    Private Shared Function Split(ByVal Line As String) As String()
        Return Regex.Matches(Line, "(?:[^\s""]+|""[^""]*"")+").Select(Function(m) m.Value).ToArray()
    End Function

    ''' <summary>Name=Value, the value read as a number, a yyyy-mm-dd date or text.</summary>
    Friend Shared Function Pair(ByVal Word As String) As KeyValuePair(Of String, Object)
        Dim i = Word.IndexOf("="c)
        Dim text = Word.Substring(i + 1)
        Dim value As Object = text
        Dim d As Date, n As Long, x As Double
        If text.StartsWith("""") Then
            value = text.Trim(""""c)
        ElseIf Long.TryParse(text, n) Then
            value = If(n >= Integer.MinValue AndAlso n <= Integer.MaxValue, CObj(CInt(n)), n)
        ElseIf Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, x) Then
            value = x
        ElseIf Regex.IsMatch(text, "^\d{4}-\d{2}-\d{2}$") AndAlso Date.TryParse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
            value = d
        End If
        Return New KeyValuePair(Of String, Object)(Word.Substring(0, i), value)
    End Function
End Class

''' <summary>A user at the console: prints messages and notes, and fills a dialog with the answer values, then presses OK.</summary>
Public Class ConsoleCallback
    Implements ISAFCallback

    Private ReadOnly mOut As TextWriter
    Public Property Answers As New List(Of KeyValuePair(Of String, Object))

    Public Sub New(ByVal Out As TextWriter)
        mOut = Out
    End Sub

    Public Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
        mOut.WriteLine("callback: " & sCommand & " " & sMessage)
        Return Nothing
    End Function

    Public Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
        mOut.WriteLine("dialog: " & String.Join(", ", Params.Cast(Of ISAFParams).Select(Function(p) p.Name & "=" & ScriptRunner.Show(p.Value))))
        ' A list shows its default entry (else its first); a typed answer replaces it, and the
        ' dialog's own callback hears of each change.
        For Each p As ISAFParams In Params
            If TypeOf p.Value Is Array Then
                Dim items = CType(p.Value, Array)
                p.Value = If(ParamsValue(p, "DefaultValue"), If(items.Length > 0, items.GetValue(0), ""))
            End If
        Next
        Dim dialogCallback = TryCast(ParamsValue(Params, "Callback"), ISAFCallback)
        For Each a In Answers
            ParamsValue(Params, a.Key) = a.Value
            If dialogCallback IsNot Nothing Then dialogCallback.Notify(callerID, CType(0, enuSAFNotifies), a.Key, Params)
        Next
        Answers = New List(Of KeyValuePair(Of String, Object))
        ' The Buttons argument is ignored here as well: the dialog always ends as if OK were
        ' pressed, so a caller's Cancel branch is never taken in this stub, unlike an interactive
        ' host, where the user can cancel the dialog.
        Return True
    End Function

    Public Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        mOut.WriteLine("message: " & Prompt)
        ' The Buttons argument is ignored here: the answer is OK even for an OKCancel box, where a
        ' user at an interactive host could choose Cancel.
        Return SAFMsgBoxResult.OK
    End Function

    Public Function Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        If sMessage <> "" Then mOut.WriteLine("notify: " & sMessage)
        Return True
    End Function

    Public Function AfterUpdate(ByRef Params As ISAFParams) As Object Implements ISAFCallback.AfterUpdate
        Return Nothing
    End Function
End Class
