' Implements a COM-visible voucher business object whose validation, update and delete calls work
' through the wrapped data object mData and the connection mSAFConnect. Update passes mData to a
' GDocument object's DocUpdate command, gives the record a GUID if it lacks one, and then saves
' it. Delete first collects the other documents that the voucher's rows name as sources, then
' refuses certified vouchers and clears rows that point back to the voucher itself. It deletes the
' record and, only if that succeeds, asks GDocument to reset the collected documents to empty.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("VDVoucher_NET.VDVoucher")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Partial Public Class VDVoucher
	Implements ISAFObject
	Implements ISAFCallback
	
	Private mSAFConnect As ISAFConnect
	Private mData As ISAFObject
	Private mParent As ISAFObject
	
	Private Sub OnDelete()
		
		' Err.Raise propagates to the caller, so Delete ends here without running its SQL or
		' mData.Delete.
		If CBool(mData.Field("IsCertified")) Then
			Err.Clear()
			Err.Source = "SAFServer"
			Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageEnglish)
            Err.Raise(-2147220892)
		End If
		
	End Sub
	
	Private Sub OnAddNew()
		' Marks every new record with the fixed reference type "VDVoucher".
		mData.Field("REFTYPE") = "VDVoucher"
	End Sub
	
	Private mErrorDescription As String = ""
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			' When the record is invalid, the error description is copied into mErrorDescription
			' before returning False; a valid record calls mData.IsValid a second time for the
			' result.
			If Not mData.IsValid Then
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription))
				ISAFObject_IsValid = False
			Else
				ISAFObject_IsValid = mData.IsValid
			End If
		End Get
	End Property
	
	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		Dim p As ISAFParams
		Dim rsSrc As SAFTypeLibNET.ISAFObject
		Dim i As Integer
		Dim GDocNode As ISAFObject
		
		p = mSAFConnect.Parent.newISAFParams
		
		'Search all source documents of rows
		rsSrc = mSAFConnect.Parent.InitObject("SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=" & CStr(mData.Field("ID")) & " AND IDVDVoucher<>IDSourceDoc", "", "", "", SAFRecordSetType.SAFForwardType)
		i = 1
		Do While Not rsSrc.EOF
            ' Keys are numbered from 1 in query order, so documents 9 and 12 become ID1 and ID2.
            ParamsValue(p, "ID", CStr(i)) = rsSrc.Field("IDSourceDoc")
            i = i + 1
            rsSrc.NextRec()
		Loop 
		rsSrc = Nothing
		
		' Raises for certified vouchers, stopping before anything is changed.
		OnDelete()
		'Set source document to null to chech delete gdocument
		mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=NULL WHERE IDVDVoucher=" & CStr(mData.Field("ID")) & " AND IDVDVoucher=IDSourceDoc", SQLExecuteEnum.SQLSuppressErrors)
        ' The preceding UPDATE runs with SQLSuppressErrors, so its failure does not stop this
        ' delete, whose result becomes the return value.
        ISAFObject_Delete = mData.Delete()
		
		' Source documents are reset to empty only once mData.Delete has deleted the voucher,
		' and only if some row named another document.
		If ISAFObject_Delete AndAlso ParamsCount(p, "ID") > 0 Then
            GDocNode = mSAFConnect.Parent.NewObject("GDocument")
			GDocNode.Execute("SetStateToEmpty", p)
			GDocNode = Nothing
		End If
		
	End Function
	
	
	
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim GDocNode As ISAFObject
		Dim p As ISAFParams
		
        Dim IsNew = CBool(mData.Attributes(ISAFObjectAttributeEnum.IsNewRecord))
        ' A new record with an empty partner name is given a single space before GDocument sees
        ' it.
        If IsNew AndAlso CStr(mData.Field("PartnerName")) = "" Then mData.let_Field("PartnerName", " ")
        GDocNode = mSAFConnect.Parent.NewObject("GDocument")
		p = mSAFConnect.Parent.newISAFParams
		ParamsValue(p, "DocObj") = (mData)
		' If DocUpdate refuses, the pending edit is cancelled, OldStateFlag is cleared and nothing
		' is saved.
		If Not CBool(GDocNode.Execute("DocUpdate", p)) Then
			_CancelUpdate()
			mData.let_Attributes(ISAFObjectAttributeEnum.OldStateFlag, False)
			Return False
		End If
		p = Nothing
        GDocNode = Nothing
		
        ' A GUID is generated only when the field is empty, so an existing GUID is kept on later
        ' updates.
        If CStr(mData.Field("DocGUID")) = "" Then
            mData.let_Field("DocGUID", Guid.NewGuid.ToString)
        End If
        ISAFObject_Update = mData.Update()
		
	End Function
	
    ''' <summary>
    ''' All three callbacks do nothing and return the default value of their return types.
    ''' </summary>
    Private Function ISAFCallback_CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
        Return Nothing
    End Function

    Private Function ISAFCallback_InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
    End Function

    Private Function ISAFCallback_MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
    End Function

    Dim dlgList() As String
	Dim dlgCurList() As String
	Dim mIDList() As Integer
	Dim mCurIDList() As Integer
	Dim mOptName As String
	Dim mCRateOption As String
	Dim mTempTable As String
	Dim mOldCurrency As Integer
	Dim mNewCurrency As Integer
	Dim mRefCurrency As Integer
	Dim mNewRate As Double
	Dim mRefRate As Double
	Dim mDivThreshold As Double
	Dim mBaseCurrency As Integer
	Dim mConvertSettlement As Boolean
	
	Dim dlgCashDeskList() As String
	Dim mCashDeskIDList() As Integer
	Dim dlgBankAccountList() As String
	Dim mBankAccountIDList() As Integer
	
    Dim mAmountBase As Decimal
    Dim mCrossRate As Double
	Dim mIsOutgo As Boolean
    Dim mOldAmount As Decimal
    Dim mDocDate As Date
    Dim mOriginalAmount As Decimal
    Dim mReverseRate As Boolean

End Class
