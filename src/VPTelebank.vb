' Implements a COM-visible object for VPTELEBANK records that wraps a generic SAF object and adds
' a MakeReport action, which fills VPTelebankRow with the bank transactions matching a record's
' filters. Nearly every ISAFObject member passes straight through to the inner object in mData.
' That object is created, and given its field layout by InitFields, the first time SAFConnect is
' assigned, so SAFConnect must be set before any other member is used. Execute sends the name
' "MakeReport" to MakeReport and forwards every other name to the inner object. Option Compare
' Text makes string comparisons in this file case-insensitive, including the action-name Select
' Case and the ReportFilter test.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients, creating the
''' class through its ProgId, reach it only through ISAFObject members.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("VPTelebank_NET.VPTelebank")>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Public Class VPTelebank
    Implements ISAFObject
    ''' <summary>
    ''' Connection used to run SQL and create parameter sets; it is also handed to the inner object
    ''' when that object is first built.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the recordset and field definitions; it stays Nothing until
    ''' SAFConnect is assigned, and most members call into it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent object kept only here; the inner object's Parent is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Filled by IsValid when the inner object reports it is invalid, and returned through
    ''' Attributes for enuSAFOAEErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""

    'MakeReport
    Public Function MakeReport(ByRef pParams As ISAFParams) As Object
        ' Becomes True only after the rows are inserted and the requery is flagged; the shared
        ' exit below checks it to tell success from failure.
        Dim pCompleted As Boolean
        Dim pErrorDesc As String
        Dim pErrorErl As Integer
        ' Optional progress receiver taken from the "CallBack" parameter; every notification is
        ' skipped when it is Nothing.
        Dim btCallback As ISAFCallback
        Dim vpTb As ISAFObject
        ' Collects the filter clauses; each one begins with " and " so it can follow "where 1=1"
        ' in the insert.
        Dim WhereString As String
        ' Header record ID, read from the "ID" parameter with "1" as the default; a value of 0
        ' skips all work.
        Dim pID As Integer
1:          MakeReport = False
        ' The handler is set after the return value is already False, so any runtime error leaves
        ' MakeReport returning False.
        On Error GoTo ErrHandler

        'Callback
2:          If pParams.Exists("CallBack") Then
3:              btCallback = SAFServFunctions.ParamsValue(pParams, "CallBack")
4:          End If
5:          If Not (btCallback Is Nothing) Then
6:              If Not btCallback.Notify(1001, enuSAFNotifies.enuBeforeLoop, "", 5) Then GoTo CancelReport
7:              If Not btCallback.Notify(1001, enuSAFNotifies.enuProgress, "", Nothing) Then GoTo CancelReport
8:          End If

        'VPTelebank
9:          pID = CInt(SAFServFunctions.ParamsValue(pParams, "ID", "1"))
10:         If pID <> 0 Then
            ' With no filters set, the insert below copies every transaction joined to
            ' Q_SAFBTransaction.
            WhereString = ""

11:             vpTb = mSAFConnect.Parent.InitObject("select BeginDate, EndDate, ReportFilter, IDGRCurrency, IDGRBankAccount, GRBankAccountIDs" & vbCrLf &
                        "from VPTelebank with (nolock)" & vbCrLf &
                        "where ID=" & pID, "", "", "", SAFRecordSetType.enuSAFRSReadOnly)
12:             With vpTb
13:                 If .EOF Then
14:
                Else
16:                     If CDate(.Field("BeginDate")) > #12/30/1899# Then
17:                         WhereString = WhereString & " and T.BookingDate>=" & SAFServFunctions.SQLDate(.Field("BeginDate"), False, True)
18:                     End If
19:                     If CDate(.Field("EndDate")) > #12/30/1899# Then
20:                         WhereString = WhereString & " and T.BookingDate<=" & SAFServFunctions.SQLDate(.Field("EndDate"), False, True)
21:                     End If

                    'Where Bank account
22:                     If CInt(.Field("IDGRCurrency")) <> 0 Then
23:                         WhereString = WhereString & " and Q.IDGRCurrency=" & CStr(.Field("IDGRCurrency"))
24:                     End If
25:                     If CInt(.Field("IDGRBankAccount")) <> 0 Then
26:                         WhereString = WhereString & " and Q.IDGRBankAccount=" & CStr(.Field("IDGRBankAccount"))
27:                     End If
28:                     If Trim(CStr(.Field("GRBankAccountIDs"))) <> "" Then
                        ' Each comma-separated item goes through CLng and back to text, so only
                        ' whole numbers reach the SQL. For example "12,15" yields " and
                        ' Q.IDGRBankAccount in (12,15)". An item that is not numeric raises an
                        ' error, which goes to ErrHandler.
                        Dim accountIDs As String() = Split(Trim(CStr(.Field("GRBankAccountIDs"))), ",")
                        ' Split always returns at least one element for the non-blank string
                        ' checked above, so the loop runs at least once.
                        For k As Integer = 0 To UBound(accountIDs)
                            ' Rewrites the element in place so the Join that follows uses the
                            ' converted values.
                            accountIDs(k) = CStr(CLng(accountIDs(k)))
                        Next
29:                         WhereString = WhereString & " and Q.IDGRBankAccount in (" & Join(accountIDs, ",") & ")"
30:                     End If
31:                     If Trim(CStr(.Field("ReportFilter"))) = "P" Then
32:                         WhereString = WhereString & " and T.IDGDocument is null"
33:                     End If
34:
35:                     vpTb = Nothing
36:                     If Not (btCallback Is Nothing) Then
37:                         If Not btCallback.Notify(1001, enuSAFNotifies.enuProgress, "", Nothing) Then GoTo CancelReport
38:                     End If

                    ' The rows of an earlier run go first, so a rerun lists each transaction once.
                    mSAFConnect.ExecuteSQL("delete from VPTelebankRow where IDVPTelebank=" & pID, SQLExecuteEnum.enuSAFSQLExecute)
39:                     mSAFConnect.ExecuteSQL("insert into VPTelebankRow (IDVPTelebank, IDGRCurrency, IDGRBankAccount, IDSAFBTransaction)" & vbCrLf &
                                         "select " & pID & ", Q.IDGRCurrency, Q.IDGRBankAccount, T.ID" & vbCrLf &
                                         "from SAFBTransaction T" & vbCrLf &
                                         "   inner join Q_SAFBTransaction Q on T.ID=Q.ID" & vbCrLf &
                                         "where 1=1" & WhereString, SQLExecuteEnum.enuSAFSQLExecute)
40:                     If Not (btCallback Is Nothing) Then
41:                         If Not btCallback.Notify(1001, enuSAFNotifies.enuProgress, "", Nothing) Then GoTo CancelReport
42:                     End If

43:                     mSAFConnect.Attributes(ISAFConnectAttributeEnum.enuSAFCRequery) = "VPTelebankRow"
44:                     MakeReport = True

45:                     pCompleted = True
                End If
            End With
        End If
' Reached both after an error and after normal completion. It always sends a final progress and an
' AfterLoop notification. The message box appears only when pCompleted is still False.
ErrHandler:
46:         pErrorErl = Erl()
47:         pErrorDesc = Err.Description
48:         If Not (btCallback Is Nothing) Then
49:             btCallback.Notify(1001, enuSAFNotifies.enuProgress, "", Nothing)

50:             If Not pCompleted Then
51:                 btCallback.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.enuRussian, SAFLanguageEnum.enuEnglish) & " (" & pErrorErl & ")" & vbCrLf & pErrorDesc, SAFMsgBoxStyle.enuSAFError, "", "", 0)
52:             End If
53:             btCallback.Notify(1001, enuSAFNotifies.enuAfterLoop, "", Nothing)
54:         End If
55:         Exit Function
' Reached only from a failed Notify. It marks the parameters as cancelled and returns False
' without passing through ErrHandler, so no final progress or AfterLoop notification is sent.
CancelReport:
56:         SAFServFunctions.ParamsValue(pParams, "Cancelled") = True
    End Function

    ''' <summary>
    ''' Entry point for named actions. Only MakeReport is handled here, and other names go to the
    ''' inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        ' Callers that pass no parameters get a fresh set, so MakeReport always receives a
        ' non-Nothing ISAFParams.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' An Integer used as a condition is true when it is nonzero, so ID is stored only for
            ' a nonzero pID. With pID left at 0, MakeReport falls back to its default of 1.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Under Option Compare Text, "makereport" or "MAKEREPORT" also selects this case.
        Select Case name
            Case "MakeReport"
                Return MakeReport(params)
        End Select

        ' Forwards with an ID of 0; any ID is carried only inside params.
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Defines the VPTELEBANK layout on the inner object and points its query at that table. Clear
    ''' runs first, so the definitions are not duplicated if the method runs again.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields
        Dim Field As ISAFField
        Fields = mData.Fields
        Fields.Clear()

        ' Integer primary key. Its value is the one MakeReport receives as ID and the one the
        ' VPTELEBANKROW link passes to its rows.
        Field = Fields.newField
        With Field
            .Name = "ID"
            .FType = SAFDataType.enuSAFDTLongint
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.enuSAFFARequired) = True
            .IndexType = IndexTypeEnum.enuNonClustered
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.enuSAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.enuSAFFARequired) = True
        End With
        Fields.Add(Field)


        ' Read back in MakeReport, where a trimmed value of "P" limits the rows to transactions
        ' without a linked document.
        Field = Fields.newField
        With Field
            .Name = "REPORTFILTER"
            .FType = SAFDataType.enuSAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAVisible) = True
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAListField) = True
        End With
        Fields.Add(Field)

        ' Holds a comma-separated list of bank account IDs that MakeReport turns into an "in
        ' (...)" clause.
        Field = Fields.newField
        With Field
            .Name = "GRBANKACCOUNTIDS"
            .FType = SAFDataType.enuSAFDTText
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAListField) = True
        End With
        Fields.Add(Field)

        ' A value on or before 12/30/1899 leaves the report's upper booking-date bound unset.
        Field = Fields.newField
        With Field
            .Name = "ENDDATE"
            .FType = SAFDataType.enuSAFDTDateTime
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAListField) = True
        End With
        Fields.Add(Field)

        ' Same rule as ENDDATE, but for the lower booking-date bound.
        Field = Fields.newField
        With Field
            .Name = "BEGINDATE"
            .FType = SAFDataType.enuSAFDTDateTime
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAListField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.enuSAFDTLongint
            .Attributes(ISAFFieldAttributeEnum.enuSAFFARequired) = True
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAIDField) = True
        End With
        Fields.Add(Field)

        ' A nonzero value limits MakeReport to one bank account, and the GRBANKACCOUNT link below
        ' resolves it to its parent record.
        Field = Fields.newField
        With Field
            .Name = "IDGRBANKACCOUNT"
            .FType = SAFDataType.enuSAFDTLongint
            .Attributes(ISAFFieldAttributeEnum.enuSAFFARequired) = True
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAIDField) = True
            .IndexType = IndexTypeEnum.enuParentChild
        End With
        Fields.Add(Field)

        ' A nonzero value limits MakeReport to one currency.
        Field = Fields.newField
        With Field
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.enuSAFDTLongint
            .Attributes(ISAFFieldAttributeEnum.enuSAFFARequired) = True
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAIDField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDSAFShortCut"
            .FType = SAFDataType.enuSAFDTLongint
            .Attributes(ISAFFieldAttributeEnum.enuSAFFARequired) = True
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAIDField) = True
            .IndexType = IndexTypeEnum.enuParentChild
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "IDSAFForms"
            .FType = SAFDataType.enuSAFDTLongint
            .Attributes(ISAFFieldAttributeEnum.enuSAFFARequired) = True
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAIDField) = True
            .IndexType = IndexTypeEnum.enuParentChild
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "CurrencyMode"
            .FType = SAFDataType.enuSAFDTChar
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.enuSAFFAListField) = True
        End With
        Fields.Add(Field)

        ' Child link. The query's <?> is filled from this record's ID and matched against
        ' IDVPTELEBANK in VPTELEBANKROW. The attributes combine view, single-child and delete
        ' flags, which ties the rows to this record.
        Field = Fields.newField
        With Field
            .Name = "VPTELEBANKROW"
            .FType = SAFDataType.enuSAFDTLink
            .LinkObject = "VPTELEBANKROW"
            .LinkAttributes = LinkAttributeEnum.enuLanyIDFieldView + LinkAttributeEnum.enuLOneChild + LinkAttributeEnum.enuLDelete
            .LinkQuery = "IDVPTELEBANK=<?>"
            With .LinkProperty
                .Name = "IDVPTELEBANK"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        ' Parent link that looks up SAFUSER by ID using this record's IDSAFUSER. GRBANKACCOUNT and
        ' GRCURRENCY below follow the same pattern with their own ID fields.
        Field = Fields.newField
        With Field
            .Name = "SAFUSER"
            .FType = SAFDataType.enuSAFDTLink
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.enuLOneParent
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRBANKACCOUNT"
            .FType = SAFDataType.enuSAFDTLink
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.enuLOneParent
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRBANKACCOUNT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRCURRENCY"
            .FType = SAFDataType.enuSAFDTLink
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.enuLOneParent
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        Fields.Add(Field)

        ' Sets the query the inner object uses when it loads data.
        mData.Query = "SELECT * FROM VPTELEBANK"
    End Sub


    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "VPTelebank"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim vRes As Boolean

        vRes = mData.AddNew()


        Return vRes
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim vRes As Boolean

        ' Calls SAFServFunctions.CheckIDFields on the inner object before the save runs.
        SAFServFunctions.CheckIDFields(mData)

        vRes = mData.Update()

        Return vRes

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to the inner object. Writes choose how to assign based on the value's kind
    ''' and the field name.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings are assigned as references. Scalars and strings
            ' take the let_ path, or the dotted-name path below.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            Else
                ' A name such as "GRBANKACCOUNT.ID" splits at the first dot. The linked object is
                ' fetched from the GRBANKACCOUNT field, and its ID field receives the value.
                ' Anything after the first dot, including further dots, is passed on to the linked
                ' object as it stands.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Sets enuSAFCFull on the inner object before the linked object is read
                    ' through its field.
                    mData.let_Attributes(ISAFObjectAttributeEnum.enuSAFCFull, True)
                    Dim I As Integer
                    Dim linkedObj As ISAFObject

                    I = InStr(1, pIndex, ".")
                    linkedObj = mData.Field(Left$(pIndex, I - 1))
                    linkedObj.Field(Mid$(pIndex, I + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' When the inner object is invalid, its error text is saved for the Attributes getter and
    ''' False is returned. Otherwise both remaining branches return True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim bOk As Boolean
            bOk = mData.IsValid
            If Not (bOk) Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.enuSAFOAEErrorDescription))
                Return False
            End If
            If mData.EOF Then Return True
            Return bOk
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Answers a few attributes itself and sends every other attribute to the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new parameter set on each call: ID is both the clustered and the
                ' primary key, and an index named I_VPTelebank_IDGRBANKACCOUNT covers
                ' IDGRBANKACCOUNT as its first field.
                Case ISAFObjectAttributeEnum.enuSAFOACE_QueryParams
                    Dim Ps As ISAFParams
                    Ps = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(Ps, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(Ps, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(Ps, "I_VPTelebank_IDGRBANKACCOUNT", "Field_1") = "IDGRBANKACCOUNT"
                    Return Ps

                ' A 1-by-3 array naming one child: the VPTelebankRow object, its IDVPTELEBANK link
                ' field, and False in the third slot.
                Case ISAFObjectAttributeEnum.enuSAFOAC_Childs
                    Dim Childs(,) As Object
                    ReDim Childs(0, 2)
                    Childs(0, 0) = "VPTelebankRow"
                    Childs(0, 1) = "IDVPTELEBANK"
                    Childs(0, 2) = False
                    Return Childs

                Case ISAFObjectAttributeEnum.enuSAFOAEErrorDescription
                    Return mErrorDescription

                ' Reports False here no matter what the inner object would say; enuSAFOADelete
                ' below does the same.
                Case ISAFObjectAttributeEnum.enuSAFOAInsert
                    Return False

                Case ISAFObjectAttributeEnum.enuSAFOADelete
                    Return False

                ' Returns this fixed constant rather than asking the inner object.
                Case ISAFObjectAttributeEnum.enuSAFOACOMRefCount
                    Return 3163

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string objects are assigned as references, and
            ' everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment builds the inner object. Later assignments replace only mSAFConnect,
    ''' and the inner object keeps the connection it was first given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Points the inner object back at this wrapper, so it reaches these overrides
                ' rather than its own defaults.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs after the inner object has its connection, because the field layout is
                ' defined on that object.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only in mParent and never passed to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
