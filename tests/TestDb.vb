Imports Mellaria.SAF.DataManagement

''' <summary>A new database of the server stand-in, in a file of its own, with the plug-in loaded.</summary>
Public Class TestDb
    Implements IDisposable

    Public ReadOnly Server As SAFServer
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

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Close()
        IO.File.Delete(mFile)
    End Sub
End Class
