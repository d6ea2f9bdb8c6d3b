' Exposes a flow-row record type to COM as an ISAFObject by wrapping an inner ISAFObject taken
' from the connection and forwarding nearly every member to it. Setting SAFConnect creates that
' inner object once, points its Parent at this wrapper and calls InitFields, which defines the
' columns, the links to other record types and the base query. Every other member relies on that
' having happened first. The wrapper adds only a few behaviors of its own: a default parameter set
' for Execute, dotted field names that write through a linked object, index and rollback metadata
' served from Attributes, and error text kept when IsValid fails.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' No class interface is generated, so COM clients reach the object only through ISAFObject, which
''' is the default interface under the ProgId.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("VPFlowRow_NET.VPFlowRow")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class VPFlowRow
    Implements ISAFObject

    ''' <summary>
    ''' Held for the wrapper's own use: building parameter sets in Execute and Attributes, and
    ''' creating mData on first assignment.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work; stays Nothing until SAFConnect is first set, so
    ''' any member used before then dereferences Nothing.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept here only; mData.Parent is set to this wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid when the inner object reports invalid, and returned by Attributes
    ''' for asoaLastError.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so when the caller passes Nothing the set created here is handed back to
    ''' the caller as well.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A caller-supplied params set is forwarded untouched and pID is ignored, even when it is
        ' nonzero.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' Only a nonzero pID is stored, as "ID" at position 1; with pID = 0 the new
                ' parameter set stays empty.
                SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If

        Return mData.Execute(name, params)
    End Function


    ''' <summary>
    ''' Rebuilds the whole column layout from scratch and then sets the base query. It is called
    ''' only from the SAFConnect setter, once per inner object.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField

        With mData.Fields

            ' Clearing first means the field list ends up holding exactly the columns added below,
            ' in this order.
            .Clear()

            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataType.saftInteger
                ' ID is the only primary-key column and is also declared with the primary index
                ' type; the Attributes getter names ID for the clustered and primary indexes to
                ' match.
                .Attributes(ISAFFieldAttributeEnum.saffaPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saffaWriteAcc) = True
                .IndexType = IndexTypeEnum.sfindPrimary
            End With
            .Add(fld)

            ' SYS_FLAGS and ID carry write access, while the amount and balance columns that
            ' follow carry only read access.
            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saftLong
                .Attributes(ISAFFieldAttributeEnum.saffaWriteAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PAIDAMOUNT"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PAIDAMOUNTBASE"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "PAIDAMOUNTREF"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "ISOUTGO"
                .FType = SAFDataType.saftBoolean
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IBALANCE"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IBALANCEBASE"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IBALANCEREF"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "FBALANCE"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "FBALANCEBASE"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "FBALANCEREF"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            ' DOCTYPE is the only column marked as calculated; it is a string of 127 characters
            ' with read access only.
            fld = .newField
            With fld
                .Name = "DOCTYPE"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saffaCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AMOUNT"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AMOUNTREF"
                .FType = SAFDataType.saftCurrency
                .Attributes(ISAFFieldAttributeEnum.saffaReadAcc) = True
            End With
            .Add(fld)

            ' IDVPFLOW, IDGRCOMPANY and IDGDOCUMENT are the only write-required columns, and each
            ' has a secondary index, named one by one in the asoaCreateParams attribute.
            fld = .newField
            With fld
                .Name = "IDVPFLOW"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.saffaWriteAcc) = True
                .Attributes(ISAFFieldAttributeEnum.saffaWriteReq) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.saffaWriteAcc) = True
                .Attributes(ISAFFieldAttributeEnum.saffaWriteReq) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDGDOCUMENT"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.saffaWriteAcc) = True
                .Attributes(ISAFFieldAttributeEnum.saffaWriteReq) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(fld)

            ' Link field with no stored value of its own: the linked VPFLOW object's "ID" is
            ' paired with this row's IDVPFLOW column, and "<?>" in LinkQuery is the slot for that
            ' value.
            fld = .newField
            With fld
                .Name = "VPFLOW"
                .FType = SAFDataType.saftBase
                .LinkObject = "VPFLOW"
                .LinkAttributes = LinkAttributeEnum.saflaMasterPlus
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPFLOW"
                End With
            End With
            .Add(fld)

            ' The pairing here runs the other way from the three master links: the linked
            ' VPFLOWDOC's IDVPFLOWROW is matched to this row's own ID, so it selects the documents
            ' that point back to this row.
            fld = .newField
            With fld
                .Name = "VPFLOWDOC"
                .FType = SAFDataType.saftBase
                .LinkObject = "VPFLOWDOC"
                ' Two link flags are combined here, unlike the single saflaMasterPlus on the other
                ' links; VPFlowDoc and IDVPFLOWROW also make up the asoaInsertRollback entry.
                .LinkAttributes = LinkAttributeEnum.saflaMaster + LinkAttributeEnum.saflaCluster
                .LinkQuery = "IDVPFLOWROW=<?>"
                With .LinkProperty
                    .Name = "IDVPFLOWROW"
                    .Value = "ID"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRCOMPANY"
                .FType = SAFDataType.saftBase
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.saflaMasterPlus
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GDOCUMENT"
                .FType = SAFDataType.saftBase
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.saflaMasterPlus
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDOCUMENT"
                End With
            End With
            .Add(fld)

        End With

        ' Set after the field list is built, so the query applies to a fully defined set of
        ' columns.
        mData.Query = "SELECT * FROM VPFLOWROW"

    End Sub

    ''' <summary>
    ''' A fixed type name, independent of the ProgId and the table name.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "VPFlowRow"
        End Get
    End Property

    ''' <summary>
    ''' From here down to Tag, members forward straight to mData with no checks, so their results
    ''' and errors are those of the inner object.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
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

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads pass the name straight to mData, dotted or not; only writes split dotted names.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings go through property Set; strings and value types go
            ' through let_Field or through the linked object.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name such as "VPFLOW.NAME" is a write into a linked object: pos = 7,
                ' the link "VPFLOW" is Left(pIndex, 6), and the field "NAME" is Mid(pIndex, 8).
                If InStr(1, pIndex, ".") > 0 Then
                    ' Flags the inner object that a linked record changed, and is set before the
                    ' write itself.
                    mData.let_Attributes(ISAFObjectAttributeEnum.asoaLinkChanged, True)
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    ' Splits at the first dot only; for "A.B.C" the link is "A" and "B.C" is
                    ' passed on unchanged to the linked object.
                    Dim linkField As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    linkField.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    ' Plain column names get a value-style assignment on the inner object.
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

    ''' <summary>
    ''' Validation is done by mData; this getter only keeps the failure text so that
    ''' Attributes(asoaLastError) can return it later.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid

            ' mErrorDescription is refreshed only on failure, so after a later successful check it
            ' still holds the previous error text.
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.asoaLastError)
                Return False
            ElseIf mData.EOF = True Then
                Return True
            End If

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
    ''' Five cases are answered here without asking mData; every other index is read from the inner
    ''' object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.asoaCreateParams
                    ' Index layout for creating the table: clustered and primary on ID, plus one
                    ' named secondary index for each write-required column, each with its column
                    ' as Field_1.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()

                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_VPFlowRow_IDVPFLOW", "Field_1") = "IDVPFLOW"
                    SAFServFunctions.ParamsValue(params, "I_VPFlowRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(params, "I_VPFlowRow_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"

                    ISAFObject_Attributes = params

                ' A 1×3 table naming the dependent record type, its column that refers back to
                ' this row, and a False flag, returned as a two-dimensional object array.
                Case ISAFObjectAttributeEnum.asoaInsertRollback
                    Dim tmp(,) As Object
                    ' Upper bounds 0 and 2 give one row of three entries.
                    ReDim tmp(0, 2)
                    tmp(0, 0) = "VPFlowDoc"
                    tmp(0, 1) = "IDVPFLOWROW"
                    tmp(0, 2) = False
                    ISAFObject_Attributes = tmp


                ' Gives the text kept by IsValid, not mData's own asoaLastError.
                Case ISAFObjectAttributeEnum.asoaLastError
                    Return mErrorDescription

                ' Both attributes are fixed at False here, whatever the inner object holds.
                Case ISAFObjectAttributeEnum.asoaLocalQuery
                    Return False

                Case ISAFObjectAttributeEnum.asoaNoDelete
                    Return False

                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal Value As Object)
            ' Every attribute write goes to mData, including the five indexes answered locally in
            ' the getter, so reading those back still gives the fixed values above.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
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

    ''' <summary>
    ''' This must be the first member set, because it is what creates mData.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' The inner object is created only once; setting a new connection afterwards replaces
            ' mSAFConnect here but leaves mData's connection and fields as they were.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on the inner object before InitFields so that the
                ' field definitions are built on an object that is already connected.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the outer parent only; it is kept separate from mData.Parent, which always refers to
    ''' this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
