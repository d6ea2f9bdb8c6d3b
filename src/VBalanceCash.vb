' Keeps per-day cash balance snapshots for cash desks and answers balance questions from them,
' while handing ordinary record work to an inner object obtained from the connection.
' ComputeBalance stores, for the day before a given date, one row per cash desk and currency with
' the debit and credit totals of cash documents since the previous snapshot, so the rows are
' increments that add up to a running total. GetBalance sums the snapshot rows dated before a date
' and adds the documents that no snapshot covers yet. These two, and a table clean-up, are reached
' through Execute by name, and the other members forward to the inner object. SAFConnect must be
' set first, because that assignment creates the inner object and its field layout.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ProgId("VBalanceCash_NET.VBalanceCash")>
Public Class VBalanceCash
	Implements ISAFObject

	''' <summary>
	''' Connection used for the SQL queries, the transaction and new parameter sets; assigned
	''' through the SAFConnect property.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that does the real record work; created once, on the first SAFConnect
	''' assignment, and the interface members below forward to it.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Filled when IsValid fails and returned for the sdOAErrorDescription attribute.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' Reads IDVRCashDesk, Date, CurBalance and IDGRCurrency from Params and writes Balance,
	''' BalanceBase and BalanceRef back. BalanceBase and BalanceRef are added to the values already
	''' in Params, so the caller must seed them, for example with 0. Returns True on success; any
	''' error jumps to L0 and returns Nothing, and Params may then be partly updated.
	''' </summary>
	Public Function GetBalance(ByRef Params As ISAFParams)
		On Error GoTo L0
		
		Dim qRec As ISAFObject
		Dim qRec2 As ISAFObject
		Dim qFirst As Boolean
		
		
		Dim PrevBalanceDate As Date
		' Sums the stored snapshot rows dated before Date, one result row per currency; with
		' CurBalance the currency filter leaves at most one row.
		qRec = mSAFConnect.Parent.InitObject("SELECT Max(DocDate) AS DDate, IDGRCurrency, sum(DebitFlow) AS D, sum(DebitFlowBase) AS DBase, sum(DebitFlowRef) AS DRef, sum(CreditFlow) AS C, sum(CreditFlowBase) AS CBase, sum(CreditFlowRef) AS CRef" & _
									 " FROM VBalanceCash" & _
									 " WHERE IDVRCashDesk=" & CInt(ParamsValue(Params, "IDVRCashDesk")) & " AND DocDate<" & SQLDate(ParamsValue(Params, "Date"), False, False) & _
									         If(ParamsValue(Params, "CurBalance"), " AND IDGRCurrency=" & CInt(ParamsValue(Params, "IDGRCurrency")), "") & _
									 " GROUP BY IDGRCurrency", "", "", "", SAFRecordSetType.SQLSelect)
		' qFirst marks the first result row so that, without CurBalance, Balance keeps a number
		' only when the result has a single row and it is the requested currency.
		qFirst = True
		While Not qRec.EOF
			' PrevBalanceDate stays at the Date default when no stored row matches, so the live query then
			' reads every document before Date.
			If PrevBalanceDate < CDate(qRec.Field("DDate")) Then
				PrevBalanceDate = CDate(qRec.Field("DDate"))
			End If
				
			If ParamsValue(Params, "CurBalance") Then
				ParamsValue(Params, "Balance") = CDec(qRec.Field("D")) - CDec(qRec.Field("C"))
			Else
				' Example: rows for currencies 1 and 2 with IDGRCurrency=1. Whichever row comes
				' first, the second one sets Balance to DBNull, so Balance is DBNull whenever more
				' than one currency has rows.
				If CInt(qRec.Field("IDGRCurrency")) = CInt(ParamsValue(Params, "IDGRCurrency")) And qFirst Then
					ParamsValue(Params, "Balance") = CDec(qRec.Field("D")) - CDec(qRec.Field("C"))
				Else
					ParamsValue(Params, "Balance") = DBNull.Value
				End If
			End If
		
			' BalanceBase and BalanceRef add up every returned currency, unlike Balance.
			ParamsValue(Params, "BalanceBase") = CDec(ParamsValue(Params, "BalanceBase")) + CDec(qRec.Field("DBase")) - CDec(qRec.Field("CBase"))
			ParamsValue(Params, "BalanceRef") = CDec(ParamsValue(Params, "BalanceRef")) + CDec(qRec.Field("DRef")) - CDec(qRec.Field("CRef"))
			
			qRec.NextRec
			qFirst = False
		End While
		
		' Example: latest snapshot on day 14 and Date on day 16. The live query below then adds
		' only the documents dated day 15.
		If PrevBalanceDate < CDate(ParamsValue(Params, "Date")) Then
			' Uses strict > PrevBalanceDate because a stored row already includes the documents of its own
			' date. DocState 'H' and 'P' are left out and a null state is counted. IsOutGo=1
			' counts as credit, anything else as debit, and null amounts count as 0. These rules
			' must stay the same as in ComputeBalance.
			qRec2 = mSAFConnect.Parent.InitObject("SELECT IDGRCurrency, sum(case when IsOutGo=1 Or TotalAmount Is Null then 0 else TotalAmount end) AS D, sum(case when IsOutGo=1 Or TotalAmountBase Is Null then 0 else TotalAmountBase end) AS DBase, sum(case when IsOutGo=1 Or TotalAmountRef Is Null then 0 else TotalAmountRef end) AS DRef," & _
									   " sum(case when IsOutGo=0 Or TotalAmount Is Null then 0 else TotalAmount end) AS C, sum(case when IsOutGo=0 Or TotalAmountBase Is Null then 0 else TotalAmountBase end) AS CBase, sum(case when IsOutGo=0 Or TotalAmountRef Is Null then 0 else TotalAmountRef end) AS CRef" & _
									   " FROM VDCash" & _
									   " WHERE (DocState <> 'H' AND DocState <> 'P' OR DocState Is Null)" & _
								             " AND DocDate>" & SQLDate(PrevBalanceDate, False, False) & _
								             " AND DocDate<" & SQLDate(ParamsValue(Params, "Date"), False, False) & _
								             " AND IDVRCashDesk=" & CInt(ParamsValue(Params, "IDVRCashDesk")) & _
								             If(ParamsValue(Params, "CurBalance"), " AND IDGRCurrency=" & CInt(ParamsValue(Params, "IDGRCurrency")), "") & _
								     " GROUP BY IDGRCurrency", "", "", "", SAFRecordSetType.SQLSelect)
			
			qFirst = True
			' Second pass over live documents, with the same single-row rule for Balance as the
			' first pass.
			While Not qRec2.EOF
				If ParamsValue(Params, "CurBalance") Then
					' With CurBalance, Balance is extended directly. If the first pass found no
					' row, this uses the value the caller passed in.
					ParamsValue(Params, "Balance") = CDec(ParamsValue(Params, "Balance")) + CDec(qRec2.Field("D")) - CDec(qRec2.Field("C"))
				Else
					' The IsDBNull test keeps a DBNull from the first pass. A second result row
					' also sets it to DBNull.
					If CInt(qRec2.Field("IDGRCurrency")) = CInt(ParamsValue(Params, "IDGRCurrency")) And qFirst And Not IsDBNull(ParamsValue(Params, "Balance")) Then
						ParamsValue(Params, "Balance") = CDec(ParamsValue(Params, "Balance")) + CDec(qRec2.Field("D")) - CDec(qRec2.Field("C"))
					Else
						ParamsValue(Params, "Balance") = DBNull.Value
					End If
				End If
				
				ParamsValue(Params, "BalanceBase") = CDec(ParamsValue(Params, "BalanceBase")) + CDec(qRec2.Field("DBase")) - CDec(qRec2.Field("CBase"))
				ParamsValue(Params, "BalanceRef") = CDec(ParamsValue(Params, "BalanceRef")) + CDec(qRec2.Field("DRef")) - CDec(qRec2.Field("CRef"))
				
				qRec2.NextRec
				qFirst = False
			End While
		End If
		
		' Reached only after both passes finish without error.
		GetBalance = True
		Exit Function
L0:
	End Function

	''' <summary>
	''' Rebuilds the snapshot for the day before Params Date across all cash desks. That day and
	''' every later snapshot are deleted and replaced by one row per cash desk and currency, holding
	''' the flows since the previous snapshot. Returns True, or Nothing after the rollback at L0.
	''' </summary>
	Public Function ComputeBalance(ByRef Params As ISAFParams)
		Dim PrevDateWhere As String
		
		
		ComputeBalance = Nothing
		On Error GoTo L0

		' Params Date is overwritten, so the caller sees the day actually stored. Example: Date on
		' day 16 becomes day 15. The snapshot then covers documents through day 15, and GetBalance
		' treats them as covered for any Date after day 15.
		ParamsValue(Params, "Date") = CDate(ParamsValue(Params, "Date")).AddDays(-1)
		
		Dim qRec As ISAFObject
		
		' Latest snapshot before the new day, over all desks and currencies; its date is the
		' exclusive lower bound of the documents to sum.
		qRec = mSAFConnect.Parent.InitObject("SELECT MAX(DocDate) AS D FROM VBalanceCash WHERE DocDate<" & SQLDate(ParamsValue(Params, "Date"), False, False), "", "", "", SAFRecordSetType.SQLSelect)
		
		' A result of 1/1/1900 is taken as no earlier snapshot, so every document up to the day is
		' summed. Example: previous snapshot on day 10 and target day 15 give documents dated day
		' 11 through day 15.
		If CDate(qRec.Field("D")) = #1/1/1900# Then
			PrevDateWhere = "DocDate <= " & SQLDate(ParamsValue(Params, "Date"), False, False)
		Else
			PrevDateWhere = "(DocDate > " & SQLDate(qRec.Field("D"), False, False) & " AND DocDate <= " & SQLDate(ParamsValue(Params, "Date"), False, False) & ")"
		End If
		
		' The delete and the insert share one transaction, so a failure in either is rolled back
		' at L0 and the old snapshot rows stay in place.
		mSAFConnect.BeginTrans(SAFTransactionType.PreventBlocking)
		' Later rows must go as well. They were built over intervals that the new row now
		' overlaps, and because GetBalance adds all rows before a date, keeping them would count
		' those documents twice.
		mSAFConnect.ExecuteSQL("DELETE FROM VBalanceCash WHERE DocDate >= " & SQLDate(ParamsValue(Params, "Date"), False, False), 0)
		' Uses the same document-state filter and the same IsOutGo debit and credit split as the
		' live query in GetBalance, so stored and live totals agree.
		mSAFConnect.ExecuteSQL("INSERT INTO VBalanceCash (DocDate, IDVRCashDesk, IDGRCurrency, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef)" & _
			" SELECT " & SQLDate(ParamsValue(Params, "Date"), False, False) & ", IDVRCashDesk, IDGRCurrency," & _
					" sum(case when IsOutGo=1 Or TotalAmount Is Null then 0 else TotalAmount end), sum(case when IsOutGo=1 Or TotalAmountBase Is Null then 0 else TotalAmountBase end), sum(case when IsOutGo=1 Or TotalAmountRef Is Null then 0 else TotalAmountRef end)," & _
					" sum(case when IsOutGo=0 Or TotalAmount Is Null then 0 else TotalAmount end), sum(case when IsOutGo=0 Or TotalAmountBase Is Null then 0 else TotalAmountBase end), sum(case when IsOutGo=0 Or TotalAmountRef Is Null then 0 else TotalAmountRef end)" & _
				" FROM VDCash" & _
				" WHERE (DocState <> 'H' AND DocState <> 'P' OR DocState Is Null) AND " & PrevDateWhere & _
				" GROUP BY IDVRCashDesk, IDGRCurrency", 0)
		mSAFConnect.CommitTrans(False)
		ComputeBalance = True
		Exit Function
L0:
		' Undoes the delete and the insert; the function then returns Nothing.
		mSAFConnect.Rollback()
	End Function
	
	
	''' <summary>
	''' Runs the inner object's structure update first. For the Update_Table action it then deletes
	''' snapshot rows whose currency is null or 0. Option Compare Text makes the action match
	''' regardless of case. Always returns Nothing.
	''' </summary>
	Function UpdateTableStruc(ByRef Params As ISAFParams) As Object
		UpdateTableStruc = Nothing
		mData.Execute("UpdateTableStruc", Params, 0)
		
		If CStr(ParamsValue(Params, "Action")) = "Update_Table" Then
			mSAFConnect.ExecuteSQL("DELETE FROM " & SAFType & " WHERE IDGRCurrency IS NULL OR IDGRCurrency=0", 0)
		End If
	End Function
	
	''' <summary>
	''' When no parameters are passed, a new set is created and, because params is ByRef, handed
	''' back to the caller, with ID filled from pID when that is not zero. Option Compare Text makes
	''' the Select Case match names regardless of case, and any name not listed goes to the inner
	''' object.
	''' </summary>
	Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			
			If pID <> 0 Then
				ParamsValue(params, "ID", 1) = pID
			End If
		End If
		
		
		Select Case name
			Case "ComputeBalance"
				ISAFObject_Execute = ComputeBalance(params)
				
			Case "GetBalance"
				ISAFObject_Execute = GetBalance(params)
				
			Case "UpdateTableStruc"
				ISAFObject_Execute = UpdateTableStruc(params)
				
			Case Else
				ISAFObject_Execute = mData.Execute(name, params, 0)
		End Select
	End Function
	
	''' <summary>
	''' Declares the table layout on the inner object: a clustered primary ID, a mandatory date and
	''' six mandatory money columns matching the flows ComputeBalance inserts. It also declares the
	''' cash desk and currency keys and two left-join link fields that resolve those keys to
	''' GRCURRENCY and VRCASHDESK records by ID.
	''' </summary>
	Private Sub InitFields()
		Dim field As ISAFField
		Dim LProperty As ISAFProperty
		
		With mData.Fields
			.Clear()
			field = .newField
			With field
				.Name = "ID"
				.FType = SAFDataType.sdDTInteger
				.Attributes(ISAFFieldAttributeEnum.sdFAIsPrimary) = True
				.Attributes(ISAFFieldAttributeEnum.sdFASystem) = True
				.IndexType = IndexTypeEnum.sdItClustered
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.sdDTByte
				.Attributes(ISAFFieldAttributeEnum.sdFASystem) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "DOCDATE"
				.FType = SAFDataType.sdDTDate
				.Attributes(ISAFFieldAttributeEnum.sdFAMandatory) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "DEBITFLOW"
				.FType = SAFDataType.sdDTMoney
				.Attributes(ISAFFieldAttributeEnum.sdFAMandatory) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "DEBITFLOWBASE"
				.FType = SAFDataType.sdDTMoney
				.Attributes(ISAFFieldAttributeEnum.sdFAMandatory) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "DEBITFLOWREF"
				.FType = SAFDataType.sdDTMoney
				.Attributes(ISAFFieldAttributeEnum.sdFAMandatory) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "CREDITFLOW"
				.FType = SAFDataType.sdDTMoney
				.Attributes(ISAFFieldAttributeEnum.sdFAMandatory) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "CREDITFLOWBASE"
				.FType = SAFDataType.sdDTMoney
				.Attributes(ISAFFieldAttributeEnum.sdFAMandatory) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "CREDITFLOWREF"
				.FType = SAFDataType.sdDTMoney
				.Attributes(ISAFFieldAttributeEnum.sdFAMandatory) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "IDGRCURRENCY"
				.FType = SAFDataType.sdDTInteger
				.Attributes(ISAFFieldAttributeEnum.sdFASystem) = True
				.Attributes(ISAFFieldAttributeEnum.sdFARequired) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "IDVRCASHDESK"
				.FType = SAFDataType.sdDTInteger
				.Attributes(ISAFFieldAttributeEnum.sdFASystem) = True
				.Attributes(ISAFFieldAttributeEnum.sdFARequired) = True
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "GRCURRENCY"
				.FType = SAFDataType.sdDTObject
				.LinkObject = "GRCURRENCY"
				.LinkAttributes = LinkAttributeEnum.sdLADefaultLeftJoin
				.LinkQuery = "ID=<?>"
				' The link property pairs the linked record's ID with this record's IDGRCURRENCY
				' column, next to the LinkQuery ID=<?>.
				LProperty = .LinkProperty
				LProperty.Name = "ID"
				LProperty.Value = "IDGRCURRENCY"
				LProperty = Nothing
			End With
			.Add(field)
			
			field = .newField
			With field
				.Name = "VRCASHDESK"
				.FType = SAFDataType.sdDTObject
				.LinkObject = "VRCASHDESK"
				.LinkAttributes = LinkAttributeEnum.sdLADefaultLeftJoin
				.LinkQuery = "ID=<?>"
				LProperty = .LinkProperty
				LProperty.Name = "ID"
				LProperty.Value = "IDVRCASHDESK"
				LProperty = Nothing
			End With
			.Add(field)
		End With
		' Default query reads the whole snapshot table.
		mData.Query = "SELECT * FROM VBALANCECASH"
	End Sub

	''' <summary>
	''' Also used as the table name in UpdateTableStruc's DELETE, so it must name the same table the
	''' SQL in this class targets.
	''' </summary>
	Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
		Get
			SAFType = "VBalanceCash"
		End Get
	End Property

	''' <summary>
	''' Needs SAFConnect to have been set first, because mData is created there.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Dim rslt As Boolean
		
		rslt = mData.AddNew
		
		ISAFObject_AddNew = rslt
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim rslt As Boolean
		
		rslt = mData.Update()
		
		
		ISAFObject_Update = rslt
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate()
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		ISAFObject_Delete = mData.Delete()
	End Function

	Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function

	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec()
	End Function

	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec()
	End Function

	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec()
	End Function

	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec()
	End Function

	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count()
		End Get
	End Property

	Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sdFirst) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty()
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields()
		End Get
	End Property

	Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(value As Object)
			Dim lPos As Integer
			
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				mData.let_Attributes(ISAFObjectAttributeEnum.sdOALoadLink, True)
				lPos = InStr(1, pIndex, ".", CompareMethod.Binary)
				Dim rec As ISAFObject
				rec = mData.Field(Left(pIndex, lPos - 1))
				rec.Field(Mid(pIndex, lPos + 1)) = value
			Else
				mData.let_Field(pIndex, value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(value As String)
			mData.Order = value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter()
		End Get
		Set(value As String)
			mData.Filter = value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query()
		End Get
		Set(value As String)
			mData.Query = value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF()
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF()
		End Get
	End Property

	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim rslt As Boolean
			
			rslt = mData.IsValid()
			
			If Not rslt Then
				' Saves the inner object's error text so the Attributes getter can return it for
				' sdOAErrorDescription later.
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sdOAErrorDescription)
				ISAFObject_IsValid = False
				Exit Property
			End If
			
			If mData.EOF Then
				ISAFObject_IsValid = True
				Exit Property
			End If
			
			ISAFObject_IsValid = rslt
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark()
		End Get
		Set(value As Object)
			mData.Bookmark = value
		End Set
	End Property

	Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim lParams As ISAFParams
			
			' A few attributes are answered here with fixed values. The index set names ID as both
			' clustered and primary index, matching InitFields, and every index not listed goes to
			' the inner object.
			Select Case index
				Case ISAFObjectAttributeEnum.sdOAIndices
					lParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(lParams, "Clustered") = "ID"
					ParamsValue(lParams, "Primary") = "ID"
					
					ISAFObject_Attributes = lParams
					Exit Property
				Case ISAFObjectAttributeEnum.sdOAErrorDescription
					ISAFObject_Attributes = mErrorDescription
					Exit Property
				Case ISAFObjectAttributeEnum.sdOAUnicode
					ISAFObject_Attributes = False
					Exit Property
				Case ISAFObjectAttributeEnum.sdOASelectOnly
					ISAFObject_Attributes = False
					Exit Property
				Case ISAFObjectAttributeEnum.sdOACurEditMask
					ISAFObject_Attributes = 76
					Exit Property
				Case ISAFObjectAttributeEnum.sdOAEncrypted
					ISAFObject_Attributes = True
					Exit Property
			End Select
			ISAFObject_Attributes = mData.Attributes(index)
		End Get
		Set(value As Object)
			' Same split as the Field setter: non-string object references are assigned by
			' reference, all other values by value.
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Attributes(index) = value
			Else
				mData.let_Attributes(index, value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(value As Object)
			mData.Tag = value
		End Set
	End Property

	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(value As ISAFConnect)
			mSAFConnect = value
			
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(value As ISAFObject)
			mParent = value
		End Set
	End Property
End Class
