' Stand-in for the enums of the server's type library Mellaria.SAF.SAFTypeLibNET.
Namespace Mellaria.SAF.SAFTypeLibNET
    Public Enum SAFDataType
        SAFBoolean = 1
        SAFInteger = 3
        SAFID = 4
        SAFDouble = 5
        SAFDateTime = 8
        SAFString = 10
        SAFLink = 1000
    End Enum
    Public Enum ISAFFieldAttributeEnum
        SAF_FA_NULLABLEVALUE = 1
        SAF_FA_UNIQUE = 2
        SAF_FA_POVERWRITE = 3
        SAF_FA_COMPARISON = 4
        SAF_FA_NULLED_ZERO = 5
    End Enum
    Public Enum ISAFObjectAttributeEnum
        SAF_OA_ERRORDESCRIPTION = 5
        SAF_OA_CANCREATE = 6
        SAF_OA_STRUCTLEVEL = 7
        SAF_OA_STRUCTURE_PARAMS = 8
        SAF_OA_CANSEARCH = 9
        SAF_OA_CANUPDATE = 10
        SAF_OA_OBJECTTYPE = 11
        IsNewRecord = 12
        Table = 13
    End Enum
    Public Enum IndexTypeEnum
        SAF_TI_PRIMARY = 1
        SAF_TI_DXCODE = 2
        SAF_TI_REFERLINK = 3
    End Enum
    Public Enum LinkAttributeEnum
        SAF_LTA_SINGLE = 1
        SAF_LTA_CACHETABEX = 2
    End Enum
    Public Enum SAFLanguageEnum
        SAF_L_LOCAL = 1
        SAF_L_ERRORDESCRIPTION = 2
    End Enum
    Public Enum SAFRecordSetType
        SAF_REC_FORWARD_ONLY = 1
    End Enum
    Public Enum SQLExecuteEnum
        SQLSuppressErrors = 1
    End Enum
    Public Enum LogActionEnum
        SAF_LA_INSERT = 1
    End Enum
    Public Enum SAFFindDirectionEnum
        SAF_FD_DOWN = 0
    End Enum
    Public Enum SAFMsgBoxStyle
        OK = 0
        OKCancel = 1
    End Enum
    Public Enum SAFMsgBoxResult
        OK = 1
        Cancel = 2
    End Enum
    Public Enum enuSAFNotifies
        Progress = 0
    End Enum
    Public Enum ISAFConnectAttributeEnum
        SAFConnectAttributeEnlistmentTable = 1
    End Enum
    Public Enum SAFServerAttributeEnum
        SAFServerAttributePayments = 1
    End Enum
    Public Enum SAFTransactionType
        PreventBlocking = 0
    End Enum
End Namespace
