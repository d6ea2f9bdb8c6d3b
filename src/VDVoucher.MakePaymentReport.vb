Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class VDVoucher

    ''' <summary>
    ''' Fills the detail tables of the report header in Params("Obj") (VPInvoicesMadeOut,
    ''' VPBalanceDebt, VPSettlements) for the header Params("ID", "1"), as of its EndDate (today
    ''' when it has none). Document rows: the sales and purchase invoices (DocType SDInvoice /
    ''' PDInvoice) within the header's filters, open ones, or all with ShowPaidInvoices; with
    ''' prepayments, the vouchers that were made before any invoice they pay (DocType Income /
    ''' Outgo), Amount and TotalAmount being what of them is still unused at EndDate. Amount is the
    ''' document's, Paid what voucher rows dated up to EndDate paid of it, Due the rest; PAmount the
    ''' penalty, Total = Amount + PAmount. DueTotalAmount is the partner's balance: negative for
    ''' purchase invoices and Income. Voucher rows: the rows paying the listed invoices. Penalty
    ''' rows (VPInvoicesMadeOut with ComputePenalties): one per period between payments.
    ''' </summary>
    Private Function MakePaymentReport(ByRef Params As ISAFParams) As Object
        Dim Obj As ISAFObject = ParamsValue(Params, "Obj")
        Dim ID As Integer = ParamsValue(Params, "ID", "1")
        Dim Fld = Function(Name As String) If(Obj.Fields(Name) Is Nothing OrElse IsDBNull(Obj.Field(Name)), Nothing, Obj.Field(Name))
        ' " and" the header's list <Name>IDs and its category ID<Name>Cat (the rows of the register whose
        ' ID<Register>Cat it is) on the column A.Col; fields the header lacks read as Nothing.
        Dim Cat = Function(Name As String, Register As String) If(Val("" & Fld("ID" & Name & "Cat")) = 0, "", "select X.ID from " & Register & " X with (nolock) where X.ID" & Register & "Cat=" & CLng(Fld("ID" & Name & "Cat")))
        Dim Fil = Function(A As String, Col As String, Name As String, Register As String) " and " & ComFil(Col, A, SQLIDs(Fld(Name & "IDs")), "") & " and " & ComFil(Col, A, Cat(Name, Register), "")
        Dim D As String, V As String, P As String = "", Key As String = "ID" & Obj.SAFType
        Dim ShowPaid, Prepay, PrepayOnly, FineExaction As Boolean, CurFrom As Date = Date.MinValue
        Dim DocFilter As String = "", PreFilter As String = "", PayFilter As String = "", Limits As String = "", CLimits As String = "", InvoiceAccounts As String = "BRAccount"
        Dim EndDate As Date = Today
        If TypeOf Fld("EndDate") Is Date AndAlso CDate(Fld("EndDate")) > #1/1/1900# Then EndDate = Fld("EndDate")
        Dim E As String = SQLDate(EndDate)

        ' Each header names its tables and the filters it has fields for.
        Select Case Obj.SAFType
            Case "VPInvoicesMadeOut"
                D = "VPIMadeOutDoc" : V = "VPIMadeOutVoucher" : P = "VPIMadeOutPenalty"
                ShowPaid = CBool(Fld("ShowPaidInvoices")) : Prepay = CBool(Fld("CountPrepayments")) : FineExaction = CBool(Fld("CountFineExaction"))
                If TypeOf Fld("PenaltyBegin") Is Date AndAlso CDate(Fld("PenaltyBegin")) > #1/1/1900# Then CurFrom = CDate(Fld("PenaltyBegin")).AddDays(-1)
                ' Overdue days from DaysFrom to DaysTo at EndDate are a range of the due date.
                Dim DaysFrom As Double = Val("" & Fld("DaysFrom")), DaysTo As Double = Val("" & Fld("DaysTo"))
                DocFilter = SQLRange("D.DocDate", Fld("DocBegDate"), Fld("DocEndDate")) & SQLRange("D.DealDate", Fld("DealDateBegin"), Fld("DealDateEnd")) &
                    SQLRange("D.PromptDate", Fld("PromptBegDate"), Fld("PromptEndDate")) &
                    SQLRange("D.PromptDate", If(DaysTo > 0, EndDate.AddDays(-DaysTo), Nothing), If(DaysFrom > 0, EndDate.AddDays(-DaysFrom), Nothing))
                PreFilter = Fil("R", "IDBRAccount", "BRAccount", "BRAccount")
                Limits = SQLRange("Amount", Fld("DocAmountMin"), Fld("DocAmountMax")) & SQLRange("DueAmount", Fld("DueAmountMin"), Fld("DueAmountMax")) &
                    SQLRange("PAmount", Fld("PenaltyAmountMin"), Fld("PenaltyAmountMax"))
                ' Limits of each partner's totals.
                CLimits = SQLRange("sum(Amount)", Fld("CDocAmountMin"), Fld("CDocAmountMax")) & SQLRange("sum(DueAmount)", Fld("CDueAmountMin"), Fld("CDueAmountMax"))
            Case "VPBalanceDebt"
                D = "VPBalanceDoc" : V = "VPBalanceVoucher"
                ShowPaid = CBool(Fld("ShowPaidInvoices")) : FineExaction = CBool(Fld("CountFineExaction"))
                Limits = SQLRange("TotalAmount", Fld("TotalAmountMin"), Fld("TotalAmountMax"))
            Case "VPSettlements"
                ' The documents that voucher rows of the payment period settled, and the prepayments made in it.
                D = "VPSettlDoc" : V = "VPSettlVoucher" : InvoiceAccounts = "InvoiceAccount"
                ShowPaid = True : Prepay = True : PrepayOnly = CBool(Fld("PrepaymentsOnly"))
                Limits = SQLRange("TotalAmount", Fld("TotalAmountMin"), Fld("TotalAmountMax"))
                PayFilter = SQLRange("V.DocDate", Fld("PaymentBegDate"), Fld("PaymentEndDate")) & SQLRange("R.Amount", Fld("PaymentAmountMin"), Fld("PaymentAmountMax")) &
                    Fil("R", "IDBRAccount", "BRAccount", "BRAccount") & If(CBool(Fld("ShowBalanceDoc")), "", " and V.DocName<>N'VDBalanceDoc'")
            Case Else
                Return Nothing
        End Select
        ' The lists and categories on the document's columns (a worker is an employee), those of the
        ' headers that have them; ReportType S keeps the sales side, P the purchase side.
        Dim Common As String = Fil("D", "IDPartner", "GRCompany", "GRCompany")
        For Each Name As String In Split("GRDepartment GRProject GARegister1 GARegister2 GARegister3 GARegister4 GARegister5 GBRegister1 GBRegister2 GBRegister3 GBRegister4 GBRegister5 EREmployee Worker")
            Common &= Fil("D", "ID" & Name, Name, If(Name = "Worker", "EREmployee", Name))
        Next
        DocFilter &= Common & " and " & ComFil("IDGRDocType", "D", SQLIDs(Fld("GRDocTypeIDs")), "") & Fil("D", "IDBRAccount", InvoiceAccounts, "BRAccount")
        Select Case "" & Fld("ReportType")
            Case "S" : Limits &= " and (DocType=N'SDInvoice' or DocType=N'Income')"
            Case "P" : Limits &= " and (DocType=N'PDInvoice' or DocType=N'Outgo')"
        End Select
        ' Rows of vouchers half done (state H) are payments only with CountHalfPayments, in the headers that have it.
        Dim Half As String = If(Obj.Fields("CountHalfPayments") Is Nothing OrElse CBool(Fld("CountHalfPayments")), "", " and isnull(V.DocState,N'')<>N'H'")

        ' What a voucher row R pays of a document, in its base and reference value.
        Dim PaidBase As String = "(R.AmountBase+isnull(R.ApproxDifferenceBase,0)-isnull(R.PAmountBase,0)+case when R.IsOutgo=1 then isnull(R.RateDiffProfit,0)-isnull(R.RateDiffLoss,0) else isnull(R.RateDiffLoss,0)-isnull(R.RateDiffProfit,0) end)"
        Dim PaidRef As String = "(R.AmountRef+isnull(R.ApproxDifferenceRef,0)-isnull(R.PAmountRef,0)+case when R.IsOutgo=1 then isnull(R.RateDiffProfitRef,0)-isnull(R.RateDiffLossRef,0) else isnull(R.RateDiffLossRef,0)-isnull(R.RateDiffProfitRef,0) end)"

        If P <> "" Then mSAFConnect.ExecuteSQL("delete from " & P & " where " & Key & "=" & ID)
        mSAFConnect.ExecuteSQL("delete from " & V & " where " & Key & "=" & ID)
        mSAFConnect.ExecuteSQL("delete from " & D & " where " & Key & "=" & ID)

        ' Invoices dated up to EndDate, with what voucher rows dated up to EndDate paid of them.
        If Not PrepayOnly Then
            mSAFConnect.ExecuteSQL("insert into " & D & " (" & Key & ", IDGDocument, IDGRCompany, IDGRCurrency, DocType, DocNo, DocDate, SourceDocNo, PromptDate, PenaltyPercent" & vbCrLf &
                "   , Amount, AmountBase, AmountRef, PaidAmount, PaidAmountBase, PaidAmountRef)" & vbCrLf &
                "select " & ID & ", D.ID, D.IDPartner, D.IDGRCurrency, case when S.IDRef is null then N'PDInvoice' else N'SDInvoice' end, D.DocNo, D.DocDate, D.SourceDocNo, D.PromptDate, isnull(D.PenaltyPercent,0)" & vbCrLf &
                "   , D.TotalAmount, D.TotalAmountBase, D.TotalAmountRef, isnull(A.A,0), isnull(A.ABase,0), isnull(A.ARef,0)" & vbCrLf &
                "from GDocument D with (nolock) left join L_SDInvoice S with (nolock) on S.IDRef=D.ID left join L_PDInvoice PD with (nolock) on PD.IDRef=D.ID" & vbCrLf &
                "   left join (select R.IDSourceDoc, sum(R.DocAmount) as A, sum(" & PaidBase & ") as ABase, sum(" & PaidRef & ") as ARef" & vbCrLf &
                "       from VDVoucherRow R with (nolock) inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf &
                "       where V.DocDate<=" & E & Half & vbCrLf &
                "       group by R.IDSourceDoc) A on A.IDSourceDoc=D.ID" & vbCrLf &
                "where (S.IDRef is not null or PD.IDRef is not null) and D.DocDate<=" & E & DocFilter)
        End If

        ' Prepayments: vouchers with rows tied to no other document dated up to the voucher's own
        ' date (a row naming the voucher itself is a prepayment row).
        ' The part of those rows still tied to nothing at EndDate (K=1), less what voucher rows
        ' naming the voucher itself as their source took of it, is what is left of the prepayment.
        If Prepay Then
            mSAFConnect.ExecuteSQL("insert into " & D & " (" & Key & ", IDGDocument, IDGRCompany, IDGRCurrency, DocType, DocNo, DocDate, SourceDocNo, PenaltyPercent" & vbCrLf &
                "   , Amount, AmountBase, AmountRef, PaidAmount, PaidAmountBase, PaidAmountRef)" & vbCrLf &
                "select " & ID & ", D.ID, D.IDPartner, D.IDGRCurrency, case when D.IsOutgo=1 then N'Outgo' else N'Income' end, D.DocNo, D.DocDate, D.SourceDocNo, 0" & vbCrLf &
                "   , sum(A.A*A.K), sum(A.ABase*A.K), sum(A.ARef*A.K), 0, 0, 0" & vbCrLf &
                "from VDVoucher D with (nolock) inner join (" & vbCrLf &
                "       select R.IDVDVoucher as ID, R.Amount as A, R.AmountBase as ABase, R.AmountRef as ARef, 1 as F" & vbCrLf &
                "           , case when exists(select * from GDocument X with (nolock) where X.ID=R.IDSourceDoc and X.ID<>R.IDVDVoucher and X.DocDate<=" & E & ") then 0 else 1 end as K" & vbCrLf &
                "       from VDVoucherRow R with (nolock) inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf &
                "       where not exists(select * from GDocument X with (nolock) where X.ID=R.IDSourceDoc and X.ID<>R.IDVDVoucher and X.DocDate<=V.DocDate)" & PreFilter & PayFilter & Half & vbCrLf &
                "       union all select R.IDSourceDoc, R.DocAmount, " & PaidBase & ", " & PaidRef & ", 0, -1" & vbCrLf &
                "       from VDVoucherRow R with (nolock) inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf &
                "       where V.DocDate<=" & E & " and R.IDSourceDoc<>R.IDVDVoucher and exists(select * from L_VDVoucher X with (nolock) where X.IDRef=R.IDSourceDoc)" & Half & vbCrLf &
                "   ) A on A.ID=D.ID" & vbCrLf &
                "where D.DocDate<=" & E & Common & vbCrLf &
                "group by D.ID, D.IDPartner, D.IDGRCurrency, D.IsOutgo, D.DocNo, D.DocDate, D.SourceDocNo" & vbCrLf &
                "having max(A.F)=1")
        End If

        ' Penalties: PenaltyPercent a day on what is due after the due date, in periods that end
        ' at each payment and at EndDate. With CountFineExaction the penalties already invoiced
        ' (SDInvoiceRowPenalty ending in the period) are taken off; Cur* count from PenaltyBegin.
        If CBool(Fld("ComputePenalties")) Then
            Dim Q() As String = {"DueAmount", "PAmount", "PaidPAmount", "InvPAmount", "CurPAmount", "CurPaidPAmount", "CurInvPAmount", "Amount"}
            Dim C() As String = {"", "Base", "Ref"}
            Dim Docs As ISAFObject = mSAFConnect.Parent.InitObject("select ID, IDGDocument, PromptDate, PenaltyPercent, Amount, AmountBase, AmountRef from " & D & vbCrLf &
                "where " & Key & "=" & ID & " and PenaltyPercent>0 and PromptDate>" & SQLDate(#1/1/1900#) & " and (DocType=N'SDInvoice' or DocType=N'PDInvoice')", "", "", "", SAFRecordSetType.SAFForwardOnly)
            Do Until Docs.EOF
                Dim Due(2) As Double, S(7, 2) As Double, From As Date = Docs.Field("PromptDate"), Sets As String = ""
                For k = 0 To 2 : Due(k) = Docs.Field("Amount" & C(k)) : Next
                Dim Pays As ISAFObject = mSAFConnect.Parent.InitObject("select V.DocDate, max(V.ID) as IDVDVoucher, sum(R.DocAmount) as A, sum(" & PaidBase & ") as ABase, sum(" & PaidRef & ") as ARef" & vbCrLf &
                    "   , sum(isnull(R.PAmount,0)) as PA, sum(isnull(R.PAmountBase,0)) as PABase, sum(isnull(R.PAmountRef,0)) as PARef" & vbCrLf &
                    "from VDVoucherRow R with (nolock) inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf &
                    "where R.IDSourceDoc=" & Docs.Field("IDGDocument") & " and V.DocDate<=" & E & Half & vbCrLf &
                    "group by V.DocDate order by V.DocDate", "", "", "", SAFRecordSetType.SAFForwardOnly)
                Dim Inv As ISAFObject = Nothing
                If FineExaction Then Inv = mSAFConnect.Parent.InitObject("select EndPeriod, Amount, AmountBase, AmountRef from SDInvoiceRowPenalty where IDSourceDoc=" & Docs.Field("IDGDocument"), "", "", "", SAFRecordSetType.enuSAFDynamicset)
                Do
                    Dim Upto As Date = If(Pays.EOF, EndDate, CDate(Pays.Field("DocDate")))
                    Dim R(7, 2) As Double, Any As Boolean = False
                    If Inv IsNot Nothing Then
                        Inv.FirstRec()
                        Do Until Inv.EOF
                            If CDate(Inv.Field("EndPeriod")) > From And CDate(Inv.Field("EndPeriod")) <= Upto Then
                                For k = 0 To 2 : R(3, k) += Inv.Field("Amount" & C(k)) : Next
                            End If
                            Inv.NextRec()
                        Loop
                    End If
                    For k = 0 To 2
                        R(0, k) = Due(k)
                        If Upto > From And Due(k) > 0 Then R(1, k) = Round(ComputePenalty(Due(k), Upto, From, Docs.Field("PenaltyPercent"), 0, Nothing), 2)
                        If Upto > CurFrom And Due(k) > 0 Then R(4, k) = Round(ComputePenalty(Due(k), Upto, If(From > CurFrom, From, CurFrom), Docs.Field("PenaltyPercent"), 0, Nothing), 2)
                        If Not Pays.EOF Then R(2, k) = Pays.Field("PA" & C(k)) : Due(k) -= Pays.Field("A" & C(k))
                        If Upto > CurFrom Then R(5, k) = R(2, k) : R(6, k) = R(3, k)
                        R(7, k) = R(1, k) - R(3, k) - R(2, k)
                        For j = 1 To 6 : S(j, k) += R(j, k) : Next
                        Any = Any Or R(1, k) <> 0 Or R(2, k) <> 0 Or R(3, k) <> 0
                    Next
                    If P <> "" And Any Then
                        Dim Cols As String = "", Vals As String = ""
                        For j = 0 To 7
                            For k = 0 To 2 : Cols &= ", " & Q(j) & C(k) : Vals &= ", " & SQLDouble(R(j, k)) : Next
                        Next
                        mSAFConnect.ExecuteSQL("insert into " & P & " (" & Key & ", ID" & D & ", IDGDocument, IDVDVoucher, VoucherDate, BeginPeriod, EndPeriod" & Cols & ")" & vbCrLf &
                            "values (" & ID & ", " & Docs.Field("ID") & ", " & Docs.Field("IDGDocument") & ", " & If(Pays.EOF, "null, null", Pays.Field("IDVDVoucher") & ", " & SQLDate(Upto)) &
                            ", " & SQLDate(If(From < Upto, From, Upto)) & ", " & SQLDate(Upto) & Vals & ")")
                    End If
                    If Upto > From Then From = Upto
                    If Pays.EOF Then Exit Do
                    Pays.NextRec()
                Loop
                For k = 0 To 2
                    Sets &= ", PAmount" & C(k) & "=" & SQLDouble(Round(S(1, k) - S(3, k), 2)) & ", PaidPAmount" & C(k) & "=" & SQLDouble(Round(S(2, k), 2))
                    If P <> "" Then Sets &= ", CurPAmount" & C(k) & "=" & SQLDouble(Round(S(4, k) - S(6, k), 2)) & ", CurPaidPAmount" & C(k) & "=" & SQLDouble(Round(S(5, k), 2))
                Next
                mSAFConnect.ExecuteSQL("update " & D & " set " & Mid(Sets, 3) & " where ID=" & Docs.Field("ID"))
                Docs.NextRec()
            Loop
        End If

        ' State (and account) of the document, totals and what is due, then the rows that are paid or
        ' out of the limits go, and those of partners whose totals are out of theirs.
        Dim Totals As String = Replace(", DocState=(select X.DocState from GDocument X with (nolock) where X.ID=#.IDGDocument)" &
            If(P <> "", ", IDBRAccount=(select X.IDBRAccount from GDocument X with (nolock) where X.ID=#.IDGDocument)", ""), "#", D)
        For Each c As String In {"", "Base", "Ref"}
            Totals &= Replace(", PAmount#=isnull(PAmount#,0), PaidPAmount#=isnull(PaidPAmount#,0), DuePAmount#=round(isnull(PAmount#,0)-isnull(PaidPAmount#,0),2)" &
                ", TotalAmount#=Amount#+isnull(PAmount#,0), PaidTotalAmount#=PaidAmount#+isnull(PaidPAmount#,0), DueAmount#=round(Amount#-PaidAmount#,2)" &
                ", DueTotalAmount#=round(Amount#-PaidAmount#+isnull(PAmount#,0)-isnull(PaidPAmount#,0),2)*(case when DocType=N'PDInvoice' or DocType=N'Income' then -1 else 1 end)", "#", c)
            If P <> "" Then Totals &= Replace(", CurPAmount#=isnull(CurPAmount#,0), CurPaidPAmount#=isnull(CurPaidPAmount#,0), CurDuePAmount#=round(isnull(CurPAmount#,0)-isnull(CurPaidPAmount#,0),2), CurTotalAmount#=Amount#+isnull(CurPAmount#,0)", "#", c)
        Next
        mSAFConnect.ExecuteSQL("update " & D & " set " & Mid(Totals, 3) & " where " & Key & "=" & ID)
        mSAFConnect.ExecuteSQL("delete from " & D & " where " & Key & "=" & ID & " and (" & If(ShowPaid, "1=0", "(DueTotalAmount=0 and DueTotalAmountBase=0)") & " or not (1=1" & Limits & "))")
        If CLimits <> "" Then mSAFConnect.ExecuteSQL("delete from " & D & " where " & Key & "=" & ID & " and IDGRCompany in (select IDGRCompany from " & D & " where " & Key & "=" & ID & " group by IDGRCompany having not (1=1" & CLimits & "))")

        ' The voucher rows dated up to EndDate that pay the invoices listed.
        mSAFConnect.ExecuteSQL("insert into " & V & " (" & Key & ", ID" & D & ", IDGDocument, IDVDVoucher, IDVDVoucherRow, IDGRCompany, IDGRCurrency, VoucherNo, VoucherSourceNo, VoucherDate, IsOutgo" & vbCrLf &
            "   , Amount, AmountBase, AmountRef, DocAmount, DocAmountBase, DocAmountRef)" & vbCrLf &
            "select " & ID & ", P.ID, P.IDGDocument, V.ID, R.ID, P.IDGRCompany, V.IDGRCurrency, V.DocNo, V.SourceDocNo, V.DocDate, R.IsOutgo" & vbCrLf &
            "   , R.Amount, R.AmountBase, R.AmountRef, R.DocAmount, " & PaidBase & ", " & PaidRef & vbCrLf &
            "from " & D & " P inner join VDVoucherRow R with (nolock) on R.IDSourceDoc=P.IDGDocument" & vbCrLf &
            "   inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf &
            "where P." & Key & "=" & ID & " and (P.DocType=N'SDInvoice' or P.DocType=N'PDInvoice') and V.DocDate<=" & E & PayFilter & Half)
        ' Settlements list only the invoices that a voucher row of the payment period settled.
        If PayFilter <> "" Then mSAFConnect.ExecuteSQL("delete from " & D & " where " & Key & "=" & ID & " and (DocType=N'SDInvoice' or DocType=N'PDInvoice')" &
            " and not exists(select * from " & V & " X where X.ID" & D & "=" & D & ".ID)")
        If P <> "" Then mSAFConnect.ExecuteSQL("delete from " & P & " where " & Key & "=" & ID & " and not exists(select * from " & D & " X where X.ID=" & P & ".ID" & D & ")")

        ' The rows in the header's currency mode, switched as its SwitchBaseRefFields switches them.
        SwitchCurFields(mSAFConnect, D, Params, Key & "=" & ID)
        SwitchCurFields(mSAFConnect, V, Params, Key & "=" & ID)
        Return True
    End Function

    ''' <summary>" and Column&gt;=Min and Column&lt;=Max" for the limits that are set (dates after 1900, numbers other than 0).</summary>
    Private Function SQLRange(ByVal Column As String, ByVal Min As Object, ByVal Max As Object) As String
        SQLRange = ""
        For Each Limit In {(Min, ">="), (Max, "<=")}
            If TypeOf Limit.Item1 Is Date Then
                If CDate(Limit.Item1) > #1/1/1900# Then SQLRange &= " and " & Column & Limit.Item2 & SQLDate(Limit.Item1)
            ElseIf IsNumeric(Limit.Item1) AndAlso Val(Limit.Item1) <> 0 Then
                SQLRange &= " and " & Column & Limit.Item2 & SQLDouble(Limit.Item1)
            End If
        Next
    End Function

    ''' <summary>The ID numbers of a header's list field ("1, 5,7"), as "1,5,7"; "" for none.</summary>
    Private Function SQLIDs(ByVal Value As Object) As String
        SQLIDs = ""
        For Each Item As String In Split("" & Value, ",")
            If IsNumeric(Item) Then SQLIDs &= If(SQLIDs = "", "", ",") & CLng(Item)
        Next
    End Function

End Class
