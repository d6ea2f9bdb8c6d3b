' Defines a COM-visible record-set object for the VPIKMDINF table that delegates almost all work
' to an inner ISAFObject obtained from the connection. Setting SAFConnect creates that inner
' object and builds its field list and base query, so it must be set before any other member is
' used, because all of them dereference mData. Field writes are routed by value kind and by dotted
' names, and dotted names can reach into linked objects. Validation errors are cached in
' mErrorDescription and handed back through the objValErrDesc attribute.
Option Strict Off
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The class exposes only ISAFObject to COM, and every member is a private interface
''' implementation.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("VPIKMDInf_NET.VPIKMDInf"), ComDefaultInterface(GetType(ISAFObject))> Public Class VPIKMDInf
	Implements ISAFObject
	
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' The inner object that stores records. It is Nothing until SAFConnect is first assigned.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Filled by IsValid when validation fails, and read back by Attributes(objValErrDesc).
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' When no params are passed, a fresh ISAFParams is made from the connection's parent. pID is
	''' stored under "ID" only for that fresh set, and caller-supplied params are forwarded
	''' unchanged.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If (params Is Nothing) Then
			params = mSAFConnect.Parent.newISAFParams()
			' With Option Strict Off, a nonzero pID converts to True, so pID = 0 adds no ID entry.
			If (pID) Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If		
		Dim s As String
		s = name
		Return mData.Execute(name, params)
	End Function
	
	
	''' <summary>
	''' Rebuilds the inner object's schema. Each field is created with newField, configured, then
	''' added, and the order of Add calls sets the field order.
	''' </summary>
	Private Sub InitFields()
		Dim fld As ISAFField
		Dim flds As ISAFFields
		
		
		
		flds = mData.Fields
		' Clearing first means a repeated call leaves no duplicate or stale fields.
		flds.Clear()
		
		' ID is the hidden read-only clustered key, and every LinkQuery below matches against it.
		fld = flds.newField()
		With fld
			.Name = "ID"
			.FType = SAFDataType.edtLong
			.Attributes(ISAFFieldAttributeEnum.faHidden) = True
			.Attributes(ISAFFieldAttributeEnum.faReadOnly) = True
			.IndexType = IndexTypeEnum.indClustered
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.edtBinary
			.Attributes(ISAFFieldAttributeEnum.faReadOnly) = True
		End With
		flds.Add(fld)		
		
		fld = flds.newField()
		With fld
			.Name = "TYPE"
			.FType = SAFDataType.edtString
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "TOTALAMOUNT"
			.FType = SAFDataType.edtCurrency
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "TAXRATE"
			.FType = SAFDataType.edtString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.faNullable) = True
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "TAXCOMMENT"
			.FType = SAFDataType.edtString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.faNullable) = True
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "SOURCEDOCNO"
			.FType = SAFDataType.edtString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.faNullable) = True
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			' REGNO gets the indCustom1 index, which Attributes(objReqIndexFields) reports as
			' I_VPIKMDInf_REGNO.
			.Name = "REGNO"
			.FType = SAFDataType.edtString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.faNullable) = True
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
			.IndexType = IndexTypeEnum.indCustom1
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "DOCDATE"
			.FType = SAFDataType.edtDate
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "AMOUNTB"
			.FType = SAFDataType.edtCurrency
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		fld = flds.newField()
		With fld
			.Name = "AMOUNTA"
			.FType = SAFDataType.edtCurrency
			.Attributes(ISAFFieldAttributeEnum.faRequired) = True
		End With
		flds.Add(fld)
		
		
		
		' IDVPInvoicesMadeOut
		
		fld = flds.newField()
		With fld
			' This foreign key is also indexed with indCustom1, and objReqIndexFields reports it
			' as I_VPIKMDInf_IDVPINVOICESMADEOUT.
			.Name = "IDVPINVOICESMADEOUT"
			.FType = SAFDataType.edtLong
			.Attributes(ISAFFieldAttributeEnum.faReadOnly) = True
			.Attributes(ISAFFieldAttributeEnum.faForeignKey) = True
			.IndexType = IndexTypeEnum.indCustom1
		End With
		flds.Add(fld)
		
		
		
		' IDGDOCUMENT
		
		fld = flds.newField()
		With fld
			.Name = "IDGDOCUMENT"
			.FType = SAFDataType.edtLong
			.Attributes(ISAFFieldAttributeEnum.faReadOnly) = True
			.Attributes(ISAFFieldAttributeEnum.faForeignKey) = True
		End With
		flds.Add(fld)
		
		
		
		' IDGRCOMPANY
		
		fld = flds.newField()
		With fld
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.edtLong
			.Attributes(ISAFFieldAttributeEnum.faReadOnly) = True
			.Attributes(ISAFFieldAttributeEnum.faForeignKey) = True
		End With
		flds.Add(fld)
		
		
		
		' IDPDINVOICEROW
		
		fld = flds.newField()
		With fld
			.Name = "IDPDINVOICEROW"
			.FType = SAFDataType.edtLong
			.Attributes(ISAFFieldAttributeEnum.faReadOnly) = True
			.Attributes(ISAFFieldAttributeEnum.faForeignKey) = True
		End With
		flds.Add(fld)
		
		
		
		' VPINVOICESMADEOUT
		
		fld = flds.newField()
		' An object field loads the linked VPINVOICESMADEOUT record one-to-one. The <?> in
		' "ID=<?>" is paired with LinkProperty, whose Value names the local key column
		' IDVPINVOICESMADEOUT. The three object fields below follow the same pattern with their
		' own ID columns.
		With fld
			.Name = "VPINVOICESMADEOUT"
			.FType = SAFDataType.edtObject
			.LinkObject = "VPINVOICESMADEOUT"
			.LinkAttributes = LinkAttributeEnum.lkaOneToOne
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDVPINVOICESMADEOUT"
			End With
		End With
		flds.Add(fld)
		
		
		
		' GDOCUMENT
		
		fld = flds.newField()
		With fld
			.Name = "GDOCUMENT"
			.FType = SAFDataType.edtObject
			.LinkObject = "GDOCUMENT"
			.LinkAttributes = LinkAttributeEnum.lkaOneToOne
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGDOCUMENT"
			End With
		End With
		flds.Add(fld)
		
		
		
		' GRCOMPANY
		
		fld = flds.newField()
		With fld
			.Name = "GRCOMPANY"
			.FType = SAFDataType.edtObject
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = LinkAttributeEnum.lkaOneToOne
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			End With
		End With
		flds.Add(fld)
		
		
		
		' PDINVOICEROW
		
		fld = flds.newField()
		With fld
			.Name = "PDINVOICEROW"
			.FType = SAFDataType.edtObject
			.LinkObject = "PDINVOICEROW"
			.LinkAttributes = LinkAttributeEnum.lkaOneToOne
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDPDINVOICEROW"
			End With
		End With
		flds.Add(fld)
		
		
		' The base query is set only after the fields exist, and a later Query assignment through
		' the interface replaces it.
		mData.Query = "SELECT * FROM VPIKMDINF"
	End Sub
	
	''' <summary>
	''' Returns a fixed type name, independent of the connection.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "VPIKMDInf"
		End Get
	End Property
	''' <summary>
	''' This and the navigation and edit members that follow return mData's result directly, with no
	''' extra logic.
	''' </summary>
	Private Function Init() As Boolean Implements ISAFObject.Init
		Init = mData.Init
	End Function
	
	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew
	End Function
	
	Private Function Update() As Boolean Implements ISAFObject.Update
		Update = mData.Update
	End Function
	
	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate
	End Function
	
	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Delete = mData.Delete
	End Function
	
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Move = mData.Move(off, start)
	End Function
	
	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		FirstRec = mData.FirstRec
	End Function
	
	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		LastRec = mData.LastRec
	End Function
	
	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		PrevRec = mData.PrevRec
	End Function
	
	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		NextRec = mData.NextRec
	End Function
	
	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Count = mData.Count
		End Get
	End Property
	
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.fndDown) As Boolean Implements ISAFObject.Find
		Find = mData.Find(vFind, direction)
	End Function
	
	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty
		End Get
	End Property
	
	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Reads go straight to mData. Writes pick one of three paths: object values are assigned as
	''' references, dotted names are written into a linked object, and plain names use let_Field.
	''' </summary>
	Private Property IObject_Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			IObject_Item = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Strings are reference types in .NET but are sent down the value path, so only
			' non-string objects take the reference-assignment branch.
			If (IsReference(Value) = True) AndAlso (TypeOf Value Is String = False) Then
				mData.Field(pIndex) = Value
			Else
				' A dotted name such as "GRCOMPANY.NAME" has its dot at position 10. Left(…, 9)
				' gives the object field "GRCOMPANY", and Mid(…, 11) gives the inner field "NAME".
				If (InStr(1, pIndex, ".") > 0) Then
					' objSubstObject is switched on before the linked object is fetched and
					' written.
					mData.let_Attributes(ISAFObjectAttributeEnum.objSubstObject, True)
					Dim dotIndex As Integer
					dotIndex = InStr(1, pIndex, ".")
					Dim linkedObj As ISAFObject
					' The part before the dot must name an edtObject field, because the result is
					' used as an ISAFObject.
					linkedObj = mData.Field(Left(pIndex, dotIndex - 1))
					linkedObj.Field(Mid(pIndex, dotIndex + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property
	
	Private Property IObject_Order() As String Implements ISAFObject.Order
		Get
			IObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property IObject_Filter() As String Implements ISAFObject.Filter
		Get
			IObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property IObject_Query() As String Implements ISAFObject.Query
		Get
			IObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property IObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			IObject_BOF = mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property IObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			IObject_EOF = mData.EOF
		End Get
	End Property
	
	''' <summary>
	''' mData decides validity. On failure its error text is copied into mErrorDescription so a
	''' caller can read it later through Attributes(objValErrDesc).
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			IsValid = mData.IsValid
			If IsValid = False Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.objValErrDesc)
				Return False
			Else
				' When positioned at EOF there is no current record, and True is returned.
				If mData.EOF Then
					Return True
				End If
				Return IsValid
			End If
		End Get
	End Property
	
	Private Property IObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			IObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	''' <summary>
	''' A few attributes are answered locally, and the rest come from mData.
	''' </summary>
	Private Property IObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index 
				Case ISAFObjectAttributeEnum.objReqIndexFields ' Запрос критериев для неограниченного индекса
					' The index description is built fresh on every read. Clustered and Primary
					' are both ID, and each named index lists its column under "Field_1", matching
					' the IndexType settings in InitFields.
					Dim params As ISAFParams
					params = mSAFConnect.Parent.newISAFParams
					ParamsValue(params, "Clustered") = "ID"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_VPIKMDInf_REGNO", "Field_1") = "REGNO"
					ParamsValue(params, "I_VPIKMDInf_IDVPINVOICESMADEOUT", "Field_1") = "IDVPINVOICESMADEOUT"
					IObject_Attributes = params

				Case ISAFObjectAttributeEnum.objValErrDesc
					' Holds "" until IsValid has failed at least once, and it keeps the last
					' failure text afterwards.
					IObject_Attributes = mErrorDescription
				' The object always reports itself as writable and insertable, whatever mData
				' holds.
				Case ISAFObjectAttributeEnum.objReadOnly
					IObject_Attributes = False
				Case ISAFObjectAttributeEnum.objNoInsert
					IObject_Attributes = False
				Case Else
					IObject_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Uses the same rule as the Field setter: non-string objects are assigned by
			' reference, while strings and value types go through let_Attributes.
			If (IsReference(Value) = True) AndAlso (TypeOf Value Is String = False) Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property
	
	Private Property IObject_Tag() As Object Implements ISAFObject.Tag
		Get
			IObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	''' <summary>
	''' Assigning a connection also bootstraps the inner object, and Execute relies on
	''' mSAFConnect.Parent to create params.
	''' </summary>
	Private Property IObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			IObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			' mData is created only on the first assignment, and later assignments replace
			' mSAFConnect without passing it to the existing mData.
			If (mData Is Nothing) Then
				mData = mSAFConnect.GetISAFObjectImpl()
				' Parent and SAFConnect are set on mData before InitFields, so the schema is built
				' on a fully wired inner object.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	Private Property IObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			IObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property
End Class
