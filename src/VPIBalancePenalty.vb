' Defines the COM-visible "VPIBalancePenalty" data object, which hands almost all work to an inner
' generic object supplied by the SAF connection. Assigning SAFConnect is the required first call:
' it creates that inner object, makes this class its parent and builds the field list and base
' query in InitFields. Every other member then forwards to the inner object. A few members add
' local behaviour: parameter setup in Execute, dotted paths in Field, error capture in IsValid,
' and fixed answers in Attributes. Option Compare Text makes the Select Case on command names
' case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("VPIBalancePenalty_NET.VPIBalancePenalty")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class VPIBalancePenalty : Implements ISAFObject

  ''' <summary>
  ''' Assigned only through the SAFConnect property; Execute and the ClusteredParams attribute also
  ''' use its Parent to create new parameter sets.
  ''' </summary>
  Private mSAFConnect As ISAFConnect	' Connection to SAF System

  ' Internal objects
  Private mData As ISAFObject

  ' Private vars
  Private mParent As ISAFObject
  ''' <summary>
  ''' Holds the text of the most recent failed IsValid check and is returned by
  ''' Attributes(SAF_ErrorDescription); a later successful check does not reset it.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' When no params are given, a new set is created and, because params is ByRef, handed back to
  ''' the caller. A nonzero pID is stored in that new set; if the caller supplies params, pID is
  ''' ignored.
  ''' </summary>
  Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      ' The Integer is tested as a Boolean, so any nonzero value counts; for example pID = 42
      ' stores 42 as "ID" under "1", while 0 stores nothing.
      If pID Then
        SAFServFunctions.ParamsValue(params, "ID", "1") = pID
      End If
    End If
    With mData
      Select Case name
        Case Else
          ' Every command name reaches the inner object unchanged, with 0 as its ID, because any
          ' ID has already been placed in params.
          ISAFObject_Execute = .Execute(name, params, 0)
      End Select
    End With
  End Function

  ''' <summary>
  ''' Builds the field schema of the inner object; it is called only once, from the first SAFConnect
  ''' assignment.
  ''' </summary>
  Private Sub InitFields()

    With mData.Fields
      ' Clearing first means a repeated build replaces the list rather than appending duplicate
      ' fields.
      .Clear()
      Dim f As ISAFField

      ' ID is the read-only primary key; its name matches the "Clustered" and "Primary" values
      ' returned by Attributes(SAF_ClusteredParams).
      f = .newField
      With f
        .Name = "ID"
        .FType = SAFDataType.SAF_Integer
        .Attributes(ISAFFieldAttributeEnum.SAF_Key) = True
        .Attributes(ISAFFieldAttributeEnum.SAF_ReadOnly) = True
        .IndexType = SAFTypeLibNET.IndexTypeEnum.SAF_Primary
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.SAF_Short
        .Attributes(ISAFFieldAttributeEnum.SAF_ReadOnly) = True
      End With
      .Add(f)

      f = .NewField
      With f
        .Name = "VOUCHERDATE"
        .FType = SAFDataType.SAF_DateTime
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "PAMOUNT"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "PAMOUNTBASE"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "PAMOUNTREF"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "PAIDPAMOUNT"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "PAIDPAMOUNTBASE"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "PAIDPAMOUNTREF"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "ENDPERIOD"
        .FType = SAFDataType.SAF_DateTime
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "DUEAMOUNT"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "DUEAMOUNTBASE"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "DUEAMOUNTREF"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "BEGINPERIOD"
        .FType = SAFDataType.SAF_DateTime
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "AMOUNT"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "AMOUNTBASE"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "AMOUNTREF"
        .FType = SAFDataType.SAF_Currency
        .Attributes(ISAFFieldAttributeEnum.SAF_NotNull) = True
      End With
      .Add(f)

      ' The two mandatory, read-only foreign-key fields carry secondary indexes, matching the two
      ' index entries listed in Attributes(SAF_ClusteredParams).
      f = .newField
      With f
        .Name = "IDVPIBALANCEDOC"
        .FType = SAFDataType.SAF_Integer
        .Attributes(ISAFFieldAttributeEnum.SAF_ReadOnly) = True
        .Attributes(ISAFFieldAttributeEnum.SAF_Mandatory) = True
        .IndexType = SAFTypeLibNET.IndexTypeEnum.SAF_Secondary
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "IDVPIBALANCE"
        .FType = SAFDataType.SAF_Integer
        .Attributes(ISAFFieldAttributeEnum.SAF_ReadOnly) = True
        .Attributes(ISAFFieldAttributeEnum.SAF_Mandatory) = True
        .IndexType = SAFTypeLibNET.IndexTypeEnum.SAF_Secondary
      End With
      .Add(f)

      ' Linked-object field: the link property sets the linked VPIBALANCEDOC object's "ID" from
      ' this record's IDVPIBALANCEDOC value, for use in LinkQuery "ID=<?>". The VPIBALANCE field
      ' below follows the same pattern with IDVPIBALANCE.
      f = .newField
      With f
        .Name = "VPIBALANCEDOC"
        .FType = SAFDataType.SAF_DataObj
        .LinkObject = "VPIBALANCEDOC"
        .LinkAttributes = LinkAttributeEnum.SAF_LA_Forced
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDVPIBALANCEDOC"
        End With
      End With
      .Add(f)

      f = .newField
      With f
        .Name = "VPIBALANCE"
        .FType = SAFDataType.SAF_DataObj
        .LinkObject = "VPIBALANCE"
        .LinkAttributes = LinkAttributeEnum.SAF_LA_Forced
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDVPIBALANCE"
        End With
      End With
      .Add(f)

      ' The base query is set only after the fields are defined, and it reads every column of the
      ' VPIBALANCEPENALTY table.
      mData.Query = "SELECT * FROM VPIBALANCEPENALTY"
    End With

  End Sub

#Region "IBO_* As SAFObject"

  Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
      ' Fixed type name reported for this object.
      Return "VPIBalancePenalty"
    End Get
  End Property

  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    ISAFObject_Init = mData.Init()
  End Function

  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    Dim res As Boolean
    With mData
      res = .AddNew()
      ISAFObject_AddNew = res
    End With
  End Function

  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    Dim res As Boolean
    With mData
      ' Actualizar
      res = .Update()
      ISAFObject_Update = res
    End With
  End Function

  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ISAFObject_CancelUpdate = mData.CancelUpdate
  End Function

  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    ISAFObject_Delete = mData.Delete()
  End Function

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

  Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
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

  Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      ISAFObject_Fields = mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Reads go straight to the inner object. Writes take one of three paths: object references,
  ''' dotted paths into linked objects, or plain values.
  ''' </summary>
  Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      ISAFObject_Item = mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      ' Non-string references are assigned with property Set semantics. Strings and value types
      ' use let_Field, as the existing comment on the Else branch explains.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
        'Objetos enlazados. Camino al valor del enlace.
        mData.let_Attributes(ISAFObjectAttributeEnum.SAF_POV_Deep, True)
        ' The path is split at its first dot only, case-sensitively. For "VPIBALANCE.AMOUNT", pos
        ' = 11, so Left gives "VPIBALANCE" and Mid gives "AMOUNT". Any further dots are left for
        ' the linked object to handle. Deep mode is switched on first, so the linked object is
        ' reachable.
        Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
        Dim linkedObj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
        linkedObj.Field(Mid(pIndex, pos + 1)) = value
      Else
        'SET Campo. OLE: No puede ponerse el valor directamente por ser 2 punteros.
        mData.let_Field(pIndex, value)
      End If
    End Set
  End Property

  Private Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
      ISAFObject_Order = mData.Order
    End Get
    Set(ByVal value As String)
      mData.Order = value
    End Set
  End Property

  Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      ISAFObject_Filter = mData.Filter
    End Get
    Set(ByVal value As String)
      mData.Filter = value
    End Set
  End Property

  Private Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
      ISAFObject_Query = mData.Query
    End Get
    Set(ByVal value As String)
      mData.Query = value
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
  ''' Checks the inner object's validity and keeps its error text when the check fails, so that
  ''' callers can read it later through Attributes.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      Dim res As Boolean = mData.IsValid
      If res = False Then
        ' The text is copied here because reading Attributes(SAF_ErrorDescription) on this object
        ' returns the stored field, not the inner object's value.
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_ErrorDescription)
        Return False
      ElseIf mData.EOF Then
        'Si estamos en EOF, este objeto siempre es OK
        Return True
      End If
      Return res
    End Get
  End Property

  Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      ISAFObject_Bookmark = mData.Bookmark
    End Get
    Set(ByVal value As Object)
      mData.Bookmark = value
    End Set
  End Property

  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        ' Builds a fresh parameter set on each read, describing the clustered key, the primary key
        ' and one single-field entry for each secondary index.
        Case ISAFObjectAttributeEnum.SAF_ClusteredParams
          Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(params, "Primary") = "ID"
          SAFServFunctions.ParamsValue(params, "I_VPIBalancePenalty_IDVPIBALANCEDOC", "Field_1") = "IDVPIBALANCEDOC"
          SAFServFunctions.ParamsValue(params, "I_VPIBalancePenalty_IDVPIBALANCE", "Field_1") = "IDVPIBALANCE"
          ISAFObject_Attributes = params
        Case ISAFObjectAttributeEnum.SAF_ErrorDescription 'Descripcion del error
          ISAFObject_Attributes = mErrorDescription
        ' These two attributes always read False for this object, whatever the inner object's
        ' state; every attribute not listed falls through to the inner object.
        Case ISAFObjectAttributeEnum.SAF_Modified  'False si no hemos modificado el Objeto
          ISAFObject_Attributes = False
        Case ISAFObjectAttributeEnum.SAF_Updated  'True: Si el objeto está actualizado
          ISAFObject_Attributes = False
        Case Else
          ISAFObject_Attributes = mData.Attributes(index)
      End Select
    End Get
    Set(ByVal value As Object)
      ' The same Set/Let split as in the Field setter: non-string references are assigned as
      ' objects, and other values go through let_Attributes.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Attributes(index) = value
      Else
        mData.let_Attributes(index, value)
      End If
    End Set
  End Property

  Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get
      ISAFObject_Tag = mData.Tag
    End Get
    Set(ByVal value As Object)
      mData.Tag = value
    End Set
  End Property

  Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      ISAFObject_SAFConnect = mSAFConnect
    End Get
    Set(ByVal value As ISAFConnect)
      ' The inner object is created only on the first assignment. A later assignment changes the
      ' connection stored here, but the existing inner object keeps the connection it was given.
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        ' The inner object's parent is this wrapper, not mParent. Its connection is set before
        ' InitFields builds the schema.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect

        ' Añadir Campos
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Only stores the parent; nothing in this class reads mParent except this getter.
  ''' </summary>
  Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      ISAFObject_Parent = mParent
    End Get
    Set(ByVal value As ISAFObject)
      mParent = value
    End Set
  End Property

#End Region

End Class
