' A COM-visible business object that wraps an inner object obtained from the connection and
' forwards almost every interface member to it. On top of that it adds its own field layout, an
' end-date validation rule, three named commands and a few locally answered attributes. The first
' assignment to SAFConnect is the required entry point: it creates the inner object, points its
' Parent back at this wrapper and builds the field list and base query. Nearly every other member
' dereferences that inner object, so they all depend on that assignment. Option Compare Text makes
' the string comparisons here case-insensitive, including the command names matched in Execute and
' the empty-string test in IsValid.
Option Compare Text

Imports System.Runtime.InteropServices
Imports SAFLib = Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject, so every member below is Private and reachable only through its
''' Implements clause.
''' </summary>
<ProgId("VPBalanceDebt_NET.VPBalanceDebt"), ComDefaultInterface(GetType(SAFLib.ISAFObject)), ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class VPBalanceDebt
    Implements SAFLib.ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect setter; used for translations, for creating other
    ''' objects and for new parameter sets.
    ''' </summary>
    Private mSAFConnect As SAFLib.ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work. It stays Nothing until SAFConnect is first
    ''' assigned, so any delegated call made before then fails on a null reference.
    ''' </summary>
    Private mData As SAFLib.ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in the class reads it.
    ''' </summary>
    Private mParent As SAFLib.ISAFObject
    ''' <summary>
    ''' Text of the last validation failure, exposed through Attributes(sldSOErrorDescription). It
    ''' keeps that text until a later failing IsValid overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region "MODULES"

    ''' <summary>
    ''' Validation runs in three stages: the inner object's own constraints first, then an
    ''' empty-position short cut, then the rule that EndDate must hold a value.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFLib.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' Copies the inner object's constraint message so callers read it through this
                ' wrapper's error attribute.
                mErrorDescription = mData.Attributes(SAFLib.ISAFObjectAttributeEnum.sSYS_ConstraintErrorDescription)
                Return False
            End If
            ' When there is no current record there is no EndDate to test, so the object counts as
            ' valid.
            If mData.EOF Then Return True
            ' OrElse short-circuits, so CStr never runs on DBNull, which would throw an
            ' InvalidCastException. Under Option Compare Text the comparison with "" is
            ' case-insensitive, which has no effect on an empty string.
            If IsDBNull(mData.Field("EndDate")) OrElse CStr(mData.Field("EndDate")) = "" Then
                ' The message is the translated field name followed directly by the translated
                ' error text, with no separator between the two strings.
                mErrorDescription = mSAFConnect.Parent.Translate("EndDate", SAFLib.SAFLanguageEnum.sldObjectPropertyName, SAFLib.SAFLanguageEnum.sldLanguageId) & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLib.SAFLanguageEnum.sldObjectPropertyName, SAFLib.SAFLanguageEnum.sldLanguageId)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Works only through Params, which is passed ByRef. It loads this object's record by ID, hands
    ''' it to a voucher object's "MakePaymentReport" command and then writes ReturnID. It always
    ''' returns Nothing.
    ''' </summary>
    Public Function MakeReport(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object

        Dim vpb As SAFLib.ISAFObject
        Dim vpbv As SAFLib.ISAFObject
        ' Without an "ID" entry nothing happens and Params comes back unchanged.
        If ParamsCount(Params, "ID") > 0 Then
            ' The filter is built by plain concatenation, so an ID of 42 gives "ID=42". A
            ' forward-only set is enough because only the first row is used.
            vpb = mSAFConnect.Parent.InitObject("VPBalanceDebt", , "ID=" & ParamsValue(Params, "ID", "1"), , SAFLib.SAFRecordSetType.sldForwardOnly)
            If Not vpb.EOF Then
                ' The loaded record travels to the report command inside the same parameter set as
                ' "Obj".
                ParamsValue(Params, "Obj") = vpb
                vpbv = mSAFConnect.Parent.NewObject("VDVoucher")

                ' The report is produced by this command of the voucher object. It receives every
                ' entry already in Params, including Obj and ID.
                vpbv.Execute("MakePaymentReport", Params)

                ' ReturnID is set only when a record was found. With a missing ID or an unknown ID
                ' it is never written.
                ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", "1")
            End If
            vpb = Nothing
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Empty hook returning Nothing. Because Execute matches "AfterUpdate" here, that command is
    ''' never forwarded to the inner object.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object

        Return Nothing

    End Function

    ''' <summary>
    ''' Calls SwitchCurFields on both child object types, each filtered to rows belonging to this
    ''' ID. There is no Return statement, so the result is always Nothing.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        ' With Resume Next, a failure in the first SwitchCurFields call does not stop the second
        ' one. No error reaches the caller, which gets Nothing in every case.
        On Error Resume Next

        ' If the "ID" entry cannot convert to Integer, Resume Next leaves id at 0 and both filters
        ' become "IDVPBalanceDebt=0".
        Dim id As Integer
        Dim detailName As String
        Dim headerName As String
        Dim detail2Name As String

        '---Init:
        id = ParamsValue(pParams, "ID", "1")

        '---Define Object name
        headerName = "VPBalanceDebt"
        ' These two names match the child objects returned by Attributes(sldSOSlaves) and the
        ' header fields declared in InitFields.
        detailName = "VPBalanceDoc"
        detail2Name = "VPBalanceVoucher"

        '---Switch Doc Currency fields:
        SwitchCurFields(mSAFConnect, detailName, pParams, "ID" & headerName & "=" & CStr(id))

        ' For ID 7 both filters read "IDVPBalanceDebt=7". This is the same foreign-key column that
        ' links the children in InitFields.
        SwitchCurFields(mSAFConnect, detail2Name, pParams, "ID" & headerName & "=" & CStr(id))

    End Function

    ''' <summary>
    ''' Single command entry point. Names are compared case-insensitively, three of them are handled
    ''' locally, and every other name goes to the inner object's Execute.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFLib.ISAFObject.Execute
        ' A parameter set is created only when the caller passed none. Because params is ByRef,
        ' the caller gets that new set back.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is used only for a freshly created set and only when it is nonzero. If the
            ' caller supplies params, pID is ignored even when it is nonzero.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "MakeReport"
                Return MakeReport(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case Else
                ' Unknown commands are forwarded with the same params, so the inner object can
                ' read any ID placed there above.
                Return mData.Execute(name, params)
        End Select
    End Function

#End Region


#Region "FIELDS DEFINITION"

    ''' <summary>
    ''' Rebuilds the whole field layout and then the base query. It runs once, from the first
    ''' SAFConnect assignment, because it needs the inner object's field collection.
    ''' </summary>
    Private Sub InitFields()
        'ID
        'SYS_FLAGS
        'VPBALANCEDOC
        'VPBALANCEVOUCHER 
        'GRCOMPANYCAT
        'BRACCOUNTCAT  
        'SAFUSER
        Dim oFields As SAFLib.ISAFFields = mData.Fields
        Dim f As SAFLib.ISAFField

        With oFields
            ' Clearing first ensures only the fields declared below make up the layout, whatever
            ' the inner object started with.
            .Clear()

            ' ID is the primary key and primary index. Attributes reports it as both the clustered
            ' and the primary field.
            f = .newField
            With f
                .Name = "ID"
                .FType = SAFLib.SAFDataType.sldLong
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIVersionable) = True
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIPrimaryKey) = True
                .IndexType = SAFLib.IndexTypeEnum.sldIndexPrimary
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFLib.SAFDataType.sldInteger
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldINotNull) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TOTALAMOUNTMIN"
                .FType = SAFLib.SAFDataType.sldCurrency
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TOTALAMOUNTMAX"
                .FType = SAFLib.SAFDataType.sldCurrency
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SHOWPAIDINVOICES"
                .FType = SAFLib.SAFDataType.sldBoolean
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "REPORTTYPE"
                ' A one-character report selector.
                .FType = SAFLib.SAFDataType.sldChar
                .Size = 1
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "LIMITPENALTIES"
                .FType = SAFLib.SAFDataType.sldBoolean
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRDOCTYPEIDS"
                .FType = SAFLib.SAFDataType.sldList
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRCOMPANYIDS"
                .FType = SAFLib.SAFDataType.sldList
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "ENDDATE"
                .FType = SAFLib.SAFDataType.sldDateTime
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "COUNTFINEEXACTION"
                .FType = SAFLib.SAFDataType.sldBoolean
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "COUNTDOCDATE"
                .FType = SAFLib.SAFDataType.sldBoolean
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "COMPUTEPENALTIES"
                .FType = SAFLib.SAFDataType.sldBoolean
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "COMPORDER"                'Comp order    computation order
                .FType = SAFLib.SAFDataType.sldChar
                ' The only field marked required. It is a character field of up to 127 characters.
                .Size = 127
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIRequired) = True
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "BRACCOUNTIDS"             'Branch accounts indentifier
                .FType = SAFLib.SAFDataType.sldList
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            f = .newField
            With f
                ' This not-null long and the two after it hold the key values that the
                ' GRCOMPANYCAT, BRACCOUNTCAT and SAFUSER pointer fields resolve through.
                .Name = "IDGRCOMPANYCAT"
                .FType = SAFLib.SAFDataType.sldLong
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIVersionable) = True
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldINotNull) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDBRACCOUNTCAT"
                .FType = SAFLib.SAFDataType.sldLong
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIVersionable) = True
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldINotNull) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDSAFUSER"
                .FType = SAFLib.SAFDataType.sldLong
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIVersionable) = True
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldINotNull) = True
            End With
            .Add(f)

            f = .newField
            With f
                ' This field and IDSAFForms are the only non-key columns given a default index.
                .Name = "IDSAFShortCut"
                .FType = SAFLib.SAFDataType.sldLong
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIVersionable) = True
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldINotNull) = True
                .IndexType = SAFLib.IndexTypeEnum.sldIndexDefault
            End With
            .Add(f)


            f = .newField
            With f
                .Name = "IDSAFForms"
                .FType = SAFLib.SAFDataType.sldLong
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldIVersionable) = True
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldINotNull) = True
                .IndexType = SAFLib.IndexTypeEnum.sldIndexDefault
            End With
            .Add(f)

            f = .newField
            With f
                ' A text column of up to 10 characters.
                .Name = "CurrencyMode"
                .FType = SAFLib.SAFDataType.sldChar
                .Size = 10
                .Attributes(SAFLib.ISAFFieldAttributeEnum.sldVisAttr) = True
            End With
            .Add(f)

            '***** VPBALANCEDOC 
            f = .newField
            With f
                ' Header link to child rows. The <?> in LinkQuery is filled from this object's ID
                ' column and matched against the child column IDVPBALANCEDEBT, so for ID 5 the
                ' children are those with IDVPBALANCEDEBT=5.
                .Name = "VPBALANCEDOC"
                .FType = SAFLib.SAFDataType.sldHeader
                .LinkObject = "VPBALANCEDOC"
                .LinkAttributes = SAFLib.LinkAttributeEnum.sldlaShowInEditor Or SAFLib.LinkAttributeEnum.sldlaEntityReference
                .LinkQuery = "IDVPBALANCEDEBT=<?>"
                With .LinkProperty
                    .Name = "IDVPBALANCEDEBT"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            '***** VPBALANCEVOUCHER 
            f = .newField
            With f
                ' Same link shape as VPBALANCEDOC, for the second child object type.
                .Name = "VPBALANCEVOUCHER"
                .FType = SAFLib.SAFDataType.sldHeader
                .LinkObject = "VPBALANCEVOUCHER"
                .LinkAttributes = SAFLib.LinkAttributeEnum.sldlaShowInEditor Or SAFLib.LinkAttributeEnum.sldlaEntityReference
                .LinkQuery = "IDVPBALANCEDEBT=<?>"
                With .LinkProperty
                    .Name = "IDVPBALANCEDEBT"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            '***** GRCOMPANYCAT 
            f = .newField
            With f
                .Name = "GRCOMPANYCAT"
                ' Pointer link in the opposite direction: the target's ID is matched against this
                ' object's IDGRCOMPANYCAT value. The two pointers that follow use the same
                ' pattern.
                .FType = SAFLib.SAFDataType.sldPointer
                .LinkObject = "GRCOMPANYCAT"
                .LinkAttributes = SAFLib.LinkAttributeEnum.sldlaFixedRef
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANYCAT"
                End With
            End With
            .Add(f)

            '***** BRACCOUNTCAT  
            f = .newField
            With f
                .Name = "BRACCOUNTCAT"
                .FType = SAFLib.SAFDataType.sldPointer
                .LinkObject = "BRACCOUNTCAT"
                .LinkAttributes = SAFLib.LinkAttributeEnum.sldlaFixedRef
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNTCAT"
                End With
            End With
            .Add(f)

            '***** SAFUSER
            f = .newField
            With f
                .Name = "SAFUSER"
                .FType = SAFLib.SAFDataType.sldPointer
                .LinkObject = "SAFUSER"
                .LinkAttributes = SAFLib.LinkAttributeEnum.sldlaFixedRef
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(f)

        End With

        ' The base query reads the whole table. Filter and Order, set later through their
        ' properties, act on top of it.
        mData.Query = "SELECT * FROM VPBALANCEDEBT"

    End Sub

#End Region

#Region "BASIC PROPERTIES"

    Private ReadOnly Property SAFType() As String Implements SAFLib.ISAFObject.SAFType
        Get
            SAFType = "VPBalanceDebt"
        End Get
    End Property

    Private Function Init() As Boolean Implements SAFLib.ISAFObject.Init
        ' Init and the record-navigation members below forward directly to the inner object and
        ' return its result unchanged.
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements SAFLib.ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' The only forwarded operation with its own step before delegating.
    ''' </summary>
    Private Function UpdateObject() As Boolean Implements SAFLib.ISAFObject.Update
        'Object Filters
        CheckIDFields(mData)

        ' CheckIDFields runs on the inner object before its Update, so it acts on the values about
        ' to be saved.
        UpdateObject = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements SAFLib.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements SAFLib.ISAFObject.Delete
        Delete = mData.Delete
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFLib.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements SAFLib.ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements SAFLib.ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements SAFLib.ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements SAFLib.ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements SAFLib.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults repeat the interface's optional values, so omitted arguments reach the inner
    ''' object as True, False, False.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFLib.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFLib.SAFFindDirectionEnum = SAFLib.SAFFindDirectionEnum.sldForwardFind) As Boolean Implements SAFLib.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As SAFLib.ISAFFields) As Boolean Implements SAFLib.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFLib.ISAFProperty Implements SAFLib.ISAFObject.LinkProperty
        Get
            Return (mData.LinkProperty)
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFLib.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFLib.ISAFFields Implements SAFLib.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to the inner object, but writes go through the SetFld helper rather than a
    ''' direct field assignment.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements SAFLib.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            SetFld(mData, pIndex, value)
        End Set
    End Property

    Private Property Order() As String Implements SAFLib.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements SAFLib.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements SAFLib.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFLib.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFLib.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFLib.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' A few attribute keys are answered here and never reach the inner object; all others are read
    ''' from it.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFLib.ISAFObjectAttributeEnum) As Object Implements SAFLib.ISAFObject.Attributes
        Get
            Dim tmpParams As SAFParamsTypeLib.ISAFParams
            Select Case index
                ' A new parameter set naming ID as both the clustered and the primary field, which
                ' matches the primary-key field declared in InitFields.
                Case SAFLib.ISAFObjectAttributeEnum.sldSOClusterFields
                    tmpParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(tmpParams, "Clustered") = "ID"
                    ParamsValue(tmpParams, "Primary") = "ID"
                    Return tmpParams

                Case SAFLib.ISAFObjectAttributeEnum.sldSOSlaves
                    ' A 2x3 array (upper bounds 1 and 2) with one row per child object: its name,
                    ' its column that links back to this object, and a False flag.
                    Dim slaves(1, 2) As Object
                    slaves(0, 0) = "VPBalanceDoc"
                    slaves(0, 1) = "IDVPBALANCEDEBT"
                    slaves(0, 2) = False
                    slaves(1, 0) = "VPBalanceVoucher"
                    slaves(1, 1) = "IDVPBALANCEDEBT"
                    slaves(1, 2) = False
                    Return slaves

                Case SAFLib.ISAFObjectAttributeEnum.sldSOErrorDescription
                    Return mErrorDescription

                ' Both flags are fixed at False, whatever the inner object holds.
                Case SAFLib.ISAFObjectAttributeEnum.sldSOReadOnly
                    Return False

                Case SAFLib.ISAFObjectAttributeEnum.sldSOIsActive
                    Return False

                Case SAFLib.ISAFObjectAttributeEnum.sldSORep
                    ' No value is given for this key, so callers receive DBNull instead of the
                    ' inner object's value.
                    Return DBNull.Value

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Objects other than String go through the reference setter (COM property putref).
            ' Value types and strings go through let_Attributes (COM property put).
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is kept on the inner object, not in this wrapper.
    ''' </summary>
    Private Property Tag() As Object Implements SAFLib.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the connection is what brings the object to life; getting it returns only the stored
    ''' reference.
    ''' </summary>
    Private Property SAFConnect() As SAFLib.ISAFConnect Implements SAFLib.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFLib.ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates the inner object. Later assignments replace
            ' mSAFConnect but keep the same inner object and its earlier connection and fields.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent is set to this wrapper and the connection is attached before InitFields,
                ' because InitFields works on the inner object's field collection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored parent is not passed on to the inner object, whose Parent stays set to this
    ''' wrapper.
    ''' </summary>
    Private Property Parent() As SAFLib.ISAFObject Implements SAFLib.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As SAFLib.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
