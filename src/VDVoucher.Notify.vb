' Recomputes a voucher's currency, conversion rate and amount whenever a field of its parameter
' dialog changes, through the ISAFCallback.Notify callback. The changed field's name arrives in
' sMessage and the dialog's values in vParam, which the code reads and writes through ParamsValue.
' It resolves the selected bank account, cash desk or currency to an ID, reads rates from
' GRCurrency and GRCurValue for the chosen date, may rescale the rows of a temporary table, and
' then writes the rate, amount, read-only flags and focus back to the dialog. Module-level fields
' such as mNewRate, mNewCurrency and mCrossRate keep their values between calls, so each
' notification builds on earlier ones. Option Compare Text makes every string comparison here
' case-insensitive, including field names and list entries.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class VDVoucher
	Implements ISAFCallback


    ''' <summary>
    ''' Returns False only when it exits early for a field it does not handle, and True at the end
    ''' of every other path. mOptName, mNewRate, mNewCurrency, mDivThreshold, mCrossRate and
    ''' mCRateOption keep their new values after the call.
    ''' </summary>
    Private Function Notify(ByVal callerID As Integer, ByVal eNotify As SAFTypeLibNET.enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFCallback.Notify

        Dim n As Integer
        Dim NewAmount As Decimal
        Dim NewCurrency As Integer
        Dim NewCurrencyID As Integer
        Dim NewCurrencyName As String
        Dim NewDate As Date
        Dim rs As ISAFObject
        Dim sParams As SAFParamsTypeLib.ISAFParams
        Dim NewRate As Double

        Notify = False
        sParams = Nothing

        NewCurrencyName = ""

        ' In settlement-conversion mode a bank account and a cash desk are alternatives. Picking
        ' one stores its field name in mOptName, maps its display text to an ID through the
        ' parallel display and ID arrays, and blanks the other field. Because sParams is assigned
        ' here, the Nothing check below lets these changes through.
        If ((sMessage = "GRBankAccount" Or sMessage = "VRCashDesk") And mConvertSettlement) Then
            sParams = vParam
            If sMessage = "VRCashDesk" Then
                If CStr(ParamsValue(sParams, "VRCashDesk", "Value")) <> "" Then
                    mOptName = "VRCashDesk"
                    ' dlgCashDeskList and mCashDeskIDList are parallel by index. If no entry
                    ' matches, NewCurrencyID stays 0 and the rate refresh further down is skipped.
                    For n = 0 To UBound(dlgCashDeskList)
                        If CStr(dlgCashDeskList(n)) = CStr(ParamsValue(sParams, "VRCashDesk", "Value")) Then
                            NewCurrencyID = mCashDeskIDList(n)
                            Exit For
                        End If
                    Next n
                    ParamsValue(sParams, "GRBankAccount", "Value") = ""
                End If
            End If

            If sMessage = "GRBankAccount" Then
                If CStr(ParamsValue(sParams, "GRBankAccount", "Value")) <> "" Then
                    mOptName = "GRBankAccount"
                    For n = 0 To UBound(dlgBankAccountList)
                        If CStr(dlgBankAccountList(n)) = CStr(ParamsValue(sParams, "GRBankAccount", "Value")) Then
                            NewCurrencyID = mBankAccountIDList(n)
                            Exit For
                        End If
                    Next n
                    ParamsValue(sParams, "VRCashDesk", "Value") = ""
                End If
            End If

        End If

        ' Outside that path only the seven listed fields are handled. A change to any other field
        ' returns False without touching the dialog.
        If sParams Is Nothing Then
            If sMessage = "GRBankAccount" Or sMessage = "VRCashDesk" Or sMessage = "DocDate" Or sMessage = "DocDateValue" Or sMessage = "GRCurrency" Or sMessage = "ConversionRate" Or sMessage = "CrossRate" Then
            Else
                Exit Function
            End If
        End If

        If sParams Is Nothing Then
            sParams = vParam
        End If

        ' The date can come from either DocDate or an explicit DocDateValue. Setting one clears
        ' the other, so only one source is active.
        If sMessage = "DocDate" Then
            If CStr(ParamsValue(sParams, "DocDate", "Value")) <> "" Then
                ParamsValue(sParams, "DocDateValue", "Value") = ""
            End If
        ElseIf sMessage = "DocDateValue" Then
            If IsDate(ParamsValue(sParams, "DocDateValue", "Value")) Then
                ParamsValue(sParams, "DocDate", "Value") = ""
            End If
        End If

        ' When no explicit date is entered, the rate date falls back to the stored document date
        ' in settlement mode and to the current day otherwise.
        If IsDate(ParamsValue(sParams, "DocDateValue", "Value")) Then
            NewDate = CDate(ParamsValue(sParams, "DocDateValue", "Value"))
        ElseIf mConvertSettlement Then
            NewDate = mDocDate
        Else
            NewDate = Today
        End If

        ' Outside settlement mode, a non-empty mOptName names the account or desk field whose text
        ' is looked up in dlgList/mIDList. An empty mOptName leaves NewCurrencyID at 0.
        If mOptName <> "" And Not mConvertSettlement Then
            For n = 0 To UBound(dlgList)
                If CStr(dlgList(n)) = CStr(ParamsValue(sParams, mOptName, "Value")) Then
                    NewCurrencyID = mIDList(n)
                    Exit For
                End If
            Next n
        End If

        ' A new account or desk decides the currency. Its IDGRCurrency is read from the table
        ' named by mOptName, and a missing or zero value falls back to the BaseCurrency option.
        ' The matching display name is then written into GRCurrency.
        If sMessage = "GRBankAccount" Or sMessage = "VRCashDesk" Then
            '-------- New Code
            rs = mSAFConnect.Parent.InitObject("SELECT IDGRCurrency FROM " & mOptName & " WHERE ID=" & NewCurrencyID)
            If Not rs.EOF Then NewCurrency = CInt(rs.Field("IDGRCurrency"))
            rs.Attributes(ISAFObjectAttributeEnum.SAFRecordSet_DestroyOnDisconnectSet) = True
            rs = Nothing
            If NewCurrency = 0 Then NewCurrency = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0))
            '-------- New Code

            For n = 0 To UBound(mCurIDList)
                If mCurIDList(n) = NewCurrency Then
                    NewCurrencyName = dlgCurList(n)
                    Exit For
                End If
            Next
            ParamsValue(sParams, "GRCurrency", "Value") = NewCurrencyName
        ElseIf sMessage = "ConversionRate" Then
            ' With mReverseRate the dialog shows the inverse rate, so the entry is inverted back;
            ' for example, an entered 0.25 gives mNewRate 4. A zero entry is stored unchanged
            ' rather than inverted.
            If mReverseRate And CDec(ParamsValue(sParams, "ConversionRate", "Value")) <> 0 Then
                mNewRate = 1 / CDec(ParamsValue(sParams, "ConversionRate", "Value"))
            Else
                mNewRate = CDec(ParamsValue(sParams, "ConversionRate", "Value"))
            End If
        Else
            ' Any other field keeps the currency currently shown in GRCurrency. An unmatched name
            ' leaves NewCurrency at 0.
            For n = 0 To UBound(dlgCurList)
                If CStr(dlgCurList(n)) = CStr(ParamsValue(sParams, "GRCurrency", "Value")) Then
                    NewCurrency = mCurIDList(n)
                    Exit For
                End If
            Next n
        End If

        ' If any row of the temporary table has a currency other than NewCurrency, mCRateOption is
        ' forced to Current. This turns off the FromSourceDoc handling below for this call and for
        ' later ones.
        If mTempTable <> "" Then
            rs = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM " & mTempTable & " WHERE IDGRCurrency<>" & NewCurrency)
            If CInt(rs.Field("C")) > 0 Then mCRateOption = "Current"
            rs.Attributes(ISAFObjectAttributeEnum.SAFRecordSet_DestroyOnDisconnectSet) = True
            rs = Nothing
        End If

        ' FromSourceDoc skips the lookup here, because its rate comes from GDocument further down.
        ' Without a temporary table the chosen currency is priced: the day's highest GRCurValue
        ' rate for NewDate is used when both it and DivThreshold are non-zero, and FixedRate
        ' otherwise.
        If mCRateOption = "FromSourceDoc" Then
        ElseIf mTempTable = "" Then
            mNewCurrency = NewCurrency
            rs = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & SQLDate(NewDate) & ") AS CRate" & vbCrLf & "FROM GRCurrency C" & vbCrLf & "WHERE C.ID=" & NewCurrency)
            If Not rs.EOF Then
                mDivThreshold = CDec(rs.Field("DivThresHold"))
                If mDivThreshold <> 0 And CDec(rs.Field("CRate")) <> 0 Then
                    mNewRate = CDec(rs.Field("CRate"))
                Else
                    mNewRate = CDec(rs.Field("FixedRate"))
                End If
            End If
            rs.Attributes(ISAFObjectAttributeEnum.SAFRecordSet_DestroyOnDisconnectSet) = True
            rs = Nothing
            ' The rate stays read-only when the currency has no DivThreshold or is the base or
            ' original currency. Only in that case does focus move on to Amount.
            If mDivThreshold = 0 Or mNewCurrency = mBaseCurrency Or mNewCurrency = mOldCurrency Then
                ParamsValue(sParams, "ConversionRate", "ReadOnly") = True
                ParamsValue(sParams, "Amount", "SetFocus") = True
            Else
                ParamsValue(sParams, "ConversionRate", "ReadOnly") = False
                ParamsValue(sParams, "ConversionRate", "SetFocus") = True
            End If
            ' In settlement mode the cross rate is editable only when the currency differs from
            ' the original one.
            If mConvertSettlement Then
                If mNewCurrency = mOldCurrency Then
                    ParamsValue(sParams, "CrossRate", "ReadOnly") = True
                    ParamsValue(sParams, "SourceDocNo", "SetFocus") = True
                Else
                    ParamsValue(sParams, "CrossRate", "ReadOnly") = False
                    ParamsValue(sParams, "Amount", "SetFocus") = False
                    ParamsValue(sParams, "CrossRate", "SetFocus") = True
                End If
            End If
        Else
            ' With a temporary table, each distinct currency in it is priced, and its rows get
            ' TAmountBase = TAmount times that rate. When no daily rate applies to the currency
            ' held in mNewCurrency, the rate already in mNewRate is used instead of FixedRate.
            rs = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & SQLDate(NewDate) & ") AS CRate" & vbCrLf & "FROM GRCurrency C INNER JOIN (SELECT DISTINCT IDGRCurrency FROM " & mTempTable & ") X ON C.ID=X.IDGRCurrency")
            While Not rs.EOF
                mDivThreshold = CDec(rs.Field("DivThresHold"))
                If mDivThreshold <> 0 And CDec(rs.Field("CRate")) <> 0 Then
                    NewRate = CDec(rs.Field("CRate"))
                ElseIf CInt(rs.Field("ID")) = mNewCurrency Then
                    NewRate = mNewRate
                Else
                    NewRate = CDec(rs.Field("FixedRate"))
                End If
                mSAFConnect.ExecuteSQL("UPDATE " & mTempTable & " SET TAmountBase=TAmount*" & SQLDouble(NewRate) & " WHERE IDGRCurrency=" & rs.Field("ID"))
                rs.NextRec()
            End While
            rs.Attributes(ISAFObjectAttributeEnum.SAFRecordSet_DestroyOnDisconnectSet) = True
            rs = Nothing
        End If

        ' The rate is refreshed and pushed to the dialog only when an account, desk or list entry
        ' resolved to an ID and the trigger was not a manual rate entry. FromSourceDoc takes the
        ' ExchangeRate of a GDocument linked through the temporary table. Otherwise the currency
        ' lookup runs again, with a rate of 1 when NewCurrency is not found.
        If NewCurrencyID <> 0 And sMessage <> "ConversionRate" Then
            If mCRateOption = "FromSourceDoc" Then
                rs = mSAFConnect.Parent.InitObject("SELECT DISTINCT T.IDGRCurrency, D.ExchangeRate FROM GDocument D INNER JOIN " & mTempTable & " T ON D.ID=T.DocID WHERE T.IDGRCurrency=" & NewCurrency)
                If Not rs.EOF Then
                    mNewCurrency = CInt(rs.Field("IDGRCurrency"))
                    mNewRate = CDec(rs.Field("ExchangeRate"))
                End If
                rs.Attributes(ISAFObjectAttributeEnum.SAFRecordSet_DestroyOnDisconnectSet) = True
                rs = Nothing
            Else
                rs = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & SQLDate(NewDate) & ") AS CRate" & vbCrLf & "FROM GRCurrency C" & vbCrLf & "WHERE C.ID=" & NewCurrency)
                If Not rs.EOF Then
                    mNewCurrency = CInt(rs.Field("ID"))
                    mDivThreshold = CDec(rs.Field("DivThresHold"))
                    If mDivThreshold <> 0 And CDec(rs.Field("CRate")) <> 0 Then
                        mNewRate = CDec(rs.Field("CRate"))
                    Else
                        mNewRate = CDec(rs.Field("FixedRate"))
                    End If
                Else
                    mNewRate = 1
                End If
                rs.Attributes(ISAFObjectAttributeEnum.SAFRecordSet_DestroyOnDisconnectSet) = True
                rs = Nothing
            End If
            ' A reversed rate is shown rounded to seven places; for example, mNewRate 3 shows as
            ' 0.3333333.
            If mReverseRate And Not mNewRate = 0 Then
                ParamsValue(sParams, "ConversionRate", "Value") = CDbl(Round(1 / mNewRate, 7))
            Else
                ParamsValue(sParams, "ConversionRate", "Value") = mNewRate
            End If
            If mDivThreshold = 0 Or mNewCurrency = mBaseCurrency Or mNewCurrency = mOldCurrency Then
                ParamsValue(sParams, "ConversionRate", "ReadOnly") = True
                ' A date change leaves focus where it is instead of moving it to Amount.
                If sMessage <> "DocDateValue" And sMessage <> "DocDate" Then
                    ParamsValue(sParams, "Amount", "SetFocus") = True
                End If
            Else
                ParamsValue(sParams, "ConversionRate", "ReadOnly") = False
                ParamsValue(sParams, "ConversionRate", "SetFocus") = True
            End If
            If mConvertSettlement Then
                If mNewCurrency = mOldCurrency Then
                    ParamsValue(sParams, "CrossRate", "ReadOnly") = True
                    ParamsValue(sParams, "SourceDocNo", "SetFocus") = True
                Else
                    ParamsValue(sParams, "CrossRate", "ReadOnly") = False
                    ParamsValue(sParams, "Amount", "SetFocus") = False
                    ParamsValue(sParams, "CrossRate", "SetFocus") = True
                End If
            End If
        End If

        ' The lookups above may have replaced mNewRate with the stored currency rate. Reading the
        ' entered rate again here makes the user's value the one used for the amount.
        If sMessage = "ConversionRate" Then
            If mReverseRate And CDec(ParamsValue(sParams, "ConversionRate", "Value")) <> 0 Then
                mNewRate = 1 / CDec(ParamsValue(sParams, "ConversionRate", "Value"))
            Else
                mNewRate = CDec(ParamsValue(sParams, "ConversionRate", "Value"))
            End If
        End If

        ' In settlement mode ConversionRate and CrossRate exclude each other, so entering one
        ' zeroes the other. mNewRate = 0 then marks that the amount comes from the cross rate.
        If mConvertSettlement Then
            If sMessage = "ConversionRate" Then
                mCrossRate = 0
                ParamsValue(sParams, "CrossRate", "Value") = 0
            ElseIf sMessage = "CrossRate" Then
                mCrossRate = CDec(ParamsValue(sParams, "CrossRate", "Value"))
                mNewRate = 0
            End If
        End If

        ' NewAmount comes from whichever rate is active, and it is 0 when both rates are zero.
        ' With a temporary table it is the summed base amount divided by the rate, e.g. 1000 / 4 =
        ' 250.00. In settlement mode a cross rate multiplies the original amount, e.g. 100 * 1.5 =
        ' 150.00; otherwise mAmountBase is divided by the rate.
        If mNewRate = 0 And mCrossRate = 0 Then
            NewAmount = 0
        ElseIf mTempTable <> "" Then
            rs = mSAFConnect.Parent.InitObject("SELECT SUM(TAmountBase) AS AmountBase FROM " & mTempTable)
            If Not rs.EOF Then
                NewAmount = Round(CDec(rs.Field("AmountBase")) / mNewRate, 2)
            End If
            rs.Attributes(ISAFObjectAttributeEnum.SAFRecordSet_DestroyOnDisconnectSet) = True
            rs = Nothing
        ElseIf mConvertSettlement Then
            If mNewRate = 0 Then
                NewAmount = Round(mOldAmount * mCrossRate, 2)
            Else
                NewAmount = Round(mAmountBase / mNewRate, 2)
            End If
            If mReverseRate And Not mNewRate = 0 Then
                ParamsValue(sParams, "ConversionRate", "Value") = 1 / mNewRate
            Else
                ParamsValue(sParams, "ConversionRate", "Value") = mNewRate
            End If
            ParamsValue(sParams, "Amount", "Value") = Format(NewAmount, "Fixed")
            mOriginalAmount = NewAmount
            ' Amount is locked only when the original, new and base currencies are all the same.
            If mOldCurrency = mNewCurrency And mNewCurrency = mBaseCurrency Then
                ParamsValue(sParams, "Amount", "ReadOnly") = True
            Else
                ParamsValue(sParams, "Amount", "ReadOnly") = False
            End If
        End If

        ' In the final write-back, settlement mode zeroes whichever rate field is not in use.
        ' Outside settlement mode the current rate is shown, inverted and rounded when
        ' mReverseRate is set. With a temporary table, the recomputed amount is shown and kept in
        ' mOriginalAmount.
        If mTempTable = "" Then
            If mConvertSettlement Then
                If mNewRate = 0 And mCrossRate <> 0 Then
                    ParamsValue(sParams, "ConversionRate", "Value") = 0
                Else
                    ParamsValue(sParams, "CrossRate", "Value") = 0
                End If
            Else
                If mReverseRate And Not mNewRate = 0 Then
                    ParamsValue(sParams, "ConversionRate", "Value") = CDbl(Round(1 / mNewRate, 7))
                Else
                    ParamsValue(sParams, "ConversionRate", "Value") = mNewRate
                End If
            End If
        Else
            ParamsValue(sParams, "Amount", "Value") = Format(NewAmount, "Fixed")
            mOriginalAmount = NewAmount
        End If

        Notify = True

        sParams = Nothing

    End Function

End Class
