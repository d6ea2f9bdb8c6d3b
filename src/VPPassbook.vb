' Implements a COM-visible business object for one passbook record. Most ISAFObject members are
' forwarded to an inner ISAFObject obtained from the connection, and the class adds a balance
' report builder. Setting SAFConnect must come first: it creates the inner object once, makes this
' class its parent, and defines the field layout and base query through InitFields. Execute
' handles three action names itself and passes any other name to the inner object. MakeReport
' reads one VPPassbook row and builds SQL filters from its cash desk or bank account and its date
' range. It collects daily per-currency movements in a per-user scratch table, then writes running
' opening and closing balances to VPPassbookRow and per-voucher amounts to VPPassbookAmount,
' reporting progress and checking for cancellation through an optional callback taken from the
' parameters.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports SAFServFunctions = Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Microsoft.VisualBasic.CompilerServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET.SAFConst
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject members. The ProgId is the name used to create it late-bound.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
<ProgId("VPPassbook_NET.VPPassbook")> _
Public Class VPPassbook
    Implements ISAFObject

    ''' <summary>
    ''' Assigned only through the SAFConnect property. Every database call and the creation of mData
    ''' depend on it, so it must be set before any other member is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that receives the delegated calls. It is created once in the SAFConnect setter
    ''' and carries the fields defined by InitFields.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only. It is separate from mData.Parent, which
    ''' points back at this object.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned through the ErrorDescription attribute. It starts as an empty string.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Always reports True; this class performs no validation of its own here.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Always returns Nothing, so callers learn the outcome from Params instead. On success
    ''' ReturnID holds the passbook ID, on cancellation Cancelled is True, and on failure the
    ''' callback shows a translated error message. Only the first ID value in Params is used.
    ''' </summary>
    Function MakeReport(ByRef Params As ISAFParams)
        Dim CallBack As ISAFCallback
        Dim rs As ISAFObject
        Dim rsLastBalance As ISAFObject
        Dim res As Boolean
        ' strWhereVoucher selects this account's vouchers. strWhereTest limits the balance-view
        ' rows folded into an opening balance. strWhereVDDoc limits vouchers to after that cutoff
        ' and up to the end date. strWhereDocDate limits filler and output rows to the report
        ' range.
        Dim strWhereVoucher, strWhereTest As String
        Dim strWhereVDDoc As String
        Dim dEndDate As Date
        Dim DocType As String
        Dim balanceTable As String
        Dim strWhereDocDate As String

' Any runtime error jumps to the cleanup label with res still False, so the user gets the report
' error message instead of an exception.
On Error GoTo ERR_MakeReport
        MakeReport = Nothing

        ' The callback is optional. Without it, every progress and cancel check is skipped and the
        ' report cannot be cancelled.
        If Params.Exists("CallBack") Then CallBack = ParamsValue(Params,"CallBack")
        ' Sends the percents-done notification with a value of 10 before any work starts.
        If Not CallBack Is Nothing Then Call CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyPercentsDone, , 10)

        ' Without an ID the function leaves at once. It sends no finished notification and sets no
        ' ReturnID.
        If ParamsCount(Params, "ID") < 1 Then Exit Function

        ' CInt makes the ID part of the query an integer. A forward-only static recordset is
        ' enough, because the row is only read.
        rs = mSAFConnect.Parent.InitObject("SELECT * FROM VPPassbook WHERE ID=" & CInt(ParamsValue(Params, "ID", 1)), , , , SAFRecordSetType.SAFDBStaticForwardRecordSet)
        ' A missing passbook row goes to the error path, so the caller sees the report error
        ' message.
        If rs.EOF Then GoTo ERR_MakeReport

        If Not CallBack Is Nothing Then
            ' Notify returning False means the user cancelled; the code stops at the next step
            ' boundary.
            If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
        End If

        strWhereTest = ""
        strWhereVoucher = ""
        strWhereVDDoc = ""
        DocType = ""
        strWhereDocDate = ""
        Dim tempTable As String

        With rs
            ' Earlier output for this passbook is removed first, so running the report again
            ' replaces its results rather than adding to them.
            Call mSAFConnect.ExecuteSQL("DELETE FROM VPPassBookAmount WHERE IDVPPassBook=" & .Field("ID"))
            Call mSAFConnect.ExecuteSQL("DELETE FROM VPPassbookRow WHERE IDVPPassbook=" & .Field("ID"))

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            End If

            ' Exactly one of cash desk and bank account must be non-zero; both zero or both set is
            ' treated as an error. Example: IDVRCashDesk=0 and IDGRBankAccount=5 gives DocType
            ' Bank, table VBalanceBank, and vouchers with DocName VDBank and IDOwnerBAcc=5.
            If CInt(.Field("IDVRCashDesk")) = 0 And CInt(.Field("IDGRBankAccount")) = 0 Then
                GoTo ERR_MakeReport
            ElseIf CInt(.Field("IDVRCashDesk")) = 0 Then
                DocType = "Bank"
                balanceTable = "VBalanceBank"
                strWhereVoucher = "A.DocName=N'VDBank' AND A.IDOwnerBAcc=" & .Field("IDGRBankAccount")
            ElseIf CInt(.Field("IDGRBankAccount")) = 0 Then
                DocType = "Cash"
                balanceTable = "VBalanceCash"
                strWhereVoucher = "A.DocName=N'VDCash' AND A.IDVRCashDesk=" & .Field("IDVRCashDesk")
            Else
                GoTo ERR_MakeReport
            End If

            ' When the flag is off, vouchers in state H or P are left out. strWhereVoucher is
            ' already set by every branch that reaches here, so the result is always "<account
            ' filter> AND A.DocState<>'H' AND A.DocState<>'P'".
            If Not CBool(.Field("ShowHalfAndPrinted")) Then strWhereVoucher = If(strWhereVoucher = "", "", strWhereVoucher & " AND ") & "A.DocState<>'H' AND A.DocState<>'P'"
            If CDate(.Field("DocBegDate")) = #12/30/1899# Then
                ' With no begin date, the cutoff is the DateFixed option for this DocType, read as
                ' an OLE Automation date number. If that yields the base date again, no cutoff is
                ' set, no opening balance is taken from the balance table, and vouchers are not
                ' limited from below.
                dEndDate = Date.FromOADate(CDbl(mSAFConnect.GetOption(, "DateFixed", DocType, 0)))
                If dEndDate <> #12/30/1899# Then
                    ' The two filters split time at the cutoff: balance rows up to and including
                    ' it, vouchers strictly after it. No day is counted twice.
                    strWhereTest = " AND DocDate<=" & SQLDate(dEndDate)
                    strWhereVDDoc = " AND A.DocDate>" & SQLDate(dEndDate)
                End If
            Else
                ' With a begin date, the cutoff is the latest balance-table date strictly before
                ' the begin date for the same account or desk. The balance table supplies
                ' everything up to that day, and vouchers supply the days after it.
                rsLastBalance = mSAFConnect.Parent.InitObject("SELECT MAX(DocDate) AS DDate FROM " & balanceTable & " WHERE " & If(balanceTable = "VBalanceBank", "IDGRBankAccount=" & .Field("IDGRBankAccount"), "IDVRCashDesk=" & .Field("IDVRCashDesk")) & " AND DocDate<" & SQLDate(.Field("DocBegDate")), , , , SAFRecordSetType.SAFDBStaticForwardRecordSet)
                ' When the query yields no row, both filters stay empty. No opening balance is
                ' inserted, and all of the account's vouchers up to the end date feed the running
                ' totals.
                If Not rsLastBalance.EOF Then
                    strWhereTest = " AND DocDate<=" & SQLDate(rsLastBalance.Field("DDate"))
                    strWhereVDDoc = " AND A.DocDate>" & SQLDate(rsLastBalance.Field("DDate"))
                End If
            End If

            ' With no dates at all, rows are not limited by date (strWhereDocDate stays empty).
            If CDate(.Field("DocBegDate")) = #12/30/1899# AndAlso CDate(.Field("DocEndDate")) = #12/30/1899# Then
            ElseIf CDate(.Field("DocBegDate")) = #12/30/1899# Then
                ' Only an end date is set: vouchers are capped at the end date, and output rows
                ' run up to it.
                strWhereVDDoc = strWhereVDDoc & " AND A.DocDate<=" & SQLDate(.Field("DocEndDate"))
                strWhereDocDate = " AND A.DocDate<=" & SQLDate(.Field("DocEndDate"))
            ElseIf CDate(.Field("DocEndDate")) = #12/30/1899# Then
                ' Only a begin date is set: vouchers have no upper bound, and output rows start at
                ' the begin date.
                strWhereDocDate = " AND A.DocDate>=" & SQLDate(.Field("DocBegDate"))
            Else
                ' Both dates are set: vouchers are capped at the end date, and output rows are
                ' kept between the two dates inclusive.
                strWhereVDDoc = strWhereVDDoc & " AND A.DocDate<=" & SQLDate(.Field("DocEndDate"))
                strWhereDocDate = " AND A.DocDate BETWEEN " & SQLDate(.Field("DocBegDate")) & " AND " & SQLDate(.Field("DocEndDate"))
            End If

            ' The scratch table name includes the user ID, so different users running the report
            ' do not overwrite each other's working data.
            tempTable = "tmpTable_" & mSAFConnect.UserID

            ' Errors are ignored only around this drop. The OBJECT_ID test already skips the drop
            ' when the table is absent, and the handler is restored right after.
            On Error Resume Next
            Call mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tempTable & "', N'U') IS NOT NULL DROP TABLE " & tempTable, SQLExecuteEnum.SQLExecuteNoTransaction)
            On Error GoTo ERR_MakeReport

            ' One row per date and currency holds net signed amounts in three currency views.
            ' Positive means money in, negative means money out.
            Call mSAFConnect.ExecuteSQL("CREATE TABLE " & tempTable & " (DocDate datetime, IDGRCurrency int, Amount money, AmountBase money, AmountRef money)")
            ' The opening balance is debit minus credit per currency, up to the cutoff, dated at
            ' that currency's latest balance date. Example: debits 500 and credits 200 give one
            ' row with Amount 300. Because its date is on or before the cutoff, it falls into
            ' every later row's opening balance.
            If strWhereTest <> "" Then
                Call mSAFConnect.ExecuteSQL("INSERT INTO " & tempTable & " (DocDate, IDGRCurrency, Amount, AmountBase, AmountRef)" & vbNewLine &
                    "SELECT MAX(DocDate) AS DDate, IDGRCurrency, SUM(DebitFlow)-SUM(CreditFlow), SUM(DebitFlowBase)-SUM(CreditFlowBase), SUM(DebitFlowRef)-SUM(CreditFlowRef)" & vbNewLine &
                    "FROM " & balanceTable & vbNewLine &
                    "WHERE " & If(balanceTable = "VBalanceBank", "IDGRBankAccount=" & .Field("IDGRBankAccount"), " IDVRCashDesk=" & .Field("IDVRCashDesk")) & strWhereTest & vbNewLine &
                    "GROUP BY IDGRCurrency", SQLExecuteEnum.SQLExecuteNoTransaction)
            End If

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            End If

            ' Vouchers are netted per date and currency, with outgoing amounts negated. Example:
            ' incoming 100 and outgoing 40 on one day give a single row with Amount 60.
            ' strWhereVoucher opens the WHERE clause, which is why it can never be empty here.
            Call mSAFConnect.ExecuteSQL("INSERT INTO " & tempTable & " (DocDate, IDGRCurrency, Amount, AmountBase, AmountRef)" & vbNewLine &
                            "SELECT A.DocDate, A.IDGRCurrency" & vbNewLine &
                                vbTab & ", SUM(case when A.IsOutgo=1 then -A.TotalAmount else A.TotalAmount end), SUM(case when A.IsOutgo=1 then -A.TotalAmountBase else A.TotalAmountBase end), SUM(case when A.IsOutgo=1 then -A.TotalAmountRef else A.TotalAmountRef end)" & vbNewLine &
                            "FROM VDVoucher A" & vbNewLine &
                            "WHERE " & strWhereVoucher & strWhereVDDoc & vbNewLine &
                            "GROUP BY A.DocDate, A.IDGRCurrency", SQLExecuteEnum.SQLExecuteNoTransaction)

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            End If

            ' Filler rows with zero amounts pair every date already in the table with every
            ' currency seen on another date, so each currency gets a row on each day. The zeros
            ' leave the sums unchanged. strWhereDocDate keeps this inside the report range, and it works
            ' because the date column is aliased A here.
            If CDate(.Field("DocBegDate")) <> #12/30/1899# Then
                ' The self-join adds only zero-amount rows, so any duplicates it creates are
                ' collapsed by the GROUP BY in the final insert and do not change any sum.
                Call mSAFConnect.ExecuteSQL("INSERT INTO " & tempTable & " (DocDate, IDGRCurrency, Amount, AmountBase, AmountRef)" & vbNewLine &
                            "SELECT DISTINCT A.DocDate, T.IDGRCurrency, 0, 0, 0" & vbNewLine &
                            "FROM " & tempTable & " A, " & tempTable & " T" & vbNewLine &
                            "WHERE A.DocDate<>T.DocDate" & strWhereDocDate)

                ' If no row falls on or after the begin date, this adds one zero row per known
                ' currency at the begin date. A period without movements then still yields rows
                ' showing the opening balances.
                Call mSAFConnect.ExecuteSQL("INSERT INTO " & tempTable & " (DocDate, IDGRCurrency, Amount, AmountBase, AmountRef)" & vbNewLine &
                            "SELECT DISTINCT " & SQLDate(.Field("DocBegDate")) & ", T.IDGRCurrency, 0, 0, 0" & vbNewLine &
                            " FROM " & tempTable & " T" & vbNewLine &
                            "WHERE NOT EXISTS(SELECT * FROM " & tempTable & " WHERE DocDate>=" & SQLDate(.Field("DocBegDate")) & ")", SQLExecuteEnum.SQLExecuteNoTransaction)
            End If

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            End If

            ' Builds one output row per date and currency in range. IBalance sums scratch rows
            ' strictly earlier (the opening balance), and FBalance sums rows up to and including
            ' that date (the closing balance), with isnull giving 0 when nothing matches. Example:
            ' an opening row of 300, then days netting 60 and -20, give 300/360 and then 360/340.
            ' strWhereDocDate works here because the scratch table is aliased A.
            Call mSAFConnect.ExecuteSQL("INSERT INTO VPPassbookRow (DocDate, IDGRCurrency, IDVPPassbook, IDSAFUser" & vbNewLine &
                            vbTab & ", IBalance, IBalanceBase, IBalanceRef, FBalance, FBalanceBase, FBalanceRef)" & vbNewLine &
                            "SELECT A.DocDate, A.IDGRCurrency, " & .Field("ID") & ", " & mSAFConnect.UserID & vbNewLine &
                            vbTab & ", isnull((SELECT SUM(X.Amount) FROM " & tempTable & " X WHERE X.DocDate<A.DocDate AND X.IDGRCurrency=A.IDGRCurrency),0)" & vbNewLine &
                            vbTab & ", isnull((SELECT SUM(X.AmountBase) FROM " & tempTable & " X WHERE X.DocDate<A.DocDate AND X.IDGRCurrency=A.IDGRCurrency),0)" & vbNewLine &
                            vbTab & ", isnull((SELECT SUM(X.AmountRef) FROM " & tempTable & " X WHERE X.DocDate<A.DocDate AND X.IDGRCurrency=A.IDGRCurrency),0)" & vbNewLine &
                            vbTab & ", isnull((SELECT SUM(X.Amount) FROM " & tempTable & " X WHERE X.DocDate<=A.DocDate AND X.IDGRCurrency=A.IDGRCurrency),0)" & vbNewLine &
                            vbTab & ", isnull((SELECT SUM(X.AmountBase) FROM " & tempTable & " X WHERE X.DocDate<=A.DocDate AND X.IDGRCurrency=A.IDGRCurrency),0)" & vbNewLine &
                            vbTab & ", isnull((SELECT SUM(X.AmountRef) FROM " & tempTable & " X WHERE X.DocDate<=A.DocDate AND X.IDGRCurrency=A.IDGRCurrency),0)" & vbNewLine &
                            "FROM " & tempTable & " A" & vbNewLine &
                            "WHERE 1=1" & strWhereDocDate & vbNewLine &
                            "GROUP BY A.DocDate, A.IDGRCurrency", SQLExecuteEnum.SQLExecuteNoTransaction)

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
                ' Two steps are reported back to back here, so the progress count advances twice
                ' with no work in between.
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            End If

            ' Ties each voucher to this passbook's output row with the same date and currency.
            ' Incoming amounts go to the debit columns and outgoing amounts to the credit columns.
            ' The date limit comes from the join, since only dates that have an output row can
            ' match.
            Call mSAFConnect.ExecuteSQL("INSERT INTO VPPassbookAmount (IDVPPassBook, IDVPPassbookRow, IDVDVoucher, IDGRCurrency, IDSAFUser" & vbNewLine &
                            vbTab & ", DebitAmount, DebitAmountBase, DebitAmountRef" & vbNewLine &
                            vbTab & ", CreditAmount, CreditAmountBase, CreditAmountRef)" & vbNewLine &
                            "SELECT " & .Field("ID") & ", B.ID, A.ID, A.IDGRCurrency, " & mSAFConnect.UserID & vbNewLine &
                            vbTab & ", case when A.IsOutgo=1 then 0 else A.TotalAmount end, case when A.IsOutgo=1 then 0 else A.TotalAmountBase end, case when A.IsOutgo=1 then 0 else A.TotalAmountRef end" & vbNewLine &
                            vbTab & ", case when A.IsOutgo=1 then A.TotalAmount else 0 end, case when A.IsOutgo=1 then A.TotalAmountBase else 0 end, case when A.IsOutgo=1 then A.TotalAmountRef else 0 end" & vbNewLine &
                            "FROM VDVoucher A, VPPassbookRow B" & vbNewLine &
                            "WHERE B.DocDate=A.DocDate AND B.IDVPPassbook=" & .Field("ID") & " AND A.IDGRCurrency=B.IDGRCurrency AND " & strWhereVoucher)

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            End If

            ' Drops rows whose opening and closing balances are both zero (or null) and that have
            ' no voucher detail. These are mostly filler days for currencies that carry no
            ' balance.
            Call mSAFConnect.ExecuteSQL("delete from vppassbookrow" & vbNewLine &
                            "where idvppassbook=" & .Field("ID") & " and isnull(ibalance,0)=0 and isnull(fbalance,0)=0 and not exists(select * from vppassbookamount where idvppassbookrow=vppassbookrow.id)")
            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            End If

            ' Run for both output tables, each limited to this passbook with the IDVPPassBook
            ' filter. A False result from either call is treated as a report failure.
            If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "VPPassbookRow", Params, "IDVPPassBook=" & .Field("ID")) Then GoTo ERR_MakeReport
            If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "VPPassbookAmount", Params, "IDVPPassBook=" & .Field("ID")) Then GoTo ERR_MakeReport
        End With

        If Trim(tempTable) <> "" Then
            ' The scratch table is dropped only on this success path. The error and cancel paths
            ' leave it in place, and the next run drops it before recreating it.
            Call mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tempTable & "', N'U') IS NOT NULL DROP TABLE " & tempTable, SQLExecuteEnum.SQLExecuteNoTransaction)
        End If

        mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeLockReportTable) = "VPPassbookRow"  'it's necessary to prevent second user's "makereport" before first user has already done with table at the moment
        mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeLockReportTable) = "VPPassbookAmount"  'it's necessary to prevent second user's "makereport" before first user has already done with table at the moment

        ' ReturnID tells the caller which passbook was built. res=True then stops the error
        ' message at the cleanup label.
        ParamsValue(Params, "ReturnID") = rs.Field("ID")
        res = True
' Reached both after success and by every error jump. Resume Next keeps cleanup failures from
' raising again. A cancel during this final notify still sets Cancelled, even though ReturnID is
' already set.
ERR_MakeReport:
        On Error Resume Next
        rs = Nothing
        rsLastBalance = Nothing

        If Not CallBack Is Nothing Then
            If Not CallBack.Notify(MESSAGE_MAKEREPORT, enuSAFNotifies.SAFNotifyNextStep) Then GoTo CancelReport
            ' The error message is shown only when res is False, that is, when execution arrived
            ' here through an error jump or a failed check.
            If Not res Then CallBack.MsgBox(MESSAGE_MAKEREPORT, mSAFConnect.Parent.Translate("Mes_ReportError"), vbExclamation)
            CallBack.Notify(MESSAGE_MAKEREPORT, SAFNotifyFinished)
        End If
        Exit Function
CancelReport:
        ' Work already done stays in place: output tables may be partly rebuilt, and no finished
        ' notification is sent.
        ParamsValue(Params, "Cancelled") = True
        Exit Function
    End Function

    ''' <summary>
    ''' Empty hook reachable through Execute; it does nothing and returns Nothing.
    ''' </summary>
    Function AfterUpdate(ByRef pParams As ISAFParams)

    End Function

    ''' <summary>
    ''' Runs SwitchCurFields over both output tables for the passbook ID in pParams. Every error is
    ''' ignored, and the function returns Nothing.
    ''' </summary>
    Function SwitchBaseRefFields(ByRef pParams As ISAFParams)

        On Error Resume Next

        Dim VPPassbookID As Integer
        Dim owner As String
        Dim rowName, amountName As String

        VPPassbookID = ParamsValue(pParams, "ID", 1)

        owner = "VPPassBook"
        rowName = "VPPassbookRow"
        amountName = "VPPassbookAmount"
        ' "ID" + owner gives the same IDVPPassBook=<id> filter text that MakeReport passes for the
        ' same two tables.
        Call SwitchCurFields(mSAFConnect, rowName, pParams, "ID" + owner + "=" & VPPassbookID)
        Call SwitchCurFields(mSAFConnect, amountName, pParams, "ID" + owner + "=" & VPPassbookID)

    End Function

    ''' <summary>
    ''' When no params are supplied, a new set is created and, because the argument is ByRef, handed
    ''' back to the caller. pID is stored as its ID only when non-zero, since Nothing for an Integer
    ''' is 0. Option Compare Text makes the name match case-insensitive, so "makereport" also runs
    ''' MakeReport. Any other name goes to mData with the same params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> Nothing Then
                ParamsValue(params, "ID", 1) = pID
            End If
        End If
        Execute = Nothing
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case "MakeReport"
                Return MakeReport(params)
            Case Else
                Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Called once from the SAFConnect setter. It clears mData's fields, defines the scalar
    ''' columns, then adds the link fields to related objects, and finally sets the base query.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields
        Dim f As ISAFField
        Fields = mData.Fields

        Fields.Clear()

        ' ID is the required, read-only primary key. MakeReport and the child link queries all key
        ' on it.
        f = Fields.newField()
        With f
            .Name = "ID"
            .FType = SAFWORDType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            .IndexType = IndexTypePrimary
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "SYS_FLAGS"
            .FType = SAFLONGType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "SHOWHALFANDPRINTED"
            .FType = SAFBooleanType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSearchable) = True
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "DOCENDDATE"
            .FType = SAFDateType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSearchable) = True
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "DOCBEGDATE"
            .FType = SAFDateType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSearchable) = True
        End With
        Fields.Add(f)

        ' Both account keys are read-only system fields. MakeReport needs exactly one of
        ' IDGRBANKACCOUNT and IDVRCASHDESK to be non-zero.
        f = Fields.newField()
        With f
            .Name = "IDGRBANKACCOUNT"
            .FType = SAFWORDType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "IDVRCASHDESK"
            .FType = SAFWORDType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "IDSAFUSER"
            .FType = SAFWORDType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "IDSAFShortCut"
            .FType = SAFWORDType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = IndexTypeSecondary
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "IDSAFForms"
            .FType = SAFWORDType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = IndexTypeSecondary
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "CurrencyMode"
            .FType = SAFPreciseNumericType
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSearchable) = True
        End With
        Fields.Add(f)

        ' Child rows are linked by matching their IDVPPASSBOOK to this object's ID. They are
        ' marked not-for-copy, and the row set is also a free member.
        f = Fields.newField()
        With f
            .Name = "VPPASSBOOKROW"
            .FType = SAFOSetType
            .LinkObject = "VPPASSBOOKROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeNotForCopy Or LinkAttributeEnum.SAFLinkAttributeFreeMember
            .LinkQuery = "IDVPPASSBOOK=<?>"
            With .LinkProperty
                .Name = "IDVPPASSBOOK"
                .Value = "ID"
            End With
        End With
        Fields.Add(f)

        ' GRBANKACCOUNT, VRCASHDESK and SAFUSER each link one related object by matching its ID to
        ' the local foreign-key field named in LinkProperty.Value.
        f = Fields.newField()
        With f
            .Name = "GRBANKACCOUNT"
            .FType = SAFOSetType
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeMember
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRBANKACCOUNT"
            End With
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "VRCASHDESK"
            .FType = SAFOSetType
            .LinkObject = "VRCASHDESK"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeMember
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVRCASHDESK"
            End With
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "SAFUSER"
            .FType = SAFOSetType
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeMember
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        Fields.Add(f)

        f = Fields.newField()
        With f
            .Name = "VPPASSBOOKAMOUNT"
            .FType = SAFOSetType
            .LinkObject = "VPPASSBOOKAMOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeNotForCopy
            .LinkQuery = "IDVPPASSBOOK=<?>"
            With .LinkProperty
                .Name = "IDVPPASSBOOK"
                .Value = "ID"
            End With
        End With
        Fields.Add(f)

        ' Base query over the same table that MakeReport reads by ID.
        mData.Query = "SELECT * FROM VPPASSBOOK"
    End Sub

#Region "Implements ISAFObject"


    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Type name reported to the framework; it matches the table behind the base query.
            SAFType = "VPPassbook"
        End Get
    End Property


    ''' <summary>
    ''' Init, AddNew, CancelUpdate, Delete, the navigation members and the properties below pass
    ''' straight to mData. They only work after SAFConnect has created it.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()

    End Function


    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function


    Private Function Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields runs on the inner object before every save, so whatever it does takes
        ' effect before mData.Update is called.
        CheckIDFields(mData)
        Update = mData.Update()
    End Function


    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function


    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function


    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function


    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function


    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function


    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function


    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function


    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property


    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function


    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionFirstRec) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function


    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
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


    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property


    ''' <summary>
    ''' Reads go straight to mData. Writes follow the COM Set/Let split: object references, except
    ''' strings, are assigned as objects, and plain values go through let_Field.
    ''' </summary>
    Private Property Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Item = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeFreeMember, True)
                Dim n As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim rs As ISAFObject = mData.Field(Left(pIndex, n - 1))
                rs.Field(Mid(pIndex, n + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property


    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property


    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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


    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Six attributes are answered here, and any other index falls through to mData.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClusteredPrimary
                    ' Names ID as both the clustered and the primary key column.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    Return params
                Case ISAFObjectAttributeEnum.SAFObjectAttributeLinkPropForDel
                    ' Bounds (1, 2) give two rows of three entries each: child table, linking
                    ' column, and a False flag, one row for each child table tied to this
                    ' passbook.
                    Dim vDat(,) As Object = New Object(1, 2) {}
                    vDat(0, 0) = "VPPassbookRow"
                    vDat(0, 1) = "IDVPPASSBOOK"
                    vDat(0, 2) = False
                    vDat(1, 0) = "VPPassbookAmount"
                    vDat(1, 1) = "IDVPPASSBOOK"
                    vDat(1, 2) = False
                    Return vDat
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Users may neither create nor delete passbooks directly through this object.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowUserMakeNew
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowUserDel
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeListFields
                    Return 36
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same Set/Let split as the Item setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property


    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' mData is created only on the first assignment. Later assignments replace mSAFConnect
            ' only, and the inner object keeps the connection it received first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain storage of the parent object. This class never reads it anywhere else.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region


End Class
