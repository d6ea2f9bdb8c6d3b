Imports Mellaria.SAF.DataManagement

''' <summary>A new database of the server stand-in, in a file of its own, with the plug-in loaded.</summary>
Public Class TestDb
    Implements IDisposable

    Public ReadOnly Server As SAFServer
    ''' <summary>The user at the other end of every Exec: the messages shown and the dialog answers.</summary>
    Public ReadOnly Callback As New TestCallback
    Private ReadOnly mFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "safpayments-" & Guid.NewGuid().ToString("N") & ".sqlite")

    Public Sub New()
        Server = New SAFServer(mFile, GetType(Mellaria.SAF.SAFPayments.VRCashDesk).Assembly)
    End Sub

    Public Sub Sql(ByVal Statement As String)
        Server.Connection.ExecuteSQL(Statement)
    End Sub

    Public Function Value(ByVal Query As String) As Object
        Dim cols As List(Of String) = Nothing
        Dim rows = Server.Connection.Rows(Query, cols)
        Return If(rows.Count = 0, Nothing, rows(0)(0))
    End Function

    ''' <summary>AddNew, the fields set, IsValid and Update; the new ID, or the error text.</summary>
    Public Function Save(ByVal o As ISAFObject, ByVal ParamArray Fields() As Object) As Object
        For i = 0 To Fields.Length - 1 Step 2
            o.Field(CStr(Fields(i))) = Fields(i + 1)
        Next
        If o.IsValid AndAlso o.Update() Then Return o.Field("ID")
        Dim unused = o.IsValid
        Return CStr(o.Attributes(ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION))
    End Function

    Public Function NewRecord(ByVal TypeName As String, ByVal ParamArray Fields() As Object) As Object
        Dim o = Server.NewObject(TypeName)
        o.AddNew()
        Return Save(o, Fields)
    End Function

    ''' <summary>
    ''' Execute(Command) on a new object of the type, with the callback and the values given as
    ''' name/value pairs ("ID/1" is the first value of ID); the parameters afterwards.
    ''' </summary>
    Public Function Exec(ByVal TypeName As String, ByVal Command As String, ByVal ParamArray Values() As Object) As ISAFParams
        Dim p = Server.newISAFParams()
        For i = 0 To Values.Length - 1 Step 2
            ParamsValue(p, CStr(Values(i)).Split("/"c)) = Values(i + 1)
        Next
        ParamsValue(p, "CallBack") = Callback
        ParamsValue(p, "Result") = Server.NewObject(TypeName).Execute(Command, p)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Close()
        IO.File.Delete(mFile)
    End Sub
End Class

''' <summary>Records what a command shows, answers the next dialog with Answers (lists take their default entry), goes on at every step.</summary>
Public Class TestCallback
    Implements ISAFCallback

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Dictionary(Of String, Object)

    Public Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
        Return Nothing
    End Function

    Public Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
        For Each p As ISAFParams In Params
            If TypeOf p.Value Is Array Then p.Value = If(ParamsValue(p, "DefaultValue"), If(CType(p.Value, Array).Length > 0, CType(p.Value, Array).GetValue(0), ""))
        Next
        For Each a In Answers
            ParamsValue(Params, a.Key) = a.Value
            TryCast(ParamsValue(Params, "Callback"), ISAFCallback)?.Notify(callerID, CType(0, enuSAFNotifies), a.Key, Params)
        Next
        Answers.Clear()
        Return True
    End Function

    Public Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Prompt)
        Return SAFMsgBoxResult.OK
    End Function

    Public Function Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        Return True
    End Function

    Public Function AfterUpdate(ByRef Params As ISAFParams) As Object Implements ISAFCallback.AfterUpdate
        Return Nothing
    End Function
End Class
