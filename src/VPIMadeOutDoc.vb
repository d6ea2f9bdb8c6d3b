' Wraps a framework data object for the VPIMadeOutDoc table and adds one batch operation that
' turns selected rows into penalty invoices, one per partner. Setting SAFConnect creates the inner
' object mData and defines its fields. From then on the ISAFObject members mostly forward to
' mData, while Execute routes "CreateSDInvoice" to the local method. That method gathers options
' and input, may ask the user through a callback dialog, and locks the chosen rows and copies them
' into a per-user work table. It then builds each invoice header through the object API, and its
' rows, penalty details and texts through SQL. mSAFConnect must be set before any other member is
' used, since nearly every path goes through it.
Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices

''' <summary>
''' With ClassInterfaceType.None and ComDefaultInterface, COM clients reach this class only through
''' ISAFObject, created by the ProgId shown.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("VPIMadeOutDoc_NET.VPIMadeOutDoc")> _
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
Public Class VPIMadeOutDoc
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Server connection, set through the SAFConnect property. Execute, CreateSDInvoice and the
    ''' ClusterInfo attribute dereference it, so it must be assigned first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner framework object that holds the records and does the real work. It is created once, on
    ''' the first SAFConnect assignment, and is Nothing before that, so the forwarding members fail
    ''' until then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent. The Parent of mData is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when mData reports invalid, and returned by the ErrorDescription
    ''' attribute. It keeps its value until the next invalid check, because a passing check does not
    ''' clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Reads these keys from pParams: CallBack, ID (a list of VPIMadeOutDoc row IDs), IDBRAccount,
    ''' DocDate, PromptDate, CountPDate, NoUI, IDGRDocType, IDGRDocSeries and CurrentPenalty. It
    ''' writes back a TargetID entry for each created invoice, plus ReturnID. Every exit passes
    ''' through the CreateError label, including early errors and a cancelled dialog. That label
    ''' unlocks, builds the final message and shows it through the callback.
    ''' </summary>
    Public Function CreateSDInvoice(ByRef pParams As ISAFParams) As Object
        ' Parallel arrays filled from the same BRAccount query, so one index gives both a code and
        ' its ID. They turn the code picked in the dialog back into an ID.
        Dim vBRAccountCodes() As String
        Dim vBRAccountIDs() As Integer

        Dim vBookDate As Date

        Dim vPromptDate As Date

        ' Term payment codes offered in the dialog. Index 0 is always an empty entry meaning no
        ' term.
        Dim vTermPaymentCodes() As String

        Dim vIDBRAccount As Integer

        Dim vFillBRAccount As Boolean

        Dim vPromptDateValue As String

        Dim vDocDateValue As Date

        Dim vBRAccount As String

        Dim vCurrencyChanged As Boolean

        Dim vIDCurrency As Integer

        Dim vCurrency As String

        Dim vIDGRDocSeries As Integer

        Dim vIDGRDocType As Integer

        Dim vExplanationBegin As String

        Dim vExplanation As String

        Dim vRowExplanation As String

        Dim vIDGRArticle As Integer

        Dim vSite As ISAFServer

        Dim vParams1 As ISAFParams

        Dim vParams2 As ISAFParams

        Dim vParamItem As ISAFParams

        Dim vGDocument As ISAFObject

        Dim vCommand As ISAFObject

        Dim vPartners As ISAFObject

        Dim vSDInvoice As ISAFObject

        Dim vSDInvoiceRow As ISAFObject

        Dim vWorkTable As String

        ' True when at least one selected row could not be locked. Those rows are left out of the
        ' work table.
        Dim vLock As Boolean

        Dim vInTransaction As Boolean

        Dim vErrorText As String = ""

        ' vRowCount is reused three times. It is first a loop index over accounts, then the count
        ' of non-zero IDs plus one while locking, and finally the count of created invoices plus
        ' one, which the exit code turns into the message.
        Dim vIDUser, vRowCount, vIDSDInvoice, vIDVPIDoc As Integer

        Dim vCallBack As ISAFCallback

        ' vReturn means the run reached its normal end, or the dialog was cancelled. vCommit means
        ' at most one non-zero ID was given, which makes a lock failure end the run.
        Dim vReturn, vCommit As Boolean

        Dim vNoUI As Boolean

        vIDUser = mSAFConnect.UserID

        vSite = mSAFConnect.Parent

        vNoUI = Not (mSAFConnect.GetAccess(vIDUser, "Document", "SDInvoice", 0, 4, "") = 4)

        ' Without a callback the method runs silently: no progress notices, no dialog and no final
        ' message box.
        If pParams.Exists("CallBack") Then vCallBack = ParamsValue(pParams, "CallBack")

        If Not vCallBack Is Nothing Then
            vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventBeginWork, "", 12)
            vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventNext, "", Nothing)
        End If

        ' Stops with a not-enabled message unless the server has the payments attribute or the
        ' salaries attribute turned on.
        If Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServerAttributePayments)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServerAttributeSalaries)) Then
            vErrorText = vSite.Translate("Mes_NotEnabled", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01)
            GoTo CreateError
        End If

        ' Global option read for user 0. Every invoice row is written against this article, so a
        ' missing value stops the run before any work is done.
        vIDGRArticle = mSAFConnect.GetUserOption(0, "PSDInvoice", "GRArticle", 0, False)
        If vIDGRArticle = 0 Then
            vErrorText = vSite.Translate("PSDInvoice", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & " " & vSite.Translate("GRArticle", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & " " & vSite.Translate("Err_MustHaveaValue", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & "!"
            GoTo CreateError
        End If

        vCurrency = ""
        vCurrencyChanged = mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)
        ' Only the first ID is used here. Its parent VPInvoicesMadeOut header supplies the
        ' currency mode, the document date (EndDate) and PenaltyBegin. Val turns the parameter
        ' into a number before it is put into the SQL text. When no header row is found, these
        ' values stay empty or unset.
        If CStr(ParamsValue(pParams, "ID", "1")) <> "" Then
            vCommand = vSite.InitObject("SELECT TOP 1 P.EndDate, P.CurrencyMode, P.PenaltyBegin FROM VPInvoicesMadeOut P INNER JOIN VPIMadeOutDoc R ON P.ID=R.IDVPInvoicesMadeOut WHERE R.ID=" & Val(ParamsValue(pParams, "ID", "1")), "", "", "", 4)
            If Not vCommand.EOF Then
                ' Only the first character of CurrencyMode is kept. It decides between reference
                ' and base currency below.
                vCurrency = Left(vCommand.Field("CurrencyMode"), 1)
                vDocDateValue = vCommand.Field("EndDate")
                vBookDate = vCommand.Field("PenaltyBegin")
            End If
            vCommand = Nothing
        End If

        ' A zero OLE date, day 0, or an unset date counts as no date and falls back to today.
        If vDocDateValue = #12/30/1899# Or vDocDateValue = Date.MinValue Then vDocDateValue = Today

        ' Per-user option that decides two things later. It chooses whether the header takes the
        ' partner's debt account when no account was picked. It also chooses whether invoice rows
        ' get the article's real account instead of NULL.
        vFillBRAccount = mSAFConnect.GetUserOption(vIDUser, "SDInvoice", "FillBRAccount", 0, False)

        ' Option Compare Text makes this test case-insensitive, so "r" also picks the reference
        ' currency. Any other value, including an empty one, gives the base currency.
        If vCurrency = "R" Then
            vIDCurrency = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
        Else
            vIDCurrency = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
        End If

        ' An empty string means no account code or term code has been chosen; both are tested
        ' later.
        vBRAccount = ""
        vPromptDateValue = ""

        ' A positive numeric IDBRAccount parameter wins; otherwise the user option is used. A
        ' value of 0 means no account was chosen.
        If IsNumeric(ParamsValue(pParams, "IDBRAccount")) AndAlso CInt(ParamsValue(pParams, "IDBRAccount")) > 0 Then vIDBRAccount = ParamsValue(pParams, "IDBRAccount") Else vIDBRAccount = mSAFConnect.GetUserOption(vIDUser, "PSDInvoice", "BRAccount", 0, False)

        ' An explicit DocDate parameter replaces the header's EndDate or today. Values that are
        ' not dates are ignored.
        If IsDate(ParamsValue(pParams, "DocDate")) Then vDocDateValue = ParamsValue(pParams, "DocDate")

        ' PromptDate gives an explicit due date and CountPDate gives a term payment code. When a
        ' code is present it wins over the explicit date once the due date is set for each
        ' invoice.
        If IsDate(ParamsValue(pParams, "PromptDate")) Then vPromptDate = ParamsValue(pParams, "PromptDate")

        If Len(CStr(ParamsValue(pParams, "CountPDate"))) > 0 Then vPromptDateValue = ParamsValue(pParams, "CountPDate")

        ' Both arrays are sized from the record count before the rows are walked. The default code
        ' shown in the dialog is the first code in code order when no account is chosen, else the
        ' code whose ID matches. Example: with rows (7,"A") and (3,"B"), vIDBRAccount 3 gives "B"
        ' and vIDBRAccount 0 gives "A". An unknown ID leaves the default empty.
        vCommand = vSite.InitObject("SELECT ID, Code FROM BRAccount ORDER BY Code", "", "", "", 1)
        vRowCount = 0
        With vCommand
            ReDim vBRAccountCodes(.Count - 1)
            ReDim vBRAccountIDs(.Count - 1)
            While Not .EOF
                vBRAccountCodes(vRowCount) = .Field("Code")
                vBRAccountIDs(vRowCount) = .Field("ID")
                If vIDBRAccount = 0 And vRowCount = 0 Then
                    vBRAccount = .Field("Code")
                ElseIf CInt(.Field("ID")) = vIDBRAccount Then
                    vBRAccount = .Field("Code")
                End If
                vRowCount = vRowCount + 1
                .NextRec()
            End While
        End With
        vCommand = Nothing

        ' Empty codes in the table are skipped, so the blank choice appears only once, at the
        ' start.
        ReDim vTermPaymentCodes(0)
        vTermPaymentCodes(0) = ""
        vCommand = vSite.InitObject("SELECT Code FROM GRTermPayment ORDER BY Code", "", "", "", 1)
        While Not vCommand.EOF
            If CStr(vCommand.Field("Code")) <> "" Then
                ReDim Preserve vTermPaymentCodes(UBound(vTermPaymentCodes) + 1)
                vTermPaymentCodes(UBound(vTermPaymentCodes)) = vCommand.Field("Code")
            End If
            vCommand.NextRec()
        End While
        vCommand = Nothing

        vParams2 = mSAFConnect.Parent.newISAFParams()
        ' The dialog is shown only when there is a callback and the NoUI parameter is not true.
        ' Otherwise the values gathered above are used as they are.
        If Not vCallBack Is Nothing And Not CBool(ParamsValue(pParams, "NoUI")) Then
            ParamsValue(vParams2, "DocDate") = vDocDateValue
            ParamsValue(vParams2, "DocDate", "DateFormat") = True
            ParamsValue(vParams2, "DocDate", "DefaultValue") = vDocDateValue
            ParamsValue(vParams2, "BRAccount") = vBRAccountCodes
            ParamsValue(vParams2, "BRAccount", "DefaultValue") = vBRAccount
            ParamsValue(vParams2, "BRAccount", "SelectOnly") = True
            ' Under the key PromptDate the dialog offers term codes, while the key DocDateValue
            ' carries the explicit due date. Keep this mapping when editing the keys read back
            ' below.
            ParamsValue(vParams2, "PromptDate") = vTermPaymentCodes
            ParamsValue(vParams2, "PromptDate", "DefaultValue") = vPromptDateValue
            ParamsValue(vParams2, "PromptDate", "SelectOnly") = True
            ParamsValue(vParams2, "DocDateValue") = ""
            ParamsValue(vParams2, "DocDateValue", "DateFormat") = True
            ParamsValue(vParams2, "DocDateValue", "DefaultValue") = vPromptDate

            ' On OK the edited values replace the gathered ones; text that is not a date leaves
            ' the previous dates in place. On Cancel, vReturn True and vRowCount 0 send control to
            ' the common exit, where no created-count message is built and the unlock still runs.
            If vCallBack.InputBox(1001, vParams2, SAFMsgBoxStyle.OKCancel, "") Then
                If IsDate(ParamsValue(vParams2, "DocDate")) Then vDocDateValue = ParamsValue(vParams2, "DocDate")
                vBRAccount = ParamsValue(vParams2, "BRAccount")
                vPromptDateValue = ParamsValue(vParams2, "PromptDate")
                If IsDate(ParamsValue(vParams2, "DocDateValue")) Then vPromptDate = ParamsValue(vParams2, "DocDateValue")
            Else
                vParams2 = Nothing
                vRowCount = 0
                vReturn = True
                GoTo CreateError
            End If
        End If
        vParams2 = Nothing

        ' Turns the chosen code back into its ID, with a case-insensitive comparison under Option
        ' Compare Text. If no code matches, for example after an empty choice, vIDBRAccount keeps
        ' its earlier value.
        For vRowCount = 0 To UBound(vBRAccountCodes)
            If vBRAccount = vBRAccountCodes(vRowCount) Then
                vIDBRAccount = vBRAccountIDs(vRowCount)
                Exit For
            End If
        Next

        ' The work table is named per user, so user 15 gets tmpInvoiceFromVPI_15 and runs of
        ' different users do not share rows. The same user's earlier table is dropped first.
        vWorkTable = "tmpInvoiceFromVPI_" & vIDUser
        ' Errors from the drop are ignored. From the next line on, any runtime error jumps to
        ' CreateError.
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vWorkTable & "', N'U') IS NOT NULL DROP TABLE " & vWorkTable, SQLExecuteEnum.SQLQueryAndIgnoreErrors)
        On Error GoTo CreateError
        ' Holds one row per locked source row: its ID, its parent header, the source document it
        ' refers to, the partner, and the unpaid amount in base and current values.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & vWorkTable & " (ID int, IDVPI int, IDSDInvoice int, IDPartner int, Amount decimal(19,5), CurAmount decimal(19,5))", SQLExecuteEnum.SQLQueryAndIgnoreErrors)

        vParams1 = vSite.newISAFParams()

        vRowCount = 1
        ' Before its row is copied, each non-zero ID is passed to the connection's Lock with
        ' SAFType GDocument. A failed lock sets vLock and skips the copy. vRowCount counts every
        ' non-zero ID whether it locked or not, so three IDs leave it at 4.
        For Each vParamItem In ParamsObject(pParams, "ID")
            vIDVPIDoc = ParamsValue(vParamItem, "")
            If vIDVPIDoc <> 0 Then
                ParamsValue(vParams1, "ID", "1") = vIDVPIDoc
                ParamsValue(vParams1, "SAFType") = "GDocument"
                ' Only rows whose lock succeeds are copied. Amount is PAmountBase minus
                ' PaidPAmountBase, and CurAmount is the same difference taken from the Cur
                ' columns.
                If Not CBool(mSAFConnect.Execute("Lock", vParams1)) Then vLock = True Else mSAFConnect.ExecuteSQL("INSERT INTO " & vWorkTable & " (ID, IDVPI, IDSDInvoice, IDPartner, Amount, CurAmount) SELECT ID, IDVPInvoicesMadeOut, IDGDocument, IDGRCompany, (PAmountBase-PaidPAmountBase), (CurPAmountBase-CurPaidPAmountBase) FROM VPIMadeOutDoc WHERE ID=" & vIDVPIDoc, 0)
                vRowCount = vRowCount + 1
            End If
        Next

        vParams1 = Nothing

        ' Fewer than 3 means zero or one non-zero ID was given.
        If vRowCount < 3 Then vCommit = True

        ' With a single ID, a lock failure ends the run with the locked message. With several IDs,
        ' the run goes on with the rows that were locked.
        If vLock = True And vCommit = True Then GoTo CreateError

        If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventNext, "", Nothing)

        ' Document type and series follow the same rule as the account: a positive parameter wins,
        ' else the user option. Both must end up non-zero.
        If IsNumeric(ParamsValue(pParams, "IDGRDocType")) AndAlso CInt(ParamsValue(pParams, "IDGRDocType")) > 0 Then vIDGRDocType = ParamsValue(pParams, "IDGRDocType") Else vIDGRDocType = mSAFConnect.GetUserOption(vIDUser, "PSDInvoice", "GRDocType", 0, False)

        If IsNumeric(ParamsValue(pParams, "IDGRDocSeries")) AndAlso CInt(ParamsValue(pParams, "IDGRDocSeries")) > 0 Then vIDGRDocSeries = ParamsValue(pParams, "IDGRDocSeries") Else vIDGRDocSeries = mSAFConnect.GetUserOption(vIDUser, "PSDInvoice", "GRDocSeries", 0, False)

        If vIDGRDocType = 0 Then
            vErrorText = vSite.Translate("SDInvoice", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & " - " & vSite.Translate("Err_DocTypeMissing", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01)
            GoTo CreateError
        ElseIf vIDGRDocSeries = 0 Then
            vErrorText = vSite.Translate("SDInvoice", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & " - " & vSite.Translate("Err_DocSeriesMissing", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01)
            GoTo CreateError
        End If

        vExplanationBegin = Trim$(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PSDInvoice", "ExplanationBegin", "", False))

        ' When this option is non-empty, each invoice header gets its Explanation from
        ' GetExplanation further down.
        vExplanation = Trim$(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PSDInvoice", "Explanation", "", False))

        ' One row per partner; IDVPI is the lowest run among its rows. PromptTime is
        ' the longest term row of the partner's own payment term. InvoiceCount counts penalty
        ' rows already on that partner's documents with the same document date. IDWorker is
        ' kept only when all source invoices share one worker. Example: workers 5 and 5 give
        ' 5; 5 and NULL give min 0 and max 5, so NULL; all NULL give min(NULL), so NULL.
        vPartners = vSite.InitObject("select T.IDPartner, C.Name, C.LocationAddr, min(T.IDVPI) as IDVPI, C.IDGRTermPayment, C.IDDebtAccount, C.ReferenceNoS" & vbCrLf _
                            & vbTab & ", (select max(X.PromptTime) from GRTermPaymentRow X with (nolock) where C.IDGRTermPayment=X.IDGRTermPayment) as PromptTime" & vbCrLf _
                            & vbTab & ", (select count(Z.ID)" & vbCrLf _
                            & "       from GDocument X with (nolock) inner join SDInvoiceRow Y with (nolock) on X.ID=Y.IDDoc" & vbCrLf _
                            & "           inner join SDInvoiceRowPenalty Z with (nolock) on Y.ID=Z.IDSDInvoiceRow" & vbCrLf _
                            & "       where X.IDPartner=C.ID and X.DocDate=" & SQLDate(vDocDateValue, False, True) & ") as InvoiceCount" & vbCrLf _
                            & vbTab & ", case when min(isnull(D.IDWorker,0))=max(isnull(D.IDWorker,0)) then min(D.IDWorker) else null end as IDWorker" & vbCrLf _
                            & "from " & vWorkTable & " T inner join GRCompany C with (nolock) on C.ID=T.IDPartner" & vbCrLf _
                            & "   inner join GDocument D with (nolock) on D.ID=T.IDSDInvoice" & vbCrLf _
                            & "group by T.IDPartner, C.ID, C.Name, C.LocationAddr, C.IDGRTermPayment, C.IDDebtAccount, C.ReferenceNoS", "", "", "", 9)
        ' No partner rows means nothing was copied, for example because every ID was zero or
        ' locked. The exit then reports an error.
        If vPartners.EOF Then GoTo CreateError
        If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventNext, "", Nothing)
        ' Instance used only to call GetExplanation for the header and row texts.
        vGDocument = vSite.NewObject("GDocument")
        ' From here on, vRowCount is the index of the next invoice, starting at 1.
        vRowCount = 1
        While Not vPartners.EOF
            ' The partner already has penalty rows on a document with this date, so no second
            ' invoice is made. The partner is skipped and vRowCount is not advanced.
            If CInt(vPartners.Field("InvoiceCount")) > 0 Then
                ' This message survives only if no invoice is created in the end; a later success
                ' message replaces it.
                vErrorText = vSite.Translate("Mes_ShipmentError", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01)
                GoTo NextPartner
            End If

            ' Reset for each partner, so that a failure deletes only this partner's header and not
            ' the invoices already finished for earlier partners.
            vIDSDInvoice = 0

            ' The filter 0=1 opens an empty SDInvoice set, so AddNew starts a fresh record.
            vSDInvoice = vSite.InitObject("SDInvoice", "", "0=1", "", 4)
            vSDInvoice.AddNew()
            With vSDInvoice
                ' Logging is off while the invoice is built. It is switched back on both on the
                ' failure path and after the second Update.
                .Execute("DisableLogging", Nothing, 0)
                .let_Field("BookState", "DE")
                ' Due date precedence comes in three steps. A term code adds the largest
                ' PromptTime of that term to the document date. Otherwise an explicit prompt date
                ' later than the zero date is used. Otherwise the partner's own term is used and
                ' also stored on the header. Example: document date 10 March with PromptTime 14
                ' gives 24 March. A PromptTime of 0 leaves PromptDate unset.
                If vPromptDateValue <> "" Then
                    ' Single quotes in the code are doubled so the value stays inside the N''
                    ' literal.
                    vCommand = vSite.InitObject("SELECT MAX(B.PromptTime) AS PromptTime FROM GRTermPayment A INNER JOIN GRTermPaymentRow B ON A.ID=B.IDGRTermPayment WHERE A.Code=N'" & Replace(vPromptDateValue, "'", "''") & "'", "", "", "", 1)
                    If Not vCommand.EOF Then
                        If CInt(vCommand.Field("PromptTime")) <> 0 Then .Field("PromptDate") = vDocDateValue.AddDays(CInt(vCommand.Field("PromptTime")))
                    End If
                    vCommand = Nothing
                ElseIf vPromptDate > #12/30/1899# Then
                    .Field("PromptDate") = vPromptDate
                Else
                    .Field("IDGRTermPayment") = vPartners.Field("IDGRTermPayment")
                    If CInt(vPartners.Field("PromptTime")) <> 0 Then .Field("PromptDate") = vDocDateValue.AddDays(CInt(vPartners.Field("PromptTime")))
                End If
                ' With no account chosen and FillBRAccount on, the partner's debt account is used.
                ' Otherwise the chosen ID is used, which may be 0.
                If vIDBRAccount = 0 And vFillBRAccount = True Then .let_Field("IDBRAccount", vPartners.Field("IDDebtAccount")) Else .let_Field("IDBRAccount", vIDBRAccount)
                .Field("DocDate") = vDocDateValue
                .Field("DealDate") = vDocDateValue
                .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                .Field("IDSAFUser") = vIDUser
                .Field("IDGRDocType") = vIDGRDocType
                .Field("IDGRDocSeries") = vIDGRDocSeries
                .Field("IDGRCurrency") = vIDCurrency
                ' The partner is written as both the partner and the company, with the same name
                ' and address.
                .Field("IDPartner") = vPartners.Field("IDPartner")
                .Field("PartnerName") = vPartners.Field("Name")
                .Field("PartnerAddr") = vPartners.Field("LocationAddr")
                .Field("IDGRCompany") = vPartners.Field("IDPartner")
                .Field("CompanyName") = vPartners.Field("Name")
                .Field("CompanyAddr") = vPartners.Field("LocationAddr")
                ' Comes from the grouped partner query, so it is NULL unless all source documents
                ' of the partner share one worker.
                .Field("IDWorker") = vPartners.Field("IDWorker")
                .Field("ReferenceNo") = vPartners.Field("ReferenceNoS")
                ' This first Update stores the header so that it gets an ID. The rows below are
                ' inserted by SQL against that ID and would have nothing to point to without it.
                .Update()
                ' On failure, the framework's error text is added to the message. vIDSDInvoice is
                ' still 0 at this point, so the exit deletes nothing.
                If .IsValid = False Then
                    vErrorText = vSite.Translate("Err_CreateDoc", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & vbCrLf & CStr(.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
                    .Execute("EnableLogging", Nothing, 0)
                    GoTo CreateError
                End If
                ' The SQL insert that follows writes one SDInvoiceRow per source document of this
                ' partner. Each row has IDSDInvoice and IDDoc both set to this ID, quantity 1 and
                ' the configured article, with dimensions copied from the source document and
                ' SourceIDFirst holding the source document ID. Amount is the sum of CurAmount
                ' when CurrentPenalty is set, else of Amount. For example, work rows of 10 and 5
                ' for one source document give one row of 15.
                vIDSDInvoice = .Field("ID")

                '==================== insert SDInvoiceRow ======================
                mSAFConnect.ExecuteSQL("INSERT INTO SDInvoiceRow (IDSDInvoice, IDDoc, SourceIDFirst, IDGRArticle, IDGRUnit, ArticleType, Quantity, BaseQuantity" & vbCrLf _
                    & vbTab & ", Amount" & vbCrLf _
                    & vbTab & ", IDBRAccount" & vbCrLf _
                    & vbTab & ", IDGRProject, IDGRDepartment, IDGRCompany, IDWorker" & vbCrLf _
                    & vbTab & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbCrLf _
                    & "SELECT " & vIDSDInvoice & ", " & vIDSDInvoice & ", T.IDSDInvoice, A.ID, A.IDGRUnit, A.ArticleType, 1, 1" & vbCrLf _
                    & If(CBool(ParamsValue(pParams, "CurrentPenalty")), ", SUM(T.CurAmount)", ", SUM(T.Amount)") & vbCrLf _
                    & If(vFillBRAccount, ", (SELECT MIN(X.IDRealAccount) FROM GRArticle X WHERE X.ID=" & vIDGRArticle & ")", ", NULL") & vbCrLf _
                    & vbTab & ", D.IDGRProject, D.IDGRDepartment, D.IDGRCompany, D.IDWorker" & vbCrLf _
                    & vbTab & ", D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5" & vbCrLf _
                    & "FROM " & vWorkTable & " T INNER JOIN GDocument D ON D.ID=T.IDSDInvoice" & vbCrLf _
                    & vbTab & "inner join GRArticle A with (nolock) on A.ID=" & vIDGRArticle & vbCrLf _
                    & "WHERE T.IDPartner=" & CStr(vPartners.Field("IDPartner")) & vbCrLf _
                    & "GROUP BY T.IDSDInvoice, A.ID, A.IDGRUnit, A.ArticleType, D.IDGRProject, D.IDGRDepartment, D.IDGRCompany, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5", SQLExecuteEnum.SQLQueryAndIgnoreErrors)

                ' Copies penalty details from VPIMadeOutPenalty, summed per source row and period,
                ' onto the new invoice row whose SourceIDFirst is the source document. DayCount is
                ' the difference of the two dates as day numbers, so 1 to 31 March gives 30.
                ' CurrentPenalty picks the Cur columns. A is penalty minus invoiced minus paid, so
                ' 100, 30 and 20 give 50. Limiting R.IDDoc to this invoice keeps rows of other
                ' invoices out.
                mSAFConnect.ExecuteSQL("INSERT INTO SDInvoiceRowPenalty (IDSDInvoiceRow, IDSourceDoc, BeginPeriod, EndPeriod, DayCount, PenaltyPercent, DueAmount, DueAmountBase, DueAmountRef, PAmount, PAmountBase, PAmountRef, Amount, AmountBase, AmountRef, InvPAmount, InvPAmountBase, InvPAmountRef) " _
                                     & "SELECT R.ID, P.IDGDocument, PP.BeginP, PP.EndP, cast(PP.EndP as int)-cast(PP.BeginP as int), P.PenaltyPercent, PP.DueA, PP.DueABase, PP.DueARef, PP.PA, PP.PABase, PP.PARef, PP.A, PP.ABase, PP.ARef, PP.InvA, PP.InvABase, PP.InvARef " _
                                     & "FROM ((" & vWorkTable & " T INNER JOIN VPIMadeOutDoc P ON P.ID=T.ID) " _
                                     & "INNER JOIN (SELECT IDVPIMadeOutDoc, BeginPeriod AS BeginP, EndPeriod AS EndP, SUM(DueAmount) AS DueA, SUM(DueAmountBase) AS DueABase, SUM(DueAmountRef) AS DueARef" & If(CBool(ParamsValue(pParams, "CurrentPenalty")), ", SUM(CurPAmount) AS PA, SUM(CurPAmountBase) AS PABase, SUM(CurPAmountRef) AS PARef, SUM(CurPAmount-CurInvPAmount-CurPaidPAmount) AS A, SUM(CurPAmountBase-CurInvPAmountBase-CurPaidPAmountBase) AS ABase, SUM(CurPAmountRef-CurInvPAmountRef-CurPaidPAmountRef) AS ARef, SUM(CurInvPAmount) AS InvA, SUM(CurInvPAmountBase) AS InvABase, SUM(CurInvPAmountRef) AS InvARef", ", SUM(PAmount) AS PA, SUM(PAmountBase) AS PABase, SUM(PAmountRef) AS PARef, SUM(PAmount-InvPAmount-PaidPAmount) AS A, SUM(PAmountBase-InvPAmountBase-PaidPAmountBase) AS ABase, SUM(PAmountRef-InvPAmountRef-PaidPAmountRef) AS ARef, SUM(InvPAmount) AS InvA, SUM(InvPAmountBase) AS InvABase, SUM(InvPAmountRef) AS InvARef") & " FROM VPIMadeOutPenalty GROUP BY IDVPIMadeOutDoc, BeginPeriod, EndPeriod) PP ON PP.IDVPIMadeOutDoc=P.ID) " _
                                     & "INNER JOIN SDInvoiceRow R ON R.SourceIDFirst=P.IDGDocument " _
                                     & "WHERE T.IDPartner=" & CStr(vPartners.Field("IDPartner")) & " AND R.IDDoc=" & vIDSDInvoice, SQLExecuteEnum.SQLQueryAndIgnoreErrors)

                ' Builds each row's Explanation as one text line per penalty detail, joined by
                ' char(10) through FOR XML PATH, with stuff removing the leading separator.
                ' Amounts use str with width 9 and two decimals, and the dot is swapped for a
                ' comma, so 1234.5 prints as "  1234,50". Dates use style 104, day.month.year. The
                ' shown begin date is one day after BeginPeriod unless begin equals end, so a
                ' period of 1 to 31 March prints from 2 March. Rows without penalty details get an
                ' empty text.
                mSAFConnect.ExecuteSQL("update R" & vbCrLf _
                    & "set Explanation=isnull((select stuff((" & vbCrLf _
                    & "            select char(10)+replace(str(X.DueAmount,9,2),'.',',')+char(9)+' '" & vbCrLf _
                    & "                +convert(varchar(10),case when X.BeginPeriod=X.EndPeriod then X.BeginPeriod else dateadd(d,1,X.BeginPeriod) end,104)+' - '+convert(varchar(10),X.EndPeriod,104)+'   '" & vbCrLf _
                    & "                +str(X.DayCount,3)+' '+char(9)+replace(str(X.PenaltyPercent,4,2),'.',',')+'%'+char(9)+' '" & vbCrLf _
                    & "                +replace(str(X.PAmountBase,9,2),'.',',')+' '+char(9)+replace(str(X.InvPAmountBase,9,2),'.',',')+' '+char(9)+replace(str(X.AmountBase,9,2),'.',',') as [text()]" & vbCrLf _
                    & "            from SDInvoiceRowPenalty X" & vbCrLf _
                    & "            where R.ID=X.IDSDInvoiceRow" & vbCrLf _
                    & "        FOR XML PATH('')),1,1,'')),'')" & vbCrLf _
                    & "from SDInvoiceRow R" & vbCrLf _
                    & "where R.IDDoc=" & vIDSDInvoice, SQLExecuteEnum.SQLQueryAndIgnoreErrors)

                If vExplanation <> "" Then
                    vParams1 = vSite.newISAFParams()
                    ' The recordset passed to GetExplanation lists this invoice's rows that still
                    ' link to a source document through SourceIDFirst. This step must therefore
                    ' run before those links are cleared below.
                    ParamsValue(vParams1, "DocObj") = vSite.InitObject("SELECT R.ID" & vbCrLf _
                                                    & "FROM " & vWorkTable & " T INNER JOIN VPIMadeOutDoc P ON P.ID=T.ID" & vbCrLf _
                                                    & vbTab & "INNER JOIN SDInvoiceRow R ON R.SourceIDFirst=P.IDGDocument" & vbCrLf _
                                                    & "WHERE T.IDPartner=" & CStr(vPartners.Field("IDPartner")) & " AND R.IDDoc=" & vIDSDInvoice, "", "", "", 1)
                    ParamsValue(vParams1, "OptionName") = "PSDInvoice"
                    .Field("Explanation") = vGDocument.Execute("GetExplanation", vParams1, 0)
                    vParams1 = Nothing
                End If
                ' The second Update saves the header explanation. Logging is then restored, and
                ' AfterUpdate is called with IsCreated set to True.
                .Update()
                .Execute("EnableLogging", Nothing, 0)
                vParams1 = vSite.newISAFParams()
                ParamsValue(vParams1, "ID", "1") = vIDSDInvoice
                ParamsValue(vParams1, "IsCreated") = True
                .Execute("AfterUpdate", vParams1, 0)
                ' The log entry is written only when the audit level for adding SDInvoice is 8.
                ' The document date is passed as its whole OLE day number.
                If mSAFConnect.GetAudit(0, "Document", "SDInvoice", 0, 8) = 8 Then mSAFConnect.WriteLog(LogActionEnum.LogActionAddFromExtApp, "SDInvoice", vIDSDInvoice, "PSDInvoice Created (from: VPIMadeOutDoc)", CStr(.Field("SourceDocNo")), CInt(CDate(.Field("DocDate")).ToOADate()))
                ' For each row, GetExplanation with the row option builds a name from the source
                ' document. A non-empty name is stored and SourceIDFirst is set to 0. This step
                ' must come after the penalty insert and the header explanation, which both join
                ' on SourceIDFirst. Rows with an empty name keep the link.
                vSDInvoiceRow = vSite.InitObject("SELECT ID FROM SDInvoiceRow WHERE IDSDInvoice=" & vIDSDInvoice, "", "", "", 1)
                While Not vSDInvoiceRow.EOF
                    vParams1 = vSite.newISAFParams()
                    ParamsValue(vParams1, "DocObj") = vSite.InitObject("SELECT SourceIDFirst AS ID FROM SDInvoiceRow WHERE ID=" & CStr(vSDInvoiceRow.Field("ID")), "", "", "", 1)
                    ParamsValue(vParams1, "OptionName") = "PSDInvoiceRow"
                    vRowExplanation = vGDocument.Execute("GetExplanation", vParams1, 0)
                    vParams1 = Nothing
                    If vRowExplanation <> "" Then
                        mSAFConnect.ExecuteSQL("UPDATE SDInvoiceRow SET Name=N'" & Replace(vRowExplanation, "'", "''") & "', SourceIDFirst=0 WHERE ID=" & CStr(vSDInvoiceRow.Field("ID")), SQLExecuteEnum.SQLCommit)
                    End If
                    vSDInvoiceRow.NextRec()
                End While
                vSDInvoiceRow = Nothing
                ' TargetID entries are numbered 1, 2, 3 in creation order; skipped partners use no
                ' number.
                ParamsValue(pParams, "TargetID", vRowCount) = vIDSDInvoice
                vParams1 = Nothing
            End With
            ' Reached only for a created invoice; skipped partners jump past it to NextPartner.
            vRowCount = vRowCount + 1
NextPartner:
            vSDInvoice = Nothing
            vPartners.NextRec()
        End While
        vPartners = Nothing

        If Not vCallBack Is Nothing Then
            vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventNext, "", Nothing)
            vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventNext, "", Nothing)
            vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventNext, "", Nothing)
        End If

        ' ReturnID is the first selected ID, not a created invoice.
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")

        ' Set only here on the normal path, so any earlier jump to CreateError counts as a
        ' failure. The cancelled dialog is the one exception, since it sets the flag itself.
        vReturn = True

CreateError:
        ' For this one error number, the error's own description becomes the message and replaces
        ' any earlier text.
        If Err.Number = -2147220883 Then vErrorText = Err.Description
        ' From here on errors are ignored, so the cleanup and the message always run.
        On Error Resume Next
        ' Calls UnLock with only the user ID, not the row IDs. It runs on every exit, even when
        ' nothing was locked.
        vParams1 = vSite.newISAFParams()
        ParamsValue(vParams1, "IDSAFUser") = vIDUser
        mSAFConnect.Execute("UnLock", vParams1)
        vParams1 = Nothing

        ' Lock text is added after any existing message. With several IDs it follows a line saying
        ' creation ended; with one locked ID the message is the locked text alone.
        If vLock = True Then
            If vCommit = False Then vErrorText = vSite.Translate("Mes_EndCreatingDoc", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & vbCrLf
            vErrorText = vErrorText & vSite.Translate("Err_DocumentLocked", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01)
        End If

        If vInTransaction = True Then mSAFConnect.Rollback()

        ' The success text replaces any earlier message. vRowCount minus one is the number of
        ' invoices: vRowCount 4 gives 3 with the plural word, and vRowCount 2 gives 1 with the
        ' lowercase singular name.
        If vReturn And vRowCount > 1 Then
            If vRowCount > 2 Then
                vErrorText = vSite.Translate("Mes_Created", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & " " & vRowCount - 1 & " " & vSite.Translate("PInvoiceCount", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & "."
            Else
                vErrorText = vSite.Translate("Mes_Created", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01) & " " & vRowCount - 1 & " " & LCase(vSite.Translate("PSDInvoice", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01)) & "."
            End If
        Else
            ' On failure, only the header of the partner being processed is deleted, by its
            ' GDocument ID. Invoices finished for earlier partners stay.
            If vIDSDInvoice <> 0 Then mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & vIDSDInvoice, SQLExecuteEnum.SQLQueryAndIgnoreErrors)
            ' Falls back to a generic creation error when nothing more specific was set, which
            ' also covers the cancelled dialog.
            If vErrorText = "" Then vErrorText = vSite.Translate("Err_CreateDoc", SAFLanguageEnum.SAFLanguageCF02, SAFLanguageEnum.SAFLanguageCF01)
        End If
        vCommand = Nothing
        vPartners = Nothing
        vSDInvoice = Nothing
        vParams1 = Nothing
        vSite = Nothing

        ' Closes the progress, shows the final message when there is one, and ends the work
        ' notice.
        If Not vCallBack Is Nothing Then
            vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventNext, "", Nothing)
            If vErrorText <> "" Then vCallBack.MsgBox(1001, vErrorText, SAFMsgBoxStyle.SAFInformation, "", "", 0)
            vCallBack.Notify(1001, enuSAFNotifies.SAFNotifyEventEndWork, "", Nothing)
        End If
    End Function

    ''' <summary>
    ''' When no params come in, a new set is made and a non-zero pID becomes ID item "1", so
    ''' CreateSDInvoice can run for a single row. Any other name goes to mData with pID 0, since the
    ''' ID, if any, is already in params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "CreateSDInvoice"
                ISAFObject_Execute = CreateSDInvoice(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Defines the record layout of mData: the key ID, a flags field, many values flagged as
    ''' derived from other fields, required read-only reference IDs with simple indexes, and object
    ''' links to related records. Clear runs first, so a second call rebuilds the list instead of
    ''' adding to it. It is called once, from the SAFConnect setter, and ends by setting the query.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField

        With mData.Fields
            .Clear()

            newField = .newField
            With newField
                ' Virtual and required, with the default index. The ClusterInfo attribute names it
                ' as the clustered and primary key.
                .Name = "ID"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeVirtual) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeDefault
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFTypei4
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' This field and the money, date and percent fields that follow carry the
                ' FromOtherFields attribute. No code in this class assigns them.
                .Name = "VPAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "VPAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "VPAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "VAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "VAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "VAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "TOTALAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "TOTALAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "TOTALAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' Hidden text field of up to 127 characters; DOCTYPE below has the same shape.
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.SAFTypeS
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "RATEDIFFPROFITREF"
                .FType = SAFDataType.SAFTypef
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "RATEDIFFPROFIT"
                .FType = SAFDataType.SAFTypef
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PROMPTDATE"
                .FType = SAFDataType.SAFTypetd
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PENALTYPERCENT"
                .FType = SAFDataType.SAFTypen4
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDTOTALAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDTOTALAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDTOTALAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDPAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDPAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDPAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "PAIDAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "ENDPERIOD"
                .FType = SAFDataType.SAFTypetd
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUETOTALAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUETOTALAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUETOTALAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUEPAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUEPAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUEPAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUEAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUEAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DUEAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DOCTYPE"
                .FType = SAFDataType.SAFTypeS
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DOCSTATE"
                .FType = SAFDataType.SAFTypeS
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DOCNO"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFTypetd
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURTOTALAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURTOTALAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURTOTALAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURPAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURPAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURPAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURPAIDPAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURPAIDPAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURPAIDPAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURDUEPAMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURDUEPAMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "CURDUEPAMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "BEGINPERIOD"
                .FType = SAFDataType.SAFTypetd
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFTypem
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeFromOtherFields) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' Required read-only reference to the parent header, with a simple index.
                ' CreateSDInvoice reads the same column to fill IDVPI in the work table.
                ' ClusterInfo lists a matching index for this field and for the next indexed
                ' reference fields.
                .Name = "IDVPINVOICESMADEOUT"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeSimple
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeSimple
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeSimple
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "IDGDOCUMENT"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeSimple
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFTypen
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' Each link entry pairs a LinkQuery holding a placeholder with a LinkProperty. The
                ' LinkProperty's Name is a field of the linked object and its Value is a field of
                ' this one. Here the parent header's ID is matched to IDVPINVOICESMADEOUT.
                .Name = "VPINVOICESMADEOUT"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "VPINVOICESMADEOUT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectComplex
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDVPINVOICESMADEOUT"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' The pairing is reversed for detail rows: penalty rows whose IDVPIMADEOUTDOC
                ' equals this record's ID, as a multi link. CreateSDInvoice reads the same table
                ' for the penalty details.
                .Name = "VPIMADEOUTPENALTY"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "VPIMADEOUTPENALTY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectMultiLink
                .LinkQuery = "IDVPIMADEOUTDOC=<?>"
                With .LinkProperty
                    .Name = "IDVPIMADEOUTDOC"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "GRCURRENCY"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectComplex
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "GRCOMPANY"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectComplex
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectComplex
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "GDOCUMENT"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectComplex
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDOCUMENT"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' Voucher rows are linked the same way, but as a multi reference. The penalty and
                ' voucher tables are also both listed in the DetailInfo attribute.
                .Name = "VPIMADEOUTVOUCHER"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "VPIMADEOUTVOUCHER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectMultiRef
                .LinkQuery = "IDVPIMADEOUTDOC=<?>"
                With .LinkProperty
                    .Name = "IDVPIMADEOUTDOC"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFTypeO
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkObjectComplex
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(newField)
        End With
        ' Base query over the whole table; Filter and Order set through this wrapper go to mData.
        mData.Query = "SELECT * FROM VPIMADEOUTDOC"
    End Sub

    ''' <summary>
    ''' A constant that does not touch mData, so it works before SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return ("VPIMadeOutDoc")
        End Get
    End Property

    ''' <summary>
    ''' This member and the navigation, editing and structure members up to Fields forward unchanged
    ''' to mData and return its result.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Get forwards to mData. Set splits the name on its first dot: "GRCOMPANY.Name" turns on deep
    ''' update, takes the object in the GRCOMPANY field and sets its Name. Non-string objects are
    ''' assigned by reference directly. IsReference is also true for strings, so strings are
    ''' excluded and go through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            Dim Pos As Integer

            ' A non-string object skips the dot check, so a dotted name with an object value goes
            ' to mData unchanged.
            If IsReference(value) Then
                If TypeOf (value) Is String = False Then
                    mData.Field(pIndex) = value
                    Exit Property
                End If
            End If

            Pos = InStr(1, pIndex, ".")

            If Pos > 0 Then
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeDeepUpdate, True)
                With CType(mData.Field(Left(pIndex, Pos - 1)), SAFTypeLibNET.ISAFObject)
                    .Field(Mid(pIndex, Pos + 1)) = value
                End With
            Else
                mData.let_Field(pIndex, value)
            End If

        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' When mData is invalid, its error description is copied to mErrorDescription for the
    ''' ErrorDescription attribute. Otherwise the result is True, on EOF as well.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim vReturn As Boolean

            vReturn = mData.IsValid
            If vReturn = False Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            If mData.EOF = True Then Return True
            Return vReturn
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Some attributes are answered here and the rest are forwarded. The setter mirrors the Field
    ''' setter: non-string objects are assigned by reference, and everything else goes through
    ''' let_Attributes.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the table's keys: ID is clustered and primary, plus one single-field
                ' index for each of the four reference fields given a simple index in InitFields.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClusterInfo
                    Dim ClusterParams As SAFParamsTypeLib.ISAFParams

                    ClusterParams = Me.mSAFConnect.Parent.newISAFParams()
                    ParamsValue(ClusterParams, "Clustered") = "ID"
                    ParamsValue(ClusterParams, "Primary") = "ID"
                    ParamsValue(ClusterParams, "I_VPIMadeOutDoc_IDVPINVOICESMADEOUT", "Field_1") = "IDVPINVOICESMADEOUT"
                    ParamsValue(ClusterParams, "I_VPIMadeOutDoc_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(ClusterParams, "I_VPIMadeOutDoc_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(ClusterParams, "I_VPIMadeOutDoc_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
                    Return ClusterParams

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeDetailInfo
                    ' A two-by-three array with one row per detail table. Each row holds the
                    ' table's object name, its field that points back to this record, and a flag
                    ' set to False for both tables.
                    Dim vDetailInfo(1, 2)

                    vDetailInfo(0, 0) = "VPIMadeOutPenalty"
                    vDetailInfo(0, 1) = "IDVPIMADEOUTDOC"
                    vDetailInfo(0, 2) = False
                    vDetailInfo(1, 0) = "VPIMadeOutVoucher"
                    vDetailInfo(1, 1) = "IDVPIMADEOUTDOC"
                    vDetailInfo(1, 2) = False
                    Return (vDetailInfo)
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Locked and ReadOnly are always reported as False here, whatever mData holds.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeLocked
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeReadOnly
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIdentityCodeDefined
                    Return 72
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            If IsReference(value) Then
                If TypeOf (value) Is String = False Then
                    mData.Attributes(index) = value
                    Exit Property
                End If
            End If
            mData.let_Attributes(index, value)
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData, makes this wrapper its parent, gives it the same
    ''' connection and builds its fields. Later assignments change only mSAFConnect, so mData keeps
    ''' the connection it was created with.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return Me.mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored here only; it is not passed on to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property
End Class
