' Part of the server stand-in: the commands of the common document header GDocument that the
' plug-ins call (DocUpdate, SetStateToEmpty, GetExplanation, WriteSourceDocNo,
' WriteStateReferenceNo, EnterDocuments), written from their callers in src/. Posting to the
' ledger gets a plain stand-in: no accounting.
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace Mellaria.SAF.DataManagement

    Friend Module GDocumentCommands

        ''' <summary>BookState of a document that EnterDocuments has entered (new documents have "N").</summary>
        Friend Const EnteredBookState As String = "E"

        ''' <summary>Runs a GDocument command; False where GDocument has no such command.</summary>
        Friend Function TryExecute(ByVal Obj As SAFDataObject, ByVal Command As String, ByRef Params As ISAFParams, ByRef Result As Object) As Boolean
            Dim conn = CType(Obj.SAFConnect, SAFConnect)
            Select Case Command.ToUpperInvariant()
                Case "DOCUPDATE" : Result = DocUpdate(conn, Params)
                Case "SETSTATETOEMPTY" : Result = SetStateToEmpty(conn, Params)
                Case "GETEXPLANATION" : Result = GetExplanation(conn, Params)
                Case "WRITESOURCEDOCNO" : Result = WriteSourceDocNo(conn, Params)
                Case "WRITESTATEREFERENCENO" : Result = WriteStateReferenceNo(conn, Params)
                Case "ENTERDOCUMENTS" : Result = EnterDocuments(conn, Params)
                Case Else : Return False
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Checks and prepares the header of DocObj (a document's data object, in edit) before its
        ''' owner saves it. Refuses (False, error text on DocObj) a document without a date and a
        ''' change to a document stored as certified. Then fills DocName (the object's
        ''' type) when empty, DocNo (next number of its series) when empty or when the series
        ''' changed, and TS.
        ''' </summary>
        Friend Function DocUpdate(ByVal Conn As SAFConnect, ByVal Params As ISAFParams) As Boolean
            Dim doc = TryCast(ParamsValue(Params, "DocObj"), ISAFObject)
            If doc Is Nothing Then Return False
            Dim isNew = CBool(If(doc.Attributes(ISAFObjectAttributeEnum.IsNewRecord), False))
            Dim stored As Dictionary(Of String, Object) = Nothing
            If Not isNew Then stored = Row(Conn, "SELECT IsCertified, DocDate, DocNo, IDGRDocSeries FROM GDocument WHERE ID=$p0", ToLong(FieldOf(doc, "ID")))

            Dim docDate = ToDate(FieldOf(doc, "DocDate"))
            If docDate < #1/1/1900# Then Return Refuse(Conn, doc, "Err_DocDateMissing")
            If stored IsNot Nothing AndAlso ToLong(stored("IsCertified")) <> 0 AndAlso ToBool(FieldOf(doc, "IsCertified")) Then Return Refuse(Conn, doc, "Err_ChangeCertifiedDoc")

            Dim docName = ToText(FieldOf(doc, "DocName"))
            If docName = "" Then
                docName = doc.SAFType
                doc.Field("DocName") = docName
            End If
            Dim series = ToLong(FieldOf(doc, "IDGRDocSeries"))
            Dim docNo = ToLong(FieldOf(doc, "DocNo"))
            Dim seriesChanged = stored IsNot Nothing AndAlso series <> ToLong(stored("IDGRDocSeries")) AndAlso docNo = ToLong(stored("DocNo"))
            If docNo = 0 OrElse seriesChanged Then
                Dim last = If(series <> 0,
                    Conn.Scalar("SELECT MAX(DocNo) FROM GDocument WHERE IDGRDocSeries=$p0 AND ID<>$p1", series, ToLong(FieldOf(doc, "ID"))),
                    Conn.Scalar("SELECT MAX(DocNo) FROM GDocument WHERE IFNULL(IDGRDocSeries, 0)=0 AND DocName=$p0 AND ID<>$p1", docName, ToLong(FieldOf(doc, "ID"))))
                doc.Field("DocNo") = CInt(ToLong(last) + 1)
            End If
            If doc.Fields("TS") IsNot Nothing Then doc.Field("TS") = Now
            Return True
        End Function

        ''' <summary>The refusal of DocUpdate: the translated text as DocObj's error description, False.</summary>
        Private Function Refuse(ByVal Conn As SAFConnect, ByVal Doc As ISAFObject, ByVal Key As String) As Boolean
            Doc.Attributes(ISAFObjectAttributeEnum.SAF_OA_ERRORDESCRIPTION) = Conn.Parent.Translate(Key)
            Return False
        End Function

        ''' <summary>
        ''' Sets the documents ID(i) back to the empty state: a document settled by its payments
        ''' (DocState 'F') gets DocState ''; other states ('H', 'P', ...) stay, as the voucher row
        ''' keeps them for its own voucher.
        ''' </summary>
        Friend Function SetStateToEmpty(ByVal Conn As SAFConnect, ByVal Params As ISAFParams) As Boolean
            For Each id In IDList(Params)
                Using c = Conn.Command("UPDATE GDocument SET DocState='' WHERE ID=$p0 AND (DocState='F' OR DocState IS NULL)", id)
                    c.ExecuteNonQuery()
                End Using
            Next
            Return True
        End Function

        ''' <summary>
        ''' The explanation made from the documents whose IDs the rows of DocObj (a record set with
        ''' an ID column) name, in row order: user option OptionName/ExplanationBegin, then one entry
        ''' per document from the pattern OptionName/Explanation (fields in brackets, see
        ''' FillPattern; without one the document's SourceDocNo, else DocNo), joined with ", ". An ID
        ''' of an invoice row stands for its source document (SourceIDFirst). "" when none is found.
        ''' </summary>
        Friend Function GetExplanation(ByVal Conn As SAFConnect, ByVal Params As ISAFParams) As String
            Dim list = TryCast(ParamsValue(Params, "DocObj"), ISAFObject)
            If list Is Nothing Then Return ""
            Dim optionName = ToText(ParamsValue(Params, "OptionName"))
            Dim pattern = Trim(ToText(Conn.GetUserOption(Conn.UserID, optionName, "Explanation", "")))
            Dim begin = Trim(ToText(Conn.GetUserOption(Conn.UserID, optionName, "ExplanationBegin", "")))
            Dim entries As New List(Of String)
            If list.FirstRec() Then
                Do
                    Dim id = ToLong(FieldOf(list, "ID"))
                    Dim header = Row(Conn, "SELECT * FROM GDocument WHERE ID=$p0", id)
                    If header Is Nothing Then header = Row(Conn, "SELECT D.* FROM SDInvoiceRow R INNER JOIN GDocument D ON D.ID=R.SourceIDFirst WHERE R.ID=$p0", id)
                    If header IsNot Nothing Then
                        Dim entry = If(pattern <> "", FillPattern(pattern, header), ToText(header("SourceDocNo")))
                        If entry = "" AndAlso pattern = "" Then entry = ToText(header("DocNo"))
                        entry = entry.Trim()
                        If entry <> "" AndAlso Not entries.Contains(entry) Then entries.Add(entry)
                    End If
                Loop While list.NextRec()
            End If
            If entries.Count = 0 Then Return ""
            Return Trim(begin & " " & String.Join(", ", entries))
        End Function

        ''' <summary>
        ''' The document number of DocObj (or ID(1)) from the formula of its series (GRDocSeries):
        ''' fields of its header in brackets (see FillPattern); a formula without brackets is a
        ''' prefix of DocNo. Given back as SourceDocNo; written to GDocument unless NoWrite is set.
        ''' </summary>
        Friend Function WriteSourceDocNo(ByVal Conn As SAFConnect, ByVal Params As ISAFParams) As Boolean
            Dim header = Row(Conn, "SELECT * FROM GDocument WHERE ID=$p0", DocumentID(Params))
            If header Is Nothing Then Return False
            Dim formula = ToText(Conn.Scalar("SELECT Formula FROM GRDocSeries WHERE ID=$p0", ToLong(header("IDGRDocSeries")))).Trim()
            Dim number = ""
            If formula <> "" Then number = If(formula.Contains("["), FillPattern(formula, header), formula & ToText(header("DocNo"))).Trim()
            ParamsValue(Params, "SourceDocNo") = number
            If number <> "" AndAlso Not ToBool(ParamsValue(Params, "NoWrite")) Then
                Using c = Conn.Command("UPDATE GDocument SET SourceDocNo=$p0 WHERE ID=$p1", number, header("ID"))
                    c.ExecuteNonQuery()
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' The state reference number of DocObj (or ID(1)): the ReferenceNo that its source
        ''' documents (VDVoucherRow.IDSourceDoc) have, when they have exactly one; else "". Given
        ''' back as StateReferenceNo; written to the voucher (L_VDVoucher) unless NoWrite is set.
        ''' </summary>
        Friend Function WriteStateReferenceNo(ByVal Conn As SAFConnect, ByVal Params As ISAFParams) As Boolean
            Dim id = DocumentID(Params)
            Dim cols As List(Of String) = Nothing
            Dim refs = Conn.Rows("SELECT DISTINCT TRIM(D.ReferenceNo) FROM VDVoucherRow R INNER JOIN GDocument D ON D.ID=R.IDSourceDoc " &
                                 "WHERE R.IDVDVoucher=$p0 AND R.IDSourceDoc<>R.IDVDVoucher AND TRIM(IFNULL(D.ReferenceNo, ''))<>''", cols, id)
            Dim number = If(refs.Count = 1, CStr(refs(0)(0)), "")
            ParamsValue(Params, "StateReferenceNo") = number
            If number <> "" AndAlso Not ToBool(ParamsValue(Params, "NoWrite")) AndAlso Conn.TableColumns("L_VDVoucher").Contains("StateReferenceNo", StringComparer.OrdinalIgnoreCase) Then
                Using c = Conn.Command("UPDATE L_VDVoucher SET StateReferenceNo=$p0 WHERE IDRef=$p1", number, id)
                    c.ExecuteNonQuery()
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' The plain stand-in for posting the documents ID(i): each one stored gets BookState "E"
        ''' and one booking (BBooking, no lines) in place of its earlier ones, so that a later
        ''' ReEnterDocument finds it entered. True when every document was found.
        ''' </summary>
        Friend Function EnterDocuments(ByVal Conn As SAFConnect, ByVal Params As ISAFParams) As Boolean
            Dim all = True
            For Each id In IDList(Params)
                If Conn.Scalar("SELECT ID FROM GDocument WHERE ID=$p0", id) Is Nothing Then all = False : Continue For
                Using c = Conn.Command("UPDATE GDocument SET BookState=$p0 WHERE ID=$p1", EnteredBookState, id)
                    c.ExecuteNonQuery()
                End Using
                Using c = Conn.Command("DELETE FROM BBooking WHERE IDDoc=$p0", id)
                    c.ExecuteNonQuery()
                End Using
                Using c = Conn.Command("INSERT INTO BBooking (ID, IDDoc) VALUES ($p0, $p1)", Conn.NewID("BBooking"), id)
                    c.ExecuteNonQuery()
                End Using
            Next
            Return all
        End Function

        ' ---------------------------------------------------------------- helpers

        ''' <summary>The distinct IDs (not 0) that Params lists under ID(i), in their order.</summary>
        Friend Function IDList(ByVal Params As ISAFParams) As List(Of Long)
            Dim ids As New List(Of Long)
            For Each item As ISAFParams In ParamsObject(Params, "ID")
                Dim id = ToLong(item.Value)
                If id <> 0 AndAlso Not ids.Contains(id) Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>The ID of the document that Params names: DocObj's, else ID(1).</summary>
        Friend Function DocumentID(ByVal Params As ISAFParams) As Long
            Dim doc = TryCast(ParamsValue(Params, "DocObj"), ISAFObject)
            If doc IsNot Nothing Then Return ToLong(FieldOf(doc, "ID"))
            Dim ids = IDList(Params)
            Return If(ids.Count > 0, ids(0), 0)
        End Function

        ''' <summary>A field of an object, Nothing where it has no such field or no value.</summary>
        Friend Function FieldOf(ByVal Obj As ISAFObject, ByVal Name As String) As Object
            Try
                Dim v = Obj.Field(Name)
                Return If(IsDBNull(v), Nothing, v)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The first row of a select as names and values (Nothing for NULL), or Nothing.</summary>
        Friend Function Row(ByVal Conn As SAFConnect, ByVal SQL As String, ByVal ParamArray Values() As Object) As Dictionary(Of String, Object)
            Dim cols As List(Of String) = Nothing
            Dim rows = Conn.Rows(SQL, cols, Values)
            If rows.Count = 0 Then Return Nothing
            Dim r As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To cols.Count - 1
                r(cols(i)) = If(IsDBNull(rows(0)(i)), Nothing, rows(0)(i))
            Next
            Return r
        End Function

        ''' <summary>
        ''' A pattern with fields in brackets filled from the row: "[DocNo]", "[SourceDocNo]",
        ''' "[DocDate]" (dd.MM.yyyy), with a .NET format after a colon ("[DocNo:0000]",
        ''' "[DocDate:yy]"); a field the row lacks gives "".
        ''' </summary>
        Friend Function FillPattern(ByVal Pattern As String, ByVal Values As Dictionary(Of String, Object)) As String
            Return Regex.Replace(Pattern, "\[(\w+)(?::([^\]]*))?\]", Function(m)
                                                                       Dim v As Object = Nothing
                                                                       If Not Values.TryGetValue(m.Groups(1).Value, v) OrElse v Is Nothing Then Return ""
                                                                       Dim fmt = m.Groups(2).Value
                                                                       Dim inv = Globalization.CultureInfo.InvariantCulture
                                                                       If TypeOf v Is String AndAlso SQLAdapter.LooksLikeDate(CStr(v)) Then v = ToDate(v)
                                                                       If TypeOf v Is Date Then Return CDate(v).ToString(If(fmt = "", "dd.MM.yyyy", fmt), inv)
                                                                       If fmt <> "" AndAlso TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(fmt, inv)
                                                                       Return Convert.ToString(v, inv)
                                                                   End Function)
        End Function

        ''' <summary>A value as text, "" for none.</summary>
        Friend Function ToText(ByVal Value As Object) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Function ToLong(ByVal Value As Object) As Long
            If Value Is Nothing OrElse IsDBNull(Value) Then Return 0
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
            Dim d As Double
            If Double.TryParse(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return CLng(d)
            Return 0
        End Function

        Friend Function ToBool(ByVal Value As Object) As Boolean
            If Value Is Nothing OrElse IsDBNull(Value) Then Return False
            If TypeOf Value Is Boolean Then Return CBool(Value)
            If TypeOf Value Is String AndAlso Boolean.TryParse(CStr(Value), Nothing) Then Return Boolean.Parse(CStr(Value))
            Return ToLong(Value) <> 0
        End Function

        ''' <summary>A date from a Date, ISO text or an OLE date number; Date.MinValue for none.</summary>
        Friend Function ToDate(ByVal Value As Object) As Date
            If Value Is Nothing OrElse IsDBNull(Value) Then Return Date.MinValue
            If TypeOf Value Is Date Then Return CDate(Value)
            If TypeOf Value Is String Then
                Dim d As Date
                If Date.TryParse(CStr(Value), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            End If
            Dim n As Double
            If Double.TryParse(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n) AndAlso n > 0 Then Return Date.FromOADate(n)
            Return Date.MinValue
        End Function

    End Module

End Namespace
