' Wraps an inner ISAFObject in a COM-visible business object and forwards nearly all record,
' navigation and query work to it. Assigning SAFConnect must come first: the first assignment gets
' the inner object from the connection, makes this wrapper its Parent and calls InitFields, which
' defines the field schema and the base query. The schema holds an integer ID key, SYS_FLAGS,
' read-only currency, date and text columns, six mandatory integer key fields, the object link
' fields built on those keys, and a multi-record link to penalty rows. Field assignment,
' Attributes, IsValid and Execute add their own handling before delegating. IsValid and Attributes
' share mErrorDescription, so an error text found during validation can be read back later.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, so COM clients reach this
''' object only through ISAFObject, which is also the default interface; the ProgId is the name it
''' is registered and created under.
''' </summary>
<ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> _
<ProgId("VPIBalanceDoc_NET.VPIBalanceDoc")> <ComDefaultInterface(GetType(ISAFObject))> _
Public Class VPIBalanceDoc
    Implements ISAFObject

#Region " SAF implementation "

    ''' <summary>
    ''' Assigned through the SAFConnect property. Execute and the taPrimaryKey attribute both call
    ''' mSAFConnect.Parent.newISAFParams, so the connection must be assigned before either is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation that does the actual work. It is created once, on the first SAFConnect
    ''' assignment, and it stays Nothing until then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; it is never passed to mData, whose own
    ''' Parent is always this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Written only by IsValid when the inner object reports invalid data, and returned by
    ''' Attributes(taErrorDescription). It starts empty and keeps the last failure text until
    ''' another failed check overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' No command is handled here: every name goes to mData. When the caller passes no params, a
    ''' new set is created and, if pID is non-zero, pID is stored at the path {"ID","1"}. For
    ''' example, Execute("X", Nothing, 42) forwards a new params object holding 42 at ID/1. Because
    ''' params is ByRef, the caller gets that new object back. A pID passed alongside existing
    ''' params is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, New String() {"ID", "1"}) = pID
        End If
        ' Only Case Else exists, so every name is forwarded unchanged. A command handled locally
        ' would need its own Case placed above Case Else.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds the complete field list on mData.Fields, adding fields in the order they appear here.
    ''' It is called only from the first SAFConnect assignment, after mData exists and has its
    ''' connection.
    ''' </summary>
    Private Sub InitFields()
        Dim ff As ISAFFields = mData.Fields

        ' Starts from an empty collection, so only the fields defined below exist, whatever the
        ' inner object held before.
        ff.Clear()
        ' Reused for each definition; every field is a fresh object from ff.newField, configured
        ' and then added.
        Dim pField As ISAFField
        '<field>
        pField = ff.newField
        ' The record key: clustered, mandatory and unique. It matches the "Clustered" and
        ' "Primary" entries that Attributes(taPrimaryKey) reports as "ID".
        With pField
            .Name = "ID"
            .FType = daInteger
            .Attributes(faClustered) = True
            .Attributes(faMandatory) = True
            .IndexType = itUnique
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' Mandatory byte flags. Unlike the amount, date and text columns that follow, this field
        ' is not marked read-only.
        With pField
            .Name = "SYS_FLAGS"
            .FType = daByte
            .Attributes(faMandatory) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' Each amount appears as three read-only currency columns: the plain name, the name with
        ' BASE and the name with REF. VAMOUNT, PPAMOUNT, PAIDPAMOUNT, LPAMOUNT, CPAMOUNT, BPAMOUNT
        ' and AMOUNT all follow this pattern.
        With pField
            .Name = "VAMOUNT"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "VAMOUNTBASE"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "VAMOUNTREF"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' Single-character read-only text; DOCSTATE below has the same shape.
        With pField
            .Name = "TYPE"
            .FType = daStr
            .Size = 1
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PROMPTDATE"
            .FType = daDateTime
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PPAMOUNT"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PPAMOUNTBASE"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PPAMOUNTREF"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' The only floating-point column; the other numeric values are currency.
        With pField
            .Name = "PENALTYPERCENT"
            .FType = daFloat
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PENALTYEND"
            .FType = daDateTime
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PENALTYBEGIN"
            .FType = daDateTime
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PAIDPAMOUNT"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PAIDPAMOUNTBASE"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "PAIDPAMOUNTREF"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "LPAMOUNT"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "LPAMOUNTBASE"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "LPAMOUNTREF"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' Boolean column, also read-only.
        With pField
            .Name = "ISOUTGO"
            .FType = daBoolean
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "INVOICEDATE"
            .FType = daDateTime
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "DOCSTATE"
            .FType = daStr
            .Size = 1
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' Text of up to 127 characters, marked both unique and read-only.
        With pField
            .Name = "DOCNAME"
            .FType = daStr
            .Size = 127
            .Attributes(faUnique) = True
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "DOCDATE"
            .FType = daDateTime
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "CPAMOUNT"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "CPAMOUNTBASE"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "CPAMOUNTREF"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "BPAMOUNT"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "BPAMOUNTBASE"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "BPAMOUNTREF"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "AMOUNT"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "AMOUNTBASE"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "AMOUNTREF"
            .FType = daCurrency
            .Attributes(faReadonly) = True
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' First of six integer key fields that share this setup: mandatory, indirect link and
        ' itPrimaryForeign index. Each feeds the object link field of the same name without the ID
        ' prefix, and each has an I_VPIBalanceDoc_ index entry in Attributes(taPrimaryKey).
        ' Renaming one means changing all three places.
        With pField
            .Name = "IDVPIBALANCEROW"
            .FType = daInteger
            .Attributes(faMandatory) = True
            .Attributes(faIndirectLink) = True
            .IndexType = itPrimaryForeign
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "IDVPIBALANCE"
            .FType = daInteger
            .Attributes(faMandatory) = True
            .Attributes(faIndirectLink) = True
            .IndexType = itPrimaryForeign
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "IDGRCOMPANY"
            .FType = daInteger
            .Attributes(faMandatory) = True
            .Attributes(faIndirectLink) = True
            .IndexType = itPrimaryForeign
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "IDGDOCUMENT"
            .FType = daInteger
            .Attributes(faMandatory) = True
            .Attributes(faIndirectLink) = True
            .IndexType = itPrimaryForeign
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "IDSOURCEDOC"
            .FType = daInteger
            .Attributes(faMandatory) = True
            .Attributes(faIndirectLink) = True
            .IndexType = itPrimaryForeign
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "IDSDINVOICE"
            .FType = daInteger
            .Attributes(faMandatory) = True
            .Attributes(faIndirectLink) = True
            .IndexType = itPrimaryForeign
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' Object link to a VPIBALANCEROW record. The link property pairs the target's ID with this
        ' record's IDVPIBALANCEROW, which matches the ID=<?> link query. VPIBALANCE, GRCOMPANY,
        ' GDOCUMENT, SOURCEDOC and SDINVOICE below use the same laLinkMasterFields pattern with
        ' their own key fields.
        With pField
            .Name = "VPIBALANCEROW"
            .FType = daObject
            .LinkObject = "VPIBALANCEROW"
            .LinkAttributes = laLinkMasterFields
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPIBALANCEROW"
            End With
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' This link runs the other way: the target's IDVPIBALANCEDOC is paired with this record's
        ' ID, and many penalty rows may match. laCascadeDelete and laDeferCheck are set on it. It
        ' matches the VPIBalancePenalty row that Attributes(taChildRules) reports.
        With pField
            .Name = "VPIBALANCEPENALTY"
            .FType = daObject
            .LinkObject = "VPIBALANCEPENALTY"
            .LinkAttributes = laMultiRecord Or laCascadeDelete Or laDeferCheck
            .LinkQuery = "IDVPIBALANCEDOC=<?>"
            With .LinkProperty
                .Name = "IDVPIBALANCEDOC"
                .Value = "ID"
            End With
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "VPIBALANCE"
            .FType = daObject
            .LinkObject = "VPIBALANCE"
            .LinkAttributes = laLinkMasterFields
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPIBALANCE"
            End With
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "GRCOMPANY"
            .FType = daObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = laLinkMasterFields
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "GDOCUMENT"
            .FType = daObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = laLinkMasterFields
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDOCUMENT"
            End With
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        ' The field name differs from the link object. SOURCEDOC, SDINVOICE and GDOCUMENT all
        ' point at GDOCUMENT records, each through its own key field.
        With pField
            .Name = "SOURCEDOC"
            .FType = daObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = laLinkMasterFields
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSOURCEDOC"
            End With
        End With
        ff.Add(pField)

        '<field>
        pField = ff.newField
        With pField
            .Name = "SDINVOICE"
            .FType = daObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = laLinkMasterFields
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSDINVOICE"
            End With
        End With
        ff.Add(pField)

        ' Set after all fields exist. SELECT * leaves the column list to the VPIBALANCEDOC table,
        ' and the Query property can replace this text later.
        mData.Query = "SELECT * FROM VPIBALANCEDOC"
    End Sub

    ''' <summary>
    ''' A fixed type name, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "VPIBalanceDoc"
        End Get
    End Property

    ''' <summary>
    ''' This and the record, navigation and structure members down to GetRows forward to mData
    ''' unchanged and return its result.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' start defaults to Nothing and is passed through as given.
    ''' </summary>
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

    ''' <summary>
    ''' The defaults here (memberQuery True, deep False, localQuery False) are the values passed on
    ''' when the caller omits them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.fsSearchNext) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True; both reach mData as given.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reading delegates directly. Writing splits values into object references, plain values, and
    ''' plain values aimed at a dotted path.
    ''' </summary>
    Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned with Field, and plain values with
            ' let_Field. This keeps reference assignment apart from value assignment across the COM
            ' boundary.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' InStr is 1-based and returns 0 when no dot is found, so names without a dot take
                ' the let_Field branch.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Before a dotted write, the attribute at the combined index taCache + taClear
                    ' is set to True on mData. Reference values never reach this branch, even with
                    ' a dotted name.
                    mData.Attributes(taCache + taClear) = True
                    ' Only the first dot splits the name. For "GRCOMPANY.NAME", pDot is 10, Left
                    ' gives "GRCOMPANY" and Mid gives "NAME". Any further dots stay in the
                    ' remainder, which goes to the linked object's own Field.
                    Dim pDot As Integer = InStr(1, pIndex, ".")
                    ' The part before the dot must name a field whose value is an ISAFObject, such
                    ' as the daObject link fields from InitFields. Any other value makes the CType
                    ' cast throw.
                    With CType(mData.Field(Left(pIndex, pDot - 1)), ISAFObject)
                        .Field(Mid(pIndex, pDot + 1)) = value
                    End With
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query forward both ways to mData. Setting Query replaces the SELECT
    ''' installed by InitFields.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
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
    ''' On failure, the inner error text is copied before returning False. This is needed because
    ''' Attributes(taErrorDescription) is answered from mErrorDescription and never reaches mData.
    ''' When the data is valid, both the EOF branch and the final return give True, so the result
    ''' always equals mData.IsValid.
    ''' </summary>
    Private ReadOnly Property ISAFObject_isValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim pRes As Boolean = mData.IsValid
            If Not pRes Then
                mErrorDescription = CStr(mData.Attributes(taErrorDescription))
                Return False
            End If

            If mData.EOF Then
                Return True
            End If

            Return pRes
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    'Properties
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Five indexes are answered locally; every other index goes to mData.
            Select Case index
                ' A new params set is built on every read. Clustered and Primary name ID, and one
                ' index entry per key field has the form I_VPIBalanceDoc_<field> with Field_1
                ' holding the field name. The six entries must stay in step with the key fields
                ' defined in InitFields.
                Case ISAFObjectAttributeEnum.taPrimaryKey
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, New String() {"Clustered"}) = "ID"
                    ParamsValue(params, New String() {"Primary"}) = "ID"
                    ParamsValue(params, New String() {"I_VPIBalanceDoc_IDVPIBALANCEROW", "Field_1"}) = "IDVPIBALANCEROW"
                    ParamsValue(params, New String() {"I_VPIBalanceDoc_IDVPIBALANCE", "Field_1"}) = "IDVPIBALANCE"
                    ParamsValue(params, New String() {"I_VPIBalanceDoc_IDGRCOMPANY", "Field_1"}) = "IDGRCOMPANY"
                    ParamsValue(params, New String() {"I_VPIBalanceDoc_IDGDOCUMENT", "Field_1"}) = "IDGDOCUMENT"
                    ParamsValue(params, New String() {"I_VPIBalanceDoc_IDSOURCEDOC", "Field_1"}) = "IDSOURCEDOC"
                    ParamsValue(params, New String() {"I_VPIBalanceDoc_IDSDINVOICE", "Field_1"}) = "IDSDINVOICE"
                    Return params
                ' A 1 by 3 array with one row per child type: child object name, the child's key
                ' field pointing back to this ID, and a False flag. Adding a child means enlarging
                ' the first dimension.
                Case ISAFObjectAttributeEnum.taChildRules
                    Dim rules(0, 2) As Object
                    rules(0, 0) = "VPIBalancePenalty"
                    rules(0, 1) = "IDVPIBALANCEDOC"
                    rules(0, 2) = False
                    Return rules
                ' Returns the text stored by the last failed IsValid, not the inner object's
                ' current value.
                Case ISAFObjectAttributeEnum.taErrorDescription
                    Return mErrorDescription
                ' Both are fixed at False here, whatever mData would report.
                Case ISAFObjectAttributeEnum.taIsReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.taTransactionRoot
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get

        Set(ByVal value As Object)
            ' Uses the same reference-versus-value split as the Field setter, but has no
            ' dotted-path handling.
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
    ''' The connection is always replaced, but the inner object is built only when mData is still
    ''' Nothing. The order inside that block matters: InitFields reads mData.Fields, so mData must
    ''' exist, have its Parent and have its connection first. Later assignments change only the
    ''' connection this wrapper uses for new params; mData and its fields are kept.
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
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only. It has no effect on mData, whose Parent was set to this wrapper
    ''' when it was created.
    ''' </summary>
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
