' Presents one passbook row as a COM-visible ISAFObject by wrapping an inner ISAFObject (mData)
' and forwarding nearly every member to it. Assigning SAFConnect for the first time creates that
' inner object from the connection, makes this wrapper its parent and builds the row schema
' through InitFields. Every other member dereferences mData, so SAFConnect must be assigned before
' anything else is called. The Attributes getter answers a fixed set of metadata queries itself
' and passes the rest through. IsValid copies the inner error text into mErrorDescription so that
' Attributes(SAFErrMsg) can return it later.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach this object
''' through ISAFObject, which is named as the default interface under the given ProgId.
''' </summary>
<System.Runtime.InteropServices.ProgId("VPPassbookRow_NET.VPPassbookRow"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class VPPassbookRow
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Set only through the SAFConnect property; it also supplies the params factory used by
    ''' Execute and Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, on the first SAFConnect assignment, and never replaced; it holds the fields,
    ''' the cursor and the query state behind every forwarded member.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned; the inner object's Parent is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts empty and is written only when IsValid fails; a later successful IsValid leaves the
    ''' old text in place.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so when the caller passes nothing, the params built here flow back to the
    ''' caller's variable. If the caller supplies params, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If (params Is Nothing) Then
            params = mSAFConnect.Parent.newISAFParams
            ' For an Integer, Nothing means 0, so an ID entry is added only for a nonzero pID;
            ' Execute("X", , 42) sends fresh params carrying 42, while pID 0 sends empty params.
            If (pID <> Nothing) Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ISAFObject_Execute = mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the row's field list in a fixed order on mData; the SAFConnect setter calls it once,
    ''' right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim aFields As ISAFFields
        Dim aField As ISAFField
        aFields = mData.Fields
        ' Clearing first leaves the list holding only the fields added below, so nothing already
        ' present in the inner object is duplicated.
        aFields.Clear()
        aField = aFields.newField
        With aField
            .Name = "ID"
            ' ID is the only field marked with the SAFIndexType index; the structure params in
            ' Attributes also name it as the clustered and primary key.
            .FType = 4
            .Attributes(ISAFFieldAttributeEnum.SAFIndex) = True
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .IndexType = IndexTypeEnum.SAFIndexType
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "SYS_FLAGS"
            .FType = 3
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            ' The six balance fields that follow share one type and are all marked not-null, so a
            ' row can pass validation only once each of them has a value.
            .Name = "IBALANCE"
            .FType = 5
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "IBALANCEBASE"
            .FType = 5
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "IBALANCEREF"
            .FType = 5
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "FBALANCE"
            .FType = 5
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "FBALANCEBASE"
            .FType = 5
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "FBALANCEREF"
            .FType = 5
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "DOCDATE"
            .FType = 8
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            ' The SAFRequiredType index set here matches the index on IDVPPASSBOOK that Attributes
            ' reports under SAF_OA_STRUCTURE_PARAMS.
            .Name = "IDVPPASSBOOK"
            .FType = 4
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFReqExst) = True
            .IndexType = IndexTypeEnum.SAFRequiredType
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "IDSAFUSER"
            .FType = 4
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFReqExst) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "IDGRCURRENCY"
            .FType = 4
            .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFReqExst) = True
        End With
        aFields.Add(aField)
        aField = aFields.newField
        ' Link fields pair a field of the linked object (LinkProperty.Name) with a field of this
        ' row (LinkProperty.Value), as in the LinkQuery; here the passbook's ID is matched to this
        ' row's IDVPPASSBOOK.
        With aField
            .Name = "VPPASSBOOK"
            .FType = 1000
            .LinkObject = "VPPASSBOOK"
            .LinkAttributes = LinkAttributeEnum.SAFCluster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVPPASSBOOK"
            End With
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "VPPASSBOOKAMOUNT"
            .FType = 1000
            .LinkObject = "VPPASSBOOKAMOUNT"
            ' This link runs the other way: the amount objects' IDVPPASSBOOKROW is matched to this
            ' row's ID, the same pair that Attributes(SAFLinks) reports.
            .LinkAttributes = LinkAttributeEnum.SAFMember
            .LinkQuery = "IDVPPASSBOOKROW=<?>"
            With .LinkProperty
                .Name = "IDVPPASSBOOKROW"
                .Value = "ID"
            End With
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "SAFUSER"
            .FType = 1000
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.SAFCluster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        aFields.Add(aField)
        aField = aFields.newField
        With aField
            .Name = "GRCURRENCY"
            .FType = 1000
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.SAFCluster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        aFields.Add(aField)
        ' This is the default source query; the Query property setter can replace it later.
        mData.Query = "SELECT * FROM VPPASSBOOKROW"
    End Sub


    Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "VPPassbookRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        ' Like every forwarding member below, this throws if SAFConnect was never assigned,
        ' because mData is still Nothing.
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Dim RetVal As Boolean
        RetVal = mData.AddNew
        ISAFObject_AddNew = RetVal
    End Function


    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim RetVal As Boolean
        RetVal = mData.Update
        ISAFObject_Update = RetVal
    End Function


    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' The navigation members from here on forward to mData, which holds the only cursor; this
    ''' wrapper keeps no position of its own.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' An omitted direction arrives as the enum's zero value and is passed on unchanged.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults, such as rows = -1, are passed through as given, so their meaning is whatever
    ''' mData.GetRows gives them.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also True for strings, so the type test sends strings down the value
            ' branches. A non-string object goes straight to mData even when the name contains a
            ' dot.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The SAFFieldObject attribute is set on mData before the nested field is fetched
                ' from it.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFFieldObject, True)
                Dim dotPos As Integer
                Dim lField As ISAFObject
                dotPos = InStr(1, pIndex, ".")
                ' CType throws InvalidCastException if the field is not an ISAFObject. If the
                ' field is Nothing, the assignment on the next line throws instead.
                lField = CType(mData.Field(Left(pIndex, dotPos - 1)), ISAFObject)
                lField.Field(Mid(pIndex, dotPos + 1)) = Value
            Else
                ' let_Field is the value-assignment path, used for strings and other non-reference
                ' values on plain field names.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a query replaces the SELECT set in InitFields.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim RetVal As Boolean
            RetVal = mData.IsValid
            ' On failure the inner SAFErrMsg is copied into mErrorDescription, because this
            ' wrapper's Attributes getter returns that copy and not the inner value.
            If Not RetVal Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrMsg)
                ISAFObject_IsValid = False
            Else
                ' Both branches return True here, so a valid inner object gives True whether or
                ' not the cursor is at EOF.
                If mData.EOF Then
                    ISAFObject_IsValid = True
                Else
                    ISAFObject_IsValid = RetVal
                End If
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim pParams As ISAFParams
            ' A 1×3 array holding one link entry: the linked object, its field that references
            ' this row, and a False flag.
            Dim aData(0, 2) As Object
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_OA_STRUCTURE_PARAMS
                    pParams = mSAFConnect.Parent.newISAFParams
                    ' ID is named as both clustered and primary key. The named index below covers
                    ' IDVPPASSBOOK, matching the index set on that field in InitFields.
                    SAFServFunctions.ParamsValue(pParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(pParams, "I_VPPassbookRow_IDVPPASSBOOK", "Field_1") = "IDVPPASSBOOK"
                    ISAFObject_Attributes = pParams
                Case ISAFObjectAttributeEnum.SAFLinks
                    aData(0, 0) = "VPPassbookAmount"
                    aData(0, 1) = "IDVPPASSBOOKROW"
                    aData(0, 2) = False
                    ISAFObject_Attributes = aData
                Case ISAFObjectAttributeEnum.SAFErrMsg
                    ' This returns the text cached by the last failed IsValid, or an empty string
                    ' if IsValid has never failed.
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.SAFAllowUpdate
                    ' These metadata answers are fixed constants and never consult mData, so
                    ' values written for these indexes through the setter do not change what this
                    ' getter returns.
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFReadOnly
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFMaxLength
                    ISAFObject_Attributes = 27
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' The setter uses the same split as Field: non-string objects are assigned as
            ' references, and everything else goes through let_Attributes. Every index, including
            ' those the getter overrides, is written to mData.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' A later assignment only replaces mSAFConnect. mData keeps the connection it was
            ' given at creation, and the schema is not rebuilt.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' On a first assignment of Nothing this line throws, and mData stays Nothing.
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object is linked to this wrapper and its connection before InitFields
                ' writes the field list.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' The stored parent is not passed on to mData.
            mParent = Value
        End Set
    End Property
End Class
