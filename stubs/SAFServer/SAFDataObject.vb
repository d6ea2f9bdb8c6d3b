' Stand-in for the server's generic data object (what ISAFConnect.GetISAFObjectImpl gives): the
' fields a plug-in describes, its query with filter and order, the rows in memory with
' navigation, and AddNew/Update/Delete written to the object's table in the SQLite database.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.DataManagement

    Public Class SAFDataObject
        Implements ISAFObject

        Private ReadOnly mType As String
        Private mConnect As SAFConnect
        Private mParent As ISAFObject
        Private ReadOnly mFields As New SAFFields
        Private mQuery As String = "", mFilter As String = "", mOrder As String = ""
        Private mColumns As New List(Of String)
        Private mRows As New List(Of Object())
        Private mDateColumns As New List(Of String)
        Private mPos As Integer = 0
        Private mEdit As Dictionary(Of String, Object)
        Private mIsNew As Boolean
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Sub New(ByVal TypeName As String)
            mType = TypeName
        End Sub

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(mParent Is Nothing, mType, mParent.SAFType)
            End Get
        End Property

        Private Property ErrorText As String
            Get
                Return CStr(If(Attributes(ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION), ""))
            End Get
            Set(ByVal value As String)
                mAttributes(ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION) = value
            End Set
        End Property

        ''' <summary>Valid while no error is pending from the last change.</summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return ErrorText = ""
            End Get
        End Property

        ''' <summary>The view SQL of a document class (its Query attribute), else "".</summary>
        Private ReadOnly Property DocumentQuery As String
            Get
                Return CStr(If(Attributes(ISAFObjectAttributeEnum.Query), ""))
            End Get
        End Property

        Private Shared Function FromName(ByVal SQL As String) As String
            Dim m = Text.RegularExpressions.Regex.Match(SQL, "\bFROM\s+([\w\.]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, "")
        End Function

        ''' <summary>
        ''' The table that Update writes: the Table attribute; for a kind of another document class
        ''' (its Query attribute reading that class), that class's table; else the first name
        ''' after FROM in the query.
        ''' </summary>
        Public ReadOnly Property Table As String
            Get
                Dim t = CStr(If(Attributes(ISAFObjectAttributeEnum.Table), ""))
                If t <> "" Then Return t
                If DocumentQuery <> "" Then
                    t = CStr(If(mConnect.Parent.NewObject(FromName(DocumentQuery)).Attributes(ISAFObjectAttributeEnum.Table), ""))
                    If t <> "" Then Return t
                End If
                Return If(FromName(mQuery) <> "", FromName(mQuery), mType)
            End Get
        End Property

        ''' <summary>
        ''' Where a record is stored: (table, key column, columns). A document keeps its header in
        ''' GDocument (key ID) and its own columns in its table, keyed by IDREF = ID.
        ''' </summary>
        Private Function StorageParts() As List(Of (Table As String, Key As String, Columns As List(Of String)))
            Dim own = mConnect.TableColumns(Table)
            If DocumentQuery = "" Then Return New List(Of (String, String, List(Of String))) From {(Table, "ID", own)}
            Return New List(Of (String, String, List(Of String))) From {("GDocument", "ID", mConnect.TableColumns("GDocument")), (Table, "IDREF", own)}
        End Function

        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case name
                Case "UpdateTableStruc" : Return UpdateTableStruc()
            End Select
            Dim result As Object = Nothing
            If ModuleCommands.TryExecute(Me, name, params, result) Then Return result
            Err.Raise(vbObjectError + 2, "SAFServer", "Unknown command " & name & " of " & SAFType)
            Return Nothing
        End Function

        ''' <summary>
        ''' Makes the table from the stored fields, or adds the columns it lacks; a document class
        ''' leaves GDocument's columns to GDocument, and gets its view (its Query attribute).
        ''' </summary>
        Private Function UpdateTableStruc() As Boolean
            Dim have = mConnect.TableColumns(Table)
            Dim header = If(DocumentQuery = "", New List(Of String), mConnect.TableColumns("GDocument"))
            Dim cols = mFields.OfType(Of SAFField).Where(Function(f) f.Stored AndAlso Not have.Contains(f.Name, StringComparer.OrdinalIgnoreCase) AndAlso
                                                                  Not header.Contains(f.Name, StringComparer.OrdinalIgnoreCase)).ToList()
            If have.Count = 0 Then
                If cols.Count > 0 Then mConnect.ExecuteSQL("CREATE TABLE " & Table & " (" & String.Join(", ", cols.Select(Function(f) f.Name & " " & ColumnDefinition(f) & If(String.Equals(f.Name, "ID", StringComparison.OrdinalIgnoreCase), " PRIMARY KEY", ""))) & ")")
            Else
                For Each f In cols
                    mConnect.ExecuteSQL("ALTER TABLE " & Table & " ADD COLUMN " & f.Name & " " & ColumnDefinition(f))
                Next
            End If
            If DocumentQuery <> "" Then
                mConnect.ExecuteSQL("DROP VIEW IF EXISTS " & FromName(mQuery))
                mConnect.ExecuteSQL("CREATE VIEW " & FromName(mQuery) & " AS " & DocumentQuery)
            End If
            Return True
        End Function

        ''' <summary>A column's type; text compares without case, as in the server's database.</summary>
        Private Shared Function ColumnDefinition(ByVal f As SAFField) As String
            Return f.SQLType & If(f.SQLType = "TEXT", " COLLATE NOCASE", "")
        End Function

        Public Function Init() As Boolean Implements ISAFObject.Init
            Return Requery()
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Dim q = If(mQuery <> "", mQuery, "SELECT * FROM " & Table)
            If mFilter <> "" OrElse mOrder <> "" Then
                q = "SELECT * FROM (" & q & ") Q" & If(mFilter <> "", " WHERE " & mFilter, "") & If(mOrder <> "", " ORDER BY " & mOrder, "")
            End If
            mRows = mConnect.ReadRows(q, mColumns, mDateColumns, {})
            mPos = 0
            mEdit = Nothing
            mIsNew = False
            Return True
        End Function

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each f As SAFField In mFields
                If f.Stored Then mEdit(f.Name) = f.NewValue
            Next
            mIsNew = True
            ErrorText = ""
            Return True
        End Function

        Public Function Update() As Boolean Implements ISAFObject.Update
            If mEdit Is Nothing Then Return True
            ' Another module's document (BDBookingO, SDInvoice: L_(type) beside GDocument) is checked
            ' and numbered by GDocument's DocUpdate before its save, as the document classes do.
            If mParent Is Nothing AndAlso String.Equals(CStr(If(Attributes(ISAFObjectAttributeEnum.Table), "")), "L_" & mType, StringComparison.OrdinalIgnoreCase) Then
                Dim p As ISAFParams = New SAFParams.SAFParams()
                p.Child("DocObj", True).Value = Me
                If Not GDocumentCommands.DocUpdate(mConnect, p) Then Return False
            End If
            Try
                Dim parts = StorageParts()
                If mIsNew AndAlso (IsDBNull(If(mEdit.GetValueOrDefault("ID"), DBNull.Value)) OrElse CLng(mEdit("ID")) = 0) Then mEdit("ID") = mConnect.NewID(parts(0).Table)
                Dim id = If(mIsNew, mEdit("ID"), CurrentValue("ID"))
                For Each part In parts
                    Dim values = mEdit.Where(Function(kv) part.Columns.Contains(kv.Key, StringComparer.OrdinalIgnoreCase) AndAlso
                                                 Not String.Equals(kv.Key, part.Key, StringComparison.OrdinalIgnoreCase)).ToList()
                    Dim args = values.Select(Function(kv) StoreValue(kv.Key, kv.Value)).Append(id).ToArray()
                    If mIsNew Then
                        Using c = mConnect.Command("INSERT INTO " & part.Table & " (" & String.Join("", values.Select(Function(kv) kv.Key & ", ")) & part.Key & ") VALUES (" &
                                                   String.Join("", values.Select(Function(kv, i) "$p" & i & ", ")) & "$p" & values.Count & ")", args)
                            c.ExecuteNonQuery()
                        End Using
                    ElseIf values.Count > 0 Then
                        Using c = mConnect.Command("UPDATE " & part.Table & " SET " & String.Join(", ", values.Select(Function(kv, i) kv.Key & "=$p" & i)) & " WHERE " & part.Key & "=$p" & values.Count, args)
                            c.ExecuteNonQuery()
                        End Using
                    End If
                Next
                mEdit = Nothing
                mIsNew = False
                ReadBack(id)
            Catch ex As Microsoft.Data.Sqlite.SqliteException
                ErrorText = ex.Message
                Return False
            End Try
            ErrorText = ""
            Return True
        End Function

        ''' <summary>Reads the stored record back, so that the object stands on what was stored.</summary>
        Private Sub ReadBack(ByVal ID As Object)
            Dim cs As List(Of String) = Nothing
            Dim fresh = mConnect.Rows("SELECT * FROM " & If(FromName(mQuery) <> "", FromName(mQuery), Table) & " WHERE ID=$p0", cs, ID)
            If fresh.Count = 0 Then Return
            Dim row = fresh(0)
            If mColumns.Count = 0 Then
                mColumns = cs
            Else
                row = mColumns.Select(Function(c) If(cs.Contains(c, StringComparer.OrdinalIgnoreCase), fresh(0)(cs.FindIndex(Function(x) String.Equals(x, c, StringComparison.OrdinalIgnoreCase))), CType(DBNull.Value, Object))).ToArray()
            End If
            If mPos >= 0 AndAlso mPos < mRows.Count AndAlso Equals(RowValue(mRows(mPos), "ID"), ID) Then
                mRows(mPos) = row
            Else
                mRows.Add(row)
                mPos = mRows.Count - 1
            End If
        End Sub

        Private Function StoreValue(ByVal Name As String, ByVal Value As Object) As Object
            Dim f = mFields.Find(Name)
            If f IsNot Nothing AndAlso f.NullsZero AndAlso Not IsDBNull(If(Value, DBNull.Value)) AndAlso IsNumeric(Value) AndAlso CDbl(Value) = 0 Then Return DBNull.Value
            Return Value
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            mEdit = Nothing
            mIsNew = False
            Return True
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            If EOF Then Return False
            Dim id = CurrentValue("ID")
            ' The records of the links that delete with this one (CascadeDelete) go first, each
            ' through its own object; a link to a type with no table here has nothing to delete.
            For Each f In mFields.OfType(Of SAFField).Where(Function(x) x.IsLink AndAlso (x.LinkAttributes And LinkAttributeEnum.CascadeDelete) <> 0 AndAlso mConnect.TableColumns(x.LinkObject).Count > 0).ToList()
                Dim linked = LinkedObject(f)
                Do While Not linked.EOF AndAlso linked.Delete() : Loop
            Next
            For Each part In Enumerable.Reverse(StorageParts())
                Using c = mConnect.Command("DELETE FROM " & part.Table & " WHERE " & part.Key & "=$p0", id)
                    c.ExecuteNonQuery()
                End Using
            Next
            mRows.RemoveAt(mPos)
            mEdit = Nothing
            Return True
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            mPos = If(start Is Nothing, mPos, CInt(start)) + off
            Return Not (BOF OrElse EOF)
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            mPos = 0 : Return Not EOF
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            mPos = mRows.Count - 1 : Return Not EOF
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            mPos -= 1 : Return Not BOF
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            mPos += 1 : Return Not EOF
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        ''' <summary>Moves to the next (or previous) row from the current one that fits a "Field=Value" condition.</summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            Dim parts = vFind.Split("="c, 2)
            Dim wanted = parts(1).Trim().Trim("'"c)
            Dim i = Math.Max(mPos, 0)
            While i >= 0 AndAlso i < mRows.Count
                If String.Equals(CStr(If(RowValue(mRows(i), parts(0).Trim()), "")), wanted, StringComparison.OrdinalIgnoreCase) Then mPos = i : Return True
                i += If(direction = 0, 1, -1)
            End While
            Return False
        End Function

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields.Clear()
            For Each f As ISAFField In newFields
                mFields.Add(f)
            Next
            Return UpdateTableStruc()
        End Function

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        ''' <summary>The rows from the current one on, as an array of columns by rows.</summary>
        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim first = If(start Is Nothing, mPos, CInt(start))
            Dim n = If(rows < 0, mRows.Count - first, Math.Min(rows, mRows.Count - first))
            Dim result(mColumns.Count - 1, Math.Max(n, 1) - 1) As Object
            For r = 0 To n - 1
                For c = 0 To mColumns.Count - 1
                    result(c, r) = FromDb(mColumns(c), mRows(first + r)(c))
                Next
            Next
            mPos = first + n
            Return result
        End Function

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Private Function RowValue(ByVal Row As Object(), ByVal Name As String) As Object
            Dim i = mColumns.FindIndex(Function(c) String.Equals(c, Name, StringComparison.OrdinalIgnoreCase))
            Return If(i < 0, Nothing, Row(i))
        End Function

        Private Function CurrentValue(ByVal Name As String) As Object
            Return If(EOF OrElse BOF, Nothing, RowValue(mRows(mPos), Name))
        End Function

        ''' <summary>
        ''' A stored value as the field's type: dates as Date, whole numbers as Integer where they
        ''' fit, no value as Nothing; a date field or column with no value as the OLE zero date.
        ''' </summary>
        Private Function FromDb(ByVal Name As String, ByVal Value As Object) As Object
            Dim f = mFields.Find(Name)
            If Value Is Nothing OrElse IsDBNull(Value) Then
                Return If(If(f?.IsDate, False) OrElse mDateColumns.Contains(Name, StringComparer.OrdinalIgnoreCase), CObj(Date.FromOADate(0)), Nothing)
            End If
            If TypeOf Value Is Long Then
                If f IsNot Nothing AndAlso f.IsBoolean Then Return CLng(Value) <> 0
                If CLng(Value) >= Integer.MinValue AndAlso CLng(Value) <= Integer.MaxValue Then Return CInt(Value)
            ElseIf TypeOf Value Is String AndAlso (If(f?.IsDate, False) OrElse SQLAdapter.LooksLikeDate(CStr(Value))) Then
                Dim d As Date
                If Date.TryParse(CStr(Value), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            ElseIf TypeOf Value Is Double AndAlso f IsNot Nothing AndAlso f.IsWhole Then
                Return CInt(Value)
            End If
            Return Value
        End Function

        Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim v As Object = Nothing
                If mEdit IsNot Nothing AndAlso mEdit.TryGetValue(pIndex, v) Then Return v
                Dim f = mFields.Find(pIndex)
                If f IsNot Nothing AndAlso f.IsLink Then Return LinkedObject(f)
                If mIsNew Then Return If(f Is Nothing, Nothing, f.NewValue)
                ' "Link.Field" (VDBank's "GRDocSeries.Formula") reads a field of the linked record,
                ' Nothing when there is none.
                Dim dot = pIndex.IndexOf("."c)
                If f Is Nothing AndAlso dot > 0 AndAlso If(mFields.Find(pIndex.Substring(0, dot))?.IsLink, False) Then
                    Dim linked = LinkedObject(mFields.Find(pIndex.Substring(0, dot)))
                    Return If(linked.EOF, Nothing, linked.Field(pIndex.Substring(dot + 1)))
                End If
                If Not mColumns.Contains(pIndex, StringComparer.OrdinalIgnoreCase) Then
                    If f IsNot Nothing Then Return Nothing
                    Err.Raise(vbObjectError + 3, "SAFServer", "Field " & pIndex & " not found in " & SAFType)
                End If
                If EOF OrElse BOF Then Err.Raise(vbObjectError + 4, "SAFServer", "No current record in " & SAFType)
                Return FromDb(pIndex, RowValue(mRows(mPos), pIndex))
            End Get
            Set(ByVal value As Object)
                If mEdit Is Nothing Then
                    If EOF OrElse BOF Then Err.Raise(vbObjectError + 4, "SAFServer", "No current record in " & SAFType)
                    mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                End If
                mEdit(pIndex) = If(value, DBNull.Value)
            End Set
        End Property

        ''' <summary>A link field: the linked type's rows that fit the link query, "<?>" taking the key field's value.</summary>
        Private Function LinkedObject(ByVal f As SAFField) As ISAFObject
            Dim key = Field(CStr(f.LinkProperty.Value))
            Dim filter = f.LinkQuery.Replace("<?>", If(key Is Nothing OrElse IsDBNull(key), "NULL", SQLAdapter.Literal(key)))
            Return mConnect.Parent.InitObject(f.LinkObject, "", filter, "", 0)
        End Function

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(ByVal value As String)
                mOrder = value
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(ByVal value As String)
                mFilter = value
            End Set
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(ByVal value As String)
                mQuery = value
            End Set
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return Not mIsNew AndAlso (mPos < 0 OrElse mRows.Count = 0)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return Not mIsNew AndAlso mPos >= mRows.Count
            End Get
        End Property

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(ByVal value As Object)
                mPos = CInt(value)
            End Set
        End Property

        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Select Case index
                    Case ISAFObjectAttributeEnum.IsNewRecord : Return mIsNew
                End Select
                Dim v As Object = Nothing
                Return If(mAttributes.TryGetValue(index, v), v, Nothing)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
            Set(ByVal value As ISAFConnect)
                mConnect = CType(value, SAFConnect)
            End Set
        End Property

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
            Set(ByVal value As ISAFObject)
                mParent = value
            End Set
        End Property
    End Class

    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mList As New List(Of ISAFField)

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField
        End Function

        Public Sub Add(ByVal Field As ISAFField) Implements ISAFFields.Add
            mList.Add(Field)
        End Sub

        Public Sub Clear() Implements ISAFFields.Clear
            mList.Clear()
        End Sub

        Public ReadOnly Property Count As Integer Implements ISAFFields.Count
            Get
                Return mList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As ISAFField Implements ISAFFields.Item
            Get
                Return If(TypeOf Index Is String, Find(CStr(Index)), mList(CInt(Index)))
            End Get
        End Property

        Public Function Find(ByVal Name As String) As SAFField
            Return mList.OfType(Of SAFField).FirstOrDefault(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public ReadOnly Property LinkProperty As ISAFProperty = New SAFProperty Implements ISAFField.LinkProperty

        Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Dim v As Object = Nothing
                Return If(mAttributes.TryGetValue(index, v), v, False)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property IsLink As Boolean
            Get
                Return FType = SAFDataType.SAFLink
            End Get
        End Property

        Public ReadOnly Property IsDate As Boolean
            Get
                Return FType = SAFDataType.SAFDateTime
            End Get
        End Property

        Public ReadOnly Property IsBoolean As Boolean
            Get
                Return FType = SAFDataType.SAFBoolean
            End Get
        End Property

        Public ReadOnly Property IsWhole As Boolean
            Get
                Return SQLType = "INTEGER"
            End Get
        End Property

        Public ReadOnly Property NullsZero As Boolean
            Get
                Return CBool(Attributes(ISAFFieldAttributeEnum.SAF_FA_NULLED_ZERO))
            End Get
        End Property

        ''' <summary>A column of the table: not a link, object or non-stored field.</summary>
        Public ReadOnly Property Stored As Boolean
            Get
                Return SQLType <> ""
            End Get
        End Property

        Public ReadOnly Property SQLType As String
            Get
                Return SQLAdapter.ColumnType(Me)
            End Get
        End Property

        ''' <summary>A new record's value: the default, else "" for text, 0 for numbers, Nothing for others.</summary>
        Public ReadOnly Property NewValue As Object
            Get
                If DefaultValue IsNot Nothing Then Return DefaultValue
                Select Case SQLType
                    Case "TEXT" : Return ""
                    Case "INTEGER" : Return If(IsBoolean, CObj(False), 0)
                    Case "REAL" : Return 0.0
                End Select
                Return Nothing
            End Get
        End Property
    End Class

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

End Namespace
