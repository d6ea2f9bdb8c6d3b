' Defines the data object for rows of the VPIMADEOUTVOUCHER table and exposes it to COM through
' ISAFObject, forwarding nearly every call to an inner ISAFObject that the connection supplies.
' The inner object is created the first time SAFConnect is set. That step also gives it a
' back-reference to this wrapper and builds its field schema and base query through InitFields, so
' SAFConnect must be assigned before any other member is used. Field writes are routed by value
' kind, and dotted names go into linked objects. The Attributes getter answers index definitions,
' error text and some fixed flags itself and forwards everything else.
Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports System.Runtime.InteropServices
''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only
''' ISAFObject. Every member below is Private, so callers can reach them only through that
''' interface.
''' </summary>
<ProgId("VPIMadeOutVoucher_NET.VPIMadeOutVoucher")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
Public Class VPIMadeOutVoucher
    Implements ISAFObject
    ''' <summary>
    ''' Connection that creates the inner object and the ISAFParams used by Execute and by the
    ''' default-params attribute.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work. It stays Nothing until SAFConnect is first set, so any
    ''' member that dereferences it before then fails.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property and never passed to mData. mData's own parent is set to
    ''' this wrapper instead.
    ''' </summary>
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Holds the error text from the most recent failed IsValid check. The Attributes getter
    ''' returns it for SAFErrorDescription instead of asking mData.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' Forwards a named command to mData. When the caller passes no params, a new set is built and
    ''' handed back through the ByRef argument. Otherwise pID is ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is an Integer, so comparing it with Nothing compares it with 0. A pID of 0 adds
            ' no ID entry, while a pID of 57 stores 57 under "ID".
            If Not pID = Nothing Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

            Return mData.Execute(name, params)

    End Function

    ''' <summary>
    ''' Defines the column schema of mData. Clear comes first so that each run leaves exactly this
    ''' set of fields. The scalar and foreign-key columns are added before the object fields that
    ''' read them.
    ''' </summary>
    Private Sub InitFields()

        Dim field As ISAFField
        With mData.Fields
            .Clear()

            ' ID is the primary key with an ascending index. The default-params attribute also
            ' names it as the clustered and primary index.
            field = .newField
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFPKAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .IndexType = IndexTypeEnum.IndexAsc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFIntType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
            End With
            .Add(field)

            ' A wide string of up to 127 characters that is both required and carries the default
            ' attribute.
            field = .newField
            With field
                .Name = "VOUCHERSOURCENO"
                .FType = SAFDataType.SAFWideStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFDefaultAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "VOUCHERNO"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "VOUCHERDATE"
                .FType = SAFDataType.SAFDateTimeType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "ISOUTGO"
                .FType = SAFDataType.SAFBooleanType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "DOCAMOUNT"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "DOCAMOUNTBASE"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "DOCAMOUNTREF"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.SAFRequiredAttribute) = True
            End With
            .Add(field)

            ' Each foreign-key column from here to IDVPIMADEOUTDOC is not-null with a descending
            ' index. Each one gets a matching named index in the SAFDefaultParamsAttribute params.
            field = .newField
            With field
                .Name = "IDVPINVOICESMADEOUT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGDOCUMENT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDVDVOUCHER"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDVDVOUCHERROW"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDVPIMADEOUTDOC"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
                .IndexType = IndexTypeEnum.IndexDesc
            End With
            .Add(field)

            ' IDSAFUSER is a not-null foreign key with no IndexType, and it has no entry in the
            ' default index params.
            field = .newField
            With field
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.SAFNotNullAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKAttribute) = True
            End With
            .Add(field)

            ' Object fields load a linked object through LinkQuery. LinkProperty pairs the query's
            ' key name with a column of this record. For example, GRCURRENCY is paired with
            ' IDGRCURRENCY on ID.
            field = .newField
            With field
                .Name = "VPINVOICESMADEOUT"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "VPINVOICESMADEOUT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPINVOICESMADEOUT"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRCURRENCY"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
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
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GDOCUMENT"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDOCUMENT"
                End With
            End With
            .Add(field)

            ' Unlike the other links, VDVOUCHER is matched on IDREF rather than ID, and it is
            ' paired with this record's IDVDVOUCHER.
            field = .newField
            With field
                .Name = "VDVOUCHER"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "VDVOUCHER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDVDVOUCHER"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "VDVOUCHERROW"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVDVOUCHERROW"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "VPIMADEOUTDOC"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "VPIMADEOUTDOC"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPIMADEOUTDOC"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkParentAttribute
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(field)

        End With
        ' The base query is set after the fields exist. Requery and the navigation calls then work
        ' on every row of VPIMADEOUTVOUCHER until Query or Filter is changed.
        mData.Query = "SELECT * FROM VPIMADEOUTVOUCHER"

    End Sub

    ''' <summary>
    ''' Fixed type name reported to callers. It matches the class part of the ProgId.
    ''' </summary>
    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            SAFType = "VPIMadeOutVoucher"
        End Get
    End Property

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

    ''' <summary>
    ''' The offset and optional start are passed to mData unchanged. No range check is done here.
    ''' </summary>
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

    Private ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count()
        End Get
    End Property

    ''' <summary>
    ''' All three flags are forwarded unchanged, so the defaults declared here are the ones mData
    ''' receives when a caller omits them.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFirst) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The row count, start, field list and bookmark flag are forwarded as given, including the -1
    ''' default for rows.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Implements ISAFObject.Field. VB tells it apart from the other Item property, which
    ''' implements Attributes, by its String parameter type.
    ''' </summary>
    Private Property Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references are assigned with a reference set. Strings are .NET references
            ' too, so they are excluded here and written as values by the branches below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' mData is given the parent attribute before the linked object is fetched and
                ' written.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFParentAttribute, True)
                Dim pos As Integer = InStr(1, pIndex, ".")
                ' The field must hold an object that implements ISAFObject. A plain column name
                ' before the dot would fail this cast.
                Dim childObj As ISAFObject = CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                childObj.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Returns mData's result. When that result is False, mData's error description is copied into
    ''' mErrorDescription so the Attributes getter can report it.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = mData.IsValid
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            ' This point is reached only when IsValid is True, so both branches return True.
            If mData.EOF Then
                Return True
            Else
                Return IsValid
            End If
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Implements ISAFObject.Attributes. The five cases below are answered here, and any other
    ''' index is forwarded to mData.
    ''' </summary>
    Private Property Item(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case index
                ' A new params set is built on each read. It declares ID as the clustered and
                ' primary index, plus one single-field index (Field_1) for each indexed
                ' foreign-key column set up in InitFields.
                Case ISAFObjectAttributeEnum.SAFDefaultParamsAttribute
                    params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDVPINVOICESMADEO", "Field_1") = "IDVPINVOICESMADEOUT"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDGRCURRENCY", "Field_1") = "IDGRCURRENCY"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDVDVOUCHER", "Field_1") = "IDVDVOUCHER"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDVDVOUCHERROW", "Field_1") = "IDVDVOUCHERROW"
                    ParamsValue(params, "I_VPIMadeOutVoucher_IDVPIMADEOUTDOC", "Field_1") = "IDVPIMADEOUTDOC"
                    Return params
                ' This is the text captured by the last failed IsValid check, not mData's current
                ' error attribute.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFSplitAttribute
                    Return False
                Case ISAFObjectAttributeEnum.SAFQoKAttribute
                    Return False
                ' The fixed value 30 is returned for this attribute whatever mData holds.
                Case ISAFObjectAttributeEnum.SAFOrderDepthAttribute
                    Return 30
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Writes always go to mData. For the five indexes answered locally in the getter, a
            ' written value is not what the getter returns. The Set/Let split is the same as in
            ' the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this is the required first step, because the inner object and its schema are created
    ''' here.
    ''' </summary>
    Private Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' mData is created only once. Later assignments replace mSAFConnect for Execute and
            ' the default-params attribute, but mData keeps the connection it was given on the
            ' first assignment.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Gives the inner object a back-reference to this wrapper, so it can reach the
                ' overriding members here.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only in mParent and not forwarded to mData.
    ''' </summary>
    Private Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
