' Exposes a COM-visible ISAFObject that defines a fixed, read-only record layout for the
' VPSETTLDOC table and hands almost all record work to an inner ISAFObject. The SAFConnect setter
' must run first: on its first call it obtains the inner object from the connection, makes this
' wrapper that object's Parent and builds the field list through InitFields. Every other member
' dereferences mData, so it fails until then. Only a few attributes are answered here: insert and
' update are refused, index and voucher-requery descriptions are built locally, and validation
' errors are cached for later reads.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only
''' ISAFObject. That is why every member below can be Private and still be reachable through the
''' interface.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
<ProgId("VPSettlDoc_NET.VPSettlDoc")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class VPSettlDoc
	Implements ISAFObject


	''' <summary>
	''' Connection set through SAFConnect; it supplies the inner object and the factory for
	''' parameter sets used by Execute and the oatSORT attribute.
	''' </summary>
	Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and does the actual navigation, editing and querying; it
    ''' stays Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property; nothing else in this class reads it, and it is separate
    ''' from mData.Parent, which always points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the inner object's error text from the last failed IsValid check and is returned for
    ''' oatERROR_DESCRIPTION; a later successful check does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' When the caller passes no params, a fresh set is created and, if pID is non-zero, its "ID"
    ''' value is set; because params is ByRef, the caller receives that created set. Passing params
    ''' makes pID ignored, so Execute("X", Nothing, 42) yields a new set with ID=42, while
    ''' Execute("X", p, 42) leaves p untouched.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID") = pID
            End If
        End If
        ' Only Case Else exists, so every command name is forwarded unchanged; a name handled
        ' locally would need its own Case placed before Case Else.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

	''' <summary>
	''' Clears the inner field collection and rebuilds it, so the order of the Add calls fixes the
	''' field order; the SAFConnect setter calls it once, right after creating mData.
	''' </summary>
	Private Sub InitFields()
		With mData.Fields
			.Clear()

			' One variable is reused: each newField call yields a new field that is fully
			' configured and then added before the variable is pointed at the next one.
			Dim field As ISAFField
			field = .newField
			With field
				' ID is the hidden key with the primary index, matching the "Primary" and
				' "Clustered" entries that oatSORT reports.
				.Name = "ID"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaKEY) = True
				.Attributes(ISAFFieldAttributeEnum.sfaHIDDEN) = True
				.IndexType = IndexTypeEnum.itPRIMARY
			End With
			.Add(field)

			field = .newField
			With field
				' SYS_FLAGS uses the system data type and is hidden, so it is carried with each
				' record but not shown.
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.sdtSYSTEM
				.Attributes(ISAFFieldAttributeEnum.sfaHIDDEN) = True
			End With
			.Add(field)

			field = .newField
			With field
				' Amounts come in groups of three (plain, BASE, REF suffix); all are read-only, in
				' line with the oatCAN_INSERT and oatCAN_UPDATE attributes returning False.
				.Name = "VPAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "VPAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "VPAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "VAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "VAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "VAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "TOTALAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "TOTALAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "TOTALAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				' SOURCEDOCNO is a 127-character text with both the INSERT and READONLY attributes
				' set; DOCTYPE below is defined the same way.
				.Name = "SOURCEDOCNO"
				.FType = SAFDataType.sdtTEXT
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.sfaINSERT) = True
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "RATEDIFFPROFITREF"
				' Both rate-difference fields use the currency type, unlike the numeric amount
				' groups around them.
				.FType = SAFDataType.sdtCURRENCY
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "RATEDIFFPROFIT"
				.FType = SAFDataType.sdtCURRENCY
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PROMPTDATE"
				.FType = SAFDataType.sdtDATETIME
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				' Stored with the percent data type rather than numeric.
				.Name = "PENALTYPERCENT"
				.FType = SAFDataType.sdtPERCENT
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDTOTALAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDTOTALAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDTOTALAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDPAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDPAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDPAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "PAIDAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUETOTALAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUETOTALAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUETOTALAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUEPAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUEPAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUEPAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUEAMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUEAMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DUEAMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DOCTYPE"
				.FType = SAFDataType.sdtTEXT
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.sfaINSERT) = True
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				' DOCSTATE is limited to a single character.
				.Name = "DOCSTATE"
				.FType = SAFDataType.sdtTEXT
				.Size = 1
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DOCNO"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DOCID"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "DOCDATE"
				.FType = SAFDataType.sdtDATETIME
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "AMOUNT"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "AMOUNTBASE"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "AMOUNTREF"
				.FType = SAFDataType.sdtNUMERIC
				.Attributes(ISAFFieldAttributeEnum.sfaREADONLY) = True
			End With
			.Add(field)

			field = .newField
			With field
				' IDVPSETTLEMENTS and IDGDOCUMENT are the only fields with secondary indexes, and
				' oatSORT names an index over each; changing one needs the matching change there.
				.Name = "IDVPSETTLEMENTS"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaHIDDEN) = True
				.Attributes(ISAFFieldAttributeEnum.sfaMANDATORY) = True
				.IndexType = IndexTypeEnum.itSECONDARY
			End With
			.Add(field)

			field = .newField
			With field
				' IDSAFUSER, IDGRCURRENCY and IDGRCOMPANY are mandatory and hidden like the
				' indexed keys, but have no index.
				.Name = "IDSAFUSER"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaHIDDEN) = True
				.Attributes(ISAFFieldAttributeEnum.sfaMANDATORY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "IDGDOCUMENT"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaHIDDEN) = True
				.Attributes(ISAFFieldAttributeEnum.sfaMANDATORY) = True
				.IndexType = IndexTypeEnum.itSECONDARY
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "IDGRCURRENCY"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaHIDDEN) = True
				.Attributes(ISAFFieldAttributeEnum.sfaMANDATORY) = True
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "IDGRCOMPANY"
				.FType = SAFDataType.sdtINTEGER
				.Attributes(ISAFFieldAttributeEnum.sfaHIDDEN) = True
				.Attributes(ISAFFieldAttributeEnum.sfaMANDATORY) = True
			End With
			.Add(field)

			field = .newField
			With field
				' Each link field pairs the linked object's property (LinkProperty.Name) with a
				' local field (LinkProperty.Value) for the "<?>" placeholder in LinkQuery; here
				' the linked object's ID is paired with IDVPSETTLEMENTS. The four links that
				' follow use the same pattern with their own key field.
				.Name = "VPSETTLEMENTS"
				.FType = SAFDataType.sdtLINK
				.LinkObject = "VPSETTLEMENTS"
				.LinkAttributes = LinkAttributeEnum.lnkTRANSACTIONABLE
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDVPSETTLEMENTS"
				End With
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "SAFUSER"
				.FType = SAFDataType.sdtLINK
				.LinkObject = "SAFUSER"
				.LinkAttributes = LinkAttributeEnum.lnkTRANSACTIONABLE
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDSAFUSER"
				End With
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "GDOCUMENT"
				.FType = SAFDataType.sdtLINK
				.LinkObject = "GDOCUMENT"
				.LinkAttributes = LinkAttributeEnum.lnkTRANSACTIONABLE
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGDOCUMENT"
				End With
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "GRCURRENCY"
				.FType = SAFDataType.sdtLINK
				.LinkObject = "GRCURRENCY"
				.LinkAttributes = LinkAttributeEnum.lnkTRANSACTIONABLE
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGRCURRENCY"
				End With
			End With
			.Add(field)

			field = .newField
			With field
				.Name = "GRCOMPANY"
				.FType = SAFDataType.sdtLINK
				.LinkObject = "GRCOMPANY"
				.LinkAttributes = LinkAttributeEnum.lnkTRANSACTIONABLE
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGRCOMPANY"
				End With
			End With
			.Add(field)

			' This link runs the other way: the voucher's IDVPSETTLDOC is paired with this
			' record's ID, and it carries the on-delete-cascade attribute instead of the
			' transactionable one. The same object/key pair is listed in oatLOCAL_REQUERIES.
			field = .newField
			With field
				.Name = "VPSETTLVOUCHER"
				.FType = SAFDataType.sdtLINK
				.LinkObject = "VPSETTLVOUCHER"
				.LinkAttributes = LinkAttributeEnum.lnkONDELETE_CASCADE
				.LinkQuery = "IDVPSETTLDOC=<?>"
				With .LinkProperty
					.Name = "IDVPSETTLDOC"
					.Value = "ID"
				End With
			End With
			.Add(field)



		End With
		' The base query is set only after the field list is complete; the Query property later
		' reads and replaces this same value on the inner object.
		mData.Query = "SELECT * FROM VPSETTLDOC"

	End Sub

#Region " ISAFObject Members "

	''' <summary>
	''' Fixed type name reported to callers, independent of the inner object's own SAFType.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			Return "VPSettlDoc"
		End Get
	End Property

	''' <summary>
	''' Init and the record operations below return the inner object's result unchanged, so their
	''' success flags and side effects are those of mData.
	''' </summary>
	Private Function Init() As Boolean Implements ISAFObject.Init
		Return mData.Init()
	End Function

	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		Return mData.AddNew()
	End Function

	Private Function Update() As Boolean Implements ISAFObject.Update
		Return mData.Update()
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate()
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete()
	End Function

	''' <summary>
	''' The offset and optional start position pass straight through; a Nothing start leaves the
	''' choice of starting point to the inner object.
	''' </summary>
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec()
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec()
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec()
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec()
	End Function

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	''' <summary>
	''' Defaults here (member query on, deep and local off) apply when COM callers omit the
	''' arguments and are passed on explicitly.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.dirFORWARD) As Boolean Implements ISAFObject.Find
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
	''' Reads go straight to the inner object; writes pick one of three routes depending on the
	''' value's kind and on whether the name contains a dot.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Object references other than strings use reference assignment on the inner field;
			' strings and plain values go through let_Field or the dotted-path branch.
			If IsReference(Value) AndAlso TypeOf Value IsNot String Then
				mData.Field(pIndex) = Value
			Else
				Dim pIndex2 As Integer
				' Binary comparison is requested explicitly, overriding Option Compare Text; for a
				' dot character the result is the same either way.
				If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
					' Event execution is switched on for the inner object before a nested
					' assignment and is left on afterwards.
					mData.let_Attributes(ISAFObjectAttributeEnum.oatEXEC_EVENTS, True)
					pIndex2 = InStr(1, pIndex, ".", CompareMethod.Binary)
					' The name is split at its first dot only: for "VPSETTLEMENTS.X" the dot is at
					' position 14, Left gives "VPSETTLEMENTS", Mid from 15 gives "X". That field
					' must hold an ISAFObject, or the CType cast throws; any further dots are
					' handled by the nested object.
					Dim pSAFObj As ISAFObject = CType(mData.Field(Left(pIndex, pIndex2 - 1)), ISAFObject)
					pSAFObj.Field(Mid(pIndex, pIndex2 + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Order, Filter and Query are stored only on the inner object; this wrapper keeps no copy.
	''' </summary>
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
	''' On failure the inner error text is copied so oatERROR_DESCRIPTION can return it. On success
	''' the result is True either way, since isOk is already True when EOF is checked.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim isOk As Boolean = mData.IsValid
			If Not isOk Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.oatERROR_DESCRIPTION)
				Return False
			Else
				If mData.EOF Then Return True
				Return isOk
			End If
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
	''' Six attributes are answered here without consulting mData; all others come from the inner
	''' object.
	''' </summary>
	Private Property Attribute(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get

			Select Case index
				Case ISAFObjectAttributeEnum.oatSORT
					' A new parameter set is built on each read: ID is both clustered and primary,
					' and two named indexes each cover one field, matching the fields flagged
					' itSECONDARY.
					Dim pParams As ISAFParams = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(pParams, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
					SAFServFunctions.ParamsValue(pParams, "I_VPSettlDoc_IDVPSETTLEMENTS", "Field_1") = "IDVPSETTLEMENTS"
					SAFServFunctions.ParamsValue(pParams, "I_VPSettlDoc_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
					Return pParams
				Case ISAFObjectAttributeEnum.oatLOCAL_REQUERIES
					' Object(0, 2) is one row of three columns: related object name, its linking
					' field, and a False flag. More related objects would mean more rows.
					Dim pRequeries(,) As Object = New Object(0, 2) {}
					pRequeries(0, 0) = "VPSettlVoucher" : pRequeries(0, 1) = "IDVPSETTLDOC" : pRequeries(0, 2) = False
					Return pRequeries
				Case ISAFObjectAttributeEnum.oatERROR_DESCRIPTION
					Return mErrorDescription
				' Insert and update are refused here regardless of what the inner object reports.
				Case ISAFObjectAttributeEnum.oatCAN_INSERT
					Return False
				Case ISAFObjectAttributeEnum.oatCAN_UPDATE
					Return False
				Case ISAFObjectAttributeEnum.oatCLUSTER_INDEX_TYPE
					Return 11

				' Anything not listed above, including the event-execution switch used by Field,
				' is read from the inner object.
				Case Else
					Return mData.Attributes(index)
			End Select

		End Get
		Set(ByVal Value As Object)
			' Every write, even to the attributes answered locally, goes to the inner object, so
			' setting oatCAN_INSERT there does not change what the getter returns.
			If IsReference(Value) AndAlso TypeOf Value IsNot String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	''' <summary>
	''' Tag lives only on the inner object.
	''' </summary>
	Private Property Tag() As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			' Only the first assignment creates the inner object and its fields. Later ones
			' replace mSAFConnect for Execute and oatSORT, but mData keeps the connection it was
			' first given.
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are set on the inner object before InitFields runs, so it
                ' is fully attached before its field collection is rebuilt.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Returns whatever was last assigned, Nothing until then; this value is not passed to the
	''' inner object.
	''' </summary>
	Private Property Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property

#End Region

End Class
