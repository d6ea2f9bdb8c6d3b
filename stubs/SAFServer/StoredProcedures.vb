' Part of the server stand-in: the database's stored procedures that the plug-ins run through
' ISAFConnect.Execute("ExecuteSP"), each written from its caller in src/. Params holds the
' procedure's Name and its parameters as SPParams(i): Value, Type, Direction, Size.
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace Mellaria.SAF.DataManagement

    Friend Module StoredProcedures

        Friend Function Run(ByVal Connect As SAFConnect, ByVal Params As ISAFParams) As Object
            Dim name = CStr(ParamsValue(Params, "Name"))
            Select Case name
                Case "VDVoucher_AfterUpdate" : Return VDVoucher_AfterUpdate(Connect, Params)
                Case "VDVoucher_CreateAPInvoice" : Return VDVoucher_CreateAPInvoice(Connect, Params)
                Case "VDVoucher_CreatePayments" : Return VDVoucher_CreatePayments(Connect, Params)
            End Select
            Err.Raise(vbObjectError + 5, "SAFServer", "Stored procedure " & name & " does not exist")
            Return Nothing
        End Function

        ''' <summary>
        ''' The post-save step of a voucher (VDBank, VDCash, VDBalanceDoc), called by their
        ''' AfterUpdate (VDBank.vb:270-294, VDCash.vb:243-271, VDBalanceDoc.cls.vb:186-208) with
        ''' 1 voucher ID, 2 user, 3 CalcApproxRateDiff (0: linked documents are not searched for an
        ''' approximation; 1 or NULL: they are), 4 NoCheckApproxDifference (1: the rows'
        ''' approximations are not checked against the limit) and 5 the output message ("" when
        ''' all is well). See UpdateVoucher for the work.
        ''' </summary>
        Private Function VDVoucher_AfterUpdate(ByVal Connect As SAFConnect, ByVal Params As ISAFParams) As Object
            Dim message = ""
            Try
                InTransaction(Connect, Sub() message = UpdateVoucher(Connect, CInt(Num(SP(Params, 1))), SP(Params, 3), Num(SP(Params, 4)) = 1))
            Catch ex As Exception
                message = ex.Message
            End Try
            SetSP(Params, 5, message)
            Return message = ""
        End Function

        ''' <summary>
        ''' Makes a payable invoice (a PDInvoice: GDocument, L_PDInvoice and one PDInvoiceRow) from
        ''' an incoming voucher, called by CreateAPInvoice of VDBank (VDBank.vb:500-517) and VDCash
        ''' (VDCash.vb:480-495): 1 voucher ID; 2 output message; 3 output new invoice ID, NULL when
        ''' none was made (the caller returns it as TargetID(1)). The invoice is for the voucher's
        ''' amount that no other document takes (its rows without a source document, or its total
        ''' when it has no rows), for its partner, currency, rates and date, and it follows the
        ''' voucher in GDocRel. Outgoing vouchers are refused; a voucher that has one already
        ''' gives that one back with a message.
        ''' </summary>
        Private Function VDVoucher_CreateAPInvoice(ByVal Connect As SAFConnect, ByVal Params As ISAFParams) As Object
            Dim message = ""
            Dim newID As Object = DBNull.Value
            Try
                InTransaction(Connect,
                    Sub()
                        Dim id = CInt(Num(SP(Params, 1)))
                        Dim v = Row(Connect, "SELECT * FROM VDVoucher WHERE ID=$p0", id)
                        If v Is Nothing Then message = Text(Connect, "Err_DocNotFound") : Return
                        If Num(v("ISOUTGO")) <> 0 Then message = Text(Connect, "Err_APInvoiceNotAllowed") : Return
                        Dim existing = Connect.Scalar("SELECT MIN(IDNextDoc) FROM GDocRel WHERE IDPrevDoc=$p0 AND NextDocName='PDInvoice' AND IDNextDoc IN (SELECT ID FROM GDocument)", id)
                        If Not IsDBNull(existing) AndAlso existing IsNot Nothing Then
                            newID = existing
                            message = Text(Connect, "Err_APInvoiceExists")
                            Return
                        End If
                        Dim rowCount = CInt(Connect.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDVDVoucher=$p0", id))
                        Dim amount = If(rowCount > 0, Num(Connect.Scalar("SELECT IFNULL(SUM(Amount),0) FROM VDVoucherRow WHERE IDVDVoucher=$p0 AND (IDSourceDoc IS NULL OR IDSourceDoc=IDVDVoucher)", id)), Num(v("TOTALAMOUNT")))
                        If amount <= 0 Then message = Text(Connect, "Err_NoFreeAmount") : Return
                        Dim rate = Num(v("EXCHANGERATE")), refRate = Num(v("EXCHANGERATEREF"))
                        If rate = 0 Then rate = 1
                        Dim amountBase = Round(amount * rate, 2)
                        Dim amountRef = If(refRate = 0, 0D, Round(amountBase / refRate, 2))
                        Dim user = Connect.UserID
                        Dim invoiceID = Connect.NewID("GDocument")
                        Dim docType = CInt(Num(Connect.GetUserOption(user, "PDInvoice", "GRDocType", 0)))
                        Dim docSeries = CInt(Num(Connect.GetUserOption(user, "PDInvoice", "GRDocSeries", 0)))
                        Dim account = Connect.Scalar("SELECT IDPurchaseAccount FROM GRCompany WHERE ID=$p0", v("IDPARTNER"))
                        Insert(Connect, "GDocument", New Dictionary(Of String, Object) From {
                            {"ID", invoiceID}, {"DocName", "PDInvoice"}, {"DocNo", NextDocNo(Connect, "PDInvoice", docSeries)},
                            {"DocDate", v("DOCDATE")}, {"DealDate", If(IsDBNull(v("DEALDATE")), v("DOCDATE"), v("DEALDATE"))}, {"PromptDate", v("DOCDATE")},
                            {"IDPartner", v("IDPARTNER")}, {"IDGRCurrency", v("IDGRCURRENCY")}, {"ExchangeRate", rate}, {"ExchangeRateRef", refRate},
                            {"TotalAmount", amount}, {"TotalAmountBase", amountBase}, {"TotalAmountRef", amountRef},
                            {"TaxAmount", 0}, {"TaxAmountBase", 0}, {"TaxAmountRef", 0},
                            {"SourceDocNo", v("SOURCEDOCNO")}, {"ReferenceNo", v("REFERENCENO")}, {"Explanation", v("EXPLANATION")},
                            {"IDGRDocType", IDOrNull(docType)}, {"IDGRDocSeries", IDOrNull(docSeries)}, {"IDBRAccount", If(account, DBNull.Value)},
                            {"IDGRProject", v("IDGRPROJECT")}, {"IDGRDepartment", v("IDGRDEPARTMENT")},
                            {"IDSAFUser", user}, {"IDEREmployee", IDOrNull(GetEmployeeID(Connect))},
                            {"DocState", ""}, {"DocGUID", Guid.NewGuid().ToString()}, {"TS", Now}}, True)
                        Insert(Connect, "L_PDInvoice", New Dictionary(Of String, Object) From {{"IDRef", invoiceID}})
                        Insert(Connect, "PDInvoiceRow", New Dictionary(Of String, Object) From {
                            {"IDPDInvoice", invoiceID}, {"AmountBase", amountBase}, {"AmountRef", amountRef}, {"TaxAmountBase", 0}, {"TaxAmountRef", 0},
                            {"DocDate", v("DOCDATE")}, {"IDGRCompany", v("IDPARTNER")}, {"SourceDocNo", v("SOURCEDOCNO")}})
                        Insert(Connect, "GDocRel", New Dictionary(Of String, Object) From {
                            {"IDPrevDoc", id}, {"IDNextDoc", invoiceID}, {"PrevDocName", v("DOCNAME")}, {"NextDocName", "PDInvoice"}})
                        newID = invoiceID
                    End Sub)
            Catch ex As Exception
                message = ex.Message
                newID = DBNull.Value
            End Try
            SetSP(Params, 2, message)
            SetSP(Params, 3, newID)
            Return Not IsDBNull(newID)
        End Function

        ''' <summary>
        ''' Makes the payment vouchers of VDVoucher.CreateVoucher (VDVoucher.CreateVoucher.vb) from its
        ''' temporary table (DocID, TAmount, TAmountBase, IDGRCurrency, ...; VDVoucher.CreateVoucher.vb):
        ''' 1 payment type (VDBankIn/Out, VDCashIn/Out), 2 not used (NULL), 3 the temporary table,
        ''' 4 document date, 5 "PromptDate" when the invoices' prompt dates give the date, 6 the
        ''' SourceDocNo, 7 the voucher amount, 8 the amount before the dialog, 9 the base amount,
        ''' 10 the voucher's rate, 11 the original amount, 12 its currency, 13 the user, 14 the
        ''' owner bank account (GRBankAccount) or cash desk (VRCashDesk); outputs 15 the error text
        ''' (a resource key that the caller translates; "" on success) and 16 the voucher's ID when
        ''' one was made, else 0. One voucher per partner (and per prompt date where the invoices'
        ''' dates differ), with one row per invoice (IDSourceDoc; with the option
        ''' VDVoucher/RowsFromSourceDoc one per invoice row), in its GDocRel; TargetID of the
        ''' temporary table names each row's voucher. An amount below the invoices' is shared out
        ''' in proportion; one above them goes to a row without a source document. With the option
        ''' StoredProcs/VDVoucher_CreatePayments 0 the vouchers carry the caller's marker date
        ''' (the table's number as a date) in DocDate, the real one in DealDate (VDVoucher.CreateVoucher.vb).
        ''' </summary>
        Private Function VDVoucher_CreatePayments(ByVal Connect As SAFConnect, ByVal Params As ISAFParams) As Object
            Dim errorText = ""
            Dim created As New List(Of Integer)
            Try
                InTransaction(Connect, Sub() errorText = CreatePayments(Connect, Params, created))
            Catch ex As Exception
                errorText = ex.Message
                created.Clear()
            End Try
            SetSP(Params, 15, errorText)
            SetSP(Params, 16, If(errorText = "" AndAlso created.Count = 1, created(0), 0))
            Return errorText = ""
        End Function

        ''' <summary>The work of VDVoucher_CreatePayments; the error text, "" on success.</summary>
        Private Function CreatePayments(ByVal Connect As SAFConnect, ByVal Params As ISAFParams, ByVal Created As List(Of Integer)) As String
            Dim paymentType = Trim(CStr(If(IsDBNull(SP(Params, 1)), "", SP(Params, 1))))
            Dim docName As String, isOutgo As Boolean
            Select Case paymentType.ToUpperInvariant()
                Case "VDBANKIN" : docName = "VDBank" : isOutgo = False
                Case "VDBANKOUT" : docName = "VDBank" : isOutgo = True
                Case "VDCASHIN" : docName = "VDCash" : isOutgo = False
                Case "VDCASHOUT" : docName = "VDCash" : isOutgo = True
                Case Else : Return "Err_PaymentTypeUnknown"
            End Select
            Dim tempTable = CStr(If(IsDBNull(SP(Params, 3)), "", SP(Params, 3)))
            If Not Regex.IsMatch(tempTable, "^[A-Za-z_][A-Za-z0-9_]*$") OrElse Connect.TableColumns(tempTable).Count = 0 Then Return "Err_TempTableMissing"
            Dim user = CInt(Num(SP(Params, 13)))
            If user = 0 Then user = Connect.UserID
            Dim docDate = If(IsDate(SP(Params, 4)), CDate(SP(Params, 4)).Date, Today)
            If docDate < #1/1/1900# Then docDate = Today
            Dim byPromptDate = String.Equals(Trim(CStr(If(IsDBNull(SP(Params, 5)), "", SP(Params, 5)))), "PromptDate", StringComparison.OrdinalIgnoreCase)
            Dim sourceDocNo = Trim(CStr(If(IsDBNull(SP(Params, 6)), "", SP(Params, 6))))
            Dim newAmount = Num(SP(Params, 7))
            Dim rate = Num(SP(Params, 10))
            Dim ownerID = CInt(Num(SP(Params, 14)))

            ' The owner: bank account or cash desk, with its ledger account and currency.
            Dim owner = If(docName = "VDBank", Row(Connect, "SELECT ID, IDBRAccount, IDGRCurrency, ReferenceNo FROM GRBankAccount WHERE ID=$p0", ownerID),
                                               Row(Connect, "SELECT ID, IDBRAccount, IDGRCurrency FROM VRCashDesk WHERE ID=$p0", ownerID))
            If owner Is Nothing Then Return If(docName = "VDBank", "Err_BankMissing", "Err_CashMissing")
            Dim docType = CInt(Num(Connect.GetUserOption(user, paymentType, "GRDocType", 0)))
            Dim docSeries = CInt(Num(Connect.GetUserOption(user, paymentType, "GRDocSeries", 0)))
            If docType = 0 Then Return "Err_DocTypeMissing"
            If docSeries = 0 Then Return "Err_DocSeriesMissing"
            Dim baseCurrency = CInt(Num(Connect.GetOption(0, "GRCurrency", "BaseCurrency", 0)))
            Dim currency = CInt(Num(SP(Params, 12)))
            If currency = 0 Then currency = CInt(Num(owner("IDGRCURRENCY")))
            If currency = 0 Then currency = baseCurrency
            If rate = 0 Then rate = 1
            Dim refCurrency = CInt(Num(Connect.GetOption(0, "GRCurrency", "RefCurrency", 0)))
            Dim refRate = If(refCurrency = 0, 0D, Num(Connect.Scalar("SELECT IFNULL(NULLIF((SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=$p1), 0), C.FixedRate) FROM GRCurrency C WHERE C.ID=$p0", refCurrency, docDate)))
            Dim docState = If(docName = "VDBank" AndAlso isOutgo AndAlso Num(Connect.GetUserOption(user, "PDInvoice.VDBankOut", "EmptyDocState", 0)) = 0, "H", "")
            Dim markerDate As Object = Nothing
            If Num(Connect.GetOption(0, "StoredProcs", "VDVoucher_CreatePayments", 1)) = 0 Then
                Dim m = Regex.Match(tempTable, "(\d+)$")
                If m.Success Then markerDate = Date.FromOADate(CDbl(m.Groups(1).Value)).Date
            End If
            Dim rowsFromSourceDoc = Num(Connect.GetUserOption(user, "VDVoucher", "RowsFromSourceDoc", 0)) <> 0

            ' The invoices to pay, in the table's order, with their amounts in the voucher's and
            ' their own currency.
            Dim cols As List(Of String) = Nothing
            Dim items = Connect.Rows("SELECT T.rowid AS RID, T.TAmount, T.TAmountBase, T.IDGRCurrency AS RowCur, D.* FROM " & tempTable & " T INNER JOIN GDocument D ON D.ID=T.DocID " &
                                     "WHERE IFNULL(T.TAmount,0)<>0 OR IFNULL(T.TAmountBase,0)<>0 ORDER BY T.rowid", cols).Select(Function(r) ToRecord(cols, r)).ToList()
            If items.Count = 0 Then Return "Err_PaidInvoices"
            Dim amounts As New List(Of Decimal), docAmounts As New List(Of Decimal)
            For Each it In items
                Dim tAmount = Num(it("TAMOUNT")), tBase = If(IsDBNull(it("TAMOUNTBASE")), tAmount, Num(it("TAMOUNTBASE")))
                Dim rowCur = CInt(Num(it("ROWCUR"))), docCur = CInt(Num(it("IDGRCURRENCY"))), docRate = Num(it("EXCHANGERATE"))
                amounts.Add(If(rowCur = currency, tAmount, Round(tBase / rate, 2)))
                docAmounts.Add(If(rowCur = docCur OrElse docRate = 0, tAmount, Round(tBase / docRate, 2)))
            Next
            Dim computed = amounts.Sum()
            Dim extra = 0D
            If newAmount <> 0 AndAlso computed <> 0 AndAlso Math.Abs(newAmount) < Math.Abs(computed) Then
                ' A part payment: every invoice gets its share, the last one the rounding.
                Dim k = newAmount / computed
                For i = 0 To amounts.Count - 1
                    amounts(i) = Round(amounts(i) * k, 2)
                    docAmounts(i) = Round(docAmounts(i) * k, 2)
                Next
                amounts(amounts.Count - 1) += newAmount - amounts.Sum()
            ElseIf newAmount <> 0 AndAlso Math.Abs(newAmount) > Math.Abs(computed) Then
                extra = Round(newAmount - computed, 2)
            End If

            ' One voucher per partner and date.
            Dim distinctPrompt = items.Select(Function(it) it("PROMPTDATE")).Where(Function(d) Not IsDBNull(d)).Select(Function(d) CDate(d).Date).Distinct().Count()
            Dim dateOf = Function(it As Dictionary(Of String, Object)) If(byPromptDate AndAlso distinctPrompt > 1 AndAlso Not IsDBNull(it("PROMPTDATE")), CDate(it("PROMPTDATE")).Date, docDate)
            Dim groups = Enumerable.Range(0, items.Count).GroupBy(Function(i) (CInt(Num(items(i)("IDPARTNER"))), dateOf(items(i)))).ToList()
            For Each g In groups
                Dim first = items(g.First())
                Dim partner = first("IDPARTNER")
                Dim names = Row(Connect, "SELECT PartnerName, PartnerAddr FROM L_SDInvoice WHERE IDRef=$p0 AND IFNULL(PartnerName,'')<>''", first("ID"))
                If names Is Nothing Then names = Row(Connect, "SELECT Name AS PartnerName, LocationAddr AS PartnerAddr FROM GRCompany WHERE ID=$p0", partner)
                Dim voucherID = Connect.NewID("GDocument")
                Dim vDate = g.Key.Item2
                Dim header As New Dictionary(Of String, Object) From {
                    {"ID", voucherID}, {"DocName", docName}, {"DocNo", NextDocNo(Connect, docName, docSeries)},
                    {"DocDate", If(markerDate, vDate)}, {"DealDate", vDate},
                    {"IDGRDocType", docType}, {"IDGRDocSeries", docSeries}, {"IDGRCurrency", currency},
                    {"ExchangeRate", rate}, {"ExchangeRateRef", refRate}, {"IDPartner", partner},
                    {"IDBRAccount", owner("IDBRACCOUNT")}, {"IDSAFUser", user}, {"IDEREmployee", IDOrNull(GetEmployeeID(Connect))},
                    {"SourceDocNo", If(sourceDocNo = "", DBNull.Value, CObj(sourceDocNo))},
                    {"ReferenceNo", If(g.Count() = 1, first("REFERENCENO"), DBNull.Value)},
                    {"DocState", docState}, {"BookState", If(markerDate Is Nothing, "", "T")}, {"DocGUID", Guid.NewGuid().ToString()}, {"TS", Now},
                    {"TotalAmount", 0}, {"TotalAmountBase", 0}, {"TotalAmountRef", 0}}
                If docName = "VDBank" Then header("IDOwnerBAcc") = ownerID
                Insert(Connect, "GDocument", header, True)
                Dim own As New Dictionary(Of String, Object) From {{"IDREF", voucherID}, {"ISOUTGO", isOutgo},
                    {"PARTNERNAME", If(names Is Nothing, DBNull.Value, names("PARTNERNAME"))}, {"PARTNERADDR", If(names Is Nothing, DBNull.Value, names("PARTNERADDR"))}}
                If docName = "VDCash" Then own("IDVRCASHDESK") = ownerID
                Insert(Connect, "L_VDVOUCHER", own)
                For Each i In g
                    Dim it = items(i)
                    For Each part In InvoiceRowShares(Connect, it, rowsFromSourceDoc, amounts(i), docAmounts(i))
                        part("IDVDVOUCHER") = voucherID
                        part("IDSOURCEDOC") = it("ID")
                        part("ISOUTGO") = isOutgo
                        part("IDGRCURRENCY") = currency
                        If Not part.ContainsKey("IDGRCOMPANY") Then part("IDGRCOMPANY") = it("IDPARTNER")
                        For Each c In {"IDBRACCOUNT", "IDGRPROJECT", "IDGRDEPARTMENT", "IDDRSTORE"}
                            If Not part.ContainsKey(c) Then part(c) = it(c)
                        Next
                        InsertVoucherRow(Connect, part)
                    Next
                    Insert(Connect, "GDocRel", New Dictionary(Of String, Object) From {
                        {"IDPrevDoc", it("ID")}, {"IDNextDoc", voucherID}, {"PrevDocName", it("DOCNAME")}, {"NextDocName", docName}})
                    Using c = Connect.Command("UPDATE " & tempTable & " SET TargetID=$p0 WHERE rowid=$p1", voucherID, it("RID"))
                        c.ExecuteNonQuery()
                    End Using
                Next
                If extra <> 0 AndAlso Created.Count = 0 Then
                    ' The amount above the invoices: a row that no document takes (an advance).
                    InsertVoucherRow(Connect, New Dictionary(Of String, Object) From {{"IDVDVOUCHER", voucherID}, {"IDSOURCEDOC", DBNull.Value}, {"ISOUTGO", isOutgo},
                        {"IDGRCURRENCY", currency}, {"AMOUNT", extra}, {"DOCAMOUNT", 0}, {"IDGRCOMPANY", partner}})
                End If
                Created.Add(voucherID)
                UpdateVoucher(Connect, voucherID, DBNull.Value, False)
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The voucher rows for one invoice: one row with the whole amounts, or, with
        ''' RowsFromSourceDoc, one per invoice row in proportion to its base amount with tax, the
        ''' last one taking the rounding.
        ''' </summary>
        Private Function InvoiceRowShares(ByVal Connect As SAFConnect, ByVal Invoice As Dictionary(Of String, Object), ByVal RowsFromSourceDoc As Boolean, ByVal Amount As Decimal, ByVal DocAmount As Decimal) As List(Of Dictionary(Of String, Object))
            Dim result As New List(Of Dictionary(Of String, Object))
            Dim invoiceRows As New List(Of Dictionary(Of String, Object))
            Dim kind = CStr(If(IsDBNull(Invoice("DOCNAME")), "", Invoice("DOCNAME")))
            If RowsFromSourceDoc Then
                Dim cols As List(Of String) = Nothing
                If String.Equals(kind, "SDInvoice", StringComparison.OrdinalIgnoreCase) Then
                    invoiceRows = Connect.Rows("SELECT ID AS IDSDINVOICEROW, IFNULL(AmountBase,0)+IFNULL(TaxAmountBase,0) AS W, Name AS EXPLANATION, IDGRArticle, IDBRAccount, IDGRProject, IDGRDepartment, IDWorker, " &
                                               "IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 " &
                                               "FROM SDInvoiceRow WHERE IDSDInvoice=$p0 ORDER BY ID", cols, Invoice("ID")).Select(Function(r) ToRecord(cols, r)).ToList()
                ElseIf String.Equals(kind, "PDInvoice", StringComparison.OrdinalIgnoreCase) Then
                    invoiceRows = Connect.Rows("SELECT ID AS IDPDINVOICEROW, IFNULL(AmountBase,0)+IFNULL(TaxAmountBase,0) AS W, IDGRArticle FROM PDInvoiceRow WHERE IDPDInvoice=$p0 ORDER BY ID",
                                               cols, Invoice("ID")).Select(Function(r) ToRecord(cols, r)).ToList()
                End If
            End If
            Dim total = invoiceRows.Sum(Function(r) Num(r("W")))
            If invoiceRows.Count = 0 OrElse total = 0 Then
                result.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"AMOUNT", Amount}, {"DOCAMOUNT", DocAmount}})
                Return result
            End If
            Dim restAmount = Amount, restDoc = DocAmount
            For i = 0 To invoiceRows.Count - 1
                Dim part = invoiceRows(i)
                Dim share = Num(part("W")) / total
                part.Remove("W")
                For Each k In part.Keys.ToList()
                    If IsDBNull(part(k)) Then part.Remove(k)
                Next
                part("AMOUNT") = If(i = invoiceRows.Count - 1, restAmount, Round(Amount * share, 2))
                part("DOCAMOUNT") = If(i = invoiceRows.Count - 1, restDoc, Round(DocAmount * share, 2))
                restAmount -= CDec(part("AMOUNT"))
                restDoc -= CDec(part("DOCAMOUNT"))
                result.Add(part)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Brings a voucher in line with its rows (VDVoucher_AfterUpdate, and each voucher that
        ''' VDVoucher_CreatePayments makes): rows get the voucher's direction and currency where
        ''' they have none, their base and reference amounts at the voucher's rates, their amount
        ''' in the source document's currency (DocAmount) where missing or 0; a source document left
        ''' open by no more than the option VDVoucher/ApproxLimit (0: none) is closed by an
        ''' approximation on the voucher's last row for it (unless CalcApprox is 0); the rate
        ''' difference of each row against its source document (its base at the document's rate)
        ''' goes to RateDiffProfit or RateDiffLoss by the row's direction. The header gets the
        ''' rows' totals, partners (PartnerIDs, PartnerCodes, IDPartner and names where one) and accounts
        ''' (AccountIDs, AccountCodes); each source document becomes finished (DocState F) when
        ''' nothing of it is open, and loses F when something is. The message, "" when all is well.
        ''' </summary>
        Private Function UpdateVoucher(ByVal Connect As SAFConnect, ByVal ID As Integer, ByVal CalcApprox As Object, ByVal NoCheckApprox As Boolean) As String
            Dim message = ""
            Dim v = Row(Connect, "SELECT G.*, L.ISOUTGO, L.PARTNERNAME, L.PARTNERADDR FROM GDocument G INNER JOIN L_VDVOUCHER L ON L.IDREF=G.ID WHERE G.ID=$p0", ID)
            If v Is Nothing Then Return Text(Connect, "Err_DocNotFound")
            If Num(v("ISCERTIFIED")) <> 0 Then Return Text(Connect, "Err_DocCertified")
            Dim rate = Num(v("EXCHANGERATE")), refRate = Num(v("EXCHANGERATEREF"))
            If rate = 0 Then rate = 1
            Dim outgo = If(Num(v("ISOUTGO")) <> 0, 1, 0)
            Exec(Connect, "UPDATE VDVoucherRow SET IsOutgo=IFNULL(IsOutgo,$p1), IDGRCurrency=IFNULL(IDGRCurrency,$p2), Amount=IFNULL(Amount,IFNULL(DocAmount,0)), PAmount=IFNULL(PAmount,0), " &
                          "ApproxDifference=IFNULL(ApproxDifference,0), RateDiffProfit=IFNULL(RateDiffProfit,0), RateDiffLoss=IFNULL(RateDiffLoss,0), DocPenalty=IFNULL(DocPenalty,0) WHERE IDVDVoucher=$p0",
                 ID, outgo, v("IDGRCURRENCY"))
            SetBaseAmounts(Connect, ID, rate, refRate)
            ' A row paying a document in another currency: DocAmount in that currency at its rate of
            ' the voucher date (GRCurValue, else the currency's FixedRate, else the document's rate).
            Dim curRate = "COALESCE(NULLIF((SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=D.IDGRCurrency AND V.ChangeDate=$p1),0),NULLIF((SELECT C.FixedRate FROM GRCurrency C WHERE C.ID=D.IDGRCurrency),0),NULLIF(D.ExchangeRate,0))"
            Exec(Connect, "UPDATE VDVoucherRow SET DocAmount=IFNULL((SELECT CASE WHEN D.IDGRCurrency=VDVoucherRow.IDGRCurrency OR " & curRate & " IS NULL THEN VDVoucherRow.Amount-VDVoucherRow.PAmount " &
                          "ELSE ROUND((VDVoucherRow.AmountBase-VDVoucherRow.PAmountBase+VDVoucherRow.ApproxDifferenceBase)/" & curRate & ",2) END FROM GDocument D WHERE D.ID=VDVoucherRow.IDSourceDoc), Amount-PAmount) " &
                          "WHERE IDVDVoucher=$p0 AND IFNULL(DocAmount,0)=0", ID, v("DOCDATE"))

            ' Approximation: what is left open of a source document within the limit.
            Dim limit = Num(Connect.GetOption(0, "VDVoucher", "ApproxLimit", 0))
            Dim cols As List(Of String) = Nothing
            If limit > 0 AndAlso Not (Not IsDBNull(CalcApprox) AndAlso CalcApprox IsNot Nothing AndAlso Num(CalcApprox) = 0) Then
                Dim open = Connect.Rows("SELECT D.ID, D.IDGRCurrency, IFNULL(NULLIF(D.ExchangeRate,0),1) AS Rate, IFNULL(D.TotalAmount,0) AS Total, IFNULL(D.TotalAmount,0)-(SELECT IFNULL(SUM(X.DocAmount),0) FROM VDVoucherRow X WHERE X.IDSourceDoc=D.ID) AS Rest, " &
                                        "(SELECT MAX(R.ID) FROM VDVoucherRow R WHERE R.IDVDVoucher=$p0 AND R.IDSourceDoc=D.ID) AS RowID " &
                                        "FROM GDocument D WHERE D.ID<>$p0 AND D.ID IN (SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=$p0)", cols, ID)
                For Each o In open.Select(Function(r) ToRecord(cols, r))
                    Dim rest = Round(Num(o("REST")), 2), total = Num(o("TOTAL"))
                    If rest = 0 OrElse Math.Abs(rest) > limit OrElse Math.Sign(rest) <> Math.Sign(total) Then Continue For
                    Dim rowCur = Connect.Scalar("SELECT IDGRCurrency FROM VDVoucherRow WHERE ID=$p0", o("ROWID"))
                    Dim restV = If(Num(rowCur) = Num(o("IDGRCURRENCY")), rest, Round(rest * Num(o("RATE")) / rate, 2))
                    Exec(Connect, "UPDATE VDVoucherRow SET DocAmount=DocAmount+$p1, ApproxDifference=ApproxDifference+$p2 WHERE ID=$p0", o("ROWID"), rest, restV)
                Next
                SetBaseAmounts(Connect, ID, rate, refRate)
            End If
            If limit > 0 AndAlso Not NoCheckApprox AndAlso CLng(Connect.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDVDVoucher=$p0 AND ABS(ApproxDifference)>$p1", ID, limit)) > 0 Then
                message = Text(Connect, "Err_ApproxDifferenceTooBig")
            End If

            ' Rate differences against the source documents (not the voucher itself).
            Dim diff = "(VDVoucherRow.AmountBase+VDVoucherRow.ApproxDifferenceBase-VDVoucherRow.PAmountBase-ROUND(VDVoucherRow.DocAmount*IFNULL(NULLIF(D.ExchangeRate,0),1),2))"
            Exec(Connect, "UPDATE VDVoucherRow SET " &
                          "RateDiffProfit=(SELECT CASE WHEN VDVoucherRow.IsOutgo=1 THEN MAX(-" & diff & ",0) ELSE MAX(" & diff & ",0) END FROM GDocument D WHERE D.ID=VDVoucherRow.IDSourceDoc), " &
                          "RateDiffLoss=(SELECT CASE WHEN VDVoucherRow.IsOutgo=1 THEN MAX(" & diff & ",0) ELSE MAX(-" & diff & ",0) END FROM GDocument D WHERE D.ID=VDVoucherRow.IDSourceDoc) " &
                          "WHERE IDVDVoucher=$p0 AND IDSourceDoc<>IDVDVoucher AND IDSourceDoc IN (SELECT ID FROM GDocument)", ID)
            Exec(Connect, "UPDATE VDVoucherRow SET RateDiffProfit=ROUND(RateDiffProfit,2), RateDiffLoss=ROUND(RateDiffLoss,2), " &
                          "RateDiffProfitRef=CASE WHEN $p1<>0 THEN ROUND(RateDiffProfit/$p1,2) ELSE 0 END, RateDiffLossRef=CASE WHEN $p1<>0 THEN ROUND(RateDiffLoss/$p1,2) ELSE 0 END WHERE IDVDVoucher=$p0", ID, refRate)

            ' The header.
            If CLng(Connect.Scalar("SELECT COUNT(*) FROM VDVoucherRow WHERE IDVDVoucher=$p0", ID)) > 0 Then
                Exec(Connect, "UPDATE GDocument SET TotalAmount=T.A, TotalAmountBase=T.B, TotalAmountRef=T.R, ApproxDifference=T.AD, ApproxDifferenceBase=T.ADB, ApproxDifferenceRef=T.ADR, IsApproximated=CASE WHEN T.AD<>0 THEN 1 ELSE 0 END, TS=$p1 " &
                              "FROM (SELECT ROUND(SUM(Amount),2) AS A, ROUND(SUM(AmountBase),2) AS B, ROUND(SUM(AmountRef),2) AS R, ROUND(SUM(ApproxDifference),2) AS AD, ROUND(SUM(ApproxDifferenceBase),2) AS ADB, ROUND(SUM(ApproxDifferenceRef),2) AS ADR " &
                              "FROM VDVoucherRow WHERE IDVDVoucher=$p0) T WHERE GDocument.ID=$p0", ID, Now)
            Else
                Exec(Connect, "UPDATE GDocument SET TotalAmountBase=ROUND(IFNULL(TotalAmount,0)*$p1,2), TotalAmountRef=CASE WHEN $p2<>0 THEN ROUND(IFNULL(TotalAmount,0)*$p1/$p2,2) ELSE 0 END, TS=$p3 WHERE ID=$p0", ID, rate, refRate, Now)
            End If
            Dim partners = Connect.Rows("SELECT DISTINCT IFNULL(R.IDGRCompany, D.IDPartner) AS P FROM VDVoucherRow R LEFT JOIN GDocument D ON D.ID=R.IDSourceDoc AND R.IDSourceDoc<>R.IDVDVoucher " &
                                        "WHERE R.IDVDVoucher=$p0 AND IFNULL(R.IDGRCompany, D.IDPartner) IS NOT NULL ORDER BY 1", cols, ID).Select(Function(r) CLng(r(0))).ToList()
            Dim accounts = Connect.Rows("SELECT DISTINCT R.IDBRAccount, A.Code FROM VDVoucherRow R LEFT JOIN BRAccount A ON A.ID=R.IDBRAccount WHERE R.IDVDVoucher=$p0 AND R.IDBRAccount IS NOT NULL ORDER BY 1", cols, ID)
            Dim codes = partners.Select(Function(p) Connect.Scalar("SELECT Code FROM GRCompany WHERE ID=$p0", p)).Where(Function(c) c IsNot Nothing AndAlso Not IsDBNull(c)).Select(Function(c) CStr(c)).ToList()
            Exec(Connect, "UPDATE L_VDVOUCHER SET PartnerIDs=$p1, PartnerCodes=$p4, AccountIDs=$p2, AccountCodes=$p3 WHERE IDREF=$p0", ID,
                 If(partners.Count = 0, CObj(DBNull.Value), String.Join(",", partners)),
                 If(accounts.Count = 0, CObj(DBNull.Value), String.Join(",", accounts.Select(Function(a) CStr(a(0))))),
                 If(accounts.Count = 0, CObj(DBNull.Value), String.Join(",", accounts.Where(Function(a) Not IsDBNull(a(1))).Select(Function(a) CStr(a(1))))),
                 If(codes.Count = 0, CObj(DBNull.Value), String.Join(",", codes)))
            If partners.Count = 1 Then
                Exec(Connect, "UPDATE GDocument SET IDPartner=$p1 WHERE ID=$p0 AND IDPartner IS NULL", ID, partners(0))
                Exec(Connect, "UPDATE L_VDVOUCHER SET PartnerName=IFNULL(NULLIF(PartnerName,''),(SELECT Name FROM GRCompany WHERE ID=$p1)), PartnerAddr=IFNULL(NULLIF(PartnerAddr,''),(SELECT LocationAddr FROM GRCompany WHERE ID=$p1)) WHERE IDREF=$p0", ID, partners(0))
            End If

            ' The source documents' state.
            Dim openOf = "ROUND(IFNULL(GDocument.TotalAmount,0)-(SELECT IFNULL(SUM(X.DocAmount),0) FROM VDVoucherRow X WHERE X.IDSourceDoc=GDocument.ID),2)"
            Dim sources = "GDocument.ID<>$p0 AND GDocument.ID IN (SELECT IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=$p0)"
            Exec(Connect, "UPDATE GDocument SET DocState='F' WHERE " & sources & " AND IFNULL(DocState,'')='' AND " & openOf & "=0", ID)
            Exec(Connect, "UPDATE GDocument SET DocState='' WHERE " & sources & " AND DocState='F' AND " & openOf & "<>0", ID)
            Return message
        End Function

        ''' <summary>The rows' base and reference amounts at the voucher's rates.</summary>
        Private Sub SetBaseAmounts(ByVal Connect As SAFConnect, ByVal ID As Integer, ByVal Rate As Decimal, ByVal RefRate As Decimal)
            Exec(Connect, "UPDATE VDVoucherRow SET AmountBase=ROUND(Amount*$p1,2), PAmountBase=ROUND(PAmount*$p1,2), ApproxDifferenceBase=ROUND(ApproxDifference*$p1,2), " &
                          "AmountRef=CASE WHEN $p2<>0 THEN ROUND(Amount*$p1/$p2,2) ELSE 0 END, PAmountRef=CASE WHEN $p2<>0 THEN ROUND(PAmount*$p1/$p2,2) ELSE 0 END, " &
                          "ApproxDifferenceRef=CASE WHEN $p2<>0 THEN ROUND(ApproxDifference*$p1/$p2,2) ELSE 0 END WHERE IDVDVoucher=$p0", ID, Rate, RefRate)
        End Sub

        ''' <summary>A voucher row with a new ID and no amounts left empty.</summary>
        Private Sub InsertVoucherRow(ByVal Connect As SAFConnect, ByVal Values As Dictionary(Of String, Object))
            Dim row As New Dictionary(Of String, Object)(Values, StringComparer.OrdinalIgnoreCase)
            For Each c In {"PAMOUNT", "APPROXDIFFERENCE", "RATEDIFFPROFIT", "RATEDIFFLOSS", "DOCPENALTY"}
                If Not row.ContainsKey(c) Then row(c) = 0
            Next
            row("ID") = Connect.NewID("VDVoucherRow")
            Insert(Connect, "VDVoucherRow", row)
        End Sub

        ''' <summary>The next document number of that kind and series.</summary>
        Private Function NextDocNo(ByVal Connect As SAFConnect, ByVal DocName As String, ByVal DocSeries As Integer) As Integer
            Return CInt(Connect.Scalar("SELECT IFNULL(MAX(DocNo),0)+1 FROM GDocument WHERE DocName=$p0 AND IFNULL(IDGRDocSeries,0)=$p1", DocName, DocSeries))
        End Function

        ''' <summary>Inserts the values into the table; with OnlyKnown, only those that are its columns.</summary>
        Private Sub Insert(ByVal Connect As SAFConnect, ByVal Table As String, ByVal Values As Dictionary(Of String, Object), Optional ByVal OnlyKnown As Boolean = False)
            Dim have = Connect.TableColumns(Table)
            Dim kv = Values.Where(Function(p) Not OnlyKnown OrElse have.Contains(p.Key, StringComparer.OrdinalIgnoreCase)).ToList()
            Using c = Connect.Command("INSERT INTO " & Table & " (" & String.Join(", ", kv.Select(Function(p) p.Key)) & ") VALUES (" &
                                      String.Join(", ", kv.Select(Function(p, i) "$p" & i)) & ")", kv.Select(Function(p) p.Value).ToArray())
                c.ExecuteNonQuery()
            End Using
        End Sub

        Private Sub Exec(ByVal Connect As SAFConnect, ByVal SQL As String, ByVal ParamArray Values() As Object)
            Using c = Connect.Command(SQL, Values)
                c.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The first row of a select by column name (upper or lower case), or Nothing.</summary>
        Private Function Row(ByVal Connect As SAFConnect, ByVal SQL As String, ByVal ParamArray Values() As Object) As Dictionary(Of String, Object)
            Dim cols As List(Of String) = Nothing
            Dim rows = Connect.Rows(SQL, cols, Values)
            Return If(rows.Count = 0, Nothing, ToRecord(cols, rows(0)))
        End Function

        Private Function ToRecord(ByVal Columns As List(Of String), ByVal Values() As Object) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To Columns.Count - 1
                If Not d.ContainsKey(Columns(i)) Then d(Columns(i)) = Values(i)
            Next
            Return d
        End Function

        ''' <summary>Runs the work in a transaction of its own where none is open; an error rolls it back.</summary>
        Private Sub InTransaction(ByVal Connect As SAFConnect, ByVal Work As Action)
            Dim own = CType(Connect.Parent, SAFServer).TransactionLevel = 0
            If own Then Connect.BeginTrans()
            Try
                Work()
            Catch
                If own Then Connect.Rollback()
                Throw
            End Try
            If own Then Connect.CommitTrans()
        End Sub

        ''' <summary>The value of stored-procedure parameter Index; DBNull where none.</summary>
        Private Function SP(ByVal Params As ISAFParams, ByVal Index As Integer) As Object
            Return If(ParamsValue(Params, "SPParams", CStr(Index), "Value"), DBNull.Value)
        End Function

        Private Sub SetSP(ByVal Params As ISAFParams, ByVal Index As Integer, ByVal Value As Object)
            ParamsValue(Params, "SPParams", CStr(Index), "Value") = Value
        End Sub

        Private Function Num(ByVal Value As Object) As Decimal
            If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) Then Return 0
            Return CDec(Value)
        End Function

        Private Function IDOrNull(ByVal ID As Integer) As Object
            Return If(ID = 0, DBNull.Value, CObj(ID))
        End Function

        Private Function Text(ByVal Connect As SAFConnect, ByVal Key As String) As String
            Return Connect.Parent.Translate(Key)
        End Function

    End Module

End Namespace
