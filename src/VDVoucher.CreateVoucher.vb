Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Imports Mellaria.SAF.ServFunctions


Partial Public Class VDVoucher
    Implements SAFTypeLibNET.ISAFObject
    Implements ISAFCallback

    ''' <summary>
    ''' Reads ID.n, VTypeName, CallBack, OverWrite, Amount, Amount_&lt;id&gt;,
    ''' IDGRCurrency_&lt;id&gt; and IDGRCurrency from Params. It writes TargetID.n, ReturnID and, on
    ''' termination, Cancelled back into Params.
    ''' </summary>
    Public Function CreateVoucher(ByRef Params As ISAFParams) As Object
        Dim ErrTxt As String = ""
        Dim Callback As SAFTypeLibNET.ISAFCallback = Nothing
        Dim DocsCreated As Boolean
        Dim AllDocsPaid As Boolean
        Dim SingleDoc As Boolean
        Dim CurRec As Integer
        Dim CreateVDV As Boolean
        Dim DocDate As Date
        Dim DocType As Boolean
        Dim SkipDialog As Boolean
        Dim DocTypeName As String
        Dim ErrDescr As String
        Dim ErrNo As Integer
        Dim ID As Integer
        Dim RndNo As Integer
        Dim VID As Integer
        Dim VoucherID As Integer
        Dim RecPayments As Integer

        ' The result stays Nothing unless the whole run succeeds, in which case it becomes True.
        CreateVoucher = Nothing
        ' Any runtime error jumps to the shared cleanup, which records Erl and the error
        ' description for the failure message.
        On Error GoTo lbError

        ID = mSAFConnect.UserID

        ' User option with default 0. When it is set, each row also stores the document's total
        ' and open remainder, and zero-amount rows are kept later instead of being deleted.
        Dim RowsFromSourceDoc As Boolean = mSAFConnect.GetUserOption(ID, "VDVoucher", "RowsFromSourceDoc", 0, False)

        ' The callback is optional. Every message, dialog and termination check below is skipped
        ' without one, so the method can run unattended.
        If Params.Exists("CallBack") Then
            Callback = ParamsValue(Params, "CallBack")
        End If

        If Not Callback Is Nothing Then
            Callback.Notify(1001, enuSAFNotifies.enuSAFProgress, "", 13)
        End If

        Dim PaymentType As String
        Dim TableName As String
        Dim DocObject As String

        ' SingleDoc marks exactly one selected document.
        If ParamsCount(Params, "ID") = 1 Then
            SingleDoc = True
        End If

        PaymentType = Trim(CStr(ParamsValue(Params, "VTypeName")))

        ' Each payment type fixes the source document object, the target table and the direction,
        ' and DocType is True only for the two Out types. Any other VTypeName leaves through Exit
        ' Function, returning Nothing without reaching lbFinally: no table is created and no
        ' progress end is reported.
        If PaymentType = "VDCashIn" Then
            DocObject = "SDInvoice"
            TableName = "VDCash"
            DocTypeName = "In"
        ElseIf PaymentType = "VDCashOut" Then
            DocObject = "PDInvoice"
            TableName = "VDCash"
            DocTypeName = "Out"
            DocType = True
        ElseIf PaymentType = "VDBankIn" Then
            DocObject = "SDInvoice"
            TableName = "VDBank"
            DocTypeName = "In"
        ElseIf PaymentType = "VDBankOut" Then
            DocObject = "PDInvoice"
            TableName = "VDBank"
            DocTypeName = "Out"
            DocType = True
        Else
            Exit Function
        End If

        ' Builds the option key used for ExchangeRate and DocDate: VDBankOut gives
        ' "PDInvoice.VDBankOut" and VDCashIn gives "SDInvoice.VDCashIn".
        DocTypeName = DocObject + "." + TableName + DocTypeName
        DocsCreated = False

        Dim oRS As SAFTypeLibNET.ISAFObject
        Dim objDoc As SAFTypeLibNET.ISAFObject
        Dim Params2 As ISAFParams
        Dim DefPar As ISAFParams
        Dim Obj As SAFTypeLibNET.ISAFObject
        Dim NewAmt As Decimal
        Dim NewAmtBase As Decimal
        Dim OldAmt As Decimal
        Dim InvRef As String
        Dim BankRefNo As String
        Dim InvRefList() As String
        Dim CurID As Integer
        Dim CurID2 As Integer
        Dim CurName As String
        Dim RecID As Decimal
        Dim Index As Integer
        Dim RecAmt As Decimal
        Dim RecAmt2 As Decimal
        Dim RecAmtBase As Decimal
        Dim AmountBase As Decimal

        ' mReverseRate is set only when the base currency's code is EUR. It later makes the dialog
        ' show the inverse of mNewRate.
        mBaseCurrency = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
        oRS = mSAFConnect.Parent.InitObject("SELECT Code FROM GRCurrency WHERE ID=" + CStr(mBaseCurrency), "", "", "", SAFRecordSetType.enuSAFDynamicset)
        If Not oRS.EOF Then
            If CStr(oRS.Field("Code")) = "EUR" Then
                mReverseRate = True
            End If
        End If
        oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
        oRS = Nothing

        Randomize()

        ' Int(99999*Rnd()+1) lies in 1..99999, so RndNo ranges over 900001..999999. For example,
        ' Rnd() = 0.5 gives Int(49999.5 + 1) = 50000, and RndNo becomes 950000. Randomize seeds
        ' Rnd from the system timer beforehand.
        RndNo = "9" & Format(Int((99999 * Rnd()) + 1), "00000")

        ' The table name carries that number, e.g. tmpInvoiceIDs_950000, and the same number is
        ' reused below when the stored procedure option is off.
        mTempTable = "tmpInvoiceIDs_" & CStr(RndNo)

        ' Each row describes one source document. TAmount is the amount to pay in IDGRCurrency and
        ' TAmountBase its base-currency value. DueAmount is the open remainder, ParamsAmount the
        ' amount passed by the caller, and TargetID is read back after the stored procedure runs.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & mTempTable + " (DocID int, OldAmount decimal(19,5), OldAmountBase money, TAmount decimal(19,5), TAmountBase decimal(19,5), IDGRCurrency int, ExchangeRate money, ExchangeRateRef money, DueAmount money, ParamsAmount money, TargetID int)", SQLExecuteEnum.enuSQLRemote)

        ' From here on, a failure makes lbFinally delete the documents recorded as created.
        DocsCreated = True

        ' OverWrite handles only the first ID and skips the dialog. A zero ID ends the run at
        ' lbExit with CreateVDV still False, so lbFinally runs its failure branch.
        If ParamsValue(Params, "OverWrite") Then
            SkipDialog = True
            VID = ParamsValue(Params, "ID", "1")

            If VID = 0 Then
                GoTo lbExit
            End If

            ' The subquery counts pairs of voucher rows that share a voucher with a row pointing
            ' at this document. Requiring fewer than 2 keeps only documents that no voucher row
            ' references, or that exactly one voucher row references in a voucher with no other
            ' rows. VID in the result is the lowest such voucher ID.
            oRS = mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRCurrency, A.TotalAmount, (SELECT MIN(R.IDVDVoucher) FROM VDVoucherRow R WHERE A.ID=R.IDSourceDoc) AS VID FROM GDocument A WHERE A.ID=" + CStr(VID) + " AND (SELECT COUNT(*) FROM VDVoucherRow X INNER JOIN VDVoucherRow Y ON X.IDVDVoucher=Y.IDVDVoucher WHERE A.ID=X.IDSourceDoc)<2", "", "", "", SAFRecordSetType.enuSAFDynamicset)

            If oRS.EOF Then
                oRS = Nothing
                GoTo lbExit
            Else
                ' A zero Amount parameter falls back to the document's TotalAmount; Amount 0 with
                ' TotalAmount 240 gives RecAmt and NewAmt of 240.
                RecAmt = ParamsValue(Params, "Amount")
                If RecAmt = 0 Then
                    RecAmt = oRS.Field("TotalAmount")
                End If
                NewAmt = RecAmt

                VoucherID = oRS.Field("VID")
            End If

            ' The same amount fills OldAmount and TAmount. DueAmount and ParamsAmount are 0, so
            ' the later rescaling of mOriginalAmount is skipped on this path.
            mSAFConnect.ExecuteSQL("INSERT INTO " + mTempTable + " (DocID, OldAmount, TAmount, IDGRCurrency, DueAmount, ParamsAmount) VALUES(" + CStr(VID) + ", " + SQLDouble(RecAmt) + ", " + SQLDouble(RecAmt) + ", " + CStr(oRS.Field("IDGRCurrency")) + ", 0, 0)", SQLExecuteEnum.enuSQLDefault)

            oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
            oRS = Nothing

        Else
            If RowsFromSourceDoc Then

                For Each IDPar As ISAFParams In ParamsObject(Params, "ID")

                    VID = ParamsValue(IDPar, "")

                    ' A zero ID converts to False here and is skipped. An ID with no GDocument row
                    ' is skipped too.
                    If VID Then
                        ' PaidAmount is TotalAmount minus the DocAmount already booked in voucher
                        ' rows for the document, i.e. the open remainder. For example, a total of
                        ' 1000 with rows of 300 and 200 gives 500, and ISNULL gives the full total
                        ' when no rows exist.
                        oRS = mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRCurrency, A.TotalAmount, A.TotalAmountBase, (A.TotalAmount-(SELECT ISNULL(SUM(R.DocAmount),0) FROM VDVoucherRow R WHERE A.ID=R.IDSourceDoc)) AS PaidAmount FROM GDocument A WHERE A.ID=" + CStr(VID), "", "", "", SAFRecordSetType.enuSAFDynamicset)
                        If Not oRS.EOF Then
                            RecAmt = ParamsValue(Params, "Amount_" + CStr(VID))
                            RecID = ParamsValue(Params, "IDGRCurrency_" + CStr(VID))

                            ' Without both a caller amount and a caller currency for this
                            ' document, the row stores the total as OldAmount, the remainder as
                            ' TAmount and DueAmount, and the document's own currency. Or evaluates
                            ' both sides.
                            If RecAmt = 0 Or RecID = 0 Then
                                mSAFConnect.ExecuteSQL("INSERT INTO " + mTempTable + " (DocID, OldAmount, TAmount, OldAmountBase, IDGRCurrency, DueAmount, ParamsAmount) VALUES(" + CStr(VID) + ", " + SQLDouble(oRS.Field("TotalAmount")) + ", " + SQLDouble(oRS.Field("PaidAmount")) + ", " + SQLDouble(oRS.Field("TotalAmountBase")) + ", " + CStr(oRS.Field("IDGRCurrency")) + ", " + SQLDouble(oRS.Field("PaidAmount")) + ", 0)", SQLExecuteEnum.enuSQLDefault)

                            ElseIf ParamsCount(Params, "ID") > 1 And Not CDec(oRS.Field("PaidAmount")) = RecAmt Then
                                ' With several documents, a caller amount that differs from a
                                ' document's remainder cannot be applied, so the run stops after
                                ' the message. CreateVDV = True keeps lbFinally from deleting
                                ' anything or adding its own error.
                                If Not Callback Is Nothing Then
                                    Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_MultipleDocsNotSupported", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent), SAFMsgBoxStyle.MsgBoxInformation, "", "", 0)
                                End If

                                CreateVDV = True
                                GoTo lbExit

                            Else
                                ' A single document, or several whose caller amounts equal their
                                ' remainders, keep the caller's amount and currency. ParamsAmount
                                ' records that amount for the later rescaling of mOriginalAmount.
                                mSAFConnect.ExecuteSQL("INSERT INTO " + mTempTable + " (DocID, OldAmount, TAmount, IDGRCurrency, DueAmount, ParamsAmount) VALUES(" + CStr(VID) + ", " + SQLDouble(oRS.Field("TotalAmount")) + ", " + SQLDouble(RecAmt) + ", " + CStr(RecID) + ", " + SQLDouble(oRS.Field("PaidAmount")) + ", " + SQLDouble(RecAmt) + ")", SQLExecuteEnum.enuSQLDefault)

                            End If
                        End If
                        oRS = Nothing
                    End If
                Next

                oRS = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDGRCurrency FROM " + mTempTable, "", "", "", SAFRecordSetType.enuSAFDynamicset)

                ' Exactly one currency across the rows lets the run continue, and several stop
                ' with a message. An empty table leaves through lbExit with CreateVDV False, which
                ' the finally block handles as a failure.
                If oRS.Count = 1 Then
                ElseIf oRS.Count > 1 Then
                    If Not Callback Is Nothing Then
                        Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_MultipleDocsNotSupported", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent), SAFMsgBoxStyle.MsgBoxInformation, "", "", 0)
                    End If
                    CreateVDV = True
                    GoTo lbExit
                Else
                    GoTo lbExit
                End If
                oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                oRS = Nothing

            Else
                ' Without any ID there is nothing to pay, so the message is shown and the run
                ' stops.
                If ParamsCount(Params, "ID") = 0 Then
                    If Not Callback Is Nothing Then
                        Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_PaidAmountsMissing", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent), SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
                    End If
                    CreateVDV = True
                    GoTo lbExit
                Else
                    If SingleDoc = True Then
                        ' A single document with a nonzero Amount is inserted straight from
                        ' GDocument with that amount and its own currency. It then jumps over the
                        ' per-document loop to lbContinue.
                        If Not ParamsValue(Params, "Amount") = 0 Then
                            NewAmt = ParamsValue(Params, "Amount")

                            mSAFConnect.ExecuteSQL("INSERT INTO " + mTempTable + " (DocID, TAmount, IDGRCurrency, DueAmount, ParamsAmount) SELECT ID, " + SQLDouble(NewAmt) + ", IDGRCurrency, 0, 0 FROM GDocument WHERE ID=" + CStr(CInt(ParamsValue(Params, "ID", "1"))), SQLExecuteEnum.enuSQLDefault)

                            GoTo lbContinue
                        End If
                    End If

                    For Each IDPar As ISAFParams In ParamsObject(Params, "ID")

                        VID = ParamsValue(IDPar, "")

                        If VID Then
                            ' Same open-remainder calculation as in the RowsFromSourceDoc branch.
                            oRS = mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRCurrency, (A.TotalAmount-(SELECT ISNULL(SUM(R.DocAmount),0) FROM VDVoucherRow R WHERE A.ID=R.IDSourceDoc)) AS PaidAmount FROM GDocument A WHERE A.ID=" + CStr(VID), "", "", "", SAFRecordSetType.enuSAFDynamicset)

                            If Not oRS.EOF Then
                                RecAmt = ParamsValue(Params, "Amount_" + CStr(VID))
                                RecID = ParamsValue(Params, "IDGRCurrency_" + CStr(VID))

                                ' A missing caller amount or currency falls back to the remainder
                                ' and the document currency. DueAmount still records the
                                ' remainder, while ParamsAmount gets the raw Amount_<id> value
                                ' rather than the fallback.
                                If RecAmt = 0 Or RecID = 0 Then
                                    RecAmt = oRS.Field("PaidAmount")
                                    RecID = oRS.Field("IDGRCurrency")
                                End If

                                mSAFConnect.ExecuteSQL("INSERT INTO " + mTempTable + " (DocID, TAmount, IDGRCurrency, DueAmount, ParamsAmount) VALUES(" + CStr(VID) + ", " + SQLDouble(RecAmt) + ", " + CStr(RecID) + ", " + SQLDouble(oRS.Field("PaidAmount")) + ", " + SQLDouble(CDbl(ParamsValue(Params, "Amount_" + CStr(VID)))) + ")", SQLExecuteEnum.enuSQLDefault)

                            End If

                            oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                            oRS = Nothing
                        End If
                    Next

lbContinue:

                End If
            End If
        End If

        ' First of several termination checks. A False answer from Notify jumps to lbCancel, which
        ' marks Params as Cancelled.
        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
        End If

        If Not RowsFromSourceDoc Then
            ' Outside RowsFromSourceDoc, rows with no amount are dropped. No insert has written
            ' TAmountBase yet, so the TAmount test alone decides which rows go.
            mSAFConnect.ExecuteSQL("DELETE FROM " + mTempTable + " WHERE (TAmount=0 OR TAmount IS NULL) AND (TAmountBase=0 OR TAmountBase IS NULL)", SQLExecuteEnum.enuSQLDefault)
        End If

        ' An empty table after the deletions stops the run with Err_PaidInvoices.
        oRS = mSAFConnect.Parent.InitObject("SELECT Count(*) AS C FROM " + mTempTable, "", "", "", SAFRecordSetType.enuSAFStatic)
        If CInt(oRS.Field("C")) = 0 Then
            If Not Callback Is Nothing Then
                Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_PaidInvoices", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent), SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
            CreateVDV = True
            GoTo lbExit
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
        End If

        Dim ID2 As Integer
        Dim DocTypeID As Integer
        Dim DocSeriesID As Integer
        ' Document type and series come from the user's options for this payment type. Either one
        ' missing stops the run with a message prefixed by the translated payment type.
        DocTypeID = mSAFConnect.GetUserOption(ID, PaymentType, "GRDocType", 0, False)
        DocSeriesID = mSAFConnect.GetUserOption(ID, PaymentType, "GRDocSeries", 0, False)

        If DocTypeID = 0 Then
            If Not Callback Is Nothing Then
                Callback.MsgBox(1001, mSAFConnect.Parent.Translate(PaymentType, SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent) + " - " + mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent), SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
            CreateVDV = True
            GoTo lbExit
        ElseIf DocSeriesID = 0 Then
            If Not Callback Is Nothing Then
                Callback.MsgBox(1001, mSAFConnect.Parent.Translate(PaymentType, SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent) + " - " + mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent), SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
            CreateVDV = True
            GoTo lbExit
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
        End If

        Dim DocState As String = ""
        Dim FilterText As String = ""

        ' Unless the user shows archived registers, records with RECORD_STATE 'A' are filtered out
        ' of the cash desk and bank account lists.
        If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "ShowArchiveRegisters", 0, False)) Then
            FilterText = " AND RECORD_STATE<>'A'"
        End If

        DefPar = mSAFConnect.Parent.newISAFParams()

        ' Because of Option Compare Text, "VDCASH" matches the "VDCash" assigned above. mOptName
        ' names both the table holding cash desks or bank accounts and the user option that
        ' remembers the last one chosen.
        If TableName = "VDCASH" Then
            DocState = ""
            mOptName = "VRCashDesk"
            oRS = mSAFConnect.Parent.InitObject("SELECT * FROM VRCashDesk WHERE 1=1" + FilterText, "", "", "", SAFRecordSetType.enuSAFDynamicset)

        ElseIf TableName = "VDBANK" Then
            ' For outgoing bank payments DocState becomes "H" unless the user's EmptyDocState
            ' option is nonzero.
            If DocType Then
                If mSAFConnect.GetUserOption(ID, "PDInvoice.VDBankOut", "EmptyDocState", 0, False) = 0 Then
                    DocState = "H"
                Else
                    DocState = ""
                End If
            End If
            mOptName = "GRBankAccount"
            ID2 = mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)
            ' Bank accounts belong to the owner company. Ordering by ABS(IsDefault) descending
            ' puts a default account first, so the first row shows whether a default exists.
            oRS = mSAFConnect.Parent.InitObject("SELECT ID, Name AS Code, ReferenceNo, IsDefault FROM GRBankAccount WHERE IDGRCompany=" + CStr(ID2) + FilterText + " ORDER BY ABS(IsDefault) DESC", "", "", "", SAFRecordSetType.enuSAFDynamicset)
        End If

        ' No cash desk or account at all stops the run with the matching message. The "VDBank"
        ' test here is case-insensitive as well.
        If oRS.EOF Then
            If TableName = "VDBank" Then
                ErrTxt = mSAFConnect.Parent.Translate("Err_BankMissing", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent)
            Else
                ErrTxt = mSAFConnect.Parent.Translate("Err_CashMissing", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent)
            End If
            If Not Callback Is Nothing Then
                Callback.MsgBox(1001, ErrTxt, SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
            CreateVDV = True
            GoTo lbExit
        Else
            If TableName = "VDBANK" Then
                ' Without a default account, an account in a currency of the selected documents is
                ' preferred, falling back to the first listed account. With a default, the default
                ' is used.
                If CInt(oRS.Field("IsDefault")) = 0 Then
                    objDoc = mSAFConnect.Parent.InitObject("SELECT ID, Name AS Code, ReferenceNo FROM GRBankAccount INNER JOIN (SELECT DISTINCT IDGRCurrency FROM " + mTempTable + ") X ON GRBankAccount.IDGRCurrency=X.IDGRCurrency WHERE IDGRCompany=" + CStr(ID2) + FilterText, "", "", "", SAFRecordSetType.enuSAFDynamicset)

                    If Not objDoc.EOF Then
                        ID2 = objDoc.Field("ID")
                        InvRef = objDoc.Field("Code")
                    Else
                        ID2 = oRS.Field("ID")
                        InvRef = oRS.Field("Code")
                    End If

                    objDoc = Nothing

                Else
                    ID2 = oRS.Field("ID")
                    InvRef = oRS.Field("Code")
                End If

            Else
                ' For cash desks, the first desk whose currency matches a currency in the table is
                ' preferred; otherwise the first desk in the list is used.
                objDoc = mSAFConnect.Parent.InitObject("select A.ID, A.Name as Code" + vbCrLf + "from VRCashDesk A with (nolock) inner join (select distinct IDGRCurrency from " + mTempTable + ") X on A.IDGRCurrency=X.IDGRCurrency" + vbCrLf + "where 1=1" + FilterText, "", "", "", SAFRecordSetType.enuSAFDynamicset)

                If Not objDoc.EOF Then
                    ID2 = objDoc.Field("ID")
                    InvRef = objDoc.Field("Code")
                Else
                    ID2 = oRS.Field("ID")
                    InvRef = oRS.Field("Code")
                End If

                objDoc.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                objDoc = Nothing
            End If
        End If

        ' Parallel arrays sized from the record count: dlgList holds the names offered in the
        ' dialog, mIDList the matching IDs and InvRefList the bank reference numbers.
        ReDim dlgList(oRS.Count - 1)
        ReDim mIDList(oRS.Count - 1)
        ReDim InvRefList(oRS.Count - 1)

        ' A cash desk or account remembered in the user's options overrides the choice above. The
        ' loop fills the arrays and sets InvRef to the name of the row whose ID equals ID2. When
        ' ID2 is 0, it takes the first row's ID and name.
        CurRec = mSAFConnect.GetUserOption(ID, PaymentType, mOptName, 0, False)
        If Not CurRec = 0 Then
            ID2 = CurRec
        End If

        While Not oRS.EOF
            If ID2 = 0 Then
                ID2 = oRS.Field("ID")
                InvRef = oRS.Field("Code")
            Else
                If ID2 = CInt(oRS.Field("ID")) Then
                    InvRef = oRS.Field("Code")
                End If
            End If
            dlgList(Index) = oRS.Field("Code")
            mIDList(Index) = oRS.Field("ID")
            If TableName = "VDBank" Then
                InvRefList(Index) = oRS.Field("ReferenceNo")
            End If
            Index = Index + 1
            oRS.NextRec()
        End While

        oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
        oRS = Nothing

        CurName = ""

        ' Currency precedence: the IDGRCurrency parameter comes first, then the caller currency
        ' left in RecID by the last document processed above. After that comes the currency of the
        ' chosen cash desk or account, and finally the table's single currency, CurID2.
        CurID = ParamsValue(Params, "IDGRCurrency")

        If Not RecID = 0 Then
            CurID = RecID
        End If

        If CurID = 0 Then
            ' mOptName doubles as the table name, so this reads IDGRCurrency from VRCashDesk or
            ' GRBankAccount for the chosen ID2.
            oRS = mSAFConnect.Parent.InitObject("SELECT IDGRCurrency FROM " + mOptName + " WHERE ID=" + CStr(ID2), "", "", "", SAFRecordSetType.enuSAFDynamicset)
            If Not oRS.EOF Then
                CurID = oRS.Field("IDGRCurrency")
            End If
            oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
            oRS = Nothing
        End If

        oRS = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDGRCurrency FROM " + mTempTable, "", "", "", SAFRecordSetType.enuSAFDynamicset)

        ' CurID2 stays 0 when the table holds more than one currency.
        If oRS.Count = 1 Then
            CurID2 = oRS.Field("IDGRCurrency")
        End If
        oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
        oRS = Nothing

        If CurID = 0 Then
            CurID = CurID2
        End If

        ' The currency lists are filled in code order. The first row fills the empty CurName and
        ' only a row whose ID equals CurID replaces it, so a missing match leaves the
        ' alphabetically first code as the default.
        oRS = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM GRCurrency ORDER BY Code", "", "", "", SAFRecordSetType.enuSAFDynamicset)

        Index = 0

        With oRS
            ReDim dlgCurList(.Count - 1)
            ReDim mCurIDList(.Count - 1)
            While Not .EOF
                dlgCurList(Index) = .Field("Code")
                mCurIDList(Index) = .Field("ID")
                If CInt(.Field("ID")) = CurID Then
                    CurName = .Field("Code")
                ElseIf CurName = "" Then
                    CurName = .Field("Code")
                End If

                Index = Index + 1
                .NextRec()
            End While
        End With

        oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
        oRS = Nothing

        ' The rate mode comes from the option keyed by DocTypeName, with default "Current". It is
        ' upper-cased, but the later tests against "FromSourceDoc" still match because comparisons
        ' are case-insensitive.
        mCRateOption = UCase(CStr(mSAFConnect.GetUserOption(ID, DocTypeName, "ExchangeRate", "Current", False)))

        mRefCurrency = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)

        ' Counts documents whose own currency differs from the payment currency, or whose caller
        ' amount was given in a currency other than the document's. Any such row forces the
        ' current rate and sets AllDocsPaid, which later decides whether mOriginalAmount is
        ' rescaled.
        oRS = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM " + mTempTable + " T inner join GDocument D on D.ID=T.DocID WHERE D.IDGRCurrency<>" + CStr(CurID) + " or (T.ParamsAmount<>0 and D.IDGRCurrency<>T.IDGRCurrency)", "", "", "", SAFRecordSetType.enuSAFDynamicset)

        If CInt(oRS.Field("C")) > 0 Then
            mCRateOption = "Current"
            AllDocsPaid = True
        End If

        Dim DocDateOpt As String = ""

        ' For bank payments whose DocDate option is PromptDate, a single document supplies its own
        ' PromptDate. When rates come from the source documents, only the option is passed on.
        ' Otherwise the date is used only if all selected documents share one PromptDate; in every
        ' other case DocDateOpt stays empty.
        If PaymentType Like "VDBank*" Then
            If CStr(mSAFConnect.GetUserOption(ID, DocTypeName, "DocDate", "Current", False)) = "PromptDate" Then
                If SingleDoc Then
                    ' Reads PromptDate from the source object's table (SDInvoice or PDInvoice) for
                    ' the first ID.
                    oRS = mSAFConnect.Parent.InitObject("select PromptDate from " + DocObject + " where ID=" + CStr(CInt(ParamsValue(Params, "ID", "1"))), "", "", "", SAFRecordSetType.enuSAFDynamicset)
                    DocDate = oRS.Field("PromptDate")
                    oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                    oRS = Nothing
                    DocDateOpt = "PromptDate"
                ElseIf mCRateOption = "FromSourceDoc" Then
                    DocDateOpt = "PromptDate"
                Else
                    oRS = mSAFConnect.Parent.InitObject("select distinct D.PromptDate FROM " + mTempTable + " T inner join GDocument D on D.ID=T.DocID", "", "", "", SAFRecordSetType.enuSAFDynamicset)
                    If oRS.Count = 1 Then
                        DocDate = oRS.Field("PromptDate")
                        oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                        oRS = Nothing
                        DocDateOpt = "PromptDate"
                    End If
                End If
            End If
        End If

        ' A Date never assigned holds the minimum date value, so a run that found no PromptDate
        ' uses today's date.
        If DocDate < #1/1/1900# Then
            DocDate = Today()
        End If

        ' In FromSourceDoc mode each row's base amount uses its document's stored rate, rounded to
        ' 4 decimals. For example, TAmount 100 at rate 1.95583 gives 195.583.
        If mCRateOption = "FromSourceDoc" Then
            mSAFConnect.ExecuteSQL("update T" + vbCrLf + "set TAmountBase=round(T.TAmount*D.ExchangeRate,4)" + vbCrLf + "from " + mTempTable + " T inner join GDocument D with (nolock) on D.ID=T.DocID", SQLExecuteEnum.enuSQLRemote)
        Else
            ' With a reference currency configured, mRefRate is the highest conversion rate
            ' recorded for it today, or its FixedRate when that rate is 0.
            If mRefCurrency Then
                oRS = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" + SQLDate(Today(), False, False) + ") AS CRate FROM GRCurrency C WHERE C.ID=" + CStr(mRefCurrency), "", "", "", SAFRecordSetType.enuSAFDynamicset)
                If Not oRS.EOF Then
                    If CDec(oRS.Field("CRate")) = 0 Then
                        mRefRate = CDec(oRS.Field("FixedRate"))
                    Else
                        mRefRate = CDec(oRS.Field("CRate"))
                    End If
                End If
                oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                oRS = Nothing
            End If

            ' For each currency in the table, today's rate is used only when both the currency's
            ' DivThreshold and the rate are nonzero; otherwise FixedRate is used. TAmountBase =
            ' TAmount * rate, so 50 at rate 2 gives 100. mDivThreshold and mNewRate keep the last
            ' currency's values until they are recomputed below.
            oRS = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" + SQLDate(Today(), False, False) + ") AS CRate FROM GRCurrency C INNER JOIN (SELECT DISTINCT IDGRCurrency FROM " + mTempTable + ") X ON C.ID=X.IDGRCurrency", "", "", "", SAFRecordSetType.enuSAFDynamicset)
            While Not oRS.EOF
                mDivThreshold = CDec(oRS.Field("DivThresHold"))
                If Not mDivThreshold = 0 And Not CDec(oRS.Field("CRate")) = 0 Then
                    mNewRate = CDec(oRS.Field("CRate"))
                Else
                    mNewRate = CDec(oRS.Field("FixedRate"))
                End If
                mSAFConnect.ExecuteSQL("UPDATE " + mTempTable + " SET TAmountBase=TAmount*" + SQLDouble(mNewRate) + " WHERE IDGRCurrency=" + CStr(oRS.Field("ID")), SQLExecuteEnum.enuSQLDefault)
                oRS.NextRec()
            End While
            oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
            oRS = Nothing
        End If

        ' Documents carrying different stored rates switch the mode back to Current. By then, the
        ' base amounts above were already computed from those rates.
        If mCRateOption = "FromSourceDoc" Then
            oRS = mSAFConnect.Parent.InitObject("select distinct D.ExchangeRate" + vbCrLf + "from " + mTempTable + " T inner join GDocument D with (nolock) on D.ID=T.DocID", "", "", "", SAFRecordSetType.enuSAFDynamicset)
            If Not oRS.EOF Then
                If oRS.Count > 1 Then
                    mCRateOption = "Current"
                End If
            End If
            oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
            oRS = Nothing
        End If

        ' The final rate is resolved for CurID only when a cash desk or account was chosen.
        ' FromSourceDoc takes the documents' stored rate and reference rate; otherwise the same
        ' DivThreshold rule applies. An unknown currency gets a rate of 1 and leaves mNewCurrency
        ' unchanged.
        If Not ID2 = 0 Then
            If mCRateOption = "FromSourceDoc" Then
                oRS = mSAFConnect.Parent.InitObject("SELECT DISTINCT T.IDGRCurrency, D.ExchangeRate, D.ExchangeRateRef FROM (GDocument D INNER JOIN " + mTempTable + " T ON D.ID=T.DocID) INNER JOIN GRCurrency C ON C.ID=T.IDGRCurrency WHERE T.IDGRCurrency=" + CStr(CurID), "", "", "", SAFRecordSetType.enuSAFDynamicset)
                If Not oRS.EOF Then
                    mNewCurrency = oRS.Field("IDGRCurrency")
                    mNewRate = CDec(oRS.Field("ExchangeRate"))
                    mRefRate = CDec(oRS.Field("ExchangeRateRef"))
                End If

                oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                oRS = Nothing
            Else
                oRS = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" + SQLDate(Today(), False, False) + ") AS CRate FROM GRCurrency C WHERE C.ID=" + CStr(CurID), "", "", "", SAFRecordSetType.enuSAFDynamicset)
                If Not oRS.EOF Then
                    mNewCurrency = oRS.Field("ID")
                    mDivThreshold = CDec(oRS.Field("DivThresHold"))
                    If Not mDivThreshold = 0 And Not CDec(oRS.Field("CRate")) = 0 Then
                        mNewRate = CDec(oRS.Field("CRate"))
                    Else
                        mNewRate = CDec(oRS.Field("FixedRate"))
                    End If
                Else
                    mNewRate = 1
                End If
                oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                oRS = Nothing
            End If
        End If

        ' The proposed amount is the TAmount sum when the payment currency equals the table's
        ' single currency; a zero rate yields 0.
        oRS = mSAFConnect.Parent.InitObject("SELECT SUM(OldAmount) AS TotalAmount, SUM(TAmount) AS Amount, SUM(TAmountBase) AS AmountBase FROM " + mTempTable, "", "", "", SAFRecordSetType.enuSAFDynamicset)

        If Not oRS.EOF Then
            If mNewRate = 0 Then
                NewAmt = 0
            Else
                If CurID = CurID2 Then
                    NewAmt = oRS.Field("Amount")
                Else
                    ' Otherwise the base sum is converted back: AmountBase 300 at mNewRate 2 gives
                    ' 150.00.
                    NewAmt = Round(CDec(oRS.Field("AmountBase")) / mNewRate, 2)
                End If
            End If

            ' RecAmt2 carries the table's own total in RowsFromSourceDoc mode and the proposed
            ' amount otherwise.
            If RowsFromSourceDoc Then
                RecAmt2 = oRS.Field("Amount")
                AmountBase = Round(CDec(oRS.Field("AmountBase")), 2)
            Else
                RecAmt2 = NewAmt
            End If

            OldAmt = oRS.Field("TotalAmount")
        End If

        oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
        oRS = Nothing

        Dim InvRef2 As String = ""

        ' mOriginalAmount keeps the proposed amount as it stood before the user could edit it in
        ' the dialog.
        mOriginalAmount = NewAmt

        ' The dialog is built only with a callback and without OverWrite. Each key gets a value
        ' plus attributes such as DefaultValue, ReadOnly or a format flag, and MinValue repeats
        ' the default for the account and currency lists.
        If Not Callback Is Nothing And Not SkipDialog Then
            ParamsValue(DefPar, "DocDate") = New Object() {"", "PromptDate"}
            ParamsValue(DefPar, "DocDate", "DefaultValue") = DocDateOpt
            ParamsValue(DefPar, "DocDate", "Translate") = True
            ParamsValue(DefPar, "DocDate", "SelectOnly") = True
            ParamsValue(DefPar, "DocDateValue") = DocDate
            ParamsValue(DefPar, "DocDateValue", "DefaultValue") = DocDate
            ParamsValue(DefPar, "DocDateValue", "DateFormat") = True
            ParamsValue(DefPar, mOptName) = dlgList
            ParamsValue(DefPar, mOptName, "DefaultValue") = InvRef
            ParamsValue(DefPar, mOptName, "MinValue") = InvRef
            ParamsValue(DefPar, "GRCurrency") = dlgCurList
            ParamsValue(DefPar, "GRCurrency", "DefaultValue") = CurName
            ParamsValue(DefPar, "GRCurrency", "MinValue") = CurName

            ' With EUR as base currency the dialog shows the inverse rate rounded to 7 decimals,
            ' so mNewRate 2 shows 0.5. A zero rate is shown as is, which avoids dividing by zero.
            If mReverseRate And Not mNewRate = 0 Then
                ParamsValue(DefPar, "ConversionRate") = Format(CDec(Round(1 / mNewRate, 7)), "0.0#########")
                ParamsValue(DefPar, "ConversionRate", "DefaultValue") = Format(CDec(Round(1 / mNewRate, 7)), "0.0#########")
            Else
                ParamsValue(DefPar, "ConversionRate") = Format(mNewRate, "0.0#########")
                ParamsValue(DefPar, "ConversionRate", "DefaultValue") = Format(mNewRate, "0.0#########")
            End If

            ' The rate is read-only when the currency has no DivThreshold or the payment is in the
            ' base currency.
            If mDivThreshold = 0 Or mNewCurrency = mBaseCurrency Then
                ParamsValue(DefPar, "ConversionRate", "ReadOnly") = True
            End If
            ParamsValue(DefPar, "ConversionRate", "NumericFormat") = True
            ParamsValue(DefPar, "Amount") = Format(NewAmt, "Fixed")
            ParamsValue(DefPar, "Amount", "DefaultValue") = Format(NewAmt, "Fixed")

            ' With several documents the amount is locked to the computed total.
            If ParamsCount(Params, "ID") > 1 Then
                ParamsValue(DefPar, "Amount", "ReadOnly") = True
            End If

            ParamsValue(DefPar, "Amount", "NumericFormat") = True

            If SingleDoc = True Then
                ParamsValue(DefPar, "SourceDocNo") = ""
            End If

            ' Passing Me lets the dialog call back into this object, which implements
            ' ISAFCallback.
            ParamsValue(DefPar, "Callback") = Me

            ' On OK, the chosen names are mapped back to IDs through the parallel arrays, matching
            ' case-insensitively. A name not found leaves ID2, BankRefNo or CurID as they were.
            ' Cancel sets CreateVDV, so nothing is rolled back or reported.
            If Callback.InputBox(1001, DefPar, SAFMsgBoxStyle.MsgBoxOkCancel, "") Then
                DocDateOpt = UCase(CStr(ParamsValue(DefPar, "DocDate")))
                If IsDate(ParamsValue(DefPar, "DocDateValue")) Then
                    DocDate = ParamsValue(DefPar, "DocDateValue")
                End If
                NewAmt = ParamsValue(DefPar, "Amount")
                InvRef = ParamsValue(DefPar, mOptName)

                For Index = 0 To UBound(dlgList)
                    If dlgList(Index) = InvRef Then
                        ID2 = mIDList(Index)
                        If TableName = "VDBank" Then
                            BankRefNo = Trim(InvRefList(Index))
                        End If
                        Exit For
                    End If
                Next

                CurName = ParamsValue(DefPar, "GRCurrency")

                For Index = 0 To UBound(dlgCurList)
                    If dlgCurList(Index) = CurName Then
                        CurID = mCurIDList(Index)
                        Exit For
                    End If
                Next

                ' SourceDocNo is offered only for a single document, and its trimmed value is
                ' passed to the procedure.
                InvRef2 = Trim(CStr(ParamsValue(DefPar, "SourceDocNo")))
            Else
                CreateVDV = True
                GoTo lbExit
            End If
        End If

        oRS = Nothing

        ' No cash desk or account at this point stops the run with the translated list name
        ' followed by Err_MustBeAssign.
        If ID2 = 0 Then
            ErrTxt = mSAFConnect.Parent.Translate(mOptName, SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent) + mSAFConnect.Parent.Translate("Err_MustBeAssign", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent)
            If Not Callback Is Nothing Then
                Callback.MsgBox(1001, ErrTxt, SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
            CreateVDV = True
            GoTo lbExit
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
        End If

        ' Base value of the final amount rounded to 2 decimals, or the amount itself when the rate
        ' is 0.
        If mNewRate = 0 Then
            NewAmtBase = NewAmt
        Else
            NewAmtBase = Round(NewAmt * mNewRate, 2)
        End If
        ' When callers passed their own amounts, mOriginalAmount is rescaled by the ratio of open
        ' remainders to caller amounts: 50 * 120 / 60 = 100. The rescaling is skipped only when
        ' there is no callback and a currency mismatch set AllDocsPaid.
        oRS = mSAFConnect.Parent.InitObject("SELECT SUM(TAmountBase) AS TAmountBase, SUM(OldAmountBase) AS OldAmountBase, sum(DueAmount) as DueAmount, sum(ParamsAmount) as ParamsAmount FROM " + mTempTable, "", "", "", SAFRecordSetType.enuSAFDynamicset)
        If Not oRS.EOF Then
            RecAmtBase = oRS.Field("TAmountBase")
            If Not CDec(oRS.Field("ParamsAmount")) = 0 Then
                If Callback Is Nothing And AllDocsPaid Then
                Else
                    mOriginalAmount = (mOriginalAmount * CDec(oRS.Field("DueAmount"))) / CDec(oRS.Field("ParamsAmount"))
                End If
            End If
        End If
        oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
        oRS = Nothing

        ' The procedure receives sixteen positional parameters. Inputs 1 to 14 carry the payment
        ' type, a DBNull, the table name, date and date option, source document number, amounts,
        ' rate, original amount, currency, user and chosen cash desk or account ID. Parameter 15
        ' returns an error text and 16 an ID stored in RecPayments.
        Params2 = mSAFConnect.Parent.newISAFParams()

        ParamsValue(Params2, "Name") = "VDVoucher_CreatePayments"
        SAFServFunctions.AddSPParams(Params2, 1, 200, SAFParamTypeEnum.enuSAFInputParam, PaymentType, 20)
        SAFServFunctions.AddSPParams(Params2, 2, 3, SAFParamTypeEnum.enuSAFInputParam, DBNull.Value, 0)
        SAFServFunctions.AddSPParams(Params2, 3, 200, SAFParamTypeEnum.enuSAFInputParam, mTempTable, 20)
        SAFServFunctions.AddSPParams(Params2, 4, 135, SAFParamTypeEnum.enuSAFInputParam, DocDate, 0)
        SAFServFunctions.AddSPParams(Params2, 5, 200, SAFParamTypeEnum.enuSAFInputParam, DocDateOpt, 50)
        SAFServFunctions.AddSPParams(Params2, 6, 200, SAFParamTypeEnum.enuSAFInputParam, InvRef2, 50)
        SAFServFunctions.AddSPParams(Params2, 7, 6, SAFParamTypeEnum.enuSAFInputParam, NewAmt, 0)

        SAFServFunctions.AddSPParams(Params2, 8, 6, SAFParamTypeEnum.enuSAFInputParam, RecAmt2, 0)
        SAFServFunctions.AddSPParams(Params2, 9, 5, SAFParamTypeEnum.enuSAFInputParam, RecAmtBase, 0)
        SAFServFunctions.AddSPParams(Params2, 10, 5, SAFParamTypeEnum.enuSAFInputParam, mNewRate, 0)
        SAFServFunctions.AddSPParams(Params2, 11, 5, SAFParamTypeEnum.enuSAFInputParam, mOriginalAmount, 0)
        SAFServFunctions.AddSPParams(Params2, 12, 3, SAFParamTypeEnum.enuSAFInputParam, mNewCurrency, 0)
        SAFServFunctions.AddSPParams(Params2, 13, 3, SAFParamTypeEnum.enuSAFInputParam, mSAFConnect.UserID, 0)
        SAFServFunctions.AddSPParams(Params2, 14, 3, SAFParamTypeEnum.enuSAFInputParam, ID2, 0)
        SAFServFunctions.AddSPParams(Params2, 15, SAFDataTypeEnum.enuSAFString, SAFParamTypeEnum.enuSAFOutputParam, Nothing, 255)
        SAFServFunctions.AddSPParams(Params2, 16, SAFDataTypeEnum.enuSAFLong, SAFParamTypeEnum.enuSAFOutputParam, Nothing, 0)


        mSAFConnect.Execute("ExecuteSP", Params2)

        ' A non-empty error text is translated and ends the run as a failure, so lbFinally deletes
        ' what was created and shows that text.
        ErrTxt = ParamsValue(Params2, "SPParams", "15", "Value")

        ' A NULL in parameter 16 leaves RecPayments at 0, so the created records are then looked
        ' up through TargetID.
        If Not IsDBNull(ParamsValue(Params2, "SPParams", "16", "Value")) Then
            RecPayments = ParamsValue(Params2, "SPParams", "16", "Value")
        End If

        Params2 = Nothing
        If ErrTxt = "" Then
            GoTo lbContinue2
        Else
            ErrTxt = mSAFConnect.Parent.Translate(ErrTxt, SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent)
            GoTo lbExit
        End If
lbContinue2:

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
        End If

        Dim TargetIDs As String = ""

        Index = 1
        ' With the StoredProcs option on (default 1), created records are found by RecPayments or
        ' by the table's TargetID values. Each Notify call can end the run through lbCancel.
        If mSAFConnect.GetOption(0, "StoredProcs", "VDVoucher_CreatePayments", 1, False) Then
            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
            End If

            If RecPayments = 0 Then
                oRS = mSAFConnect.Parent.InitObject("select distinct TargetID from " & mTempTable, "", "", "", SAFRecordSetType.enuSAFForwardOnlyset)
                While Not oRS.EOF
                    ' Builds a list such as ",12,15", and Mid from position 2 drops the leading
                    ' comma to give "12,15". With no TargetIDs, the filter 1=0 loads no records.
                    TargetIDs = TargetIDs + "," + CStr(oRS.Field("TargetID"))
                    oRS.NextRec()
                End While

                oRS.Attributes(ISAFObjectAttributeEnum.enuSAFEOFBOFDeleted) = True
                oRS = Nothing

                If TargetIDs = "" Then
                    Obj = mSAFConnect.Parent.InitObject(TableName, "", "1=0", "", SAFRecordSetType.enuSAFStatic)
                Else
                    Obj = mSAFConnect.Parent.InitObject(TableName, "", "ID in (" + Mid(TargetIDs, 2) + ")", "", SAFRecordSetType.enuSAFStatic)
                End If
            Else
                Obj = mSAFConnect.Parent.InitObject(TableName, "", "ID=" + CStr(RecPayments), "", SAFRecordSetType.enuSAFStatic)
            End If

            With Obj
                While Not .EOF
                    Params2 = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(Params2, "ID", "1") = .Field("ID")

                    ' Each record's AfterUpdate runs with its ID as ID.1, and an audit entry is
                    ' written only when GetAudit returns 8. TargetID.1, TargetID.2 and so on
                    ' return the IDs in load order.
                    Call .Execute("AfterUpdate", Params2, 0)

                    If mSAFConnect.GetAudit(0, "Document", TableName, 0, 8) = 8 Then
                        mSAFConnect.WriteLog(LogActionEnum.enuSAFLogAdd, TableName, .Field("ID"), TableName + " Added/Updated ID:" + CStr(.Field("ID")) + vbNewLine + "From: " + DocObject, .Field("DocNo"), CDate(.Field("DocDate")).ToOADate)
                    End If

                    Params2 = Nothing

                    ParamsValue(Params, "TargetID", CStr(Index)) = .Field("ID")

                    Index = Index + 1
                    .NextRec()
                End While
            End With
        Else
            ' Without the stored procedure option, records are found by a DocDate built from
            ' RndNo. Each gets DocDate from DealDate and an empty BookState, then goes through the
            ' same AfterUpdate, audit and TargetID steps.
            Obj = mSAFConnect.Parent.InitObject(TableName, "", "DocDate=" + SQLDate(RndNo, False, False), "", SAFRecordSetType.enuSAFStatic)

            With Obj
                While Not .EOF
                    .Field("DocDate") = .Field("DealDate")
                    .Field("BookState") = ""
                    .Update()

                    Params2 = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(Params2, "ID", "1") = .Field("ID")

                    Call .Execute("AfterUpdate", Params2, 0)

                    If mSAFConnect.GetAudit(0, "Document", TableName, 0, 8) = 8 Then
                        mSAFConnect.WriteLog(LogActionEnum.enuSAFLogAdd, TableName, .Field("ID"), TableName + " Added/Updated ID:" + CStr(.Field("ID")) + vbNewLine + "From: " + DocObject, .Field("DocNo"), CDate(.Field("DocDate")).ToOADate)
                    End If

                    Params2 = Nothing

                    ParamsValue(Params, "TargetID", CStr(Index)) = .Field("ID")

                    Index = Index + 1
                    .NextRec()
                End While
            End With
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then GoTo lbCancel
        End If

        ' Only this point sets the result to True.
        CreateVoucher = True
        CreateVDV = True
' lbExit falls through to lbError, so every exit reads Erl and Err; ErrDescr is empty when no
' error was raised. lbCancel marks Params as Cancelled and follows the same path with CreateVDV
' unchanged, so a termination after creation removes the created documents.
lbExit:
        GoTo lbError
lbCancel:
        ParamsValue(Params, "Cancelled") = True
lbError:
        ErrNo = Erl()
        ErrDescr = Err.Description
        GoTo lbFinally
        Resume
lbFinally:
        ' From here on errors are ignored, so the cleanup runs to the end.
        On Error Resume Next
        ' ReturnID echoes the first selected ID in every outcome that reaches this point.
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", "1")
        ' CreateVDV is False only on failure paths. Success, the dialog Cancel and the exits that
        ' show their own message all set it, so they skip this rollback and the error message.
        If Not CreateVDV Then
            If DocsCreated Then
                ' Created documents are deleted from GDocument either by the table's TargetID
                ' values or by RecPayments.
                If RecPayments = 0 Then
                    mSAFConnect.ExecuteSQL("delete from GDocument where ID in(select distinct TargetID from " + mTempTable + ")", SQLExecuteEnum.enuSQLRemoteNoLog)
                Else
                    mSAFConnect.ExecuteSQL("delete from GDocument where ID=" + CStr(RecPayments), SQLExecuteEnum.enuSQLRemoteNoLog)
                End If
            End If
            If Not CreateVDV And Not Callback Is Nothing Then
                ' A stored-procedure error text is shown on its own. Otherwise the message carries
                ' Erl and the runtime error description, which may be empty on plain exits.
                If Not ErrTxt = "" And ErrDescr = "" Then
                    Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent) + vbNewLine + ErrTxt, SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
                Else
                    Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.enuSAFForms, SAFLanguageEnum.enuSAFCurrent) + " (" + CStr(ErrNo) + ")" + vbNewLine + ErrDescr, SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
                End If
            End If
        End If
        Params2 = Nothing
        oRS = Nothing
        DefPar = Nothing
        Obj = Nothing
        ' The temp table is dropped by name when it exists, on success and failure alike.
        If Trim(mTempTable) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" + mTempTable + "', N'U') IS NOT NULL DROP TABLE " + mTempTable, SQLExecuteEnum.enuSQLRemote)
        End If
        If Not Callback Is Nothing Then
            ' A last termination check can still mark the call as Cancelled after success.
            ' ProgressEnd closes the progress notification started at the beginning.
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFCheckTerminate, "", Nothing) Then ParamsValue(Params, "Cancelled") = True
            Callback.Notify(1001, enuSAFNotifies.enuSAFProgressEnd, "", Nothing)
        End If
    End Function


End Class
