Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM-visible business object for the VPInvoicesMadeOut record type. It wraps a generic ISAFObject
''' (mData) obtained from the connection and passes most ISAFObject members straight to it.
''' SAFConnect must be assigned before anything else, because its first assignment creates mData,
''' makes this object its parent and builds the field schema in InitFields. IsValid checks the
''' header's from-to ranges and leaves the failure text for Attributes(SAFObjectErrorDescription).
''' Execute routes four named commands to local methods, among them CalculateKMDInf, which rebuilds
''' this header's VPIKMDInf child rows with SQL over sales and purchase invoices. Every other
''' command name goes to mData.
''' </summary>
<ComVisible(True), ComDefaultInterface(GetType(ISAFObject)), ProgId("VPInvoicesMadeOut_NET.VPInvoicesMadeOut"), ClassInterface(ClassInterfaceType.None)> Public Class VPInvoicesMadeOut
  Implements ISAFObject

  ''' <summary>
  ''' Connection supplied through the SAFConnect property. Its Parent is the server object used here
  ''' for Translate, InitObject, NewObject and newISAFParams, and the connection itself runs the raw
  ''' SQL and reads the user options in CalculateKMDInf.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Generic record implementation created by the first SAFConnect assignment. It holds the rows
  ''' and the field schema, and the forwarding members below depend on it, so it must exist before
  ''' any of them is called.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Stored and returned by the Parent property; nothing else in this class reads it.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Text of the last failed IsValid check, returned through Attributes(SAFObjectErrorDescription).
  ''' IsValid overwrites it on failure and leaves it as it was on success.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' Checks four from-to pairs on the current record in a fixed order and stops at the first
  ''' reversed pair, so each call produces at most one message. A pair only counts as reversed when
  ''' its upper bound is set. A date at or before the 1900 cut-off, or a DaysTo of zero or less,
  ''' means the range is open, and any start value then passes.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
    Get
      ' Document date range. A begin date ten days after a set end date fails here. The same begin
      ' date with the end date left at or before the cut-off passes, and the next check runs.
      If CDate(mData.Field("DocBegDate")) > CDate(mData.Field("DocEndDate")) And CDate(mData.Field("DocEndDate")) > #1/1/1900# Then
        ' Uses only the generic period error key, with no field label in front, unlike the three
        ' checks below.
        mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
        Return False
      ElseIf CDate(mData.Field("DealDateBegin")) > CDate(mData.Field("DealDateEnd")) And CDate(mData.Field("DealDateEnd")) > #1/1/1900# Then
        ' The message is the translated field label, a dash, then the period error text, so the
        ' user can tell which range was rejected.
        mErrorDescription = mSAFConnect.Parent.Translate("DealDate", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & " - " & mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
        Return False
      ElseIf CDate(mData.Field("PromptBegDate")) > CDate(mData.Field("PromptEndDate")) And CDate(mData.Field("PromptEndDate")) > #1/1/1900# Then
        mErrorDescription = mSAFConnect.Parent.Translate("PromptDate", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & " - " & mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
        Return False
      ElseIf CInt(mData.Field("DaysFrom")) > CInt(mData.Field("DaysTo")) And CInt(mData.Field("DaysTo")) > 0 Then
        ' Day counts follow the same rule, with zero as the unset value. DaysFrom 30 with DaysTo
        ' 10 fails, while DaysFrom 30 with DaysTo 0 passes.
        mErrorDescription = mSAFConnect.Parent.Translate("DaysFrom", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & " - " & mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
        Return False
      Else
        ' Reached only when every set range is in order; mErrorDescription keeps whatever an
        ' earlier failed call left in it.
        Return True
      End If
    End Get
  End Property

  ''' <summary>
  ''' Builds a payment report for the header whose ID is in Params by handing the loaded header to
  ''' the MakePaymentReport command of a new VDVoucher object. Params is ByRef and works in both
  ''' directions: Obj and ReturnID are written into it, so the caller can read them after the call.
  ''' </summary>
  Public Function MakeReport(ByRef Params As ISAFParams)
    ' With no ID entry in Params the method does nothing and returns at once, without querying.
    If ParamsCount(Params, "ID") > 0 Then
      ' Loads one row of this same type (SAFType) by ID into a separate object, so the current
      ' record of mData does not move.
      Dim mHeader As ISAFObject = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & ParamsValue(Params, "ID", "1"), "", 4)
      ' If the ID has no matching row, no report is made and neither Obj nor ReturnID is written
      ' into Params.
      If Not mHeader.EOF Then
        ' The report command receives the already-loaded header through the Obj entry rather than
        ' re-reading it by ID.
        ParamsValue(Params, "Obj") = mHeader
        ' VDVoucher is created by type name through the server. The report logic lives there; this
        ' method only prepares its input.
        Dim mVDVoucher As ISAFObject = mSAFConnect.Parent.NewObject("VDVoucher")
        Call mVDVoucher.Execute("MakePaymentReport", Params)
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", "1") 'Тъй като тази процедура може да се изпълни и от извикваща процедура  
      End If
      mHeader = Nothing
    End If
    ' Always returns Nothing; results reach the caller only through Params.
    Return Nothing
  End Function

  ''' <summary>
  ''' Dispatched from Execute for the AfterUpdate command. The body is empty, so the call changes
  ''' nothing and Execute returns Nothing for it.
  ''' </summary>
  Public Function AfterUpdate(ByRef pParams As ISAFParams)
  End Function

  ''' <summary>
  ''' Passes each of the two child record types, VPIMadeOutDoc and VPIMadeOutVoucher, to
  ''' SwitchCurFields together with the params and a filter that selects this header's children. For
  ''' header ID 42, both calls get the filter IDVPInvoicesMadeOut=42, built from the header type
  ''' name prefixed with ID.
  ''' </summary>
  Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
    ' Every error is skipped, so a failure for the first child type does not stop the second. The
    ' caller gets Nothing either way and sees no error.
    On Error Resume Next
    ' The header type name doubles as the foreign-key suffix, which is why it is held in a
    ' variable and joined to "ID" when the filter is built.
    Dim mID As Integer, mVPImadeOutInvoice As String, mVPImadeOutDoc As String, mVPImadeOutVoucher As String
1:  mID = ParamsValue(pParams, "ID", "1")
2:  mVPImadeOutInvoice = "VPInvoicesMadeOut"
3:  mVPImadeOutDoc = "VPIMadeOutDoc"
4:  mVPImadeOutVoucher = "VPIMadeOutVoucher"
5:  SwitchCurFields(mSAFConnect, mVPImadeOutDoc, pParams, "ID" & mVPImadeOutInvoice & "=" & mID)
6:  SwitchCurFields(mSAFConnect, mVPImadeOutVoucher, pParams, "ID" & mVPImadeOutInvoice & "=" & mID)
  End Function

  ''' <summary>
  ''' Rebuilds the VPIKMDInf rows of one header, whose ID comes from params, in stages. It validates
  ''' the header fields, deletes this header's earlier rows, inserts type A rows from SDInvoice and
  ''' type B rows from PDInvoice documents listed in VPIMadeOutDoc, deletes rows that miss the
  ''' amount limit, then merges matching B rows. The delete of old rows comes after the validation
  ''' block, so a rejected run leaves the last results in place. Returns True on success and Nothing
  ''' otherwise.
  ''' </summary>
  Private Function CalculateKMDInf(ByRef params As ISAFParams)
    ' AmountDocFld is AmountRef when the KMDInfRefCurrency user option is true, otherwise
    ' AmountBase. It is spliced into every amount column of the SQL, so "Tax" & AmountDocFld
    ' becomes TaxAmountRef or TaxAmountBase. Result stays False until the last step, which is how
    ' Handle_Err tells a finished run from a failed one.
    Dim i As Integer, AmountDocFld As String = "", mSafServer As ISAFServer = Nothing, Result As Boolean
    ' aErrorCode takes Erl(), the numeric label of the failing statement, which is why the body's
    ' statements carry labels. aMsg holds the validation text and, when set, replaces the generic
    ' error in Handle_Err. aRes is the header row read from the database, not mData, so the checks
    ' use saved values.
    Dim aErrorCode As Integer, aErrorDescription As String = "", aMsg As String = "", aRes As ISAFObject
    ' aKMDInfLimit comes from the KMDInfLimit user option, 1000 when unset. The limit step deletes
    ' B rows with AmountB 0 and A rows whose TotalAmount and AmountB are both 0. It also deletes
    ' every row whose Type and RegNo have no sign group (positive or negative totals) reaching the
    ' limit in absolute value, with B rows counting TotalAmount minus AmountB. With limit 1000, A
    ' rows of 600 and 500 for one RegNo sum to 1100 and stay, while a lone 900 is removed.
    Dim IDGRCompanyFld As String = "", tmpTableName As String = "", aKMDInfLimit As Integer, aCallBack As ISAFCallback = Nothing
    ' Every error jumps to Handle_Err. No Exit Function comes before that label, so a successful
    ' run and a zero ID also fall through into it. With ID 0 no callback has been read, so the
    ' function returns Nothing without any message.
    On Error GoTo Handle_Err
    ' Before anything is deleted, the saved header must have ShowPaidInvoices true and both
    ' DealDateBegin and DealDateEnd set, where a zero OLE date counts as empty. DocBegDate,
    ' DocEndDate, EndDate, PromptBegDate and PromptEndDate must all be at or before the 1900
    ' cut-off. Each failing field adds its own line to aDocData, so one message lists every
    ' problem, and the run then jumps to Handle_Err. A missing header row passes.
    Dim mCurrentUser As Integer
1:  mCurrentUser = mSAFConnect.UserID
2:  i = ParamsValue(params, "ID", "1")
3:  If Not i = 0 Then
4:    mSafServer = mSAFConnect.Parent
      'Почваме процедурата
5:    If params.Exists("CallBack") Then
6:      aCallBack = ParamsValue(params, "CallBack")
7:    End If
8:    If Not aCallBack Is Nothing Then
9:      aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStartWait, "", 8)
10:     aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
11:   End If
12:   aKMDInfLimit = mSAFConnect.GetUserOption(0, "Export", "KMDInfLimit", 1000, False)
13:   If CBool(mSAFConnect.GetUserOption(0, "Export", "KMDInfRefCurrency", 0, False)) Then
14:     AmountDocFld = "AmountRef"
15:   Else
16:     AmountDocFld = "AmountBase"
17:   End If
19:   If Not aCallBack Is Nothing Then
20:     aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
21:   End If
      'проверка за попълнени задължителни полета
      Dim aDocData As String = ""
22:   aRes = mSafServer.InitObject("select ShowPaidInvoices, DocBegDate, DocEndDate, DealDateBegin, DealDateEnd, EndDate, PromptBegDate, PromptEndDate" & vbCrLf & _
                            "from VPInvoicesMadeOut" & vbCrLf & _
                            "where ID=" & i, "", "", "", 9)
23:   With aRes
24:     If Not .EOF Then
25:       If Not CBool(.Field("ShowPaidInvoices")) Then
26:         aDocData = aDocData & vbCrLf & mSafServer.Translate("ShowPaidInvoices", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
27:       End If
28:       If CDate(.Field("DocBegDate")) > #1/1/1900# Then
29:         aDocData = aDocData & vbCrLf & mSafServer.Translate("DocBegDate", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustNotHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
30:       End If
31:       If CDate(.Field("DocEndDate")) > #1/1/1900# Then
32:         aDocData = aDocData & vbCrLf & mSafServer.Translate("DocEndDate", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustNotHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
33:       End If
34:       If CDate(.Field("DealDateBegin")).ToOADate = 0 Then
35:         aDocData = aDocData & vbCrLf & mSafServer.Translate("DealDateBegin", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
36:       End If
37:       If CDate(.Field("DealDateEnd")).ToOADate = 0 Then
38:         aDocData = aDocData & vbCrLf & mSafServer.Translate("DealDateEnd", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
39:       End If
40:       If CDate(.Field("EndDate")) > #1/1/1900# Then
41:         aDocData = aDocData & vbCrLf & mSafServer.Translate("EndDate", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustNotHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
42:       End If
43:       If CDate(.Field("PromptBegDate")) > #1/1/1900# Then
44:         aDocData = aDocData & vbCrLf & mSafServer.Translate("PromptBegDate", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustNotHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
45:       End If
46:       If CDate(.Field("PromptEndDate")) > #1/1/1900# Then
47:         aDocData = aDocData & vbCrLf & mSafServer.Translate("PromptEndDate", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & mSafServer.Translate("Err_MustNotHaveaValue", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN)
48:       End If
49:     End If
50:   End With
51:   If Not aDocData = "" Then
52:     aMsg = mSafServer.Translate("Err_KMDInfConditions", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & aDocData
53:     GoTo Handle_Err
54:   End If
18:   mSAFConnect.ExecuteSQL("delete from VPIKMDInf where IDVPInvoicesMadeOut=" & i, 5)

55:   If Not aCallBack Is Nothing Then
56:     aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
57:   End If
      ' Fragments of the type A insert. TotalAmount is the rounded sum of R2.A, the per-company,
      ' source number and date average row amount found only for KMDInf 1 documents. Otherwise it
      ' is the document's summed GDTax amounts, plus the tax of any '01' rows from aTaxDataP. A
      ' row with zero TaxAmount is taxed as Amount times TaxPercent over 100, so 250 at 20 gives
      ' 50.00. TaxComment gains '03' when the document rate is empty and some row rate is empty:
      ' '01' becomes '01,03', and an empty comment becomes '03'.
      Dim aTaxData As String = "", strFields As String = "", aTaxCommentS As String = "", aTaxDataP As String = ""

58:   If CBool(mSAFConnect.GetUserOption(0, "Export", "KMDInfAByBuyer", 0, False)) Then
59:     IDGRCompanyFld = "IDGRCompany"
60:   Else
61:     IDGRCompanyFld = "IDPartner"
62:   End If

63:   aTaxCommentS = "   , case when isnull(DT.TaxRateS,N'')=N'' and isnull(R03.C,0)>0" & vbCrLf & _
        "           then isnull((nullif(isnull(DT.TaxCommentS,T.TaxCommentS),N'')+N','),N'')+N'03'" & vbCrLf & _
        "           else coalesce(DT.TaxCommentS,T.TaxCommentS,N'') end"

64:   strFields = "   , coalesce(round(sum(R2.A),2),(select sum(X." & AmountDocFld & ") from GDTax X with (nolock) where D.ID=X.IDGDocument),0)" & vbCrLf & _
                        "           + case when isnull(R01.C,0)>0" & vbCrLf & _
                        "               then isnull(R01.TA,0)" & vbCrLf & _
                        "               else 0 end"

65:   aTaxData = "select A.IDSDInvoice, A.IDGRCompany, A.SourceDocNo, A.DocDate, sum(A." & AmountDocFld & ")/isnull(count(A.ID),1) as A" & vbCrLf & _
                   "           from SDInvoiceRow A with (nolock) left join GRTax B with (nolock) on B.ID=A.IDGRTax" & vbCrLf & _
                   "           group by A.IDSDInvoice, A.IDGRCompany, A.SourceDocNo, A.DocDate"

66:   aTaxDataP = "select R.IDSDInvoice, count(*) as C, sum(case when R.TaxAmount=0 then round(R.Amount*T.TaxPercent/100,2) else R.TaxAmount end) as TA" & vbCrLf & _
                  "           from SDInvoiceRow R with (nolock) inner join GRTax T with (nolock) on T.ID=R.IDGRTax" & vbCrLf & _
                  "           where T.TaxCommentS=N'01'" & vbCrLf & _
                  "           group by R.IDSDInvoice"

67:   mSAFConnect.ExecuteSQL("insert into VPIKMDInf (IDVPInvoicesMadeOut, IDGDocument, Type" & vbCrLf & _
                  "   , IDGRCompany, RegNo, SourceDocNo, DocDate, TaxRate, TaxComment, TotalAmount, AmountA, AmountB)" & vbCrLf & _
                  "select P.IDVPInvoicesMadeOut, D.ID, N'A'" & vbCrLf & _
                  "   , isnull(R2.IDGRCompany,D." & IDGRCompanyFld & "), isnull(C.RegNo,N''), isnull(R2.SourceDocNo,D.SourceDocNo), isnull(R2.DocDate,D.DocDate)" & vbCrLf & _
                  "   , coalesce(DT.TaxRateS,T.TaxRateS,N'')" & vbCrLf & _
                  aTaxCommentS & vbCrLf & strFields & vbCrLf & _
                  "   , case when coalesce(DT.TaxCommentS,T.TaxCommentS,N'')=N'02' then 0 else sum(R." & AmountDocFld & ") end, 0" & vbCrLf & _
                  "from VPIMadeOutDoc P with (nolock)" & vbCrLf & _
                  "   inner join SDInvoice D with (nolock) on D.ID=P.IDGDocument" & vbCrLf & _
                  "   inner join SDInvoiceRow R with (nolock) on D.ID=R.IDSDInvoice" & vbCrLf & _
                  "   left join (select IDSDInvoice, count(*) as C from SDInvoiceRow with (nolock) where Tax" & AmountDocFld & "<>0 group by IDSDInvoice) RT on D.ID=RT.IDSDInvoice" & vbCrLf & _
                  "   left join (select R.IDSDInvoice, count(*) as C from SDInvoiceRow R with (nolock) left join GRTax T with (nolock) on T.ID=R.IDGRTax where isnull(T.TaxRateS,N'')=N'' group by R.IDSDInvoice) R03 on D.ID=R03.IDSDInvoice" & vbCrLf & _
                  "   left join (" & aTaxDataP & ") R01 on D.ID=R01.IDSDInvoice" & vbCrLf & _
                  "   left join (" & aTaxData & ") R2 on D.KMDInf=1 and D.ID=R2.IDSDInvoice and R.IDGRCompany=R2.IDGRCompany and R.SourceDocNo=R2.SourceDocNo and R.DocDate=R2.DocDate" & vbCrLf & _
                  "   left join GRTax T with (nolock) on T.ID=R.IDGRTax left join GRTax DT with (nolock) on DT.ID=D.IDGRTax" & vbCrLf & _
                  "   left join GRCompany C with (nolock) on C.ID=isnull(R2.IDGRCompany,D." & IDGRCompanyFld & ")" & vbCrLf & _
                  "where P.IDVPInvoicesMadeOut=" & i & " and C.DisableKMDInf=0" & vbCrLf & _
                  "   and (coalesce(DT.TaxRateS,T.TaxRateS,N'')<>N'' and not(coalesce(DT.TaxPercent,T.TaxPercent,0)=0 and coalesce(DT.TaxCommentS,T.TaxCommentS,N'')=N'01'))" & vbCrLf & _
                  "group by P.IDVPInvoicesMadeOut, D.ID, D.TotalAmount, isnull(RT.C,0), isnull(R01.C,0), isnull(R01.TA,0), isnull(R2.IDGRCompany,D." & IDGRCompanyFld & ")" & _
                  ", isnull(C.RegNo,N''), isnull(R2.SourceDocNo,D.SourceDocNo), isnull(R2.DocDate,D.DocDate), coalesce(DT.TaxRateS,T.TaxRateS,N'')" & vbCrLf & _
                  aTaxCommentS & vbCrLf & "   , coalesce(DT.TaxCommentS,T.TaxCommentS,N'')", 5)

68:   If Not aCallBack Is Nothing Then
69:     aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
70:   End If
      ' Fragments of the type B insert. When the document comment is '12', or any row has '12',
      ' TotalAmount is the document total plus 0.2 of it rounded, so 100.00 gives 120.00. AmountB
      ' is then the document tax, or 0.2 of the summed rows when KMDInf is 1 or that tax is 0.
      ' Otherwise TotalAmount is R2.A2 if any row has non-zero tax, else R2.A1, else the document
      ' total. AmountB then adds the '11' or '11,12' amounts from select3 (KMDInf 0, header
      ' company) or select4 (KMDInf 1, row company).
      Dim select3 As String = "", select4 As String = "", strTaxFields As String = ""

71:   If CBool(mSAFConnect.GetUserOption(0, "Export", "KMDInfBByVendor", 0, False)) Then
72:     IDGRCompanyFld = "IDGRCompany"
73:   Else
74:     IDGRCompanyFld = "IDPartner"
75:   End If

76:   strFields = "   , case when DT.TaxCommentP=N'12' or isnull(T12.C,0)>0" & vbCrLf & _
                "       then D.Total" & AmountDocFld & "+round(D.Total" & AmountDocFld & "*0.2,2)" & vbCrLf & _
                "       else coalesce(case when isnull(RT.C,0)>0 then R2.A2 else R2.A1 end,D.Total" & AmountDocFld & ",0) end"

77:   strTaxFields = "   , case when DT.TaxCommentP=N'12' or isnull(T12.C,0)>0" & vbCrLf & _
                      "       then case when D.KMDInf=0 and D.Tax" & AmountDocFld & "<>0" & vbCrLf & _
                      "           then D.Tax" & AmountDocFld & vbCrLf & _
                      "           else round(sum(R." & AmountDocFld & ")*0.2,2) end" & vbCrLf & _
                      "       else case D.Tax" & AmountDocFld & " when 0" & vbCrLf & _
                      "           then case when isnull(RT.C,0)>0 then sum(R.Tax" & AmountDocFld & ") else round(sum(R." & AmountDocFld & "*coalesce(DT.TaxPercent,T.TaxPercent,0)/100),2) end" & vbCrLf & _
                      "           else D.Tax" & AmountDocFld & " end+coalesce(R3.A,R4.A,0) end"

78:   aTaxData = "select A.IDPDInvoice, A.IDGRCompany, A.SourceDocNo, A.DocDate" & vbCrLf & _
                     "               , round(sum(A." & AmountDocFld & "+(A." & AmountDocFld & "*B.TaxPercent/100)),2) as A1, sum(A." & AmountDocFld & "+A.Tax" & AmountDocFld & ") as A2" & vbCrLf & _
                     "           from PDInvoiceRow A with (nolock) inner join GRTax B with (nolock) on B.ID=A.IDGRTax" & vbCrLf & _
                     "           group by A.IDPDInvoice, A.IDGRCompany, A.SourceDocNo, A.DocDate"

79:   select3 = "select D.ID, D." & IDGRCompanyFld & " as IDGRCompany, D.SourceDocNo, D.DocDate, T.TaxCommentP, sum(R." & AmountDocFld & ") as A" & vbCrLf & _
        "       from PDInvoice D with (nolock)" & vbCrLf & _
        "           inner join PDInvoiceRow R with (nolock) on D.ID=R.IDPDInvoice" & vbCrLf & _
        "           inner join GRTax T with (nolock) on R.IDGRArticle=T.IDTaxClass" & vbCrLf & _
        "       where D.KMDInf=0 and (T.TaxCommentP=N'11' or T.TaxCommentP=N'11,12')" & vbCrLf & _
        "           and exists(select * from PDInvoiceRow X where D.ID=X.IDPDInvoice and T.ID=X.IDGRTax)" & vbCrLf & _
        "       group by D.ID, D." & IDGRCompanyFld & ", D.SourceDocNo, D.DocDate, T.TaxCommentP"

80:   select4 = "select D.ID, R.IDGRCompany, R.SourceDocNo, R.DocDate, T.TaxCommentP, sum(R." & AmountDocFld & ") as A" & vbCrLf & _
              "       from PDInvoice D with (nolock)" & vbCrLf & _
              "           inner join PDInvoiceRow R with (nolock) on D.ID=R.IDPDInvoice" & vbCrLf & _
              "           inner join GRTax T with (nolock) on R.IDGRArticle=T.IDTaxClass" & vbCrLf & _
              "       where D.KMDInf=1 and (T.TaxCommentP=N'11' or T.TaxCommentP=N'11,12')" & vbCrLf & _
              "           and exists(select * from PDInvoiceRow X where D.ID=X.IDPDInvoice and T.ID=X.IDGRTax)" & vbCrLf & _
              "       group by D.ID, R.IDGRCompany, R.SourceDocNo, R.DocDate, T.TaxCommentP"

81:   mSAFConnect.ExecuteSQL("insert into VPIKMDInf (IDVPInvoicesMadeOut, IDGDocument, Type, IDGRCompany, RegNo, SourceDocNo, DocDate, TaxRate, TaxComment, TotalAmount, AmountA, AmountB)" & vbCrLf & _
                  "select P.IDVPInvoicesMadeOut, D.ID, N'B'" & vbCrLf & _
                  "   , isnull(R2.IDGRCompany,D." & IDGRCompanyFld & "), isnull(C.RegNo,N''), isnull(R2.SourceDocNo,D.SourceDocNo), isnull(R2.DocDate,D.DocDate)" & vbCrLf & _
                  "   , N'', case D.KMDInf when 1 then isnull(T.TaxCommentP,N'') else coalesce(DT.TaxCommentP,T.TaxCommentP,N'') end" & vbCrLf & _
                  strFields & vbCrLf & _
                  "   , 0" & vbCrLf & _
                  strTaxFields & vbCrLf & _
                  "from VPIMadeOutDoc P with (nolock)" & vbCrLf & _
                  "   inner join PDInvoice D with (nolock) on D.ID=P.IDGDocument" & vbCrLf & _
                  "   inner join PDInvoiceRow R with (nolock) on D.ID=R.IDPDInvoice" & vbCrLf & _
                  "   left join GRTax T with (nolock) on T.ID=R.IDGRTax left join GRTax DT with (nolock) on DT.ID=D.IDGRTax" & vbCrLf & _
                  "   left join (select IDPDInvoice, count(*) as C from PDInvoiceRow with (nolock) where Tax" & AmountDocFld & "<>0 group by IDPDInvoice) RT on D.ID=RT.IDPDInvoice" & vbCrLf & _
                  "   left join (select X.IDPDInvoice, count(*) as C from PDInvoiceRow X with (nolock) inner join GRTax Y with (nolock) on Y.ID=X.IDGRTax where Y.TaxCommentP=N'12' group by X.IDPDInvoice) T12 on D.ID=T12.IDPDInvoice" & vbCrLf & _
                  "   left join (" & aTaxData & ") R2 on D.KMDInf=1 and D.ID=R2.IDPDInvoice and R.IDGRCompany=R2.IDGRCompany and R.SourceDocNo=R2.SourceDocNo and R.DocDate=R2.DocDate" & vbCrLf & _
                  "   left join (" & select3 & ") R3 on D.ID=R3.ID and D." & IDGRCompanyFld & "=R3.IDGRCompany and D.SourceDocNo=R3.SourceDocNo and D.DocDate=R3.DocDate and R3.TaxCommentP=isnull(DT.TaxCommentP,T.TaxCommentP)" & vbCrLf & _
                  "   left join (" & select4 & ") R4 on D.ID=R4.ID and R.IDGRCompany=R4.IDGRCompany and R.SourceDocNo=R4.SourceDocNo and R.DocDate=R4.DocDate and R4.TaxCommentP=T.TaxCommentP" & vbCrLf & _
                  "   left join GRCompany C with (nolock) on C.ID=isnull(R2.IDGRCompany,D." & IDGRCompanyFld & ")" & vbCrLf & _
                  "where P.IDVPInvoicesMadeOut=" & i & " and C.DisableKMDInf=0" & vbCrLf & _
                  "   and ((select sum(X.TaxAmount) from GDTax X with (nolock) where D.ID=X.IDGDocument)<>0 or coalesce(DT.TaxCommentP,T.TaxCommentP,N'')=N'12')" & vbCrLf & _
                  "group by P.IDVPInvoicesMadeOut, D.ID, D.Total" & AmountDocFld & ", D.Tax" & AmountDocFld & ", D.KMDInf, DT.TaxCommentP, isnull(RT.C,0), isnull(T12.C,0)" & vbCrLf & _
                  "   , case when isnull(RT.C,0)>0 then R2.A2 else R2.A1 end, isnull(R2.IDGRCompany,D." & IDGRCompanyFld & "), isnull(C.RegNo,N''), isnull(R2.SourceDocNo,D.SourceDocNo), isnull(R2.DocDate,D.DocDate), case D.KMDInf when 1 then isnull(T.TaxCommentP,N'') else coalesce(DT.TaxCommentP,T.TaxCommentP,N'') end" & vbCrLf & _
                  "   , coalesce(R3.A,R4.A,0)", 5)

82:   If Not aCallBack Is Nothing Then
83:     aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
84:   End If

      'Махаме записите, които не трябва да се обхващат и не отговарят зададения лимит
85:   mSAFConnect.ExecuteSQL("delete P" & vbCrLf & _
                                "from VPIKMDInf P" & vbCrLf & _
                                "where P.IDVPInvoicesMadeOut=" & i & vbCrLf & _
                                "   and ((P.[Type]=N'B' and AmountB=0)" & vbCrLf & _
                                "   or (P.[Type]=N'A' and TotalAmount=0 and AmountB=0)" & vbCrLf & _
                                "   or not exists(select case when X.TotalAmount<0 then 1 else 0 end, sum(case X.Type when N'B' then X.TotalAmount-X.AmountB else X.TotalAmount end)" & vbCrLf & _
                                "               from (select [Type], RegNo, SourceDocNo, TotalAmount, sum(AmountB) as AmountB" & vbCrLf & _
                                "                       from VPIKMDInf" & vbCrLf & _
                                "                       where IDVPInvoicesMadeOut=" & i & vbCrLf & _
                                "                       group by [Type], RegNo, SourceDocNo, TotalAmount) X" & vbCrLf & _
                                "               where P.Type=X.Type and P.RegNo=X.RegNo" & vbCrLf & _
                                "               group by case when X.TotalAmount<0 then 1 else 0 end" & vbCrLf & _
                                "               having abs(sum(case X.Type when N'B' then X.TotalAmount-X.AmountB else X.TotalAmount end))>=" & aKMDInfLimit & "))", 5)

86:   If Not aCallBack Is Nothing Then
87:     aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
88:   End If

      'Агрегираме записи за всяко ПО от документ, върху който се начисл. повече от един документ
89:   tmpTableName = "tmpKMDINF_" & mSAFConnect.UserID

      'изтриваме ВРЕМЕННа таб. в случай, че е оставала. Временната таб. ще се трие с всеки нов вход(ако се вика процедурата повторно)
      On Error Resume Next
90:   mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpTableName & "', N'U') IS NOT NULL drop table " & tmpTableName, 4)
      ' Restores the jump to Handle_Err after the leftover drop above was allowed to fail quietly.
      ' The next steps copy into the per-user table (user 7 gives tmpKMDINF_7) each B row that
      ' shares RegNo, SourceDocNo, DocDate and sign with another B row. They delete those rows,
      ' then insert one merged row per RegNo, SourceDocNo and DocDate. AmountB is summed;
      ' TotalAmount is summed unless all parts came from one document, in which case the smallest
      ' per-comment total is kept. One invoice with '11' and '12' parts of 120 each therefore
      ' gives 120.
      On Error GoTo Handle_Err

91:   mSAFConnect.ExecuteSQL("select P.ID, P.IDGRCompany, P.RegNo, P.SourceDocNo, P.DocDate, P.TotalAmount, P.AmountB, P.TaxComment, P.IDGDocument" & vbCrLf & _
                              "into " & tmpTableName & vbCrLf & _
                              "from VPIKMDInf P with (nolock)" & vbCrLf & _
                              "where P.IDVPInvoicesMadeOut=" & i & " and P.Type=N'B'" & vbCrLf & _
                              "   and (select count(*)" & vbCrLf & _
                              "       from VPIKMDInf X with (nolock)" & vbCrLf & _
                              "       where X.IDVPInvoicesMadeOut=" & i & " and X.Type=N'B'" & vbCrLf & _
                              "           and P.RegNo=X.RegNo and P.SourceDocNo=X.SourceDocNo and P.DocDate=X.DocDate" & vbCrLf & _
                              "           and ((P.TotalAmount>0 and X.TotalAmount>0) or (P.TotalAmount<0 and X.TotalAmount<0)))>1", 1)

      'Махаме всички записи върху, на които се начисл. повече от един документ
92:   mSAFConnect.ExecuteSQL("delete P" & vbCrLf & _
                               "from VPIKMDInf P inner join " & tmpTableName & " T on P.ID=T.ID" & vbCrLf & _
                               "where P.IDVPInvoicesMadeOut=" & i, 1)

      'Вкарваме агрегиранита информация от гореизвадените записи
93:   mSAFConnect.ExecuteSQL("insert into VPIKMDInf (IDVPInvoicesMadeOut, Type, IDGRCompany, RegNo, SourceDocNo, DocDate, TaxRate, TotalAmount, AmountA, AmountB, TaxComment)" & vbCrLf & _
                              "select " & i & ", N'B', min(T.IDGRCompany), T.RegNo, T.SourceDocNo, T.DocDate, N''" & vbCrLf & _
                              "   , case when T.C=1 then min(T.TotalAmount) else sum(T.TotalAmount) end, 0, sum(T.AmountB), max(T.TaxComment)" & vbCrLf & _
                              "from (select min(A.IDGRCompany) as IDGRCompany, A.RegNo, A.SourceDocNo, A.DocDate, A.TaxComment, sum(A.TotalAmount) as TotalAmount, sum(A.AmountB) as AmountB" & vbCrLf & _
                              "           , (select count(distinct IDGDocument) from " & tmpTableName & " X where A.RegNo=X.RegNo and A.SourceDocNo=X.SourceDocNo and A.DocDate=X.DocDate) as C" & vbCrLf & _
                              "       from " & tmpTableName & " A" & vbCrLf & _
                              "       group by A.RegNo, A.SourceDocNo, A.DocDate, A.TaxComment) T" & vbCrLf & _
                              "group by T.RegNo, T.SourceDocNo, T.DocDate, T.C", 5)

94:   If Not aCallBack Is Nothing Then
95:     aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
96:   End If

97:   CalculateKMDInf = True
98:   Result = True
    End If

' Reached on any error, on a failed validation, and by falling through after success. The per-user
' temp table is dropped whenever its name was set. With a callback, a validation message takes
' precedence. Otherwise an unfinished run shows the translated report error with the failing
' statement's label and the error text, so a failure in the B insert shows (81). Success shows no
' message. StopWait is sent last, so a wait started with a callback is closed here.
Handle_Err:
99: aErrorCode = Erl()
100: aErrorDescription = Err.Description
101: If Not tmpTableName = "" Then
102:   mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpTableName & "', N'U') IS NOT NULL drop table " & tmpTableName, 4)
103: End If
104: If Not aCallBack Is Nothing Then
105:   aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyUpdateWait, "", Nothing)
106:   If Not aMsg = "" Then
107:     aCallBack.MsgBox(1001, aMsg, SAFMsgBoxStyle.SAFMsgError, "", "", 0)
108:   ElseIf Not Result Then
109:     aCallBack.MsgBox(1001, mSafServer.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguage_BG, SAFLanguageEnum.SAFLanguage_EN) & " (" & aErrorCode & ")" & vbCrLf & aErrorDescription, SAFMsgBoxStyle.SAFMsgError, "", "", 0)
110:   End If
111:   aCallBack.Notify(1001, enuSAFNotifies.SAFNotifyStopWait, "", Nothing)
112: End If
  End Function

  ''' <summary>
  ''' Single entry point for named commands. Names are compared case-insensitively under Option
  ''' Compare Text, so "calculatekmdinf" also reaches CalculateKMDInf, which is private and
  ''' reachable only through this method.
  ''' </summary>
  Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
    ' A missing params set is created on the server, and ID is filled from pID only when pID is
    ' not 0. Because params is ByRef, a caller whose variable was Nothing gets the created set
    ' back and can read results such as ReturnID from it.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
    End If
    Select Case name
      Case "AfterUpdate"
        Return AfterUpdate(params)
      Case "MakeReport"
        Return MakeReport(params)
      Case "SwitchBaseRefFields"
        Return SwitchBaseRefFields(params)
      Case "CalculateKMDInf"
        Return CalculateKMDInf(params)
    End Select

    ' Any other name is delegated to mData with the same params. pID 0 is passed because any ID is
    ' already inside params.
    Return mData.Execute(name, params, 0)
  End Function

  ''' <summary>
  ''' Declares the schema of mData and is called once, from the first SAFConnect assignment. It
  ''' clears the field list, then adds the ID key, a system flag byte, and class-member settings
  ''' such as date ranges, amount bounds and ordering strings. It then adds integer link columns,
  ''' their lookup fields and three one-to-many child links, and finally sets the base query.
  ''' </summary>
  Private Sub InitFields()
    Dim mField As ISAFField, mFields As ISAFFields
    mFields = mData.Fields
    ' Clearing first means a repeated call rebuilds the list instead of appending duplicates.
    mFields.Clear()

    ' ID is the only field flagged as key and the only one with a clustered index, matching the
    ' Clustered and Primary entries returned for SAFDynamicClustered in Attributes.
    mField = mFields.newField : With mField
      .Name = "ID"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldKey) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .IndexType = IndexTypeEnum.ClusteredIndex
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "SYS_FLAGS"
      .FType = SAFDataType.SAFByte
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
    End With
    mFields.Add(mField)

    ' The ordering fields here and below share one shape: a 127-character string flagged both as
    ' object and as class member.
    mField = mFields.newField : With mField
      .Name = "WORKERORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "WORKERIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "SHOWPERIODPENALTY"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' CalculateKMDInf refuses to run unless this flag is true on the saved header.
    mField = mFields.newField : With mField
      .Name = "SHOWPAIDINVOICES"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "REPORTTYPE"
      .FType = SAFDataType.SAFString
      .Size = 1
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "RECEIVERORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "RECEIVERIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "PROMPTORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' PROMPTBEGDATE and PROMPTENDDATE form one range that IsValid checks for order, while
    ' CalculateKMDInf requires both to be unset.
    mField = mFields.newField : With mField
      .Name = "PROMPTENDDATE"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "PROMPTBEGDATE"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "PROJORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "PENALTYBEGIN"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "PENALTYAMOUNTMIN"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "PENALTYAMOUNTMAX"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "PDATEGROUP"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "LIMITPENALTIES"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GRPROJECTIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GROUPS"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GROUPDAYS"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GRDOCTYPEIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GRDEPARTMENTIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GRCOMPANYIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GBREGISTER5IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GBREGISTER4IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GBREGISTER3IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GBREGISTER2IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GBREGISTER1IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GAREGISTER5IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GAREGISTER4IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GAREGISTER3IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GAREGISTER2IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GAREGISTER1IDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "EREMPLOYEEIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' CalculateKMDInf refuses to run while ENDDATE is later than the 1900 cut-off.
    mField = mFields.newField : With mField
      .Name = "ENDDATE"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "EMPORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DUEAMOUNTORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DUEAMOUNTMIN"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DUEAMOUNTMAX"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DUEAMOUNT"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      ' DUEAMOUNT, DOCAMOUNT, CDUEAMOUNT and CDOCAMOUNT are the only fields given a default, each
      ' the same "D".
      .DefaultValue = "D"
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DOCORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' DOCBEGDATE and DOCENDDATE feed the first IsValid check and must both be unset for
    ' CalculateKMDInf to run.
    mField = mFields.newField : With mField
      .Name = "DOCENDDATE"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DOCBEGDATE"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DOCAMOUNTORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DOCAMOUNTMIN"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DOCAMOUNTMAX"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DOCAMOUNT"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .DefaultValue = "D"
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DEPORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DEALDATEORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DEALDATEGROUP"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' DEALDATEBEGIN and DEALDATEEND form the one range CalculateKMDInf requires to be filled, and
    ' IsValid checks their order.
    mField = mFields.newField : With mField
      .Name = "DEALDATEEND"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DEALDATEBEGIN"
      .FType = SAFDataType.SAFDateTime
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DDATEGROUP"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' DAYSTO and DAYSFROM are byte fields. IsValid reads them with CInt and treats a DAYSTO of 0
    ' as no upper bound.
    mField = mFields.newField : With mField
      .Name = "DAYSTO"
      .FType = SAFDataType.SAFByte
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "DAYSFROM"
      .FType = SAFDataType.SAFByte
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "COUNTPREPAYMENTS"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "COUNTHALFPAYMENTS"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "COUNTFINEEXACTION"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "COUNTDOCDATE"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "COMPUTEPENALTIES"
      .FType = SAFDataType.SAFBoolean
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "COMPORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDUEAMOUNTORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDUEAMOUNTMIN"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDUEAMOUNTMAX"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDUEAMOUNT"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .DefaultValue = "D"
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDOCAMOUNTORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDOCAMOUNTMIN"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDOCAMOUNTMAX"
      .FType = SAFDataType.SAFCurrency
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CDOCAMOUNT"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .DefaultValue = "D"
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "BREG5ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "BREG4ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "BREG3ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "BREG2ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "BREG1ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "BRACCOUNTIDS"
      .FType = SAFDataType.SAFClassMember
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "AREG5ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "AREG4ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "AREG3ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "AREG2ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "AREG1ORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "ACCORDER"
      .FType = SAFDataType.SAFString
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFieldObject) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' The ID*CAT integers are stored link columns. Each is paired below with a SAFClass lookup
    ' field whose LinkProperty names it.
    mField = mFields.newField : With mField
      .Name = "IDBRACCOUNTCAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDGRCOMPANYCAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDRECEIVERCAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDGRPROJECTCAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDEREMPLOYEECAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDWORKERCAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDGRDEPARTMENTCAT"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDSAFUSER"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
    End With
    mFields.Add(mField)

    ' IDSAFShortCut and IDSAFForms are the only fields besides ID that request an index, a
    ' non-clustered one.
    mField = mFields.newField : With mField
      .Name = "IDSAFShortCut"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
      .IndexType = IndexTypeEnum.NonClusteredIndex
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "IDSAFForms"
      .FType = SAFDataType.SAFInteger
      .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFieldLinkData) = True
      .IndexType = IndexTypeEnum.NonClusteredIndex
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "CurrencyMode"
      .FType = SAFDataType.SAFString
      .Size = 10
      .Attributes(ISAFFieldAttributeEnum.SAFFieldClassMember) = True
    End With
    mFields.Add(mField)

    ' Lookup pattern: LinkQuery ID=<?> on the linked type, with LinkProperty pairing that type's
    ' ID with the local IDBRACCOUNTCAT column.
    mField = mFields.newField : With mField
      .Name = "BRACCOUNTCAT"
      .FType = SAFDataType.SAFClass
      .LinkObject = "BRACCOUNTCAT"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDBRACCOUNTCAT"
      End With
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GRCOMPANYCAT"
      .FType = SAFDataType.SAFClass
      .LinkObject = "GRCOMPANYCAT"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGRCOMPANYCAT"
      End With
    End With
    mFields.Add(mField)

    ' RECEIVERCAT links to the same GRCOMPANYCAT type as the field above, but through its own
    ' IDRECEIVERCAT column, so the two can hold different categories.
    mField = mFields.newField : With mField
      .Name = "RECEIVERCAT"
      .FType = SAFDataType.SAFClass
      .LinkObject = "GRCOMPANYCAT"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDRECEIVERCAT"
      End With
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GRPROJECTCAT"
      .FType = SAFDataType.SAFClass
      .LinkObject = "GRPROJECTCAT"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGRPROJECTCAT"
      End With
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "EREMPLOYEECAT"
      .FType = SAFDataType.SAFClass
      .LinkObject = "EREMPLOYEECAT"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDEREMPLOYEECAT"
      End With
    End With
    mFields.Add(mField)

    ' WORKERCAT likewise reuses the EREMPLOYEECAT type through its own IDWORKERCAT column.
    mField = mFields.newField : With mField
      .Name = "WORKERCAT"
      .FType = SAFDataType.SAFClass
      .LinkObject = "EREMPLOYEECAT"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDWORKERCAT"
      End With
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "GRDEPARTMENTCAT"
      .FType = SAFDataType.SAFClass
      .LinkObject = "GRDEPARTMENTCAT"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGRDEPARTMENTCAT"
      End With
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "SAFUSER"
      .FType = SAFDataType.SAFClass
      .LinkObject = "SAFUSER"
      .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOneLookup
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDSAFUSER"
      End With
    End With
    mFields.Add(mField)

    ' One-to-many child link: the child's IDVPINVOICESMADEOUT column equals this record's ID.
    ' VPIMADEOUTDOC lists the documents CalculateKMDInf joins, and VPIKMDINF below holds the rows
    ' it writes.
    mField = mFields.newField : With mField
      .Name = "VPIMADEOUTDOC"
      .FType = SAFDataType.SAFClass
      .LinkObject = "VPIMADEOUTDOC"
      .LinkAttributes = LinkAttributeEnum.SAFLinkOneToManyUpdateSuppressDDC
      .LinkQuery = "IDVPINVOICESMADEOUT=<?>"
      With .LinkProperty
        .Name = "IDVPINVOICESMADEOUT"
        .Value = "ID"
      End With
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "VPIMADEOUTVOUCHER"
      .FType = SAFDataType.SAFClass
      .LinkObject = "VPIMADEOUTVOUCHER"
      .LinkAttributes = LinkAttributeEnum.SAFLinkOneToManyUpdateSuppressDDC
      .LinkQuery = "IDVPINVOICESMADEOUT=<?>"
      With .LinkProperty
        .Name = "IDVPINVOICESMADEOUT"
        .Value = "ID"
      End With
    End With
    mFields.Add(mField)

    mField = mFields.newField : With mField
      .Name = "VPIKMDINF"
      .FType = SAFDataType.SAFClass
      .LinkObject = "VPIKMDINF"
      .LinkAttributes = LinkAttributeEnum.SAFLinkOneToManyUpdateSuppressDDC
      .LinkQuery = "IDVPINVOICESMADEOUT=<?>"
      With .LinkProperty
        .Name = "IDVPINVOICESMADEOUT"
        .Value = "ID"
      End With
    End With
    mFields.Add(mField)
    mData.Query = "SELECT * FROM VPINVOICESMADEOUT"
  End Sub

  ''' <summary>
  ''' Type name reported to the framework and reused by MakeReport to load a header of this same
  ''' type.
  ''' </summary>
  Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
    Get
      Return "VPInvoicesMadeOut"
    End Get
  End Property

  ''' <summary>
  ''' Init and the navigation, count, query, order, filter and bookmark members that follow pass
  ''' straight to mData. Update, Field, Attributes and SAFConnect are the ones that do more.
  ''' </summary>
  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    Return mData.Init()
  End Function

  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    ISAFObject_AddNew = mData.AddNew()
  End Function

  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    ' CheckIDFields runs on mData before saving, so the update writes the record as that helper
    ' leaves it.
    CheckIDFields(mData)
    ISAFObject_Update = mData.Update()
  End Function

  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate()
  End Function

  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete()
  End Function

  Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal Start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, Start)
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

  Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property

  Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal Start As Object = Nothing, Optional ByVal Fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, Start, Fields, includeBookmarks)
  End Function

  Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
    Get
      ISAFObject_Fields = mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Reads go straight to mData. Writes take three routes: non-string object references, dotted
  ''' names and plain names.
  ''' </summary>
  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      ' IsReference is also true for strings, so the extra test sends strings down the value path,
      ' and only other references are assigned by reference.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
        Exit Property
      End If
      Dim lastDotPos As Integer
      ' A dotted name such as VPIKMDINF.RegNo sets SAFLetFieldName on mData, fetches the left part
      ' (VPIKMDINF) as a child object and assigns the right part (RegNo) on it.
      If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
        mData.let_Attributes(ISAFObjectAttributeEnum.SAFLetFieldName, True)
        ' InStr finds the first dot, so with two dots the remainder (B.C from A.B.C) is handed to
        ' the child's Field, which can split it again.
        lastDotPos = InStr(1, pIndex, ".", CompareMethod.Binary)
        Dim o As ISAFObject
        o = mData.Field(Left(pIndex, lastDotPos - 1))
        o.Field(Mid(pIndex, lastDotPos + 1)) = value
      Else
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

  Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal value As Object)
      mData.Bookmark = value
    End Set
  End Property

  ''' <summary>
  ''' Answers six attributes locally and passes every other index to mData.
  ''' </summary>
  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        ' Returns a fresh params set naming ID as both the clustered and the primary key.
        Case ISAFObjectAttributeEnum.SAFDynamicClustered
          Dim p As ISAFParams
          p = mSAFConnect.Parent.newISAFParams
          ParamsValue(p, "Clustered") = "ID"
          ParamsValue(p, "Primary") = "ID"
          Return p
        Case ISAFObjectAttributeEnum.SAFObjectChildrenList
          ' mArr(3, 2) has bounds 0 to 3 and 0 to 2, giving four child types by three columns:
          ' type name, foreign-key column and a False flag.
          Dim mArr(3, 2) As Object
          mArr(0, 0) = "VPIMadeOutDoc"
          mArr(0, 1) = "IDVPINVOICESMADEOUT"
          mArr(0, 2) = False
          mArr(1, 0) = "VPIMadeOutVoucher"
          mArr(1, 1) = "IDVPINVOICESMADEOUT"
          mArr(1, 2) = False
          mArr(2, 0) = "VPIMadeOutPenalty"
          mArr(2, 1) = "IDVPINVOICESMADEOUT"
          mArr(2, 2) = False
          mArr(3, 0) = "VPIKMDInf"
          mArr(3, 1) = "IDVPINVOICESMADEOUT"
          mArr(3, 2) = False
          Return mArr
        ' Exposes the message IsValid stored on its last failure.
        Case ISAFObjectAttributeEnum.SAFObjectErrorDescription
          Return mErrorDescription
        ' Deleted and Modified are always reported as False, whatever mData holds.
        Case ISAFObjectAttributeEnum.SAFObjectDeleted
          Return False
        Case ISAFObjectAttributeEnum.SAFObjectModified
          Return False
        Case ISAFObjectAttributeEnum.SAFObjectOnExecFunctionHook
          Return 13
        Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal value As Object)
      ' Same split as the Field setter: non-string references are assigned by reference, and
      ' everything else goes through let_Attributes.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Attributes(index) = value
        Exit Property
      End If

      mData.let_Attributes(index, value)
    End Set
  End Property

  Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get

      Return mData.Tag

    End Get
    Set(value As Object)

      mData.Tag = value

    End Set
  End Property

  ''' <summary>
  ''' Must be set before any other member is used. The first assignment creates mData from the
  ''' connection, makes this object its Parent, hands it the same connection and builds the schema.
  ''' Later assignments only replace mSAFConnect here, and mData keeps the connection it received
  ''' first.
  ''' </summary>
  Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal value As ISAFConnect)
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Held only for the framework; no method in this class reads mParent.
  ''' </summary>
  Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal value As ISAFObject)
      mParent = value
    End Set
  End Property
End Class
