' Stand-in for the server's type library Mellaria.SAF.SAFTypeLibNET (the server is not in this
' repository): the interfaces the plug-ins implement and call, written from their callers in src/.
Imports System.Runtime.CompilerServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFObject
        ReadOnly Property SAFType As String
        ReadOnly Property IsValid As Boolean
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Default Property Field(ByVal pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Bookmark As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(ByVal SQL As String, Optional ByVal flags As SQLExecuteEnum = 0) As Object
        Function GetOption(Optional ByVal IDUser As Integer = 0, Optional ByVal Section As String = "", Optional ByVal Name As String = "", Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object
        Function GetUserOption(Optional ByVal IDUser As Integer = 0, Optional ByVal Section As String = "", Optional ByVal Name As String = "", Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object
        Function GetAccess(ByVal IDUser As Integer, ByVal Kind As String, ByVal Name As String, ByVal ID As Integer, ByVal Mask As Integer, ByVal Extra As String) As Integer
        Function GetAudit(ByVal IDUser As Integer, ByVal Kind As String, ByVal Name As String, ByVal ID As Integer, ByVal Mask As Integer) As Integer
        Function WriteLog(ByVal Action As LogActionEnum, ByVal ObjectName As String, ByVal ID As Integer, ByVal Text As String, ByVal Code As String, ByVal Flags As Integer) As Boolean
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object
        Function BeginTrans(Optional ByVal kind As SAFTransactionType = 0) As Boolean
        Function CommitTrans(Optional ByVal Force As Boolean = False) As Boolean
        Function Rollback() As Boolean
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
    End Interface

    Public Interface ISAFServer
        Function newISAFParams() As ISAFParams
        Function InitObject(Optional ByVal Name As String = "", Optional ByVal Fields As String = "", Optional ByVal Filter As String = "", Optional ByVal Order As String = "", Optional ByVal RecordSetType As SAFRecordSetType = 0) As ISAFObject
        Function NewObject(ByVal Name As String) As ISAFObject
        Function Translate(ByVal Key As String, Optional ByVal FromLanguage As SAFLanguageEnum = 0, Optional ByVal Kind As SAFLanguageEnum = 0) As String
        ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Function newField() As ISAFField
        Sub Add(ByVal Field As ISAFField)
        Sub Clear()
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal Index As Object) As ISAFField
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object
        Property IndexType As IndexTypeEnum
        Property DefaultValue As Object
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    Public Interface ISAFCallback
        Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object
        Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean
        Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult
        Function Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean
        Function AfterUpdate(ByRef Params As ISAFParams) As Object
    End Interface

End Namespace

Namespace Mellaria.SAF

    ''' <summary>The value-assigning (Let) forms of ISAFObject's parameterised properties.</summary>
    Public Module ISAFObjectLet
        <Extension()>
        Public Sub let_Field(ByVal obj As ISAFObject, ByVal pIndex As String, ByVal Value As Object)
            obj.Field(pIndex) = Value
        End Sub

        <Extension()>
        Public Sub let_Attributes(ByVal obj As ISAFObject, ByVal index As ISAFObjectAttributeEnum, ByVal Value As Object)
            obj.Attributes(index) = Value
        End Sub
    End Module

End Namespace
