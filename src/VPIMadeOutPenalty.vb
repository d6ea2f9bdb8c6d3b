' Exposes a COM-visible ISAFObject for VPIMadeOutPenalty records that wraps an inner engine
' object, mData, obtained from the connection. Assigning SAFConnect creates that inner object once
' and defines its field list and base query through InitFields. After that, nearly every interface
' member forwards to mData. Execute sends the "UpdateTableStruc" action to a local step that may
' drop per-user copies of the table before the engine rebuilds the structure. Attributes answers a
' few queries itself, such as the index definitions and the last validation error, which IsValid
' fills in.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients that create the
''' object by this ProgId see ISAFObject as its default interface.
''' </summary>
<Runtime.InteropServices.ComVisible(True), _
    Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None), _
    Runtime.InteropServices.ProgId("VPIMadeOutPenalty_NET.VPIMadeOutPenalty"), _
    Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class VPIMadeOutPenalty
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect property; building params, reading options and
    ''' running SQL all depend on it being set first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner engine object that holds the fields, the query and the recordset state. It is created
    ''' on the first SAFConnect assignment and receives almost every delegated call, so using this
    ''' object before that assignment ends in a null reference.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Written and read only through the Parent property.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation message, written by IsValid and read back through the SAFLastError
    ''' attribute; it stays empty until a validation fails.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs the structure-update action. When the stored structure level is non-zero and below
    ''' 40338 and Action is "Update_Table", it drops the VPIMadeOutPenalty table in every user's
    ''' schema and the unqualified one. It then hands the action to the engine. It is declared
    ''' without a return type and has no Return, so it yields Nothing.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)

        ' Reads the LastStrucChange option with 0 as the default, so a database without that
        ' option skips the drop step entirely.
        Dim lastStrucChange As Integer = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False))
        ' Worked cases: 0 skips the block, 40000 runs it, and 40338 or more skips it. And does not
        ' short-circuit here, but both operands are plain comparisons.
        If Not (lastStrucChange = 0) And lastStrucChange < 40338 Then
            Dim rs As ISAFObject
            ' Under Option Compare Text this comparison ignores case, so "update_table" also
            ' matches; any other Action value goes straight to the engine call.
            If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_Table" Then
                ' Loads the Name of each SAFUser row; each name is used as the schema qualifier in
                ' the drop below.
                rs = mSAFConnect.Parent.InitObject("SELECT Name FROM SAFUser", "", "", "", 3)
                ' From here on errors are ignored, so a schema that has no such table, or any
                ' other failing DROP, stops neither the loop nor the final drop.
                On Error Resume Next
                While Not rs.EOF
                    ' Doubling each closing bracket keeps the name valid inside a bracketed T-SQL
                    ' identifier. For example, a user named a]b yields DROP TABLE
                    ' [a]]b].VPIMadeOutPenalty.
                    mSAFConnect.ExecuteSQL("DROP TABLE [" & Replace(CStr(rs("Name")), "]", "]]") & "].VPIMadeOutPenalty", 5)
                    rs.NextRec()
                End While
                rs = Nothing
                ' OBJECT_ID with type U tests for a user table, so this drop runs only when the
                ' unqualified table exists.
                mSAFConnect.ExecuteSQL( _
                         "IF OBJECT_ID (N'VPIMadeOutPenalty', N'U') IS NOT NULL DROP TABLE VPIMadeOutPenalty", 5)
                ' From here on, error handling is reset, so an error in the engine call below is
                ' raised to the caller.
                On Error GoTo 0

            End If
        End If

        ' Reached on every path, so the engine's own structure update always runs, after any
        ' drops.
        mData.Execute("UpdateTableStruc", pParams, 0)
    End Function
#Region "Implements ISAFObject"

    ''' <summary>
    ''' Single entry point for named actions. When no params are passed, a fresh set is created, and
    ''' a non-zero pID is stored in it under "ID" with "1" as the extra argument. A supplied params
    ''' object is used as is, and pID is then ignored. Because params is ByRef, a caller's empty
    ''' variable receives the new object.
    ''' </summary>
    Private Function SAFExecute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Names match without regard to case. Only "UpdateTableStruc" is handled here; every other
        ' name is passed to the engine with ID 0, and any ID travels inside params.
        Select Case name
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    'init ISAFObject fields
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim pField As ISAFField


        ' Rebuilds the field list from scratch: ID first, then SYS_FLAGS, the date and amount
        ' columns, four key columns, four link fields that resolve those keys, and finally the
        ' base query. In this class it runs only from the SAFConnect setter, when mData is first
        ' created.
        fields = mData.Fields
        fields.Clear()

        ' Each block below takes a new field from the collection, sets its name, FType and
        ' attributes, and adds it; pField is reassigned before every block.
        pField = fields.newField

        With pField
            .Name = "ID"
            .FType = 4
            .Attributes(2) = True
            .Attributes(3) = True
            .IndexType = 2
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "SYS_FLAGS"
            .FType = 3
            .Attributes(3) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "VOUCHERDATE"
            .FType = 8
            .Attributes(5) = True
        End With

        fields.Add(pField)

        ' Amounts come in triples with plain, BASE and REF suffixes, each declared with FType 5
        ' and Attributes(5). The date fields use FType 8 with the same attribute.
        pField = fields.newField

        With pField
            .Name = "PAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "PAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "PAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "PAIDPAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "PAIDPAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "PAIDPAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "INVPAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "INVPAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "INVPAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "ENDPERIOD"
            .FType = 8
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "DUEAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "DUEAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "DUEAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "CURPAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "CURPAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "CURPAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "CURPAIDPAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "CURPAIDPAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "CURPAIDPAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "CURINVPAMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "CURINVPAMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "CURINVPAMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "BEGINPERIOD"
            .FType = 8
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "AMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "AMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "AMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With

        fields.Add(pField)

        ' The four key columns share FType 4, Attributes(3) and (4), and IndexType 1. Their names
        ' are the ones the SAFLinkFilterParams attribute lists as index fields, so renaming one
        ' here needs the same change there.
        pField = fields.newField

        With pField
            .Name = "IDVPIMADEOUTDOC"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "IDVPINVOICESMADEOUT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "IDGDOCUMENT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "IDVDVOUCHER"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With

        fields.Add(pField)


        ' Link field to the object named in LinkObject. The property name in LinkQuery matches
        ' LinkProperty.Name, and LinkProperty.Value names the key column declared above.
        pField = fields.newField

        With pField
            .Name = "VPIMADEOUTDOC"
            .FType = 1000
            .LinkObject = "VPIMADEOUTDOC"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPIMADEOUTDOC"
            End With
        End With

        fields.Add(pField)

        pField = fields.newField

        With pField
            .Name = "VPINVOICESMADEOUT"
            .FType = 1000
            .LinkObject = "VPINVOICESMADEOUT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPINVOICESMADEOUT"
            End With
        End With

        fields.Add(pField)


        pField = fields.newField

        With pField
            .Name = "GDOCUMENT"
            .FType = 1000
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDOCUMENT"
            End With
        End With

        fields.Add(pField)


        pField = fields.newField

        ' Unlike the other three links, this one queries its target by IDREF instead of ID, so
        ' LinkQuery and LinkProperty.Name both use IDREF.
        With pField
            .Name = "VDVOUCHER"
            .FType = 1000
            .LinkObject = "VDVOUCHER"
            .LinkAttributes = 16384
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDVDVOUCHER"
            End With
        End With

        fields.Add(pField)


        ' Base query for the engine, assigned only after the field list is complete.
        mData.Query = "SELECT * FROM VPIMADEOUTPENALTY"

    End Sub

    ''' <summary>
    ''' Type name reported to the engine; it matches the class name and the table name used in the
    ''' drop step.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "VPIMadeOutPenalty"
        End Get
    End Property

    ''' <summary>
    ''' The members from here through Fields forward directly to mData, pass their arguments
    ''' unchanged and return its result.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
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
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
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

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' The getter forwards to mData. The setter chooses how to assign: a non-String object goes
    ''' through the reference Set on mData, while strings and plain values go through let_Field or,
    ''' for a dotted name, through a linked object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            'Fields by index
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name addresses a field of a linked object. For "GDOCUMENT.NAME" the dot
                ' is at 10, so Left gives "GDOCUMENT" and Mid from 11 gives "NAME". Only the first
                ' dot splits, so "A.B.C" passes "B.C" to A's own Field setter.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Flags mData with SAFLinkUpdate before the linked value is changed.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFLinkUpdate, True)
                    Dim dotIndex As Integer = InStr(1, pIndex, ".")
                    ' The link field's value must convert to ISAFObject: any other object fails at
                    ' runtime on conversion, and Nothing fails on the next line.
                    Dim subData As ISAFObject = mData.Field(Left(pIndex, dotIndex - 1))
                    subData.Field(Mid(pIndex, dotIndex + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter, Query, BOF, EOF, Bookmark and Tag below are plain pass-throughs to mData.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order()
        End Get
        Set(ByVal value As String)
            mData.Order() = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter()
        End Get
        Set(ByVal value As String)
            mData.Filter() = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query()
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
    ''' Only an invalid mData changes state here: its SAFLastError is copied into mErrorDescription
    ''' for the Attributes getter. Past that check fRes is True, so the EOF return and the last
    ''' return both give True. A later valid check does not clear mErrorDescription.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim fRes As Boolean
            fRes = mData.IsValid
            If Not fRes Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFLastError)
                Return False
            End If
            If mData.EOF Then Return True
            Return fRes
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark() = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Four attributes are answered locally; every other index falls through to mData.
            Select Case index
                ' Builds a new params set on each call. It names ID as both clustered and primary
                ' key and adds one index per key column, with that column under Field_1. The index
                ' names are used exactly as written.
                Case ISAFObjectAttributeEnum.SAFLinkFilterParams
                    Dim ResPar As ISAFParams

                    ResPar = mSAFConnect.Parent.newISAFParams()

                    SAFServFunctions.ParamsValue(ResPar, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(ResPar, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(ResPar, "I_VPIMadeOutPenalty_IDVPIMADEOUTDOC", "Field_1") = "IDVPIMADEOUTDOC"
                    SAFServFunctions.ParamsValue(ResPar, "I_VPIMadeOutPenalty_IDVPINVOICESMADEO", "Field_1") = "IDVPINVOICESMADEOUT"
                    SAFServFunctions.ParamsValue(ResPar, "I_VPIMadeOutPenalty_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
                    SAFServFunctions.ParamsValue(ResPar, "I_VPIMadeOutPenalty_IDVDVOUCHER", "Field_1") = "IDVDVOUCHER"
                    Return ResPar

                Case ISAFObjectAttributeEnum.SAFLastError
                    Return mErrorDescription
                ' These two always read False here, whatever mData holds.
                Case ISAFObjectAttributeEnum.SAFIsValueChanged
                    Return False
                Case ISAFObjectAttributeEnum.SAFIsValuesFromDB
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' Same rule as the Field setter: non-String objects use reference assignment, and
            ' everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this wires the object up on first use only: mData is created, given Me as its parent
    ''' and the connection, and then InitFields defines its structure. Later assignments replace
    ''' mSAFConnect but keep the existing mData, which holds the connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

#End Region

End Class
