Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients get no generated class interface: they see the object under this ProgId with
''' ISAFObject as its default interface. So every member they can call is an ISAFObject member, and
''' they reach the public helper functions below only through Execute.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("VDBank_NET.VDBank"), ComDefaultInterface(GetType(ISAFObject))> _
Public Class VDBank
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect property. All SQL, stored procedures, translations,
    ''' user options, access checks and new framework objects go through it or its Parent. It is
    ''' Nothing until that property is set.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner framework object that holds the records and the field list and does the real Init,
    ''' AddNew, Update, Delete and navigation; almost every ISAFObject member forwards to it. It is
    ''' created once, in the SAFConnect setter, so any member that uses it before then throws on
    ''' Nothing.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property, and nothing else in the class reads it. It
    ''' is separate from mData.Parent, which the SAFConnect setter points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Text of the last failed IsValid check, returned by the Attributes getter for
    ''' CPYSAFOBJECT_ERRORDESCRIPTION. IsValid does not reset it when a check passes, so after a
    ''' passing check it still holds the previous failure text, or the initial empty string.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Guard that Delete runs before anything is removed. It raises error vbObjectError + 612 if
    ''' the current record is certified, or if a row of a VDBalanceDoc voucher uses it as a source
    ''' document. Err.Raise throws, so the exception leaves Delete and mData.Delete never runs. Only
    ''' when both checks pass does it detach WDocumentRow rows from this voucher's rows.
    ''' </summary>
    Private Sub OnDelete()
        Dim rs As ISAFObject

        ' Reads mData's current record, so the check applies to whichever record the caller is
        ' positioned on.
        If CBool(mData.Field("IsCertified")) Then
            ' Err is cleared before Source and Description are filled, so no value left from an
            ' earlier error is carried into the raised one.
            Err.Clear()
            Err.Source = "SAFServer"
            ' The message is looked up by key through Translate, with the same two language values
            ' this class passes for all its messages.
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English)
            ' Both refusals in this method raise the same number, so a caller can tell them apart
            ' only by Description.
            Err.Raise(vbObjectError + 612)
        End If

        'Prova nqs eshte perdorur ne DD
        rs = mSAFConnect.Parent.InitObject("SELECT A.ID FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher = B.ID WHERE B.DocName = 'VDBalanceDoc' AND A.IDSourceDoc = " & mData.Field("ID"), "", "", "", [SAFRecordSetType].CPYSAFRecord_ForwardOnlyOPDB)
        ' rs holds the IDs of VDVoucherRow rows whose voucher is a GDocument named VDBalanceDoc
        ' and whose IDSourceDoc is this document's ID, which is concatenated straight into the SQL
        ' text. Any row at all (not EOF) blocks the delete. Update runs the same query with a
        ' partner condition added.
        If Not (rs.EOF) Then
            ' The record set is released before raising, because Err.Raise leaves the method at
            ' once and the release further down would not be reached.
            rs = Nothing
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_UsedOnVDBalanceDoc", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English)
            Err.Raise(vbObjectError + 612)
        End If
        rs = Nothing

        ' Clears IDVDVoucherRow on every WDocumentRow that points at a row of this voucher
        ' (R.IDVDVoucher equal to this ID), so those rows keep no link to voucher rows of the
        ' document being deleted. It runs only after both checks have passed, and before Delete
        ' cuts the self-references and calls mData.Delete.
        mSAFConnect.ExecuteSQL("UPDATE DR SET IDVDVoucherRow=NULL FROM WDocumentRow DR, VDVoucherRow R WHERE DR.IDVDVoucherRow=R.ID AND R.IDVDVoucher=" & mData.Field("ID"), [SQLExecuteEnum].CPYSQLEXECUTE_CASCADE)

    End Sub

    ''' <summary>
    ''' Called by AddNew right after mData.AddNew, whatever that returned. The DocName written here
    ''' is the value that the link filter at the end of InitFields selects on (DocName='VDBank'), so
    ''' a record carrying another DocName does not match that filter.
    ''' </summary>
    Private Sub OnAddNew()
        mData.Field("DocName") = "VDBank"
        mData.Field("REFTYPE") = "VDVoucher"
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and the first failure wins: the inner object's own
    ''' validation, then the certified flag, then a zero partner ID, then a zero owner bank account
    ''' ID. Each failure stores a message in mErrorDescription and returns False; True comes back
    ''' only when all four pass. For example, a certified record with IDPartner = 0 reports only the
    ''' certified message.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' The inner error text is copied because this wrapper's getter for
                ' CPYSAFOBJECT_ERRORDESCRIPTION returns mErrorDescription rather than asking
                ' mData, so the copy is what callers see for an inner failure.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_ERRORDESCRIPTION))
                IsValid = False
                Exit Property
            End If
            If CBool(mData.Field("IsCertified")) Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English)
                IsValid = False
                Exit Property
            ElseIf CInt(mData.Field("IDPartner")) = 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English)
                IsValid = False
                Exit Property
            ElseIf CInt(mData.Field("IDOwnerBAcc")) = 0 Then
                ' The message is built from two translated pieces, the owner-bank-account label
                ' followed by the must-be-assigned text, joined with nothing between them.
                mErrorDescription = mSAFConnect.Parent.Translate("OwnerBAcc", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English) & mSAFConnect.Parent.Translate("Err_MustBeAssign", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English)
                IsValid = False
                Exit Property
            End If


            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' The order matters. Source documents are collected while the rows still exist,
    ''' OnDelete may refuse, self-references are cut, the record is deleted, and only then are the
    ''' collected documents reset through SetStateToEmpty.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Dim DocP As ISAFParams
        Dim Result As Boolean
        Dim SD As ISAFObject
        Dim GDocO As ISAFObject
        Dim Num As Integer

        ' create params of deleted docs 
        DocP = mSAFConnect.Parent.newISAFParams
        ' Lists the IDSourceDoc of every row of this voucher except rows that point back at the
        ' voucher itself. Rows with a NULL IDSourceDoc drop out too, because a <> comparison with
        ' NULL is never true in SQL.
        SD = mSAFConnect.Parent.InitObject("SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=" & mData.Field("ID") & " AND IDVDVoucher<>IDSourceDoc", "", "", "", [SAFRecordSetType].CPYSAFRECORD_SINGLEROWSET)
        ' Num numbers the collected IDs from 1, building the indexed list ID(1)..ID(n) that
        ' SetStateToEmpty later receives. Duplicates are kept: rows with source documents 101, 205
        ' and 101 give ID(1)=101, ID(2)=205 and ID(3)=101.
        Num = 1
        Do Until SD.EOF
            ParamsValue(DocP, "ID", Num) = SD.Field("IDSourceDoc")
            Num = Num + 1
            SD.NextRec()
        Loop
        SD = Nothing

        'Siguron qe dokumenti nuk eshte i certifikuar.
        OnDelete()
        'Executon e SQL per te qene po ne nje tabele
        mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=NULL WHERE IDVDVoucher=" & mData.Field("ID") & " AND IDVDVoucher=IDSourceDoc", [SQLExecuteEnum].CPYSQLEXECUTE_SELF)

        ' Result is the inner object's delete result. Reaching this call means OnDelete did not
        ' raise, so both of its checks passed. The WDocumentRow UPDATE and the self-reference
        ' UPDATE have already run, whatever this returns.
        Result = mData.Delete()


        ' set state to empty for documents 
        If Result AndAlso ParamsCount(DocP, "ID") > 0 Then
            ' A new GDocument object resets the state of the documents, using the ID list gathered
            ' before the delete. Its return value is ignored, so Delete reports only
            ' mData.Delete's result.
            GDocO = mSAFConnect.Parent.NewObject("GDocument")
            GDocO.Execute("SetStateToEmpty", DocP)
            GDocO = Nothing
        End If

        ISAFObject_Delete = Result
    End Function

    ''' <summary>
    ''' Saves the current record only after two gates. The first is GDocument's DocUpdate check on
    ''' the whole record; the second, for an existing record only, checks that a partner change does
    ''' not affect a VDBalanceDoc that uses this document. A refused save calls CancelUpdate, sets
    ''' CPYSAFOBJECT_UPDATEOK to False on mData and returns False without writing. A record that
    ''' passes both gates gets a DocGUID if it lacks one and is handed to mData.Update, whose result
    ''' is returned.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim isAdded As Boolean
        Dim GDoc As ISAFParams
        Dim GDocO As ISAFObject
        Dim SD As ISAFObject

        ' Captured first, while mData still reports the record as new. The partner check below
        ' runs only when this is False.
        isAdded = CBool(mData.Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_ISNEWRECORD))

        ' A new record with an empty PartnerName is given a single space before saving, so the
        ' stored value is not empty. Existing records are left as they are.
        If isAdded AndAlso CStr(mData.Field("PartnerName")) = "" Then
            mData.let_Field("PartnerName", " ") 'partner veç është i kcycur
        End If

        'Kontroll per deren e dokumentit (periudhe e hapur)
        GDocO = mSAFConnect.Parent.NewObject("GDocument")

        ' DocUpdate receives the record itself as DocObj and decides from it whether the save may
        ' go on. Its return is read through CBool, so any value that converts to False refuses the
        ' save.
        GDoc = mSAFConnect.Parent.newISAFParams
        ParamsValue(GDoc, "DocObj") = mData
        If Not CBool(GDocO.Execute("DocUpdate", GDoc)) Then
            ' The pending edit on mData is cancelled before failure is reported, so a refused save
            ' does not stay pending. UPDATEOK is then set to False on mData for callers that read
            ' it.
            ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_UPDATEOK, False)
            ISAFObject_Update = False
            Exit Function
        End If
        GDoc = Nothing
        GDocO = Nothing


        'ndryshimi i patneres ne ralacionin avancat
        If Not isAdded Then
            ' The subquery reads the partner stored in GDocument for this ID (mData.Update has not
            ' run yet). The outer query finds VDBalanceDoc rows that use this document with that
            ' partner while the record now holds a different IDPartner. Example: stored partner 7,
            ' a VDBalanceDoc of partner 7 lists this document, and the user sets IDPartner to 9,
            ' so a row is found and the save is refused. If IDPartner stays 7, B.IDPartner <> 7 is
            ' false and nothing is found.
            SD = mSAFConnect.Parent.InitObject("SELECT A.ID FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher = B.ID WHERE B.DocName = 'VDBalanceDoc' AND A.IDSourceDoc = " & mData.Field("ID") & " AND B.IDPartner = (SELECT X.IDPartner FROM GDocument X WHERE X.ID = " & mData.Field("ID") & ") AND B.IDPartner <> " & mData.Field("IDPartner"), "", "", "", [SAFRecordSetType].CPYSAFRecord_ForwardOnlyOPDB)
            If Not (SD.EOF) Then
                ISAFObject_CancelUpdate()
                mData.let_Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_UPDATEOK, False)
                ' This message is stored on mData's CPYSAFOBJECT_ERRORDESCRIPTION attribute. This
                ' wrapper's getter for that attribute returns mErrorDescription instead, so
                ' reading it through the wrapper gives the last IsValid text.
                mData.let_Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_ERRORDESCRIPTION, mSAFConnect.Parent.Translate("Err_UsedOnVDBalanceDoc", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English))
                ISAFObject_Update = False
                Exit Function
            End If
            SD = Nothing
        End If

        'nese nuk eshte inicializuar i indentifikimi, inicializohet aty per atje.
        If CStr(mData.Field("DocGUID")) = "" Then
            ' Guid.NewGuid gives a new random identifier. Its string form (32 hex digits in
            ' hyphenated groups) is stored through let_Field.
            mData.let_Field("DocGUID", System.Guid.NewGuid.ToString())
        End If
        ISAFObject_Update = mData.Update()
    End Function

    ''' <summary>
    ''' Post-save processing for one voucher, reached through Execute("AfterUpdate"). It takes the
    ''' document from Params DocObj or loads it by ID(1). For an uncertified document it runs the
    ''' VDVoucher_AfterUpdate stored procedure, works out the explanation and, when missing, the
    ''' source document number and state reference number, writes them back with SQL, and may then
    ''' enter the document automatically. Errors jump to CleanUp instead of reaching the caller. No
    ''' result is assigned, so Execute returns Nothing. Params, passed ByRef, comes back holding
    ''' DocObj, NoWrite and possibly SourceDocNo and StateReferenceNo.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As ISAFParams)
        Dim Result As String
        Dim VDBank As ISAFObject
        Dim DocP As ISAFParams
        Dim GDoc As ISAFObject
        Dim GDocP As ISAFParams
        Dim TmpDocName As String
        ' Both start empty. SourceDocNo holds the document's number; NewSourceDocNo, despite its
        ' name, carries the explanation text that ends up in GDocument.Explanation.
        Dim SourceDocNo As String = ""
        Dim NewSourceDocNo As String = ""
        Dim StateReferenceNo As String
        Dim SD As ISAFObject

        'Note: Don,t let execution break on errors in this function
        On Error Resume Next

        VDBank = ParamsValue(Params, "DocObj")

        ' From here on, any error jumps to CleanUp and skips every remaining step; writes already
        ' done stay in the database.
        On Error GoTo CleanUp

        If VDBank Is Nothing Then
            ' Loads the single document whose ID is Params ID(1) and stores it back as DocObj. The
            ' requery steps below read DocObj from Params, so without this entry they would have
            ' no object to requery.
            VDBank = mSAFConnect.Parent.InitObject("VDBank", "", "ID=" & ParamsValue(Params, "ID", "1"), "", [SAFRecordSetType].CPYSAFRECORD_SINGLEROWSET)
            ParamsValue(Params, "DocObj") = VDBank
        End If
        ' A certified document skips all post-processing, and only the cleanup runs.
        If Not CBool(VDBank.Field("IsCertified")) Then
            'eshte lejuar hapja apo kontrollohet nese nuk eshte lejuar

            'update-i i eksplanationit te atdh2neses..
            If CBool(VDBank.Field("IsOutgo")) Then
                ' TmpDocName is the option name for the explanation lookups below, built from
                ' SAFType: an outgoing voucher gives PDInvoice.VDBankOut and any other gives
                ' SDInvoice.VDBankIn.
                TmpDocName = "PDInvoice." & SAFType & "Out" 'Pagesa
            Else
                TmpDocName = "SDInvoice." & SAFType & "In" 'Arkë hyrëse
            End If
            SourceDocNo = VDBank.Field("SourceDocNo")


            ' Builds the call to the VDVoucher_AfterUpdate stored procedure with five parameters,
            ' in this order: the document ID, the current user ID, the CalcApproxRateDiff flag,
            ' the NoCheckApproxDifference flag, and a fifth parameter whose Value is read back
            ' after the call.
            GDocP = mSAFConnect.Parent.newISAFParams
            ParamsValue(GDocP, "Name") = "VDVoucher_AfterUpdate"
            AddSPParams(GDocP, 1, 3, 1, VDBank.Field("ID"), 0)
            AddSPParams(GDocP, 2, 3, 1, mSAFConnect.UserID, 0)
            ' If CalcApproxRateDiff is present and 0, 0 is sent. Otherwise a value of 1 sends 1,
            ' and any other value sends DBNull.
            If Params.Exists("CalcApproxRateDiff") And CInt(ParamsValue(Params, "CalcApproxRateDiff")) = 0 Then
                AddSPParams(GDocP, 3, 16, 1, 0, 0) 'NICI NJE DOKUMENT ME RATE DIF. DOKUMENTE LIDHUR NUK DUHET KERKUAR APPROX
            Else
                AddSPParams(GDocP, 3, 16, 1, If(CInt(ParamsValue(Params, "CalcApproxRateDiff")) = 1, CObj(1), DBNull.Value), 0)
            End If
            ' NoCheckApproxDifference = 1 sends 1. Any other value, including 0, sends DBNull, so
            ' this flag is never passed as 0.
            AddSPParams(GDocP, 4, 16, 1, If(CInt(ParamsValue(Params, "NoCheckApproxDifference")) = 1, CObj(1), DBNull.Value), 0)
            AddSPParams(GDocP, 5, 200, 2, Nothing, 255)
            ' Runs through the connection's ExecuteSP command. The output values land in GDocP's
            ' SPParams entries, which are read back by parameter number.
            mSAFConnect.Execute("ExecuteSP", GDocP)

            Result = ParamsValue(GDocP, "SPParams", "5", "Value")
            GDocP = Nothing

            'update-i i eksplanationit  ne do
            If Trim(CStr(VDBank.Field("Explanation"))) = "" Then

                ' Reached only when Explanation is blank after trimming. Lists each distinct
                ' source document of this voucher, excluding the voucher itself, with its stored
                ' Explanation, ordered by the lowest VDVoucherRow ID that refers to it. The nolock
                ' hints read the tables without waiting on locks.
                SD = mSAFConnect.Parent.InitObject("select D.ID, D.Explanation" & vbCrLf & _
                                     "from (select IDSourceDoc, min(ID) as rowID" & vbCrLf & _
                                     "       from VDVoucherRow with (nolock)" & vbCrLf & _
                                     "       where IDVDVoucher=" & VDBank.Field("ID") & " and IDSourceDoc<>IDVDVoucher" & vbCrLf & _
                                     "       group by IDSourceDoc) A" & vbCrLf & _
                                     "   inner join GDocument D with (nolock) on D.ID=A.IDSourceDoc" & vbCrLf & _
                                     "order by A.rowID" _
                                     , "", "", "", SAFTypeLibNET.[SAFRecordSetType].CPYSAFRecord_ForwardOnlyOPDB_NoCount)
                ' The source document's own explanation is copied only when there is exactly one
                ' source document and the user option ExplanationFromSourceDoc is on for
                ' TmpDocName. With two source documents, or with the option off, NewSourceDocNo
                ' stays empty and GetExplanation is used instead.
                If SD.Count = 1 And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, TmpDocName, "ExplanationFromSourceDoc")) Then
                    NewSourceDocNo = SD.Field("Explanation")

                End If

                ' Fallback whenever nothing was copied, which also covers a single source document
                ' whose Explanation is empty. GetExplanation receives the option name and, as
                ' DocObj, the source-document record set SD rather than the voucher; its result is
                ' converted to a string.
                If NewSourceDocNo = "" Then
                    GDocP = mSAFConnect.Parent.newISAFParams
                    ParamsValue(GDocP, "OptionName") = TmpDocName
                    ParamsValue(GDocP, "DocObj") = SD
                    GDoc = mSAFConnect.Parent.NewObject("GDocument")
                    NewSourceDocNo = CStr(GDoc.Execute("GetExplanation", GDocP))

                    GDoc = Nothing
                    GDocP = Nothing

                End If

                SD = Nothing

            Else
                ' An explanation the user entered is kept, trimmed, and written back by the
                ' GDocument UPDATE below.
                NewSourceDocNo = Trim(CStr(VDBank.Field("Explanation")))

            End If


            ' One GDocument object serves WriteSourceDocNo, WriteStateReferenceNo and
            ' EnterDocuments below, and is released in CleanUp.
            GDoc = mSAFConnect.Parent.NewObject("GDocument")

            ' A number is produced only when the document has none and its series, read through
            ' the dotted field GRDocSeries.Formula, has a formula. DocObj is flagged and requeried
            ' first, so WriteSourceDocNo works on the record as stored after the stored procedure
            ' ran, and NoWrite is set to True before the call. The number is then read from Params
            ' SourceDocNo and written by the GDocument UPDATE further down.
            If SourceDocNo = "" And CStr(VDBank.Field("GRDocSeries.Formula")) <> "" Then

                'Perseritet, nese nuk eshte nevendosur numri i atdhenies dhe duhet re-formatuar sepse eshte 
                'futur to saemend docno
                CType(ParamsValue(Params, "DocObj"), ISAFObject).Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_REQUERYNEEDED) = True
                CType(ParamsValue(Params, "DocObj"), ISAFObject).Requery(True, False, False)

                ParamsValue(Params, "NoWrite") = True
                GDoc.Execute("WriteSourceDocNo", Params)
                SourceDocNo = ParamsValue(Params, "SourceDocNo")
            End If

            ' The state reference number follows the same pattern: requery, call
            ' WriteStateReferenceNo with NoWrite set, then read StateReferenceNo back from Params.
            ' A non-empty result is trimmed, its single quotes are doubled, and it is stored in
            ' L_VDVoucher for IDRef equal to this ID; for example AB'1 with surrounding spaces is
            ' written as N'AB''1'. An empty result leaves L_VDVoucher untouched.
            If CStr(VDBank.Field("StateReferenceNo")) = "" Then
                'Perseritet, nese nuk eshte nevendosur stateReferenceNo, sepse mundesia e futjes ndonje dokumenti lidhur ka ndryshuar stateRefNo
                CType(ParamsValue(Params, "DocObj"), ISAFObject).Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_REQUERYNEEDED) = True
                CType(ParamsValue(Params, "DocObj"), ISAFObject).Requery(True, False, False)

                ParamsValue(Params, "NoWrite") = True
                GDoc.Execute("WriteStateReferenceNo", Params)
                StateReferenceNo = ParamsValue(Params, "StateReferenceNo")
                If StateReferenceNo <> "" Then
                    mSAFConnect.ExecuteSQL("update L_VDVoucher set StateReferenceNo=N'" & Replace(Trim(StateReferenceNo), "'", "''") & "'" & vbCrLf & _
                                            "where IDRef=" & VDBank.Field("ID"), [SQLExecuteEnum].CPYSQLEXECUTE_SINGLEROW)
                End If
            End If

            'update-i i vlerave te caktuar nese do 
            mSAFConnect.ExecuteSQL("update GDocument" & vbCrLf & _
                                     "set Explanation=N'" & Replace(Trim(NewSourceDocNo), "'", "''") & "'" & vbCrLf & _
                                     If(SourceDocNo = "", "", "   , SourceDocNo=N'" & Replace(Trim(SourceDocNo), "'", "''") & "'" & vbCrLf) & _
                                     "where ID=" & VDBank.Field("ID"), [SQLExecuteEnum].CPYSQLEXECUTE_VISIBLEROWS)


            ' Before this check, GDocument has already been updated. Explanation is always set to
            ' the trimmed, quote-doubled NewSourceDocNo. SourceDocNo is set only when it is not
            ' empty, so an empty number never overwrites the stored one; a number B-12 adds the
            ' clause SourceDocNo=N'B-12'. Automatic entry then happens only when GetAccess for
            ' this user, DOCUMENT and SAFType returns non-zero.
            If mSAFConnect.GetAccess(mSAFConnect.UserID, "DOCUMENT", SAFType, 0, 1024, "") <> 0 Then
                'futje automatike
                If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument")) <> 0 Then

                    ' With EnterDocument set, the document is entered without further checks, its
                    ' ID passed as ID(1).
                    DocP = mSAFConnect.Parent.newISAFParams
                    ParamsValue(DocP, "ID", "1") = VDBank.Field("ID")
                    GDoc.Execute("EnterDocuments", DocP)
                    DocP = Nothing
                ElseIf CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "ReEnterDocument")) <> 0 Then
                    SD = mSAFConnect.Parent.InitObject("SELECT ID FROM BBooking WHERE IDDoc=" & VDBank.Field("ID") & " UNION SELECT ID FROM BTBooking WHERE IDDoc=" & VDBank.Field("ID"), "", "", "", [SAFRecordSetType].CPYSAFRecord_ForwardOnlyOPDB_NoCount)
                    If SD.Count > 0 Then
                        DocP = mSAFConnect.Parent.newISAFParams
                        ParamsValue(DocP, "ID", "1") = VDBank.Field("ID")
                        GDoc.Execute("EnterDocuments", DocP)
                        DocP = Nothing
                    End If
                    SD = Nothing
                End If
            End If

        End If

' Shared exit for the normal path and for the error jump. It only releases the references it
' holds, under Resume Next.
CleanUp:
        'Note: Don,t let execution break on errors in this function
        On Error Resume Next

        GDoc = Nothing
        VDBank = Nothing
        SD = Nothing
    End Function

    ''' <summary>
    ''' Asks a VDVoucher object to run CreateBookingOrder with VDBank as the source document type
    ''' and BDBookingO as the target. Both names are written into the caller's params (ByRef),
    ''' overwriting any SourceDoc or TargetDoc already there. No result is assigned, so Execute
    ''' returns Nothing.
    ''' </summary>
    Public Function CreateBDBookingO(ByRef pParams As ISAFParams)
        Dim GDoc As ISAFObject

        GDoc = mSAFConnect.Parent.NewObject("VDVoucher")
        ParamsValue(pParams, "SourceDoc") = "VDBank"
        ParamsValue(pParams, "TargetDoc") = "BDBookingO"
        GDoc.Execute("CreateBookingOrder", pParams)
        GDoc = Nothing
    End Function

    ''' <summary>
    ''' Like CreateBDBookingO, but the source type comes from the DocName of mData's current record,
    ''' which OnAddNew sets to VDBank, and no target is set here. VDVoucher's ConvertSettlement does
    ''' the work, and Nothing is returned.
    ''' </summary>
    Public Function ConvertSettlement(ByRef pParams As ISAFParams)
        Dim GDoc As ISAFObject

        GDoc = mSAFConnect.Parent.NewObject("VDVoucher")
        ParamsValue(pParams, "SourceDoc") = mData.Field("DocName")
        GDoc.Execute("ConvertSettlement", pParams)
        GDoc = Nothing
    End Function


    ''' <summary>
    ''' Creates an invoice from one incoming voucher through the VDVoucher_CreateAPInvoice stored
    ''' procedure. Params must hold exactly one ID; with none or several, or when the voucher is
    ''' outgoing, the method returns without calling the procedure. An optional CallBack entry
    ''' receives progress notices and message boxes; without it the method shows nothing. On return,
    ''' Params holds TargetID(1), the ID the procedure reports (0 when it reports none), and
    ''' ReturnID, the source voucher ID. It always returns Nothing.
    ''' </summary>
    Private Function CreateAPInvoice(ByRef params As ISAFParams)
        Dim Result As String = ""
        Dim VDBank As Integer
        Dim TmpRow As ISAFObject
        Dim CallBackObj As ISAFCallback = Nothing
        Dim RetVoucherId As Integer
        Dim ProcParams As ISAFParams

        CreateAPInvoice = Nothing
        If params.Exists("CallBack") Then CallBackObj = ParamsValue(params, "CallBack")

        If Not CallBackObj Is Nothing Then
            ' Announces a progress maximum of 2. Two AFMT_CPY_PROGRESS_CREATE_NEW_DOCUMENT notices
            ' follow, one before and one after the procedure call, and then PROGRESS_OK.
            CallBackObj.Notify(1001, enuSAFNotifies.AFMT_CPY_PROGRESS_MAX, "", 2)
        End If
        ' Exactly one ID is required. VDBank here is the Integer voucher ID, not a document object
        ' as in AfterUpdate.
        If ParamsCount(params, "ID") = 1 Then
            VDBank = ParamsValue(params, "ID", "1")

            ' Reads IsOutgo from L_VDVoucher by IDRef. An outgoing voucher is refused with the
            ' Err_APInvoiceNotAllowed message when a callback exists, and without any message
            ' otherwise.
            TmpRow = mSAFConnect.Parent.InitObject("select IsOutgo from L_VDVoucher with (nolock) where IDRef=" & VDBank, "", "", "", SAFTypeLibNET.[SAFRecordSetType].CPYSAFRecord_ForwardOnlyOPDB)
            If CBool(TmpRow.Field("IsOutgo")) Then
                TmpRow = Nothing
                If Not CallBackObj Is Nothing Then
                    CallBackObj.MsgBox(1001, mSAFConnect.Parent.Translate("Err_APInvoiceNotAllowed", [SAFLanguageEnum].CPYSAFLanguage_Albanian, [SAFLanguageEnum].CPYSAFLanguage_English), [SAFMsgBoxStyle].vbExclamation, "", "", 0)
                End If
                Exit Function
            End If
            TmpRow = Nothing

        Else
            Exit Function
        End If

        ' The procedure gets three parameters: the voucher ID as input, a message as the second,
        ' and RetVoucherId, still 0 here, as the third. The second and third Values are read back
        ' after the call.
        ProcParams = mSAFConnect.Parent.newISAFParams
        ParamsValue(ProcParams, "Name") = "VDVoucher_CreateAPInvoice"
        AddSPParams(ProcParams, 1, 3, 1, VDBank, 0)
        AddSPParams(ProcParams, 2, 200, 2, Nothing, 255)
        AddSPParams(ProcParams, 3, 3, 2, RetVoucherId, 0)

        If Not CallBackObj Is Nothing Then
            CallBackObj.Notify(1001, enuSAFNotifies.AFMT_CPY_PROGRESS_CREATE_NEW_DOCUMENT, "", Nothing)
        End If
        mSAFConnect.Execute("ExecuteSP", ProcParams)
        Result = ParamsValue(ProcParams, "SPParams", "2", "Value")
        ' The new voucher ID is taken only when the third parameter's Value is not DBNull.
        ' Otherwise RetVoucherId keeps its initial 0, and TargetID(1) is written as 0.
        If Not IsDBNull(ParamsValue(ProcParams, "SPParams", "3", "Value")) Then
            RetVoucherId = ParamsValue(ProcParams, "SPParams", "3", "Value")
        End If

        ' qe te punoj pas kembimit ne Target(master) via EXEC
        ParamsValue(params, "TargetID", "1") = RetVoucherId
        ' TargetID(1) and ReturnID go into the caller's params, which is passed ByRef. ReturnID is
        ' the voucher this method started from.
        ParamsValue(params, "ReturnID") = VDBank
        If Not CallBackObj Is Nothing Then
            CallBackObj.Notify(1001, enuSAFNotifies.AFMT_CPY_PROGRESS_CREATE_NEW_DOCUMENT, "", Nothing)
            CallBackObj.Notify(1001, enuSAFNotifies.AFMT_CPY_PROGRESS_OK, "", Nothing)
        End If


        ProcParams = Nothing
        ' A non-empty message from the procedure is shown only through the callback; with no
        ' callback, nothing is shown.
        If Result <> "" And Not CallBackObj Is Nothing Then
            CallBackObj.MsgBox(1001, Result, [SAFMsgBoxStyle].vbExclamation, "", "", 0)
        End If
    End Function


    ''' <summary>
    ''' Dispatches commands by name. When params is Nothing a new ISAFParams is made, and a non-zero
    ''' pID becomes ID(1). So Execute("CreateAPInvoice", Nothing, 42) works on voucher 42, while pID
    ''' 0 leaves no ID and CreateAPInvoice returns at once. Because params is ByRef, the caller gets
    ''' back the created object with whatever the handler wrote into it. Names are matched
    ''' case-insensitively under Option Compare Text, and unknown names go to mData.Execute.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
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
                Return (mData.Execute(name, params))
        End Select
    End Function

    ''' <summary>
    ''' Get passes the name straight to mData, dotted or not. Set takes one of three routes. Object
    ''' values, meaning reference types other than String (which IsReference also counts), use
    ''' mData's property setter. A name with a dot is split at the first dot and the rest is written
    ''' on the linked object. Anything else goes through let_Field. For example, GRDocSeries.Formula
    ''' sets Formula on the object in the GRDocSeries field, and A.B.C passes B.C on to the object
    ''' in A.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                Dim linkedObj As ISAFObject

                ' CASCADEEDIT is switched on for mData before the linked object is changed, and
                ' nothing in this class switches it off again.
                mData.let_Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_CASCADEEDIT, True)
                Dim DotPos As Integer
                DotPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The part before the dot must name an object field, one declared with
                ' CPYFIELD_OBJECT in InitFields. A plain value makes the CType cast throw.
                linkedObj = CType(mData.Field(Left$(pIndex, DotPos - 1)), ISAFObject)
                linkedObj.Field(Mid$(pIndex, DotPos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Builds the field list once, from the SAFConnect setter: it clears mData.Fields, adds the
    ''' plain columns, then the object fields that link related records, and finally sets the link
    ''' filter and the base query. Each link field pairs a LinkQuery of the form COLUMN=&lt;?&gt;
    ''' with a LinkProperty whose Value names the local field. The names must match what other
    ''' methods read, such as IsCertified, IDPartner, IDOwnerBAcc, DocGUID, GRDocSeries and IDREF.
    ''' </summary>
    Private Sub InitFields()
        Dim CPYFields As ISAFFields
        Dim CPYField As ISAFField

        CPYFields = mData.Fields
        ' Clearing first means the list holds exactly the fields added below, whatever
        ' mData.Fields held when it was obtained.
        CPYFields.Clear()

        CPYField = CPYFields.newField
        With CPYField
            ' ID is the document ID that Delete, Update, AfterUpdate and the links whose
            ' LinkProperty Value is ID all use as their key.
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' Read by AfterUpdate. When it is empty, a value is produced through
            ' WriteStateReferenceNo and written to L_VDVoucher.
            .Name = "STATEREFERENCENO"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_COLHIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PAYMENTTYPE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PAYMENTCOST"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PAYMENTBALANCECODE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        ' Update gives a new record with an empty value a single space before saving.
        CPYField = CPYFields.newField
        With CPYField
            .Name = "PARTNERNAME"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_COLHIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PARTNERIDS"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_MEMO
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PARTNERCODES"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_MEMO
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PARTNERADDR"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_COLHIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' Chooses the Out or In option name in AfterUpdate. CreateAPInvoice refuses outgoing
            ' vouchers, reading the same flag from L_VDVoucher.
            .Name = "ISOUTGO"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_BOOLEAN
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "FILESOURCE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "COUNTRY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "ACCOUNTIDS"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_MEMO
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "ACCOUNTCODES"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_MEMO
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
        End With
        CPYFields.Add(CPYField)

        ' Fushat e perbashketa per disa dokumente

        CPYField = CPYFields.newField
        With CPYField
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_SMALLINT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "TS"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_DATETIME
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "TOTALAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "TOTALAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "TAXAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "TAXAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "TAXAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' When empty, AfterUpdate may produce a number from the series formula and store it in
            ' GDocument.
            .Name = "SOURCEDOCNO"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_COLHIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "REXCHANGERATEREF"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_FLOAT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "REXCHANGERATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_FLOAT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "REFERENCENO"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PROMPTDATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_DATETIME
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "PENALTYPERCENT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "ISCHANGED"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_BOOLEAN
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' Flagged obsolete here, yet IsValid, OnDelete and AfterUpdate all read it to refuse
            ' changes, deletion and post-processing.
            .Name = "ISCERTIFIED"
            'nuk perdoret
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_OBSOLETE) = True
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_BOOLEAN
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "ISAPPROXIMATED"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_BOOLEAN
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "GROSS_NET"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_BOOLEAN
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "EXTERNALID"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_COLHIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' When it is blank after trimming, AfterUpdate derives the text from the source
            ' documents or from GetExplanation.
            .Name = "EXPLANATION"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_MEMO
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "EXCHANGERATEREF"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_FLOAT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "EXCHANGERATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_FLOAT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "DOCSTATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "DOCNO"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' Set to VDBank by OnAddNew and matched by the link filter at the end of this method.
            ' ConvertSettlement passes it on as SourceDoc.
            .Name = "DOCNAME"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' Declared NOT NULL. Update fills it with a new GUID string when it is empty.
            .Name = "DOCGUID"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_GUID
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "DOCDATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_DATETIME
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "DESCRIPTION"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_MEMO
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "DEALSTATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "DEALDATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_DATETIME
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' The only field in this list that declares a DefaultValue, N, in a field of size 2.
            .Name = "BOOKSTATE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "APPROXDIFFERENCE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_USERDEFINED) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDVRCASHDESK"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' Primary index. The GDOCUMENT, VDVOUCHERROW and VDVOUCHERADDENTRY links use it as
            ' their key value, and the Attributes getter names it as both the clustered and the
            ' primary column.
            .Name = "IDREF"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_PRIMARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' Read-only single-row link to the GDocument row whose ID equals IDREF.
            .Name = "GDOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_READONLY) = True
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_SINGLEROW + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_SYSTEM + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty()
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            ' The voucher's own rows: VDVoucherRow where IDVDVOUCHER equals IDREF, declared as a
            ' system detail link that allows cascade delete.
            .Name = "VDVOUCHERROW"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_SYSTEM + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty()
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        CPYFields.Add(CPYField)


        ' Same key as VDVOUCHERROW, but declared with only cascade delete allowed, not as a system
        ' detail link.
        CPYField = CPYFields.newField
        With CPYField
            .Name = "VDVOUCHERADDENTRY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .LinkObject = "VDVOUCHERADDENTRY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty()
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "VRCASHDESK"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .LinkObject = "VRCASHDESK"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty()
                .Name = "ID"
                .Value = "IDVRCASHDESK"
            End With
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDPARTNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDOWNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGRDOCSERIES"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)


        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGRDOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        ' The five GA and five GB register IDs declared from here on are each resolved by a
        ' matching GAREGISTERn or GBREGISTERn link field further down.
        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGRTAX"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDSAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDOWNER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDPARTNER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDWORKER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDEREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDGDCONTRACT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDSAFFILE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "IDBRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_INTEGER
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
        End With
        CPYFields.Add(CPYField)

        ' Set to VDVoucher by OnAddNew, and declared NOT NULL.
        CPYField = CPYFields.newField
        With CPYField
            .Name = "REFTYPE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_STRING
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_NOTNULL) = True
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_HIDDEN) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.CPYINDEX_SECONDARY
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' The reverse direction: VDVoucherRow rows of any voucher that name this document as
            ' IDSOURCEDOC, keyed on ID rather than IDREF. OnDelete and Update look for these same
            ' rows among VDBalanceDoc vouchers.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "PARTNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' Resolves IDOWNERBACC, which IsValid requires to be non-zero. PARTNERBACC above does
            ' the same for IDPARTNERBACC, which IsValid does not check.
            .Name = "OWNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' AfterUpdate reads it through the dotted name GRDocSeries.Formula to decide whether a
            ' source document number is produced.
            .Name = "GRDOCSERIES"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GRDOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GRCOMMENT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "PREVDOCREL"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "NEXTDOCREL"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GDTAX"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' Single-row link to BBOOKING on IDDOC. AfterUpdate's re-entry check queries BBooking
            ' and BTBooking, the target of TJOURNALENTRY below, on the same column.
            .Name = "JOURNALENTRY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_SINGLEROW + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "DRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GRTAX"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "SAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' OWNER and the following PARTNER both link GRCOMPANY, through IDOWNER and IDPARTNER
            ' respectively; IsValid requires IDPARTNER to be non-zero.
            .Name = "OWNER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "PARTNER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' WORKER and the following EREMPLOYEE both link EREMPLOYEE, through different local
            ' fields.
            .Name = "WORKER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "EREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' Records whose IDSOURCEDOC is this document's ID, in the BDBookingO type that
            ' CreateBDBookingO names as its target.
            .Name = "BDBOOKINGORDER"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "TJOURNALENTRY"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' Two links to SAFBTRANSACTION, this one on IDSOURCEDOC and the next on IDGDOCUMENT,
            ' matching members 30 and 31 of the member table.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "SAFBTRANSACTION"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "GDCONTRACT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "DDSTOREDROW"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_SYSTEM + SAFTypeLibNET.LinkAttributeEnum.CPYLINK_DETAIL
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' A second link to DDSTOREDROW, on IDDOC instead of IDGDOCUMENT, matching members 35
            ' and 34 of the member table.
            .Name = "DOCDDSDROW"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "SAFFILE"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        CPYFields.Add(CPYField)

        CPYField = CPYFields.newField
        With CPYField
            .Name = "SAFNOTEROW"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            ' Two links to GDDRAFT, on IDCREATEDDOC1 and on IDCREATEDDOC2, matching members 38 and
            ' 39 of the member table.
            .Name = "DOC1DRAFT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "DOC2DRAFT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_CASCADEDELALLOWED
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        CPYFields.Add(CPYField)
        CPYField = CPYFields.newField
        With CPYField
            .Name = "BRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.CPYFIELD_OBJECT
            .Attributes(ISAFFieldAttributeEnum.CPYFIELDATTRIBUTE_SYSTEM) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.CPYLINK_NORECPRELOADALLOWED
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        CPYFields.Add(CPYField)

        ' The link filter selects only VDVoucher rows whose DocName is VDBank, the value OnAddNew
        ' writes. Query sets the base SELECT that mData starts from.
        mData.Attributes(ISAFObjectAttributeEnum.CPYSAFOBJECT_LINKWHERE) = "SELECT * FROM VDVoucher WHERE DocName='VDBank'"
        mData.Query = "SELECT * FROM VDBANK"

    End Sub

    ''' <summary>
    ''' Fixed type name. AfterUpdate builds its option names from it and passes it to GetAccess.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "VDBank"
        End Get
    End Property

    ''' <summary>
    ''' Init and the navigation, requery, find and structure members below pass straight to mData
    ''' with unchanged arguments; AddNew is the only one that adds a step.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    ''' <summary>
    ''' OnAddNew runs after mData.AddNew whatever that returned, so DocName and REFTYPE are written
    ''' on the record the inner AddNew left current. The value returned is the inner one.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
        OnAddNew()
    End Function

    ''' <summary>
    ''' Also called by Update on each refused save.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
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

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.CPYFIND_ALL) As Boolean Implements ISAFObject.Find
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
    ''' Order, Filter and Query read and write mData's values directly. Setting Query replaces the
    ''' SELECT * FROM VDBANK query set at the end of InitFields.
    ''' </summary>
    Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property


    Property ISAFObject_Query() As String Implements ISAFObject.Query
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
    ''' The getter answers six attributes itself and passes the rest to mData, while the setter
    ''' always writes to mData. So CPYSAFOBJECT_ERRORDESCRIPTION reads mErrorDescription, and
    ''' CANDELETE and CACHE read False for every record.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.CPYSAFOBJECT_CLUSTERSETTING
                    Dim lParams As ISAFParams

                    ' Returns a new params object that names IDREF as both the clustered and the
                    ' primary column, in line with the primary index declared on IDREF in
                    ' InitFields.
                    lParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "Clustered") = "IDREF"
                    ParamsValue(lParams, "Primary") = "IDREF"

                    Return lParams
                Case ISAFObjectAttributeEnum.CPYSAFOBJECT_MEMBERS
                    Dim MembersArray(,) As Object

                    ' ReDim(41, 2) gives 42 rows of three columns: a table name, the column in
                    ' that table that refers to this document, and a Boolean. Some tables appear
                    ' more than once with different columns, such as VDVoucherRow through
                    ' IDVDVOUCHER and IDSOURCEDOC, or VPIBalanceDoc through three columns. The
                    ' Boolean is True in only three rows: VDVoucherRow on IDSOURCEDOC, BDBookingO
                    ' on IDSOURCEDOC and DOPosition on IDGDOCUMENT. Adding a table means raising
                    ' the first bound too, or the new index falls outside the array.
                    ReDim MembersArray(41, 2)
                    MembersArray(0, 0) = "VDVoucherRow"
                    MembersArray(0, 1) = "IDVDVOUCHER"
                    MembersArray(0, 2) = False
                    MembersArray(1, 0) = "VDVoucherAddEntry"
                    MembersArray(1, 1) = "IDVDVOUCHER"
                    MembersArray(1, 2) = False
                    MembersArray(2, 0) = "VPBalanceVoucher"
                    MembersArray(2, 1) = "IDVDVOUCHER"
                    MembersArray(2, 2) = False
                    MembersArray(3, 0) = "VPIMadeOutVoucher"
                    MembersArray(3, 1) = "IDVDVOUCHER"
                    MembersArray(3, 2) = False
                    MembersArray(4, 0) = "VPPassbookAmount"
                    MembersArray(4, 1) = "IDVDVOUCHER"
                    MembersArray(4, 2) = False
                    MembersArray(5, 0) = "VPSettlVoucher"
                    MembersArray(5, 1) = "IDVDVOUCHER"
                    MembersArray(5, 2) = False
                    MembersArray(6, 0) = "VPIMadeOutPenalty"
                    MembersArray(6, 1) = "IDVDVOUCHER"
                    MembersArray(6, 2) = False
                    MembersArray(7, 0) = "VDVoucherRow"
                    MembersArray(7, 1) = "IDSOURCEDOC"
                    MembersArray(7, 2) = True
                    MembersArray(8, 0) = "GRComment"
                    MembersArray(8, 1) = "IDGDOCUMENT"
                    MembersArray(8, 2) = False
                    MembersArray(9, 0) = "GDocRel"
                    MembersArray(9, 1) = "IDPREVDOC"
                    MembersArray(9, 2) = False
                    MembersArray(10, 0) = "GDocRel"
                    MembersArray(10, 1) = "IDNEXTDOC"
                    MembersArray(10, 2) = False
                    MembersArray(11, 0) = "GDTax"
                    MembersArray(11, 1) = "IDGDOCUMENT"
                    MembersArray(11, 2) = False
                    MembersArray(12, 0) = "BBooking"
                    MembersArray(12, 1) = "IDDOC"
                    MembersArray(12, 2) = False
                    MembersArray(13, 0) = "BDBookingO"
                    MembersArray(13, 1) = "IDSOURCEDOC"
                    MembersArray(13, 2) = True
                    MembersArray(14, 0) = "BTBooking"
                    MembersArray(14, 1) = "IDDOC"
                    MembersArray(14, 2) = False
                    MembersArray(15, 0) = "BPBookingRow"
                    MembersArray(15, 1) = "IDDOC"
                    MembersArray(15, 2) = False
                    MembersArray(16, 0) = "BPDaybookRow"
                    MembersArray(16, 1) = "IDGDOCUMENT"
                    MembersArray(16, 2) = False
                    MembersArray(17, 0) = "VPBalanceVoucher"
                    MembersArray(17, 1) = "IDGDOCUMENT"
                    MembersArray(17, 2) = False
                    MembersArray(18, 0) = "VPBalanceDoc"
                    MembersArray(18, 1) = "IDGDOCUMENT"
                    MembersArray(18, 2) = False
                    MembersArray(19, 0) = "VPIBalanceRow"
                    MembersArray(19, 1) = "IDGDOCUMENT"
                    MembersArray(19, 2) = False
                    MembersArray(20, 0) = "VPIBalanceDoc"
                    MembersArray(20, 1) = "IDGDOCUMENT"
                    MembersArray(20, 2) = False
                    MembersArray(21, 0) = "VPIBalanceDoc"
                    MembersArray(21, 1) = "IDSOURCEDOC"
                    MembersArray(21, 2) = False
                    MembersArray(22, 0) = "VPIBalanceDoc"
                    MembersArray(22, 1) = "IDSDINVOICE"
                    MembersArray(22, 2) = False
                    MembersArray(23, 0) = "VPIMadeOutVoucher"
                    MembersArray(23, 1) = "IDGDOCUMENT"
                    MembersArray(23, 2) = False
                    MembersArray(24, 0) = "VPIMadeOutDoc"
                    MembersArray(24, 1) = "IDGDOCUMENT"
                    MembersArray(24, 2) = False
                    MembersArray(25, 0) = "VPIMadeOutPenalty"
                    MembersArray(25, 1) = "IDGDOCUMENT"
                    MembersArray(25, 2) = False
                    MembersArray(26, 0) = "VPFlowRow"
                    MembersArray(26, 1) = "IDGDOCUMENT"
                    MembersArray(26, 2) = False
                    MembersArray(27, 0) = "VPFlowDoc"
                    MembersArray(27, 1) = "IDGDOCUMENT"
                    MembersArray(27, 2) = False
                    MembersArray(28, 0) = "VPSettlVoucher"
                    MembersArray(28, 1) = "IDGDOCUMENT"
                    MembersArray(28, 2) = False
                    MembersArray(29, 0) = "VPSettlDoc"
                    MembersArray(29, 1) = "IDGDOCUMENT"
                    MembersArray(29, 2) = False
                    MembersArray(30, 0) = "SAFBTransaction"
                    MembersArray(30, 1) = "IDSOURCEDOC"
                    MembersArray(30, 2) = False
                    MembersArray(31, 0) = "SAFBTransaction"
                    MembersArray(31, 1) = "IDGDOCUMENT"
                    MembersArray(31, 2) = False
                    MembersArray(32, 0) = "VPTelebankRow"
                    MembersArray(32, 1) = "IDGDOCUMENT"
                    MembersArray(32, 2) = False
                    MembersArray(33, 0) = "DOPosition"
                    MembersArray(33, 1) = "IDGDOCUMENT"
                    MembersArray(33, 2) = True
                    MembersArray(34, 0) = "DDStoreDRow"
                    MembersArray(34, 1) = "IDGDOCUMENT"
                    MembersArray(34, 2) = False
                    MembersArray(35, 0) = "DDStoreDRow"
                    MembersArray(35, 1) = "IDDOC"
                    MembersArray(35, 2) = False
                    MembersArray(36, 0) = "SAFNoteRow"
                    MembersArray(36, 1) = "IDGDOCUMENT"
                    MembersArray(36, 2) = False
                    MembersArray(37, 0) = "SAFNote"
                    MembersArray(37, 1) = "IDGDOCUMENT"
                    MembersArray(37, 2) = False
                    MembersArray(38, 0) = "GDDraft"
                    MembersArray(38, 1) = "IDCREATEDDOC1"
                    MembersArray(38, 2) = False
                    MembersArray(39, 0) = "GDDraft"
                    MembersArray(39, 1) = "IDCREATEDDOC2"
                    MembersArray(39, 2) = False
                    MembersArray(40, 0) = "BPGLedgerRow"
                    MembersArray(40, 1) = "IDGDOCUMENT"
                    MembersArray(40, 2) = False
                    MembersArray(41, 0) = "VPIKMDInf"
                    MembersArray(41, 1) = "IDGDOCUMENT"
                    MembersArray(41, 2) = False
                    Return MembersArray
                Case ISAFObjectAttributeEnum.CPYSAFOBJECT_ERRORDESCRIPTION
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.CPYSAFOBJECT_CANDELETE
                    Return False
                Case ISAFObjectAttributeEnum.CPYSAFOBJECT_CACHE
                    Return False
                Case ISAFObjectAttributeEnum.CPYSAFOBJECT_STATISTICSTYPE
                    Return 22
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Mirrors the Field setter. Non-string object values go through the property setter;
            ' strings, which IsReference also reports as references, and plain values go through
            ' let_Attributes.
            If IsReference(Value) Then
                If TypeOf Value Is String Then
                    mData.let_Attributes(index, Value)
                Else
                    mData.Attributes(index) = Value
                End If
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set

    End Property

    Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return (mSAFConnect)
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The first assignment creates mData from the connection, points its Parent at this
            ' wrapper, gives it the connection and builds the field list; InitFields must come
            ' after mData exists because it writes to mData.Fields. Later assignments change only
            ' mSAFConnect: mData keeps the connection it got first, and the fields are not
            ' rebuilt.
            mSAFConnect = Value
            If mData Is Nothing Then

                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                ' inicializo fushat baze 
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
