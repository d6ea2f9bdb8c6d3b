' Wraps a generic record-set object (mData) as a balancing voucher exposed to COM, and adds its
' own rules for delete, update, validation and post-save work on top of it. It also builds new
' vouchers that offset pairs of referenced documents against each other. Nearly every interface
' member forwards to mData, which the SAFConnect setter creates and fills with the schema from
' InitFields, so that setter has to run before anything else. CreateVDBalanceDoc stages document
' pairs in a temporary table and writes one voucher per currency, rate, partner and date group,
' with signed rows that net to zero. It then runs AfterUpdate, the stored-procedure, partner-code,
' numbering and booking step, on each new voucher, and Delete resets the referenced documents'
' state after the voucher is removed. Option Compare Text makes the plain string comparisons here
' ignore case, including Select Case in Execute and the RefType = "SDInvoice" tests.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' Registers the class for COM under the shown ProgId, with no generated class interface and
''' ISAFObject as the default interface. Because the ISAFObject members are declared Private, COM
''' callers reach them only through that interface. The Public AfterUpdate and CreateVDBalanceDoc
''' are reached by name through Execute, which dispatches both of them.
''' </summary>
<ProgId("VDBalanceDoc_NET.VDBalanceDoc")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class VDBalanceDoc
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection supplied through the SAFConnect setter. It is used for SQL statements,
    ''' translations, user options, access and audit checks, and through its Parent for creating
    ''' other objects and parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records, fields and cursor; almost every member of this
    ''' class forwards to it. It stays Nothing until SAFConnect is first assigned, so calling any
    ''' forwarding member before that fails on a null reference.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation message, written by IsValid and handed out by the Attributes getter for
    ''' index 37. It starts empty and is only overwritten when a check fails, so a later successful
    ''' IsValid leaves the previous text in place.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Guard that Delete runs before anything is written. A voucher whose IsCertified field is
    ''' truthy raises error number -2147220892 with source SAFServer and a translated description.
    ''' Delete has no error handler, so the error leaves Delete and the UPDATE and delete that
    ''' follow never run.
    ''' </summary>
    Private Sub OnDelete()
        If mData.Field("IsCertified") Then
            ' Clears any pending error first, so the source and description set next belong only
            ' to this raise and carry nothing over from an earlier failure.
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum))
            Err.Raise(-2147220892)
        End If
    End Sub

    ''' <summary>
    ''' Runs after every AddNew to stamp the record type, even when mData.AddNew reports failure.
    ''' The DocName written here is the same value the SELECT in InitFields filters on. A record
    ''' stamped with anything else would not match that SELECT.
    ''' </summary>
    Private Sub OnAddNew()
        mData.Field("DocName") = "VDBalanceDoc"
        mData.Field("REFTYPE") = "VDVoucher"
    End Sub

    ''' <summary>
    ''' Validity is checked in two stages. The inner object's own check runs first, and on failure
    ''' its attribute 37 text is copied into mErrorDescription. Then comes the balance rule:
    ''' TotalAmount must be exactly zero, so 0 passes while 10, or even 0.01, fails with the
    ''' translated Err_VDBalanceNotEqual text. Callers read either message back through Attributes
    ''' index 37.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            If mData.IsValid = False Then
                mErrorDescription = mData.Attributes(CType(37, ISAFObjectAttributeEnum))
                Return False
            End If
            ' CDec turns the stored value into a Decimal, so the test is exact with no rounding
            ' tolerance. A DBNull in the field makes CDec throw instead of returning False.
            If CDec(mData.Field("TotalAmount")) <> 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_VDBalanceNotEqual", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum))
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Deletes the voucher and then resets the state of the documents it was offsetting. The order
    ''' is: read the referenced document IDs, run the certified check, detach rows that point back
    ''' at the voucher itself, then delete the record.
    ''' </summary>
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        ' pParams collects the referenced document IDs first, so the list reflects the voucher's
        ' rows as they stood before the UPDATE and the delete below.
        Dim pParams As ISAFParams
        pParams = mSAFConnect.Parent.newISAFParams
        Dim iReference As ISAFObject
        ' The IDVDVoucher<>IDSourceDoc condition leaves out rows that point back at the voucher
        ' itself. Those are exactly the rows the later UPDATE detaches, and they are never passed
        ' to SetStateToEmpty.
        iReference = mSAFConnect.Parent.InitObject("SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=" & mData.Field("ID") & " AND IDVDVoucher<>IDSourceDoc", "", "", "", CType(4, SAFRecordSetType))
        ' Keys are numbered from 1 in read order and duplicates are not merged. Rows with
        ' IDSourceDoc 11, 12 and 11 give ID/1=11, ID/2=12 and ID/3=11, and ParamsCount later
        ' reports 3.
        Dim rowIndex As Integer = 1
        While iReference.EOF = False
            ParamsValue(pParams, "ID", CStr(rowIndex)) = iReference.Field("IDSourceDoc")
            rowIndex = rowIndex + 1
            iReference.NextRec()
        End While
        iReference = Nothing

        ' Raises for a certified voucher before the UPDATE below has run.
        OnDelete()
        'Fix issue with vouchers created with sp
        mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=NULL WHERE IDVDVoucher=" & mData.Field("ID") & " AND IDVDVoucher=IDSourceDoc", CType(0, SQLExecuteEnum))
        Delete = mData.Delete
        ' SetStateToEmpty is called only when the record was deleted and at least one other
        ' document was referenced. A voucher with no such rows skips it.
        If Delete AndAlso ParamsCount(pParams, "ID") > 0 Then
            ' A fresh GDocument object receives the whole ID/1..ID/n list in a single
            ' SetStateToEmpty call. That object exists only inside this With block.
            With mSAFConnect.Parent.NewObject("GDocument")
                .Execute("SetStateToEmpty", pParams, 0)
            End With
        End If
    End Function

    ''' <summary>
    ''' Saving takes three steps in a fixed order: an optional placeholder for an empty PartnerName,
    ''' the DocUpdate step of a separate GDocument object, and finally mData.Update. If DocUpdate
    ''' answers False, the pending edit is cancelled, attribute 22 is set to False and the function
    ''' exits with its default False. In that case mData.Update is never reached and no GUID is
    ''' assigned.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' When attribute 17 is true, an empty PartnerName is replaced by a single space. A name
        ' that already holds only spaces is not equal to "" and is left as it is.
        If CBool(mData.Attributes(CType(17, ISAFObjectAttributeEnum))) = True AndAlso CStr(mData.Field("PartnerName")) = "" Then mData.Field("PartnerName") = " "

        Dim TmpDoc As ISAFObject
        TmpDoc = mSAFConnect.Parent.NewObject("GDocument")
        Dim pParams As ISAFParams
        pParams = mSAFConnect.Parent.newISAFParams

        ' DocObj carries the inner mData object, not this wrapper, so DocUpdate works directly on
        ' the record being saved.
        ParamsValue(pParams, "DocObj") = mData
        If CBool(TmpDoc.Execute("DocUpdate", pParams, 0)) = False Then
            ISAFObject_CancelUpdate()
            mData.Attributes(CType(22, ISAFObjectAttributeEnum)) = False
            Exit Function
        Else
            pParams = Nothing
            TmpDoc = Nothing
        End If

        ' A GUID is generated only when DocGUID is empty, so a record keeps its GUID across later
        ' saves. It is assigned after DocUpdate succeeds and just before mData.Update writes the
        ' record.
        If CStr(mData.Field("DocGUID")) = "" Then mData.Field("DocGUID") = Guid.NewGuid().ToString

        Return mData.Update
    End Function

    ''' <summary>
    ''' Post-save step for one voucher. The voucher comes from Params("DocObj") or, when that key is
    ''' missing, is loaded by the ID under ID/1 and stored back into Params, so later steps and the
    ''' caller share the same object. For a voucher that is not certified, it runs the
    ''' VDVoucher_AfterUpdate stored procedure, refreshes partner codes, fills a missing source
    ''' document number and may book the document. A certified voucher skips all of this.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As ISAFParams)
        Dim vFileSource As String = ""
        Dim sSPResult As String
        Dim DocObj As ISAFObject
        Dim sTmpTable As String = ""
        Dim pParams As ISAFParams
        pParams = mSAFConnect.Parent.newISAFParams

        ' Error trapping is switched off only while DocObj is read, because the key may be absent.
        ' A failed read leaves DocObj as Nothing and the record is loaded by ID instead. From the
        ' next line on, any error jumps to ErrLabel and the remaining steps are skipped.
        On Error Resume Next
        DocObj = ParamsValue(Params, "DocObj")
        On Error GoTo ErrLabel
        If DocObj Is Nothing Then
            ' CLng forces the ID/1 value to a whole number before it enters the filter, so ID/1 =
            ' 42 gives the filter ID=42. A non-numeric value raises at this point and goes to
            ' ErrLabel.
            DocObj = mSAFConnect.Parent.InitObject("VDBalanceDoc", "", "ID=" & CStr(CLng(ParamsValue(Params, "ID", "1"))), "", CType(4, SAFRecordSetType))
            ParamsValue(Params, "DocObj") = DocObj
        End If

        If CBool(DocObj.Field("IsCertified")) = False Then
            vFileSource = DocObj.Field("SourceDocNo")
            pParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(pParams, "Name") = "VDVoucher_AfterUpdate"
            ' Stored-procedure arguments are added by position 1 to 5: the voucher ID, the current
            ' user ID, two optional flags, and a fifth slot with direction code 2 and size 255.
            ' The fifth slot's value is read back after the call.
            AddSPParams(pParams, 1, 3, 1, DocObj.Field("ID"), 0)
            AddSPParams(pParams, 2, 3, 1, mSAFConnect.UserID, 0)
            ' The third argument becomes 0 when the CalcApproxRateDiff key exists with value 0,
            ' becomes 1 when the value is 1, and is NULL for any other value. The fourth argument,
            ' from NoCheckApproxDifference, maps 1 to 1 and anything else to NULL.
            If Params.Exists("CalcApproxRateDiff") And CInt(ParamsValue(Params, "CalcApproxRateDiff")) = 0 Then
                AddSPParams(pParams, 3, 16, 1, 0, 0)
            Else
                AddSPParams(pParams, 3, 16, 1, If(CInt(ParamsValue(Params, "CalcApproxRateDiff")) = 1, CObj(1), System.DBNull.Value), 0)
            End If
            AddSPParams(pParams, 4, 16, 1, If(CInt(ParamsValue(Params, "NoCheckApproxDifference")) = 1, CObj(1), System.DBNull.Value), 0)
            AddSPParams(pParams, 5, 200, 2, Nothing, 255)
            mSAFConnect.Execute("ExecuteSP", pParams)

            sSPResult = ParamsValue(pParams, "SPParams", "5", "Value")
            pParams = Nothing

            ' Partner codes are refreshed only when the trimmed PartnerIDs is non-empty and made
            ' of nothing but digits, commas and whitespace, such as "12, 15". A value such as
            ' "12;15" skips the whole block and leaves PartnerCodes as it was.
            If Trim(DocObj.Field("PartnerIDs")) <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(Trim(DocObj.Field("PartnerIDs")), "^[0-9,\s]+$") Then
                Dim iPartners As ISAFObject
                Dim PartnerString As String = ""
                iPartners = mSAFConnect.Parent.InitObject("select Code from GRCompany with (nolock) where ID in(" & Trim(DocObj.Field("PartnerIDs")) & ")", "", "", "", CType(9, SAFRecordSetType))
                While iPartners.EOF = False
                    ' Each code is appended after a comma, and Mid(PartnerString, 2) later drops
                    ' the leading one. Codes A1 and B2 build ",A1,B2", which is written as
                    ' "A1,B2". Their order is whatever the query returns, since it has no ORDER
                    ' BY.
                    PartnerString = PartnerString & "," & iPartners.Field("Code")
                    iPartners.NextRec()
                End While
                iPartners = Nothing
                ' When no company matches, PartnerString stays empty and no UPDATE is issued.
                ' Otherwise single quotes in the codes are doubled inside the N'...' literal, and
                ' the L_VDVoucher row is found through IDRef equal to the voucher ID.
                If PartnerString <> "" Then
                    mSAFConnect.ExecuteSQL("update L_VDVoucher set PartnerCodes=N'" & Replace(Mid(PartnerString, 2), "'", "''") & "' where IDRef=" & DocObj.Field("ID"), CType(1, SQLExecuteEnum))
                End If
            End If

            Dim GDocument As ISAFObject
            GDocument = mSAFConnect.Parent.NewObject("GDocument")
            ' A source document number is generated only when none is stored yet and the linked
            ' series has a non-empty Formula. Even then, the voucher must already have at least
            ' one VDVoucherRow; a voucher without rows keeps an empty number.
            If vFileSource = "" And CStr(DocObj.Field("GRDocSeries.Formula")) <> "" Then
                Dim oGD As ISAFObject
                oGD = mSAFConnect.Parent.InitObject("select count(*) as C from VDVoucherRow with (nolock) where IDVDVoucher=" & DocObj.Field("ID"), "", "", "", CType(9, SAFRecordSetType))
                If CInt(oGD.Field("C")) > 0 Then
                    ' Before WriteSourceDocNo runs, the DocObj held in Params gets attribute 49
                    ' set and is requeried. NoWrite=True travels in the same Params, and the
                    ' resulting number is read back from Params("SourceDocNo") and written by the
                    ' UPDATE below.
                    CType(ParamsValue(Params, "DocObj"), ISAFObject).Attributes(CType(49, ISAFObjectAttributeEnum)) = True
                    CType(ParamsValue(Params, "DocObj"), ISAFObject).Requery(True, False, False)
                    ParamsValue(Params, "NoWrite") = True
                    GDocument.Execute("WriteSourceDocNo", Params, 0)
                    vFileSource = ParamsValue(Params, "SourceDocNo")
                End If
                oGD = Nothing
            End If

            ' The number, whether it came from the record or was just generated, is trimmed, has
            ' its quotes doubled and is written straight into GDocument.SourceDocNo for this ID.
            ' An empty number skips the write.
            If vFileSource <> "" Then mSAFConnect.ExecuteSQL("update GDocument" & vbNewLine & _
                           "set SourceDocNo=N'" & Replace(Trim(vFileSource), "'", "''") & "'" & vbNewLine & _
                           "where ID=" & DocObj.Field("ID"), CType(5, SQLExecuteEnum))

            ' Booking happens only when the access check for DOCUMENT with this object's SAFType
            ' and the value 1024 returns nonzero. EnterDocument takes precedence, and when it is
            ' set the document is entered every time. ReEnterDocument is consulted only when
            ' EnterDocument is zero, and then the document is entered again only if it already has
            ' bookings.
            If mSAFConnect.GetAccess(mSAFConnect.UserID, "DOCUMENT", SAFType, 0, 1024, "") <> 0 Then
                If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument", 0, False)) <> 0 Then
                    'createbooking
                    pParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(pParams, "ID", "1") = DocObj.Field("ID")
                    GDocument.Execute("EnterDocuments", pParams, 0)
                    pParams = Nothing
                ElseIf CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "ReEnterDocument", 0, False)) <> 0 Then
                    Dim iBookdocs As ISAFObject
                    ' The UNION returns booking IDs from both BBooking and BTBooking for this
                    ' document. A single row from either table is enough to call EnterDocuments.
                    iBookdocs = mSAFConnect.Parent.InitObject("SELECT ID FROM BBooking WHERE IDDoc=" & DocObj.Field("ID") & " UNION SELECT ID FROM BTBooking WHERE IDDoc=" & DocObj.Field("ID"), "", "", "", CType(9, SAFRecordSetType))
                    If iBookdocs.Count > 0 Then
                        pParams = mSAFConnect.Parent.newISAFParams
                        ParamsValue(pParams, "ID", "1") = DocObj.Field("ID")
                        GDocument.Execute("EnterDocuments", pParams, 0)
                        pParams = Nothing
                    End If
                    iBookdocs = Nothing
                End If
            End If

        End If
' Reached both when the steps above finish and when one of them raises; errors are ignored from
' here on. The trapped error is not passed to the caller, and the function returns Nothing in
' either case because its result is never assigned.
ErrLabel:
        On Error Resume Next
        If Trim(sTmpTable) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpTable & "', N'U') IS NOT NULL DROP TABLE " & sTmpTable, CType(4, SQLExecuteEnum))
        End If
    End Function

    ''' <summary>
    ''' Builds balancing vouchers for the documents listed under pParams("ID") in the table named by
    ''' RefType. Each document is paired with exactly one credit or one source document, and the
    ''' smaller amount is staged in a temporary table. The pairs are then grouped into vouchers,
    ''' rows are inserted, and each voucher is finalised through AfterUpdate. New voucher IDs come
    ''' back as TargetID/1..n and ReturnID repeats ID/1. The function returns True only on full
    ''' success; on failure it deletes the GDocument rows carrying this run's marker date.
    ''' </summary>
    Public Function CreateVDBalanceDoc(ByRef pParams As ISAFParams)
        Dim sMsg As String = ""
        Dim str As String = ""
        Dim Callback As ISAFCallback = Nothing
        Dim Found As Boolean
        Dim Created As Boolean
        On Error GoTo ErrLabel
        Dim iUserID As Integer, RefType As String
        iUserID = mSAFConnect.UserID
        RefType = ParamsValue(pParams, "RefType")
        ' The callback is optional. Every Notify and MsgBox below is guarded, so a missing
        ' callback only silences progress and messages and does not change the result.
        If pParams.Exists("CallBack") Then Callback = ParamsValue(pParams, "CallBack")
        ' Notify kind 2 with value 10 opens the callback sequence. Kind 3 follows after the
        ' staging loop, after the grouping query, after the voucher loop and after the finalising
        ' loop. The exit path sends one more kind 3 and finally kind 0, on success and on failure
        ' alike.
        If Not Callback Is Nothing Then Callback.Notify(1001, CType(2, enuSAFNotifies), "", 10)
        ' Found is True only when exactly one ID is passed. In that mode the line-level second
        ' search is enabled, an already referenced document stops the run, and an invalid new
        ' voucher aborts it. With two or more IDs, such a document falls to the not-found message
        ' and an invalid voucher does not stop the loop.
        If ParamsCount(pParams, "ID") = 1 Then Found = True
        ' RefType is later placed into the SQL as a table name. Anything other than letters,
        ' digits and underscores, or a missing value, jumps straight to ErrLabel. At that point
        ' AccDateID is still 0 and tmpInvoiceTable is empty, so cleanup deletes and drops nothing
        ' and only the generic Err_CreateDoc message is shown.
        If RefType Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(RefType, "^[A-Za-z0-9_]+$") Then GoTo ErrLabel

        Dim objRef As ISAFObject, A As ISAFObject, prmA As ISAFParams
        Dim AccDateID As Integer, ToClose As Integer, SumToSet As Decimal
        Dim TargetIndex As Integer
        Dim tmpInvoiceTable As String

        Randomize()
        ' AccDateID is a six-digit number from 900001 to 999999: the text "9" followed by the
        ' zero-padded draw. With Rnd()=0.5, Int(50000.5)=50000 gives "950000", so AccDateID is
        ' 950000 and the table is named tmpInvoiceVDB_950000. Read as an OLE Automation date, the
        ' same number becomes the placeholder DocDate used to find this run's vouchers again and
        ' to remove them on failure.
        AccDateID = "9" & Format(Int((99999 * Rnd()) + 1), "00000")
        tmpInvoiceTable = "tmpInvoiceVDB_" & CStr(AccDateID)

        ' One staging row is written per pair: DocID and CreditDocID are the two paired documents,
        ' and SumToSet is the positive amount offset between them.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpInvoiceTable & " (DocID int, CreditDocID int, SumToSet decimal(19,5))", CType(4, SQLExecuteEnum))

        ' ParamsObject enumerates the ID entries and each value is read into an Integer. A value
        ' of 0 skips to CloseContinue without any query being run.
        For Each prmA In ParamsObject(pParams, "ID")
            ToClose = ParamsValue(prmA, "")
            If ToClose = 0 Then
                GoTo CloseContinue
            End If

            'Get Credit Vouchers
            str = "select D.ID, D.TotalAmount, D.TotalAmountBase" & vbNewLine & _
                "   , count(D2.ID) AS CreditDocsCount, min(D2.ID) as CreditDocID" & vbNewLine & _
                "   , sum(D2.TotalAmount) as CreditTotal, sum(D2.TotalAmountBase) as CreditTotalBase" & vbNewLine & _
                "   , count(D22.ID) AS SourceDocsCount, min(D22.ID) as SourceDocID" & vbNewLine & _
                "   , sum(D22.TotalAmount) as SourceTotal, sum(D22.TotalAmountBase) as SourceTotalBase" & vbNewLine & _
                "   , (select count(X.ID) from VDVoucherRow X with (nolock) where D.ID=X.IDSourceDoc)+" & vbNewLine & _
                "       (select count(X.ID) from VDVoucherRow X with (nolock) where min(D2.ID)=X.IDSourceDoc)+" & vbNewLine & _
                "       (select count(X.ID) from VDVoucherRow X with (nolock) where min(D22.ID)=X.IDSourceDoc) as VRows" & vbNewLine & _
                "from " & RefType & " D" & vbNewLine & _
                "   left join GDocRel REL with (nolock) on D.ID=REL.IDPrevDoc" & vbNewLine & _
                "   left join " & RefType & " D2 on D2.ID=REL.IDNextDoc" & vbNewLine & _
                "   left join GDocRel REL2 with (nolock) on D.ID=REL2.IDNextDoc" & vbNewLine & _
                "   left join " & RefType & " D22 on D22.ID=REL2.IDPrevDoc" & vbNewLine & _
                "where D.ID=" & ToClose & vbNewLine & _
                "group by D.ID, D.TotalAmount, D.TotalAmountBase"
            ' The document-level query follows GDocRel in both directions within the same RefType
            ' table: D2 are documents that follow D and D22 are documents that precede it. The
            ' counts and sums describe each side. VRows adds up the VDVoucherRow references to D
            ' and to the lowest-ID document on each side, so any earlier offsetting of these
            ' documents shows as nonzero.
            A = mSAFConnect.Parent.InitObject(str, "", "", "", CType(1, SAFRecordSetType))

            ' The line-level retry runs only in single-document mode, and only when the first
            ' result matched neither the one-credit nor the one-source case and was not already
            ' referenced. For example, a document whose partner is related only through detail
            ' rows gets counts of 0 from the first query, and the second query then replaces A.
            If Found And Not (CInt(A.Field("VRows")) = 0 And CInt(A.Field("CreditDocsCount")) = 1 And CDec(A.Field("TotalAmount")) <> 0 And CDec(A.Field("CreditTotal")) <> 0) And _
                    Not (CInt(A.Field("VRows")) = 0 And CInt(A.Field("SourceDocsCount")) = 1 And CDec(A.Field("TotalAmount")) <> 0 And CDec(A.Field("SourceTotal")) <> 0) And _
                    Not (Found And CInt(A.Field("VRows")) <> 0) Then
                ' Here the relation is followed through detail tables: SDConsignmD when RefType is
                ' SDInvoice, compared without regard to case, and PDReceiptD for every other type.
                ' Each detail table is joined to its header through ID plus RefType, such as
                ' IDSDInvoice. Only GDocRel links between rows of the same document name count,
                ' and the column names match the first query, so the checks below read either
                ' result.
                str = "select I.ID, I.TotalAmount, I.TotalAmountBase" & vbNewLine & _
                    "   , count(I2.ID) AS CreditDocsCount, min(I2.ID) as CreditDocID" & vbNewLine & _
                    "   , sum(I2.TotalAmount) as CreditTotal, sum(I2.TotalAmountBase) as CreditTotalBase" & vbNewLine & _
                    "   , count(I22.ID) AS SourceDocsCount, min(I22.ID) as SourceDocID" & vbNewLine & _
                    "   , sum(I22.TotalAmount) as SourceTotal, sum(I22.TotalAmountBase) as SourceTotalBase" & vbNewLine & _
                    "   , (select count(X.ID) from VDVoucherRow X with (nolock) where I.ID=X.IDSourceDoc)+" & vbNewLine & _
                    "       (select count(X.ID) from VDVoucherRow X with (nolock) where min(I2.ID)=X.IDSourceDoc)+" & vbNewLine & _
                    "       (select count(X.ID) from VDVoucherRow X with (nolock) where min(I22.ID)=X.IDSourceDoc) as VRows" & vbNewLine & _
                    "from " & RefType & " I" & vbNewLine & _
                    "   left join " & If(RefType = "SDInvoice", "SDConsignmD", "PDReceiptD") & " D with (nolock) on I.ID=D.ID" & RefType & vbNewLine & _
                    "   left join GDocRel REL with (nolock) on D.ID=REL.IDPrevDoc and REL.PrevDocName=REL.NextDocName" & vbNewLine & _
                    "   left join " & If(RefType = "SDInvoice", "SDConsignmD", "PDReceiptD") & " D2 on D2.ID=REL.IDNextDoc" & vbNewLine & _
                    "   left join " & RefType & " I2 on I2.ID=D2.ID" & RefType & vbNewLine & _
                    "   left join GDocRel REL2 with (nolock) on D.ID=REL2.IDNextDoc and REL2.PrevDocName=REL2.NextDocName" & vbNewLine & _
                    "   left join " & If(RefType = "SDInvoice", "SDConsignmD", "PDReceiptD") & " D22 on D22.ID=REL2.IDPrevDoc" & vbNewLine & _
                    "   left join " & RefType & " I22 on I22.ID=D22.ID" & RefType & vbNewLine & _
                    "where I.ID=" & ToClose & vbNewLine & _
                    "group by I.ID, I.TotalAmount, I.TotalAmountBase"
                A = mSAFConnect.Parent.InitObject(str, "", "", "", CType(1, SAFRecordSetType))
            End If
            ' Cases are tried in order: one credit document, then one source document, then
            ' already referenced (single-document mode only), then nothing usable. Both pairing
            ' cases need VRows of 0, exactly one partner document and nonzero totals on both
            ' sides. Two credit documents, or a zero total on either side, fall through to the
            ' later branches.
            If CInt(A.Field("VRows")) = 0 And CInt(A.Field("CreditDocsCount")) = 1 And CDec(A.Field("TotalAmount")) <> 0 And CDec(A.Field("CreditTotal")) <> 0 Then
                'One Credit Document
                ' The offset is the smaller of the two magnitudes. TotalAmount 100 with
                ' CreditTotal -60 gives 60; TotalAmount 40 with CreditTotal -60 gives 40.
                SumToSet = Math.Abs(If(Math.Abs(CDec(A.Field("TotalAmount"))) < Math.Abs(CDec(A.Field("CreditTotal"))), CDec(A.Field("TotalAmount")), -CDec(A.Field("CreditTotal"))))
                ' SumToSet goes through SQLDouble before it is placed in the VALUES list. The
                ' requested document goes in DocID and its credit document in CreditDocID.
                mSAFConnect.ExecuteSQL("INSERT INTO " & tmpInvoiceTable & " (DocID, CreditDocID, SumToSet) VALUES(" & ToClose & ", " & A.Field("CreditDocID") & ", " & SQLDouble(SumToSet) & ")", CType(0, SQLExecuteEnum))
            ElseIf CInt(A.Field("VRows")) = 0 And CInt(A.Field("SourceDocsCount")) = 1 And CDec(A.Field("TotalAmount")) <> 0 And CDec(A.Field("SourceTotal")) <> 0 Then
                'One Source Document
                ' Source side: the source document fills DocID and the closed one fills
                ' CreditDocID, so DocID keeps holding the earlier document of the relation. The
                ' offset is again the smaller magnitude: TotalAmount -30 against SourceTotal 50
                ' gives 30.
                SumToSet = Math.Abs(If(Math.Abs(CDec(A.Field("TotalAmount"))) < Math.Abs(CDec(A.Field("SourceTotal"))), CDec(A.Field("TotalAmount")), -CDec(A.Field("SourceTotal"))))
                mSAFConnect.ExecuteSQL("INSERT INTO " & tmpInvoiceTable & " (DocID, CreditDocID, SumToSet) VALUES(" & A.Field("SourceDocID") & ", " & ToClose & ", " & SQLDouble(SumToSet) & ")", CType(0, SQLExecuteEnum))
            ElseIf Found And CInt(A.Field("VRows")) <> 0 Then
                'This document is already closed
                sMsg = Replace(mSAFConnect.Parent.Translate("Mes_VoucherExists", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum)), ":", "!")
                GoTo ErrLabel
            Else
                'Can Not Find Credit/Source Document
                sMsg = mSAFConnect.Parent.Translate("Err_CreateBalanceDoc_Credit", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum))
            End If
            A = Nothing
CloseContinue:
        Next

        If Not Callback Is Nothing Then Callback.Notify(1001, CType(3, enuSAFNotifies), "", Nothing)

        ' Document type and series come from the VDBalanceDoc options read for user 0. A zero in
        ' either stops the run with a translated message before any voucher has been added, so the
        ' cleanup delete has nothing of this run to remove.
        Dim GRDocTypeID As Integer = mSAFConnect.GetUserOption(0, "VDBalanceDoc", "GRDocType", 0, False), GRDocSeriaID As Integer
        GRDocSeriaID = mSAFConnect.GetUserOption(0, "VDBalanceDoc", "GRDocSeries", 0, False)
        If GRDocTypeID = 0 Then sMsg = mSAFConnect.Parent.Translate("VDBalanceDoc", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum)) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum)) : GoTo ErrLabel
        If GRDocSeriaID = 0 Then sMsg = mSAFConnect.Parent.Translate("VDBalanceDoc", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum)) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum)) : GoTo ErrLabel

        ' Returns one row per group of currency, exchange rate, reference rate, partner and date,
        ' and each row becomes one voucher. The date is the later of the DocID document's date and
        ' its paired document's GDocument date, so the 10th and the 15th give the 15th. MIN lets
        ' partner name and address be selected without adding them to the grouping.
        objRef = mSAFConnect.Parent.InitObject("SELECT D.IDGRCurrency, D.ExchangeRate, D.ExchangeRateRef, D.IDPartner, MIN(C.Name) AS PartnerName, MIN(C.LocationAddr) AS PartnerAddr" & vbNewLine & _
            vbTab & ", case when D.DocDate>D2.DocDate then D.DocDate else D2.DocDate end AS DocDate" & vbNewLine & _
            "FROM " & RefType & " D INNER JOIN " & tmpInvoiceTable & " T ON D.ID=T.DocID" & vbNewLine & _
            vbTab & "INNER JOIN GRCompany C ON C.ID=D.IDPartner" & vbNewLine & _
            vbTab & "INNER JOIN GDocument D2 ON D2.ID=T.CreditDocID" & vbNewLine & _
            "GROUP BY D.IDGRCurrency, D.ExchangeRate, D.ExchangeRateRef, D.IDPartner, case when D.DocDate>D2.DocDate then D.DocDate else D2.DocDate end", "", "", "", CType(1, SAFRecordSetType))

        If Not Callback Is Nothing Then Callback.Notify(1001, CType(3, enuSAFNotifies), "", Nothing)

        Dim iBase As ISAFObject, iRef As ISAFObject
        ' The filter 0=1 matches no record, so the object starts empty and holds only the vouchers
        ' added below. Logging is switched off for the loop and switched back on after it.
        iBase = mSAFConnect.Parent.InitObject("VDBalanceDoc", "", "0=1", "", CType(4, SAFRecordSetType))
        iBase.Execute("DisableLogging", Nothing, 0)
        ' Each group becomes one voucher. DocDate receives the placeholder date built from
        ' AccDateID, such as OLE date 950000, while the group's real date goes into DealDate. The
        ' placeholder lets this run's vouchers be found again by DocDate once they are saved.
        While objRef.EOF = False
            iBase.AddNew()
            iBase.Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
            iBase.Field("IDSAFUser") = iUserID
            iBase.Field("IDGRDocType") = GRDocTypeID
            iBase.Field("IDGRDocSeries") = GRDocSeriaID
            iBase.Field("DocDate") = Date.FromOADate(AccDateID)
            iBase.Field("DealDate") = objRef.Field("DocDate")
            iBase.Field("IDGRCurrency") = objRef.Field("IDGRCurrency")
            iBase.Field("ExchangeRate") = objRef.Field("ExchangeRate")
            iBase.Field("ExchangeRateRef") = objRef.Field("ExchangeRateRef")
            iBase.Field("IDPartner") = objRef.Field("IDPartner")
            iBase.Field("PartnerName") = objRef.Field("PartnerName")
            iBase.Field("PartnerAddr") = objRef.Field("PartnerAddr")
            ' The header is saved before any rows exist, and the row inserts below read the new
            ' voucher's ID from iBase after this save.
            iBase.Update()

            ' The check runs right after the header save and before rows are written. In
            ' single-document mode, an invalid voucher shows Err_CreateDoc with the inner message
            ' and jumps to cleanup, which deletes the marker-dated documents. With several IDs,
            ' the failure is ignored and rows are still added.
            If iBase.IsValid = False Then
                If Found Then
                    sMsg = mSAFConnect.Parent.Translate("Err_CreateDoc", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum)) & vbNewLine & _
                        iBase.Attributes(CType(37, ISAFObjectAttributeEnum))
                    If Not Callback Is Nothing Then Callback.MsgBox(1001, sMsg, CType(48, SAFMsgBoxStyle), "", "", 0)
                    GoTo ErrLabel
                End If
            End If

            ' Only the pairs of this voucher's group: the currency, rates, partner and date of
            ' objRef's row, read from the pair's DocID document P and its credit document C.
            Dim sGroup As String = vbNewLine & vbTab & "INNER JOIN GDocument P ON P.ID=T.DocID INNER JOIN GDocument C ON C.ID=T.CreditDocID" & vbNewLine & _
                "WHERE P.IDGRCurrency=" & objRef.Field("IDGRCurrency") & " AND P.ExchangeRate=" & SQLDouble(objRef.Field("ExchangeRate")) & " AND P.ExchangeRateRef=" & SQLDouble(objRef.Field("ExchangeRateRef")) & _
                " AND P.IDPartner=" & objRef.Field("IDPartner") & " AND case when P.DocDate>C.DocDate then P.DocDate else C.DocDate end=" & SQLDate(objRef.Field("DocDate"), False, False)

            ' Rows for the DocID side. Each row takes the sign of its own document's TotalAmount
            ' times its pair's SumToSet. An invoice of 100 gets +60 and its credit note of -60 gets
            ' -60, so the pair sums to zero as IsValid requires.
            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IDGRCurrency, IDGRCompany, DocAmount, Amount)" & vbNewLine & _
                "SELECT " & iBase.Field("ID") & ", D.ID, D.IDGRCurrency, D.IDPartner, case when D.TotalAmount<0 then -1.00 else 1.00 end*T.SumToSet, case when D.TotalAmount<0 then -1.00 else 1.00 end*T.SumToSet" & vbNewLine & _
                "FROM " & RefType & " D INNER JOIN " & tmpInvoiceTable & " T ON D.ID=T.DocID" & sGroup, CType(0, SQLExecuteEnum))

            ' Rows for the CreditDocID side use the same sign rule and the same group filter, so
            ' each staged pair contributes one row per document. Currency and partner on every row
            ' come from that row's own document, not from the group.
            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IDGRCurrency, IDGRCompany, DocAmount, Amount)" & vbNewLine & _
                " SELECT " & iBase.Field("ID") & ", D.ID, D.IDGRCurrency, D.IDPartner, case when D.TotalAmount<0 then -1.00 else 1.00 end*T.SumToSet, case when D.TotalAmount<0 then -1.00 else 1.00 end*T.SumToSet" & vbNewLine & _
                "FROM " & RefType & " D INNER JOIN " & tmpInvoiceTable & " T ON D.ID=T.CreditDocID" & sGroup, CType(4, SQLExecuteEnum))

            objRef.NextRec()
        End While
        ' Logging is restored only here, once every group has been processed by the loop.
        iBase.Execute("EnableLogging", Nothing, 0)
        iBase = Nothing

        objRef = Nothing

        If Not Callback Is Nothing Then Callback.Notify(1001, CType(3, enuSAFNotifies), "", Nothing)
        If Not Callback Is Nothing Then Callback.Notify(1001, CType(3, enuSAFNotifies), "", Nothing)

        TargetIndex = 1

        ' All vouchers of this run are found again through their placeholder DocDate. Each one
        ' gets DealDate as its real DocDate, is saved, and has AfterUpdate run with its ID under
        ' ID/1. With groups dated the 10th and the 15th, two vouchers are reopened, redated to
        ' those days, and returned as TargetID/1 and TargetID/2 in record order.
        iRef = mSAFConnect.Parent.InitObject("VDBalanceDoc", "", "DocDate=" & SQLDate(AccDateID, False, False), "", CType(4, SAFRecordSetType))
        With iRef
            While Not .EOF
                .Field("DocDate") = .Field("DealDate")
                .Update()
                Dim prmDoc As ISAFParams
                prmDoc = mSAFConnect.Parent.newISAFParams
                ParamsValue(prmDoc, "ID", "1") = .Field("ID")
                .Execute("AfterUpdate", prmDoc, 0)
                ' An audit entry is written only when the audit check for Document and
                ' VDBalanceDoc returns exactly 8. It records the ID, DocNo, the source RefType and
                ' the new DocDate as an OLE date number.
                If mSAFConnect.GetAudit(0, "Document", "VDBalanceDoc", 0, 8) = 8 Then
                    mSAFConnect.WriteLog(CType(1, LogActionEnum), "VDBalanceDoc", CInt(.Field("ID")), "VDBalanceDoc Added/Updated ID:" & .Field("ID") & vbNewLine & "From: " & RefType, CStr(.Field("DocNo")), CInt(CDate(.Field("DocDate")).ToOADate()))
                End If
                prmDoc = Nothing
                ParamsValue(pParams, "TargetID", CStr(TargetIndex)) = .Field("ID")
                TargetIndex = TargetIndex + 1
                .NextRec()
            End While
        End With

        iRef = Nothing

        If Not Callback Is Nothing Then Callback.Notify(1001, CType(3, enuSAFNotifies), "", Nothing)
        If Not Callback Is Nothing Then Callback.Notify(1001, CType(3, enuSAFNotifies), "", Nothing)

        ' Reached only when every step has succeeded. Created tells the shared cleanup below to
        ' keep the vouchers and skip the generic failure message.
        CreateVDBalanceDoc = True
        Created = True
' Shared exit for success and failure. On success Err.Description is empty; on failure its text is
' appended to Err_CreateDoc when no more specific message was set. Errors are ignored from here
' on, so each cleanup step runs even if an earlier one fails.
ErrLabel:
        str = Err.Description
On Error Resume Next
        A = Nothing
        ' ReturnID always repeats the first requested ID, whatever the outcome.
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")

        ' On failure, every GDocument row dated with the placeholder date is deleted, which
        ' targets the vouchers added in this run. The AccDateID<>0 test keeps the delete from
        ' running when the jump happened before the number was drawn.
        If Not Created And AccDateID <> 0 Then
            mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE DocDate=" & SQLDate(AccDateID, False, False), CType(0, SQLExecuteEnum))
        End If

        If Not Created And sMsg = "" Then
            sMsg = mSAFConnect.Parent.Translate("Err_CreateDoc", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum)) & vbNewLine & str
        End If

        ' The staging table is dropped whenever its name was set, on success and on failure alike.
        ' The OBJECT_ID test with type U makes the drop do nothing when CREATE TABLE never ran.
        If Trim(tmpInvoiceTable) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpInvoiceTable & "', N'U') IS NOT NULL DROP TABLE " & tmpInvoiceTable, CType(0, SQLExecuteEnum))
        End If

        If Not Callback Is Nothing Then Callback.Notify(1001, CType(3, enuSAFNotifies), "", Nothing)
        If Not Callback Is Nothing Then
            ' Any collected message is shown before the final Notify, including a not-found notice
            ' from a run that otherwise succeeded.
            If sMsg <> "" Then Callback.MsgBox(1001, sMsg, CType(64, SAFMsgBoxStyle), "", "", 0)
            Callback.Notify(1001, CType(0, enuSAFNotifies), "", Nothing)
        End If
    End Function

    ''' <summary>
    ''' Routes named operations: AfterUpdate and CreateVDBalanceDoc run here, and every other name
    ''' goes to mData.Execute. When no params are passed, a new set is created and a nonzero pID is
    ''' stored as ID/1, so Execute("AfterUpdate", Nothing, 42) loads voucher 42. When params are
    ''' passed, pID is not used. Under Option Compare Text the Select Case match ignores case, so
    ''' "afterupdate" also runs the local code.
    ''' </summary>
    Private Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CreateVDBalanceDoc"
                Return CreateVDBalanceDoc(params)
        End Select

        ' Delegated calls always receive 0 as the ID argument; any ID they need has to travel
        ' inside params.
        Execute = mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the field list of mData from scratch: Clear first, then each field is created with
    ''' newField, configured and added. Plain fields get a type code, attribute flags and sometimes
    ''' a Size or IndexType. Link fields use type 1000 with a LinkObject, a LinkQuery of the form
    ''' COLUMN=&lt;?&gt;, and a LinkProperty whose Name repeats that column and whose Value names a
    ''' field of this object. The routine ends by setting the SELECT filter and base query, and it
    ''' runs only from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim m_Fields As ISAFFields
        Dim m_Field As ISAFField
        m_Fields = mData.Fields
        m_Fields.Clear()
        m_Field = m_Fields.newField()
        With m_Field
            .Name = "ID"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "STATEREFERENCENO"
            .FType = CType(10, SAFDataType)
            .Size = 127
            .Attributes(CType(1, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PAYMENTTYPE"
            .FType = CType(10, SAFDataType)
            .Size = 1
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PAYMENTCOST"
            .FType = CType(10, SAFDataType)
            .Size = 3
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PAYMENTBALANCECODE"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PARTNERNAME"
            .FType = CType(10, SAFDataType)
            .Size = 127
            .Attributes(CType(1, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' PartnerIDs is the list AfterUpdate turns into PartnerCodes, and only when it holds
            ' nothing but digits, commas and whitespace.
            .Name = "PARTNERIDS"
            .FType = CType(12, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PARTNERCODES"
            .FType = CType(12, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PARTNERADDR"
            .FType = CType(10, SAFDataType)
            .Size = 127
            .Attributes(CType(1, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "ISOUTGO"
            .FType = CType(1, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "FILESOURCE"
            .FType = CType(10, SAFDataType)
            .Size = 512
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "COUNTRY"
            .FType = CType(10, SAFDataType)
            .Size = 3
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "ACCOUNTIDS"
            .FType = CType(12, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "ACCOUNTCODES"
            .FType = CType(12, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SYS_FLAGS"
            .FType = CType(3, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "TS"
            .FType = CType(8, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' TotalAmount is the value IsValid requires to be exactly zero before a voucher counts
            ' as balanced.
            .Name = "TOTALAMOUNT"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "TOTALAMOUNTBASE"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "TOTALAMOUNTREF"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "TAXAMOUNT"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "TAXAMOUNTBASE"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "TAXAMOUNTREF"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SOURCEDOCNO"
            .FType = CType(10, SAFDataType)
            .Size = 127
            .Attributes(CType(1, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            ' SourceDocNo is read by AfterUpdate to decide whether a new number has to be
            ' generated; an empty value triggers generation when the series has a formula.
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "REXCHANGERATEREF"
            .FType = CType(6, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "REXCHANGERATE"
            .FType = CType(6, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "REFERENCENO"
            .FType = CType(10, SAFDataType)
            .Size = 20
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PROMPTDATE"
            .FType = CType(8, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PENALTYPERCENT"
            .FType = CType(20, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "ISCHANGED"
            .FType = CType(1, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' IsCertified is read by OnDelete to block deletion and by AfterUpdate to skip all
            ' post-save work.
            .Name = "ISCERTIFIED"
            .Attributes(CType(12, ISAFFieldAttributeEnum)) = True
            .FType = CType(1, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "ISAPPROXIMATED"
            .FType = CType(1, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GROSS_NET"
            .FType = CType(1, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "EXTERNALID"
            .FType = CType(10, SAFDataType)
            .Size = 127
            .Attributes(CType(1, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "EXPLANATION"
            .FType = CType(12, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "EXCHANGERATEREF"
            .FType = CType(6, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "EXCHANGERATE"
            .FType = CType(6, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DOCSTATE"
            .FType = CType(10, SAFDataType)
            .Size = 1
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DOCNO"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DOCNAME"
            .FType = CType(10, SAFDataType)
            .Size = 20
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' DocGUID is filled by Update with a new GUID only while it is still empty.
            .Name = "DOCGUID"
            .FType = CType(15, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' CreateVDBalanceDoc first stores its placeholder date here and later overwrites it
            ' with DealDate, so DocDate is also the key that finds a run's vouchers between those
            ' two steps.
            .Name = "DOCDATE"
            .FType = CType(8, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DESCRIPTION"
            .FType = CType(12, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DEALSTATE"
            .FType = CType(10, SAFDataType)
            .Size = 1
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DEALDATE"
            .FType = CType(8, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "BOOKSTATE"
            .FType = CType(10, SAFDataType)
            .Size = 2
            ' BookState is the only field here with a DefaultValue, so new records start with N
            ' unless something else sets it.
            .DefaultValue = "N"
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "APPROXDIFFERENCE"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "APPROXDIFFERENCEBASE"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "APPROXDIFFERENCEREF"
            .FType = CType(5, SAFDataType)
            .Attributes(CType(5, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDVRCASHDESK"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' IDREF supplies the key for the GDOCUMENT, VDVOUCHERROW and VDVOUCHERADDENTRY links,
            ' and Attributes index 55 reports it as both the clustered and the primary column.
            .Name = "IDREF"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(2, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GDOCUMENT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(6, ISAFFieldAttributeEnum)) = True
            .LinkAttributes = CType(4099, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' Voucher rows are linked through IDVDVOUCHER matched to IDREF. The same table is
            ' linked again by SOURCEDOCVDVROW through IDSOURCEDOC matched to ID, which covers rows
            ' that name this voucher as their source document.
            .Name = "VDVOUCHERROW"
            .FType = CType(1000, SAFDataType)
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = CType(8195, LinkAttributeEnum)
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "VDVOUCHERADDENTRY"
            .FType = CType(1000, SAFDataType)
            .LinkObject = "VDVOUCHERADDENTRY"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "VRCASHDESK"
            .FType = CType(1000, SAFDataType)
            .LinkObject = "VRCASHDESK"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVRCASHDESK"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDPARTNERBACC"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDOWNERBACC"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGRDOCSERIES"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGRDOCTYPE"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGAREGISTER1"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGAREGISTER2"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGAREGISTER3"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGAREGISTER4"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGAREGISTER5"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGBREGISTER1"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGBREGISTER2"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGBREGISTER3"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGBREGISTER4"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGBREGISTER5"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDDRSTORE"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGRDEPARTMENT"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGRPROJECT"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGRTAX"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGRCURRENCY"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDSAFUSER"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDOWNER"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDPARTNER"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGRCOMPANY"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDWORKER"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDEREMPLOYEE"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDGDCONTRACT"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDSAFFILE"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "IDBRACCOUNT"
            .FType = CType(4, SAFDataType)
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' REFTYPE receives VDVoucher from OnAddNew, and its Size of 30 bounds that text.
            .Name = "REFTYPE"
            .FType = CType(10, SAFDataType)
            .Size = 30
            .Attributes(CType(3, ISAFFieldAttributeEnum)) = True
            .Attributes(CType(4, ISAFFieldAttributeEnum)) = True
            .IndexType = CType(1, IndexTypeEnum)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SOURCEDOCVDVROW"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PARTNERBACC"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "OWNERBACC"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' AfterUpdate reads the series formula through this link by the dotted name
            ' GRDocSeries.Formula.
            .Name = "GRDOCSERIES"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GRDOCTYPE"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GRCOMMENT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = CType(8193, LinkAttributeEnum)
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PREVDOCREL"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = CType(8193, LinkAttributeEnum)
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "NEXTDOCREL"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = CType(8193, LinkAttributeEnum)
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GDTAX"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = CType(8193, LinkAttributeEnum)
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            ' BBooking here and BTBooking under TJOURNALENTRY are the same two tables AfterUpdate
            ' queries by IDDOC before re-entering a document.
            .Name = "JOURNALENTRY"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = CType(4097, LinkAttributeEnum)
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GAREGISTER1"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GAREGISTER2"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GAREGISTER3"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GAREGISTER4"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GAREGISTER5"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GBREGISTER1"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GBREGISTER2"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GBREGISTER3"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GBREGISTER4"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GBREGISTER5"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DRSTORE"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GRDEPARTMENT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GRPROJECT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GRTAX"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GRCURRENCY"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SAFUSER"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "OWNER"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "PARTNER"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GRCOMPANY"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "WORKER"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "EREMPLOYEE"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "BDBOOKINGORDER"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "TJOURNALENTRY"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = CType(8193, LinkAttributeEnum)
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SOURCEDOCSAFBT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SAFBTRANSACTION"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "GDCONTRACT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DDSTOREDROW"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = CType(8195, LinkAttributeEnum)
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DOCDDSDROW"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SAFFILE"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "SAFNOTEROW"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DOC1DRAFT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "DOC2DRAFT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = CType(8192, LinkAttributeEnum)
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        m_Fields.Add(m_Field)

        m_Field = m_Fields.newField()
        With m_Field
            .Name = "BRACCOUNT"
            .FType = CType(1000, SAFDataType)
            .Attributes(CType(8, ISAFFieldAttributeEnum)) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = CType(16384, LinkAttributeEnum)
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        m_Fields.Add(m_Field)

        ' The SELECT filter limits VDVoucher to rows whose DocName is VDBalanceDoc, the value
        ' OnAddNew writes, while Query names VDBALANCEDOC as the base source.
        Dim sViewFilter As String
        sViewFilter = "SELECT * FROM VDVoucher WHERE DocName='VDBalanceDoc'"
        mData.Attributes(CType(21, ISAFObjectAttributeEnum)) = sViewFilter
        mData.Query = "SELECT * FROM VDBALANCEDOC"
    End Sub

    ''' <summary>
    ''' This text is passed to GetAccess in AfterUpdate, and it is the same name used for
    ''' InitObject, GetUserOption and audit calls in this class.
    ''' </summary>
    ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            SAFType = "VDBalanceDoc"
        End Get
    End Property

    ''' <summary>
    ''' Init and the cursor, count, requery, find, structure and row members below forward straight
    ''' to mData. AddNew is the only one among them that adds behaviour, through OnAddNew.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
        OnAddNew()
    End Function

    ''' <summary>
    ''' Update calls this when DocUpdate fails, discarding the pending edit on mData.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = CType(0, SAFFindDirectionEnum)) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    Private Property Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also True for strings, so strings are excluded here and handled as
            ' plain values. Objects are passed straight to mData even when the name contains a
            ' dot. Plain values with a dot set attribute 7 on mData and are written to the
            ' sub-object named before the first dot: "GRDocSeries.Formula" writes Formula on the
            ' object returned by Field("GRDocSeries").
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.Attributes(CType(7, ISAFObjectAttributeEnum)) = True
                    Dim sTemp As Integer, oTemp As ISAFObject
                    sTemp = InStr(1, pIndex, ".", CompareMethod.Binary)
                    oTemp = mData.Field(Left(pIndex, sTemp - 1))
                    oTemp.Field(Mid(pIndex, sTemp + 1)) = value
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    Private Property Order As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Index 55 builds a new parameter set on each call, naming IDREF as both the
                ' clustered and the primary column, which matches the IDREF field declared in
                ' InitFields.
                Case CType(55, ISAFObjectAttributeEnum)
                    Dim pParams As ISAFParams
                    pParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(pParams, "Clustered") = "IDREF"
                    ParamsValue(pParams, "Primary") = "IDREF"
                    Return pParams
                Case CType(39, ISAFObjectAttributeEnum)
                    Dim pDetails As Object(,)
                    ' ReDim(41, 2) gives 42 rows indexed 0 to 41 and 3 columns: table name, column
                    ' name and a Boolean flag. Only rows 7, 13 and 33 carry True. A table can
                    ' appear several times with different columns, as VDVoucherRow does with
                    ' IDVDVOUCHER and IDSOURCEDOC. Adding an entry means enlarging the ReDim.
                    ReDim pDetails(41, 2)
                    pDetails(0, 0) = "VDVoucherRow"
                    pDetails(0, 1) = "IDVDVOUCHER"
                    pDetails(0, 2) = False
                    pDetails(1, 0) = "VDVoucherAddEntry"
                    pDetails(1, 1) = "IDVDVOUCHER"
                    pDetails(1, 2) = False
                    pDetails(2, 0) = "VPBalanceVoucher"
                    pDetails(2, 1) = "IDVDVOUCHER"
                    pDetails(2, 2) = False
                    pDetails(3, 0) = "VPIMadeOutVoucher"
                    pDetails(3, 1) = "IDVDVOUCHER"
                    pDetails(3, 2) = False
                    pDetails(4, 0) = "VPPassbookAmount"
                    pDetails(4, 1) = "IDVDVOUCHER"
                    pDetails(4, 2) = False
                    pDetails(5, 0) = "VPSettlVoucher"
                    pDetails(5, 1) = "IDVDVOUCHER"
                    pDetails(5, 2) = False
                    pDetails(6, 0) = "VPIMadeOutPenalty"
                    pDetails(6, 1) = "IDVDVOUCHER"
                    pDetails(6, 2) = False
                    pDetails(7, 0) = "VDVoucherRow"
                    pDetails(7, 1) = "IDSOURCEDOC"
                    pDetails(7, 2) = True
                    pDetails(8, 0) = "GRComment"
                    pDetails(8, 1) = "IDGDOCUMENT"
                    pDetails(8, 2) = False
                    pDetails(9, 0) = "GDocRel"
                    pDetails(9, 1) = "IDPREVDOC"
                    pDetails(9, 2) = False
                    pDetails(10, 0) = "GDocRel"
                    pDetails(10, 1) = "IDNEXTDOC"
                    pDetails(10, 2) = False
                    pDetails(11, 0) = "GDTax"
                    pDetails(11, 1) = "IDGDOCUMENT"
                    pDetails(11, 2) = False
                    pDetails(12, 0) = "BBooking"
                    pDetails(12, 1) = "IDDOC"
                    pDetails(12, 2) = False
                    pDetails(13, 0) = "BDBookingO"
                    pDetails(13, 1) = "IDSOURCEDOC"
                    pDetails(13, 2) = True
                    pDetails(14, 0) = "BTBooking"
                    pDetails(14, 1) = "IDDOC"
                    pDetails(14, 2) = False
                    pDetails(15, 0) = "BPBookingRow"
                    pDetails(15, 1) = "IDDOC"
                    pDetails(15, 2) = False
                    pDetails(16, 0) = "BPDaybookRow"
                    pDetails(16, 1) = "IDGDOCUMENT"
                    pDetails(16, 2) = False
                    pDetails(17, 0) = "VPBalanceVoucher"
                    pDetails(17, 1) = "IDGDOCUMENT"
                    pDetails(17, 2) = False
                    pDetails(18, 0) = "VPBalanceDoc"
                    pDetails(18, 1) = "IDGDOCUMENT"
                    pDetails(18, 2) = False
                    pDetails(19, 0) = "VPIBalanceRow"
                    pDetails(19, 1) = "IDGDOCUMENT"
                    pDetails(19, 2) = False
                    pDetails(20, 0) = "VPIBalanceDoc"
                    pDetails(20, 1) = "IDGDOCUMENT"
                    pDetails(20, 2) = False
                    pDetails(21, 0) = "VPIBalanceDoc"
                    pDetails(21, 1) = "IDSOURCEDOC"
                    pDetails(21, 2) = False
                    pDetails(22, 0) = "VPIBalanceDoc"
                    pDetails(22, 1) = "IDSDINVOICE"
                    pDetails(22, 2) = False
                    pDetails(23, 0) = "VPIMadeOutVoucher"
                    pDetails(23, 1) = "IDGDOCUMENT"
                    pDetails(23, 2) = False
                    pDetails(24, 0) = "VPIMadeOutDoc"
                    pDetails(24, 1) = "IDGDOCUMENT"
                    pDetails(24, 2) = False
                    pDetails(25, 0) = "VPIMadeOutPenalty"
                    pDetails(25, 1) = "IDGDOCUMENT"
                    pDetails(25, 2) = False
                    pDetails(26, 0) = "VPFlowRow"
                    pDetails(26, 1) = "IDGDOCUMENT"
                    pDetails(26, 2) = False
                    pDetails(27, 0) = "VPFlowDoc"
                    pDetails(27, 1) = "IDGDOCUMENT"
                    pDetails(27, 2) = False
                    pDetails(28, 0) = "VPSettlVoucher"
                    pDetails(28, 1) = "IDGDOCUMENT"
                    pDetails(28, 2) = False
                    pDetails(29, 0) = "VPSettlDoc"
                    pDetails(29, 1) = "IDGDOCUMENT"
                    pDetails(29, 2) = False
                    pDetails(30, 0) = "SAFBTransaction"
                    pDetails(30, 1) = "IDSOURCEDOC"
                    pDetails(30, 2) = False
                    pDetails(31, 0) = "SAFBTransaction"
                    pDetails(31, 1) = "IDGDOCUMENT"
                    pDetails(31, 2) = False
                    pDetails(32, 0) = "VPTelebankRow"
                    pDetails(32, 1) = "IDGDOCUMENT"
                    pDetails(32, 2) = False
                    pDetails(33, 0) = "DOPosition"
                    pDetails(33, 1) = "IDGDOCUMENT"
                    pDetails(33, 2) = True
                    pDetails(34, 0) = "DDStoreDRow"
                    pDetails(34, 1) = "IDGDOCUMENT"
                    pDetails(34, 2) = False
                    pDetails(35, 0) = "DDStoreDRow"
                    pDetails(35, 1) = "IDDOC"
                    pDetails(35, 2) = False
                    pDetails(36, 0) = "SAFNoteRow"
                    pDetails(36, 1) = "IDGDOCUMENT"
                    pDetails(36, 2) = False
                    pDetails(37, 0) = "SAFNote"
                    pDetails(37, 1) = "IDGDOCUMENT"
                    pDetails(37, 2) = False
                    pDetails(38, 0) = "GDDraft"
                    pDetails(38, 1) = "IDCREATEDDOC1"
                    pDetails(38, 2) = False
                    pDetails(39, 0) = "GDDraft"
                    pDetails(39, 1) = "IDCREATEDDOC2"
                    pDetails(39, 2) = False
                    pDetails(40, 0) = "BPGLedgerRow"
                    pDetails(40, 1) = "IDGDOCUMENT"
                    pDetails(40, 2) = False
                    pDetails(41, 0) = "VPIKMDInf"
                    pDetails(41, 1) = "IDGDOCUMENT"
                    pDetails(41, 2) = False
                    Return pDetails
                ' Index 37 returns the message kept by IsValid instead of mData's own, so callers
                ' also see the balance error.
                Case CType(37, ISAFObjectAttributeEnum)
                    Return mErrorDescription
                ' Indexes 3 and 6 always report False and index 28 always reports 75 for this
                ' type, whatever mData holds. Every index not listed here is answered by mData.
                Case CType(3, ISAFObjectAttributeEnum)
                    Return False
                Case CType(6, ISAFObjectAttributeEnum)
                    Return False
                Case CType(28, ISAFObjectAttributeEnum)
                    Return 75
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    Private Property Tag As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' Only the first assignment builds mData. It gets this wrapper as its Parent and the
            ' connection before InitFields runs, because InitFields works on mData.Fields. Later
            ' assignments replace mSAFConnect for this class but leave mData with the connection
            ' it received first.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' mParent is only stored and returned by this property; no other member of the class
            ' reads it.
            mParent = value
        End Set
    End Property

End Class
