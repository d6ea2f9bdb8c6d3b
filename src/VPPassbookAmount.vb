' Exposes a record type to COM as ISAFObject by forwarding nearly every member to an inner
' ISAFObject held in mData, which the connection supplies. Assigning SAFConnect creates that inner
' object on first use, makes this wrapper its parent and loads the VPPASSBOOKAMOUNT field list
' through InitFields; every forwarding member needs that assignment first. Behaviour is added
' locally in a few places only: Execute builds a parameter set when none is given, the Field
' setter resolves dotted names through a linked object, IsValid keeps the inner error text, and
' Attributes answers index layout, error text and some fixed values itself.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ComVisible(True),
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
    System.Runtime.InteropServices.ProgId("VPPassbookAmount_NET.VPPassbookAmount"),
    System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class VPPassbookAmount
    Implements ISAFObject

    ''' <summary>
    ''' Connection assigned through the SAFConnect property; Execute and the Attributes getter also
    ''' use it to create parameter sets via SAFConnect.Parent.newISAFParams.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real data work; it is created once, on the first SAFConnect
    ''' assignment, and stays Nothing until then.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Held and returned by the Parent property only; it is not passed on to mData, whose own
    ''' Parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Set by IsValid when the inner validation fails and returned by
    ''' Attributes(oaErrorDescription); a later successful check does not clear it, so it keeps the
    ''' last failure text.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' The Select Case has only Case Else, so every command name is passed on to mData unchanged.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a variable the caller passes in as Nothing receives the newly
        ' created set.
        If params Is Nothing Then
            params = SAFConnect.Parent.newISAFParams()
            ' pID is used only when no params were supplied and it is non-zero; for example
            ' Execute("X", Nothing, 42) sends a new set holding 42 under "ID", while a supplied
            ' params object never receives pID.
            If pID <> 0 Then ServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case Else
                Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clear runs first so that the list holds only the fields added below, even if it already had
    ''' entries; the SAFConnect setter calls this once, right after creating mData.
    ''' </summary>
    Private Sub InitFields()
        Dim F As ISAFField

        With mData.Fields
            .Clear()

            ' Primary key: ReadOnly and NoCreate, integer, and the field that the oaClusteredIndex
            ' answer in Attributes names as clustered and primary.
            F = .newField
            With F
                .Name = "ID"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.NoCreate) = True
                .IndexType = IndexTypeEnum.itPrimary
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.dtDouble
                .Attributes(ISAFFieldAttributeEnum.NoCreate) = True
            End With
            .Add(F)

            ' The six currency amounts (debit and credit, each with BASE and REF forms) are all
            ' marked NonPersistent, unlike the ID fields.
            F = .newField
            With F
                .Name = "DEBITAMOUNT"
                .FType = SAFDataType.dtCurrency
                .Attributes(ISAFFieldAttributeEnum.NonPersistent) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DEBITAMOUNTBASE"
                .FType = SAFDataType.dtCurrency
                .Attributes(ISAFFieldAttributeEnum.NonPersistent) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DEBITAMOUNTREF"
                .FType = SAFDataType.dtCurrency
                .Attributes(ISAFFieldAttributeEnum.NonPersistent) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "CREDITAMOUNT"
                .FType = SAFDataType.dtCurrency
                .Attributes(ISAFFieldAttributeEnum.NonPersistent) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "CREDITAMOUNTBASE"
                .FType = SAFDataType.dtCurrency
                .Attributes(ISAFFieldAttributeEnum.NonPersistent) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "CREDITAMOUNTREF"
                .FType = SAFDataType.dtCurrency
                .Attributes(ISAFFieldAttributeEnum.NonPersistent) = True
            End With
            .Add(F)

            ' IDVPPASSBOOKROW and IDVPPASSBOOK get itLinkIdx; these are the same two columns named
            ' by the secondary indexes in the Attributes getter, so both places need changing
            ' together.
            F = .newField
            With F
                .Name = "IDVPPASSBOOKROW"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.NoCreate) = True
                .Attributes(ISAFFieldAttributeEnum.NoInsert) = True
                .IndexType = IndexTypeEnum.itLinkIdx
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDSAFUSER"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.NoCreate) = True
                .Attributes(ISAFFieldAttributeEnum.NoInsert) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.NoCreate) = True
                .Attributes(ISAFFieldAttributeEnum.NoInsert) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDVDVOUCHER"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.NoCreate) = True
                .Attributes(ISAFFieldAttributeEnum.NoInsert) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDVPPASSBOOK"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.NoCreate) = True
                .Attributes(ISAFFieldAttributeEnum.NoInsert) = True
                .IndexType = IndexTypeEnum.itLinkIdx
            End With
            .Add(F)

            ' Each reference field names its linked object, a query with a <?> placeholder and a
            ' LinkProperty whose Name is the linked object's key and whose Value is the local ID
            ' column, here ID paired with IDVPPASSBOOKROW; laDontExpand is set on each.
            F = .newField
            With F
                .Name = "VPPASSBOOKROW"
                .FType = SAFDataType.dtReference
                .LinkObject = "VPPASSBOOKROW"
                .LinkAttributes = LinkAttributeEnum.laDontExpand
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPPASSBOOKROW"
                End With
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "SAFUSER"
                .FType = SAFDataType.dtReference
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.laDontExpand
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "GRCURRENCY"
                .FType = SAFDataType.dtReference
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.laDontExpand
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(F)

            ' VDVOUCHER is the one link that matches on IDREF of the voucher instead of ID, both
            ' in LinkQuery and in the LinkProperty name.
            F = .newField
            With F
                .Name = "VDVOUCHER"
                .FType = SAFDataType.dtReference
                .LinkObject = "VDVOUCHER"
                .LinkAttributes = LinkAttributeEnum.laDontExpand
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDVDVOUCHER"
                End With
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "VPPASSBOOK"
                .FType = SAFDataType.dtReference
                .LinkObject = "VPPASSBOOK"
                .LinkAttributes = LinkAttributeEnum.laDontExpand
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPPASSBOOK"
                End With
            End With
            .Add(F)

        End With
        ' Base query for the record set, set after the field list is built.
        mData.Query = "SELECT * FROM VPPASSBOOKAMOUNT"
    End Sub

    ''' <summary>
    ''' Fixed type name, independent of the connection or mData.
    ''' </summary>
    ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "VPPassbookAmount"
        End Get
    End Property

    ''' <summary>
    ''' This and the members that follow, unless commented otherwise, return mData's result
    ''' unchanged, so they fail if SAFConnect has not yet been assigned.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The optional defaults (memberQuery True, deep False, localQuery False) are passed on
    ''' explicitly, so omitted arguments reach mData as these values.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sffCurrent) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property LinkProperty() As ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty()
        End Get
    End Property

    ''' <summary>
    ''' A rows value of -1 and the other defaults are passed to mData as given; the meaning of -1 is
    ''' up to mData.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Property Fields() As ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData; only the setter adds behaviour.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types in .NET, so they are excluded here to reach the plain
            ' path. Other objects are assigned to Field directly, even under a dotted name.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' InStr is 1-based and finds the first dot only; for "GRCURRENCY.CODE" p is 11,
                ' Left gives "GRCURRENCY" and Mid gives "CODE", and any further dots stay in the
                ' part passed to the linked object.
                If InStr(1, pIndex, ".") > 0 Then
                    ' oaReference is set to True on mData before the linked object is written, and
                    ' nothing here sets it back.
                    mData.Attributes(ISAFObjectAttributeEnum.oaReference) = True
                    Dim p As Integer = InStr(1, pIndex, ".")
                    ' The value stored under the prefix is assigned to an ISAFObject variable, so
                    ' that field must hold an object implementing ISAFObject for the nested
                    ' assignment to work.
                    Dim F As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, p - 1))
                    F.Field(Mid(pIndex, p + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' On failure the inner error text is copied into mErrorDescription before returning False; on
    ''' success True is returned whether or not mData is at EOF.
    ''' </summary>
    ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim result As Boolean = mData.IsValid()
            If Not result Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.oaErrorDescription))
                Return False
            Else
                If mData.EOF Then
                    Return True
                Else
                    Return result
                End If
            End If
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case index
                ' Builds a fresh parameter set on each call: ID as clustered and primary index,
                ' plus two named indexes with one field each, IDVPPASSBOOKROW and IDVPPASSBOOK;
                ' this branch returns directly instead of assigning Attributes.
                Case ISAFObjectAttributeEnum.oaClusteredIndex
                    params = SAFConnect.Parent.newISAFParams()

                    ServFunctions.ParamsValue(params, "Clustered") = "ID"
                    ServFunctions.ParamsValue(params, "Primary") = "ID"

                    ServFunctions.ParamsValue(params, "I_VPPassbookAmount_IDVPPASSBOOKROW", "Field_1") = "IDVPPASSBOOKROW"
                    ServFunctions.ParamsValue(params, "I_VPPassbookAmount_IDVPPASSBOOK", "Field_1") = "IDVPPASSBOOK"

                    Return params

                ' Returns the text kept by the last failed IsValid, not mData's own attribute.
                Case ISAFObjectAttributeEnum.oaErrorDescription
                    Attributes = mErrorDescription

                Case ISAFObjectAttributeEnum.oaMultivalued
                    Attributes = False

                Case ISAFObjectAttributeEnum.oaSynonym
                    Attributes = False

                ' A fixed answer of 40, not read from mData or from the field definitions.
                Case ISAFObjectAttributeEnum.oaMaxStringLength
                    Attributes = 40

                ' Any index not handled above is answered by mData.
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' This uses the same split as the Field setter: objects other than strings are
            ' assigned to Attributes directly.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns mSAFConnect, which is Nothing until the first assignment.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates mData; later assignments replace mSAFConnect here
            ' but do not pass the new connection to the existing mData or rebuild its fields.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are set on mData before InitFields, which then works on
                ' mData.Fields; the inner object's Parent is this wrapper, not mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain stored value: nothing in this class reads mParent other than this getter.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
