' Presents a table of rows as a COM object. The object wraps an inner ISAFObject, defines that
' inner object's columns and query, and passes almost every call on to it. Assigning SAFConnect is
' the step that makes the object usable: the first assignment gets the inner object from the
' connection, wires its parent and connection, and runs InitFields. Because every other member
' reads mData, SAFConnect must be set before anything else is called. Option Compare Text makes
' this file's string comparisons, such as the InStr dot search, ignore case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients reach members
''' only through ISAFObject, which is why every member here is Private.
''' </summary>
<System.Runtime.InteropServices.ProgId("VPTelebankRow_NET.VPTelebankRow"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class VPTelebankRow
	Implements ISAFObject
	'Déclaration d'un objet privé qui représentera file (objet SAFObject)
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that holds the rows; it is created on the first SAFConnect assignment and never
	''' replaced.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Kept and returned as-is; the inner object's Parent is this wrapper, not this value.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Set only by IsValid when inner validation fails, and read back through the
	''' safObjAttrErrorDescription attribute; a later successful check does not clear it.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' Builds a params object only when the caller passes none. A nonzero pID is then stored under
	''' the path ID/1, and the ByRef argument hands the new object back to the caller. If the caller
	''' supplies params, pID is ignored, and the inner call always receives 0 as its third argument.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
		End If

		Return mData.Execute(name, params, 0)
	End Function

	''' <summary>
	''' Clears and rebuilds the inner field list, then sets the base query. Each safRef field names
	''' a numeric ID column as its link property value, for example VPTELEBANK with IDVPTELEBANK, so
	''' the ID columns are declared before the links that use them.
	''' </summary>
	Private Sub InitFields()
		Dim lField As ISAFField
		Dim lFields As ISAFFields = mData.Fields
		lFields.Clear()
		'ID
		lField = lFields.newField
		With lField
			.Name = "ID"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrClustered) = True
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
			.IndexType = IndexTypeEnum.safIndexTypePrimary
		End With
		lFields.Add(lField)
		'SYS_FLAGS
		lField = lFields.newField
		With lField
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
		End With
		lFields.Add(lField)
		'IBALANCE
		lField = lFields.newField
		With lField
			' The two balances are currency fields flagged read-only, so the field setup marks
			' them as not meant for editing.
			.Name = "IBALANCE"
			.FType = SAFDataType.safCurrency
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrReadOnly) = True
		End With
		lFields.Add(lField)
		'FBALANCE
		lField = lFields.newField
		With lField
			.Name = "FBALANCE"
			.FType = SAFDataType.safCurrency
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrReadOnly) = True
		End With
		lFields.Add(lField)
		'IDVPTELEBANK
		lField = lFields.newField
		With lField
			.Name = "IDVPTELEBANK"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrNotNull) = True
			.IndexType = IndexTypeEnum.safIndexTypeInverted
		End With
		lFields.Add(lField)
		'IDSAFBTRANSACTION
		lField = lFields.newField
		With lField
			.Name = "IDSAFBTRANSACTION"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrNotNull) = True
			.IndexType = IndexTypeEnum.safIndexTypeInverted
		End With
		lFields.Add(lField)
		'IDGRBANKACCOUNT
		lField = lFields.newField
		With lField
			.Name = "IDGRBANKACCOUNT"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrNotNull) = True
			.IndexType = IndexTypeEnum.safIndexTypeInverted
		End With
		lFields.Add(lField)
		'IDGRCURRENCY
		lField = lFields.newField
		' IDGRCURRENCY is NotNull but has no index, so it is the one ID column with no
		' I_VPTelebankRow_ entry among the add-new params.
		With lField
			.Name = "IDGRCURRENCY"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrNotNull) = True
		End With
		lFields.Add(lField)
		'IDGRCOMPANY
		lField = lFields.newField
		With lField
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrNotNull) = True
			.IndexType = IndexTypeEnum.safIndexTypeInverted
		End With
		lFields.Add(lField)
		'IDGDOCUMENT
		lField = lFields.newField
		With lField
			.Name = "IDGDOCUMENT"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrHidden) = True
			.Attributes(ISAFFieldAttributeEnum.safFieldAttrNotNull) = True
			.IndexType = IndexTypeEnum.safIndexTypeInverted
		End With
		lFields.Add(lField)
		'VPTELEBANK
		lField = lFields.newField
		With lField
			.Name = "VPTELEBANK"
			.FType = SAFDataType.safRef
			.LinkObject = "VPTELEBANK"
			.LinkAttributes = LinkAttributeEnum.safLinkAutoQuery
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDVPTELEBANK"
			End With
		End With
		lFields.Add(lField)
		'SAFBTRANSACTION
		lField = lFields.newField
		With lField
			.Name = "SAFBTRANSACTION"
			.FType = SAFDataType.safRef
			.LinkObject = "SAFBTRANSACTION"
			.LinkAttributes = LinkAttributeEnum.safLinkAutoQuery
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFBTRANSACTION"
			End With
		End With
		lFields.Add(lField)
		'GRBANKACCOUNT
		lField = lFields.newField
		With lField
			.Name = "GRBANKACCOUNT"
			.FType = SAFDataType.safRef
			.LinkObject = "GRBANKACCOUNT"
			.LinkAttributes = LinkAttributeEnum.safLinkAutoQuery
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRBANKACCOUNT"
			End With
		End With
		lFields.Add(lField)
		'GRCURRENCY
		lField = lFields.newField
		With lField
			.Name = "GRCURRENCY"
			.FType = SAFDataType.safRef
			.LinkObject = "GRCURRENCY"
			.LinkAttributes = LinkAttributeEnum.safLinkAutoQuery
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCURRENCY"
			End With
		End With
		lFields.Add(lField)
		'GRCOMPANY
		lField = lFields.newField
		With lField
			.Name = "GRCOMPANY"
			.FType = SAFDataType.safRef
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = LinkAttributeEnum.safLinkAutoQuery
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			End With
		End With
		lFields.Add(lField)
		'GDOCUMENT
		lField = lFields.newField
		With lField
			.Name = "GDOCUMENT"
			.FType = SAFDataType.safRef
			.LinkObject = "GDOCUMENT"
			.LinkAttributes = LinkAttributeEnum.safLinkAutoQuery
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGDOCUMENT"
			End With
		End With
		lFields.Add(lField)
		' The query is assigned only after every field exists, and it selects all columns of the
		' table.
		mData.Query = "SELECT * FROM VPTELEBANKROW"
	End Sub

	''' <summary>
	''' Fixed type name that identifies this wrapper, independent of the inner object.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "VPTelebankRow"
		End Get
	End Property

	Private Function Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function

	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew
	End Function

	Private Function Update() As Boolean Implements ISAFObject.Update
		Update = mData.Update
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function

	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec
	End Function

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	''' <summary>
	''' Forwards the three flags unchanged, so the defaults here (member query on, not deep, not
	''' local) apply when COM callers omit them.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function

	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	''' <summary>
	''' The getter passes the name straight through, dotted or not. The setter sends objects other
	''' than strings through reference assignment and all other values through let_Field.
	''' </summary>
	Private Property _Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				' A dotted name writes through a linked object and splits only at the first dot.
				' For "GRCURRENCY.NAME", dotPos is 11, the field read is "GRCURRENCY", and
				' "NAME" is set on the object it returns.
				If InStr(1, pIndex, ".") > 0 Then
					' Immediate changes are switched on for the inner object before any dotted
					' write and are never switched back off here.
					mData.let_Attributes(ISAFObjectAttributeEnum.safObjAttrImmediateChanges, True)
					Dim dotPos As Integer = InStr(1, pIndex, ".")
					' Mid takes everything after the first dot. "A.B.C" therefore sets field "B.C"
					' on the object read from field A, and that object handles any further dots
					' itself.
					CType(mData.Field(Left(pIndex, dotPos - 1)), ISAFObject).Field(Mid(pIndex, dotPos + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property

	Private Property Order() As String Implements ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property Filter() As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property Query() As String Implements ISAFObject.Query
		Get
			Return mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property

	Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
		Get
			Return mData.EOF
		End Get
	End Property

	''' <summary>
	''' If inner validation fails, its error text is copied so that Attributes can report it. Once
	''' that check passes, the result is True whether or not the cursor is at EOF.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim mRes As Boolean = mData.IsValid
			If Not mRes Then
				mErrorDescription = CType(mData.Attributes(ISAFObjectAttributeEnum.safObjAttrErrorDescription), String)
				Return False
			End If

			If mData.EOF Then Return True

			IsValid = mRes
		End Get
	End Property

	Private Property Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	''' <summary>
	''' Five attributes are answered here and never reach the inner object; every other index is
	''' forwarded.
	''' </summary>
	Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim lParams As ISAFParams
			Select Case index
				Case ISAFObjectAttributeEnum.safObjAttrParamsForAddNew
					' A new params object is built on every read, so callers can change the result
					' without affecting later reads.
					lParams = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(lParams, New String() {"Clustered"}) = "ID"
					SAFServFunctions.ParamsValue(lParams, New String() {"Primary"}) = "ID"
					SAFServFunctions.ParamsValue(lParams, New String() {"I_VPTelebankRow_IDVPTELEBANK", "Field_1"}) = "IDVPTELEBANK"
					SAFServFunctions.ParamsValue(lParams, New String() {"I_VPTelebankRow_IDSAFBTRANSACTION", "Field_1"}) = "IDSAFBTRANSACTION"
					SAFServFunctions.ParamsValue(lParams, New String() {"I_VPTelebankRow_IDGRBANKACCOUNT", "Field_1"}) = "IDGRBANKACCOUNT"
					SAFServFunctions.ParamsValue(lParams, New String() {"I_VPTelebankRow_IDGRCOMPANY", "Field_1"}) = "IDGRCOMPANY"
					SAFServFunctions.ParamsValue(lParams, New String() {"I_VPTelebankRow_IDGDOCUMENT", "Field_1"}) = "IDGDOCUMENT"
					Return lParams
				Case ISAFObjectAttributeEnum.safObjAttrErrorDescription
					Return mErrorDescription
				Case ISAFObjectAttributeEnum.safObjAttrCalculatedContext
					Return False
				Case ISAFObjectAttributeEnum.safObjAttrFieldsAccessible
					Return False
				Case ISAFObjectAttributeEnum.safObjAttrInsertWithNoFields
					' This constant is returned without consulting the inner object.
					Return 3164
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Uses the same split as the field setter: objects other than strings are assigned by
			' reference, and everything else goes through let_Attributes.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	Private Property Tag() As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	''' <summary>
	''' Only the first assignment creates and initializes mData. Later assignments change just the
	''' value this getter returns, and the inner object keeps the connection it was first given.
	''' </summary>
	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)

			mSAFConnect = Value
			If mData Is Nothing Then
				' The inner object's Parent is set to this wrapper before InitFields runs, so the
				' inner object already knows its wrapper when its fields are rebuilt.
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				Call InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Plain storage; unlike most members, it is not forwarded to the inner object.
	''' </summary>
	Private Property Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property
End Class
