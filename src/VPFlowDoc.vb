Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None, COM clients see only ISAFObject. The ProgId is the name used for
''' late-bound creation, so changing it affects every caller that creates the object by name.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("VPFlowDoc_NET.VPFlowDoc")> _
Public Class VPFlowDoc
    Implements ISAFObject

    Private mSAFConnect As ISAFConnect
    Private mData As ISAFObject        'data of object
    Private mParent As ISAFObject 'parent of this object
    Private mErrorDescription As String = ""



    ''' <summary>
    ''' params is ByRef. When the caller passes Nothing, a new set is created from the connection
    ''' and handed back through the argument. pID is applied only to that new set and only when it
    ''' is not 0. A caller-supplied set never receives pID. Every name goes to mData, because no
    ''' command is handled locally.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef [params] As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If [params] Is Nothing Then
            [params] = mSAFConnect.Parent.newISAFParams()
            If Not pID = 0 Then
                SAFServFunctions.ParamsValue([params], "ID") = pID
            End If
        End If

        Select Case name
            Case Else
                Return mData.Execute(name, [params])
        End Select
    End Function

    ''' <summary>
    ''' This runs only from the SAFConnect setter, once mData exists. Clear prevents duplicate
    ''' fields if it runs again. Add order fixes the field order. Because ID comes first, Find with
    ''' "=value" searches ID when no default attribute is defined.
    ''' </summary>
    Private Sub InitFields()
        Dim pField As ISAFField

        With mData.Fields
            .Clear()
            'create fields
            pField = .newField
            With pField
                ' ID is read-only and uniquely indexed, and it is the key that every link query
                ' below matches against.
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.Retrieve) = True
                .IndexType = IndexTypeEnum.IT_UNIQUE
            End With
            .Add(pField)

            'create fields
            pField = .newField
            With pField
                ' SYS_FLAGS is retrieved but has no index and is not read-only.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.Retrieve) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "ISOUTGO"
                .FType = SAFDataType.SAFBoolean
                ' ISOUTGO, DOCTYPE and the three amounts carry SuccesiveDepend, while the ID
                ' fields do not.
                .Attributes(ISAFFieldAttributeEnum.SuccesiveDepend) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "DOCTYPE"
                .FType = SAFDataType.SAFText
                ' DOCTYPE text is limited to 127 characters.
                .Size = 127
                ' DOCTYPE is the only field marked Persist.
                .Attributes(ISAFFieldAttributeEnum.Persist) = True
                .Attributes(ISAFFieldAttributeEnum.SuccesiveDepend) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SuccesiveDepend) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SuccesiveDepend) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SuccesiveDepend) = True
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "IDVPFLOWROW"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.Retrieve) = True
                ' The link columns may be Null, so a document can exist without a flow row,
                ' general document or flow.
                .Attributes(ISAFFieldAttributeEnum.CanBeNull) = True
                .IndexType = IndexTypeEnum.IT_NON_UNIQUE
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "IDGDOCUMENT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.Retrieve) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeNull) = True
                .IndexType = IndexTypeEnum.IT_NON_UNIQUE
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "IDVPFLOW"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.Retrieve) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeNull) = True
                .IndexType = IndexTypeEnum.IT_NON_UNIQUE
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "VPFLOWROW"
                .FType = SAFDataType.SAFObject
                ' LinkQuery "ID=<?>" is filled from the local column named in LinkProperty.Value,
                ' here IDVPFLOWROW. Renaming that column means changing this value and the index
                ' params in Attributes.
                .LinkObject = "VPFLOWROW"
                ' The linked record is read-only through this field. Only IDVPFLOWROW itself is
                ' edited.
                .LinkAttributes = LinkAttributeEnum.LA_ReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPFLOWROW"
                End With
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "GDOCUMENT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GDOCUMENT"
                ' GDOCUMENT resolves through IDGDOCUMENT in the same way as VPFLOWROW.
                .LinkAttributes = LinkAttributeEnum.LA_ReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDOCUMENT"
                End With
            End With
            .Add(pField)

            pField = .newField
            With pField
                .Name = "VPFLOW"
                .FType = SAFDataType.SAFObject
                .LinkObject = "VPFLOW"
                ' VPFLOW resolves through IDVPFLOW in the same way.
                .LinkAttributes = LinkAttributeEnum.LA_ReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPFLOW"
                End With
            End With
            .Add(pField)

            'initial query
            mData.Query = "SELECT * FROM VPFLOWDOC"
        End With
    End Sub
    Private ReadOnly Property iSAFObject_Type() As String Implements ISAFObject.SAFType
        Get
            ' This type name is fixed and independent of the table used in the initial query.
            iSAFObject_Type = "VPFlowDoc"
        End Get
    End Property


    Private Function iSAFObject_Init() As Boolean Implements ISAFObject.Init
        iSAFObject_Init = mData.Init()
    End Function

    Private Function iSAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        iSAFObject_AddNew = mData.AddNew()
    End Function


    '    '@DESCRIPTION Requests to switch from editing or adding mode to passive (read-only) mode.
    '    '    Fields with default values and values in calculated fields are being refreshed.
    '    '    The new values will not be saved in the back-end database until the changes
    '    '    are committed to the database by calling [Update] method.
    Private Function iSAFObject_Update() As Boolean Implements ISAFObject.Update
        iSAFObject_Update = mData.Update()
    End Function


    '    '@DESCRIPTION Requests to restore a previous version of data for the current record before
    '    '    the editing or adding mode starts. If the value of corresponding property
    '    '    [Attribute] for the error number ERR_OBJ_SAVE_BLOCKED is true,
    '    '    a specific error event is raised with description text about the errors encountered in
    '    '    checking/refreshing/saving the new record data.
    '    '@RETURNS Returns True if the function succeeds or False if it fails;
    '    '    Property [Attribute] will provide the description text for the error number ERR_OBJ_SAVE_BLOCKED.
    Private Function iSAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        iSAFObject_CancelUpdate = mData.CancelUpdate()
    End Function


    '    '@DESCRIPTION Deletes the current record in the underlying recordset.
    '    '    The metod may cause an error if the record is already deleted.
    '    '@RETURNS Returns True if the function succeeds or False if it fails;
    '    '   Properties [Attribute] or [Errors] collection will
    '    '   provide the description text for at least one error number encountered during the operation.
    Private Function iSAFObject_Delete() As Boolean Implements ISAFObject.Delete
        iSAFObject_Delete = mData.Delete()
    End Function


    '    '@DESCRIPTION Changes current record position with the number of records identified by the
    '    '    parameter [off] in the underlying recordset.
    '    '@ARGS off Specifies the number of records to move.
    '    '    [param start] Reference point for moving the record pointer, used when
    '    '    [param off] is not zero.
    '    '        If this parameter is Nothing, the default start point will be the
    '    '        current position of the record pointer in the underlying recordset.
    '    '@RETURNS Returns True if the function succeeds or False if it fails.
    Private Function iSAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        iSAFObject_Move = mData.Move(off, start)
    End Function


    '    '@DESCRIPTION Moves record pointer to the first record in the underlying recordset.
    '    '@RETURNS Returns True if the function succeeds or False if it fails.
    Private Function iSAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        iSAFObject_FirstRec = mData.FirstRec()
    End Function


    '    '@DESCRIPTION Moves record pointer to the last record in the underlying recordset.
    '    '@RETURNS Returns True if the function succeeds or False if it fails.
    Private Function iSAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        iSAFObject_LastRec = mData.LastRec()
    End Function


    Private Function iSAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        iSAFObject_PrevRec = mData.PrevRec()
    End Function


    '    '@DESCRIPTION Moves record pointer to the next record in the underlying recordset.
    '    '@RETURNS Returns True if the function succeeds or False if it fails.
    Private Function iSAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        iSAFObject_NextRec = mData.NextRec()
    End Function


    '    '@DESCRIPTION Specifies the total number of records loaded in this object's recordset.
    Private ReadOnly Property iSAFObject_DCount() As Integer Implements ISAFObject.Count
        Get
            iSAFObject_DCount = mData.Count
        End Get
    End Property


    ''' <summary>
    ''' By default, member queries run, deep requery is off, and the query is not local.
    ''' </summary>
    Private Function iSAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        iSAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function


    '    '@DESCRIPTION The method finds the first recordset row for which the object attribute's
    '    '    value is equal to the parameter vFind.
    '    '    If no coincidence is found, the current record remains unchanged.
    '    '    The method uses only one object attribute at time, specified in vFind as follows:
    '    '    attributeName1=value or =value.
    '    '    The second form assumes that the default attribute for the current object
    '    '    will be used in the search; if the default attribute is not defined,
    '    '    the first field in the collection of the current object is being used by default.
    '    '@ARGS vFind String specifying attribute name and value or simply value to find in the recordset.
    '    '    direction Direction of finding; if not specified, the method will search forward.
    '    '@RETURNS Returns True if the search is successful; otherwise the method returns False,
    '    '    meaning that the current record has not been changed.
    Private Function iSAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FirstForward) As Boolean Implements ISAFObject.Find
        iSAFObject_Find = mData.Find(vFind, direction)
    End Function


    Private Function iSAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        iSAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    '    '@DESCRIPTION Defines the query which is used for retrieving new records in one-to-many relations.
    Private ReadOnly Property iSAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            iSAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property


    '@NEXTACTION
    '@DESCRIPTION Returns a Varriant containing an array whose first dimension represents number
    '    of rows and the second dimension corresponds to the number of columns.
    '    The number of columns, their order and their names in the array
    '    correspond to the ordered field list specified in fields. The method retrieves the portion
    '    of data from the current object's recordset from the current position of
    '    the record pointer to the indicated row number.
    '@RETURNS Returns a Varriant containing in the first dimension the number of records and in the
    '    second dimension the requested properties of the object. If the recordset is empty,
    '    the method returns an empty Variant. The method fails when an error occurs during
    '    the data retrieval process. The properties [Attribute] or [Errors] collection will
    '    provide details of the error encountered in this case.
    '@REMARKS The GetRows method always retrieves data starting with the current row when called.
    Private Function iSAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' rows = -1 and Nothing for start and fields are passed straight through, so the defaults
        ' are those of mData.
        iSAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    '    '@DESCRIPTION Specifies the collection of fields defining the current object.
    Private ReadOnly Property iSAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            iSAFObject_Fields = mData.Fields
        End Get
    End Property


    '    '@DESCRIPTION Specifies the current field defined on this object, identified
    '    '    by the value of the referred index.
    '    '@IDX pIndex Specifies the current field identified by a numerical index or field name.
    Private Property iSAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            iSAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are handed to mData.Field as they are. A dotted
            ' name splits at the first dot only. For example, "VPFLOWROW.AMOUNT" gives lDot = 10,
            ' sets "AMOUNT" on the VPFLOWROW object, and leaves OA_DEEP switched on. An object
            ' value with a dotted name still takes this first branch and is not split.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.OA_DEEP, True)
                Dim lDot As Integer = InStr(1, pIndex, ".")
                ' The part before the dot must name an SAFObject field, such as VPFLOWROW,
                ' GDOCUMENT or VPFLOW. For any other field the cast fails. With "A.B.C", the
                ' linked object receives "B.C".
                With CType(mData.Field(Left(pIndex, lDot - 1)), ISAFObject)
                    .Field(Mid(pIndex, lDot + 1)) = value
                End With
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    '    '@DESCRIPTION Specifies a string containing ordering clause for the current object.
    Private Property iSAFObject_Order() As String Implements ISAFObject.Order
        Get
            iSAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    '    '@DESCRIPTION Specifies the filter to be applied in the underlying recordset.
    Private Property iSAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            iSAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    '    '@DESCRIPTION Specifies the query string used to refresh data related to the current object.
    Private Property iSAFObject_Query() As String Implements ISAFObject.Query
        Get
            iSAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property


    '    '@DESCRIPTION Specifies whether the current record in the recordset is the first one.
    '    '    If the value is True means that the record pointer position in the recordset is
    '    '    immediately BEFORE the first row of the records set, and no current record is set.
    Private ReadOnly Property iSAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            iSAFObject_BOF = mData.BOF
        End Get
    End Property


    '    '@DESCRIPTION Specifies whether the current record is positioned after the last record of the
    '    '    current recordset. A value of True means that the record pointer is immediately
    '    '    AFTER the last row of the records set, and no current record is set.
    Private ReadOnly Property iSAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            iSAFObject_EOF = mData.EOF
        End Get
    End Property


    '    '@DESCRIPTION Specifies whether the data of the current object are consistent.
    '    '    The validation is triggered by the "Valid" event, which is acknowledged by all fields
    '    '    defined in the objects's collection. If the validation fails, a specific error
    '    '    event will be raised for each discovered inconsistency.
    '    '    During validation check-up, the current object's bookmark is not invalidated,
    '    '    and the pointer in the underlying recordset remains on the same position.
    Private ReadOnly Property iSAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Falling out of the Get returns this assigned value.
            iSAFObject_IsValid = mData.IsValid
            If Not iSAFObject_IsValid Then
                'get the description message
                mErrorDescription = mData.Attributes(37)
                Return False
            End If
            'IsValid does not work if EOF is true
            If mData.EOF Then
                Return True
            End If
        End Get
    End Property


    '    '@DESCRIPTION Specifies a bookmark identifying the current record in object's recordset.
    '    '    Since the property is loaded at first time after adding a child object to a parent object,
    '    '    the bookmark will take values in a range specific to each particular object.
    '    '    In concordance with this, returning a value to the caller will follow the same convention:
    '    '    - if the current object is part of a set of objects (childs) defined in a parent object,
    '    '      the bookmark value returned to the caller in case of multiple rows will be relative
    '    '      to the parent, including the parent itself;
    '    '      if the parent object is single (one row only) or the current object is not defined
    '    '      in a particular parent, the bookmark value for multiple rows object will be relative to 1;
    '    '    - if the current object is a single object defined as relational field in a parent object,
    '    '      the bookmark value will be relative to the number of rows of parent object up to
    '    '      the current objects itself.
    Private Property iSAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            iSAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    '    '@DESCRIPTION Specifies the current value of a specific object's attribute identified by index.
    '    '    It overloads the output to permit access of values from datasource in case of runtime fields.
    '@IDX index Specifies the value for an attribute identified by its index.
    Private Property iSAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams
            ' Attribute index 55 is answered here, before the Select, so it never reaches mData.
            ' Each call builds a new params set: clustered and primary keys on ID, plus one index
            ' per link column. The field names must stay in step with InitFields, where ID is
            ' IT_UNIQUE and the three link columns are IT_NON_UNIQUE. Renaming a column there
            ' means renaming it here too.
            If index = 55 Then
                lParams = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(lParams, "Clustered") = "ID"
                SAFServFunctions.ParamsValue(lParams, "Primary") = "ID"
                SAFServFunctions.ParamsValue(lParams, "I_VPFlowDoc_IDVPFLOWROW", "Field_1") = "IDVPFLOWROW"
                SAFServFunctions.ParamsValue(lParams, "I_VPFlowDoc_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
                SAFServFunctions.ParamsValue(lParams, "I_VPFlowDoc_IDVPFLOW", "Field_1") = "IDVPFLOW"
                Return lParams
            End If
            Select Case index
                Case ISAFObjectAttributeEnum.OA_ERRORDESCRIPTION
                    Return mErrorDescription

                ' This type always reports False for both relation attributes, whatever mData
                ' holds.
                Case ISAFObjectAttributeEnum.OA_ISVALIDASRELATION
                    Return False

                Case ISAFObjectAttributeEnum.OA_INSERTRELATION
                    Return False

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' The setter mirrors the Field setter. Non-string references go through the object
            ' assignment, and all other values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property


    '    '@DESCRIPTION Hold different data defined by the developer.
    Private Property iSAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            iSAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property


    '@DESCRIPTION Specifies the current instance of a ISAFConnect object.
    Private Property iSAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            iSAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' mData is created only on the first assignment. A later assignment replaces
            ' mSAFConnect but leaves mData bound to the first connection. Every other member uses
            ' mData or mSAFConnect, so this property must be set before any of them is called.
            ' Otherwise they throw on Nothing.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                'establish the proper parent for the managed object
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Fields are built after Parent and SAFConnect are set on mData, and only once per
                ' instance.
                Call InitFields()
            End If
        End Set
    End Property


    '@DESCRIPTION Specifies the container for the current object.
    '@RETURNS Return the object parent.
    Private Property iSAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            iSAFObject_Parent = mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            ' The value is only stored here. Nothing in this class reads mParent except this
            ' property.
            mParent = Value
        End Set
    End Property

End Class
