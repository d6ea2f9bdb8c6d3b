' Creates booking orders (BDBookingO) from a set of selected voucher documents, one order per
' voucher, and links each order back to its voucher through GDocRel. CreateBookingOrder locks each
' voucher and stages one GDocRel row per voucher, tagged with a random session number. It checks
' that all vouchers share one payment kind and direction, then gathers the date, number, currency,
' rate and accounts, from a dialog when a callback is present. It then creates or reopens each
' target header, bulk-inserts its rows from the voucher rows, and finalizes and unlocks both
' sides. Finally it makes the session rows permanent by setting their session to zero. Every exit,
' successful or not, runs through the shared Exception block, which unlocks, removes leftover
' session work and reports a message.
Option Compare Text
Option Explicit On
Option Strict Off

Imports SatFunct = Mellaria.SAF.ServFunctions.SAFServFunctions

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class VDVoucher
    Implements ISAFObject, ISAFCallback
#Region "Create"
    ''' <summary>
    ''' Reads SourceDoc, the ID collection, CallBack, NoUI, ODocDateValue and ODocNo from pParams,
    ''' and writes TargetID (one entry per finalized order, indexed from 1) and ReturnID back into
    ''' it. Errors jump to the Exception label, which also serves as the normal exit, so the outcome
    ''' reaches the user only as a message through the callback.
    ''' </summary>
    Public Function CreateBookingOrder(ByRef pParams As ISAFParams)
        Dim IsCertified, IsOutgoNext, IsPrepayment As Boolean
        Dim ExRate As Double = 0
        Dim DocDate As Date
        Dim NotCreated, NoRecreate, NoAccess As Boolean
        Dim cError As String = "", IDList As String = ""
        Dim ColFromRef As String, ColInsert As String
        Dim OpenTrans As Boolean
        Dim curNextDocID As Integer
        Dim dlgParams As ISAFParams = Nothing
        Dim tempParams As ISAFParams, tempParams2 As ISAFParams
        Dim rs As ISAFObject, rsE As ISAFObject, rsSDoc As ISAFObject
        Dim rsCallBack As ISAFCallback = Nothing
        Dim rsSAFServer As ISAFServer
        Dim sSourceDoc, sDocName, sOrderDate, sDocNoValue As String
        Dim newDocNo As String
        Dim IDInterimAccount, IDLiabilitiesAccount, IDUser, i, n, nOption, sSeries As Integer
        Dim NoUpdate As Boolean
        Dim strWhere As String
        Dim fldSession As Integer
        Dim NewCur As Integer
        Dim nID As Integer, ID As Integer
        Dim sDirection As String
        ' CurList holds the BRAccount IDs parallel to the InterimAccount codes, not currency IDs.
        Dim InterimAccount(), CurList() As String
        ' Any runtime error jumps to the shared Exception block, so failures are never raised to
        ' the caller; without a callback they produce no visible message.
        On Error GoTo Exception

        sSourceDoc = SatFunct.ParamsValue(pParams, "SourceDoc")

        sDocName = "BDBookingO"

        IDUser = mSAFConnect.UserID

        rsSAFServer = mSAFConnect.Parent

        ' The access check must return exactly 4 to count as allowed; NoAccess later only blocks
        ' reworking an order that already exists, not creating a new one.
        NoAccess = Not (mSAFConnect.GetAccess(IDUser, "Document", sDocName, 0, 4, "") = 4)

        If pParams.Exists("CallBack") Then rsCallBack = SatFunct.ParamsValue(pParams, "CallBack")

        ' SourceDoc is concatenated into the SQL below, including as a table name in a FROM
        ' clause, so a name with any character outside letters, digits and underscore is rejected;
        ' Option Compare Text makes the letter test case-insensitive. The jump leaves cError
        ' empty, so the generic creation error is shown.
        If sSourceDoc Like "*[!A-Z0-9_]*" Then GoTo Exception

        ' When the base currency's code is EUR, mReverseRate makes the dialog show and accept
        ' rates as reciprocals.
        mBaseCurrency = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False))
        rs = mSAFConnect.Parent.InitObject("SELECT Code FROM GRCurrency WHERE ID=" & mBaseCurrency, "", "", "", SAFRecordSetType.SAFSReadOnly)
        If Not rs.EOF Then
            If CStr(rs.Field("Code")) = "EUR" Then mReverseRate = True
        End If
        ' Setting these attribute flags together closes the record set before the reference is
        ' dropped; the same pattern ends most later queries.
        rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                      Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
        rs = Nothing

        ' fldSession is a random number from 1 to 1000000000 that tags every GDocRel row staged by
        ' this call, keeping them apart from other runs and from permanent rows, which carry
        ' session 0. Int(1000000000 * Rnd() + 1) yields that range, and the largest value still
        ' fits in an Integer, whose maximum is 2147483647.
        Randomize()
        fldSession = CInt(Format(Int((1000000000 - 1 + 1) * _
                Rnd() + 1), "000000000"))    'max 2.1mld mero na tipo LONG

        ' One params object serves every lock call; its ID and type entries are overwritten on
        ' each pass.
        tempParams = rsSAFServer.newISAFParams
        If Not rsCallBack Is Nothing Then
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNArrow, "", 12)
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
        End If

        nID = 1
        ' Each non-zero ID is locked and staged; zero IDs are skipped without advancing nID, so
        ' nID ends one above the number of handled IDs and also supplies each staged row's SortNo.
        For Each tempParams2 In SatFunct.ParamsObject(pParams, "ID")
            ID = CInt(SatFunct.ParamsValue(tempParams2, ""))

            If ID <> 0 Then
                SatFunct.ParamsValue(tempParams, "ID", "1") = ID
                SatFunct.ParamsValue(tempParams, "SAFType") = "GDocument"
                ' A voucher that cannot be locked is skipped but still counted; NotCreated later
                ' adds a locked-document message.
                If CBool(mSAFConnect.Execute("Lock", tempParams)) = False Then
                    NotCreated = True
                Else
                    ' Counts existing relations from this voucher to booking orders that still
                    ' exist, since the join on L_BDBookingO drops relations whose order is gone.
                    ' Zero means a fresh order, one means that order is reworked in place, and two
                    ' or more cannot be merged into a single target.
                    rs = rsSAFServer.InitObject("SELECT COUNT(REL.ID) AS C, MAX(REL.IDNextDoc) AS IDNextDoc FROM GDocRel REL INNER JOIN L_BDBookingO L ON L.IDRef=REL.IDNextDoc WHERE REL.IDPrevDoc=" & ID _
                                       & " AND REL.PrevDocName=N'" & sSourceDoc & "' AND REL.NextDocName=N'BDBookingO'", "", "", "", SAFRecordSetType.SAFSReadOnly)
                    If CInt(rs.Field("C")) = 0 Then
                        mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevDocName, NextDocName) VALUES (" & fldSession & ", " & ID & ", " & nID & ", " _
                                               & "'" & sSourceDoc & "', 'BDBookingO')", SQLExecuteEnum.SAFExecuteSQL)
                    ElseIf CInt(rs.Field("C")) < 2 Then
                        ' PrevCreated 1 and PrevTargetID mark the row so the creation loop reopens
                        ' that existing order instead of adding a new one.
                        mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevCreated, PrevTargetID, PrevDocName, NextDocName) " _
                                               & "VALUES (" & fldSession & ", " & ID & ", " & nID & ", 1, " & CStr(rs.Field("IDNextDoc")) & ",'" & sSourceDoc & "', 'BDBookingO')", SQLExecuteEnum.SAFExecuteSQL)
                    Else
                        cError = rsSAFServer.Translate("Err_CombinedTarget", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                        GoTo Exception
                    End If
                    rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                                      Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
                    rs = Nothing
                End If
                nID += 1
            End If
        Next
        tempParams = Nothing
        ' NoRecreate is True when at most one non-zero ID was handled (nID 1 or 2), i.e.
        ' single-document mode; with IDs 5 and 7, nID ends at 3 and NoRecreate stays False.
        If nID < 3 Then
            NoRecreate = True
        End If
        ' In single-document mode a locked voucher ends the run at once; with several vouchers the
        ' others continue.
        If NotCreated And NoRecreate Then GoTo Exception


        If Not rsCallBack Is Nothing Then
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
        End If

        ' Groups the staged vouchers' rows by prepayment (a row whose voucher is also its own
        ' source document) and by IsOutgo. Exactly one group must come back, because one direction
        ' and one set of accounts are chosen for every voucher in the run.
        rs = mSAFConnect.Parent.InitObject("SELECT COUNT(REL.ID) AS C, case when R.IDVDVoucher=R.IDSourceDoc then 1 else 0 end AS IsPrepayment, R.IsOutgo, MAX(V.DocDate) AS DocDate, MAX(D.IDGRCurrency) AS IDGRCurrency, MAX(D.ExchangeRate) AS ExchangeRate" _
                & vbCrLf & "FROM GDocRel REL INNER JOIN VDVoucherRow R ON R.IDVDVoucher=REL.IDPrevDoc" _
                & vbCrLf & vbTab & "INNER JOIN VDVoucher V ON V.ID=R.IDVDVoucher" _
                & vbCrLf & vbTab & "INNER JOIN GDocument D ON D.ID=R.IDSourceDoc" _
                & vbCrLf & "WHERE REL.SessionID=" _
                & fldSession & vbCrLf & "GROUP BY case when R.IDVDVoucher=R.IDSourceDoc then 1 else 0 end, R.IsOutgo", "", "", "", SAFRecordSetType.SAFSReadOnly)

        ' In single-document mode the source's rate and voucher date become the dialog defaults;
        ' with several vouchers they stay unset and each order takes its own source values.
        If rs.Count = 1 Then
            IsOutgoNext = rs.Field("IsOutgo")
            IsPrepayment = rs.Field("IsPrepayment")
            mNewCurrency = CInt(rs.Field("IDGRCurrency"))
            If NoRecreate Then
                ExRate = CDec(rs.Field("ExchangeRate"))
                DocDate = CDate(rs.Field("DocDate"))
            End If
        ElseIf rs.Count > 1 Then
            cError = rsSAFServer.Translate("Err_CreatePaymentType", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
            GoTo Exception
        Else
            ' No group means nothing was staged, for example when every voucher was locked.
            GoTo Exception
        End If
        rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                      Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
        rs = Nothing

        ' Looks up the target currency's rate: today's GRCurValue rate (the largest one for today)
        ' is used only when the currency has a non-zero DivThreshold and such a rate exists,
        ' otherwise FixedRate. If the currency row is missing, mNewRate and mDivThreshold keep
        ' whatever values they held.
        rs = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold" _
                & vbCrLf & vbTab & ", (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & SatFunct.SQLDate(Today, False, False) & ") AS CRate" _
                & vbCrLf & "FROM GRCurrency C" _
                & vbCrLf & "WHERE C.ID=" & mNewCurrency, "", "", "", SAFRecordSetType.SAFSReadOnly)
        If Not rs.EOF Then
            mDivThreshold = CDec(rs.Field("DivThresHold"))
            If mDivThreshold <> 0 And CDec(rs.Field("CRate")) <> 0 Then
                mNewRate = CDec(rs.Field("CRate"))
            Else
                mNewRate = CDec(rs.Field("FixedRate"))
            End If
        End If
        rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                      Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
        rs = Nothing

        Dim NewCurDefValue As String = ""
        Dim LiabilitiesAccount() As String = {}
        Dim LiabilitiesAccountArray() As String = {}
        Dim LiabilitiesAccountDefValue As String = ""
        Dim InterimAccountDefValue As String = ""

        ' User options are keyed by source, direction and target; for example a SourceDoc of
        ' VDVoucher with an outgoing payment reads the section VDVoucherOut.BDBookingO.
        If IsOutgoNext Then
            sDirection = "Out"
        Else
            sDirection = "In"
        End If
        IDInterimAccount = CInt(mSAFConnect.GetUserOption(IDUser, sSourceDoc & sDirection & "." & sDocName, "InterimAccount", 0, False))

        IDLiabilitiesAccount = CInt(mSAFConnect.GetUserOption(IDUser, sSourceDoc & sDirection & "." & sDocName, "LiabilitiesAccount", 0, False))

        dlgParams = rsSAFServer.newISAFParams

        ' Caller-supplied date and number take priority over the stored user option and still
        ' appear as defaults when the dialog is shown.
        If IsDate(SatFunct.ParamsValue(pParams, "ODocDateValue")) Then DocDate = SatFunct.ParamsValue(pParams, "ODocDateValue")
        If Len(SatFunct.ParamsValue(pParams, "ODocNo")) > 0 Then
            newDocNo = SatFunct.ParamsValue(pParams, "ODocNo")
        Else
            newDocNo = UCase(mSAFConnect.GetUserOption(IDUser, sSourceDoc & sDirection & "." & sDocName, "SourceDocNo", "FromSourceDoc", False))
        End If

        ' Fills the fields dlgCurList and mCurIDList, parallel arrays of currency code and ID.
        ' Outside prepayments slot 0 holds FromSourceDoc with ID 0 and the arrays are one longer;
        ' with three currencies they get indexes 0 to 3 and FromSourceDoc stays the default. For
        ' prepayments the default is the currency found earlier, or the first code if that is 0.
        rs = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM GRCurrency ORDER BY ID", "", "", "", SAFRecordSetType.SAFSReadOnly)
        n = 0
        With rs
            If IsPrepayment Then
                ReDim dlgCurList(.Count - 1)
                ReDim mCurIDList(.Count - 1)
            Else
                ReDim dlgCurList(.Count)
                ReDim mCurIDList(.Count)
                dlgCurList(n) = "FromSourceDoc"
                NewCurDefValue = "FromSourceDoc"
                mCurIDList(n) = 0
                n = n + 1
            End If
            While Not .EOF
                dlgCurList(n) = .Field("Code")
                mCurIDList(n) = .Field("ID")

                ' The n = 0 case can only occur for prepayments, because otherwise n already
                ' starts at 1.
                If mNewCurrency = 0 And n = 0 Then
                    NewCurDefValue = .Field("Code")
                ElseIf IsPrepayment And CInt(.Field("ID")) = mNewCurrency Then
                    NewCurDefValue = .Field("Code")
                End If

                n = n + 1
                .NextRec()
            End While
        End With
        rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                      Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
        rs = Nothing

        ' Builds parallel lists of account codes and IDs ordered by code; the default is the
        ' account stored in the user option, or the first account when no option is stored. A
        ' stored ID that is no longer in the table leaves the default empty.
        rs = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM BRAccount ORDER BY Code", "", "", "", SAFRecordSetType.SAFSReadOnly)
        n = 0
        With rs
            ReDim InterimAccount(.Count - 1)
            ReDim CurList(.Count - 1)
            While Not .EOF
                InterimAccount(n) = .Field("Code")
                CurList(n) = .Field("ID")

                If IDInterimAccount = 0 And n = 0 Then
                    InterimAccountDefValue = .Field("Code")
                ElseIf CInt(.Field("ID")) = IDInterimAccount Then
                    InterimAccountDefValue = .Field("Code")
                End If
                n = n + 1
                .NextRec()
            End While
        End With
        rs = Nothing

        ' The liabilities list is needed only for prepayments; it reads the same account table as
        ' the interim list.
        If IsPrepayment Then
            rs = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM BRAccount ORDER BY Code", "", "", "", SAFRecordSetType.SAFSReadOnly)
            n = 0
            With rs
                ReDim LiabilitiesAccount(.Count - 1)
                ReDim LiabilitiesAccountArray(.Count - 1)
                While Not .EOF
                    LiabilitiesAccount(n) = .Field("Code")
                    LiabilitiesAccountArray(n) = .Field("ID")

                    If IDLiabilitiesAccount = 0 And n = 0 Then
                        LiabilitiesAccountDefValue = .Field("Code")
                    ElseIf CInt(.Field("ID")) = IDLiabilitiesAccount Then
                        LiabilitiesAccountDefValue = .Field("Code")
                    End If
                    n = n + 1
                    .NextRec()
                End While
            End With
            rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                          Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
            rs = Nothing
        End If

        If Not rsCallBack Is Nothing Then
            ' The dialog is built only when a callback exists and NoUI is not set; otherwise the
            ' defaults computed above are used unchanged.
            If Not CBool(SatFunct.ParamsValue(pParams, "NoUI")) Then
                SatFunct.ParamsValue(dlgParams, "DocDate") = New Object() {"", "Current", "FromSourceDoc"}
                SatFunct.ParamsValue(dlgParams, "DocDate", "DefaultValue") = "FromSourceDoc"
                SatFunct.ParamsValue(dlgParams, "DocDate", "Translate") = True
                SatFunct.ParamsValue(dlgParams, "DocDate", "SelectOnly") = True

                ' An unset Date (year 1) falls below 1900, so it is shown as an empty field rather
                ' than as a date.
                If DocDate < #1/1/1900# Then
                    SatFunct.ParamsValue(dlgParams, "DocDateValue") = ""
                Else
                    SatFunct.ParamsValue(dlgParams, "DocDateValue") = DocDate
                End If
                SatFunct.ParamsValue(dlgParams, "DocDateValue", "DateFormat") = True

                SatFunct.ParamsValue(dlgParams, "SourceDocNo") = New Object() {"", "Current", "FromSourceDoc"}
                SatFunct.ParamsValue(dlgParams, "SourceDocNo", "Translate") = True
                SatFunct.ParamsValue(dlgParams, "SourceDocNo", "DefaultValue") = newDocNo
                SatFunct.ParamsValue(dlgParams, "SourceDocNo", "SelectOnly") = True

                SatFunct.ParamsValue(dlgParams, "DocNoValue") = ""
                SatFunct.ParamsValue(dlgParams, "DocNoValue", "DefaultValue") = ""

                SatFunct.ParamsValue(dlgParams, "GRCurrency") = dlgCurList
                SatFunct.ParamsValue(dlgParams, "GRCurrency", "Translate") = True
                SatFunct.ParamsValue(dlgParams, "GRCurrency", "DefaultValue") = NewCurDefValue
                SatFunct.ParamsValue(dlgParams, "GRCurrency", "SelectOnly") = True

                ' Outside prepayments the currency and rate come from the source values, so both
                ' fields are read-only.
                If Not IsPrepayment Then
                    SatFunct.ParamsValue(dlgParams, "GRCurrency", "ReadOnly") = True
                End If

                If IsPrepayment Then
                    ' With reversed rates the dialog shows 1/rate rounded to 7 places, so a stored
                    ' rate of 8 appears as 0.125; the zero check avoids dividing by zero, and a
                    ' zero rate is shown as 0.0.
                    If mReverseRate = True And mNewRate <> 0 Then
                        SatFunct.ParamsValue(dlgParams, "ConversionRate") = Format(CDec(SatFunct.Round(1 / mNewRate, 7)), "0.0#########")
                        SatFunct.ParamsValue(dlgParams, "ConversionRate", "DefaultValue") = Format(CDec(SatFunct.Round(1 / mNewRate, 7)), "0.0#########")
                    Else
                        SatFunct.ParamsValue(dlgParams, "ConversionRate") = Format(mNewRate, "0.0#########")
                        SatFunct.ParamsValue(dlgParams, "ConversionRate", "DefaultValue") = Format(mNewRate, "0.0#########")
                    End If
                Else
                    If mReverseRate = True And ExRate <> 0 Then
                        SatFunct.ParamsValue(dlgParams, "ConversionRate") = Format(CDec(SatFunct.Round(1 / ExRate, 7)), "0.0#########")
                        SatFunct.ParamsValue(dlgParams, "ConversionRate", "DefaultValue") = Format(CDec(SatFunct.Round(1 / ExRate, 7)), "0.0#########")
                    Else
                        SatFunct.ParamsValue(dlgParams, "ConversionRate") = Format(ExRate, "0.0#########")
                        SatFunct.ParamsValue(dlgParams, "ConversionRate", "DefaultValue") = Format(ExRate, "0.0#########")
                    End If
                    SatFunct.ParamsValue(dlgParams, "ConversionRate", "ReadOnly") = True
                End If
                SatFunct.ParamsValue(dlgParams, "ConversionRate", "NumericFormat") = True

                SatFunct.ParamsValue(dlgParams, "InterimAccount") = InterimAccount
                SatFunct.ParamsValue(dlgParams, "InterimAccount", "DefaultValue") = InterimAccountDefValue
                SatFunct.ParamsValue(dlgParams, "InterimAccount", "SelectOnly") = True

                If IsPrepayment Then
                    SatFunct.ParamsValue(dlgParams, "LiabilitiesAccount") = LiabilitiesAccount
                    SatFunct.ParamsValue(dlgParams, "LiabilitiesAccount", "DefaultValue") = LiabilitiesAccountDefValue
                End If

                ' Passes this object so the dialog can call back into it while it is open.
                SatFunct.ParamsValue(dlgParams, "Callback") = Me

                ' OK reads every field back into the local values; Cancel sets NoUpdate so cleanup
                ' runs without an error message.
                If rsCallBack.InputBox(1001, dlgParams, SAFMsgBoxStyle.SAFOKCancel, "") Then
                    If IsDate(SatFunct.ParamsValue(dlgParams, "DocDateValue")) Then DocDate = SatFunct.ParamsValue(dlgParams, "DocDateValue")
                    ' sOrderDate is upper-cased but later compared with FromSourceDoc under Option
                    ' Compare Text, so the comparison still matches.
                    sOrderDate = UCase(SatFunct.ParamsValue(dlgParams, "DocDate"))
                    newDocNo = SatFunct.ParamsValue(dlgParams, "SourceDocNo")
                    sDocNoValue = SatFunct.ParamsValue(dlgParams, "DocNoValue")
                    NewCurDefValue = SatFunct.ParamsValue(dlgParams, "GRCurrency")
                    ' A reversed rate is converted back, so entering 0.125 gives ExRate 8; a
                    ' non-numeric entry keeps the earlier ExRate.
                    If IsNumeric(SatFunct.ParamsValue(dlgParams, "ConversionRate")) Then
                        If mReverseRate = True And CDbl(SatFunct.ParamsValue(dlgParams, "ConversionRate")) <> 0 Then
                            ExRate = 1 / CDbl(SatFunct.ParamsValue(dlgParams, "ConversionRate"))
                        Else
                            ExRate = SatFunct.ParamsValue(dlgParams, "ConversionRate")
                        End If
                    End If
                    InterimAccountDefValue = SatFunct.ParamsValue(dlgParams, "InterimAccount")
                    If IsPrepayment Then
                        LiabilitiesAccountDefValue = SatFunct.ParamsValue(dlgParams, "LiabilitiesAccount")
                    End If
                Else
                    NoUpdate = True
                    GoTo Exception
                End If
            End If
        End If

        ' A rate is required only for prepayments, the only bookings that use it, unless each
        ' booking copies currency and rate from its own source document.
        If IsPrepayment And ExRate = 0 And NewCurDefValue <> "FromSourceDoc" Then
            cError = rsSAFServer.Translate("ExchangeRate", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & rsSAFServer.Translate("Err_MustHaveAValue", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
            GoTo Exception
        End If

        ' Maps the chosen account code back to its ID through the parallel list; with no match
        ' IDInterimAccount keeps the value read from the user option.
        For n = 0 To UBound(InterimAccount)
            If InterimAccountDefValue = InterimAccount(n) Then
                IDInterimAccount = CInt(CurList(n))
                Exit For
            End If
        Next
        If IDInterimAccount = 0 Then
            cError = rsSAFServer.Translate("InterimAccount", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & rsSAFServer.Translate("Err_MustHaveAValue", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
            GoTo Exception
        End If
        If IsPrepayment Then
            ' With no liabilities account chosen, every voucher row must carry its own account,
            ' because the booking rows then use R.IDBRAccount; a single row without one stops the
            ' run.
            If Trim(LiabilitiesAccountDefValue) = "" Then
                rs = mSAFConnect.Parent.InitObject("select count(*) as C" _
                        & vbCrLf & "from GDocRel REL with (nolock) inner join VDVoucherRow R with (nolock) on R.IDVDVoucher=REL.IDPrevDoc" _
                        & vbCrLf & "where REL.SessionID=" & fldSession & " and R.IDBRAccount is null", "", "", "", SAFRecordSetType.SAFSForwardOnly)
                If CInt(rs.Field("C")) > 0 Then
                    rs = Nothing
                    cError = rsSAFServer.Translate("LiabilitiesAccount", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & rsSAFServer.Translate("Err_MustHaveAValue", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                    GoTo Exception
                Else
                    rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                                  Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
                    rs = Nothing
                End If
            Else
                ' Maps the chosen liabilities code back to its ID through the parallel list.
                For n = 0 To UBound(LiabilitiesAccount)
                    If LiabilitiesAccountDefValue = LiabilitiesAccount(n) Then
                        IDLiabilitiesAccount = CInt(LiabilitiesAccountArray(n))
                        Exit For
                    End If
                Next
                If IDLiabilitiesAccount = 0 Then
                    cError = rsSAFServer.Translate("LiabilitiesAccount", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & rsSAFServer.Translate("Err_MustHaveAValue", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                    GoTo Exception
                End If
            End If
        End If

        ' Type and series come from options keyed by the target document alone, and both must be
        ' set before any document is written.
        nOption = CInt(mSAFConnect.GetUserOption(IDUser, sDocName, "GRDocType", 0, False))
        sSeries = CInt(mSAFConnect.GetUserOption(IDUser, sDocName, "GRDocSeries", 0, False))

        If nOption = 0 Then
            cError = rsSAFServer.Translate(sDocName, SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
            cError = cError & " - " & rsSAFServer.Translate("Err_DocTypeMissing", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
            GoTo Exception
        ElseIf nOption <> 0 Then
            If sSeries = 0 Then
                cError = rsSAFServer.Translate(sDocName, SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                cError = cError & " - " & rsSAFServer.Translate("Err_DocSeriesMissing", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                GoTo Exception
            End If
        End If

        ' Each optional register column is read from the source only when that register is in use;
        ' otherwise a NULL column with the same name is selected, so the unconditional copies of
        ' every register field in the creation loop always find their column.
        Dim AddFields As String = ""

        If mSAFConnect.GetOption(IDUser, "UseRegister", "GRProject", 0, False) Then
            AddFields = AddFields & ", D.IDGRProject"
        Else
            AddFields = AddFields & ", NULL AS IDGRProject"
        End If
        If mSAFConnect.GetOption(IDUser, "UseRegister", "GRDepartment", 0, False) Then
            AddFields = AddFields & ", D.IDGRDepartment"
        Else
            AddFields = AddFields & ", NULL AS IDGRDepartment"
        End If
        For i = 1 To 5
            If mSAFConnect.GetOption(IDUser, "UseRegister", "GARegister" & i, 0, False) Then
                AddFields = AddFields & ", D.IDGARegister" & i
            Else
                AddFields = AddFields & ", NULL AS IDGARegister" & i
            End If
            If mSAFConnect.GetOption(IDUser, "UseRegister", "GBRegister" & i, 0, False) Then
                AddFields = AddFields & ", D.IDGBRegister" & i
            Else
                AddFields = AddFields & ", NULL AS IDGBRegister" & i
            End If
        Next

        ' Returns one row per staged source document with its relation state, ordered by ID; the
        ' table name comes from the SourceDoc that was checked at the start.
        rsE = rsSAFServer.InitObject("SELECT D.ID, REL.PrevCreated, REL.PrevTargetID, D.SourceDocNo, D.DocDate, D.DealDate, D.IDGRCurrency, D.ExchangeRate, D.ExchangeRateRef" _
                                              & vbCrLf & vbTab & ", D.Description, D.Explanation, D.IsCertified" & AddFields _
                                              & vbCrLf & vbTab & ", (SELECT COUNT(*) FROM VDVoucherRow X WHERE D.ID=X.IDVDVoucher AND X.IDBRAccount IS NULL) AS EmptyAccounts" _
                                              & vbCrLf & "FROM " & sSourceDoc & " D INNER JOIN GDocRel REL ON D.ID=REL.IDPrevDoc" _
                                              & vbCrLf & "WHERE REL.SessionID=" & fldSession _
                                              & vbCrLf & "ORDER BY D.ID", "", "", "", SAFRecordSetType.SAFSReadOnly)

        ' Nothing staged means nothing to create, so the run ends with the generic error.
        If rsE.EOF Then GoTo Exception


        If Not rsCallBack Is Nothing Then
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
        End If

        Do While Not rsE.EOF
            ' A source without a document date aborts the whole run, including orders created in
            ' earlier iterations, which the cleanup block then targets for deletion.
            If CDate(rsE.Field("DocDate")) < #1/1/1900# Then
                cError = rsSAFServer.Translate("Err_CreateDoc", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & vbCrLf _
                        & rsSAFServer.Translate("Err_DocDateMissing", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                GoTo Exception
            End If


            ' Certified sources are skipped rather than fatal; the message is recorded once
            ' through the IsCertified flag and the loop goes on.
            If CBool(rsE.Field("IsCertified")) Then
                If Not IsCertified Then
                    cError = rsSAFServer.Translate("Mes_ShipmentError", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & vbCrLf _
                      & rsSAFServer.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                    IsCertified = True
                End If
                GoTo NextDoc
            End If

            ' PrevCreated 0 opens an empty batch record set (the filter 0=1 matches nothing) and
            ' adds a new order to it.
            If CInt(rsE.Field("PrevCreated")) = 0 Then
                rsSDoc = rsSAFServer.InitObject(sDocName, "", "0=1", "", SAFRecordSetType.SAFSBatchOptimistic)
                rsSDoc.AddNew()
            ElseIf CInt(rsE.Field("PrevCreated")) = 1 Then
                ' Reworking an existing order requires the access checked at the start; the
                ' missing-access message is appended to cError only once, however many vouchers
                ' hit it.
                If NoAccess Then
                    If InStr(1, cError, rsSAFServer.Translate("Err_DisableChange", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage), CompareMethod.Text) = 0 Then
                        cError = cError & IIf(cError = "", "", vbCrLf) & rsSAFServer.Translate("Err_DisableChange", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                    End If
                    GoTo NextDoc
                End If
                rsSDoc = rsSAFServer.InitObject(sDocName, "", "ID = " & CStr(rsE.Field("PrevTargetID")), "", SAFRecordSetType.SAFSBatchOptimistic)
                ' A certified existing order cannot be rebuilt in single-document mode; with a
                ' callback the user is told directly and cError is cleared so no second message
                ' follows.
                If CBool(rsSDoc.Field("IsCertified")) And NoRecreate Then
                    If Not rsCallBack Is Nothing Then
                        rsCallBack.MsgBox(mSAFConnect.UserID, rsSAFServer.Translate("Mes_NoRecreate_IsCertified", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage), SAFMsgBoxStyle.SAFExclamation, "", "", 0)
                        cError = ""
                        NoUpdate = True
                    End If
                    GoTo Exception
                End If
                ' IDList collects reopened order IDs as, for example, ",12,15"; Mid(IDList, 2)
                ' later drops the leading comma.
                IDList = IDList & "," & CStr(rsE.Field("PrevTargetID"))
            Else
                ' Any other PrevCreated value is treated as a combined target: fatal for a single
                ' voucher, skipped when there are several.
                If NoRecreate Then
                    cError = rsSAFServer.Translate("Err_CombinedTarget", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
                    GoTo Exception
                Else
                    GoTo NextDoc
                End If
            End If

            With rsSDoc
                ' Logging is off while the fields are filled and is turned back on in both the
                ' failure and the success path. BookState DE marks the order as in progress until
                ' the finalize pass clears it.
                .Execute("DisableLogging", Nothing, 0)
                .Field("BookState") = "DE"

                .Field("IDSourceDoc") = rsE.Field("ID")

                ' The dialog date applies unless it is unset or FromSourceDoc was chosen. Without
                ' a dialog sOrderDate stays empty, so a date passed in or taken from the single
                ' source is used, and each source's own date when none is set.
                If DocDate < #1/1/1900# Or sOrderDate = "FromSourceDoc" Then
                    .Field("DocDate") = rsE.Field("DocDate")
                Else
                    .Field("DocDate") = DocDate
                End If
                .Field("DealDate") = rsE.Field("DealDate")

                .Field("IDEREmployee") = SatFunct.GetEmployeeID(mSAFConnect)
                .Field("IDSAFUser") = IDUser

                .Field("IDGRDocType") = nOption
                .Field("IDGRDocSeries") = sSeries

                ' Copying from the source takes the currency and both rates; a chosen currency
                ' sets only the currency here.
                If NewCurDefValue = "FromSourceDoc" Then
                    .Field("IDGRCurrency") = rsE.Field("IDGRCurrency")
                    .Field("ExchangeRate") = rsE.Field("ExchangeRate")
                    .Field("ExchangeRateRef") = rsE.Field("ExchangeRateRef")
                Else
                    .Field("IDGRCurrency") = mNewCurrency
                End If

                .Field("Description") = rsE.Field("Description")
                .Field("Explanation") = rsE.Field("Explanation")
                .Field("IDGRProject") = rsE.Field("IDGRProject")
                .Field("IDGRDepartment") = rsE.Field("IDGRDepartment")
                .Field("IDGARegister1") = rsE.Field("IDGARegister1")
                .Field("IDGARegister2") = rsE.Field("IDGARegister2")
                .Field("IDGARegister3") = rsE.Field("IDGARegister3")
                .Field("IDGARegister4") = rsE.Field("IDGARegister4")
                .Field("IDGARegister5") = rsE.Field("IDGARegister5")
                .Field("IDGBRegister1") = rsE.Field("IDGBRegister1")
                .Field("IDGBRegister2") = rsE.Field("IDGBRegister2")
                .Field("IDGBRegister3") = rsE.Field("IDGBRegister3")
                .Field("IDGBRegister4") = rsE.Field("IDGBRegister4")
                .Field("IDGBRegister5") = rsE.Field("IDGBRegister5")
                .Update()
                ' An invalid save stops the whole run and reports the record set's last error.
                If Not .IsValid Then
                    cError = rsSAFServer.Translate("Err_CreateDoc", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & vbCrLf _
                       & CStr(.Attributes(ISAFObjectAttributeEnum.SAFCOLastError))
                    .Execute("EnableLogging", Nothing, 0)
                    GoTo Exception
                End If
                ' The ID is read after Update, so a new order already carries its assigned ID.
                curNextDocID = .Field("ID")
                .Execute("EnableLogging", Nothing, 0)
            End With

            ' Records the target on this voucher's session relation; relations left without
            ' IDNextDoc are dropped at the end.
            mSAFConnect.ExecuteSQL("UPDATE REL" _
                       & vbCrLf & "SET IDNextDoc=" & curNextDocID _
                       & vbCrLf & "FROM GDocRel REL" _
                       & vbCrLf & "WHERE REL.SessionID=" & fldSession & " AND REL.IDPrevDoc=" & CStr(rsE.Field("ID")), SQLExecuteEnum.SAFExecuteNonQuery)

' Skipped vouchers land here too, so the record set is always released before moving on.
NextDoc:    rsSDoc = Nothing
            rsE.NextRec()
        Loop
        rsE = Nothing

        If Not rsCallBack Is Nothing Then
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
        End If
        ' For reopened orders, their old permanent relations (session 0) are deleted because this
        ' session's rows replace them at the end, and their old booking rows are deleted so the
        ' insert below rebuilds them.
        If IDList <> "" Then
            mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE IDNextDoc IN (" & Mid(IDList, 2) & ") AND SessionID=0", SQLExecuteEnum.SAFExecuteSQL)
            mSAFConnect.ExecuteSQL("DELETE FROM BDBookingORow WHERE IDBDBookingO IN (" & Mid(IDList, 2) & ")", SQLExecuteEnum.SAFExecuteNonQuery)
        End If

        NewCur = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False))
        Dim RefRate As Double
        If NewCur <> 0 Then
            rs = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold" _
                & vbCrLf & vbTab & ", (SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & SatFunct.SQLDate(Today, False, False) & ") AS CRate" _
                & vbCrLf & "FROM GRCurrency C" _
                & vbCrLf & "WHERE C.ID=" & NewCur, "", "", "", SAFRecordSetType.SAFSReadOnly)
            If Not rs.EOF Then
                If CDec(rs.Field("CRate")) = 0 Then
                    RefRate = CDec(rs.Field("FixedRate"))
                Else
                    RefRate = CDec(rs.Field("CRate"))
                End If
            End If
            rs.Attributes(ISAFObjectAttributeEnum.SAFCOFirstRec Or ISAFObjectAttributeEnum.SAFCONextRec _
                          Or ISAFObjectAttributeEnum.SAFCOCloseRec) = True
            rs = Nothing
        End If

        strWhere = ""
        ' For prepayments with a rate, Amount is AmountBase divided by ExRate, so 750 at rate 7.5
        ' gives 100.00. Otherwise Amount is DocAmount and AmountBase is DocAmount times the
        ' source's ExchangeRate, so 100 at 7.5 gives 750.00; both results are rounded to 2 places.
        If IsPrepayment And ExRate <> 0 Then
            ColFromRef = ", round((R.AmountBase/" & SatFunct.SQLDouble(ExRate) & "),2), AmountBase"
        Else
            ColFromRef = ", DocAmount, round((R.DocAmount*D.ExchangeRate),2)"
        End If

        ' ColInsert supplies the debit account and then the credit account. Outgoing puts the
        ' interim account on credit, incoming on debit. For prepayments the other side is the
        ' chosen liabilities account, or each row's own account when none is set. Otherwise it is
        ' the source's account or, if that is null, the partner's debt (outgoing) or purchase
        ' (incoming) account, which needs the GRCompany join.
        If IsPrepayment Then
            If IDLiabilitiesAccount = 0 Then
                If IsOutgoNext Then
                    ColInsert = ", R.IDBRAccount, " & IDInterimAccount
                Else
                    ColInsert = ", " & IDInterimAccount & ", R.IDBRAccount"
                End If
            Else
                If IsOutgoNext Then
                    ColInsert = ", " & IDLiabilitiesAccount & ", " & IDInterimAccount
                Else
                    ColInsert = ", " & IDInterimAccount & ", " & IDLiabilitiesAccount
                End If
            End If
        Else
            strWhere = " INNER JOIN GRCompany C ON C.ID=D.IDPartner"
            If IsOutgoNext Then
                ColInsert = ", ISNULL(D.IDBRAccount,C.IDDebtAccount), " & IDInterimAccount
            Else
                ColInsert = ", " & IDInterimAccount & ", ISNULL(D.IDBRAccount,C.IDPurchaseAccount)"
            End If
        End If

        ' Inserts one booking row per voucher row for every session relation that received a
        ' target, in voucher-row order; company, project, department, store and each GA register
        ' go to both the debit and credit columns.
        mSAFConnect.ExecuteSQL("INSERT INTO BDBookingORow (IDBDBookingO, Amount, AmountBase, IDD_Account, IDC_Account" _
            & vbCrLf & vbTab & ", IDD_GRCompany, IDC_GRCompany, IDD_GRProject, IDC_GRProject, IDD_GRDepartment, IDC_GRDepartment, IDD_DRStore, IDC_DRStore, IDGRArticle, IDWorker, IDD_GARegister1, IDC_GARegister1, IDD_GARegister2, IDC_GARegister2, IDD_GARegister3, IDC_GARegister3, IDD_GARegister4, IDC_GARegister4, IDD_GARegister5, IDC_GARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" _
            & vbCrLf & "SELECT REL.IDNextDoc" & ColFromRef & ColInsert _
            & vbCrLf & vbTab & ", R.IDGRCompany, R.IDGRCompany, R.IDGRProject, R.IDGRProject, R.IDGRDepartment, R.IDGRDepartment, R.IDDRStore, R.IDDRStore, R.IDGRArticle, R.IDWorker, R.IDGARegister1, R.IDGARegister1, R.IDGARegister2, R.IDGARegister2, R.IDGARegister3, R.IDGARegister3, R.IDGARegister4, R.IDGARegister4, R.IDGARegister5, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" _
            & vbCrLf & "FROM GDocRel REL INNER JOIN VDVoucherRow R ON REL.IDPrevDoc=R.IDVDVoucher" _
            & vbCrLf & vbTab & "INNER JOIN GDocument D ON D.ID=R.IDSourceDoc" & strWhere _
            & vbCrLf & "WHERE REL.SessionID=" & fldSession & " AND REL.IDNextDoc IS NOT NULL" _
            & vbCrLf & "ORDER BY R.ID", SQLExecuteEnum.SAFExecuteNonQuery)

        If Not rsCallBack Is Nothing Then
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
        End If
        ' Finalize pass over this session's relations; i counts finalized orders and indexes
        ' TargetID.
        rs = rsSAFServer.InitObject("SELECT IDPrevDoc, IDNextDoc FROM GDocRel WHERE SessionID=" & fldSession, "", "", "", SAFRecordSetType.SAFSReadOnly)

        i = 1
        Do While Not rs.EOF
            ' Relations whose IDNextDoc is zero are not finalized.
            If CInt(rs.Field("IDNextDoc")) <> 0 Then
                rsSDoc = rsSAFServer.InitObject("BDBookingO", "", "ID=" & CStr(rs.Field("IDNextDoc")), "", SAFRecordSetType.SAFSBatchOptimistic)

                With rsSDoc
                    If Not .EOF Then
                        .Execute("DisableLogging", Nothing, 0)
                        ' Clearing BookState ends the in-progress state; the order is unlocked
                        ' before AfterUpdate runs with IsCreated and a CreatedBy flag named after
                        ' the source, such as CreatedByVDVoucher.
                        .Field("BookState") = ""
                        .Update()
                        tempParams = rsSAFServer.newISAFParams
                        SatFunct.ParamsValue(tempParams, "IDSAFUser") = IDUser
                        SatFunct.ParamsValue(tempParams, "ID", "1") = .Field("ID")
                        mSAFConnect.Execute("UnLock", tempParams)
                        tempParams = Nothing
                        .Execute("EnableLogging", Nothing, 0)

                        tempParams = rsSAFServer.newISAFParams
                        SatFunct.ParamsValue(tempParams, "ID", "1") = .Field("ID")
                        SatFunct.ParamsValue(tempParams, "IsCreated") = True
                        SatFunct.ParamsValue(tempParams, "CreatedBy" & sSourceDoc) = True
                        .Execute("AfterUpdate", tempParams, 0)
                        ' An audit entry is written only when the audit setting returns 8; the
                        ' last argument is the document date as an OLE Automation day number.
                        If mSAFConnect.GetAudit(0, "Document", sDocName, 0, 8) = 8 Then
                            mSAFConnect.WriteLog(LogActionEnum.SAFLAInsert, sDocName, .Field("ID"), sDocName & " Created/Updated (from: " & sSourceDoc & sDirection & ")", .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate()))
                        End If
                        SatFunct.ParamsValue(pParams, "TargetID", i) = .Field("ID")
                        tempParams = Nothing
                    End If
                End With
                rsSDoc = Nothing

                ' Every row of the voucher is then pointed at the interim account, whatever
                ' account it held before.
                mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow" _
                        & vbCrLf & "SET IDBRAccount=" & IDInterimAccount _
                        & vbCrLf & "WHERE IDVDVoucher=" & CStr(rs.Field("IDPrevDoc")), SQLExecuteEnum.SAFExecuteNonQuery)

                ' Reopens the voucher so it can be unlocked and its AfterUpdate run once its rows
                ' have changed.
                rsSDoc = rsSAFServer.InitObject(sSourceDoc, "", "ID=" & CStr(rs.Field("IDPrevDoc")), "", SAFRecordSetType.SAFSBatchOptimistic)

                With rsSDoc
                    If Not .EOF Then
                        tempParams = rsSAFServer.newISAFParams
                        SatFunct.ParamsValue(tempParams, "IDSAFUser") = IDUser
                        SatFunct.ParamsValue(tempParams, "ID", "1") = .Field("ID")

                        mSAFConnect.Execute("UnLock", tempParams)
                        tempParams = Nothing
                        tempParams = rsSAFServer.newISAFParams
                        SatFunct.ParamsValue(tempParams, "ID", "1") = .Field("ID")
                        .Execute("AfterUpdate", tempParams, 0)
                        tempParams = Nothing
                    End If
                End With
                rsSDoc = Nothing
                i += 1
            End If
            rs.NextRec()
        Loop
        rs = Nothing

        If Not rsCallBack Is Nothing Then
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
        End If
        ' ReturnID is the first entry of the ID list passed in, even if that voucher was skipped.
        SatFunct.ParamsValue(pParams, "ReturnID") = SatFunct.ParamsValue(pParams, "ID", "1")

        ' Drops staged relations that got no target, then makes the rest permanent with session 0,
        ' the form that the existing-order check at the start finds on later runs; after this the
        ' session cleanup below matches nothing.
        mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE (IDPrevDoc IS NULL OR IDNextDoc IS NULL) AND SessionID=" & fldSession, SQLExecuteEnum.SAFExecuteSQL)
        mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & fldSession, SQLExecuteEnum.SAFExecuteNonQuery)

        ' NoUpdate marks success so no generic error is added; execution then falls through into
        ' the shared cleanup.
        NoUpdate = True
Exception:
        ' For this one error number, the error's own description becomes the message.
        If Err.Number = -2147220883 Then
            cError = Err.Description
        End If
        ' Cleanup continues past any further errors.
        On Error Resume Next
        ' Unlock is called with only the user ID and no document ID.
        tempParams = rsSAFServer.newISAFParams
        SatFunct.ParamsValue(tempParams, "IDSAFUser") = IDUser
        mSAFConnect.Execute("UnLock", tempParams)
        tempParams = Nothing

        ' In multi-document mode the locked message replaces any earlier cError and is prefixed
        ' with the end-of-creation text; in single-document mode it is appended.
        If NotCreated Then
            If Not NoRecreate Then cError = rsSAFServer.Translate("Mes_EndCreatingDoc", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage) & vbCrLf
            cError = cError & rsSAFServer.Translate("Err_DocumentLocked", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
        End If

        If OpenTrans Then mSAFConnect.Rollback()

        ' Any failure that set no message of its own gets the generic creation error.
        If Not NoUpdate And cError = "" Then
            cError = rsSAFServer.Translate("Err_CreateDoc", SAFLanguageEnum.SFOLanguage, SAFLanguageEnum.SAFLanguage)
        End If
        ' fldSession is still 0 when the jump comes before it is assigned, so rows with permanent
        ' session 0 are never touched. Otherwise documents created under this session are removed,
        ' sparing reopened orders in IDList, whose BBooking rows are removed instead, and the
        ' relations are tidied as on success.
        If fldSession <> 0 Then
            If IDList <> "" Then
                mSAFConnect.ExecuteSQL("DELETE D FROM GDocument D WHERE EXISTS(SELECT * FROM GDocRel X WHERE X.IDNextDoc=D.ID AND X.SessionID=" & fldSession & ") AND D.ID NOT IN(" & Mid(IDList, 2) & ")", SQLExecuteEnum.SAFExecuteSQL)
                mSAFConnect.ExecuteSQL("DELETE B FROM BBooking B WHERE EXISTS(SELECT * FROM GDocRel X WHERE X.IDNextDoc=B.IDDoc AND X.SessionID=" & fldSession & ")", SQLExecuteEnum.SAFExecuteSQL)
            Else
                mSAFConnect.ExecuteSQL("DELETE D FROM GDocument D WHERE EXISTS(SELECT * FROM GDocRel X WHERE X.IDNextDoc=D.ID AND X.SessionID=" & fldSession & ")", SQLExecuteEnum.SAFExecuteSQL)
            End If
            mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE (IDPrevDoc IS NULL OR IDNextDoc IS NULL) AND SessionID=" & fldSession, SQLExecuteEnum.SAFExecuteSQL)
            mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & fldSession, SQLExecuteEnum.SAFExecuteNonQuery)
        End If

        rsE = Nothing
        rsSDoc = Nothing
        dlgParams = Nothing

        ' Ends the progress display, shows any message, then signals the end of the process.
        If Not rsCallBack Is Nothing Then
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
            If Not cError = "" Then
                rsCallBack.MsgBox(1001, cError, SAFMsgBoxStyle.SAFInformation, "", "", 0)
            End If
            rsCallBack.Notify(1001, enuSAFNotifies.SAFNEnd, "", Nothing)
        End If

    End Function
#End Region
End Class
