' Exposes a VPFlow business object to COM that wraps an inner platform object (mData) and adds its
' own field schema and named actions. Most ISAFObject members simply forward to mData. Execute
' sends "MakeReport", "SwitchBaseRefFields" and "AfterUpdate" to local functions and passes any
' other name on to mData. MakeReport builds the flow report in several steps. It clears the flow's
' old VPFlowRow and VPFlowDoc rows, then saves two temporary VPInvoicesMadeOut snapshots (one for
' the opening and one for the closing date) and runs their own reports. It then derives rows and
' detail lines by comparing the two snapshots in SQL, prunes the rows, and deletes both snapshots.
' The SAFConnect setter must run before anything else, because it creates mData and its fields;
' until then every delegating member would dereference Nothing.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With no automatic class interface and ISAFObject as the default interface, COM clients reach the
''' class only through ISAFObject, which is why the implementing members can be Private.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("VPFlow_NET.VPFlow")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class VPFlow
    Implements ISAFObject

    ' Модуль      : VPFlow
    ' Обе€зательные дл€ конструкторов ISAFObject константы, переменные и свойства
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and does the real work. It is created once, in the
    ''' SAFConnect setter, from mSAFConnect.GetISAFObjectImpl.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only. It is separate from mData.Parent, which
    ''' points back at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Reported through Attributes under the SAFObjectErrorDescription key.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' Performs no checks of its own and reports the object as valid in every case.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Return True
        End Get
    End Property

#Region "ToExcel"
    ''' <summary>
    ''' Builds the report for the VPFlow record given by the first "ID" value in pParams. On success
    ''' it returns True, writes ReturnID into the caller's params and points the connection's
    ''' enlistment table at VPFlowRow. A missing ID, or a cancel at the first progress call, returns
    ''' Nothing without showing a message. Every later failure or cancel passes through the cleanup
    ''' at m100.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams)
        ' IDs of the two temporary snapshots. They stay 0 until a snapshot is saved and reported,
        ' and the cleanup relies on 0 meaning there is nothing to delete.
        Dim openingID As Integer
        Dim closingID As Integer = 0
        Dim pIncOutParams As ISAFParams
        Dim snapshot As SAFTypeLibNET.ISAFObject = Nothing
        Dim BeginDate, EndDate As Date
        Dim FromID As Integer
        Dim ShowNullFlows As Boolean
        Dim succeeded As Boolean
        ' Optional progress callback. A False result from Notify is treated as a cancel.
        Dim action As ISAFCallback = Nothing

        With pParams
            ' This check runs before the error handler is armed, so a call without an ID never
            ' opens or closes a progress dialog.
            If SAFServFunctions.ParamsCount(pParams, "ID") < 1 Then
                Return Nothing
            Else
                FromID = SAFServFunctions.ParamsValue(pParams, "ID", 1)
            End If
        End With

        ' From here on, any runtime error jumps to the cleanup with succeeded still False. The
        ' function then returns Nothing and the error message is shown.
        On Error GoTo m100

        If pParams.Exists("CallBack") Then
            action = SAFServFunctions.ParamsValue(pParams, "CallBack")
        End If

        If Not action Is Nothing Then
            ' Cancelling here removes the progress dialog directly and returns. This avoids the
            ' cleanup path, which would also show the error message.
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifySetProgress, "", 10) Then
                action.Notify(1001, enuSAFNotifies.SAFNotifyRemoveProgress, "", Nothing)
                Return Nothing
            End If
        End If

        ' Both deletes run in one batch, so a re-run replaces the previous results for this flow
        ' instead of adding to them.
        mSAFConnect.ExecuteSQL("delete from VPFlowDoc where IDVPFlow=" & FromID & ";delete from VPFlowRow where IDVPFlow=" & FromID, SQLExecuteEnum.SQLNonquery)
        If Not action Is Nothing Then
            ' Cancelling from here on jumps to m100 with succeeded still False, so a user cancel
            ' is also reported with the error message.
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing) Then GoTo m100
        End If

        ' flowHeader stays open until the cleanup because both snapshots copy their filters from its
        ' current record.
        Dim flowHeader As SAFTypeLibNET.ISAFObject = mSAFConnect.Parent.InitObject("select BeginDate, EndDate, GRCompanyIDs, IDGRCompanyCat, BRAccountIDs, IDBRAccountCat, ReportType, ShowNullFlows" & vbNewLine & _
            "from VPFlow" & vbNewLine & _
            "where ID=" & FromID, "", "", "", SAFRecordSetType.SAFFastForwardOnly)
        ' If no VPFlow row matches FromID, the report is abandoned.
        With flowHeader
            If .EOF Then GoTo m100
            BeginDate = .Field("BeginDate") : EndDate = .Field("EndDate") : ShowNullFlows = .Field("ShowNullFlows")
            ' ToOADate gives 0 for an uninitialised Date, so a header whose begin or end date is
            ' empty stops the report before any snapshot is created.
            If (CLng(BeginDate.ToOADate) = 0) OrElse (CLng(EndDate.ToOADate) = 0) Then GoTo m100
        End With

        ' Opening snapshot, taken as of the day before BeginDate so that documents dated on
        ' BeginDate count as period movement rather than opening balance. It is a temporary
        ' VPInvoicesMadeOut record built by its own MakeReport. Its ID is kept in openingID so the
        ' cleanup can delete it.
        snapshot = mSAFConnect.Parent.NewObject("VPInvoicesMadeOut")
        With snapshot
            .Init()
            .AddNew()
            ' Both date fields are set to the day before BeginDate. For example, a BeginDate on
            ' the 1st of a month gives a snapshot as of the last day of the previous month.
            .Field("EndDate") = BeginDate.AddDays(-1)
            .Field("DocEndDate") = BeginDate.AddDays(-1)
            .Field("GRCompanyIDs") = flowHeader.Field("GRCompanyIDs")
            .Field("IDGRCompanyCat") = flowHeader.Field("IDGRCompanyCat")
            .Field("BRAccountIDs") = flowHeader.Field("BRAccountIDs")
            .Field("IDBRAccountCat") = flowHeader.Field("IDBRAccountCat")
            .Field("ReportType") = flowHeader.Field("ReportType")
            ' The closing snapshot receives these same three flags, so both snapshots select
            ' documents under the same rules.
            .Field("CountPrepayments") = 1
            .Field("CountHalfPayments") = 1
            .Field("ShowPaidInvoices") = 1
            ' The snapshot's ID is read only after Update has saved the new record. It is needed
            ' both for the parameters of the inner report and for the SQL below.
            .Update()
            pIncOutParams = mSAFConnect.Parent.newISAFParams
            SAFServFunctions.ParamsValue(pIncOutParams, "ID", 1) = .Field("ID")
            ' Runs the snapshot's own MakeReport. The SQL below then reads the VPIMadeOutDoc and
            ' VPIMadeOutVoucher rows keyed by this snapshot's ID.
            .Execute("MakeReport", pIncOutParams)
            pIncOutParams = Nothing
            ' openingID is assigned only after the inner report has run. From this point the
            ' cleanup deletes this snapshot's header, documents and vouchers.
            openingID = .Field("ID")
        End With

        ' Releases the first snapshot object so the same variable can hold the closing snapshot.
        snapshot = Nothing

        If Not action Is Nothing Then
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing) Then GoTo m100
            ' Each snapshot advances the progress bar by two steps.
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing) Then GoTo m100
        End If

        ' Closing snapshot as of EndDate inclusive, with the same filters and flags as the opening
        ' one. Its ID is kept in closingID.
        snapshot = mSAFConnect.Parent.NewObject("VPInvoicesMadeOut")
        With snapshot
            .Init()
            .AddNew()
            ' Unlike the opening snapshot, this one uses EndDate itself, so documents dated on
            ' EndDate are included.
            .Field("EndDate") = EndDate
            .Field("DocEndDate") = EndDate
            .Field("GRCompanyIDs") = flowHeader.Field("GRCompanyIDs")
            .Field("IDGRCompanyCat") = flowHeader.Field("IDGRCompanyCat")
            .Field("BRAccountIDs") = flowHeader.Field("BRAccountIDs")
            .Field("IDBRAccountCat") = flowHeader.Field("IDBRAccountCat")
            .Field("ReportType") = flowHeader.Field("ReportType")
            .Field("CountPrepayments") = 1
            .Field("ShowPaidInvoices") = 1
            .Field("CountHalfPayments") = 1
            .Update()
            pIncOutParams = mSAFConnect.Parent.newISAFParams
            SAFServFunctions.ParamsValue(pIncOutParams, "ID", 1) = .Field("ID")
            .Execute("MakeReport", pIncOutParams)
            pIncOutParams = Nothing
            closingID = .Field("ID")
        End With

        snapshot = Nothing

        If Not action Is Nothing Then
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing) Then GoTo m100
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing) Then GoTo m100
        End If

        ' Adds one VPFlowRow per document, company and type, summed over four unioned sources.
        ' First, the opening snapshot's DueTotalAmount gives the opening balance. Second, for
        ' Income/Outgo documents present in both snapshots, the opening TotalAmount minus the
        ' closing TotalAmount is counted as paid. Third, for documents found only in the closing
        ' snapshot, TotalAmount goes to Amount, or to Paid for Income/Outgo. Fourth, closing
        ' vouchers absent from the opening snapshot count as paid. K gives each part a sign by
        ' DocType, and FBalance = IBalance + Amount*K - Paid*K. For example, an opening balance of
        ' 100 plus a new voucher of 30 on a non-PDInvoice, non-Income document (K = 1) gives Paid
        ' 30 and FBalance 70.
        mSAFConnect.ExecuteSQL("insert into VPFlowRow (IDVPFlow, IDGDocument, IDGRCompany, DocType" & vbNewLine & _
            "   , IBalance, IBalanceBase, IBalanceRef" & vbNewLine & _
            "   , Amount, AmountBase, AmountRef, PaidAmount, PaidAmountBase, PaidAmountRef" & vbNewLine & _
            "   , FBalance, FBalanceBase, FBalanceRef)" & vbNewLine & _
            "select " & FromID & ", A.IDGDocument, A.IDGRCompany, A.DocType" & vbNewLine & _
            "   , sum(A.B), sum(A.BBase), sum(A.BRef)" & vbNewLine & _
            "   , sum(A.A*A.K), sum(A.ABase*A.K), sum(A.ARef*A.K), sum(A.PA*A.K), sum(A.PABase*A.K), sum(A.PARef*A.K)" & vbNewLine & _
            "   , sum(A.B)+sum(A.A*A.K)-sum(A.PA*A.K), sum(A.BBase)+sum(A.ABase*A.K)-sum(A.PABase*A.K), sum(A.BRef)+sum(A.ARef*A.K)-sum(A.PARef*A.K)" & vbNewLine & _
            "from (" & vbNewLine & _
            "	    select IDGDocument, IDGRCompany, DocType, 1.00 as K" & vbNewLine & _
            "		    , DueTotalAmount as B, DueTotalAmountBase as BBase, DueTotalAmountRef as BRef, 0 as A, 0 as ABase, 0 as ARef, 0 as PA, 0 as PABase, 0 as PARef" & vbNewLine & _
            "	    from VPIMadeOutDoc" & vbNewLine & _
            "		where IDVPInvoicesMadeOut=" & openingID & vbNewLine & _
            "		union all select A.IDGDocument, A.IDGRCompany, A.DocType, case when A.DocType=N'PDInvoice' or A.DocType=N'Outgo' then 1.00 else -1.00 end" & vbNewLine & _
            "			, 0, 0, 0, 0, 0, 0" & vbNewLine & _
            "			, A.TotalAmount-B.TotalAmount, A.TotalAmountBase-B.TotalAmountBase, A.TotalAmountRef-B.TotalAmountRef" & vbNewLine & _
            "		from VPIMadeOutDoc A inner join VPIMadeOutDoc B on A.IDGDocument=B.IDGDocument" & vbNewLine & _
            "		where A.IDVPInvoicesMadeOut=" & openingID & " and B.IDVPInvoicesMadeOut=" & closingID & " and (A.DocType=N'Income' or A.DocType=N'Outgo')" & vbNewLine & _
            "		union all select IDGDocument, IDGRCompany, DocType, case when DocType=N'PDInvoice' or DocType=N'Outgo' then -1.00 else 1.00 end" & vbNewLine & _
            "			, 0, 0, 0" & vbNewLine & _
            "			, case when DocType=N'Income' or DocType=N'Outgo' then 0 else TotalAmount end, case when DocType=N'Income' or DocType=N'Outgo' then 0 else TotalAmountBase end, case when DocType=N'Income' or DocType=N'Outgo' then 0 else TotalAmountRef end" & vbNewLine & _
            "			, case when DocType=N'Income' or DocType=N'Outgo' then TotalAmount else 0 end, case when DocType=N'Income' or DocType=N'Outgo' then TotalAmountBase else 0 end, case when DocType=N'Income' or DocType=N'Outgo' then TotalAmountRef else 0 end" & vbNewLine & _
            "		from VPIMadeOutDoc" & vbNewLine & _
            "		where IDVPInvoicesMadeOut=" & closingID & " and not exists(select * from VPIMadeOutDoc X where X.IDVPInvoicesMadeOut=" & openingID & " and VPIMadeOutDoc.IDGDocument=X.IDGDocument)" & vbNewLine & _
            "		union all select D.IDGDocument, D.IDGRCompany, D.DocType, case when DocType=N'PDInvoice' or DocType=N'Income' then -1.00 else 1.00 end" & vbNewLine & _
            "			, 0, 0, 0, 0, 0, 0, V.DocAmount, V.DocAmountBase, V.DocAmountRef" & vbNewLine & _
            "		from VPIMadeOutDoc D inner join VPIMadeOutVoucher V on D.ID=V.IDVPIMadeOutDoc" & vbNewLine & _
            "		where D.IDVPInvoicesMadeOut=" & closingID & " and V.IDVPInvoicesMadeOut=" & closingID & vbNewLine & _
            "			and not exists(select * from VPIMadeOutVoucher X where X.IDVPInvoicesMadeOut=" & openingID & " and V.IDVDVoucher=X.IDVDVoucher)" & vbNewLine & _
            "       ) A" & vbNewLine & _
            "group by A.IDGDocument, A.IDGRCompany, A.DocType", SQLExecuteEnum.SQLExecute)
        If Not action Is Nothing Then
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing) Then GoTo m100
        End If

        ' Adds detail lines to the rows just inserted, joined on R.IDGDocument, so it must run
        ' after the row insert and before the row deletes and the unlinking below. There are three
        ' sources. The first is closing documents dated on or after BeginDate. The second is new
        ' vouchers, typed Income when they sit on a PDInvoice or Outgo document and Outgo
        ' otherwise. The third is, for opening Income/Outgo documents, the closing documents they
        ' appear on as vouchers. A line is kept only if its row has base amount or payment, its
        ' document's DocState is not 'F', or a finished zero-amount row still has a balance and a
        ' voucher dated after EndDate.
        mSAFConnect.ExecuteSQL("insert into VPFlowDoc (IDVPFlow, IDVPFlowRow, IDGDocument, DocType, IsOutgo, Amount, AmountBase, AmountRef)" & vbNewLine & _
            "select " & FromID & ", R.ID, A.IDSourceDoc, A.DocType, A.IsOutgo, A.A, A.ABase, A.ARef" & vbNewLine & _
            "from VPFlowRow R" & vbNewLine & _
            "   inner join (" & vbNewLine & _
            "			select IDGDocument, IDGDocument as IDSourceDoc, DocType, case when DocType=N'PDInvoice' or DocType=N'Outgo' then 1 else 0 end as IsOutgo" & vbNewLine & _
            "				, TotalAmount as A, TotalAmountBase as ABase, TotalAmountRef as ARef" & vbNewLine & _
            "			from VPIMadeOutDoc" & vbNewLine & _
            "			where IDVPInvoicesMadeOut=" & closingID & " and DocDate>=" & SAFServFunctions.SQLDate(BeginDate) & vbNewLine & _
            "			union all select V.IDGDocument, V.IDVDVoucher, case when DocType=N'PDInvoice' or DocType=N'Outgo' then N'Income' else N'Outgo' end, V.IsOutgo" & vbNewLine & _
            "				, V.DocAmount, V.DocAmountBase, V.DocAmountRef" & vbNewLine & _
            "			from VPIMadeOutDoc D inner join VPIMadeOutVoucher V on D.ID=V.IDVPIMadeOutDoc" & vbNewLine & _
            "			where D.IDVPInvoicesMadeOut=" & closingID & " and V.IDVPInvoicesMadeOut=" & closingID & vbNewLine & _
            "				and not exists(select * from VPIMadeOutVoucher X where X.IDVPInvoicesMadeOut=" & openingID & " and V.IDVDVoucher=X.IDVDVoucher)" & vbNewLine & _
            "			union all select A.IDGDocument, B.IDGDocument, B.DocType, V.IsOutgo" & vbNewLine & _
            "				, V.DocAmount, V.DocAmountBase, V.DocAmountRef" & vbNewLine & _
            "			from VPIMadeOutDoc A" & vbNewLine & _
            "				inner join VPIMadeOutVoucher V on A.IDGDocument=V.IDVDVoucher" & vbNewLine & _
            "				inner join VPIMadeOutDoc B on V.IDGDocument=B.IDGDocument" & vbNewLine & _
            "			where A.IDVPInvoicesMadeOut=" & openingID & " and B.IDVPInvoicesMadeOut=" & closingID & " and V.IDVPInvoicesMadeOut=" & closingID & " and (A.DocType=N'Income' or A.DocType=N'Outgo')" & vbNewLine & _
            "			) A on R.IDGDocument=A.IDGDocument" & vbNewLine & _
            "   inner join GDocument D on D.ID=R.IDGDocument" & vbNewLine & _
            "where R.IDVPFlow=" & FromID & vbNewLine & _
            "   and ((R.AmountBase<>0 or R.PaidAmountBase<>0)" & vbNewLine & _
            "       or D.DocState<>N'F'" & vbNewLine & _
            "       or (R.AmountBase=0 and R.FBalanceBase<>0 and D.DocState=N'F'" & vbNewLine & _
            "           and exists(select * from VDVoucherRow X inner join GDocument Y on Y.ID=X.IDVDVoucher where R.IDGDocument=X.IDSourceDoc and Y.DocDate>" & SAFServFunctions.SQLDate(EndDate) & ")))", SQLExecuteEnum.SQLExecute)
        If Not action Is Nothing Then
            If Not action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing) Then GoTo m100
        End If

        ' When ShowNullFlows is set, a row is removed only if everything in it is zero, or if it
        ' has no movement, no final balance and no detail lines. Otherwise, any row without Amount
        ' or Paid is removed. For example, a row with IBalance 100, no movement and FBalance 100
        ' is kept only when ShowNullFlows is set.
        If ShowNullFlows Then
            mSAFConnect.ExecuteSQL("delete R" & vbNewLine & _
                "from VPFlowRow R" & vbNewLine & _
                "where R.IDVPFlow=" & FromID & vbNewLine & _
                "   and ((R.IBalance=0 and R.IBalanceBase=0 and R.Amount=0 and R.AmountBase=0 and R.PaidAmount=0 and R.PaidAmountBase=0 and R.FBalance=0 and R.FBalanceBase=0)" & vbNewLine & _
                "       or (R.Amount=0 and R.AmountBase=0 and R.PaidAmount=0 and R.PaidAmountBase=0 and R.FBalance=0 and R.FBalanceBase=0 and not exists (select * from VPFlowDoc X where R.ID=X.IDVPFlowRow)))")
        Else
            mSAFConnect.ExecuteSQL("delete R" & vbNewLine & _
                "from VPFlowRow R" & vbNewLine & _
                "where R.IDVPFlow=" & FromID & vbNewLine & _
                "   and R.Amount=0 and R.AmountBase=0 and R.PaidAmount=0 and R.PaidAmountBase=0")
        End If

        ' Rows for documents dated on or after BeginDate lose their document link but keep their
        ' amounts. This runs after the VPFlowDoc insert, which still needed that link to match
        ' detail lines to rows.
        mSAFConnect.ExecuteSQL("update R set IDGDocument=null" & vbNewLine & _
            "from VPFlowRow R inner join GDocument D on D.ID=IDGDocument" & vbNewLine & _
            "where R.IDVPFlow=" & FromID & " and D.DocDate>=" & SAFServFunctions.SQLDate(BeginDate), SQLExecuteEnum.SQLNonquery)

        ' SwitchBaseRefFields makes the same pair of calls. Here, however, a False result from
        ' either call aborts the report and shows the error.
        If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "VPFlowRow", pParams, "IDVPFlow=" & FromID) Then
            GoTo m100
        End If
        If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "VPFlowDoc", pParams, "IDVPFlow=" & FromID) Then
            GoTo m100
        End If

        ' pParams is passed ByRef, so the caller can read the flow ID back from ReturnID.
        SAFServFunctions.ParamsValue(pParams, "ReturnID") = FromID

        mSAFConnect.Attributes(SAFTypeLibNET.ISAFConnectAttributeEnum.SAFConnectAttributeEnlistmentTable) = "VPFlowRow"

        succeeded = True

        ' Sets the return value without leaving the function, so execution falls through to the
        ' same cleanup that failures reach.
        MakeReport = True

m100:
        ' Errors are ignored from here on, so a failed delete or callback does not stop the
        ' remaining cleanup steps.
        On Error Resume Next
        snapshot = Nothing
        ' flowHeader is kept open until this point because both snapshots copy their filters from
        ' its current record.
        flowHeader = Nothing
        ' A nonzero ID converts to True, so a snapshot that was never created (ID 0) is skipped.
        ' Its voucher rows and documents are deleted before its header.
        If openingID Then
            mSAFConnect.ExecuteSQL("delete from VPIMadeOutVoucher where IDVPInvoicesMadeOut=" & openingID & ";delete from VPIMadeOutDoc where IDVPInvoicesMadeOut=" & openingID & ";" & vbNewLine & _
                "delete from VPInvoicesMadeOut where ID=" & openingID, SQLExecuteEnum.SQLNonquery)
        End If
        If closingID Then
            mSAFConnect.ExecuteSQL("delete from VPIMadeOutVoucher where IDVPInvoicesMadeOut=" & closingID & ";delete from VPIMadeOutDoc where IDVPInvoicesMadeOut=" & closingID & ";" & vbNewLine & _
                "delete from VPInvoicesMadeOut where ID=" & closingID, SQLExecuteEnum.SQLNonquery)
        End If
        ' The last progress step is sent on both success and failure. The translated error message
        ' appears only when succeeded was never set, and the dialog is then removed.
        If Not action Is Nothing Then
            action.Notify(1001, enuSAFNotifies.SAFNotifyNextProgress, "", Nothing)
            If Not succeeded Then
                action.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageENU), SAFMsgBoxStyle.SAFMsgError, "", "")
            End If
            ' uninit progress dialog
            action.Notify(1001, enuSAFNotifies.SAFNotifyRemoveProgress, "", Nothing)
        End If

    End Function
#End Region

    ''' <summary>
    ''' Has an empty body. Calling it through Execute("AfterUpdate") returns Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)

    End Function

    ''' <summary>
    ''' Applies SwitchCurFields to this flow's VPFlowRow and VPFlowDoc rows, using the first "ID"
    ''' value in pParams. Errors are ignored, so the second call runs even if the first fails, and
    ''' the function returns Nothing.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
        Dim ID As Integer
        On Error Resume Next

        ID = SAFServFunctions.ParamsValue(pParams, "ID", 1)

        SAFServFunctions.SwitchCurFields(mSAFConnect, "VPFlowRow", pParams, "IDVPFlow=" & ID)
        SAFServFunctions.SwitchCurFields(mSAFConnect, "VPFlowDoc", pParams, "IDVPFlow=" & ID)

    End Function

    ''' <summary>
    ''' When no params are passed, a fresh params object is created, with "ID" set only if pID is
    ''' nonzero. Because params is ByRef, the caller receives that new object. Option Compare Text
    ''' makes the name match case-insensitive, so "makereport" reaches MakeReport. Names not listed
    ''' here are handled by mData.Execute.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If (pID <> 0) Then
                SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If

        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "SwitchBaseRefFields" : Return SwitchBaseRefFields(params)
            Case "MakeReport" : Return MakeReport(params)
            Case Else : Return mData.Execute(name, params)
        End Select
    End Function

    ' Initializes all object fields
    Private Sub InitFields()
        ' Rebuilds mData's field list. It is called once, from the SAFConnect setter. Clearing the
        ' list first means a second call would not duplicate fields. Query is set only after every
        ' field has been added.
        Dim field As ISAFField
        Dim fields As ISAFFields = mData.Fields

        'Clear fields collection
        fields.Clear()

        ' Adding field ID
        'Field: ID
        field = fields.newfield
        With field
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            ' ID is the read-only primary key. MakeReport reads the snapshots' ID fields the same
            ' way after saving them.
            .IndexType = IndexTypeEnum.SAFIndexPrimary
        End With
        fields.Add(field)

        ' Adding field SYS_FLAGS
        'Field: SYS_FLAGS
        field = fields.newfield
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFBits
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        fields.Add(field)

        ' Adding field SHOWNULLFLOWS
        'Field: SHOWNULLFLOWS
        field = fields.newfield
        With field
            .Name = "SHOWNULLFLOWS"
            .FType = SAFDataType.SAFBoolean
            ' The default is TRUE, which makes MakeReport use the narrower row-delete rule and
            ' keep rows that carry only balances.
            .DefaultValue = "TRUE"
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        End With
        fields.Add(field)

        ' Adding field REPORTTYPE
        'Field: REPORTTYPE
        field = fields.newfield
        With field
            .Name = "REPORTTYPE"
            .FType = SAFDataType.SAFString
            ' A single-character code that MakeReport copies unchanged into each snapshot's
            ' ReportType.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        End With
        fields.Add(field)

        ' Adding field GRCOMPANYIDS
        'Field: GRCOMPANYIDS
        field = fields.newfield
        With field
            .Name = "GRCOMPANYIDS"
            ' Like BRACCOUNTIDS, this collection is copied as it stands into both snapshots as a
            ' filter.
            .FType = SAFDataType.SAFStringCollection
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        End With
        fields.Add(field)

        ' Adding field ENDDATE
        'Field: ENDDATE
        field = fields.newfield
        With field
            .Name = "ENDDATE"
            ' ENDDATE and BEGINDATE are required here, and MakeReport also stops when either one
            ' reads back as an empty date.
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        End With
        fields.Add(field)

        ' Adding field BRACCOUNTIDS
        'Field: BRACCOUNTIDS
        field = fields.newfield
        With field
            .Name = "BRACCOUNTIDS"
            .FType = SAFDataType.SAFStringCollection
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        End With
        fields.Add(field)

        ' Adding field BEGINDATE
        'Field: BEGINDATE
        field = fields.newfield
        With field
            .Name = "BEGINDATE"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        End With
        fields.Add(field)

        ' Adding field IDSAFUSER
        'Field: IDSAFUSER
        field = fields.newfield
        With field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeLookup) = True
        End With
        fields.Add(field)

        ' Adding field IDBRACCOUNTCAT
        'Field: IDBRACCOUNTCAT
        field = fields.newfield
        With field
            .Name = "IDBRACCOUNTCAT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeLookup) = True
        End With
        fields.Add(field)

        ' Adding field IDGRCOMPANYCAT
        'Field: IDGRCOMPANYCAT
        field = fields.newfield
        With field
            .Name = "IDGRCOMPANYCAT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeLookup) = True
        End With
        fields.Add(field)

        ' Adding field IDSAFShortCut
        'Field: IDSAFShortCut
        field = fields.newfield
        With field
            .Name = "IDSAFShortCut"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeLookup) = True
            .IndexType = IndexTypeEnum.SAFIndexForeign
        End With
        fields.Add(field)

        ' Adding field IDSAFForms
        'Field: IDSAFForms
        field = fields.newfield
        With field
            .Name = "IDSAFForms"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeLookup) = True
            .IndexType = IndexTypeEnum.SAFIndexForeign
        End With
        fields.Add(field)

        'Field: CurrencyMode
        field = fields.newfield
        With field
            .Name = "CurrencyMode"
            .FType = SAFDataType.SAFString
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        End With
        fields.Add(field)



        ' Adding field VPFLOWROW
        'Field: VPFLOWROW
        field = fields.newfield
        ' Child rows are linked by filling IDVPFLOW=<?> with this record's ID. Deep cascade and
        ' the auxiliary flag apply here, whereas VPFLOWDOC below gets plain cascade only. These
        ' are the same two tables that MakeReport fills.
        With field
            .Name = "VPFLOWROW"
            .FType = SAFDataType.SAFEmbeddedObject
            .LinkObject = "VPFLOWROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeCascade _
                    Or LinkAttributeEnum.SAFLinkAttributeCascadeDeep _
                    Or LinkAttributeEnum.SAFAuxiliary
            .LinkQuery = "IDVPFLOW=<?>"
            With .LinkProperty
                .Name = "IDVPFLOW"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        ' Adding field SAFUSER
        'Field: SAFUSER
        field = fields.newfield
        With field
            .Name = "SAFUSER"
            .FType = SAFDataType.SAFEmbeddedObject
            .LinkObject = "SAFUSER"
            ' This lookup and the two below it resolve a single record by ID=<?>, filled from the
            ' matching ID field on this record.
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(field)

        ' Adding field BRACCOUNTCAT
        'Field: BRACCOUNTCAT
        field = fields.newfield
        With field
            .Name = "BRACCOUNTCAT"
            .FType = SAFDataType.SAFEmbeddedObject
            .LinkObject = "BRACCOUNTCAT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNTCAT"
            End With
        End With
        fields.Add(field)

        ' Adding field GRCOMPANYCAT
        'Field: GRCOMPANYCAT
        field = fields.newfield
        With field
            .Name = "GRCOMPANYCAT"
            .FType = SAFDataType.SAFEmbeddedObject
            .LinkObject = "GRCOMPANYCAT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANYCAT"
            End With
        End With
        fields.Add(field)

        ' Adding field VPFLOWDOC
        'Field: VPFLOWDOC
        field = fields.newfield
        With field
            .Name = "VPFLOWDOC"
            .FType = SAFDataType.SAFEmbeddedObject
            .LinkObject = "VPFLOWDOC"
            .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeCascade
            .LinkQuery = "IDVPFLOW=<?>"
            With .LinkProperty
                .Name = "IDVPFLOW"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        ' All records are selected. Child tables are reached through the embedded links above
        ' rather than through this query.
        mData.Query = "SELECT * FROM VPFLOW"
    End Sub

#Region "Data Members"

    ''' <summary>
    ''' The type name reported to the platform.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "VPFlow"
        End Get
    End Property

    ''' <summary>
    ''' Most members in this region forward to mData unchanged. Update and the Field setter add
    ''' their own steps.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        ' Runs SAFServFunctions.CheckIDFields over mData before each save.
        SAFServFunctions.CheckIDFields(mData)
        Return mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDefaultDirection) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, _
        Optional ByVal start As Object = Nothing, _
        Optional ByVal fields As Object = Nothing, _
        Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter forwards to mData, while the setter takes one of three paths. Object references
    ''' go straight to mData; strings are excluded because they are references in .NET. Dotted names
    ''' are split at the first dot: for "VPFLOWROW.Amount" the dot is at position 10, so "VPFLOWROW"
    ''' selects the embedded object and "Amount" is set on it. Everything else goes through
    ''' let_Field.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Before a dotted assignment, cascade update, cascade delete and auxiliary are
                ' switched on for mData. They remain on afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFCascadeUpdate Or _
                             ISAFObjectAttributeEnum.SAFCascadeDelete Or _
                             ISAFObjectAttributeEnum.SAFAuxiliary, True)
                Dim n As Integer, o As ISAFObject
                n = InStr(1, pIndex, ".", CompareMethod.Binary)
                o = mData.Field(Left(pIndex, n - 1))
                o.Field(Mid(pIndex, n + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' A few keys are answered here, and all others are passed to mData. The primary-key params
    ''' name ID as both the clustered and the primary key.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object _
        Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFPrimaryParamsKeys
                    Dim pParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(pParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
                    Return pParams
                Case ISAFObjectAttributeEnum.SAFEnlistmentTableArray
                    Dim enlistedTables(,) As Object
                    ' The upper bounds (1, 2) create two rows of three columns each: the table,
                    ' its link column to this record, and a False flag. The two tables match the
                    ' VPFLOWROW and VPFLOWDOC links.
                    ReDim enlistedTables(1, 2)
                    enlistedTables(0, 0) = "VPFlowRow"
                    enlistedTables(0, 1) = "IDVPFLOW"
                    enlistedTables(0, 2) = False
                    enlistedTables(1, 0) = "VPFlowDoc"
                    enlistedTables(1, 1) = "IDVPFLOW"
                    enlistedTables(1, 2) = False
                    Return enlistedTables
                Case ISAFObjectAttributeEnum.SAFObjectErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFAllowNull
                    Return False
                Case ISAFObjectAttributeEnum.SAFReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.SAFActiveConnection
                    Return 48
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string objects are assigned by
            ' reference, and other values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData, points its Parent back at this wrapper, hands it the
    ''' connection and builds its fields. Later assignments replace only mSAFConnect and are not
    ''' passed on to mData.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal psaf As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = psaf

            If mData Is Nothing Then
                ' InitFields reads mData.Fields, so it can run only after mData exists.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A plain stored value. The framework's parent link for the inner object is set separately, in
    ''' the SAFConnect setter.
    ''' </summary>
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

End Class
