' Stand-in for the server's helper library Mellaria.SAF.ServFunctions (module SAFServFunctions),
' written from its callers in src/: parameter trees, record merging, codes and unique checks.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>
        ''' The node that the keys lead to from Params ("" stays on the node); made on the way when
        ''' Create is set. "Value" after the first key also stays on the node: it is an entry's own
        ''' value, as a dialog's callback reads and sets a field (ParamsValue(p, "GRCurrency",
        ''' "Value"), VDVoucher.Notify.vb) that the dialog's caller reads as ParamsValue(p, "GRCurrency").
        ''' </summary>
        Private Function Node(ByVal Params As ISAFParams, ByVal Keys() As Object, ByVal Create As Boolean) As ISAFParams
            For i = 0 To Keys.Length - 1
                If Params Is Nothing Then Return Nothing
                If i > 0 AndAlso String.Equals(CStr(Keys(i)), "Value", StringComparison.OrdinalIgnoreCase) Then Continue For
                If CStr(Keys(i)) <> "" Then Params = Params.Child(CStr(Keys(i)), Create)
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

        ''' <summary>A date as a SQL literal ('yyyy-mm-dd', with the time where it has one); a number is an OLE date.</summary>
        Public Function SQLDate(ByVal Value As Object, Optional ByVal WithTime As Boolean = False, Optional ByVal DateOnly As Boolean = False) As String
            If IsDBNull(Value) Then Return "NULL"
            Dim d = If(IsNumeric(Value) AndAlso Not TypeOf Value Is Date, Date.FromOADate(CDbl(Value)), CDate(Value))
            Return "'" & DataManagement.SQLAdapter.DateText(If(DateOnly, d.Date, d)) & "'"
        End Function

        ''' <summary>A number as a SQL literal, with a point for decimals; 0 for no value.</summary>
        Public Function SQLDouble(ByVal Value As Object) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return "0"
            Return CDec(Value).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Rounds half away from zero, as money is rounded.</summary>
        Public Function Round(ByVal Value As Object, ByVal Digits As Integer) As Decimal
            Return Math.Round(CDec(Value), Digits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>Sets the ID fields (ID...) of the current record that hold 0 to no value.</summary>
        Public Sub CheckIDFields(ByVal Data As ISAFObject)
            For Each f As ISAFField In Data.Fields
                If f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) AndAlso f.Name.Length > 2 AndAlso CType(f, DataManagement.SAFField).IsWhole Then
                    Dim v = Data.Field(f.Name)
                    If Not IsDBNull(v) AndAlso IsNumeric(v) AndAlso CDbl(v) = 0 Then Data.Field(f.Name) = DBNull.Value
                End If
            Next
        End Sub

        ''' <summary>Stored-procedure parameter Index of the call that Params describes: its value, type, direction and size.</summary>
        Public Sub AddSPParams(ByVal Params As ISAFParams, ByVal Index As Integer, ByVal DataType As Integer, ByVal Direction As Integer, ByVal Value As Object, ByVal Size As Integer)
            ParamsValue(Params, "SPParams", Index, "Value") = If(Value, DBNull.Value)
            ParamsValue(Params, "SPParams", Index, "Type") = DataType
            ParamsValue(Params, "SPParams", Index, "Direction") = Direction
            ParamsValue(Params, "SPParams", Index, "Size") = Size
        End Sub

        ''' <summary>The employee (EREmployee) of the connection's user, or 0.</summary>
        Public Function GetEmployeeID(ByVal Connect As ISAFConnect) As Integer
            Dim rs = Connect.Parent.InitObject("SELECT ID FROM EREmployee WHERE IDSAFUser=" & Connect.UserID)
            Return If(rs.EOF, 0, CInt(rs.Field("ID")))
        End Function

        ''' <summary>The penalty on Amount for the days from FromDate to ToDate at Percent a day.</summary>
        Public Function ComputePenalty(ByVal Amount As Double, ByVal ToDate As Date, ByVal FromDate As Date, ByVal Percent As Double, Optional ByVal Mode As Integer = 0, Optional ByVal Extra As Object = Nothing) As Decimal
            Return CDec(Amount * Percent / 100 * (ToDate.Date - FromDate.Date).TotalDays)
        End Function

        Public Function ExistsTable(ByVal Connect As ISAFConnect, ByVal Name As String) As Boolean
            Return Not Connect.Parent.InitObject("SELECT name FROM sqlite_master WHERE type='table' AND name=" & DataManagement.SQLAdapter.Literal(Name)).EOF
        End Function

        ''' <summary>Runs the statement; False where it fails.</summary>
        Public Function RunQuery(ByVal Connect As ISAFConnect, ByVal SQL As String) As Boolean
            Return CBool(Connect.ExecuteSQL(SQL, SQLExecuteEnum.SQLSuppressErrors))
        End Function

        ''' <summary>Sets a field as the plug-ins' Field setters do: "Link.Field" writes into the linked object.</summary>
        Public Sub SetFld(ByVal Data As ISAFObject, ByVal Name As String, ByVal Value As Object)
            Dim dot = Name.IndexOf("."c)
            If dot > 0 AndAlso Not (IsReference(Value) AndAlso Not TypeOf Value Is String) Then
                CType(Data.Field(Name.Substring(0, dot)), ISAFObject).Field(Name.Substring(dot + 1)) = Value
            Else
                Data.Field(Name) = Value
            End If
        End Sub

        ''' <summary>
        ''' Brings a report table's rows that fit the filter to a currency mode: in mode R
        ''' (Params("CurrencyMode"), else the CurrencyMode of the header that the filter names,
        ''' "IDVPFlow=3") every column ...BASE holds the value of its ...REF twin and the twin the base
        ''' value; in any other mode each holds its own. SAF_REFROWS lists the rows in mode R; a
        ''' trigger takes a deleted row off it, so rows made anew are in base values. Rows already
        ''' in the mode asked stay as they are.
        ''' </summary>
        Public Function SwitchCurFields(ByVal Connect As ISAFConnect, ByVal Table As String, ByVal Params As ISAFParams, ByVal Filter As String) As Boolean
            Dim conn = CType(Connect, DataManagement.SAFConnect)
            Dim mode = ParamsValue(Params, "CurrencyMode")
            Dim owner = System.Text.RegularExpressions.Regex.Match(Filter, "^\s*ID(\w+)\s*=\s*(\d+)\s*$")
            If (mode Is Nothing OrElse IsDBNull(mode)) AndAlso owner.Success AndAlso conn.TableColumns(owner.Groups(1).Value).Contains("CurrencyMode", StringComparer.OrdinalIgnoreCase) Then
                mode = conn.Scalar("SELECT CurrencyMode FROM " & owner.Groups(1).Value & " WHERE ID=$p0", CInt(owner.Groups(2).Value))
            End If
            Dim toRef = (If(TypeOf mode Is String, CStr(mode), "")).Trim().StartsWith("R", StringComparison.OrdinalIgnoreCase)
            Dim cols = conn.TableColumns(Table)
            Dim pairs = cols.Where(Function(c) c.EndsWith("BASE", StringComparison.OrdinalIgnoreCase) AndAlso
                cols.Contains(c.Substring(0, c.Length - 4) & "REF", StringComparer.OrdinalIgnoreCase)).ToList()
            If pairs.Count = 0 Then Return True
            Connect.ExecuteSQL("CREATE TRIGGER IF NOT EXISTS " & Table & "_REFROWS AFTER DELETE ON " & Table &
                " BEGIN DELETE FROM SAF_REFROWS WHERE TableName=" & DataManagement.SQLAdapter.Literal(Table) & " AND ID=OLD.ID; END")
            Using cmd = conn.Command("UPDATE " & Table & " SET " & String.Join(", ", pairs.Select(Function(c)
                Dim twin = c.Substring(0, c.Length - 4) & "REF"
                Return c & "=" & twin & ", " & twin & "=" & c
            End Function)) & " WHERE (" & Filter & ") AND " & If(toRef, "NOT ", "") & "EXISTS (SELECT * FROM SAF_REFROWS M WHERE M.TableName=$p0 AND M.ID=" & Table & ".ID);" &
                If(toRef, "INSERT OR IGNORE INTO SAF_REFROWS (TableName, ID) SELECT $p0, ID FROM " & Table & " WHERE " & Filter,
                    "DELETE FROM SAF_REFROWS WHERE TableName=$p0 AND ID IN (SELECT ID FROM " & Table & " WHERE " & Filter & ")"), Table)
                cmd.ExecuteNonQuery()
            End Using
            Return True
        End Function

    End Module

End Namespace
