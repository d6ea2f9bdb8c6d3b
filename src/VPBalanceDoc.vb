' A COM-creatable business object for one table of balance documents. Almost every ISAFObject
' member forwards to an inner generic implementation, mData, which holds the field schema, the
' records and the cursor. Nothing works until SAFConnect is assigned, because that setter creates
' mData, makes this wrapper its parent and builds the schema through InitFields. Until then mData
' is Nothing and any forwarding member throws. Local logic covers a few things: the Attributes
' getter answers some attributes itself, Execute can build default parameters, and the Field
' setter can route dotted names such as "LINK.FIELD" into a linked object.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' COM clients create the class by the ProgId below and see only ISAFObject as its default
''' interface, since ClassInterfaceType.None suppresses an automatic class interface; all members
''' are Private and reachable only through that interface.
''' </summary>
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("VPBalanceDoc_NET.VPBalanceDoc")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class VPBalanceDoc
#Region "ISAFObject implementation"
  Implements ISAFObject

  ''' <summary>
  ''' Set only through the SAFConnect property; it supplies both the inner implementation and the
  ''' factory for new parameter objects used by Execute and the server-queries attribute.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Created once, in the SAFConnect setter, from the connection; every record, cursor and schema
  ''' operation of this wrapper ends up here.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Starts empty and is only written by IsValid when validation fails; read back through the
  ''' attrErrorDescription attribute.
  ''' </summary>
  Private mErrorDescription As String = ""
  ''' <summary>
  ''' Only stored and returned by the Parent property; it is not passed on to mData, whose own
  ''' Parent is this wrapper.
  ''' </summary>
  Private mParent As ISAFObject

  ''' <summary>
  ''' When the caller passes no params, a fresh object is made from the connection, and a nonzero
  ''' pID is stored under the "ID" entry with the extra key "1". Because params is ByRef, the caller
  ''' gets that new object back. Example: Execute("X", , 42) sends new params holding 42, but
  ''' Execute("X", p, 42) sends p untouched and 42 is ignored. A pID of 0 gives empty params.
  ''' </summary>
  Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) Implements ISAFObject.Execute
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams()
      If (pID <> 0) Then
        ParamsValue(params, "ID", "1") = pID
      End If
    End If

    ' Whatever the inner implementation returns for the named command is passed back unchanged.
    Return mData.Execute(name, params)
  End Function

#Region "Class specific implementation"
#Region "Field definitions"
  ''' <summary>
  ''' Defines the full column set of the object, one newField/configure/Add block per column, and
  ''' finally sets the base query. It is called only from the SAFConnect setter, on the first
  ''' connection.
  ''' </summary>
  Private Sub InitFields()
    Dim fields As ISAFFields = mData.Fields
    ' Clearing first means the definitions below are the only ones, even if the inner object
    ' arrived with fields already present.
    fields.Clear()
    Dim field As ISAFField

    ' ID is the clustered primary key; the server-queries attribute reports the same column under
    ' its "Clustered" and "Primary" entries.
    field = fields.newField()
    With field
      .Name = "ID" : .FType = SAFDataType.attInteger
      .Attributes(ISAFFieldAttributeEnum.attrClustered) = True
      .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
      .IndexType = IndexTypeEnum.idxTypeClustered
    End With
    fields.Add(field)


    ' SYS_FLAGS is a single byte but is also marked with the primary-key attribute, like the other
    ' ID columns below.
    field = fields.newField()
    With field
      .Name = "SYS_FLAGS" : .FType = SAFDataType.attByte
      .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
    End With
    fields.Add(field)


    ' From here the money columns come in triples: a plain amount, a BASE and a REF variant. Every
    ' one of them carries attrServerOnly.
    field = fields.newField()
    With field
      .Name = "VPAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "VPAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "VPAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "VAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "VAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "VAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "TOTALAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "TOTALAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "TOTALAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    ' SOURCEDOCNO is one of only two required string columns, limited to 127 characters.
    field = fields.newField()
    With field
      .Name = "SOURCEDOCNO" : .FType = SAFDataType.attString : .Size = 127
      .Attributes(ISAFFieldAttributeEnum.attrRequired) = True
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    ' The two rate-difference columns are doubles rather than money, so they are stored with a
    ' different type from the amounts around them.
    field = fields.newField()
    With field
      .Name = "RATEDIFFPROFITREF" : .FType = SAFDataType.attDouble
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "RATEDIFFPROFIT" : .FType = SAFDataType.attDouble
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PROMPTDATE" : .FType = SAFDataType.attDateTime
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    ' PENALTYPERCENT is the only numeric-typed column; the penalty amounts that follow return to
    ' the money type.
    field = fields.newField()
    With field
      .Name = "PENALTYPERCENT" : .FType = SAFDataType.attNumeric
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDTOTALAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDTOTALAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDTOTALAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDPAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDPAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDPAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "PAIDAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUETOTALAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUETOTALAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUETOTALAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUEPAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUEPAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUEPAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUEAMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUEAMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)


    field = fields.newField()
    With field
      .Name = "DUEAMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    ' DOCTYPE matches SOURCEDOCNO: required, 127 characters, server-only.
    field = fields.newField()
    With field
      .Name = "DOCTYPE" : .FType = SAFDataType.attString : .Size = 127
      .Attributes(ISAFFieldAttributeEnum.attrRequired) = True
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    ' DOCSTATE holds a single character.
    field = fields.newField()
    With field
      .Name = "DOCSTATE" : .FType = SAFDataType.attString : .Size = 1
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "DOCNO" : .FType = SAFDataType.attInteger
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "DOCDATE" : .FType = SAFDataType.attDateTime
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "AMOUNT" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "AMOUNTBASE" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "AMOUNTREF" : .FType = SAFDataType.attMoney
      .Attributes(ISAFFieldAttributeEnum.attrServerOnly) = True
    End With
    fields.Add(field)

    ' This foreign key is updatable and gets a non-unique index. The server-queries attribute
    ' publishes it as I_VPBalanceDoc_IDVPBALANCEDEBT, so renaming the column means changing both
    ' places.
    field = fields.newField()
    With field
      .Name = "IDVPBALANCEDEBT" : .FType = SAFDataType.attInteger
      .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
      .Attributes(ISAFFieldAttributeEnum.attrUpdate) = True
      .IndexType = IndexTypeEnum.idxTypeMultiple
    End With
    fields.Add(field)

    ' Same indexing as IDVPBALANCEDEBT, published as I_VPBalanceDoc_IDGDOCUMENT.
    field = fields.newField()
    With field
      .Name = "IDGDOCUMENT" : .FType = SAFDataType.attInteger
      .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
      .Attributes(ISAFFieldAttributeEnum.attrUpdate) = True
      .IndexType = IndexTypeEnum.idxTypeMultiple
    End With
    fields.Add(field)

    ' The company, currency and user keys below are updatable but set no IndexType, which is why
    ' the server-queries attribute lists no index for them.
    field = fields.newField()
    With field
      .Name = "IDGRCOMPANY" : .FType = SAFDataType.attInteger
      .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
      .Attributes(ISAFFieldAttributeEnum.attrUpdate) = True
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "IDGRCURRENCY" : .FType = SAFDataType.attInteger
      .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
      .Attributes(ISAFFieldAttributeEnum.attrUpdate) = True
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "IDSAFUSER" : .FType = SAFDataType.attInteger
      .Attributes(ISAFFieldAttributeEnum.attrPrimaryKey) = True
      .Attributes(ISAFFieldAttributeEnum.attrUpdate) = True
    End With
    fields.Add(field)

    ' Object link to one VPBALANCEDEBT record. The <?> in "ID=<?>" is filled from this record's
    ' IDVPBALANCEDEBT column, as the LinkProperty pair (Name "ID", Value "IDVPBALANCEDEBT") maps
    ' the target column to the local one.
    field = fields.newField()
    With field
      .Name = "VPBALANCEDEBT" : .FType = SAFDataType.attObject
      .LinkObject = "VPBALANCEDEBT"
      .LinkAttributes = LinkAttributeEnum.erObject + LinkAttributeEnum.erProperty
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDVPBALANCEDEBT"
      End With
    End With
    fields.Add(field)

    ' Reverse link: the vouchers whose IDVPBALANCEDOC equals this record's ID. It uses erMember
    ' instead of erObject, matching the cascade-delete entry for VPBalanceVoucher returned by the
    ' Attributes getter.
    field = fields.newField()
    With field
      .Name = "VPBALANCEVOUCHER" : .FType = SAFDataType.attObject
      .LinkObject = "VPBALANCEVOUCHER"
      .LinkAttributes = LinkAttributeEnum.erMember + LinkAttributeEnum.erProperty
      .LinkQuery = "IDVPBALANCEDOC=<?>"
      With .LinkProperty
        .Name = "IDVPBALANCEDOC"
        .Value = "ID"
      End With
    End With
    fields.Add(field)

    ' GDOCUMENT, GRCOMPANY, GRCURRENCY and SAFUSER below follow the same single-object pattern as
    ' VPBALANCEDEBT, each keyed by its matching ID column.
    field = fields.newField()
    With field
      .Name = "GDOCUMENT" : .FType = SAFDataType.attObject
      .LinkObject = "GDOCUMENT"
      .LinkAttributes = LinkAttributeEnum.erObject + LinkAttributeEnum.erProperty
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGDOCUMENT"
      End With
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "GRCOMPANY" : .FType = SAFDataType.attObject
      .LinkObject = "GRCOMPANY"
      .LinkAttributes = LinkAttributeEnum.erObject + LinkAttributeEnum.erProperty
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGRCOMPANY"
      End With
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "GRCURRENCY" : .FType = SAFDataType.attObject
      .LinkObject = "GRCURRENCY"
      .LinkAttributes = LinkAttributeEnum.erObject + LinkAttributeEnum.erProperty
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGRCURRENCY"
      End With
    End With
    fields.Add(field)

    field = fields.newField()
    With field
      .Name = "SAFUSER" : .FType = SAFDataType.attObject
      .LinkObject = "SAFUSER"
      .LinkAttributes = LinkAttributeEnum.erObject + LinkAttributeEnum.erProperty
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDSAFUSER"
      End With
    End With
    fields.Add(field)
    ' The base query is set after all fields exist; it can be replaced later through the Query
    ' property.
    mData.Query = "SELECT * FROM VPBALANCEDOC"
  End Sub
#End Region

#Region "ISAFObject standard implementation"
  ''' <summary>
  ''' A fixed type name for this object, independent of the ProgId.
  ''' </summary>
  Private ReadOnly Property ISAFObjectSAFType() As String Implements ISAFObject.SAFType
    Get
      Return "VPBalanceDoc"
    End Get
  End Property

  ''' <summary>
  ''' From here most cursor and editing members forward straight to mData and return its result
  ''' unchanged.
  ''' </summary>
  Private Function ISAFObjectInit() As Boolean Implements ISAFObject.Init
    Return mData.Init()
  End Function

  Private Function ISAFObjectAddNew() As Boolean Implements ISAFObject.AddNew
    Return mData.AddNew()
  End Function

  ''' <summary>
  ''' Update adds nothing of its own; the result of the inner update is returned as is.
  ''' </summary>
  Private Function ISAFObjectUpdate() As Boolean Implements ISAFObject.Update

    Dim retval As Boolean
    retval = mData.Update()

    Return retval
  End Function

  Private Function ISAFObjectCancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate()
  End Function

  Private Function ISAFObjectDelete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete()
  End Function

  ''' <summary>
  ''' The offset and optional starting bookmark go to the inner cursor unchanged.
  ''' </summary>
  Private Function ISAFObjectMove(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Private Function ISAFObjectFirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec()
  End Function

  Private Function ISAFObjectLastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec()
  End Function

  Private Function ISAFObjectPrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec()
  End Function

  Private Function ISAFObjectNextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec()
  End Function

  Private ReadOnly Property ISAFObjectCount() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count()
    End Get
  End Property

  ''' <summary>
  ''' The three flags are forwarded with the same defaults the interface declares.
  ''' </summary>
  Private Function ISAFObjectRequery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function ISAFObjectFind(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  Private Function ISAFObjectChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property ISAFObjectLinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  ''' <summary>
  ''' rows defaults to -1 and is passed on as is, together with the optional start, field list and
  ''' bookmark flag.
  ''' </summary>
  Private Function ISAFObjectGetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property ISAFObjectFields() As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Reads go straight to the inner field; writes choose one of three routes described in the
  ''' setter.
  ''' </summary>
  Private Property ISAFObjectField(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      'If field is set to a reference, simply put the fieldname. So coding
      '  OBJECT(fieldname) = value
      'is the same as writing
      '  OBJECT.field(fieldname) = value
      '
      'Please code
      '  OBJECT.field(fieldname) = value.field(fieldname)
      'for setting a field to a reference
      If IsReference(value) AndAlso Not (TypeOf value Is String) Then
        ' Non-string object references are checked first, so a reference is stored directly even
        ' when the name contains a dot.
        mData.Field(pIndex) = value
      ElseIf InStr(1, pIndex, ".") > 0 Then
        'so this should put the value into a linked object.
        mData.Attributes(ISAFObjectAttributeEnum.attrCreateLink) = True
        Dim dot As Integer, link As ISAFObject

        ' The name is split at the first dot only. Example: "GRCOMPANY.NAME" has its dot at
        ' position 10, so Left(…, 9) gives "GRCOMPANY" and Mid(…, 11) gives "NAME". A name with
        ' further dots passes the remainder, dots included, to the linked object.
        dot = InStr(1, pIndex, ".")
        ' The field named by the prefix must hold an object that implements ISAFObject, because it
        ' is assigned to an ISAFObject variable.
        link = mData.Field(Left(pIndex, dot - 1))
        link.Field(Mid(pIndex, dot + 1)) = value

      Else
        ' Plain names and non-reference values are written directly to the inner field.
        mData.Field(pIndex) = value
      End If
    End Set
  End Property

  Private Property ISAFObjectOrder() As String Implements ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(ByVal value As String)
      mData.Order = value
    End Set
  End Property

  Private Property ISAFObjectFilter() As String Implements ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal value As String)
      mData.Filter = value
    End Set
  End Property

  ''' <summary>
  ''' Initially holds the query set at the end of InitFields.
  ''' </summary>
  Private Property ISAFObjectQuery() As String Implements ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(ByVal value As String)
      mData.Query = value
    End Set
  End Property

  Private ReadOnly Property ISAFObjectBOF() As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  Private ReadOnly Property ISAFObjectEOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  ''' <summary>
  ''' On failure, the inner error description is copied into mErrorDescription, so a later read of
  ''' attrErrorDescription on this wrapper reports why validation failed. A valid record, or a
  ''' cursor at EOF, yields True.
  ''' </summary>
  Private ReadOnly Property ISAFObjectIsValid() As Boolean Implements ISAFObject.IsValid
    Get
      Dim retval As Boolean
      retval = mData.IsValid
      If Not retval Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.attrErrorDescription)
        Return False
      End If
      If mData.EOF Then Return True
      Return retval
    End Get
  End Property

  Private Property ISAFObjectBookmark() As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal value As Object)
      mData.Bookmark = value
    End Set
  End Property

  ''' <summary>
  ''' Six attributes are answered here without consulting mData; every other index is forwarded.
  ''' </summary>
  Private Property ISAFObjectAttributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        ' A fresh params object describes the indexes the server should maintain: ID as clustered
        ' and primary, plus one single-field index each for IDVPBALANCEDEBT and IDGDOCUMENT,
        ' matching the idxTypeMultiple fields in InitFields.
        Case ISAFObjectAttributeEnum.attrServerQueries
          Dim params As SAFParamsTypeLib.ISAFParams

          params = mSAFConnect.Parent.newISAFParams()
          ParamsValue(params, "Clustered") = "ID"
          ParamsValue(params, "Primary") = "ID"
          ParamsValue(params, "I_VPBalanceDoc_IDVPBALANCEDEBT", "Field_1") = "IDVPBALANCEDEBT"
          ParamsValue(params, "I_VPBalanceDoc_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
          Return params

        Case ISAFObjectAttributeEnum.attrCascadeDeletes
          ' Dim arr(0, 2) makes one row with three slots, indexes 0 to 2. The row names the
          ' dependent object, its column that points back to this record's ID, and a False flag.
          Dim arr(0, 2)
          arr(0, 0) = "VPBalanceVoucher"
          arr(0, 1) = "IDVPBALANCEDOC"
          arr(0, 2) = False
          Return arr

        ' This is the text captured by the last failed IsValid, or an empty string if none has
        ' failed.
        Case ISAFObjectAttributeEnum.attrErrorDescription
          Return mErrorDescription

        ' Both dirty attributes report False no matter what has been edited; the inner object's
        ' own dirty state is not consulted.
        Case ISAFObjectAttributeEnum.attrDirtyObject
          Return False

        Case ISAFObjectAttributeEnum.attrIsDirty
          Return False

        Case ISAFObjectAttributeEnum.attrLinkType
          ' A fixed value is returned rather than the inner object's.
          Return 58
        Case Else
          Return mData.Attributes(index)
      End Select

    End Get

    Set(ByVal value As Object)
      ' Both branches assign to mData in the same way, so every attribute write reaches the inner
      ' object. Attributes answered locally by the getter still read back their local values.
      If IsReference(value) AndAlso Not (TypeOf value Is String) Then
        mData.Attributes(index) = value
      Else
        mData.Attributes(index) = value

      End If
    End Set
  End Property

  Private Property ISAFObjectTag() As Object Implements ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(ByVal value As Object)
      mData.Tag = value
    End Set
  End Property

  ''' <summary>
  ''' The first assignment creates mData from the connection, gives it this wrapper as parent and
  ''' the connection, then defines the fields. Later assignments only replace mSAFConnect, while
  ''' mData keeps the connection it received first. InitFields must run after mData.SAFConnect is
  ''' set, because field creation goes through the inner object.
  ''' </summary>
  Private Property ISAFObjectSAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal value As ISAFConnect)
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()

      End If
    End Set
  End Property

  ''' <summary>
  ''' Parent is kept only on the wrapper and is not forwarded to mData.
  ''' </summary>
  Private Property ISAFObjectParent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal value As ISAFObject)
      mParent = value
    End Set
  End Property
#End Region
#End Region


#End Region

End Class
