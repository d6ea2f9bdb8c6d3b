' Converts a saved voucher into a new voucher of the opposite direction. A VDBank source yields a
' VDBank target and any other source a VDCash target. The single function reads the source header
' and fills class-level pick lists of cash desks, company bank accounts and currencies. It then
' works out a default rate and amount, and when a callback is given it lets the user choose in an
' input box. Next it adds the header, copies the source rows with one INSERT…SELECT, links both
' documents, runs AfterUpdate, marks both finished and writes the new ID into pParams. Any failure
' jumps to ExitConvert, which deletes a partly saved target and shows the message. Option Compare
' Text makes every string comparison here case-insensitive, including "EUR" and the pick-list
' matches.
Option Compare Text

Imports Mellaria.SAF.ServFunctions

Partial Public Class VDVoucher

#Region "Convert Settlement"

    Public Function ConvertSettlement(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        ' Holds "OK" on success; any other text is the error shown at the end, and an empty value
        ' is replaced by the generic Err_CreateDoc text.
        Dim xResult As String = ""
        Dim xOnlyActual As String = ""
        Dim xCallback As SAFTypeLibNET.ISAFCallback = Nothing

        ' Unless the user's ShowArchiveRegisters option is on, this filter removes archived
        ' records (RECORD_STATE 'A') from the cash desk, bank account and currency lists built
        ' below.
        If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "ShowArchiveRegisters", 0, False)) Then
            xOnlyActual = " AND RECORD_STATE<>'A'"
        End If

        On Error GoTo ExitConvert

        mConvertSettlement = True

        Dim xSource As SAFTypeLibNET.ISAFObject
        Dim xLookup As SAFTypeLibNET.ISAFObject

        Dim xID As Integer = ParamsValue(pParams, "ID", "1")
        Dim xDocName As String = ParamsValue(pParams, "SourceDoc")

        If pParams.Exists("CallBack") Then
            xCallback = ParamsValue(pParams, "CallBack")
        End If

        If Not xCallback Is Nothing Then
            ' The Sleep notice here is paired with the WakeUp notice after ExitConvert. The Alive
            ' notices between the long steps keep the caller informed.
            xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftSleep, "", 6)
            xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftAlive, "", Nothing)
        End If

        xSource = mSAFConnect.Parent.InitObject("SELECT D.DocName, D.PartnerName, D.PartnerAddr, D.IsOutgo, D.PaymentType, D.PaymentBalanceCode, D.Country, D.PaymentCost, D.StateReferenceNo, D.IDVRCashDesk, D.IDPartnerBAcc, D.SourceDocNo, D.DocDate, D.DealDate, D.ExchangeRate, D.ExchangeRateRef, D.TotalAmount, D.TotalAmountBase, D.ApproxDifference, D.ApproxDifferenceBase, D.ApproxDifferenceRef, D.IsApproximated, D.ReferenceNo, D.Explanation, D.Description, D.IDGDContract, D.IDDRStore, D.IDGRProject, D.IDGRDepartment, D.IDOwnerBAcc, D.IDPartner, D.IDGRCurrency, D.IDBRAccount, D.IDWorker, D.IDGRCompany, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5 FROM VDVoucher D WHERE D.ID=" & xID, "", "", "", SAFTypeLibNET.SAFRecordSetType.saftForwardCursor)
        ' An unknown source ID leaves xResult empty, so the exit path reports the generic creation
        ' error.
        If xSource.EOF Then GoTo ExitConvert

        Dim xDirection As String
        Dim xCodeGroup As String

        Dim xCurrentID As Integer

        Dim xOwnerBAccount As Integer
        Dim xCurrencyID As Integer
        Dim xCompanyID As Integer

        Dim xDoc As SAFParamsTypeLib.ISAFParams
        Dim xParams As SAFParamsTypeLib.ISAFParams

        Dim xIndex As Integer

        Dim i As Integer

        ' The direction is reversed: an outgoing source gives an "In" target and mIsOutgo False,
        ' and an incoming source gives "Out".
        If CBool(xSource.Field("IsOutgo")) Then
            xDirection = "In"
            mIsOutgo = False
        Else
            xDirection = "Out"
            mIsOutgo = True
        End If

        '---- Document Name ----
        If CStr(xSource.Field("DocName")) = "VDBank" Then
            mOptName = "GRBankAccount"
        Else
            mOptName = "VRCashDesk"
        End If

        If Not xCallback Is Nothing Then
            xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftAlive, "", Nothing)
        End If

        ' Base and reference currency IDs come from global options and are 0 when unset.
        mBaseCurrency = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False))
        mRefCurrency = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False))

        '---- Currency Option ----
        xLookup = mSAFConnect.Parent.InitObject("SELECT Code FROM GRCurrency WHERE ID=" & mBaseCurrency, "", "", "", SAFTypeLibNET.SAFRecordSetType.saftForwardCursor)
        ' mReverseRate is only ever set here, when the base currency's code is EUR. It makes the
        ' dialog show the rate as 1/rate.
        If Not xLookup.EOF Then
            If CStr(xLookup.Field("Code")) = "EUR" Then
                mReverseRate = True
            End If
        End If
        xLookup = Nothing

        ' Old and new currency start equal; mNewCurrency is replaced by the chosen default
        ' currency before the rate lookup.
        mOldCurrency = CInt(xSource.Field("IDGRCurrency"))
        mNewCurrency = CInt(xSource.Field("IDGRCurrency"))
        mNewRate = CDec(xSource.Field("ExchangeRate"))
        mRefRate = CDec(xSource.Field("ExchangeRateRef"))
        mOldAmount = CDec(xSource.Field("TotalAmount"))
        mAmountBase = CDec(xSource.Field("TotalAmountBase"))
        mDocDate = CDate(xSource.Field("DocDate"))

        ' Starts as the source total and is recomputed from the base amount once the rate is
        ' known.
        Dim xNewAmount As Decimal = mOldAmount
        Dim xTmpSourceNo As String = ""
        Dim xTmpBankAccount As String = ""
        Dim xTmpCurrency As String = ""

        xParams = mSAFConnect.Parent.newISAFParams()

        Dim xCashDeskBAccID() As Integer

        xCurrencyID = CInt(xSource.Field("IDGRCurrency"))
        xLookup = mSAFConnect.Parent.InitObject("SELECT * FROM VRCashDesk WHERE 1=1" & xOnlyActual, "", "", "", SAFTypeLibNET.SAFRecordSetType.saftForwardCursor)
        ' Each list gets Count + 1 slots. Slot 0 is a blank entry with ID 0, so picking the blank
        ' entry later leaves no desk assigned.
        ReDim dlgCashDeskList(xLookup.Count)
        ReDim mCashDeskIDList(xLookup.Count)
        ReDim xCashDeskBAccID(xLookup.Count)

        dlgCashDeskList(0) = ""
        mCashDeskIDList(0) = 0
        xCashDeskBAccID(0) = 0
        xIndex = 1
        Do While Not xLookup.EOF
            dlgCashDeskList(xIndex) = CStr(xLookup.Field("Code"))
            mCashDeskIDList(xIndex) = CInt(xLookup.Field("ID"))
            xCashDeskBAccID(xIndex) = CInt(xLookup.Field("IDBRAccount"))
            ' When the source is not a bank voucher, the first cash desk gives the default code
            ' and currency.
            If xIndex = 1 And mOptName = "VRCashDesk" Then
                xTmpBankAccount = CStr(xLookup.Field("Code"))
                xCurrencyID = CInt(xLookup.Field("IDGRCurrency"))
            End If
            xIndex = xIndex + 1
            xLookup.NextRec()
        Loop
        xLookup.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saftCloseRecordset) = True
        xLookup = Nothing

        xCompanyID = CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False))
        ' The default bank account is sorted first, so with a bank source the first row gives the
        ' default account and its currency.
        xLookup = mSAFConnect.Parent.InitObject("SELECT ID, Name AS Code, ReferenceNo, IsDefault, IDBRAccount, IDGRCurrency" & " FROM GRBankAccount" & " WHERE IDGRCompany=" & xCompanyID & xOnlyActual & " ORDER BY ABS(IsDefault) DESC", "", "", "", SAFTypeLibNET.SAFRecordSetType.saftForwardCursor)

        Dim xBankAccountBAccID() As Integer

        ReDim dlgBankAccountList(xLookup.Count)
        ReDim mBankAccountIDList(xLookup.Count)
        ReDim xBankAccountBAccID(xLookup.Count)

        dlgBankAccountList(0) = ""
        mBankAccountIDList(0) = 0
        xBankAccountBAccID(0) = 0
        xIndex = 1
        Do While Not xLookup.EOF
            dlgBankAccountList(xIndex) = CStr(xLookup.Field("Code"))
            mBankAccountIDList(xIndex) = CInt(xLookup.Field("ID"))
            xBankAccountBAccID(xIndex) = CInt(xLookup.Field("IDBRAccount"))
            If xIndex = 1 And mOptName = "GRBankAccount" Then
                xTmpBankAccount = CStr(xLookup.Field("Code"))
                xCurrencyID = CInt(xLookup.Field("IDGRCurrency"))
            End If
            xIndex = xIndex + 1
            xLookup.NextRec()
        Loop
        xLookup.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saftCloseRecordset) = True
        xLookup = Nothing

        ' This falls back to the base currency when no first row set a currency or its currency
        ' was 0.
        If xCurrencyID = 0 Then
            xCurrencyID = mBaseCurrency
        End If

        xLookup = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM GRCurrency WHERE 1=1" & xOnlyActual & " ORDER BY Code", "", "", "", SAFTypeLibNET.SAFRecordSetType.saftForwardCursor)

        xIndex = 0
        With xLookup
            ' The currency lists have no blank slot: they are zero-based with exactly Count
            ' entries.
            ReDim dlgCurList(.Count - 1)
            ReDim mCurIDList(.Count - 1)
            Do While Not .EOF
                dlgCurList(xIndex) = CStr(.Field("Code"))
                mCurIDList(xIndex) = CInt(.Field("ID"))
                ' xTmpCurrency receives the code of the default currency. It stays empty if that
                ' ID is not in the list.
                If CInt(.Field("ID")) = xCurrencyID Then
                    xTmpCurrency = CStr(.Field("Code"))
                End If
                xIndex = xIndex + 1
                .NextRec()
            Loop
        End With
        xLookup.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saftCloseRecordset) = True
        xLookup = Nothing

        mNewCurrency = xCurrencyID
        ' CRate is the highest ConversionRate recorded for the currency on exactly the document
        ' date, or NULL when none exists.
        xLookup = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & SQLDate(mDocDate, False, False) & ") AS CRate FROM GRCurrency C WHERE C.ID=" & mNewCurrency, "", "", "", SAFTypeLibNET.SAFRecordSetType.saftForwardCursor)
        If Not xLookup.EOF Then
            mDivThreshold = CDec(xLookup.Field("DivThresHold"))
            ' The daily rate is used only when DivThreshold is nonzero and a rate exists for that
            ' day; otherwise FixedRate applies. Without a currency row, mNewRate keeps the
            ' source's ExchangeRate.
            If mDivThreshold <> 0 And CDec(xLookup.Field("CRate")) <> 0 Then
                mNewRate = CDec(xLookup.Field("CRate"))
            Else
                mNewRate = CDec(xLookup.Field("FixedRate"))
            End If
        End If
        xLookup.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saftCloseRecordset) = True
        xLookup = Nothing

        ' The new amount is the source base amount divided by the new rate, for example 195.58 /
        ' 1.95583 = 99.9985, which rounds to 100.00. With a zero rate it falls back to the old
        ' amount times mCrossRate.
        If mNewRate = 0 Then
            xNewAmount = CDec(Round(mOldAmount * mCrossRate, 2))
        Else
            xNewAmount = CDec(Round(mAmountBase / mNewRate, 2))
        End If

        If Not xCallback Is Nothing Then
            ' Each pick list is passed as an array under its table name, with MinValue and
            ' DefaultValue set as extra keys on the same parameter.
            ParamsValue(xParams, "GRBankAccount") = dlgBankAccountList

            ParamsValue(xParams, "GRBankAccount", "MinValue") = xTmpBankAccount

            If mOptName = "GRBankAccount" Then
                ParamsValue(xParams, "GRBankAccount", "DefaultValue") = xTmpBankAccount
            Else
                ParamsValue(xParams, "GRBankAccount", "DefaultValue") = ""
            End If

            ParamsValue(xParams, "VRCashDesk") = dlgCashDeskList
            ParamsValue(xParams, "VRCashDesk", "MinValue") = ""
            If mOptName = "VRCashDesk" Then
                ParamsValue(xParams, "VRCashDesk", "DefaultValue") = xTmpBankAccount
            Else
                ParamsValue(xParams, "VRCashDesk", "DefaultValue") = ""
            End If

            ParamsValue(xParams, "GRCurrency") = dlgCurList
            ParamsValue(xParams, "GRCurrency", "DefaultValue") = xTmpCurrency
            ParamsValue(xParams, "GRCurrency", "MinValue") = xTmpCurrency

            ' With a EUR base, the rate is shown inverted and rounded to 7 places, for example 1 /
            ' 1.95583 shows as 0.5112919. mNewRate itself is not changed.
            If mReverseRate And mNewRate <> 0 Then 'Amount In EUR
                ParamsValue(xParams, "ConversionRate") = Format(CDec(Round(1 / mNewRate, 7)), "0.0#########")
                ParamsValue(xParams, "ConversionRate", "DefaultValue") = Format(CDec(Round(1 / mNewRate, 7)), "0.0#########")
            Else
                ParamsValue(xParams, "ConversionRate") = Format(mNewRate, "0.0#########")
                ParamsValue(xParams, "ConversionRate", "DefaultValue") = Format(mNewRate, "0.0#########")
            End If
            ParamsValue(xParams, "ConversionRate", "ReadOnly") = True
            ParamsValue(xParams, "ConversionRate", "NumericFormat") = True

            ' CrossRate is shown as a read-only zero.
            ParamsValue(xParams, "CrossRate") = Format(0, "Fixed")
            ParamsValue(xParams, "CrossRate", "DefaultValue") = Format(0, "Fixed")
            ParamsValue(xParams, "CrossRate", "ReadOnly") = True
            ParamsValue(xParams, "CrossRate", "NumericFormat") = True

            ParamsValue(xParams, "Amount") = Format(xNewAmount, "Fixed")
            ParamsValue(xParams, "Amount", "DefaultValue") = Format(xNewAmount, "Fixed")
            ' The amount can be edited unless both the source and the target currency are the base
            ' currency.
            If mOldCurrency = mNewCurrency And mNewCurrency = mBaseCurrency Then
                ParamsValue(xParams, "Amount", "ReadOnly") = True
            End If
            ParamsValue(xParams, "Amount", "NumericFormat") = True
            ParamsValue(xParams, "SourceDocNo") = xSource.Field("SourceDocNo")
            ' This instance is passed under "Callback" in the dialog parameters.
            ParamsValue(xParams, "Callback") = Me
            ParamsValue(xParams, "NoDefault") = True

            ' If the dialog is cancelled, xResult is set to "OK" and the code exits. No document
            ' is created, no message is shown, and pParams gets no TargetID.
            If xCallback.InputBox(1001, xParams, SAFTypeLibNET.SAFMsgBoxStyle.saftOKCancel, "") Then
                xNewAmount = ParamsValue(xParams, "Amount")

                If mOptName = "GRBankAccount" Then
                    xTmpBankAccount = ParamsValue(xParams, "GRBankAccount")
                    ' The chosen code is matched back to its ID and analytic account by position
                    ' in the parallel arrays, and the first match wins. The blank entry maps to ID
                    ' 0.
                    For i = 0 To UBound(dlgBankAccountList)
                        If dlgBankAccountList(i) = xTmpBankAccount Then
                            xCurrentID = mBankAccountIDList(i)
                            xOwnerBAccount = xBankAccountBAccID(i)
                            Exit For
                        End If
                    Next

                Else
                    xTmpBankAccount = ParamsValue(xParams, "VRCashDesk")
                    For i = 0 To UBound(dlgCashDeskList)
                        If dlgCashDeskList(i) = xTmpBankAccount Then
                            xCurrentID = mCashDeskIDList(i)
                            xOwnerBAccount = xCashDeskBAccID(i)
                            Exit For
                        End If
                    Next
                End If

                ' If the chosen currency code is not found, xCurrencyID keeps the default picked
                ' earlier.
                xTmpCurrency = ParamsValue(xParams, "GRCurrency")
                For i = 0 To UBound(dlgCurList)
                    If dlgCurList(i) = xTmpCurrency Then
                        xCurrencyID = mCurIDList(i)
                        Exit For
                    End If
                Next

                xTmpSourceNo = Trim(ParamsValue(xParams, "SourceDocNo"))
            Else
                xResult = "OK"
                GoTo ExitConvert
            End If
        End If
        xLookup = Nothing

        ' xCurrentID is still 0 when the blank entry was chosen, when the code was not found, or
        ' when no callback ran the dialog. Each of these ends with the "must be assigned" error.
        If xCurrentID = 0 Then
            xResult = mSAFConnect.Parent.Translate(mOptName, SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG) & mSAFConnect.Parent.Translate("Err_MustBeAssign", SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG)
            GoTo ExitConvert
        ElseIf mOptName = "VRCashDesk" Then
            xCodeGroup = "VDCash"
        Else
            xCodeGroup = "VDBank"
        End If

        Dim xDocSeriesID As Integer
        Dim xDocTypeID As Integer
        ' Document type and series come from the user-option section formed by group and
        ' direction, for example "VDCashIn". Both must be set, or the code stops before anything
        ' is written.
        xDocTypeID = mSAFConnect.GetUserOption(0, xCodeGroup & xDirection, "GRDocType", 0, False)
        xDocSeriesID = mSAFConnect.GetUserOption(0, xCodeGroup & xDirection, "GRDocSeries", 0, False)
        If xDocTypeID = 0 Then
            xResult = mSAFConnect.Parent.Translate(xCodeGroup & xDirection, SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG)
            GoTo ExitConvert
        ElseIf xDocSeriesID = 0 Then
            xResult = mSAFConnect.Parent.Translate(xCodeGroup & xDirection, SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG)
            GoTo ExitConvert
        End If

        Dim xTarget As SAFTypeLibNET.ISAFObject
        Dim xNewID As Integer = 0

        ' The "0=1" filter opens an empty dynamic recordset that is used only to add the new
        ' header.
        xTarget = mSAFConnect.Parent.InitObject(xCodeGroup, "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.saftDynamicCursor)
        With xTarget
            .Execute("DisableLogging", Nothing, 0)
            If Not xSource.EOF Then
                .AddNew()

                .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                .Field("IDSAFUser") = mSAFConnect.UserID
                .Field("IDGRDocType") = xDocTypeID
                .Field("IDGRDocSeries") = xDocSeriesID

                .Field("IDGRCurrency") = xCurrencyID
                ' With no cross rate the looked-up rate is stored. Otherwise base currency gets 1,
                ' and any other currency gets the base amount over the new amount, for example
                ' 195.58 / 100.00 = 1.9558. A zero amount gives 1. mNewRate is re-read so the row
                ' SQL uses the stored rate.
                If mCrossRate = 0 Then
                    .Field("ExchangeRate") = mNewRate
                Else
                    If xCurrencyID = mBaseCurrency Then
                        .Field("ExchangeRate") = 1
                    Else
                        .Field("ExchangeRate") = If(xNewAmount = 0, 1, mAmountBase / xNewAmount)
                    End If
                    mNewRate = CDec(.Field("ExchangeRate"))
                End If
                .Field("ExchangeRateRef") = mRefRate

                .Field("SourceDocNo") = xTmpSourceNo

                ' With FillBRAccount on, the analytic account of the chosen desk or bank account
                ' is used; otherwise the source header's account is copied.
                If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "FillBRAccount", 0, False)) Then
                    .Field("IDBRAccount") = xOwnerBAccount
                Else
                    .Field("IDBRAccount") = xSource.Field("IDBRAccount")
                End If

                ' The target's IsOutgo is the opposite of the source's, matching the reversed
                ' direction.
                .Field("IsOutgo") = CBool(If(xDirection = "In", 0, 1))

                .Field("DocDate") = xSource.Field("DocDate")
                .Field("DealDate") = xSource.Field("DealDate")

                .Field("IDPartner") = xSource.Field("IDPartner")
                .Field("PartnerName") = xSource.Field("PartnerName")
                .Field("PartnerAddr") = xSource.Field("PartnerAddr")
                .Field("ReferenceNo") = xSource.Field("ReferenceNo")
                .Field("IDPartnerBAcc") = xSource.Field("IDPartnerBAcc")

                .Field("IDWorker") = xSource.Field("IDWorker")

                .Field("IDGRProject") = xSource.Field("IDGRProject")
                .Field("IDGRDepartment") = xSource.Field("IDGRDepartment")

                .Field("IDDRStore") = xSource.Field("IDDRStore")
                .Field("IDGRCompany") = xSource.Field("IDGRCompany")
                .Field("Explanation") = xSource.Field("Explanation")

                ' Only bank vouchers carry the owner bank account, country and payment fields. The
                ' country is cut to its first three characters.
                If mOptName = "GRBankAccount" Then
                    .Field("IDOwnerBAcc") = xCurrentID
                    .Field("Country") = Left(CStr(xSource.Field("Country")), 3)
                    .Field("PaymentBalanceCode") = xSource.Field("PaymentBalanceCode")
                    .Field("PaymentCost") = xSource.Field("PaymentCost")
                Else
                    .Field("IDVRCashDesk") = xCurrentID
                End If

                ' The five A and B registers are copied by building the field names, so
                ' IDGARegister1 through IDGBRegister5 must exist in both records.
                For i = 1 To 5
                    .let_Field("IDGARegister" & i, xSource.Field("IDGARegister" & i))
                    .let_Field("IDGBRegister" & i, xSource.Field("IDGBRegister" & i))
                Next i

                .Update()

                ' The ID is read before the validity check so that ExitConvert can delete a header
                ' that was saved but found invalid.
                xNewID = CInt(.Field("ID"))

                If Not .IsValid Then
                    xResult = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG) & vbCrLf & .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saftLastError)
                    If Not xCallback Is Nothing Then
                        xCallback.MsgBox(1001, xResult, SAFTypeLibNET.SAFMsgBoxStyle.saftExclamation, "", "", 0)
                    End If
                    GoTo ExitConvert
                End If

                If Not xCallback Is Nothing Then
                    xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftAlive, "", Nothing)
                End If

                ' Each source row is copied with its direction flipped and with its share of the new
                ' amount, as its AmountBase is of the total: 600 + 400 at 100 give 6.00 + 4.00.
                ' The rate difference is round(amount * rate, 2) minus the row's AmountBase. A
                ' surplus goes to the first listed column and a shortfall to the second, so for
                ' "In" a surplus is profit and for "Out" it is loss. For example, 100.00 at 1.96
                ' gives 196.00 against 195.58, a difference of 0.42. The source table name is
                ' bracket-escaped because it is built into the SQL.
                Dim xRowAmount As String = SQLDouble(xNewAmount) & "*R.AmountBase/D.TotalAmountBase"
                ' Both IDSourceDoc and IDVDVoucher receive the new header ID, every row takes the
                ' chosen currency, and AmountBase and AmountRef are inserted as 0.
                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDSourceDoc, IDVDVoucher, IDGRCurrency, IsOutgo, DocAmount, Amount" & ", AmountBase, AmountRef" & If(xDirection = "In", ", RateDiffProfit, RateDiffLoss", ", RateDiffLoss, RateDiffProfit") & ", Explanation, IDGRCompany, IDBRAccount, IDGRProject, IDGRDepartment, IDDRStore" & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5" & ", IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5) " & "SELECT " & xNewID & ", " & xNewID & ", " & xCurrencyID & ", (case when R.IsOutgo=1 then 0 else 1 end), round(" & xRowAmount & ",2), round(" & xRowAmount & ",2), 0, 0, (case when round((" & xRowAmount & "*" & SQLDouble(mNewRate) & "),2)>R.AmountBase then round((" & xRowAmount & "*" & SQLDouble(mNewRate) & "),2)-R.AmountBase else 0 end), (case when round((" & xRowAmount & "*" & SQLDouble(mNewRate) & "),2)<R.AmountBase then R.AmountBase-round((" & xRowAmount & "*" & SQLDouble(mNewRate) & "),2) else 0 end), R.Explanation, R.IDGRCompany, R.IDBRAccount, R.IDGRProject, R.IDGRDepartment, R.IDDRStore, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5 FROM [" & Replace(xDocName, "]", "]]") & "] D INNER JOIN VDVoucherRow R ON D.ID=R.IDVDVoucher WHERE D.ID=" & xID, SAFTypeLibNET.SQLExecuteEnum.saftExecute)

                If Not xCallback Is Nothing Then
                    xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftAlive, "", Nothing)
                End If

                ' This records the source-to-target link, using the SourceDoc parameter as the
                ' previous document name and the code group as the next one.
                mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (IDPrevDoc, IDNextDoc, PrevDocName, NextDocName)" & vbCrLf & "VALUES (" & xID & ", " & xNewID & ", '" & Replace(xDocName, "'", "''") & "', '" & xCodeGroup & "')", SAFTypeLibNET.SQLExecuteEnum.saftExecute)

                If Not xCallback Is Nothing Then
                    xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftAlive, "", Nothing)
                End If

                xDoc = mSAFConnect.Parent.newISAFParams()
                ParamsValue(xDoc, "ID", "1") = xNewID
                ' AfterUpdate runs on the target with the new ID in a fresh parameter set, after
                ' the rows exist.
                .Execute("AfterUpdate", xDoc, 0)
                xDoc = Nothing

                ' Both the source and the new document are set to state 'F' in GDocument.
                mSAFConnect.ExecuteSQL("update GDocument set DocState=N'F' where ID in(" & xID & "," & xNewID & ")", SAFTypeLibNET.SQLExecuteEnum.saftExecute)

                ' The log entry is written only when the audit level for this document group
                ' returns 8. Its date is passed as a whole OLE Automation day number.
                If mSAFConnect.GetAudit(0, "Document", xCodeGroup, 0, 8) = 8 Then
                    mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.saftInput, xCodeGroup, xNewID, xCodeGroup & " Created ID:" & xNewID & vbCrLf & "From: " & xDocName, CStr(.Field("DocNo")), CInt(CDate(.Field("DocDate")).ToOADate))
                End If
                ' On success the caller reads the new document's ID and type from TargetID and
                ' TargetDoc.
                ParamsValue(pParams, "TargetID", "1") = xNewID
                ParamsValue(pParams, "TargetDoc") = xCodeGroup
            End If
            .Execute("EnableLogging", Nothing, 0)
        End With

        If Not xCallback Is Nothing Then
            xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftAlive, "", Nothing)
        End If

        xResult = "OK"

ExitConvert:

        ' From here on errors are ignored, so cleanup and notification always run to the end.
        On Error Resume Next

        ' ReturnID is always set to the source ID, whether the conversion succeeded or failed.
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")

        If xResult <> "OK" Then
            ' A nonzero xNewID means the header was saved, so the header and its rows are removed.
            If xNewID <> 0 Then
                mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & xNewID, SAFTypeLibNET.SQLExecuteEnum.saftDefault)
                mSAFConnect.ExecuteSQL("DELETE FROM VDVoucherRow WHERE IDVDVoucher=" & xNewID, SAFTypeLibNET.SQLExecuteEnum.saftDefault)
            End If
            ' Failures that set no message of their own, such as an unknown source or an
            ' unexpected error, get the generic creation error.
            If xResult = "" Then
                xResult = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFTypeLibNET.SAFLanguageEnum.saftBGN, SAFTypeLibNET.SAFLanguageEnum.saftENG)
            End If
        End If

        xDoc = Nothing
        xLookup = Nothing
        xParams = Nothing
        xTarget = Nothing
        xSource = Nothing

        ' WakeUp ends the Sleep begun at the start. Any result other than "OK" is then shown to
        ' the user.
        If Not xCallback Is Nothing Then
            xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftAlive, "", Nothing)
            xCallback.Notify(1001, SAFTypeLibNET.enuSAFNotifies.saftWakeUp, "", Nothing)
            If xResult <> "OK" Then
                xCallback.MsgBox(1001, xResult, SAFTypeLibNET.SAFMsgBoxStyle.saftExclamation, "", "", 0)
            End If
        End If
    End Function

#End Region

End Class
