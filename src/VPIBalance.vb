' Builds a per-invoice balance report for one VPIBalance record and exposes that record through
' the ISAFObject interface. The class wraps an inner ISAFObject, mData, which is created the first
' time SAFConnect is assigned. It forwards nearly every interface call to mData, so SAFConnect
' must be set before any other member is used. MakeReport, reached through Execute, clears and
' refills the VPIBalanceDoc, VPIBalancePenalty and VPIBalanceRow tables for one ID in a fixed
' order: document and payment rows first, then the optional penalty computation, then the
' per-invoice summary rows built from those documents and penalty buckets. SwitchBaseRefFields
' also runs through Execute on the same three child tables, and every other Execute name goes to
' mData.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients create this class under the given ProgId. ClassInterfaceType.None with ISAFObject as
''' the default interface means they reach it only through ISAFObject, whose members are all
''' implemented privately below.
''' </summary>
<ProgId("VPIBalance_NET.VPIBalance"), ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> _
Public Class VPIBalance
    Implements ISAFObject

    ''' <summary>
    ''' Connection used for every query and command in this class. Assigning it through the
    ''' SAFConnect property also creates mData on first use.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the VPIBalance records and does the real work for most ISAFObject
    ''' members. It is Nothing until SAFConnect is first set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent object, only stored and returned by the Parent property.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text taken from mData when IsValid fails, returned through the soErrorInfo
    ''' attribute. It stays empty until such a failure.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Rebuilds the report of the VPIBalance whose ID is in pParams, either through one stored
    ''' procedure or through the SQL steps below, and returns Nothing on every path. Each step after
    ''' the deletes reads rows written by earlier steps, so the order of the INSERTs and UPDATEs
    ''' must stay as it is. Every amount is carried in three parallel columns (plain, Base and Ref),
    ''' and each is computed the same way.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams)
        Dim BPAmount As Decimal
        Dim BPAmountBase As Decimal
        Dim BPAmountRef As Decimal
        Dim PromptDate As Date
        Dim InvoiceAmount As Decimal
        Dim InvoiceAmountBase As Decimal
        Dim InvoiceAmountRef As Decimal
        ' bAmount is one segment's computed penalty and aAmount the penalty already charged for
        ' that segment. Their difference, bAmount minus aAmount, is what feeds the bucket totals.
        Dim bAmount As Decimal
        Dim bAmountBase As Decimal
        Dim bAmountRef As Decimal
        Dim aAmount As Decimal
        Dim aAmountBase As Decimal
        Dim aAmountRef As Decimal
        Dim PAmount As Decimal
        Dim PAmountBase As Decimal
        Dim PAmountRef As Decimal
        Dim LPAmount As Decimal
        Dim LPAmountBase As Decimal
        Dim LPAmountRef As Decimal
        ' When true, penalties already recorded in SDInvoiceRowPenalty are subtracted from each
        ' computed segment penalty.
        Dim CountFineExaction As Boolean
        ' Balance of the current invoice still unpaid at the current timeline date. It is reduced
        ' after each date's payments are processed.
        Dim AmountLeft As Double
        Dim AmountBaseLeft As Double
        Dim AmountRefLeft As Double
        Dim PenaltyPercent As Double
        Dim InvoiceDate As Date
        Dim PrevDate As Date
        ' Lower bound of the next SDInvoiceRowPenalty date range, so each recorded penalty is
        ' fetched for at most one segment per invoice.
        Dim ProcessPenaltyDate As Date
        Dim VoucherAmount As Double
        Dim VoucherAmountBase As Double
        Dim VoucherAmountRef As Double
        Dim CallBack As ISAFCallback

        MakeReport = Nothing

        With pParams
            ' Without an ID value there is nothing to build, so the function leaves at once and
            ' returns Nothing.
            If ParamsCount(pParams, "ID") < 1 Then GoTo Exit_Renamed

            If pParams.Exists("CallBack") Then CallBack = ParamsValue(pParams, "CallBack")

            Dim ID As Integer = ParamsValue(pParams, "ID", "1")

            ' When the StoredProcs option for VPIBalance_MakeReport is on and ID is nonzero, the
            ' whole report is handed to the stored procedure of that name and none of the SQL
            ' below runs, not even the deletes. And evaluates both operands, so GetOption is
            ' called even for ID 0.
            If CBool(ID) And CBool(mSAFConnect.GetOption(0, "StoredProcs", "VPIBalance_MakeReport", 1, False)) Then
                Dim SPParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                ParamsValue(SPParams, "Name") = "VPIBalance_MakeReport"
                AddSPParams(SPParams, 1, 3, 1, ID, 0)
                AddSPParams(SPParams, 2, 200, 2, vbNullString, 4000)

                mSAFConnect.Execute("ExecuteSP", SPParams)
                SPParams = Nothing
                GoTo Exit_Renamed
            End If

            ' Loads the header row, which supplies SDInvoiceIDs and ComputePenalties. An unknown
            ' ID ends the run before any child rows are touched.
            Dim VPIBalance As ISAFObject = mSAFConnect.Parent.InitObject("SELECT * FROM VPIBalance WHERE ID=" & ID, "", "", "", SAFRecordSetType.ssStatic)

            If VPIBalance.EOF Then
                VPIBalance = Nothing
                GoTo Exit_Renamed
            End If

            ' Clears every child row written by an earlier run for this ID, so the report is
            ' always rebuilt whole. This happens before the invoice list is checked, so an empty
            ' or rejected list leaves the report with no rows.
            mSAFConnect.ExecuteSQL("DELETE FROM VPIBalancePenalty WHERE IDVPIBalance=" & ID, SQLExecuteEnum.seDefault)
            mSAFConnect.ExecuteSQL("DELETE FROM VPIBalanceDoc WHERE IDVPIBalance=" & ID, SQLExecuteEnum.seDefault)
            mSAFConnect.ExecuteSQL("DELETE FROM VPIBalanceRow WHERE IDVPIBalance=" & ID, SQLExecuteEnum.seDefault)

            Dim Filter As String = ""
            With VPIBalance
                ' Under Option Compare Text this Like pattern matches when the text holds any
                ' character other than a digit, comma or space, so the IN list is built only from
                ' such characters. For example, "12, 15" gives I.ID IN(12, 15), while "12;15"
                ' gives no filter and the run stops. The <> "" test on the trimmed text keeps a
                ' blank list out.
                If Trim(.Field("SDInvoiceIDs")) <> "" And Not Trim(.Field("SDInvoiceIDs")) Like "*[!0-9, ]*" Then Filter = "I.ID IN(" & Trim(.Field("SDInvoiceIDs")) & ")"
            End With

            If Filter = "" Then GoTo Exit_Renamed
            ' Step one adds four zero-amount marker rows per selected invoice, one per Type, each
            ' dated at that type's boundary. B is the day before the first of the previous month,
            ' P the last day of the previous month, L the day before the invoice and C the invoice
            ' date itself. The filter minus its I. alias selects the invoices from GDocument.
            ' IDGDocument stays NULL, so later joins on it skip these rows, yet each invoice still
            ' gets a summary row.
            mSAFConnect.ExecuteSQL("INSERT INTO VPIBalanceDoc (IDVPIBalance, IDSDInvoice, IDGDocument, IDGRCompany, InvoiceDate, DocDate, Amount, AmountBase, AmountRef, Type)" & vbNewLine & _
                    "SELECT " & ID & ", A.ID, NULL, A.IDPartner, A.DocDate, A.PeriodDate, 0, 0, 0, A.Type" & vbNewLine & _
                    "FROM (SELECT ID, IDPartner, DocDate, DATEADD(m,-1,DATEADD(d,1-DAY(DocDate),DocDate))-1 AS PeriodDate, 'B' AS Type" & vbNewLine & _
                        "		FROM GDocument WHERE " & Replace(Filter, "I.", "", , , CompareMethod.Text) & vbNewLine & _
                        "		UNION SELECT ID, IDPartner, DocDate, DATEADD(d,1-DAY(DocDate),DocDate)-1 AS PeriodDate, 'P' AS Type" & vbNewLine & _
                        "		FROM GDocument WHERE " & Replace(Filter, "I.", "", , , CompareMethod.Text) & vbNewLine & _
                        "		UNION SELECT ID, IDPartner, DocDate, DocDate-1 AS PeriodDate, 'L' AS Type" & vbNewLine & _
                        "		FROM GDocument WHERE " & Replace(Filter, "I.", "", , , CompareMethod.Text) & vbNewLine & _
                        "		UNION SELECT ID, IDPartner, DocDate, DocDate AS PeriodDate, 'C' AS Type" & vbNewLine & _
                        "		FROM GDocument WHERE " & Replace(Filter, "I.", "", , , CompareMethod.Text) & _
                        ") A", _
                    SQLExecuteEnum.seNoTimeout)

            ' Step two adds every SDInvoice of the same partner dated on or before the selected
            ' invoice. Type follows the document date: before the first of the previous month is
            ' B, inside the previous month is P, exactly the day before the invoice is L, and
            ' anything else is C. For an invoice dated the 15th, a document of the 14th is L and
            ' one of the 3rd is C. State-F documents from before the previous month are kept only
            ' if a voucher from that month on settled them. DocState is blanked when a later
            ' voucher pays the document.
            mSAFConnect.ExecuteSQL("INSERT INTO VPIBalanceDoc (IDVPIBalance, IDSDInvoice, IDGDocument, IDGRCompany, InvoiceDate, DocDate, PromptDate, PenaltyPercent, DocName" & vbNewLine & _
                "	, DocState" & vbNewLine & _
                "	, Amount, AmountBase, AmountRef" & vbNewLine & _
                "	, Type)" & vbNewLine & _
                "SELECT " & ID & ", I.ID, D.ID, D.IDPartner, I.DocDate, D.DocDate, D.PromptDate, D.PenaltyPercent, N'SDInvoice'" & vbNewLine & _
                "	, case when (SELECT COUNT(Y.ID) FROM GDocument X INNER JOIN VDVoucherRow Y ON X.ID=Y.IDVDVoucher WHERE D.ID=Y.IDSourceDoc AND I.DocDate<X.DocDate)=0 then D.DocState else '' end" & vbNewLine & _
                "	, D.TotalAmount, D.TotalAmountBase, D.TotalAmountRef" & vbNewLine & _
                "	, case when D.DocDate<DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate)) then N'B' else case when D.DocDate<DATEADD(d,1-DAY(I.DocDate),I.DocDate) then N'P' else case when D.DocDate=DATEADD(d,-1,I.DocDate) then N'L' else 'C' end end end" & vbNewLine & _
                "FROM GDocument I INNER JOIN SDInvoice D ON D.IDPartner=I.IDPartner" & vbNewLine & _
                "	LEFT JOIN (SELECT A.ID, MAX(B.PenaltyPercent) AS PenaltyPercent" & vbNewLine & _
                "			FROM GRTermPayment A INNER JOIN GRTermPaymentRow B ON A.ID=B.IDGRTermPayment" & vbNewLine & _
                "			GROUP BY A.ID) TP ON TP.ID=D.IDGRTermPayment" & vbNewLine & _
                "WHERE " & Filter & " AND D.DocDate<=I.DocDate" & vbNewLine & _
                "	AND (D.DocDate>=DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate))" & vbNewLine & _
                "		OR D.DocState<>N'F'" & vbNewLine & _
                "		OR (D.DocState=N'F' AND EXISTS(SELECT * FROM VDVoucherRow X INNER JOIN GDocument Y ON Y.ID=X.IDVDVoucher WHERE D.ID=X.IDSourceDoc AND Y.DocDate>=DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate)))))" _
                , SQLExecuteEnum.seNoTimeout)

            ' Step three adds the voucher rows that pay a step-two document on or before the
            ' invoice date, one row per voucher row, with IDSourceDoc set to the paid document.
            ' The Base and Ref values add the approximation difference, remove the penalty part
            ' PAmount, and add the rate difference, signed profit minus loss for outgoing rows and
            ' loss minus profit otherwise. The penalty part goes to PaidPAmount, which the penalty
            ' timeline reads. Type uses the same date rule as step two.
            mSAFConnect.ExecuteSQL("INSERT INTO VPIBalanceDoc (IDVPIBalance, IDSDInvoice, IDGDocument, IDSourceDoc, IDGRCompany, InvoiceDate, DocDate, DocName, IsOutgo, DocState" & vbNewLine & _
                    "	, VAmount, VAmountBase, VAmountRef" & vbNewLine & _
                    "	, PaidPAmount, PaidPAmountBase, PaidPAmountRef" & vbNewLine & _
                    "	, Type)" & vbNewLine & _
                    "SELECT " & ID & ", T.IDSDInvoice, V.ID, R.IDSourceDoc, T.IDGRCompany, T.InvoiceDate, V.DocDate, V.DocName, R.IsOutgo, V.DocState" & vbNewLine & _
                    "	, R.DocAmount" & vbNewLine & _
                    "	, R.AmountBase+R.ApproxDifferenceBase-R.PAmountBase+case when R.IsOutgo=1 then R.RateDiffProfit-R.RateDiffLoss else R.RateDiffLoss-R.RateDiffProfit end" & vbNewLine & _
                    "	, R.AmountRef+R.ApproxDifferenceRef-R.PAmountRef+case when R.IsOutgo=1 then R.RateDiffProfitRef-R.RateDiffLossRef else R.RateDiffLossRef-R.RateDiffProfitRef end" & vbNewLine & _
                    "	, R.PAmount, R.PAmountBase, R.PAmountRef" & vbNewLine & _
                    "	, case when V.DocDate<DATEADD(m,-1,DATEADD(d,1-DAY(T.InvoiceDate),T.InvoiceDate)) then 'B' else case when V.DocDate<DATEADD(d,1-DAY(T.InvoiceDate),T.InvoiceDate) then 'P' else case when V.DocDate=DATEADD(d,-1,T.InvoiceDate) then 'L' else 'C' end end end" & vbNewLine & _
                    "FROM VPIBalanceDoc T INNER JOIN VDVoucherRow R ON T.IDGDocument=R.IDSourceDoc" & vbNewLine & _
                    "	INNER JOIN GDocument V ON V.ID=R.IDVDVoucher" & vbNewLine & _
                    "WHERE T.IDVPIBalance=" & ID & " AND V.DocDate<=T.InvoiceDate" _
                , SQLExecuteEnum.seNoTimeout)

            ' Step four adds incoming voucher rows (IsOutgo=0) of the same partner up to the
            ' invoice date, summed into one row per voucher and Type, with IDSourceDoc NULL. A
            ' voucher row is skipped when this invoice already has a row with its source document
            ' as IDSourceDoc, or when that source appears in L_VDVoucher with IsOutgo=1. A voucher
            ' from before the previous month also needs one of two things. Either it is not in
            ' state F and its source is no invoice from before that month, or it is in state F,
            ' settled after that month began, and its source is not in L_SDInvoice.
            mSAFConnect.ExecuteSQL("INSERT INTO VPIBalanceDoc (IDVPIBalance, IDSDInvoice, IDGDocument, IDSourceDoc, IDGRCompany, InvoiceDate, DocDate, DocName, IsOutgo" & vbNewLine & _
                    "	, DocState" & vbNewLine & _
                    "	, VAmount, VAmountBase, VAmountRef" & vbNewLine & _
                    "	, PaidPAmount, PaidPAmountBase, PaidPAmountRef" & vbNewLine & _
                    "	, Type)" & vbNewLine & _
                    "SELECT " & ID & ", I.ID, V.ID, NULL, I.IDPartner, I.DocDate, V.DocDate, V.DocName, R.IsOutgo" & vbNewLine & _
                    "	, case when (SELECT COUNT(*) FROM GDocument X INNER JOIN VDVoucherRow Y ON X.ID=Y.IDSourceDoc WHERE V.ID=Y.IDVDVoucher AND I.DocDate<X.DocDate)+(SELECT COUNT(*) FROM GDocument X INNER JOIN VDVoucherRow Y ON X.ID=Y.IDVDVoucher WHERE V.ID=Y.IDSourceDoc AND I.DocDate<X.DocDate)=0 then V.DocState else '' end" & vbNewLine & _
                    "	, SUM(R.DocAmount)" & vbNewLine & _
                    "	, SUM(R.AmountBase+R.ApproxDifferenceBase-R.PAmountBase+case when R.IsOutgo=1 then R.RateDiffProfit-R.RateDiffLoss else R.RateDiffLoss-R.RateDiffProfit end)" & vbNewLine & _
                    "	, SUM(R.AmountRef+R.ApproxDifferenceRef-R.PAmountRef+case when R.IsOutgo=1 then R.RateDiffProfitRef-R.RateDiffLossRef else R.RateDiffLossRef-R.RateDiffProfitRef end)" & vbNewLine & _
                    "	, SUM(R.PAmount), SUM(R.PAmountBase), SUM(R.PAmountRef)" & vbNewLine & _
                    "	, case when V.DocDate<DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate)) then 'B' else case when V.DocDate<DATEADD(d,1-DAY(I.DocDate),I.DocDate) then 'P' else case when V.DocDate=DATEADD(d,-1,I.DocDate) then 'L' else 'C' end end end" & vbNewLine & _
                    "FROM SDInvoice I INNER JOIN VDVoucher V ON V.IDPartner=I.IDPartner" & vbNewLine & _
                    "	INNER JOIN VDVoucherRow R ON V.ID=R.IDVDVoucher" & vbNewLine & _
                    "WHERE " & Filter & " AND R.IsOutgo=0 AND V.DocDate<=I.DocDate" & vbNewLine & _
                    "	AND NOT EXISTS (SELECT * FROM VPIBalanceDoc X WHERE X.IDVPIBalance=" & ID & " and I.ID=X.IDSDInvoice AND R.IDSourceDoc=X.IDSourceDoc)" & vbNewLine & _
                    "	AND (V.DocDate>=DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate))" & vbNewLine & _
                    "		OR (V.DocState<>N'F' AND NOT EXISTS(SELECT * FROM SDInvoice X WHERE X.ID=R.IDSourceDoc AND X.DocDate<=DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate))))" & vbNewLine & _
                    "		OR (V.DocState=N'F' AND EXISTS(SELECT * FROM VDVoucherRow X INNER JOIN GDocument Y ON Y.ID=X.IDVDVoucher WHERE V.ID=X.IDSourceDoc AND Y.DocDate>DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate)))" & vbNewLine & _
                    "			AND NOT EXISTS(SELECT * FROM L_SDInvoice X WHERE X.IDRef=R.IDSourceDoc)))" & vbNewLine & _
                    "	AND NOT EXISTS (SELECT * FROM L_VDVoucher X WHERE X.IDRef=R.IDSourceDoc AND X.IsOutgo=1)" & vbNewLine & _
                    "GROUP BY I.ID, V.ID, I.IDPartner, I.DocDate, V.DocDate, V.DocName, R.IsOutgo, V.DocState" & vbNewLine & _
                    "	, case when V.DocDate<DATEADD(m,-1,DATEADD(d,1-DAY(I.DocDate),I.DocDate)) then 'B' else case when V.DocDate<DATEADD(d,1-DAY(I.DocDate),I.DocDate) then 'P' else case when V.DocDate=DATEADD(d,-1,I.DocDate) then 'L' else 'C' end end end", SQLExecuteEnum.seNoTimeout)

            ' Step five handles each step-four bank or cash row, which has DocName VDBank or
            ' VDCash and IDSourceDoc NULL. Every VDBalanceDoc voucher row that pays such a row on
            ' or before the invoice date is added with all amounts negated, unless this invoice
            ' already has a row with that source document as IDSourceDoc. The negative amounts
            ' reduce the voucher totals that the summary sums.
            mSAFConnect.ExecuteSQL("INSERT INTO VPIBalanceDoc (IDVPIBalance, IDSDInvoice, IDGDocument, IDSourceDoc, IDGRCompany, InvoiceDate, DocDate, DocName, IsOutgo, DocState" & vbNewLine & _
                "	, VAmount, VAmountBase, VAmountRef" & vbNewLine & _
                "	, PaidPAmount, PaidPAmountBase, PaidPAmountRef" & vbNewLine & _
                "	, Type)" & vbNewLine & _
                "SELECT " & ID & ", T.IDSDInvoice, V.ID, R.IDSourceDoc, T.IDGRCompany, T.InvoiceDate, V.DocDate, V.DocName, R.IsOutgo, V.DocState" & vbNewLine & _
                "	, -R.DocAmount" & vbNewLine & _
                "	, -(R.AmountBase+R.ApproxDifferenceBase-R.PAmountBase+case when R.IsOutgo=1 then R.RateDiffProfit-R.RateDiffLoss else R.RateDiffLoss-R.RateDiffProfit end)" & vbNewLine & _
                "	, -(R.AmountRef+R.ApproxDifferenceRef-R.PAmountRef+case when R.IsOutgo=1 then R.RateDiffProfitRef-R.RateDiffLossRef else R.RateDiffLossRef-R.RateDiffProfitRef end)" & vbNewLine & _
                "	, -R.PAmount, -R.PAmountBase, -R.PAmountRef" & vbNewLine & _
                "	, case when V.DocDate<DATEADD(m,-1,DATEADD(d,1-DAY(T.InvoiceDate),T.InvoiceDate)) then 'B' else case when V.DocDate<DATEADD(d,1-DAY(T.InvoiceDate),T.InvoiceDate) then 'P' else case when V.DocDate=DATEADD(d,-1,T.InvoiceDate) then 'L' else 'C' end end end" & vbNewLine & _
                "FROM VPIBalanceDoc T INNER JOIN VDVoucherRow R ON T.IDGDocument=R.IDSourceDoc" & vbNewLine & _
                "	INNER JOIN GDocument V ON V.ID=R.IDVDVoucher" & vbNewLine & _
                "WHERE T.IDVPIBalance=" & ID & " AND V.DocDate<=T.InvoiceDate and T.IDSourceDoc is null" & vbNewLine & _
                "	AND NOT EXISTS (SELECT * FROM VPIBalanceDoc X WHERE X.IDVPIBalance=" & ID & " and T.IDSDInvoice=X.IDSDInvoice AND R.IDSourceDoc=X.IDSourceDoc)" & vbNewLine & _
                "	AND V.DocName=N'VDBalanceDoc' AND (T.DocName=N'VDBank' OR T.DocName=N'VDCash')", SQLExecuteEnum.seNoTimeout)

            ' Penalties are computed only when the header's ComputePenalties flag is set.
            ' CountFineExaction is then read once for the whole run from the user's options.
            If VPIBalance.Field("ComputePenalties") Then
                CountFineExaction = mSAFConnect.GetUserOption(0, "SDInvoice", "CountFineExaction", 0, False)

                ' Selects the penalty-bearing rows. Only step-two rows carry a PromptDate and
                ' PenaltyPercent, while marker rows fail Amount>0 and voucher rows have no Amount.
                ' PeriodBegin is the first of the month before InvoiceDate and PeriodEnd the first
                ' of InvoiceDate's month, the same boundaries the Type rule uses.
                Dim SDInvoices As ISAFObject = mSAFConnect.Parent.InitObject("SELECT ID, IDSDInvoice, IDGDocument, InvoiceDate, DocDate, PromptDate, PenaltyPercent, Amount, AmountBase, AmountRef, Type" & vbNewLine & _
                            "	, DATEADD(m,-1,DATEADD(d,1-DAY(InvoiceDate),InvoiceDate)) AS PeriodBegin, DATEADD(d,1-DAY(InvoiceDate),InvoiceDate) AS PeriodEnd" & vbNewLine & _
                        "FROM VPIBalanceDoc" & vbNewLine & _
                        "WHERE IDVPIBalance=" & ID & " AND cast(PromptDate as int)>2 AND PenaltyPercent>0 AND Amount>0" _
                    , "", "", "", SAFRecordSetType.ssDynamic)
                ' An empty set of VPIBalancePenalty, to add the penalty rows to.
                Dim Penalties As ISAFObject = mSAFConnect.Parent.InitObject("VPIBalancePenalty", "", "0=1", "", SAFRecordSetType.ssDynamic)

                With SDInvoices
                    Do Until .EOF
                        ' Each invoice starts with its full document amount due, and the timeline
                        ' loop reduces it by each date's payments.
                        AmountLeft = .Field("Amount")
                        AmountBaseLeft = .Field("AmountBase")
                        AmountRefLeft = .Field("AmountRef")
                        PromptDate = .Field("PromptDate")
                        PenaltyPercent = .Field("PenaltyPercent")
                        InvoiceDate = .Field("InvoiceDate")

                        ' PrevDate and ProcessPenaltyDate restart at the OLE Automation zero date.
                        ' The first SDInvoiceRowPenalty lookup therefore takes every EndPeriod up
                        ' to the first timeline date.
                        PrevDate = Date.FromOADate(0)
                        ProcessPenaltyDate = Date.FromOADate(0)
                        ' Every segment amount and bucket total is reset here, so one invoice's
                        ' penalties never carry into the next.
                        bAmount = 0
                        bAmountBase = 0
                        bAmountRef = 0
                        BPAmount = 0
                        BPAmountBase = 0
                        BPAmountRef = 0
                        InvoiceAmount = 0
                        InvoiceAmountBase = 0
                        InvoiceAmountRef = 0
                        PAmount = 0
                        PAmountBase = 0
                        PAmountRef = 0
                        LPAmount = 0
                        LPAmountBase = 0
                        LPAmountRef = 0

                        ' Builds the timeline for one invoice. It takes every payment row that
                        ' names this invoice as its source, summed per date, and adds four
                        ' zero-amount marker dates: the day before PeriodBegin, the day before
                        ' PeriodEnd, the day before the invoice and the invoice date itself. The
                        ' markers split the penalty at each period boundary even when no payment
                        ' falls there. GROUP BY merges a payment with a marker on the same date,
                        ' and MAX(A.ID) then keeps the real row ID because markers carry 0. The
                        ' penalty paid on a date is the sum of the payment rows' PaidPAmount.
                        Dim VPIBalanceRows As ISAFObject = mSAFConnect.Parent.InitObject("SELECT MAX(A.ID) AS ID, MAX(A.IDGDocument), SUM(A.VAmount) AS VAmount, SUM(A.VAmountBase) AS VAmountBase, SUM(A.VAmountRef) AS VAmountRef, A.VDate, SUM(A.PaidPAmount) AS PaidPAmount, SUM(A.PaidPAmountBase) AS PaidPAmountBase, SUM(A.PaidPAmountRef) AS PaidPAmountRef" & vbNewLine & _
                                "FROM (SELECT ID, IDGDocument, VAmount, VAmountBase, VAmountRef, DocDate AS VDate, PaidPAmount, PaidPAmountBase, PaidPAmountRef" & vbNewLine & _
                                    "		FROM VPIBalanceDoc" & vbNewLine & _
                                    "		WHERE IDVPIBalance=" & ID & " AND IDSDInvoice=" & .Field("IDSDInvoice") & " AND IDSourceDoc=" & .Field("IDGDocument") & vbNewLine & _
                                    "		UNION ALL SELECT 0, 0, 0, 0, 0, " & SQLDate(CDate(.Field("PeriodBegin")).AddDays(-1), False, False) & " AS VDate, 0, 0, 0" & vbNewLine & _
                                    "		FROM VPIBalance WHERE ID=" & ID & vbNewLine & _
                                    "		UNION ALL SELECT 0, 0, 0, 0, 0, " & SQLDate(CDate(.Field("PeriodEnd")).AddDays(-1), False, False) & " AS VDate, 0, 0, 0" & vbNewLine & _
                                    "		FROM VPIBalance WHERE ID=" & ID & vbNewLine & _
                                    "		UNION ALL SELECT 0, 0, 0, 0, 0, " & SQLDate(InvoiceDate.AddDays(-1), False, False) & " AS VDate, 0, 0, 0" & vbNewLine & _
                                    "		FROM VPIBalance WHERE ID=" & ID & vbNewLine & _
                                    "		UNION ALL SELECT 0, 0, 0, 0, 0, " & SQLDate(InvoiceDate, False, False) & " AS VDate, 0, 0, 0" & vbNewLine & _
                                    "		FROM VPIBalance WHERE ID=" & ID & _
                                    ") A" & vbNewLine & _
                                "GROUP BY A.VDate" & vbNewLine & _
                                "ORDER BY A.VDate" _
                            , "", "", "", SAFRecordSetType.ssStatic)

                        ' Stops at the end of the timeline or once nothing of the document
                        ' balance is due, so an overpaid balance is never charged.
                        Do Until VPIBalanceRows.EOF Or AmountLeft <= 0
                            ' The current timeline date closes the segment that started at
                            ' PromptDate.
                            PrevDate = VPIBalanceRows.Field("VDate")

                            ' The payments of this date are applied only after this segment is
                            ' charged, at the bottom of the loop.
                            VoucherAmount = VPIBalanceRows.Field("VAmount")
                            VoucherAmountBase = VPIBalanceRows.Field("VAmountBase")
                            VoucherAmountRef = VPIBalanceRows.Field("VAmountRef")

                            ' With CountFineExaction on, aAmount is the penalty already recorded
                            ' in SDInvoiceRowPenalty for this document with EndPeriod from
                            ' ProcessPenaltyDate up to PrevDate. That amount is subtracted from
                            ' this segment's computed penalty.
                            If CountFineExaction Then
                                ' Timeline dates are unique and ascending, so each new date passes
                                ' this test and each lookup covers a range not yet read.
                                If PrevDate >= ProcessPenaltyDate Then
                                    Dim BalancePenalty As ISAFObject = mSAFConnect.Parent.InitObject("SELECT SUM(Amount) AS A, SUM(AmountBase) AS ABase, SUM(AmountRef) AS ARef, MAX(EndPeriod) AS EndPenalty" & vbNewLine & _
                                                "FROM SDInvoiceRowPenalty" & vbNewLine & _
                                                "WHERE IDSourceDoc=" & .Field("IDGDocument") & vbNewLine & _
                                            "	AND EndPeriod BETWEEN " & SQLDate(ProcessPenaltyDate, False, False) & " AND " & SQLDate(PrevDate, False, False) _
                                            , "", "", "", SAFRecordSetType.ssDynamic)

                                    If Not BalancePenalty.EOF Then
                                        aAmount = BalancePenalty.Field("A")
                                        aAmountBase = BalancePenalty.Field("ABase")
                                        aAmountRef = BalancePenalty.Field("ARef")
                                    End If
                                    BalancePenalty = Nothing
                                    ' The next lookup starts the day after PrevDate, so adjacent
                                    ' ranges never overlap and no recorded penalty is counted in
                                    ' two segments.
                                    ProcessPenaltyDate = PrevDate.AddDays(1)
                                End If
                            Else
                                ' Without fine exaction nothing is deducted from the computed
                                ' penalties.
                                aAmount = 0
                                aAmountBase = 0
                                aAmountRef = 0
                            End If

                            ' A penalty accrues only for a segment ending after PromptDate.
                            ' ComputePenalty is called once for each of the three amount columns.
                            ' Each call gets the remaining balance, the segment end PrevDate, its
                            ' start PromptDate and the percent.
                            If PrevDate > PromptDate Then
                                bAmount = ComputePenalty(AmountLeft, PrevDate, PromptDate, PenaltyPercent, 0, Nothing)
                                bAmountBase = ComputePenalty(AmountBaseLeft, PrevDate, PromptDate, PenaltyPercent, 0, Nothing)
                                bAmountRef = ComputePenalty(AmountRefLeft, PrevDate, PromptDate, PenaltyPercent, 0, Nothing)
                            Else
                                bAmount = 0
                                bAmountBase = 0
                                bAmountRef = 0
                            End If

                            ' The segment's net penalty goes to one bucket chosen by its end date.
                            ' Before PeriodBegin it goes to BP, within the previous month to the
                            ' bucket later written as PPAmount, from PeriodEnd up to two days
                            ' before the invoice to P, and otherwise to LP. For an invoice on the
                            ' 15th, a segment ending the 13th is P and one ending the 14th is LP.
                            If PrevDate < CDate(.Field("PeriodBegin")) Then
                                BPAmount = BPAmount + bAmount - aAmount
                                BPAmountBase = BPAmountBase + bAmountBase - aAmountBase
                                BPAmountRef = BPAmountRef + bAmountRef - aAmountRef
                            ElseIf PrevDate >= CDate(.Field("PeriodBegin")) And PrevDate < CDate(.Field("PeriodEnd")) Then
                                InvoiceAmount = InvoiceAmount + bAmount - aAmount
                                InvoiceAmountBase = InvoiceAmountBase + bAmountBase - aAmountBase
                                InvoiceAmountRef = InvoiceAmountRef + bAmountRef - aAmountRef
                            ElseIf PrevDate >= CDate(.Field("PeriodEnd")) And PrevDate < CDate(.Field("InvoiceDate")).AddDays(-1) Then
                                PAmount = PAmount + bAmount - aAmount
                                PAmountBase = PAmountBase + bAmountBase - aAmountBase
                                PAmountRef = PAmountRef + bAmountRef - aAmountRef
                            Else
                                LPAmount = LPAmount + bAmount - aAmount
                                LPAmountBase = LPAmountBase + bAmountBase - aAmountBase
                                LPAmountRef = LPAmountRef + bAmountRef - aAmountRef
                            End If

                            ' Each charged segment gets its VPIBalancePenalty row: the days from
                            ' PromptDate to PrevDate, the balance due in them, the penalty, the
                            ' penalty paid on PrevDate, and as Amount what the segment adds to the
                            ' bucket (the penalty less any already charged).
                            If PrevDate > PromptDate Then
                                Penalties.AddNew()
                                Penalties.Field("IDVPIBalance") = ID
                                Penalties.Field("IDVPIBalanceDoc") = .Field("ID")
                                Penalties.Field("BeginPeriod") = PromptDate
                                Penalties.Field("EndPeriod") = PrevDate
                                Penalties.Field("VoucherDate") = PrevDate
                                Penalties.Field("DueAmount") = AmountLeft
                                Penalties.Field("DueAmountBase") = AmountBaseLeft
                                Penalties.Field("DueAmountRef") = AmountRefLeft
                                Penalties.Field("PAmount") = bAmount
                                Penalties.Field("PAmountBase") = bAmountBase
                                Penalties.Field("PAmountRef") = bAmountRef
                                Penalties.Field("PaidPAmount") = VPIBalanceRows.Field("PaidPAmount")
                                Penalties.Field("PaidPAmountBase") = VPIBalanceRows.Field("PaidPAmountBase")
                                Penalties.Field("PaidPAmountRef") = VPIBalanceRows.Field("PaidPAmountRef")
                                Penalties.Field("Amount") = bAmount - aAmount
                                Penalties.Field("AmountBase") = bAmountBase - aAmountBase
                                Penalties.Field("AmountRef") = bAmountRef - aAmountRef
                                Penalties.Update()
                            End If

                            ' Only a real payment row has a nonzero ID, since markers carry 0.
                            ' That VPIBalanceDoc row records the segment it closed as PenaltyBegin
                            ' and PenaltyEnd.
                            If CInt(VPIBalanceRows.Field("ID")) <> 0 Then
                                mSAFConnect.ExecuteSQL("UPDATE VPIBalanceDoc" & vbNewLine & _
                                        "SET PenaltyBegin=" & SQLDate(PromptDate, False, False) & ", PenaltyEnd=" & SQLDate(PrevDate, False, False) & vbNewLine & _
                                        "WHERE ID=" & VPIBalanceRows.Field("ID"), _
                                    SQLExecuteEnum.seDefault)
                            End If

                            ' The next segment starts where this one ended. Comparing rounded OA
                            ' day numbers means PromptDate only ever moves forward, so dates on or
                            ' before the due date never start a segment.
                            If CLng(PrevDate.ToOADate) > CLng(PromptDate.ToOADate) Then PromptDate = PrevDate

                            If Not VPIBalanceRows.EOF Then
                                ' Payments reduce the balance only after their own date's segment
                                ' is charged. For 1000 due and 400 paid on the first charged date,
                                ' that segment is charged on 1000 and the next on 600. Once the
                                ' balance reaches 0 or less, the loop ends.
                                AmountLeft = AmountLeft - VoucherAmount
                                AmountBaseLeft = AmountBaseLeft - VoucherAmountBase
                                AmountRefLeft = AmountRefLeft - VoucherAmountRef
                            End If
                            VPIBalanceRows.NextRec()
                        Loop

                        ' Bucket totals are written to the invoice's VPIBalanceDoc row, rounded to
                        ' 2 places, only when at least one bucket is positive. CPAmount is P plus
                        ' LP, so the current-period column includes the last two days.
                        If BPAmount > 0 Or InvoiceAmount > 0 Or PAmount > 0 Or LPAmount > 0 Then
                            mSAFConnect.ExecuteSQL("UPDATE VPIBalanceDoc" & vbNewLine & _
                                    "SET BPAmount=" & SQLDouble(CDbl(Round(BPAmount, 2))) & ", BPAmountBase=" & SQLDouble(CDbl(Round(BPAmountBase, 2))) & ", BPAmountRef=" & SQLDouble(CDbl(Round(BPAmountRef, 2))) & vbNewLine & _
                                        "	, PPAmount=" & SQLDouble(CDbl(Round(InvoiceAmount, 2))) & ", PPAmountBase=" & SQLDouble(CDbl(Round(InvoiceAmountBase, 2))) & ", PPAmountRef=" & SQLDouble(CDbl(Round(InvoiceAmountRef, 2))) & vbNewLine & _
                                        "	, LPAmount=" & SQLDouble(CDbl(Round(LPAmount, 2))) & ", LPAmountBase=" & SQLDouble(CDbl(Round(LPAmountBase, 2))) & ", LPAmountRef=" & SQLDouble(CDbl(Round(LPAmountRef, 2))) & vbNewLine & _
                                        "	, CPAmount=" & SQLDouble(CDbl(Round(PAmount + LPAmount, 2))) & ", CPAmountBase=" & SQLDouble(CDbl(Round(PAmountBase + LPAmountBase, 2))) & ", CPAmountRef=" & SQLDouble(CDbl(Round(PAmountRef + LPAmountRef, 2))) & vbNewLine & _
                                    "WHERE ID=" & .Field("ID") _
                                , SQLExecuteEnum.seDefault)

                        End If
                        .NextRec()
                    Loop
                End With

                SDInvoices = Nothing
            End If

            ' Writes one summary row per invoice and partner; IDGDocument here stores the
            ' IDSDInvoice. Prev* sums the B and P rows, Last* the L rows, and the unprefixed
            ' columns the L and C rows together, each with its penalty bucket. This must follow
            ' the penalty loop, which fills BPAmount, PPAmount, LPAmount and CPAmount; a bucket
            ' it never wrote (ComputePenalties off) counts as 0.
            mSAFConnect.ExecuteSQL("INSERT INTO VPIBalanceRow (IDVPIBalance, IDGDocument, IDGRCompany" & vbNewLine & _
                                            "	, PrevBAmount, PrevBAmountBase, PrevBAmountRef" & vbNewLine & _
                                            "	, PrevIAmount, PrevIAmountBase, PrevIAmountRef, PrevPAmount, PrevPAmountBase, PrevPAmountRef, PrevVAmount, PrevVAmountBase, PrevVAmountRef" & vbNewLine & _
                                            "	, LastIAmount, LastIAmountBase, LastIAmountRef, LastPAmount, LastPAmountBase, LastPAmountRef, LastVAmount, LastVAmountBase, LastVAmountRef" & vbNewLine & _
                                            "	, IAmount, IAmountBase, IAmountRef, PAmount, PAmountBase, PAmountRef, VAmount, VAmountBase, VAmountRef)" & vbNewLine & _
                                            "SELECT " & ID & ", T.IDSDInvoice, T.IDGRCompany" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'B' then T.Amount else 0 end)+SUM(ISNULL(T.BPAmount,0))-SUM(case when T.Type=N'B' then T.VAmount else 0 end)" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'B' then T.AmountBase else 0 end)+SUM(ISNULL(T.BPAmountBase,0))-SUM(case when T.Type=N'B' then T.VAmountBase else 0 end)" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'B' then T.AmountRef else 0 end)+SUM(ISNULL(T.BPAmountRef,0))-SUM(case when T.Type=N'B' then T.VAmountRef else 0 end)" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'P' then T.Amount else 0 end), SUM(case when T.Type=N'P' then T.AmountBase else 0 end), SUM(case when T.Type=N'P' then T.AmountRef else 0 end)" & vbNewLine & _
                                            "	, SUM(ISNULL(T.PPAmount,0)), SUM(ISNULL(T.PPAmountBase,0)), SUM(ISNULL(T.PPAmountRef,0))" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'P' then T.VAmount else 0 end), SUM(case when T.Type=N'P' then T.VAmountBase else 0 end), SUM(case when T.Type=N'P' then T.VAmountRef else 0 end)" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'L' then T.Amount else 0 end), SUM(case when T.Type=N'L' then T.AmountBase else 0 end), SUM(case when T.Type=N'L' then T.AmountRef else 0 end)" & vbNewLine & _
                                            "	, SUM(ISNULL(T.LPAmount,0)), SUM(ISNULL(T.LPAmountBase,0)), SUM(ISNULL(T.LPAmountRef,0))" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'L' then T.VAmount else 0 end), SUM(case when T.Type=N'L' then T.VAmountBase else 0 end), SUM(case when T.Type=N'L' then T.VAmountRef else 0 end)" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'L' or T.Type=N'C' then T.Amount else 0 end), SUM(case when T.Type=N'L' or T.Type=N'C' then T.AmountBase else 0 end), SUM(case when T.Type=N'L' or T.Type=N'C' then T.AmountRef else 0 end)" & vbNewLine & _
                                            "	, SUM(ISNULL(T.CPAmount,0)), SUM(ISNULL(T.CPAmountBase,0)), SUM(ISNULL(T.CPAmountRef,0))" & vbNewLine & _
                                            "	, SUM(case when T.Type=N'L' or T.Type=N'C' then T.VAmount else 0 end), SUM(case when T.Type=N'L' or T.Type=N'C' then T.VAmountBase else 0 end), SUM(case when T.Type=N'L' or T.Type=N'C' then T.VAmountRef else 0 end)" & vbNewLine & _
                                            "FROM VPIBalanceDoc T" & vbNewLine & _
                                            "WHERE T.IDVPIBalance=" & ID & vbNewLine & _
                                            "GROUP BY T.IDSDInvoice, T.IDGRCompany, T.InvoiceDate" _
            , SQLExecuteEnum.seNoTimeout)

            ' Links each VPIBalanceDoc row of this report to the summary row of its invoice and
            ' company. The match uses IDSDInvoice because the summary stores it in IDGDocument.
            ' The copies added in the last step take over this link.
            mSAFConnect.ExecuteSQL("UPDATE D" & vbNewLine & _
                "SET IDVPIBalanceRow=R.ID" & vbNewLine & _
                "from VPIBalanceRow R, VPIBalanceDoc D" & vbNewLine & _
                "WHERE R.IDVPIBalance=" & ID & " AND D.IDVPIBalance=" & ID & vbNewLine & _
                "	AND R.IDGRCompany=D.IDGRCompany AND R.IDGDocument=D.IDSDInvoice", _
            SQLExecuteEnum.seNoTimeout)


            ' Derives the balances from the summed columns. BAmount is the opening balance:
            ' earlier and previous-month amounts plus their penalties, less payments. FAmount adds
            ' the current period, and LastFAmount is FAmount without the last-day movements. For
            ' example, PrevB 100, PrevI 50, PrevP 5 and PrevV 30 give BAmount 125. Adding IAmount
            ' 200, PAmount 10 and VAmount 60 gives FAmount 275, and LastI 20, LastP 0 and LastV 15
            ' then give LastFAmount 270.
            mSAFConnect.ExecuteSQL("UPDATE VPIBalanceRow" & vbNewLine & _
                            "SET BAmount=PrevBAmount+PrevIAmount+PrevPAmount-PrevVAmount" & vbNewLine & _
                                "	, BAmountBase=PrevBAmountBase+PrevIAmountBase+PrevPAmountBase-PrevVAmountBase" & vbNewLine & _
                                "	, BAmountRef=PrevBAmountRef+PrevIAmountRef+PrevPAmountRef-PrevVAmountRef" & vbNewLine & _
                                "	, FAmount=PrevBAmount+PrevIAmount+PrevPAmount-PrevVAmount+IAmount+PAmount-VAmount" & vbNewLine & _
                                "	, FAmountBase=PrevBAmountBase+PrevIAmountBase+PrevPAmountBase-PrevVAmountBase+IAmountBase+PAmountBase-VAmountBase" & vbNewLine & _
                                "	, FAmountRef=PrevBAmountRef+PrevIAmountRef+PrevPAmountRef-PrevVAmountRef+IAmountRef+PAmountRef-VAmountRef" & vbNewLine & _
                                "	, LastFAmount=PrevBAmount+PrevIAmount+PrevPAmount-PrevVAmount+IAmount+PAmount-VAmount-LastIAmount-LastPAmount+LastVAmount" & vbNewLine & _
                                "	, LastFAmountBase=PrevBAmountBase+PrevIAmountBase+PrevPAmountBase-PrevVAmountBase+IAmountBase+PAmountBase-VAmountBase-LastIAmountBase-LastPAmountBase+LastVAmountBase" & vbNewLine & _
                                "	, LastFAmountRef=PrevBAmountRef+PrevIAmountRef+PrevPAmountRef-PrevVAmountRef+IAmountRef+PAmountRef-VAmountRef-LastIAmountRef-LastPAmountRef+LastVAmountRef" & vbNewLine & _
                            "WHERE IDVPIBalance=" & ID _
                , SQLExecuteEnum.seNoTimeout)

            ' Duplicates each earlier-period (B or P) bank or cash row whose paid document is a
            ' current-period (C) invoice row of the same invoice, marking the copy with SYS_FLAGS
            ' 1. It runs after the summary rows are built and linked, so the copies keep their
            ' IDVPIBalanceRow but add nothing to the stored totals. IDSourceDoc and the penalty
            ' columns are not copied.
            mSAFConnect.ExecuteSQL("insert into VPIBalanceDoc (SYS_FLAGS, InvoiceDate, DocDate, VAmount, VAmountBase, VAmountRef, DocName, IsOutgo, Type" & vbNewLine & _
                            "	, IDVPIBalanceRow, IDGDocument, IDVPIBalance, IDGRCompany, IDSDInvoice)" & vbNewLine & _
                            "select 1, A.InvoiceDate, A.DocDate, A.VAmount, A.VAmountBase, A.VAmountRef, A.DocName, A.IsOutgo, A.Type" & vbNewLine & _
                                "	, A.IDVPIBalanceRow, A.IDGDocument, A.IDVPIBalance, A.IDGRCompany, A.IDSDInvoice" & vbNewLine & _
                            "from VPIBalanceDoc A" & vbNewLine & _
                            "where A.IDVPIBalance=" & ID & " and (A.DocName=N'VDBank' or A.DocName=N'VDCash')" & vbNewLine & _
                            "	and A.Type<>'C' and A.Type<>'L'" & vbNewLine & _
                            "	and exists(select * from VPIBalanceDoc X where A.IDVPIBalance=X.IDVPIBalance and A.IDSDInvoice=X.IDSDInvoice and A.IDSourceDoc=X.IDGDocument and X.DocName=N'SDInvoice' and X.Type=N'C')" _
                , SQLExecuteEnum.seNoTimeout)

        End With

' Every early exit jumps here, and the result is still Nothing.
Exit_Renamed:
    End Function

    ''' <summary>
    ''' Passes pParams to SwitchCurFields for each of the three child tables, limited to this ID's
    ''' rows.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
        ' Errors are ignored, so a failure on one table does not stop the calls for the others.
        On Error Resume Next
        Dim ID As Integer = ParamsValue(pParams, "ID", "1")
        SwitchCurFields(mSAFConnect, "VPIBalanceRow", pParams, "IDVPIBalance=" & ID)
        SwitchCurFields(mSAFConnect, "VPIBalanceDoc", pParams, "IDVPIBalance=" & ID)
        SwitchCurFields(mSAFConnect, "VPIBalancePenalty", pParams, "IDVPIBalance=" & ID)
    End Function

    ''' <summary>
    ''' Single entry point for the named commands of this object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Without params a fresh set is made, and the ID is stored only for a nonzero pID. A call
        ' with neither leaves MakeReport with no ID, so it returns at once.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If

        ' Option Compare Text makes these names match regardless of case. Any other name is passed
        ' on to mData.Execute with pID dropped to 0.
        Select Case name
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case "MakeReport"
                Return MakeReport(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Defines the VPIBalance schema on mData: key and system fields, hidden fields holding the
    ''' report parameters, protected links to the user and category, and table fields for the three
    ''' child collections. The query of the wrapped object is set last.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields
        Dim Field As ISAFField

        Fields = mData.Fields
        ' Clearing first keeps a repeated call from adding each field twice.
        Fields.Clear()

        Field = Fields.newField
        With Field
            .Name = "ID"
            .FType = SAFDataType.Numeric
            .Attributes(ISAFFieldAttributeEnum.sfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sfReadOnly) = True
            .IndexType = IndexTypeEnum.ssIndPrimary
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.sfReadOnly) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' Comma-separated invoice IDs that MakeReport turns into its IN filter.
            .Name = "SDINVOICEIDS"
            .FType = SAFDataType.Memo
            .Attributes(ISAFFieldAttributeEnum.sfInvisible) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "MONTHCOUNT"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.sfInvisible) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRCOMPANYIDS"
            .FType = SAFDataType.Memo
            .Attributes(ISAFFieldAttributeEnum.sfInvisible) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "ENDDATE"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.sfInvisible) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' Flag that MakeReport reads to decide whether penalties are computed.
            .Name = "COMPUTEPENALTIES"
            .FType = SAFDataType.Logical
            .Attributes(ISAFFieldAttributeEnum.sfInvisible) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "BEGINDATE"
            .FType = SAFDataType.DateTime
            .Attributes(ISAFFieldAttributeEnum.sfInvisible) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.Numeric
            .Attributes(ISAFFieldAttributeEnum.sfReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.sfProtected) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDGRCOMPANYCAT"
            .FType = SAFDataType.Numeric
            .Attributes(ISAFFieldAttributeEnum.sfReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.sfProtected) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDSAFShortCut"
            .FType = SAFDataType.Numeric
            .Attributes(ISAFFieldAttributeEnum.sfReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.sfProtected) = True
            .IndexType = IndexTypeEnum.ssIndYes
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "IDSAFForms"
            .FType = SAFDataType.Numeric
            .Attributes(ISAFFieldAttributeEnum.sfReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.sfProtected) = True
            .IndexType = IndexTypeEnum.ssIndYes
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "CurrencyMode"
            .FType = SAFDataType.String
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.sfInvisible) = True
        End With

        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' Child collection of summary rows, selected by IDVPIBALANCE against this record's ID
            ' through the link property. laHierarchy is set only on this collection, not on the
            ' document and penalty collections.
            .Name = "VPIBALANCEROW"
            .FType = SAFDataType.Table
            .LinkObject = "VPIBALANCEROW"
            .LinkAttributes = LinkAttributeEnum.laFilterMembers + LinkAttributeEnum.laHierarchy
            .LinkQuery = "IDVPIBALANCE=<?>"
            With .LinkProperty
                .Name = "IDVPIBALANCE"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            ' Single linked user record, looked up by ID from IDSAFUSER.
            .Name = "SAFUSER"
            .FType = SAFDataType.Table
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.laMemberQuery
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "GRCOMPANYCAT"
            .FType = SAFDataType.Table
            .LinkObject = "GRCOMPANYCAT"
            .LinkAttributes = LinkAttributeEnum.laMemberQuery
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANYCAT"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "VPIBALANCEDOC"
            .FType = SAFDataType.Table
            .LinkObject = "VPIBALANCEDOC"
            .LinkAttributes = LinkAttributeEnum.laFilterMembers
            .LinkQuery = "IDVPIBALANCE=<?>"
            With .LinkProperty
                .Name = "IDVPIBALANCE"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        Field = Fields.newField
        With Field
            .Name = "VPIBALANCEPENALTY"
            .FType = SAFDataType.Table
            .LinkObject = "VPIBALANCEPENALTY"
            .LinkAttributes = LinkAttributeEnum.laFilterMembers
            .LinkQuery = "IDVPIBALANCE=<?>"
            With .LinkProperty
                .Name = "IDVPIBALANCE"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        ' The wrapped object's records come from the whole VPIBALANCE table.
        mData.Query = "SELECT * FROM VPIBALANCE"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "VPIBalance"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim vAddNew As Boolean
        vAddNew = mData.AddNew
        ISAFObject_AddNew = vAddNew
    End Function

    ''' <summary>
    ''' CheckIDFields runs on mData before every save, and the save result is then returned as is.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim vUpdate As Boolean

        CheckIDFields(mData)
        vUpdate = mData.Update

        ISAFObject_Update = vUpdate

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.ssSeekDown) As Boolean Implements ISAFObject.Find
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
    ''' Reads go straight to mData. On writes, object references go through the property setter and
    ''' other values use let_Field. A dotted name such as "SAFUSER.Name" writes the part after the
    ''' first dot on the linked object named before it.
    ''' </summary>
    Private Property ISAFObject_let_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Dependency handling on mData is switched off before writing through a linked
                    ' object.
                    mData.let_Attributes(ISAFObjectAttributeEnum.soDisableDependancies, True)
                    Dim vIndex As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim linkedObj As ISAFObject = mData.Field(Left(pIndex, vIndex - 1))
                    linkedObj.Field(Mid(pIndex, vIndex + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
    ''' Returns mData's validity. On failure the error text is saved for the soErrorInfo attribute.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim retV As Boolean
            retV = mData.IsValid
            If Not retV Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.soErrorInfo)
                ISAFObject_IsValid = False
                Exit Property
            End If
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If
            ISAFObject_IsValid = retV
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
    ''' Answers some attributes itself and passes every other index to mData.
    ''' </summary>
    Private Property ISAFObject_let_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Default member settings name ID as both the clustered and the primary key.
                Case ISAFObjectAttributeEnum.soMemberDefaultValues
                    Dim Params As ISAFParams
                    Params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(Params, "Clustered") = "ID"
                    ParamsValue(Params, "Primary") = "ID"
                    Return Params
                ' Holds one row per child table, each with the table name, its parent-key field
                ' and False in the third column.
                Case ISAFObjectAttributeEnum.soMembers
                    Const vDefMembers As Integer = 2
                    Const cnMembers As Integer = 3
                    ' VB array bounds are inclusive, so this is a 3 by 3 array.
                    Dim retV(cnMembers - 1, vDefMembers) As Object
                    retV(0, 0) = "VPIBalanceRow"
                    retV(0, 1) = "IDVPIBALANCE"
                    retV(0, 2) = False
                    retV(1, 0) = "VPIBalanceDoc"
                    retV(1, 1) = "IDVPIBALANCE"
                    retV(1, 2) = False
                    retV(2, 0) = "VPIBalancePenalty"
                    retV(2, 1) = "IDVPIBALANCE"
                    retV(2, 2) = False
                    Return retV
                Case ISAFObjectAttributeEnum.soErrorInfo
                    Return mErrorDescription
                ' Error code and validation failure are always reported as False, whatever mData
                ' holds.
                Case ISAFObjectAttributeEnum.soErrorCode
                    Return False
                Case ISAFObjectAttributeEnum.soValidationFailed
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Object values go through the property setter, while scalars and strings go through
            ' let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the connection creates and configures mData only the first time. Later assignments
    ''' change only mSAFConnect, and mData keeps the connection it got first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields works on mData, so it runs only after mData is created and connected.
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
