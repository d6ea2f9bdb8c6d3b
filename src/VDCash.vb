' Implements the VDCash voucher document as a COM-visible ISAFObject that wraps an inner framework
' object, mData, and passes most interface members on to it. Assigning SAFConnect creates mData,
' points its Parent back at this wrapper and builds the field list, so that assignment must come
' before any other member is used. Update and Delete add document checks around the inner calls,
' using GDocument commands and direct SQL on VDVoucherRow and GDocument. Execute sends
' AfterUpdate, ConvertSettlement, CreateBDBookingO and CreateAPInvoice to local methods and every
' other name to mData. Option Compare Text makes string comparisons here, including command names,
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients create this class through the ProgId and see only ISAFObject as its default
''' interface, because no class interface is generated. The interface members are Private, so they
''' can only be reached through ISAFObject. AfterUpdate, CreateBDBookingO and ConvertSettlement are
''' Public, but they are also reachable by name through Execute.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("VDCash_NET.VDCash")> _
Public Class VDCash
    Implements ISAFObject
    ''' <summary>
    ''' Connection assigned through the SAFConnect property. Its Parent creates objects and params
    ''' and translates messages, and the connection itself runs SQL and stored procedures and
    ''' answers user-option and access queries. No member checks it for Nothing, so it must be set
    ''' first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records, fields, query and attributes. It is created once, by
    ''' the first SAFConnect assignment. Navigation, field access and most attributes are passed
    ''' straight to it.
    ''' </summary>
    Private mData       As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Kept only so the Parent property can return it; no other member here reads it.
    ''' </summary>
    Private mParent     As ISAFObject
    ''' <summary>
    ''' Message from the most recent failed IsValid check, returned by Attributes(ChkResults). It
    ''' starts empty and is not reset when IsValid succeeds, so an older message stays readable
    ''' until the next failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Guard that Delete runs before it writes anything. It raises an error with a translated
    ''' description when the voucher is certified, or when a row of a VDBalanceDoc names this
    ''' voucher as its source document. It does not catch either error, so the caller of Delete
    ''' receives it. If both checks pass, it detaches WDocumentRow rows from this voucher's rows.
    ''' </summary>
    Private Sub OnDelete()
        Dim recs As ISAFObject
        ' A True certified flag on the current record stops the delete before any query runs.
        If (mData("IsCertified")) Then
            Err.Clear()
            ' Source and Description are set on Err right before Raise, which receives only the
            ' number. The same pattern is repeated for the balance-document check below.
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc",SAFLanguageEnum.SAFEng,SAFLanguageEnum.SAFBul)
            Err.Raise(vbObjectError + 612)
        End If
        ' Only EOF is tested, so a forward-only recordset is enough. For example, if the voucher's
        ' ID is 57 and any VDVoucherRow with IDSourceDoc 57 belongs to a GDocument whose DocName
        ' is VDBalanceDoc, the recordset is not empty and the delete is refused.
        recs = mSAFConnect.Parent.InitObject("SELECT A.ID FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher = B.ID WHERE B.DocName = 'VDBalanceDoc' AND A.IDSourceDoc = " & CStr(mData("ID")), "", "", "", SAFRecordSetType.ForwardOnly)
        If (Not recs.EOF) Then
            ' The recordset reference is dropped before raising, so it is not held while the error
            ' travels up.
            recs = Nothing
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_UsedOnVDBalanceDoc",SAFLanguageEnum.SAFEng,SAFLanguageEnum.SAFBul)
            Err.Raise(vbObjectError + 612)
        End If
        recs = Nothing
        ' Clears IDVDVoucherRow on every WDocumentRow that points at any row of this voucher, so
        ' those rows no longer refer to this voucher's rows once mData.Delete runs. The statement
        ' is sent with NoRecords, so no result is read.
        mSAFConnect.ExecuteSQL("UPDATE DR SET IDVDVoucherRow=NULL FROM WDocumentRow DR, VDVoucherRow R WHERE DR.IDVDVoucherRow=R.ID AND R.IDVDVoucher=" & CStr(mData("ID")), SQLExecuteEnum.NoRecords)
    End Sub
    
    ''' <summary>
    ''' Runs after every AddNew and stamps the new record as a VDCash document whose REFTYPE is
    ''' VDVoucher. That DocName is the one the JoinSQL filter set in InitFields selects.
    ''' </summary>
    Private Sub OnAddNew()
        mData("DocName") = "VDCash"
        mData("REFTYPE") = "VDVoucher"
    End Sub
    
    ''' <summary>
    ''' Checks run in a fixed order, and the first failure stores its message in mErrorDescription
    ''' and returns False. The order is: the inner object's own validity, the certified flag, a
    ''' nonzero partner, then a nonzero cash desk. For example, a valid, uncertified record with
    ''' IDPartner 0 fails with the translated Err_PartnerIDNeeded text, and the cash desk is never
    ''' checked.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's own check runs first, so its ChkResults text takes precedence
            ' over the document-level messages below.
            If (Not mData.IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ChkResults)
                Return False
            End If
            ' A certified voucher is never valid here, so it cannot be saved after certification.
            ' Delete blocks it through OnDelete as well.
            If (mData("IsCertified")) Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc",SAFLanguageEnum.SAFEng,SAFLanguageEnum.SAFBul)
                Return False
            End If
            ' A partner ID of 0 counts as unassigned. Update and AfterUpdate depend on the partner
            ' being set.
            If (CInt(mData("IDPartner")) = 0) Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded",SAFLanguageEnum.SAFEng,SAFLanguageEnum.SAFBul)
                Return False
            End If
            If (CInt(mData("IDVRCashDesk")) = 0) Then
                ' The message is two translations joined with no separator: the cash desk caption
                ' followed by the generic "must be assigned" text.
                mErrorDescription = mSAFConnect.Parent.Translate("VRCashDesk",SAFLanguageEnum.SAFEng,SAFLanguageEnum.SAFBul) & _
                                     mSAFConnect.Parent.Translate("Err_MustBeAssign",SAFLanguageEnum.SAFEng,SAFLanguageEnum.SAFBul)
                Return False
            End If
            Return True
        End Get
    End Property
    
    ''' <summary>
    ''' Collects the other source documents, runs the delete checks, detaches self-references,
    ''' deletes the record, and then resets the collected source documents.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Dim doc As ISAFObject
        Dim ok As Boolean
        Dim recs As ISAFObject
        Dim i As Integer
        Dim mParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        ' Collects the IDs of the other source documents under keys ID/1, ID/2 and so on, in the
        ' shape GDocument SetStateToEmpty receives them.
        mParams = mSAFConnect.Parent.newISAFParams()
        ' Rows that refer to the voucher itself are left out here and handled by the UPDATE below.
        ' The list is read before any change, while the rows still exist. There is no DISTINCT, so
        ' a source document used on two rows is listed twice: rows with IDSourceDoc 101, 101 and
        ' 205 give ID/1=101, ID/2=101 and ID/3=205.
        recs = mSAFConnect.Parent.InitObject("SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=" & CStr(mData("ID")) & " AND IDVDVoucher<>IDSourceDoc", "", "", "", SAFRecordSetType.Snapshot)
        ' The counter starts at 1, so the keys are 1-based, like the ID/1 key that Execute builds
        ' from pID.
        i = 1
        Do While (Not recs.EOF)
            SAFServFunctions.ParamsValue(mParams, New String() {"ID", CStr(i)}) = recs("IDSourceDoc")
            i = i + 1
            recs.NextRec()
        Loop
        recs = Nothing
        ' OnDelete can raise for a certified voucher or for one used on a VDBalanceDoc. It runs
        ' before the IDSourceDoc clearing below, so a refused delete changes nothing.
        OnDelete()
        ' Clears IDSourceDoc only on rows where the voucher is its own source. This removes the
        ' self-reference before the record is deleted. It runs after OnDelete, so a refused delete
        ' skips it.
        mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=NULL WHERE IDVDVoucher=" & CStr(mData("ID")) & " AND IDVDVoucher=IDSourceDoc", SQLExecuteEnum.Normal)
        ' The inner delete's result becomes the function's return value unchanged.
        ok = mData.Delete()
        ' The collected source documents are passed to SetStateToEmpty only when mData.Delete
        ' returned True. Nothing is sent when no row referred to another document.
        If ok AndAlso (SAFServFunctions.ParamsCount(mParams, New String() {"ID"}) > 0) Then
            ' A GDocument object is created only to run SetStateToEmpty with the collected IDs,
            ' and it is released right afterwards.
            doc = mSAFConnect.Parent.NewObject("GDocument")
            Call doc.Execute("SetStateToEmpty", mParams)
            doc = Nothing
        End If
        Return ok
    End Function
    
    ''' <summary>
    ''' Saves the current record in three stages. First, GDocument DocUpdate receives mData; if it
    ''' fails, the edit is cancelled. Next, for a record that is not newly added, the save is
    ''' refused when the partner change conflicts with a balance document. Last, a DocGUID is
    ''' assigned if needed and mData.Update does the actual write. Every refusal cancels the edit,
    ''' sets the Update attribute to False and returns False.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim recs As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim doc As ISAFObject
        Dim mParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        Dim isAdded As Boolean
        
        ' The ForceNullValue attribute decides two things below: whether a blank PartnerName is
        ' patched, and whether the balance-document check is skipped.
        isAdded = mData.Attributes(ISAFObjectAttributeEnum.ForceNullValue)
        If (isAdded) Then
            ' With Option Compare Text, this compares the string form of PartnerName with an empty
            ' string. A blank name is replaced with a single space before DocUpdate sees the
            ' record.
            If (CStr(mData("PartnerName")) = "") Then mData.let_Field("PartnerName", " ")
        End If
        doc = mSAFConnect.Parent.NewObject("GDocument")
        mParams = mSAFConnect.Parent.newISAFParams()
        ' DocObj is set to the inner object mData, not to this wrapper, so DocUpdate works on the
        ' raw record.
        SAFServFunctions.ParamsValue(mParams, New String() {"DocObj"}) = mData
        If (Not CBool(doc.Execute("DocUpdate", mParams))) Then
            ' The edit is rolled back on mData through CancelUpdate, and the Update attribute is
            ' then cleared, so the record is not left in a pending edit.
            ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.Update, False)
            Return False
        End If
        mParams = Nothing
        doc = Nothing
        If (Not isAdded) Then
            ' Looks for VDBalanceDoc rows that use this voucher as a source document, where the
            ' balance document's partner equals the IDPartner stored in GDocument for this ID but
            ' differs from the IDPartner now in mData. For example, stored partner 10, balance
            ' document partner 10 and edited partner 12 produce a row, so the save is refused.
            ' Editing any other field, with the partner still 10, produces no row.
            recs = mSAFConnect.Parent.InitObject("SELECT A.ID FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher = B.ID WHERE B.DocName = 'VDBalanceDoc' AND A.IDSourceDoc = " & CStr(mData("ID")) & " AND B.IDPartner = (SELECT X.IDPartner FROM GDocument X WHERE X.ID = " & CStr(mData("ID")) & ") AND B.IDPartner <> " & CStr(mData("IDPartner")), "", "", "", SAFRecordSetType.ForwardOnly)
            If (Not recs.EOF) Then
                ISAFObject_CancelUpdate()
                mData.let_Attributes(ISAFObjectAttributeEnum.Update, False)
                ' The translated message is stored on mData's ChkResults attribute. It does not go
                ' into mErrorDescription, which is the value this wrapper's Attributes(ChkResults)
                ' getter returns.
                mData.let_Attributes(ISAFObjectAttributeEnum.ChkResults, mSAFConnect.Parent.Translate("Err_UsedOnVDBalanceDoc",SAFLanguageEnum.SAFEng,SAFLanguageEnum.SAFBul))
                Return False
            End If
            recs = Nothing
        End If
        ' A new GUID string is assigned only when DocGUID is empty, so an existing value is kept
        ' on later saves. The assignment comes after the checks, so a refused save never uses one
        ' up.
        If (CStr(mData("DocGUID")) = "") Then mData.let_Field("DocGUID", Guid.NewGuid().ToString())
        ' The result of the inner Update is what the caller receives, once DocUpdate and the
        ' partner check have both passed.
        Return mData.Update
    End Function

    ''' <summary>
    ''' Post-save processing for an uncertified voucher. It runs the VDVoucher_AfterUpdate stored
    ''' procedure, settles the Explanation text and, when a series formula exists, a missing source
    ''' document number. It writes both straight to GDocument and may then post the document's
    ''' entries, depending on user options and access. Any error jumps to CleanUp, which releases
    ''' references. No result is assigned, so the caller always gets Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        Dim spResult As String
        Dim sExplanation As String = ""
        Dim doc As ISAFObject
        Dim sTempTable As String = ""
        Dim mParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        Dim docObj As ISAFObject
        Dim tmp As ISAFObject
        Dim sOptionName As String
        Dim sSourceDocNo As String = ""

1:
        ' mParams is replaced before it is used below, so this first instance is never filled.
        mParams = mSAFConnect.Parent.newISAFParams()
        ' Resume Next covers only the DocObj lookup, so a missing DocObj key leaves docObj as
        ' Nothing instead of stopping. Later errors go to CleanUp.
        On Error Resume Next
2:
        docObj = SAFServFunctions.ParamsValue(Params, New String() {"DocObj"})
        On Error GoTo CleanUp
3:
        If docObj Is Nothing Then
4:
            ' With no DocObj supplied, the voucher is loaded by the ID/1 parameter. It is stored
            ' back under DocObj, so later steps that read Params("DocObj"), and the caller holding
            ' Params, see the same object.
            docObj = mSAFConnect.Parent.InitObject("VDCash", "", "ID=" & CStr(SAFServFunctions.ParamsValue(Params, New String() {"ID", "1"})), "", SAFRecordSetType.Snapshot)
5:
            SAFServFunctions.ParamsValue(Params, New String() {"DocObj"}) = docObj
6:
        End If
7:
        ' Certified vouchers skip everything; the function goes straight to CleanUp.
        If Not CBool(docObj("IsCertified")) Then
8:
            If CBool(docObj("IsOutgo")) Then
9:
                ' SAFType returns "VDCash", so the option name becomes "PDInvoice.VDCashOut" for
                ' an outgoing voucher and "SDInvoice.VDCashIn" otherwise. The name selects the
                ' user-option group for ExplanationFromSourceDoc and is passed to GetExplanation.
                sOptionName = "PDInvoice." & SAFType & "Out"
10:
            Else
11:
                sOptionName = "SDInvoice." & SAFType & "In"
12:
            End If
13:
            ' The source document number is captured before the stored procedure runs, so the
            ' decision to generate one below rests on the value the record had when it was loaded.
            sSourceDocNo = CStr(docObj("SourceDocNo"))
14:
            mParams = mSAFConnect.Parent.newISAFParams()
15:
            ' The stored procedure's parameters are added by position 1 to 5 in call order: the
            ' voucher ID, the current user ID, two flags, and a fifth parameter with no input
            ' value and size 255 that is read back after execution.
            SAFServFunctions.ParamsValue(mParams, New String() {"Name"}) = "VDVoucher_AfterUpdate"
16:
            SAFServFunctions.AddSPParams(mParams, 1, 3, 1, docObj("ID"), 0)
17:
            SAFServFunctions.AddSPParams(mParams, 2, 3, 1, mSAFConnect.UserID, 0)
18:
            ' When CalcApproxRateDiff is present and equals 0, the third parameter is 0. Otherwise
            ' it is 1 when the value is 1 and DBNull for any other value, so 2 gives DBNull.
            If Params.Exists("CalcApproxRateDiff") And CInt(SAFServFunctions.ParamsValue(Params, New String() {"CalcApproxRateDiff"})) = 0 Then
19:
                SAFServFunctions.AddSPParams(mParams, 3, 16, 1, 0, 0)
20:
            Else
21:
                SAFServFunctions.AddSPParams(mParams, 3, 16, 1, If(CInt(SAFServFunctions.ParamsValue(Params, New String() {"CalcApproxRateDiff"})) = 1, CObj(1), DBNull.Value), 0)
22:
            End If
23:
            ' NoCheckApproxDifference maps 1 to 1 and every other value to DBNull. Unlike the flag
            ' above, a 0 here is sent as DBNull.
            SAFServFunctions.AddSPParams(mParams, 4, 16, 1, If(CInt(SAFServFunctions.ParamsValue(Params, New String() {"NoCheckApproxDifference"})) = 1, CObj(1), DBNull.Value), 0)
24:
            SAFServFunctions.AddSPParams(mParams, 5, 200, 2, Nothing, 255)
25:
            ' The procedure runs through the connection's ExecuteSP command. The values it returns
            ' are read back from the same mParams under SPParams.
            mSAFConnect.Execute("ExecuteSP", mParams)
26:
            ' The fifth parameter's value is read back into spResult under the key path
            ' SPParams/5/Value.
            spResult = CStr(SAFServFunctions.ParamsValue(mParams, New String() {"SPParams", "5", "Value"}))
27:
            mParams = Nothing
28:
            ' Explanation is rebuilt only when the stored text is blank after trimming. Otherwise
            ' the existing trimmed text is reused and written back.
            If Trim(CStr(docObj("Explanation"))) = "" Then
29:
                ' Returns one row per distinct other source document of this voucher, ordered by
                ' the first voucher row that uses it. For rows 1, 2 and 3 with sources 205, 101
                ' and 205, the order is 205 (row 1) then 101 (row 2). The recordset is
                ' disconnected, so Count is available.
                doc = mSAFConnect.Parent.InitObject("select D.ID, D.Explanation" & vbCrLf & _
                                                    "from (select IDSourceDoc, min(ID) as rowID" & vbCrLf & _
                                                    "       from VDVoucherRow with (nolock)" & vbCrLf & _
                                                    "       where IDVDVoucher=" & CStr(docObj("ID")) & " and IDSourceDoc<>IDVDVoucher" & vbCrLf & _
                                                    "       group by IDSourceDoc) A" & vbCrLf & _
                                                    "   inner join GDocument D with (nolock) on D.ID=A.IDSourceDoc" & vbCrLf & _
                                                    "order by A.rowID", "", "", "", SAFRecordSetType.Disconnected)
30:
                ' The source document's own explanation is copied only when exactly one source
                ' document exists and the user's ExplanationFromSourceDoc option under sOptionName
                ' is on. With two source documents, this step is skipped even when the option is
                ' set.
                If doc.Count = 1 And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, sOptionName, "ExplanationFromSourceDoc", 0, False)) Then
31:
                    sExplanation = CStr(doc("Explanation"))
32:
                End If
33:
                ' Fallback when no explanation was taken: GDocument GetExplanation receives the
                ' option name and the source-document recordset, not the voucher, as DocObj.
                If sExplanation = "" Then
34:
                    mParams = mSAFConnect.Parent.newISAFParams()
35:
                    SAFServFunctions.ParamsValue(mParams, New String() {"OptionName"}) = sOptionName
36:
                    SAFServFunctions.ParamsValue(mParams, New String() {"DocObj"}) = doc
37:
                    tmp = mSAFConnect.Parent.NewObject("GDocument")
38:
                    sExplanation = CStr(tmp.Execute("GetExplanation", mParams))
39:
                    tmp = Nothing
40:
                    mParams = Nothing
41:
                End If
42:
                ' The source-document recordset is released here, because doc is reused for a
                ' GDocument object below.
                doc = Nothing
43:
            Else
44:
                ' The existing explanation, trimmed, is what the SQL update below writes back.
                sExplanation = Trim(CStr(docObj("Explanation")))
45:
            End If
46:
            ' One GDocument object serves both WriteSourceDocNo and the EnterDocuments calls
            ' below, and CleanUp releases it.
            doc = mSAFConnect.Parent.NewObject("GDocument")
47:
            ' A number is generated only when the voucher has none and its linked document series
            ' has a non-empty Formula, read through the GRDocSeries link field.
            If sSourceDocNo = "" And Not (CStr(docObj("GRDocSeries.Formula")) = "") Then
48:
                ' The DocObj in Params is fully requeried before WriteSourceDocNo, so the command
                ' sees the record as saved. NoWrite is set in Params, and the resulting
                ' SourceDocNo is read back from Params and written by the SQL update below.
                CType(SAFServFunctions.ParamsValue(Params, New String() {"DocObj"}), ISAFObject).Attributes(ISAFObjectAttributeEnum.RequeryAll) = True
49:
                CType(SAFServFunctions.ParamsValue(Params, New String() {"DocObj"}), ISAFObject).Requery(True, False, False)
50:
                SAFServFunctions.ParamsValue(Params, New String() {"NoWrite"}) = True
51:
                doc.Execute("WriteSourceDocNo", Params)
52:
                sSourceDocNo = CStr(SAFServFunctions.ParamsValue(Params, New String() {"SourceDocNo"}))
53:
            End If
54:
            ' Explanation is always written, trimmed, with single quotes doubled, so Cash 'A' is
            ' stored as Cash ''A''. SourceDocNo is added to the SET list only when one exists, so
            ' an empty number never overwrites the stored value. The N prefix keeps Unicode text,
            ' and the statement runs with NoRecordsInTrans.
            mSAFConnect.ExecuteSQL("update GDocument" & vbCrLf & _
                                   "set Explanation=N'" & Replace(Trim(sExplanation), "'", "''") & "'" & vbCrLf & _
                                   If(sSourceDocNo = "", "", "   , SourceDocNo=N'" & Replace(Trim(sSourceDocNo), "'", "''") & "'" & vbCrLf) & _
                                   "where ID=" & CStr(docObj("ID")), SQLExecuteEnum.NoRecordsInTrans)
55:
            ' Posting is considered only when the user's access check for DOCUMENT of this type
            ' returns nonzero.
            If mSAFConnect.GetAccess(mSAFConnect.UserID, "DOCUMENT", SAFType, 0, 1024, "") <> 0 Then
56:
                ' EnterDocument takes priority: when it is set, the document is always entered.
                ' ReEnterDocument is consulted only when EnterDocument is off.
                If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument", 0, False)) <> 0 Then
57:
                    mParams = mSAFConnect.Parent.newISAFParams()
58:
                    SAFServFunctions.ParamsValue(mParams, New String() {"ID", "1"}) = docObj("ID")
59:
                    doc.Execute("EnterDocuments", mParams)
60:
                    mParams = Nothing
61:
                ElseIf CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "ReEnterDocument", 0, False)) <> 0 Then
62:
                    ' Re-entry runs only if the document already has bookings in BBooking or
                    ' BTBooking. UNION merges both tables into one count, so any single booking is
                    ' enough.
                    tmp = mSAFConnect.Parent.InitObject("SELECT ID FROM BBooking WHERE IDDoc=" & CStr(docObj("ID")) & " UNION SELECT ID FROM BTBooking WHERE IDDoc=" & CStr(docObj("ID")), "", "", "", SAFRecordSetType.Disconnected)
63:
                    If tmp.Count > 0 Then
64:
                        mParams = mSAFConnect.Parent.newISAFParams()
65:
                        SAFServFunctions.ParamsValue(mParams, New String() {"ID", "1"}) = docObj("ID")
66:
                        doc.Execute("EnterDocuments", mParams)
67:
                        mParams = Nothing
68:
                    End If
69:
                    tmp = Nothing
70:
                End If
71:
            End If
72:
        End If
' Reached both at the normal end and from any error after the DocObj lookup. Resume Next keeps the
' cleanup itself from raising.
CleanUp:
        On Error Resume Next
73:
        doc = Nothing
74:
        docObj = Nothing
75:
        tmp = Nothing
76:
        ' The temporary table is dropped only when sTempTable holds a non-blank name, and only if
        ' the table exists, which OBJECT_ID checks.
        If Trim(sTempTable) <> "" Then
77:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTempTable & "', N'U') IS NOT NULL DROP TABLE " & sTempTable, SQLExecuteEnum.NoRecords)
78:
        End If
    End Function

    ''' <summary>
    ''' Builds a BDBookingO from this document through VDVoucher CreateBookingOrder. Params is
    ''' passed by reference, so the caller's params gain the SourceDoc and TargetDoc keys. No result
    ''' is assigned, so the call returns Nothing.
    ''' </summary>
    Public Function CreateBDBookingO(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        Dim voucher As ISAFObject
        voucher = mSAFConnect.Parent.NewObject("VDVoucher")
        SAFServFunctions.ParamsValue(pParams, New String() {"SourceDoc"}) = "VDCash"
        SAFServFunctions.ParamsValue(pParams, New String() {"TargetDoc"}) = "BDBookingO"
        voucher.Execute("CreateBookingOrder", pParams)
        voucher = Nothing
    End Function

    ''' <summary>
    ''' Passes settlement conversion to VDVoucher, using the current record's DocName as SourceDoc.
    ''' For records created through AddNew, that DocName is "VDCash". Like CreateBDBookingO, it
    ''' returns Nothing.
    ''' </summary>
    Public Function ConvertSettlement(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        Dim voucher As ISAFObject
        voucher = mSAFConnect.Parent.NewObject("VDVoucher")
        SAFServFunctions.ParamsValue(pParams, New String() {"SourceDoc"}) = mData("DocName")
        voucher.Execute("ConvertSettlement", pParams)
        voucher = Nothing
    End Function

    ''' <summary>
    ''' Creates an invoice from one incoming voucher through the VDVoucher_CreateAPInvoice stored
    ''' procedure, reporting progress to an optional callback. Outgoing vouchers are refused with a
    ''' translated message. It writes the new ID under TargetID/1 and the voucher ID under ReturnID
    ''' in the caller's params. Any message returned by the procedure is shown at the end, when a
    ''' callback exists.
    ''' </summary>
    Private Function CreateAPInvoice(ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        Dim newID As Integer
        Dim errMsg As String = ""
        Dim docID As Integer
        Dim recs As ISAFObject
        Dim callback As ISAFCallback = Nothing
        Dim mParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

        ' The callback is optional, and every notification and message box below is skipped when
        ' it is absent.
        If params.Exists("CallBack") Then
            callback = SAFServFunctions.ParamsValue(params, New String() {"CallBack"})
        End If
        If callback IsNot Nothing Then
            ' Start is sent before the ID count is checked, so input that is rejected there gets a
            ' Start with no Progress or Finish.
            callback.Notify(1001, enuSAFNotifies.Start, "", 2)
        End If
        ' Works only when exactly one ID is supplied. With two IDs, or none, nothing is created
        ' and no message is shown.
        If SAFServFunctions.ParamsCount(params, New String() {"ID"}) = 1 Then
            docID = CInt(SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}))
            ' IsOutgo is read from L_VDVoucher by IDRef using a forward-only recordset, and only
            ' the first row is used.
            recs = mSAFConnect.Parent.InitObject("select IsOutgo from L_VDVoucher with (nolock) where IDRef=" & CStr(docID), "", "", "", SAFRecordSetType.ForwardOnly)
            If CBool(recs("IsOutgo")) Then
                recs = Nothing
                If callback IsNot Nothing Then
                    callback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_APInvoiceNotAllowed", SAFLanguageEnum.SAFEng, SAFLanguageEnum.SAFBul), SAFMsgBoxStyle.Exclamation, "", "", 0)
                End If
            Else
                recs = Nothing
                mParams = mSAFConnect.Parent.newISAFParams()
                SAFServFunctions.ParamsValue(mParams, New String() {"Name"}) = "VDVoucher_CreateAPInvoice"
                SAFServFunctions.AddSPParams(mParams, 1, 3, 1, docID, 0)
                SAFServFunctions.AddSPParams(mParams, 2, 200, 2, Nothing, 255)
                ' The third parameter starts from newID, which is still 0 here, and is read back
                ' after execution.
                SAFServFunctions.AddSPParams(mParams, 3, 3, 2, newID, 0)
                If callback IsNot Nothing Then
                    callback.Notify(1001, enuSAFNotifies.Progress, "", Nothing)
                End If
                mSAFConnect.Execute("ExecuteSP", mParams)
                errMsg = CStr(SAFServFunctions.ParamsValue(mParams, New String() {"SPParams", "2", "Value"}))
                ' newID stays 0 when the procedure returns DBNull for the third parameter, so
                ' TargetID/1 is then 0.
                If Not IsDBNull(SAFServFunctions.ParamsValue(mParams, New String() {"SPParams", "3", "Value"})) Then
                    newID = CInt(SAFServFunctions.ParamsValue(mParams, New String() {"SPParams", "3", "Value"}))
                End If
                ' The results are written into the caller's params, which are passed by reference.
                SAFServFunctions.ParamsValue(params, New String() {"TargetID", "1"}) = newID
                SAFServFunctions.ParamsValue(params, New String() {"ReturnID"}) = docID
                If callback IsNot Nothing Then
                    callback.Notify(1001, enuSAFNotifies.Progress, "", Nothing)
                    callback.Notify(1001, enuSAFNotifies.Finish, "", Nothing)
                End If
            End If
        End If
        mParams = Nothing
        ' errMsg stays empty on the refused and skipped paths, so only a message returned by the
        ' procedure is shown here, and only when a callback exists.
        If Not (errMsg = "") And Not (callback Is Nothing) Then
            callback.MsgBox(1001, errMsg, SAFMsgBoxStyle.Exclamation, "", "", 0)
        End If
    End Function
    
    ''' <summary>
    ''' When no params are given, a new set is created and, for a nonzero pID, filled with ID/1.
    ''' Because params is ByRef, the caller's variable receives it. Under Option Compare Text, the
    ''' Select Case matches names without regard to case, so "afterupdate" reaches AfterUpdate. Any
    ''' other name goes to mData.Execute.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If (pID <> 0) Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "ConvertSettlement"
                Return ConvertSettlement(params)
            Case "CreateBDBookingO"
                Return CreateBDBookingO(params)
            Case "CreateAPInvoice"
                Return CreateAPInvoice(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function
    
    ''' <summary>
    ''' Builds mData's field list from scratch. Clear runs first, so a second call does not
    ''' duplicate fields. Object fields describe links: LinkObject names the target,
    ''' LinkProperty.Name the target column, and LinkProperty.Value the local field whose value
    ''' fills the &lt;?&gt; in LinkQuery. The method finishes by setting JoinSQL and the default
    ''' Query.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields  As ISAFFields
        Dim Field   As ISAFField

        Fields = mData.Fields
        Fields.Clear()
        ' ID is a key field that cannot be set directly, because noSet is on. Delete, Update and
        ' AfterUpdate build their SQL from it.
        Field = Fields.newField()
        With Field
            .Name = "ID"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
        
        ' Text fields that carry the Unicode attribute here use size 127. FILESOURCE, at 512, is
        ' the largest string field and is not Unicode.
        Field = Fields.newField()
        With Field
            .Name = "STATEREFERENCENO"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Unicode) = True
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            ' PAYMENTTYPE and, further down, DOCSTATE and DEALSTATE are one-character codes.
            ' BOOKSTATE has size 2.
            .Name = "PAYMENTTYPE"
            .FType = SAFDataType.Str
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "PAYMENTCOST"
            .FType = SAFDataType.Str
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "PAYMENTBALANCECODE"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "PARTNERNAME"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Unicode) = True
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
        
        ' The Arr type is used for the partner ID/code lists, the account ID/code lists,
        ' EXPLANATION and DESCRIPTION.
        Field = Fields.newField()
        With Field
            .Name = "PARTNERIDS"
            .FType = SAFDataType.Arr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "PARTNERCODES"
            .FType = SAFDataType.Arr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "PARTNERADDR"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Unicode) = True
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            ' AfterUpdate reads ISOUTGO to choose the PDInvoice or SDInvoice option group.
            .Name = "ISOUTGO"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "FILESOURCE"
            .FType = SAFDataType.Str
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "COUNTRY"
            .FType = SAFDataType.Str
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "ACCOUNTIDS"
            .FType = SAFDataType.Arr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "ACCOUNTCODES"
            .FType = SAFDataType.Arr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
        End With
        Fields.Add(Field)
    
        ' SYS_FLAGS and TS are key fields that cannot be set directly.
        Field = Fields.newField()
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TS"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        ' The total and tax amounts come in plain, BASE and REF variants, all currency, nullable
        ' and not directly settable.
        Field = Fields.newField()
        With Field
            .Name = "TOTALAMOUNT"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        ' SOURCEDOCNO is indexed and cannot be set directly. AfterUpdate generates it when it is
        ' missing and writes it to GDocument with SQL.
        Field = Fields.newField()
        With Field
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Unicode) = True
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)

        ' The two REXCHANGERATE fields are key fields, while the plain EXCHANGERATE fields further
        ' down are nullable and not keys.
        Field = Fields.newField()
        With Field
            .Name = "REXCHANGERATEREF"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "REFERENCENO"
            .FType = SAFDataType.Str
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "PROMPTDATE"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.Percent
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "ISCHANGED"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        ' ISCERTIFIED is the only field marked NoUpdate. IsValid, OnDelete and AfterUpdate all
        ' read it, and a True value blocks saving, deleting and post-save processing.
        Field = Fields.newField()
        With Field
            .Name = "ISCERTIFIED"
            .Attributes(ISAFFieldAttributeEnum.NoUpdate) = True
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GROSS_NET"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "EXTERNALID"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Unicode) = True
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        ' EXPLANATION is an Arr field. AfterUpdate reads it through CStr and overwrites it with
        ' SQL.
        Field = Fields.newField()
        With Field
            .Name = "EXPLANATION"
            .FType = SAFDataType.Arr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOCSTATE"
            .FType = SAFDataType.Str
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOCNO"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOCNAME"
            .FType = SAFDataType.Str
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)

        ' DOCGUID is a GUID key. Update fills it with a new GUID string when it is empty.
        Field = Fields.newField()
        With Field
            .Name = "DOCGUID"
            .FType = SAFDataType.GUID
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOCDATE"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DESCRIPTION"
            .FType = SAFDataType.Arr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DEALSTATE"
            .FType = SAFDataType.Str
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DEALDATE"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)

        ' BOOKSTATE is the only field given a default value, "N", in this list.
        Field = Fields.newField()
        With Field
            .Name = "BOOKSTATE"
            .FType = SAFDataType.Str
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.Nullable) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        ' IDVRCASHDESK is required and, unlike most ID fields, has no noSet attribute. IsValid
        ' also refuses a value of 0.
        Field = Fields.newField()
        With Field
            .Name = "IDVRCASHDESK"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        Fields.Add(Field)
        
        ' IDREF carries the primary index. It matches the Clustered and Primary entries returned
        ' by Attributes, and the GDOCUMENT, VDVOUCHERROW and VDVOUCHERADDENTRY links key off it.
        Field = Fields.newField()
        With Field
            .Name = "IDREF"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .IndexType = IndexTypeEnum.Primary
        End With
        Fields.Add(Field)

        ' GDOCUMENT is index-only and links a single GDocument object whose ID equals IDREF. The
        ' Requery flag is set on it, as on VDVOUCHERROW and DDSTOREDROW.
        Field = Fields.newField()
        With Field
            .Name = "GDOCUMENT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.IndexOnly) = True
            .LinkAttributes = LinkAttributeEnum.SingleObject + LinkAttributeEnum.Requery + LinkAttributeEnum.Vector
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(Field)

        ' VDVOUCHERROW holds the voucher's rows, matched by IDVDVOUCHER = IDREF. Delete and
        ' AfterUpdate query these rows directly in SQL.
        Field = Fields.newField()
        With Field
            .Name = "VDVOUCHERROW"
            .FType = SAFDataType.Object
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.Array + LinkAttributeEnum.Requery + LinkAttributeEnum.Vector
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(Field)

        ' VDVOUCHERADDENTRY uses the same key as the rows, IDVDVOUCHER = IDREF, but has only the
        ' Array flag.
        Field = Fields.newField()
        With Field
            .Name = "VDVOUCHERADDENTRY"
            .FType = SAFDataType.Object
            .LinkObject = "VDVOUCHERADDENTRY"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(Field)

        ' ObjectLoad links, like VRCASHDESK, load one referenced record from the matching ID field
        ' of this document.
        Field = Fields.newField()
        With Field
            .Name = "VRCASHDESK"
            .FType = SAFDataType.Object
            .LinkObject = "VRCASHDESK"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVRCASHDESK"
            End With
        End With
        Fields.Add(Field)

        ' The remaining numeric reference fields from here on are key, required and not directly
        ' settable. Each one pairs with an ObjectLoad link further down.
        Field = Fields.newField()
        With Field
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
   
        Field = Fields.newField()
        With Field
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
    
        Field = Fields.newField()
        With Field
            .Name = "IDDRSTORE"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "IDGRTAX"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDOWNER"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
        
        ' IDPARTNER is indexed. IsValid requires it to be nonzero, and Update compares it with the
        ' stored partner.
        Field = Fields.newField()
        With Field
            .Name = "IDPARTNER"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)
      
        Field = Fields.newField()
        With Field
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDWORKER"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)
      
        Field = Fields.newField()
        With Field
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDSAFFILE"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.Num
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .IndexType = IndexTypeEnum.Simple
        End With
        Fields.Add(Field)


        ' OnAddNew sets REFTYPE to "VDVoucher" on every new record. The field is a required,
        ' indexed key of up to 30 characters.
        Field = Fields.newField()
        With Field
            .Name = "REFTYPE"
            .FType = SAFDataType.Str
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .IndexType = IndexTypeEnum.Simple
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
        End With
        Fields.Add(Field)

        ' SOURCEDOCVDVROW lists voucher rows of any voucher that name this document as their
        ' source, matched on ID rather than IDREF.
        Field = Fields.newField()
        With Field
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)


        ' PARTNERBACC and OWNERBACC both link GRBANKACCOUNT, distinguished only by the local ID
        ' field they use.
        Field = Fields.newField()
        With Field
            .Name = "PARTNERBACC"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "OWNERBACC"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        Fields.Add(Field)

        ' GRDOCSERIES is the link AfterUpdate reads through the dotted name GRDocSeries.Formula.
        Field = Fields.newField()
        With Field
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        Fields.Add(Field)

        ' The links from here on match other tables on this document's ID. GRCOMMENT, PREVDOCREL,
        ' NEXTDOCREL and GDTAX are vector arrays.
        Field = Fields.newField()
        With Field
            .Name = "GRCOMMENT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.Array + LinkAttributeEnum.Vector
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "PREVDOCREL"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.Array + LinkAttributeEnum.Vector
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.Array + LinkAttributeEnum.Vector
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GDTAX"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.Array + LinkAttributeEnum.Vector
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)
        
        ' JOURNALENTRY is a single BBooking object, while TJOURNALENTRY is an array of BTBooking.
        ' AfterUpdate checks both tables before re-entering bookings.
        Field = Fields.newField()
        With Field
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.SingleObject + LinkAttributeEnum.Vector
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GAREGISTER1"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GAREGISTER2"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GAREGISTER3"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GAREGISTER4"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GAREGISTER5"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GBREGISTER1"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GBREGISTER2"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GBREGISTER3"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GBREGISTER4"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GBREGISTER5"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DRSTORE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GRPROJECT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GRTAX"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        Fields.Add(Field)
        
        Field = Fields.newField()
        With Field
            .Name = "GRCURRENCY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "SAFUSER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        Fields.Add(Field)

        ' OWNER, PARTNER and GRCOMPANY all link GRCOMPANY, through IDOWNER, IDPARTNER and
        ' IDGRCOMPANY respectively.
        Field = Fields.newField()
        With Field
            .Name = "OWNER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "PARTNER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GRCOMPANY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        Fields.Add(Field)

        ' WORKER and EREMPLOYEE both link EREMPLOYEE, through IDWORKER and IDEREMPLOYEE.
        Field = Fields.newField()
        With Field
            .Name = "WORKER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.Array + LinkAttributeEnum.Vector
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        ' SAFBTRANSACTION is linked twice: once where this document is the source, and once where
        ' it is the owning document. This matches the two SAFBTransaction entries in
        ' Delete_Relations.
        Field = Fields.newField()
        With Field
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "GDCONTRACT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        Fields.Add(Field)


        ' DDSTOREDROW is also linked twice, by IDGDOCUMENT and by IDDOC. Only the first link has
        ' the Requery and Vector flags.
        Field = Fields.newField()
        With Field
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.Array + LinkAttributeEnum.Requery + LinkAttributeEnum.Vector
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)


        Field = Fields.newField()
        With Field
            .Name = "SAFFILE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        Fields.Add(Field)


        Field = Fields.newField()
        With Field
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        ' GDDRAFT is linked through both IDCREATEDDOC1 and IDCREATEDDOC2. Delete_Relations lists
        ' the same pair.
        Field = Fields.newField()
        With Field
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.Array
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "BRACCOUNT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.noSet) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.ObjectLoad
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        Fields.Add(Field)

        ' JoinSQL limits VDVoucher rows to DocName VDCash, the value OnAddNew assigns. Query sets
        ' the default select, which the Query property can later replace.
        mData.Attributes(ISAFObjectAttributeEnum.JoinSQL) = "SELECT * FROM VDVoucher WHERE DocName='VDCash'"
        mData.Query = "SELECT * FROM VDCASH"
    End Sub
    
    ''' <summary>
    ''' The type name "VDCash" is used in AfterUpdate's option names and its access check.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "VDCash"
        End Get
    End Property
    
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
    
    ''' <summary>
    ''' OnAddNew runs whatever mData.AddNew returned, and that result is passed back unchanged.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim ret As Boolean
        ret = mData.AddNew()
        OnAddNew()
        Return ret
    End Function
    
    ''' <summary>
    ''' Update calls this on its failure paths, so the rollback always goes through mData.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    
    ''' <summary>
    ''' The navigation members pass the call to mData unchanged, so the cursor and EOF/BOF state
    ''' live entirely in the inner object.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function
    
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property
    
    ''' <summary>
    ''' The optional defaults here apply when callers omit arguments through this interface.
    ''' AfterUpdate calls Requery(True, False, False) on DocObj explicitly.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    
    Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    
    Private ReadOnly Property ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    
    Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    
    ''' <summary>
    ''' The getter reads straight from mData. The setter splits assignments in two: object
    ''' references (not strings) are set with reference semantics, and other values go through
    ''' let_Field or a dotted path into a linked object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' In VB, IsReference is True for strings, so strings are excluded here to send text
            ' down the value path.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
                Dim iPos As Integer
                ' A dotted name is split at the first dot only, after AbsAddRef is turned on in
                ' mData. For "Partner.Name", the linked object is mData.Field("Partner") and
                ' "Name" is set on it. For "A.B.C", "B.C" is passed on to the linked object.
                If (InStr(1, pIndex, ".", CompareMethod.Binary) > 0) Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.AbsAddRef, True)
                    iPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim linkedObj As ISAFObject
                    Dim sArg2 As Object
                    linkedObj = mData.Field(Left$(pIndex, iPos - 1))
                    sArg2 = Mid$(pIndex, iPos + 1)
                    linkedObj.Field(sArg2) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property
    
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
    
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    
    ''' <summary>
    ''' The getter answers Clustered, Delete_Relations, ChkResults, MayBeEmpty, DoNotCloneParentRef
    ''' and LoadSequence here and passes every other index to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.Clustered
                    Dim mParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
                    ' Each call builds a new params object with Clustered and Primary both set to
                    ' IDREF, matching IDREF's primary index.
                    mParams = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(mParams, New String() {"Clustered"}) = "IDREF"
                    SAFServFunctions.ParamsValue(mParams, New String() {"Primary"}) = "IDREF"
                    Return mParams
                Case ISAFObjectAttributeEnum.Delete_Relations
                    ' The array has 42 rows, indices 0 to 41, each holding a table name, a column
                    ' and a Boolean. The Boolean is True only for VDVoucherRow by IDSOURCEDOC,
                    ' BDBookingO by IDSOURCEDOC and DOPosition by IDGDOCUMENT. The first seven
                    ' rows use IDVDVOUCHER, and the rest use document-level columns.
                    Dim Arr(,) As Object
                    Arr = New Object(41, 2) {}
                    Arr(0, 0) = "VDVoucherRow"
                    Arr(0, 1) = "IDVDVOUCHER"
                    Arr(0, 2) = False
                    Arr(1, 0) = "VDVoucherAddEntry"
                    Arr(1, 1) = "IDVDVOUCHER"
                    Arr(1, 2) = False
                    Arr(2, 0) = "VPBalanceVoucher"
                    Arr(2, 1) = "IDVDVOUCHER"
                    Arr(2, 2) = False
                    Arr(3, 0) = "VPIMadeOutVoucher"
                    Arr(3, 1) = "IDVDVOUCHER"
                    Arr(3, 2) = False
                    Arr(4, 0) = "VPPassbookAmount"
                    Arr(4, 1) = "IDVDVOUCHER"
                    Arr(4, 2) = False
                    Arr(5, 0) = "VPSettlVoucher"
                    Arr(5, 1) = "IDVDVOUCHER"
                    Arr(5, 2) = False
                    Arr(6, 0) = "VPIMadeOutPenalty"
                    Arr(6, 1) = "IDVDVOUCHER"
                    Arr(6, 2) = False
                    Arr(7, 0) = "VDVoucherRow"
                    Arr(7, 1) = "IDSOURCEDOC"
                    Arr(7, 2) = True
                    Arr(8, 0) = "GRComment"
                    Arr(8, 1) = "IDGDOCUMENT"
                    Arr(8, 2) = False
                    Arr(9, 0) = "GDocRel"
                    Arr(9, 1) = "IDPREVDOC"
                    Arr(9, 2) = False
                    Arr(10, 0) = "GDocRel"
                    Arr(10, 1) = "IDNEXTDOC"
                    Arr(10, 2) = False
                    Arr(11, 0) = "GDTax"
                    Arr(11, 1) = "IDGDOCUMENT"
                    Arr(11, 2) = False
                    Arr(12, 0) = "BBooking"
                    Arr(12, 1) = "IDDOC"
                    Arr(12, 2) = False
                    Arr(13, 0) = "BDBookingO"
                    Arr(13, 1) = "IDSOURCEDOC"
                    Arr(13, 2) = True
                    Arr(14, 0) = "BTBooking"
                    Arr(14, 1) = "IDDOC"
                    Arr(14, 2) = False
                    Arr(15, 0) = "BPBookingRow"
                    Arr(15, 1) = "IDDOC"
                    Arr(15, 2) = False
                    Arr(16, 0) = "BPDaybookRow"
                    Arr(16, 1) = "IDGDOCUMENT"
                    Arr(16, 2) = False
                    Arr(17, 0) = "VPBalanceVoucher"
                    Arr(17, 1) = "IDGDOCUMENT"
                    Arr(17, 2) = False
                    Arr(18, 0) = "VPBalanceDoc"
                    Arr(18, 1) = "IDGDOCUMENT"
                    Arr(18, 2) = False
                    Arr(19, 0) = "VPIBalanceRow"
                    Arr(19, 1) = "IDGDOCUMENT"
                    Arr(19, 2) = False
                    Arr(20, 0) = "VPIBalanceDoc"
                    Arr(20, 1) = "IDGDOCUMENT"
                    Arr(20, 2) = False
                    Arr(21, 0) = "VPIBalanceDoc"
                    Arr(21, 1) = "IDSOURCEDOC"
                    Arr(21, 2) = False
                    Arr(22, 0) = "VPIBalanceDoc"
                    Arr(22, 1) = "IDSDINVOICE"
                    Arr(22, 2) = False
                    Arr(23, 0) = "VPIMadeOutVoucher"
                    Arr(23, 1) = "IDGDOCUMENT"
                    Arr(23, 2) = False
                    Arr(24, 0) = "VPIMadeOutDoc"
                    Arr(24, 1) = "IDGDOCUMENT"
                    Arr(24, 2) = False
                    Arr(25, 0) = "VPIMadeOutPenalty"
                    Arr(25, 1) = "IDGDOCUMENT"
                    Arr(25, 2) = False
                    Arr(26, 0) = "VPFlowRow"
                    Arr(26, 1) = "IDGDOCUMENT"
                    Arr(26, 2) = False
                    Arr(27, 0) = "VPFlowDoc"
                    Arr(27, 1) = "IDGDOCUMENT"
                    Arr(27, 2) = False
                    Arr(28, 0) = "VPSettlVoucher"
                    Arr(28, 1) = "IDGDOCUMENT"
                    Arr(28, 2) = False
                    Arr(29, 0) = "VPSettlDoc"
                    Arr(29, 1) = "IDGDOCUMENT"
                    Arr(29, 2) = False
                    Arr(30, 0) = "SAFBTransaction"
                    Arr(30, 1) = "IDSOURCEDOC"
                    Arr(30, 2) = False
                    Arr(31, 0) = "SAFBTransaction"
                    Arr(31, 1) = "IDGDOCUMENT"
                    Arr(31, 2) = False
                    Arr(32, 0) = "VPTelebankRow"
                    Arr(32, 1) = "IDGDOCUMENT"
                    Arr(32, 2) = False
                    Arr(33, 0) = "DOPosition"
                    Arr(33, 1) = "IDGDOCUMENT"
                    Arr(33, 2) = True
                    Arr(34, 0) = "DDStoreDRow"
                    Arr(34, 1) = "IDGDOCUMENT"
                    Arr(34, 2) = False
                    Arr(35, 0) = "DDStoreDRow"
                    Arr(35, 1) = "IDDOC"
                    Arr(35, 2) = False
                    Arr(36, 0) = "SAFNoteRow"
                    Arr(36, 1) = "IDGDOCUMENT"
                    Arr(36, 2) = False
                    Arr(37, 0) = "SAFNote"
                    Arr(37, 1) = "IDGDOCUMENT"
                    Arr(37, 2) = False
                    Arr(38, 0) = "GDDraft"
                    Arr(38, 1) = "IDCREATEDDOC1"
                    Arr(38, 2) = False
                    Arr(39, 0) = "GDDraft"
                    Arr(39, 1) = "IDCREATEDDOC2"
                    Arr(39, 2) = False
                    Arr(40, 0) = "BPGLedgerRow"
                    Arr(40, 1) = "IDGDOCUMENT"
                    Arr(40, 2) = False
                    Arr(41, 0) = "VPIKMDInf"
                    Arr(41, 1) = "IDGDOCUMENT"
                    Arr(41, 2) = False
                    Return Arr
                ' Returns the message from the last failed IsValid call, not mData's ChkResults
                ' attribute, which Update writes to.
                Case ISAFObjectAttributeEnum.ChkResults
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.MayBeEmpty
                    Return False
                Case ISAFObjectAttributeEnum.DoNotCloneParentRef
                    Return False
                Case ISAFObjectAttributeEnum.LoadSequence
                    Return 23
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' The setter always writes to mData, even for indexes the getter answers itself, so
            ' reading them back through this wrapper still gives the local values. Objects that
            ' are not strings are set by reference, and other values through let_Attributes.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Tag is stored only on mData.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Each assignment replaces mSAFConnect, but mData is created and initialized only on the first
    ''' one. A later connection is therefore not passed to mData.SAFConnect. InitFields runs last
    ''' because it fills the mData that was just created.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If (mData Is Nothing) Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The parent is stored here and is separate from mData.Parent, which the SAFConnect setter
    ''' points at this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
