' Stand-in for the server's helper library Mellaria.SAF.ServFunctions (module SAFServFunctions),
' written from its callers in src/: parameter trees, record merging, codes and unique checks.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>The node that the keys lead to from Params ("" stays on the node); made on the way when Create is set.</summary>
        Private Function Node(ByVal Params As ISAFParams, ByVal Keys() As Object, ByVal Create As Boolean) As ISAFParams
            For Each k In Keys
                If Params Is Nothing Then Return Nothing
                If CStr(k) <> "" Then Params = Params.Child(CStr(k), Create)
            Next
            Return Params
        End Function

        ''' <summary>The value under the keys (ParamsValue(p, "ID", "1")); Nothing where there is none.</summary>
        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal ParamArray Keys() As Object) As Object
            Get
                Dim n = Node(Params, Keys, False)
                Return If(n Is Nothing, Nothing, n.Value)
            End Get
            Set(ByVal value As Object)
                Node(Params, Keys, True).Value = value
            End Set
        End Property

        ''' <summary>How many entries stand under the keys.</summary>
        Public Function ParamsCount(ByVal Params As ISAFParams, ByVal ParamArray Keys() As Object) As Integer
            Dim n = Node(Params, Keys, False)
            Return If(n Is Nothing, 0, n.Count)
        End Function

        ''' <summary>The node under the keys, whose entries For Each runs through; an empty one where there is none.</summary>
        Public Function ParamsObject(ByVal Params As ISAFParams, ByVal ParamArray Keys() As Object) As ISAFParams
            Return If(Node(Params, Keys, False), New SAFParams.SAFParams())
        End Function

        ''' <summary>
        ''' Merges record ID of the object's table into the record Params("TargetID"): the rows of the
        ''' tables that the object names as depending on it (attribute 39) are pointed at the target,
        ''' then the record is deleted. False when the target is missing or the same record.
        ''' </summary>
        Public Function AggrRec(ByVal Data As ISAFObject, ByVal ID As Integer, ByRef Params As ISAFParams) As Boolean
            Dim conn = Data.SAFConnect
            Dim target = CInt(Val(CStr(ParamsValue(Params, "TargetID"))))
            Dim table = CType(Data, DataManagement.SAFDataObject).Table
            If target = 0 OrElse target = ID Then Return False
            If conn.Parent.InitObject("SELECT ID FROM " & table & " WHERE ID=" & target).EOF Then Return False
            Dim owner = If(Data.Parent, Data)
            Dim deps = TryCast(owner.Attributes(CType(39, ISAFObjectAttributeEnum)), Object(,))
            If deps IsNot Nothing Then
                For i = 0 To deps.GetUpperBound(0)
                    Dim depTable = StorageTable(conn, CStr(deps(i, 0)))
                    If CType(conn, DataManagement.SAFConnect).TableColumns(depTable).Contains(CStr(deps(i, 1)), StringComparer.OrdinalIgnoreCase) Then
                        conn.ExecuteSQL("UPDATE " & depTable & " SET " & CStr(deps(i, 1)) & "=" & target & " WHERE " & CStr(deps(i, 1)) & "=" & ID)
                    End If
                Next
            End If
            conn.ExecuteSQL("DELETE FROM " & table & " WHERE ID=" & ID)
            Return True
        End Function

        ''' <summary>The table in which a type's own columns are stored.</summary>
        Private Function StorageTable(ByVal conn As ISAFConnect, ByVal TypeName As String) As String
            Dim o = conn.Parent.NewObject(TypeName)
            Dim t = CStr(If(o.Attributes(ISAFObjectAttributeEnum.Table), ""))
            Return If(t <> "", t, TypeName)
        End Function

        ''' <summary>A new exchange code, unique among all records: the prefix and a new GUID.</summary>
        Public Function GetDXCode(ByVal Data As ISAFObject, ByVal Prefix As String) As String
            Return Prefix & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>
        ''' Checks the unique indexes that the object's structure params name ("Unique" with
        ''' "Field_1".. fields) against the other rows of its table; the error text, or "".
        ''' </summary>
        Public Function CheckUniqueFields(ByVal Data As ISAFObject) As String
            Dim owner = If(Data.Parent, Data)
            Dim structureParams = TryCast(owner.Attributes(ISAFObjectAttributeEnum.SAF_OA_STRUCTURE_PARAMS), ISAFParams)
            If structureParams Is Nothing Then Return ""
            Dim table = CType(Data, DataManagement.SAFDataObject).Table
            Dim id = Data.Field("ID")
            For Each index As ISAFParams In structureParams
                If Not CBool(If(ParamsValue(index, "Unique"), False)) Then Continue For
                Dim names As New List(Of String), values As New List(Of Object)
                Dim i = 1
                While ParamsValue(index, "Field_" & i) IsNot Nothing
                    names.Add(CStr(ParamsValue(index, "Field_" & i)))
                    values.Add(Data.Field(names.Last()))
                    i += 1
                End While
                Dim where = String.Join(" AND ", names.Select(Function(n, k) n & "=" & DataManagement.SQLAdapter.Literal(values(k))))
                If values.Any(Function(v) IsDBNull(v)) Then Continue For
                Dim rs = Data.SAFConnect.Parent.InitObject("SELECT ID FROM " & table & " WHERE " & where & " AND ID<>" & DataManagement.SQLAdapter.Literal(If(IsDBNull(id), 0, id)))
                If Not rs.EOF Then
                    Return Data.SAFConnect.Parent.Translate("Err_NotUnique", SAFLanguageEnum.SAF_L_LOCAL, SAFLanguageEnum.SAF_L_ERRORDESCRIPTION) &
                        ": " & String.Join(", ", names.Select(Function(n, k) n & "=" & CStr(values(k))))
                End If
            Next
            Return ""
        End Function

    End Module

End Namespace
