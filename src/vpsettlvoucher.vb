' Exposes a voucher-to-settlement link record to COM as an ISAFObject by wrapping an inner
' ISAFObject taken from the connection and forwarding nearly every member to it. Setting
' SAFConnect is the required first call: it creates the inner object once, points the inner
' object's parent back at this wrapper, and defines its columns, linked objects and base query.
' Later calls for navigation, editing, querying and field access go through the shared mData. A
' few members add behaviour: the Field setter follows dotted names into linked objects, IsValid
' keeps the inner error text, and Attributes answers five indices itself.
Option Explicit On
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ProgId("VPSettlVoucher_NET.VPSettlVoucher")> _
<ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True)> _
Public Class VPSettlVoucher
	Implements ISAFObject
	
	''' <summary>
	''' Connection given through SAFConnect; used to create the inner object and to build new
	''' parameter sets in Execute and Attributes.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that does the real work; stays Nothing until SAFConnect is first set, so every
	''' forwarding member depends on that call coming first.
	''' </summary>
	Private mData As ISAFObject
	
	''' <summary>
	''' Held only by this wrapper and handed back by Parent; the inner object's own Parent is this
	''' wrapper, not this value.
	''' </summary>
	Private mParent As ISAFObject
	
	''' <summary>
	''' Written by IsValid when the inner object fails validation and read back through
	''' Attributes(sdErrorDescription), so it keeps the last failure until the next one.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' When the caller passes no params, a new set is made and, for a nonzero pID, the ID is stored
	''' under the "ID"/"1" entry; because params is ByRef the caller gets that set back. The inner
	''' call always gets 0, so the ID reaches it only through params, and a pID given together with
	''' existing params is not used.
	''' </summary>
	Private Overloads Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
		End If
		Return mData.Execute(name, params, 0)
		
	End Function
	
	
	''' <summary>
	''' Clears the inner field list and rebuilds it: the key ID, a group of display-only voucher and
	''' amount columns, must-enter foreign-key integers, and object fields that load the related
	''' records. Called once, from the first SAFConnect assignment.
	''' </summary>
	Private Sub InitFields()
		
		Dim iField As ISAFField
		
		Dim iFields As ISAFFields
		
		iFields = mData.Fields
		
		iFields.Clear()
		
		' ID is the caption, the key and the primary index; the Clustered and Primary entries in
		' Attributes(sdCreateInputParams) also name it.
		iField = iFields.newField
		With iField
			.Name = "ID"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdCaption) = True
			.Attributes(ISAFFieldAttributeEnum.sdKey) = True
			.IndexType = IndexTypeEnum.sdIdxPrimary
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.sdLong
			.Attributes(ISAFFieldAttributeEnum.sdKey) = True
		End With
		iFields.Add(iField)
		
		' Text key name for the record, capped at 127 characters and not editable.
		iField = iFields.newField
		With iField
			.Name = "VOUCHERSOURCENO"
			.FType = SAFDataType.sdString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.sdKeyName) = True
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "VOUCHERNO"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "VOUCHERDATE"
			.FType = SAFDataType.sdDateTime
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "ISOUTGO"
			.FType = SAFDataType.sdByte
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "DOCAMOUNT"
			.FType = SAFDataType.sdDouble
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "DOCAMOUNTBASE"
			.FType = SAFDataType.sdDouble
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "DOCAMOUNTREF"
			.FType = SAFDataType.sdDouble
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "AMOUNT"
			.FType = SAFDataType.sdDouble
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "AMOUNTBASE"
			.FType = SAFDataType.sdDouble
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "AMOUNTREF"
			.FType = SAFDataType.sdDouble
			.Attributes(ISAFFieldAttributeEnum.sdDisplayOnly) = True
		End With
		iFields.Add(iField)
		
		' Foreign keys start here. The ones given sdIdxNormal (IDVPSETTLEMENTS, IDGDOCUMENT,
		' IDVDVOUCHER, IDVDVOUCHERROW, IDVPSETTLDOC) match the index entries built in Attributes,
		' so adding or dropping an index here means changing that list too; IDSAFUSER,
		' IDGRCURRENCY and IDGRCOMPANY have no index.
		iField = iFields.newField
		With iField
			.Name = "IDVPSETTLEMENTS"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
			.IndexType = IndexTypeEnum.sdIdxNormal
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "IDSAFUSER"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "IDGRCURRENCY"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "IDGDOCUMENT"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
			.IndexType = IndexTypeEnum.sdIdxNormal
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "IDVDVOUCHER"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
			.IndexType = IndexTypeEnum.sdIdxNormal
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "IDVDVOUCHERROW"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
			.IndexType = IndexTypeEnum.sdIdxNormal
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "IDVPSETTLDOC"
			.FType = SAFDataType.sdInteger
			.Attributes(ISAFFieldAttributeEnum.sdEditable) = True
			.Attributes(ISAFFieldAttributeEnum.sdMustEnter) = True
			.IndexType = IndexTypeEnum.sdIdxNormal
		End With
		iFields.Add(iField)
		
		' Each object field loads one related record. LinkQuery puts this record's value into the
		' <?> slot, and LinkProperty pairs the target column (Name) with the local field that
		' supplies it (Value); the link flags are the same on every object field.
		iField = iFields.newField
		With iField
			.Name = "VPSETTLEMENTS"
			.FType = SAFDataType.sdObject
			.LinkObject = "VPSETTLEMENTS"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDVPSETTLEMENTS"
			End With
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "SAFUSER"
			.FType = SAFDataType.sdObject
			.LinkObject = "SAFUSER"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFUSER"
			End With
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "GRCURRENCY"
			.FType = SAFDataType.sdObject
			.LinkObject = "GRCURRENCY"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCURRENCY"
			End With
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "GRCOMPANY"
			.FType = SAFDataType.sdObject
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			End With
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "GDOCUMENT"
			.FType = SAFDataType.sdObject
			.LinkObject = "GDOCUMENT"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGDOCUMENT"
			End With
		End With
		iFields.Add(iField)
		
		' Unlike the other links, VDVOUCHER matches on IDREF instead of ID, so LinkQuery and
		' LinkProperty.Name must change together.
		iField = iFields.newField
		With iField
			.Name = "VDVOUCHER"
			.FType = SAFDataType.sdObject
			.LinkObject = "VDVOUCHER"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "IDREF=<?>"
			With .LinkProperty
				.Name = "IDREF"
				.Value = "IDVDVOUCHER"
			End With
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "VDVOUCHERROW"
			.FType = SAFDataType.sdObject
			.LinkObject = "VDVOUCHERROW"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDVDVOUCHERROW"
			End With
		End With
		iFields.Add(iField)
		
		iField = iFields.newField
		With iField
			.Name = "VPSETTLDOC"
			.FType = SAFDataType.sdObject
			.LinkObject = "VPSETTLDOC"
			.LinkAttributes = LinkAttributeEnum.sdLinkNonInit or LinkAttributeEnum.sdLinkNonQueryWrite
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDVPSETTLDOC"
			End With
		End With
		iFields.Add(iField)
		
		
		' Base query for the inner object, set after the field layout is defined.
		mData.Query = "SELECT * FROM VPSETTLVOUCHER"
		
	End Sub
	
	Private ReadOnly Property myISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			myISAFObject_SAFType = "VPSettlVoucher"
		End Get
	End Property
	
	''' <summary>
	''' This and the following members up to Bookmark forward to mData and return its result
	''' unchanged; the exceptions are the Field setter and IsValid.
	''' </summary>
	Private Function myISAFObject_Init() As Boolean Implements ISAFObject.Init
		
		myISAFObject_Init = mData.Init
		
	End Function
	
	Private Function myISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		
		myISAFObject_AddNew = mData.AddNew()
		
	End Function
	
	Private Function myISAFObject_Update() As Boolean Implements ISAFObject.Update
		
		myISAFObject_Update = mData.Update()
		
	End Function
	
	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		
		CancelUpdate = mData.CancelUpdate
		
	End Function
	
	Private Function myISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		
		myISAFObject_Delete = mData.Delete
		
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
	
	Private ReadOnly Property myISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			myISAFObject_Count = mData.Count
		End Get
	End Property
	
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		
		Requery = mData.Requery(memberQuery, deep, localQuery)
		
	End Function
	
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sdFindAny) As Boolean Implements ISAFObject.Find
		
		Find = mData.Find(vFind, direction)
		
	End Function
	
	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		
		ChangeStructure = mData.ChangeStructure(newFields)
		
	End Function
	
	Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		
		Get
			
			LinkProperty = mData.LinkProperty
			
		End Get
		
	End Property
	
	Private Function GetRows(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
		
	End Function
	
	Private ReadOnly Property myISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			myISAFObject_Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Getter forwards directly. The setter passes non-string object references straight on;
	''' otherwise a dotted name is split at its first dot into a linked object field and a field of
	''' that object. Example: "GRCURRENCY.CODE" gives separator 11, so Left reads "GRCURRENCY" from
	''' mData and "CODE" is set on the object it returns.
	''' </summary>
	Private Property myISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			myISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				If InStr(1, pIndex, ".") > 0 Then
					' sdQuickField is switched on in the inner object before the linked object is
					' read and is left on afterwards.
					mData.Attributes(ISAFObjectAttributeEnum.sdQuickField) = True
					Dim separator As Integer = InStr(1, pIndex, ".")
					Dim linkedObj As ISAFObject = mData.Field(Left(pIndex, separator - 1))
					' Everything after the first dot is passed on as one name, so any further dots
					' are left to the linked object's own Field setter.
					linkedObj.Field(Mid(pIndex, separator + 1)) = Value
				Else
					mData.Field(pIndex) = Value
				End If
			End If
		End Set
	End Property
	
	Private Property myISAFObject_Order() As String Implements ISAFObject.Order
		Get
			myISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property myISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			myISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property myISAFObject_Query() As String Implements ISAFObject.Query
		Get
			myISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
		Get
			BOF = mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
		Get
			EOF = mData.EOF
		End Get
	End Property
	
	''' <summary>
	''' When the inner object reports valid, the result is True at EOF and True elsewhere as well.
	''' When it reports invalid, the error text is kept and the result stays False.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		
		Get
			
			Dim b As Boolean = mData.IsValid
			
			If Not b Then
				' The error text is copied into mErrorDescription for a later
				' Attributes(sdErrorDescription) read. Exit Property leaves IsValid at its default
				' False.
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sdErrorDescription)
				Exit Property
			End If
			
			If mData.EOF Then
				IsValid = True
				Exit Property
			End If
			
			IsValid = b
			
		End Get
		
	End Property
	
	Private Property myISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			myISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	''' <summary>
	''' Five indices are answered here without asking mData; any other index falls through to the
	''' inner object's attributes.
	''' </summary>
	Private Property myISAFObject_Attributes(ByVal Index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			
			Select Case Index
				
				Case ISAFObjectAttributeEnum.sdCreateInputParams
					
					' A new params set is built on each read. It names ID as the clustered and
					' primary key and adds one single-column index per indexed foreign key, each
					' named I_VPSettlVoucher_<column> with Field_1 set to that column.
					Dim saveClass As ISAFParams = mSAFConnect.Parent.newISAFParams
					
					SAFServFunctions.ParamsValue(saveClass, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(saveClass, "Primary") = "ID"
					SAFServFunctions.ParamsValue(saveClass, "I_VPSettlVoucher_IDVPSETTLEMENTS", "Field_1") = "IDVPSETTLEMENTS"
					SAFServFunctions.ParamsValue(saveClass, "I_VPSettlVoucher_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
					SAFServFunctions.ParamsValue(saveClass, "I_VPSettlVoucher_IDVDVOUCHER", "Field_1") = "IDVDVOUCHER"
					SAFServFunctions.ParamsValue(saveClass, "I_VPSettlVoucher_IDVDVOUCHERROW", "Field_1") = "IDVDVOUCHERROW"
					SAFServFunctions.ParamsValue(saveClass, "I_VPSettlVoucher_IDVPSETTLDOC", "Field_1") = "IDVPSETTLDOC"
					
					myISAFObject_Attributes = saveClass
					
					Return myISAFObject_Attributes
					
				' Returns the text kept by the last failed IsValid, not the inner object's
				' attribute.
				Case ISAFObjectAttributeEnum.sdErrorDescription
					
					Return mErrorDescription
					
				' The object and its tree are reported as enabled whatever the state of mData.
				Case ISAFObjectAttributeEnum.sdDisabled
					
					Return False
					
				Case ISAFObjectAttributeEnum.sdDisabledTree
					
					Return False
					
				' A fixed number is returned here instead of the inner object's value.
				Case ISAFObjectAttributeEnum.sdObjectDescription
					
					Return 74
					
			End Select
			
			myISAFObject_Attributes = mData.Attributes(Index)
			
		End Get
		Set(ByVal Value As Object)
			
			' Both branches forward the value to the same inner attribute, so every set reaches
			' mData unchanged.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(Index) = Value
			Else
				mData.Attributes(Index) = Value
			End If
			
		End Set
	End Property
	
	Private Property myISAFObject_Tag() As _
	Object Implements ISAFObject.Tag
		
		Get
			
			myISAFObject_Tag = mData.Tag
			
		End Get
		
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
		
	End Property
		
	''' <summary>
	''' Setting this is the entry point. The connection is always stored, but the inner object is
	''' created and configured only when mData is still Nothing. A later assignment changes what
	''' Execute and Attributes use for new params, while mData keeps the connection and fields it
	''' got the first time.
	''' </summary>
	Private Property mySAFConnect() As _
	ISAFConnect Implements ISAFObject.SAFConnect
		
		Get
			
			mySAFConnect = mSAFConnect
			
		End Get
		
		Set(ByVal Value As ISAFConnect)
			
			mSAFConnect = Value
			
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' The inner object gets this wrapper as parent and the connection before
				' InitFields defines its fields and query.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				
				InitFields()
				
			End If
			
		End Set
		
	End Property
	
	''' <summary>
	''' Stored and returned here only; it is not passed on to mData, whose parent stays this
	''' wrapper.
	''' </summary>
	Private Property myISAFObject_Parent() As _
	ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
		
		Get
			
			myISAFObject_Parent = mParent
			
		End Get
		
		Set(ByVal Value As ISAFObject)
			
			mParent = Value
			
		End Set
		
	End Property
	
End Class
