' Wraps a generic data object taken from the connection as a COM-visible business object for the
' VPBALANCEVOUCHER table, passing almost every ISAFObject member straight to it. SAFConnect has to
' be set before anything else, because its setter creates the inner object mData, points it back
' at this wrapper and builds the field layout; until then every other member would use a null
' mData. The layout holds plain columns plus object-typed link fields that reach related records
' by ID. Execute, Item and Att add a little behaviour of their own: default parameters,
' dotted-name assignment and some fixed attribute answers.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' With no class interface and ISAFObject as the default interface, COM clients see only the
''' ISAFObject members, and late-bound callers create the class by the ProgId below.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("VPBalanceVoucher_NET.VPBalanceVoucher")> _
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class VPBalanceVoucher
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection given through SAFConnect; its Parent acts as the factory for new parameter sets
    ''' in Execute and Att.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work for nearly every member; it stays Nothing until
    ''' SAFConnect is set for the first time.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent; nothing else in this class reads it.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Written only by IsValid when validation fails and read back through Att(sdoLastErrDesc); a
    ''' later successful IsValid does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' When no params are passed, a new set is built and, for a nonzero pID, given an ID entry;
    ''' because params is ByRef, that new set is also handed back to the caller. For example,
    ''' Execute("X", , 42) builds params with ID = 42 and calls mData.Execute("X", params, 0); pID
    ''' itself is never forwarded, and the third argument is always 0.
    ''' </summary>
    Public Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is an Integer tested as a Boolean, so any nonzero value, negative ones included,
            ' adds the ID entry and 0 skips it.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The Select Case has no branches, so no command name is handled here and every name
        ' reaches mData.Execute. Under Option Compare Text, any Case added later would match names
        ' without regard to case.
        Select Case name
        End Select
        Return mData.Execute(name, params, 0)
    End Function

#Region "Initialization register declaration of fields"
    ''' <summary>
    ''' Builds the inner object's field list in a fixed order and then sets its base query.
    ''' SAFConnect calls it once, right after mData is created, so mData must exist before it runs.
    ''' </summary>
    Private Sub InitFields()
        Dim fd As SAFTypeLibNET.ISAFField
        Dim fds As SAFTypeLibNET.ISAFFields
        fds = mData.Fields
        ' Clearing first means a second run would rebuild the list instead of adding duplicate
        ' fields.
        fds.Clear()
        ' Each field follows the same pattern: newField creates an unattached field, the With
        ' block configures it, and fds.Add puts it in the list. fd is then reused for the next
        ' field.
        fd = fds.newField
        With fd
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            ' ID is the only key field. It is flagged as changed and given a general index, and it
            ' is not marked editable.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.sdGeneral
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            ' SYS_FLAGS is marked only as changed, not editable.
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.sdInt16
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            ' The six amount fields that follow are all currency and editable.
            .Name = "AMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.sdCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "AMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.sdCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "AMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.sdCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "DOCAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.sdCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "DOCAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.sdCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "DOCAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.sdCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            ' ISOUTGO is a single editable character field.
            .Name = "ISOUTGO"
            .FType = SAFTypeLibNET.SAFDataType.sdChar
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "VOUCHERDATE"
            .FType = SAFTypeLibNET.SAFDataType.sdDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "VOUCHERNO"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            ' VOUCHERSOURCENO is the only required field and the only one with a size, 127.
            .Name = "VOUCHERSOURCENO"
            .FType = SAFTypeLibNET.SAFDataType.sdString
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaRequired) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaEditable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            ' The ID foreign-key columns are changed and searchable but not editable. The ones
            ' given an sdSingle index (IDVPBALANCEDOC, IDGDOCUMENT, IDVDVOUCHER, IDVDVOUCHERROW)
            ' match the single-field indexes reported by Att(sdoDefaultEditParams).
            .Name = "IDVPBALANCEDEBT"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "IDVPBALANCEDOC"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.sdSingle
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "IDGDOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.sdSingle
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "IDGRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "IDGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "IDSAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "IDVDVOUCHER"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.sdSingle
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "IDVDVOUCHERROW"
            .FType = SAFTypeLibNET.SAFDataType.sdInt32
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaChanged) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.sdaSearchable) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.sdSingle
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            ' Each object-typed field names a target type in LinkObject and carries a query with a
            ' <?> placeholder. LinkProperty pairs the target column (Name) with this object's
            ' foreign-key field (Value); here it pairs target ID with IDVPBALANCEDEBT.
            .Name = "VPBALANCEDEBT"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "VPBALANCEDEBT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPBALANCEDEBT"
            End With
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "VPBALANCEDOC"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "VPBALANCEDOC"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPBALANCEDOC"
            End With
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "GDOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDOCUMENT"
            End With
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "GRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "GRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "SAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "VDVOUCHER"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "VDVOUCHER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            ' VDVOUCHER is the only link that matches on the target's IDREF column instead of ID.
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDVDVOUCHER"
            End With
        End With
        fds.Add(fd)
        fd = fds.newField
        With fd
            .Name = "VDVOUCHERROW"
            .FType = SAFTypeLibNET.SAFDataType.sdObject
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.slaSimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVDVOUCHERROW"
            End With
        End With
        fds.Add(fd)
        ' Base query of the object, set after the fields exist. Filter, Order and Requery act
        ' through mData on top of it, and the Query property can replace it.
        mData.Query = "SELECT * FROM VPBALANCEVOUCHER"
    End Sub
#End Region


    Public ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Fixed type name reported to callers, whatever the connection is.
            SAFType = "VPBalanceVoucher"
        End Get
    End Property

    Public Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' Init and the navigation and edit members below only pass the call to mData and return
        ' its result.
        Return mData.Init()
    End Function

    Public Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Named UpdateBatch here but implements ISAFObject.Update, so COM and interface callers reach
    ''' it as Update.
    ''' </summary>
    Public Function UpdateBatch() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        UpdateBatch = mData.Update()
    End Function

    Public Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Public Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ' start stays Nothing when omitted and is passed on unchanged, so mData decides what a
        ' missing start position means.
        Return mData.Move(off, start)
    End Function

    Public Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Public Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Public Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Public Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Public ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ' All three options are forwarded with the same defaults the interface declares.
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.sdFindStart) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Public Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Public ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ' rows = -1 is the default and is passed through as is.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Public ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Default property that implements ISAFObject.Field, so obj("NAME") reads and writes fields.
    ''' Reads go straight to mData; writes are sent down one of three paths based on the value and
    ''' the name.
    ''' </summary>
    Default Public Property Item(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
#Disable Warning BC42016 ' Conversie van Type Object na Type String
        Get
            Return mData.Field(pIndex)
        End Get
#Enable Warning BC42016 ' Conversie van Type Object na Type String
        Set(ByVal value)
            ' IsReference is also True for String, so strings are excluded on purpose here. Object
            ' references are assigned through the Field property, while strings and other values
            ' take the let_Field path below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Clustered requery is switched on in mData before the linked object is read and
                ' is not switched off afterwards.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.sdoClusteredRequery, True)
                Dim i As Integer
                i = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim o As SAFTypeLibNET.ISAFObject
                ' The part before the dot must name an object-typed field. A plain column or an
                ' empty link makes the conversion or the following Field call throw.
                o = mData.Field(Left$(pIndex, i - 1))
                o.Field(Mid$(pIndex, i + 1)) = value
            Else
                ' Values for names without a dot are set by value directly on mData.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter, Query, BOF, EOF and Bookmark hold no state here; each getter and setter uses
    ''' mData.
    ''' </summary>
    Public Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Public Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Public Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Public ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' When mData reports invalid, its last error description is copied into
            ' mErrorDescription so that Att(sdoLastErrDesc) can return it, and Exit Property
            ' returns False.
            IsValid = mData.IsValid
            If Not IsValid Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.sdoLastErrDesc)
                Exit Property
            End If
            ' After the failure check IsValid is already True, so both the EOF branch and the
            ' final Return give True.
            If mData.EOF Then Return True
            Return IsValid
        End Get
    End Property

    Public Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Four attributes are answered here and all others come from mData. The setter, however,
    ''' always writes to mData, so setting one of the locally answered attributes does not change
    ''' what the getter returns for it.
    ''' </summary>
    Public Property Att(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
#Disable Warning BC42016 ' Conversie van Type Object na Type SAFParamsTypeLib.ISAFParams
#Disable Warning BC42016 ' Conversie van Type Object na Type String
#Disable Warning BC42016 ' Conversie van Type Object na Type Boolean
#Disable Warning BC42016 ' Conversie van Type Object na Type SAFTypeLibNET.SAFActiveStatusEnum
        Get
            Select Case index
                ' Builds a new parameter set on every call that describes the table's indexes.
                ' Clustered and Primary are on ID, there is a two-field index on IDVPBalanceDebt
                ' plus IDGDocument, and there are single-field indexes on the four IDs flagged
                ' sdSingle in InitFields.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sdoDefaultEditParams
                    Att = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(Att, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(Att, "I_VPBalanceVoucher_IDVPBalanceDebt_ID", "Field_1") = "IDVPBalanceDebt"
                    SAFServFunctions.ParamsValue(Att, "I_VPBalanceVoucher_IDVPBalanceDebt_ID", "Field_2") = "IDGDocument"
                    SAFServFunctions.ParamsValue(Att, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(Att, "I_VPBalanceVoucher_IDVPBALANCEDOC", "Field_1") = "IDVPBALANCEDOC"
                    SAFServFunctions.ParamsValue(Att, "I_VPBalanceVoucher_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
                    SAFServFunctions.ParamsValue(Att, "I_VPBalanceVoucher_IDVDVOUCHER", "Field_1") = "IDVDVOUCHER"
                    SAFServFunctions.ParamsValue(Att, "I_VPBalanceVoucher_IDVDVOUCHERROW", "Field_1") = "IDVDVOUCHERROW"
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sdoLastErrDesc
                    ' Returns the text saved by the last failing IsValid call, or the initial
                    ' value if none has failed yet.
                    Att = mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sdoIsReadOnly
                    ' The object always reports itself as neither read-only nor write-only,
                    ' whatever mData holds.
                    Att = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sdoIsWriteOnly
                    Att = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.sdoEditType
                    ' The edit type is fixed at 70 and is not taken from mData.
                    Att = 70
                Case Else
                    Att = mData.Attributes(index)
            End Select
        End Get
#Enable Warning BC42016 ' Conversie van Type Object na Type SAFTypeLibNET.SAFActiveStatusEnum
#Enable Warning BC42016 ' Conversie van Type Object na Type Boolean
#Enable Warning BC42016 ' Conversie van Type Object na Type String
#Enable Warning BC42016 ' Conversie van Type Object na Type SAFParamsTypeLib.ISAFParams
        Set(ByVal value)
            ' Uses the same reference-versus-value split as Item. Objects other than strings go
            ' through the Attributes property, and everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Public Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ' Tag is stored on mData, not on this wrapper.
            Return mData.Tag
        End Get
        Set(ByVal value)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The connection field is replaced on every set, but mData is created and set up only on the
    ''' first set. Later calls neither rebuild the fields nor pass the new connection to mData.
    ''' </summary>
    Public Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The connection supplies the generic inner object that all delegation goes to.
                mData = mSAFConnect.GetISAFObjectImpl
                ' Making this wrapper the inner object's parent lets mData call back into it
                ' rather than into itself.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Must come after mData is created, because InitFields writes to mData.Fields and
                ' mData.Query.
                InitFields()
            End If
        End Set
    End Property

    Public Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            ' Only stored; setting it does not change mData.Parent, which stays pointed at this
            ' wrapper.
            mParent = Value
        End Set
    End Property
End Class
