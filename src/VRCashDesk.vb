' Wraps a generic record object supplied by the connection and exposes it over COM as a cash-desk
' entity, with its own columns, links, indexes and dependent tables. Nearly every ISAFObject
' member forwards to mData; the entity-specific rules live in IsValid, Update, Execute,
' AggregateRecords and the Attributes getter. Setting SAFConnect must come first, because it
' creates mData, points its Parent back here and builds the field list, and every other member
' dereferences mData. Option Compare Text makes the module's string comparisons case-insensitive,
' including the Select Case in Execute.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' COM clients get only the ISAFObject interface (ClassInterfaceType.None), and every interface
''' member below is Private, so the class is reachable only through ISAFObject.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True),
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
System.Runtime.InteropServices.ProgId("VRCashDesk_NET.VRCashDesk"),
System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class VRCashDesk
    Implements ISAFObject
    ''' <summary>
    ''' Inner generic object that owns the recordset, field list and attributes; it is created once,
    ''' in the SAFConnect setter.
    ''' </summary>
    Private mData As ISAFObject
    Private mSAFConnect As ISAFConnect
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the message from the last failed IsValid check and is what
    ''' Attributes(SAF_OA_ERRORDESCRIPTION) returns.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region "ISAFObject Implementation"

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "VRCashDesk"
        End Get
    End Property

    ''' <summary>
    ''' Starts as True and returns False on the first failed check: the inner object's own validity,
    ''' then a non-empty Code on the current record.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = True
            ' When the inner object is already invalid, its error text is copied here so callers
            ' read one message through this object's attributes.
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION))
                IsValid = False
                Exit Property
            End If
            ' At EOF there is no current record, so the Code check is skipped and the result stays
            ' True.
            If mData.EOF Then Exit Property
            ' OrElse matters here, because CStr on a DBNull would throw; a null or empty Code both
            ' fail.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is two translated pieces joined: the translated field name followed
                ' by the translated "must have a value" text.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAF_L_LOCAL, SAFLanguageEnum.SAF_L_ERRORDESCRIPTION) & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAF_L_LOCAL, SAFLanguageEnum.SAF_L_ERRORDESCRIPTION)
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Merges each listed source ID into the records through AggrRec. Returns True only when every
    ''' nonzero ID succeeds; otherwise the result stays Nothing.
    ''' </summary>
    Function AggregateRecords(ByRef Params As ISAFParams)
        Dim ID As Integer, cRecord As ISAFObject = Nothing, valid As Boolean = True
        AggregateRecords = Nothing
        ' Each "ID" entry in Params is its own sub-parameter set whose unnamed value is the ID;
        ' entries equal to 0 are skipped.
        For Each tParams As ISAFParams In ParamsObject(Params, "ID")
            ID = CInt(ParamsValue(tParams, ""))
            ' Failures do not stop the loop, so the remaining IDs are still processed after one
            ' fails.
            If ID <> 0 AndAlso Not AggrRec(mData, ID, Params) Then valid = False
        Next
        If valid Then
            ' The log entry is written only when the audit lookup for REGISTER on this type
            ' returns 4; the returned flag does not depend on that result.
            If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, 4) = 4 Then
                ' TargetID goes through Val and CLng before being put into the SQL, so only a
                ' number reaches the query: "12abc" becomes 12 and "abc" becomes 0.
                cRecord = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CStr(CLng(Val(CStr(ParamsValue(Params, "TargetID"))))), "", "", "", SAFRecordSetType.SAF_REC_FORWARD_ONLY)
                ' A TargetID with no matching row yields EOF, and then no log entry is written.
                If cRecord.EOF = False Then
                    mSAFConnect.WriteLog(LogActionEnum.SAF_LA_INSERT, Me.SAFType, CInt(ParamsValue(Params, "TargetID")), Me.SAFType & " Aggregated/Updated", CStr(cRecord.Field("Code")), 0)
                End If
                cRecord = Nothing
            End If

            AggregateRecords = True
        End If
    End Function

    ''' <summary>
    ''' Dispatches named commands: AggregateRecords is handled here and every other name is
    ''' forwarded to the inner object's Execute.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Callers may pass just an ID; a fresh parameter set is built and the ID is stored only
        ' when it is nonzero.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Because of Option Compare Text, "aggregaterecords" in any letter case also matches this
        ' case.
        Select Case name
            Case "AggregateRecords"
                Execute = AggregateRecords(params)
                Exit Function
        End Select
        Execute = mData.Execute(name, params, 0)
    End Function


    ''' <summary>
    ''' Rebuilds the field list from empty, system columns first and link fields after, then sets
    ''' the base query. It runs once per instance, from the SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField, lFields As ISAFFields
        lFields = mData.Fields
        lFields.Clear()
        '_________________________________________________________ SYSTEM FIELDS_______________________________________________________________________________
        lField = lFields.newField()
        With lField
            .Name = "ID" : .FType = 4 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_NULLABLEVALUE) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True : .IndexType = IndexTypeEnum.SAF_TI_PRIMARY
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "SYS_FLAGS" : .FType = 3 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "RECORD_STATE" : .FType = 10 : .Size = 1 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_POVERWRITE) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "TS" : .FType = 8 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "SAFINDEX" : .FType = 10 : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_COMPARISON) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "NAME" : .FType = 10 : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_COMPARISON) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_POVERWRITE) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "DXCODE" : .FType = 10 : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_COMPARISON) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_POVERWRITE) = True : .IndexType = IndexTypeEnum.SAF_TI_DXCODE
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "CODE" : .FType = 10 : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_COMPARISON) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_POVERWRITE) = True : .IndexType = IndexTypeEnum.SAF_TI_DXCODE
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "IDGRCURRENCY" : .FType = 4 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_NULLED_ZERO) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "IDBRACCOUNT" : .FType = 4 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_NULLED_ZERO) = True : .IndexType = IndexTypeEnum.SAF_TI_REFERLINK
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "IDGRDEPARTMENT" : .FType = 4 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_NULLED_ZERO) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "IDGRDOCSERIESIN" : .FType = 4 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_NULLED_ZERO) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "IDGRDOCSERIESOUT" : .FType = 4 : .Attributes(ISAFFieldAttributeEnum.SAF_FA_UNIQUE) = True : .Attributes(ISAFFieldAttributeEnum.SAF_FA_NULLED_ZERO) = True
        End With
        lFields.Add(lField)

        '_________________________________________________________ LINK FIELDS ________________________________________________________________________________
        lField = lFields.newField()
        With lField
            ' Link field to the vouchers belonging to this desk; LinkProperty binds the remote
            ' IDVRCASHDESK to the local ID value, which fills the <?> in LinkQuery.
            .Name = "VDVOUCHER" : .FType = 1000 : .LinkObject = "VDVOUCHER" : .LinkAttributes = LinkAttributeEnum.SAF_LTA_SINGLE : .LinkQuery = "IDVRCASHDESK=<?>"
            With .LinkProperty
                .Name = "IDVRCASHDESK" : .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            ' Each lookup link below binds the remote ID to one local foreign-key column, such as
            ' IDGRCURRENCY here.
            .Name = "GRCURRENCY" : .FType = 1000 : .LinkObject = "GRCURRENCY" : .LinkAttributes = LinkAttributeEnum.SAF_LTA_CACHETABEX : .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID" : .Value = "IDGRCURRENCY"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "BRACCOUNT" : .FType = 1000 : .LinkObject = "BRACCOUNT" : .LinkAttributes = LinkAttributeEnum.SAF_LTA_CACHETABEX : .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID" : .Value = "IDBRACCOUNT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GRDEPARTMENT" : .FType = 1000 : .LinkObject = "GRDEPARTMENT" : .LinkAttributes = LinkAttributeEnum.SAF_LTA_CACHETABEX : .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID" : .Value = "IDGRDEPARTMENT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            ' The incoming and outgoing series both link to the same GRDOCSERIES object and differ
            ' only in the local column they read.
            .Name = "GRDOCSERIESIN" : .FType = 1000 : .LinkObject = "GRDOCSERIES" : .LinkAttributes = LinkAttributeEnum.SAF_LTA_CACHETABEX : .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID" : .Value = "IDGRDOCSERIESIN"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GRDOCSERIESOUT" : .FType = 1000 : .LinkObject = "GRDOCSERIES" : .LinkAttributes = LinkAttributeEnum.SAF_LTA_CACHETABEX : .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID" : .Value = "IDGRDOCSERIESOUT"
            End With
        End With
        lFields.Add(lField)


        ' The query is set only after the fields are defined, so the first Init reads VRCASHDESK
        ' against the full field list.
        mData.Query = "SELECT * FROM VRCASHDESK"
    End Sub

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' Prepares the current record before saving: fills DXCode, stamps TS, clears one flag bit and
    ''' checks unique fields. If a duplicate is found, the edit is cancelled and nothing is written.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        ' An empty DXCode is generated with GetDXCode; an existing one is replaced by Code only
        ' when the user option UpdateRegisterXML is on.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        Else
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now
        ' X And (X Xor 256) clears only the 256 bit. For example, SYS_FLAGS 260 gives 260 Xor 256
        ' = 4, then 260 And 4 = 4; a value without that bit, such as 5, stays 5.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' CheckUniqueFields returns an empty string when no conflict is found, and any other value
        ' is treated as the error text.
        Dim err As String = CheckUniqueFields(mData)
        If err <> "" Then
            ' Cancelling first discards the pending edit, and the error is then stored on the
            ' inner object for the caller to read.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAF_OA_CANCREATE) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION) = err
            Return False
        End If


        ISAFObject_Update = mData.Update

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_First() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_First = mData.FirstRec
    End Function

    Private Function ISAFObject_Last() As Boolean Implements ISAFObject.LastRec
        ISAFObject_Last = mData.LastRec
    End Function

    Private Function ISAFObject_Prev() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_Prev = mData.PrevRec
    End Function

    Private Function ISAFObject_Next() As Boolean Implements ISAFObject.NextRec
        ISAFObject_Next = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAF_FD_DOWN) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads pass straight through. Writes split into object assignments, dotted paths into linked
    ''' objects, and plain values.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string object references go through the property setter; strings and other
            ' values go through let_Field.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name is split at its first dot. For example, "BRACCOUNT.NAME" has the
                ' dot at position 10, so the value is written to field "NAME" of the linked object
                ' held in field "BRACCOUNT".
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The struct-level attribute is switched on before the linked field is reached
                    ' through mData.Field.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAF_OA_STRUCTLEVEL, True)
                    Dim lIndex As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    CType(mData.Field(Left(pIndex, lIndex - 1)), ISAFObject).Field(Mid(pIndex, lIndex + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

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

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' A few attributes are answered here with fixed values for this entity; all others come from
    ''' the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the table's indexes: ID as clustered and primary key, unique indexes
                ' on DXCODE and CODE, and a plain index on IDBRACCOUNT.
                Case ISAFObjectAttributeEnum.SAF_OA_STRUCTURE_PARAMS
                    Dim lParams As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "Clustered") = "ID"
                    ParamsValue(lParams, "Primary") = "ID"
                    ParamsValue(lParams, "U_VRCashDesk_DXCODE", "Unique") = True : ParamsValue(lParams, "U_VRCashDesk_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(lParams, "U_VRCashDesk_CODE", "Unique") = True : ParamsValue(lParams, "U_VRCashDesk_CODE", "Field_1") = "CODE"
                    ParamsValue(lParams, "I_VRCashDesk_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ISAFObject_Attributes = lParams
                ' Returns a 3×3 array where each row holds a related table name, its column
                ' pointing to this desk, and a Boolean flag.
                Case 39
                    Dim lDependencies(2, 2) As Object
                    lDependencies(0, 0) = "VDVoucher" : lDependencies(0, 1) = "IDVRCASHDESK" : lDependencies(0, 2) = True
                    lDependencies(1, 0) = "VBalanceCash" : lDependencies(1, 1) = "IDVRCASHDESK" : lDependencies(1, 2) = True
                    lDependencies(2, 0) = "VPPassbook" : lDependencies(2, 1) = "IDVRCASHDESK" : lDependencies(2, 2) = False
                    ISAFObject_Attributes = lDependencies
                Case ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION
                    ISAFObject_Attributes = mErrorDescription
                ' Search and update capability are always reported as False, whatever the inner
                ' object holds.
                Case ISAFObjectAttributeEnum.SAF_OA_CANSEARCH, ISAFObjectAttributeEnum.SAF_OA_CANUPDATE
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAF_OA_OBJECTTYPE
                    ISAFObject_Attributes = 67
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: object references use the property setter, and plain
            ' values use let_Attributes.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' Later assignments only replace mSAFConnect; the inner object keeps the connection it
            ' received the first time.
            mSAFConnect = Value
            ' Creates and wires the inner object only on the first assignment, so InitFields does
            ' not clear and rebuild the fields again.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Setting Parent to Me lets the inner object reach this wrapper for
                ' entity-specific behaviour.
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
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
