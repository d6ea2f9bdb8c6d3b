' Exposes a single record type to COM through the ISAFObject interface, and hands almost every
' member to an inner ISAFObject held in mData. Assigning SAFConnect is the required first call:
' the first assignment gets mData from the connection, makes this wrapper its Parent and runs
' InitFields, which builds the field list and the base query. Until then every member that touches
' mData fails with a null reference. Only a few members answer locally: Execute fills in missing
' parameters, IsValid records the inner error text, and the Attributes getter builds index and
' child-link metadata and returns fixed IsNew and IsDeleted values.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only
''' ISAFObject members. That is why every member below can be Private and still be reached through
''' the interface.
''' </summary>
<ProgId("VPIBalanceRow_NET.VPIBalanceRow"), ComVisible(True), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None)> _
Public Class VPIBalanceRow
    Implements ISAFObject

    ''' <summary>
    ''' Holds the connection from the SAFConnect setter. It supplies mData and the new parameter
    ''' sets built in Execute and in Attributes(saf_IndexInfo).
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Stays Nothing until SAFConnect is first assigned. Nearly every member below reads it without
    ''' a check.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only here and never passed to mData, whose own Parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid after a failed check and read back through
    ''' Attributes(saf_ErrorDescription). A later successful check does not reset it, so the last
    ''' failure text stays.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region " SAFObject Implementation "

    ''' <summary>
    ''' Params is ByRef, so a caller passing Nothing gets back the parameter set created here. The
    ''' empty Select Case means every name goes to mData. Example: Execute("X", Nothing, 42) builds
    ''' new params with path ID/1 = 42 and calls mData.Execute("X", params, 0).
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef Params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When the caller supplies Params, pID is ignored completely. A zero pID also leaves the
        ' new set without an ID entry.
        If Params Is Nothing Then
            Params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(Params, New String() {"ID", "1"}) = pID
        End If
        Select Case name
        End Select
        ' The id always reaches mData inside Params, never as the third argument.
        Execute = mData.Execute(name, Params, 0)
    End Function

    ''' <summary>
    ''' Clears mData.Fields and rebuilds it, so the order of the Add calls sets the field order.
    ''' SAFConnect calls it only once, when mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields = mData.Fields
        Fields.Clear()
        Dim Field As ISAFField

        '  Fields for object VPIBALANCEROW
        Field = Fields.newField
        With Field
            .Name = "ID"
            .FType = SAFDataType.t_integer
            .Attributes(ISAFFieldAttributeEnum.saf_Key) = True
            .Attributes(ISAFFieldAttributeEnum.saf_Inv) = True
            .IndexType = IndexTypeEnum.idx_Primary
        End With
        Fields.Add(Field)

        ' A string field flagged only saf_Inv, with no index and not mandatory.
        Field = Fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.t_string
            .Attributes(ISAFFieldAttributeEnum.saf_Inv) = True
        End With
        Fields.Add(Field)

        ' Starts a run of 39 double fields, through BAMOUNTREF. Each is flagged only saf_NonDB,
        ' none is key or mandatory, and each base name comes with BASE and REF variants.
        Field = Fields.newField
        With Field
            .Name = "VAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "VAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "VAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVVAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVVAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVVAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVPAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVPAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVPAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVIAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVIAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVIAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVBAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVBAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PREVBAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "PAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTVAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTVAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTVAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTPAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTPAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTPAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTIAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTIAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTIAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTFAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTFAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "LASTFAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "FAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "FAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "FAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BAMOUNT"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BAMOUNTBASE"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BAMOUNTREF"
            .FType = SAFDataType.t_double
            .Attributes(ISAFFieldAttributeEnum.saf_NonDB) = True
        End With
        Fields.Add(Field)

        ' The first of three mandatory integer ids, each with a secondary local index. Each name
        ' matches an I_VPIBalanceRow_* entry in IndexInfo and supplies the value for the link
        ' field of the same stem below.
        Field = Fields.newField
        With Field
            .Name = "IDVPIBALANCE"
            .FType = SAFDataType.t_integer
            .Attributes(ISAFFieldAttributeEnum.saf_Inv) = True
            .Attributes(ISAFFieldAttributeEnum.saf_Mandatory) = True
            .IndexType = IndexTypeEnum.idx_SecondaryLocal
        End With
        Fields.Add(Field)

        ' Same settings as IDVPIBALANCE. It feeds the GRCOMPANY link.
        Field = Fields.newField
        With Field
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.t_integer
            .Attributes(ISAFFieldAttributeEnum.saf_Inv) = True
            .Attributes(ISAFFieldAttributeEnum.saf_Mandatory) = True
            .IndexType = IndexTypeEnum.idx_SecondaryLocal
        End With
        Fields.Add(Field)

        ' Same settings again. It feeds the GDOCUMENT link.
        Field = Fields.newField
        With Field
            .Name = "IDGDOCUMENT"
            .FType = SAFDataType.t_integer
            .Attributes(ISAFFieldAttributeEnum.saf_Inv) = True
            .Attributes(ISAFFieldAttributeEnum.saf_Mandatory) = True
            .IndexType = IndexTypeEnum.idx_SecondaryLocal
        End With
        Fields.Add(Field)

        ' A link-only object field. LinkProperty pairs the linked object's ID with this row's
        ' IDVPIBALANCE, the same column named in LinkQuery "ID=<?>".
        Field = Fields.newField
        With Field
            .Name = "VPIBALANCE"
            .FType = SAFDataType.t_object
            .LinkObject = "VPIBALANCE"
            .LinkAttributes = LinkAttributeEnum.saf_LinkOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPIBALANCE"
            End With
        End With
        Fields.Add(Field)

        ' The reverse direction: the child's IDVPIBALANCEROW is paired with this row's ID, and the
        ' flags are combined with Or to make a collection with cascade update and cascade delete.
        ' This matches the single entry in Attributes(saf_ChildLinks).
        Field = Fields.newField
        With Field
            .Name = "VPIBALANCEDOC"
            .FType = SAFDataType.t_object
            .LinkObject = "VPIBALANCEDOC"
            .LinkAttributes = LinkAttributeEnum.saf_LinkCollection Or LinkAttributeEnum.saf_LinkCascadeUpdate Or LinkAttributeEnum.saf_LinkCascadeDelete
            .LinkQuery = "IDVPIBALANCEROW=<?>"
            With .LinkProperty
                .Name = "IDVPIBALANCEROW"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        ' Same link-only pattern as VPIBALANCE, keyed by IDGRCOMPANY.
        Field = Fields.newField
        With Field
            .Name = "GRCOMPANY"
            .FType = SAFDataType.t_object
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saf_LinkOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        Fields.Add(Field)

        ' Same link-only pattern, keyed by IDGDOCUMENT.
        Field = Fields.newField
        With Field
            .Name = "GDOCUMENT"
            .FType = SAFDataType.t_object
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.saf_LinkOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDOCUMENT"
            End With
        End With
        Fields.Add(Field)

        ' The base query. A later assignment to the Query property replaces it inside mData.
        mData.Query = "SELECT * FROM VPIBALANCEROW"
    End Sub

    ''' <summary>
    ''' A constant type name, independent of mData, so it works even before SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "VPIBalanceRow"
        End Get
    End Property

    ''' <summary>
    ''' From here through Fields, each member only calls the mData member of the same name with the
    ''' same arguments and returns its result unchanged. The wrapper adds no state or checks of its
    ''' own.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' start defaults to Nothing and is passed as is, so its meaning when omitted is whatever
    ''' mData.Move does with Nothing.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (member query on, not deep, not local) are applied here before the call reaches
    ''' mData.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Replaces the structure only inside mData. Calling InitFields again is the only code in this
    ''' class that rebuilds the field list built at connect time.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows = -1 and the other defaults are passed through; this wrapper does not limit or change
    ''' the returned data.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Reads mData.Fields, the collection InitFields filled.
    ''' </summary>
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData. Writes take one of three paths, depending on the value's type
    ''' and on whether pIndex contains a dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is True for String too, so the extra test sends strings down the value
            ' path along with numbers and dates. Only true object references use property
            ' assignment.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' Only the first dot is split. Example: "GRCOMPANY.X" has its dot at position 10,
                ' so Left(..., 9) gives "GRCOMPANY" and Mid(..., 11) gives "X". saf_dot_change is
                ' set on mData before the write and is not reset here.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.saf_dot_change, True)
                    Dim dotPoint As Integer
                    dotPoint = InStr(1, pIndex, ".")
                    Dim Obj As ISAFObject
                    ' The field before the dot must hold an ISAFObject, such as one of the link
                    ' fields. If it holds a scalar, this conversion fails.
                    Obj = mData.Field(Left(pIndex, dotPoint - 1))
                    Obj.Field(Mid(pIndex, dotPoint + 1)) = Value
                Else
                    ' Plain field names use let_Field, the value form of assignment, matching the
                    ' object branch above.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query pass through both ways. Setting Query overwrites the SELECT that
    ''' InitFields stored.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' A failed inner check copies mData's error text into mErrorDescription before returning
    ''' False. This is needed because the wrapper's own Attributes getter answers
    ''' saf_ErrorDescription from that field, not from mData. Every other case returns True.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim iValid As Boolean = mData.IsValid
            If (Not iValid) Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saf_ErrorDescription))
                Return False
            End If
            If (mData.EOF) Then Return True
            Return iValid
        End Get
    End Property

    ''' <summary>
    ''' Bookmark values are passed to and from mData unchanged.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers five indices locally and passes all others to mData. The setter does not
    ''' have these special cases.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal Index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case Index
                ' A new parameter set is built on every read. The index names and the fields they
                ' list must stay in step with the IndexType settings in InitFields.
                Case ISAFObjectAttributeEnum.saf_IndexInfo
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, New String() {"Clustered"}) = "ID"
                    ParamsValue(params, New String() {"Primary"}) = "ID"
                    ParamsValue(params, New String() {"I_VPIBalanceRow_IDVPIBALANCE", "Field_1"}) = "IDVPIBALANCE"
                    ParamsValue(params, New String() {"I_VPIBalanceRow_IDGRCOMPANY", "Field_1"}) = "IDGRCOMPANY"
                    ParamsValue(params, New String() {"I_VPIBalanceRow_IDGDOCUMENT", "Field_1"}) = "IDGDOCUMENT"
                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.saf_ChildLinks
                    ' Dim links(0, 2) makes one row of three columns: child type name, the child's
                    ' key field back to this row, and a False flag. Adding a child link means
                    ' enlarging the first dimension.
                    Dim links(0, 2) As Object
                    links(0, 0) = "VPIBalanceDoc"
                    links(0, 1) = "IDVPIBALANCEROW"
                    links(0, 2) = False
                    ISAFObject_Attributes = links
                Case ISAFObjectAttributeEnum.saf_ErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                ' IsNew and IsDeleted always read False here, whatever state mData is in.
                Case ISAFObjectAttributeEnum.saf_IsNew
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saf_IsDeleted
                    ISAFObject_Attributes = False
                ' All other attributes, such as saf_dot_change set by the Field setter, are read
                ' from mData.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(Index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same type split as the Field setter. Setting saf_ErrorDescription goes to
            ' mData and does not change mErrorDescription, so a read through this wrapper does not
            ' return the new value.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(Index) = Value
            Else
                mData.let_Attributes(Index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is kept in mData, not in this wrapper.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this property is what prepares the object for use. The getter returns whatever was
    ''' assigned last.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates mData and the fields. Later assignments change
            ' mSAFConnect, and with it the parameter sets built here, but mData keeps the
            ' connection it was given first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Setting Parent before InitFields means the inner object refers back to this
                ' wrapper before its fields are defined.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs after mData has its connection, so the field collection and query are set
                ' up on a connected inner object.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only in mParent. The inner object's Parent stays this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
