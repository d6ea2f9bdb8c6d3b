' VDVoucher presents itself to the framework as an ISAFObject by handing almost every member to an
' inner implementation object, mData, which the connection supplies the first time SAFConnect is
' assigned. Navigation, querying, filtering, bookmarks and tags pass straight through to mData.
' The Field setter adds its own logic: it routes dotted field names to a linked sub-object. The
' Attributes getter answers several attributes itself, including a fixed table of objects that
' refer to a voucher, before falling back to mData. SAFConnect must be assigned before any other
' member is used, because mData stays Nothing until then.
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class VDVoucher
    Implements ISAFObject, ISAFCallback


#Region "Properties"

    ''' <summary>
    ''' Fixed type name reported for every instance, whatever data is loaded.
    ''' </summary>
    Private ReadOnly Property _SAFType() As String Implements ISAFObject.SAFType
        Get
            _SAFType = "VDVoucher"
        End Get
    End Property

    ''' <summary>
    ''' Init and the members below return mData's result unchanged, so each one throws while mData
    ''' is still Nothing.
    ''' </summary>
    Private Function _Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' The inner AddNew result is kept as the return value, and OnAddNew runs afterwards even when
    ''' that result is False.
    ''' </summary>
    Private Function _AddNew() As Boolean Implements ISAFObject.AddNew
        _AddNew = mData.AddNew
        Call OnAddNew()
    End Function

    Private Function _CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' The offset and optional start position go through as given; this wrapper does no range
    ''' checking.
    ''' </summary>
    Private Function _Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    ''' <summary>
    ''' Record movement is fully delegated; BOF and EOF further down report the position mData holds
    ''' after these calls.
    ''' </summary>
    Private Function _FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function


    Private Function _LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function


    Private Function _PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function


    Private Function _NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function


    Private ReadOnly Property _Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The optional flags keep their defaults here (member query on, not deep, not local) and reach
    ''' mData as passed.
    ''' </summary>
    Private Function _Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' The search direction defaults to NEXT_ when the caller omits it.
    ''' </summary>
    Private Function _Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.NEXT_) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function _ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function


    Private ReadOnly Property _LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property


    ''' <summary>
    ''' The default of -1 rows and the other optional arguments are passed through without
    ''' interpretation.
    ''' </summary>
    Private Function _GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        _GetRows = mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    Private ReadOnly Property _Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property _Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal vNewValue As Object)
            ' IsReference is True for strings too, so strings are excluded explicitly; only
            ' non-string objects are stored through the reference-style Field property, and
            ' strings and value types take the let path below.
            If IsReference(vNewValue) AndAlso Not TypeOf vNewValue Is String Then
                mData.Field(pIndex) = vNewValue
            Else
                'zastup
                If InStr(1, pIndex, ".") > 0 Then
                    ' Unreferenced values are allowed on mData before the sub-object is written,
                    ' and this attribute stays set afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAF_OA_ALLOW_UNREFERENCED_VALUES, True)
                    Dim j As Integer = InStr(1, pIndex, ".")
                    ' If the field value is not an ISAFObject, the cast throws
                    ' InvalidCastException; if it is Nothing, the Field call throws
                    ' NullReferenceException.
                    CType(mData.Field(Left(pIndex, j - 1)), ISAFObject).Field(Mid(pIndex, j + 1)) = vNewValue
                Else
                    mData.let_Field(pIndex, vNewValue)
                End If
                'konec zastupu
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query pass reads and writes straight to mData; no checks are made here.
    ''' </summary>
    Private Property _Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal vNewValue As String)
            mData.Order = vNewValue
        End Set
    End Property

    Private Property _Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal vNewValue As String)
            mData.Filter = vNewValue
        End Set
    End Property

    Private Property _Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal vNewValue As String)
            mData.Query = vNewValue
        End Set
    End Property

    Private ReadOnly Property _BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property _EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' The bookmark is an opaque value owned by mData and is only stored and returned here.
    ''' </summary>
    Private Property _Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal vNewValue As Object)
            mData.Bookmark = vNewValue
        End Set
    End Property

    Private Property _Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Each read builds a new params object from the connection's parent, with
                ' Clustered and Primary both set to "IDREF", so mSAFConnect must already be
                ' assigned.
                Case ISAFObjectAttributeEnum.SAF_OA_TBLINK
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "IDREF"
                    ParamsValue(params, "Primary") = "IDREF"
                    Return params
                Case ISAFObjectAttributeEnum.SAF_OA_LINKS
                    ' ReDim bounds are inclusive, so (41, 2) gives 42 rows of three columns: an
                    ' object type name, the column in that type, and a Boolean. A type can appear
                    ' more than once with different columns, as GDocRel does with IDPREVDOC and
                    ' IDNEXTDOC. The Boolean is True only in rows 7, 13 and 33. A new entry needs
                    ' a larger first bound.
                    Dim links(,) As Object
                    ReDim links(41, 2)
                    links(0, 0) = "VDVoucherRow" : links(0, 1) = "IDVDVOUCHER" : links(0, 2) = False
                    links(1, 0) = "VDVoucherAddEntry" : links(1, 1) = "IDVDVOUCHER" : links(1, 2) = False
                    links(2, 0) = "VPBalanceVoucher" : links(2, 1) = "IDVDVOUCHER" : links(2, 2) = False
                    links(3, 0) = "VPIMadeOutVoucher" : links(3, 1) = "IDVDVOUCHER" : links(3, 2) = False
                    links(4, 0) = "VPPassbookAmount" : links(4, 1) = "IDVDVOUCHER" : links(4, 2) = False
                    links(5, 0) = "VPSettlVoucher" : links(5, 1) = "IDVDVOUCHER" : links(5, 2) = False
                    links(6, 0) = "VPIMadeOutPenalty" : links(6, 1) = "IDVDVOUCHER" : links(6, 2) = False
                    links(7, 0) = "VDVoucherRow" : links(7, 1) = "IDSOURCEDOC" : links(7, 2) = True
                    links(8, 0) = "GRComment" : links(8, 1) = "IDGDOCUMENT" : links(8, 2) = False
                    links(9, 0) = "GDocRel" : links(9, 1) = "IDPREVDOC" : links(9, 2) = False
                    links(10, 0) = "GDocRel" : links(10, 1) = "IDNEXTDOC" : links(10, 2) = False
                    links(11, 0) = "GDTax" : links(11, 1) = "IDGDOCUMENT" : links(11, 2) = False
                    links(12, 0) = "BBooking" : links(12, 1) = "IDDOC" : links(12, 2) = False
                    links(13, 0) = "BDBookingO" : links(13, 1) = "IDSOURCEDOC" : links(13, 2) = True
                    links(14, 0) = "BTBooking" : links(14, 1) = "IDDOC" : links(14, 2) = False
                    links(15, 0) = "BPBookingRow" : links(15, 1) = "IDDOC" : links(15, 2) = False
                    links(16, 0) = "BPDaybookRow" : links(16, 1) = "IDGDOCUMENT" : links(16, 2) = False
                    links(17, 0) = "VPBalanceVoucher" : links(17, 1) = "IDGDOCUMENT" : links(17, 2) = False
                    links(18, 0) = "VPBalanceDoc" : links(18, 1) = "IDGDOCUMENT" : links(18, 2) = False
                    links(19, 0) = "VPIBalanceRow" : links(19, 1) = "IDGDOCUMENT" : links(19, 2) = False
                    links(20, 0) = "VPIBalanceDoc" : links(20, 1) = "IDGDOCUMENT" : links(20, 2) = False
                    links(21, 0) = "VPIBalanceDoc" : links(21, 1) = "IDSOURCEDOC" : links(21, 2) = False
                    links(22, 0) = "VPIBalanceDoc" : links(22, 1) = "IDSDINVOICE" : links(22, 2) = False
                    links(23, 0) = "VPIMadeOutVoucher" : links(23, 1) = "IDGDOCUMENT" : links(23, 2) = False
                    links(24, 0) = "VPIMadeOutDoc" : links(24, 1) = "IDGDOCUMENT" : links(24, 2) = False
                    links(25, 0) = "VPIMadeOutPenalty" : links(25, 1) = "IDGDOCUMENT" : links(25, 2) = False
                    links(26, 0) = "VPFlowRow" : links(26, 1) = "IDGDOCUMENT" : links(26, 2) = False
                    links(27, 0) = "VPFlowDoc" : links(27, 1) = "IDGDOCUMENT" : links(27, 2) = False
                    links(28, 0) = "VPSettlVoucher" : links(28, 1) = "IDGDOCUMENT" : links(28, 2) = False
                    links(29, 0) = "VPSettlDoc" : links(29, 1) = "IDGDOCUMENT" : links(29, 2) = False
                    links(30, 0) = "SAFBTransaction" : links(30, 1) = "IDSOURCEDOC" : links(30, 2) = False
                    links(31, 0) = "SAFBTransaction" : links(31, 1) = "IDGDOCUMENT" : links(31, 2) = False
                    links(32, 0) = "VPTelebankRow" : links(32, 1) = "IDGDOCUMENT" : links(32, 2) = False
                    links(33, 0) = "DOPosition" : links(33, 1) = "IDGDOCUMENT" : links(33, 2) = True
                    links(34, 0) = "DDStoreDRow" : links(34, 1) = "IDGDOCUMENT" : links(34, 2) = False
                    links(35, 0) = "DDStoreDRow" : links(35, 1) = "IDDOC" : links(35, 2) = False
                    links(36, 0) = "SAFNoteRow" : links(36, 1) = "IDGDOCUMENT" : links(36, 2) = False
                    links(37, 0) = "SAFNote" : links(37, 1) = "IDGDOCUMENT" : links(37, 2) = False
                    links(38, 0) = "GDDraft" : links(38, 1) = "IDCREATEDDOC1" : links(38, 2) = False
                    links(39, 0) = "GDDraft" : links(39, 1) = "IDCREATEDDOC2" : links(39, 2) = False
                    links(40, 0) = "BPGLedgerRow" : links(40, 1) = "IDGDOCUMENT" : links(40, 2) = False
                    links(41, 0) = "VPIKMDInf" : links(41, 1) = "IDGDOCUMENT" : links(41, 2) = False
                    Return links
                ' The error text comes from this object's own mErrorDescription, not from mData.
                Case ISAFObjectAttributeEnum.SAF_OA_ERROR_DESCRIPTION
                    Return mErrorDescription
                ' Locked and updated states are always reported as False here, without asking
                ' mData.
                Case ISAFObjectAttributeEnum.SAF_OA_OBJECT_LOCKED
                    Return False
                Case ISAFObjectAttributeEnum.SAF_OA_OBJECT_UPDATED
                    Return False
                Case ISAFObjectAttributeEnum.SAF_OA_PRIORITY
                    Return 17
            End Select
            ' Every Case above returns early, so only indexes not handled above reach mData.
            Return mData.Attributes(index)
        End Get
        Set(ByVal vNewValue As Object)
            ' This follows the same rule as the Field setter: non-string objects use the property
            ' assignment, and everything else uses let_Attributes.
            If IsReference(vNewValue) AndAlso Not TypeOf vNewValue Is String Then
                mData.Attributes(index) = vNewValue
            Else
                mData.let_Attributes(index, vNewValue)
            End If
        End Set
    End Property

    Private Property _Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal vNewValue As Object)
            mData.Tag = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Assigning the connection is what creates the inner object, so this setter must run before
    ''' any delegating member.
    ''' </summary>
    Private Property _SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal objhandle As ISAFConnect)
            mSAFConnect = objhandle

            ' mData is created and initialised only on the first assignment. A later assignment
            ' replaces mSAFConnect but leaves mData, and the connection mData was given,
            ' unchanged. Assigning Nothing first makes GetISAFObjectImpl throw.
            If (mData Is Nothing) Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object gets this wrapper as its parent and shares the connection; both
                ' are set before InitFields runs.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call Me.InitFields()
            End If
        End Set

    End Property

    ''' <summary>
    ''' Unlike most members, the parent is kept locally in mParent and never forwarded to mData,
    ''' whose own Parent is this wrapper.
    ''' </summary>
    Private Property _Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property


#End Region

End Class
