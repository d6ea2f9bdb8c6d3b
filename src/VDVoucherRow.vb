' Wraps a generic engine object (mData) as a COM-visible voucher-row business object that declares
' its own column and link schema and adds rules around saving and deleting. Setting SAFConnect
' must come first: it creates mData from the connection, makes this wrapper its parent and calls
' InitFields, and every other member dereferences mData. Most ISAFObject members forward to mData
' unchanged; IsValid, Field, Update, Delete, Execute and Attributes add their own logic. Update
' and Delete compare or capture IDSourceDoc and ask a GDocument object to run SetStateToEmpty on
' the previously linked source document. OldIDSourceDoc is the state shared between the Field
' setter and Update.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Callers reach the class only through ISAFObject: ClassInterfaceType.None generates no class
''' interface for COM, and every member is a private explicit implementation, so .NET code must also
''' cast to ISAFObject.
''' </summary>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ProgId("VDVoucherRow_NET.VDVoucherRow")> _
Public Class VDVoucherRow
    Implements ISAFObject

    ''' <summary>
    ''' Holds the connection given through the SAFConnect setter; its Parent supplies Translate,
    ''' InitObject, NewObject and newISAFParams, and it runs the raw SQL in Delete.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Holds the inner engine object that stores records, fields and navigation state; it stays
    ''' Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; no other member reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last validation message, returned by Attributes(SAF_oatValidErrorDescription);
    ''' IsValid writes it only on failure and never clears it, so after a passing check it still
    ''' holds the previous message.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs the row's own amount rule first and the engine's validation second; the second runs
    ''' only when the first passes.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            With mData
                ' All seven amounts must be zero to fail; because And does not short-circuit,
                ' every field is read and converted with CDec on each call. Example: Amount 0,
                ' AmountBase 0, DocPenalty 12.50 and the rest 0 passes this check and goes on to
                ' mData.IsValid.
                If CDec(.Field("Amount")) = 0 And CDec(.Field("AmountBase")) = 0 And _
                CDec(.Field("PAmount")) = 0 And CDec(.Field("RateDiffProfit")) = 0 And _
                CDec(.Field("RateDiffLoss")) = 0 And CDec(.Field("ApproxDifference")) = 0 And CDec(.Field("DocPenalty")) = 0 Then
                    ' The message is the translated error key followed by the translated names of
                    ' five of the checked fields in parentheses, separated by commas.
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_AOrQValueNeeded") & " (" & mSAFConnect.Parent.Translate("PAmount") & ", " & mSAFConnect.Parent.Translate("RateDiffProfit") & ", " & mSAFConnect.Parent.Translate("RateDiffLoss") & ", " & mSAFConnect.Parent.Translate("ApproxDifference") & ", " & mSAFConnect.Parent.Translate("DocPenalty") & ")"
                    ' Returning here skips mData.IsValid, so the engine's own validation never
                    ' runs while all amounts are zero.
                    Return False
                End If
            End With
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                ' The engine's message is copied because the Attributes getter answers
                ' SAF_oatValidErrorDescription from mErrorDescription and never forwards that
                ' index to mData.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_oatValidErrorDescription)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData; writes are routed by the kind of value and by whether the field
    ''' name contains a dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also true for String, so strings are excluded here and go through the
            ' scalar path below with numbers and dates; only real object values are assigned to
            ' mData.Field by reference.
            If (IsReference(Value)) And (Not TypeOf Value Is String) Then
                If IsReference(Value) Then
                    mData.Field(pIndex) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            Else
                ' A dotted name is split at its first dot only, and the binary compare makes the
                ' dot search independent of Option Compare Text. Example: "SourceDoc.DocState" has
                ' its dot at position 10, so Field("SourceDoc") is fetched and "DocState" is set
                ' on that linked object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The sub-property attribute is turned on in mData before the linked object is
                    ' read, and this method never turns it off again.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAF_oatSubProperty, True)
                    Dim vPos As Integer
                    vPos = InStr(pIndex, ".")
                    Dim vSubObject As ISAFObject
                    vSubObject = mData.Field(Left(pIndex, vPos - 1))
                    ' The value is written on the linked object, not on this row; mData receives
                    ' no field assignment on this path.
                    vSubObject.Field(Mid(pIndex, vPos + 1)) = Value
                Else
                    ' Under Option Compare Text this name test ignores case, so "IDSOURCEDOC"
                    ' matches too. The stored value is captured only when OldIDSourceDoc is
                    ' already nonzero, which happens after an Update found an existing source
                    ' document; on a fresh object it is 0 and nothing is captured.
                    If pIndex = "IDSourceDoc" And OldIDSourceDoc <> 0 Then
                        OldIDSourceDoc = mData.Field(pIndex)
                    End If
                    ' Plain values are written with let semantics.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Saves the row: it reads the source document ID stored in the database, rounds Amount, saves
    ''' through mData, and if the saved IDSourceDoc differs from the stored one it resets the state
    ''' of the previously linked document.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim vRec As ISAFObject
        Dim vParams As ISAFParams
        Dim vDoc As ISAFObject
        ' The stored IDSourceDoc is read from the table by ID before saving, because once
        ' mData.Update succeeds the table holds the new value. The ID is converted with CInt and
        ' concatenated into the SQL text.
        vRec = mSAFConnect.Parent.InitObject("SELECT IDSourceDoc FROM VDVoucherRow WHERE ID=" & CInt(mData.Field("ID")))
        ' When no row with this ID is found, for example for a record not yet saved,
        ' OldIDSourceDoc becomes 0.
        If Not vRec.EOF Then
            OldIDSourceDoc = vRec.Field("IDSourceDoc")
        Else
            OldIDSourceDoc = 0
        End If
        vRec = Nothing
        ' this is done due to engine impossibility to round value in its multi-platform code
        mData.Field("Amount") = SAFServFunctions.Round(mData.Field("Amount"), 2)
        ' The engine's save result is the return value; when it is False the document reset below
        ' is skipped.
        ISAFObject_Update = mData.Update
        ' Example: the row was stored with IDSourceDoc 40 and is saved with 55, so a GDocument
        ' object is asked to run SetStateToEmpty with ID 40; if both are 40 nothing further
        ' happens.
        If ISAFObject_Update AndAlso CInt(mData.Field("IDSourceDoc")) <> OldIDSourceDoc Then
            vDoc = mSAFConnect.Parent.NewObject("GDocument")
            vParams = mSAFConnect.Parent.newISAFParams
            ' The previous source document ID goes into the params under the ID entry, which is
            ' how SetStateToEmpty is told which document to reset.
            SAFServFunctions.ParamsValue(vParams, "ID", "1") = OldIDSourceDoc
            ' The empty third argument leaves pID at its default, so the ID reaches the action
            ' only through the params.
            vDoc.Execute("SetStateToEmpty", vParams, )
            vDoc = Nothing
        End If
        ' vParams may never have been assigned on this path; setting it to Nothing is harmless
        ' either way.
        vParams = Nothing
    End Function

    ''' <summary>
    ''' Deletes the row in a fixed order: it detaches document rows that point at it, adjusts the
    ''' voucher document's state, captures the source document ID, deletes through mData, and
    ''' finally resets the source document's state.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Dim vParams As ISAFParams = Nothing
        ' Runs before the engine delete, so no WDocumentRow keeps pointing at this row's ID once
        ' the row is gone. Neither SQL statement here is reverted by this method if .Delete later
        ' returns False.
        mSAFConnect.ExecuteSQL("UPDATE WDocumentRow SET IDVDVoucherRow=NULL WHERE IDVDVoucherRow=" & CInt(mData.Field("ID")))
        ' Only the GDocument row whose ID equals IDVDVoucher is changed, and only while its
        ' DocState is currently one of the two values in the WHERE clause; the call passes
        ' SAF_sqeNoCheck, unlike the statement above.
        mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState=N'' WHERE ID=" & CInt(mData.Field("IDVDVoucher")) & " AND (DocState=N'' OR DocState=N'F')", SQLExecuteEnum.SAF_sqeNoCheck)
        With mData
            ' Params are built only when the source document is a different document from the
            ' voucher itself. Example: IDSourceDoc 71 with IDVDVoucher 70 builds params with ID
            ' 71; 70 and 70 builds none, since the SQL above already handled that document.
            If CInt(.Field("IDSourceDoc")) <> CInt(.Field("IDVDVoucher")) Then
                vParams = mSAFConnect.Parent.newISAFParams
                ' The ID is read before .Delete runs, while the row's fields are still loaded.
                SAFServFunctions.ParamsValue(vParams, "ID", "1") = .Field("IDSourceDoc")
            End If
            ' The engine delete result is the return value and gates the document reset below.
            ISAFObject_Delete = .Delete
        End With
        If Not vParams Is Nothing Then
            ' The reset is only sent when the row was deleted and the params carry an ID entry.
            If ISAFObject_Delete AndAlso SAFServFunctions.ParamsCount(vParams, "ID") > 0 Then
                Dim vDoc As ISAFObject
                ' A new GDocument object is created for this one call and released right after.
                vDoc = mSAFConnect.Parent.NewObject("GDocument")
                vDoc.Execute("SetStateToEmpty", vParams, )
                vDoc = Nothing
                vParams = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Forwards a named action to mData. A params object is created only when the caller passes
    ''' none, and because params is ByRef the caller's variable then receives it.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' An integer used as a condition is true for any nonzero value, so pID 0 adds no ID
            ' entry. Example: Execute("X", Nothing, 5) sends new params holding ID 5; when the
            ' caller passes its own params, pID is ignored.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The third argument is left empty, so pID reaches the engine only through the params
        ' built above.
        ISAFObject_Execute = mData.Execute(name, params, )
    End Function

#Region "Init Fields"
    ''' <summary>
    ''' Rebuilds the whole field schema of mData and sets its base query; the SAFConnect setter
    ''' calls it once, right after mData is created. Scalar columns come first, then link fields
    ''' that resolve related objects through those columns.
    ''' </summary>
    Private Sub InitFields()
        Dim mFieldsTmp As ISAFFields
        Dim vField As ISAFField
        mFieldsTmp = mData.Fields
        ' Clearing first means the list below is the complete schema, with nothing inherited from
        ' the engine object.
        mFieldsTmp.Clear()
        vField = mFieldsTmp.newField
        With vField
            ' ID is the key with a primary external index and is excluded from inserts; Update and
            ' Delete both read it to build SQL.
            .Name = "ID" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .IndexType = IndexTypeEnum.SAF_itPrimaryExternal
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' SYS_FLAGS is a byte column that is excluded from inserts.
            .Name = "SYS_FLAGS" : .FType = SAFDataType.SAF_dtByte
            .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' This and the following money columns are all marked SAF_fatIsNull; IsValid reads
            ' several of them through CDec.
            .Name = "RATEDIFFPROFITREF" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "RATEDIFFPROFIT" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "RATEDIFFLOSSREF" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "RATEDIFFLOSS" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "PAMOUNT" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "PAMOUNTBASE" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "PAMOUNTREF" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' ISOUTGO is the only boolean column and is also marked SAF_fatIsNull.
            .Name = "ISOUTGO" : .FType = SAFDataType.SAF_dtBool : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' FILESOURCE is a 127-character string carrying both SAF_fatSpaceForNull and
            ' SAF_fatIsNull.
            .Name = "FILESOURCE" : .FType = SAFDataType.SAF_dtString : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.SAF_fatSpaceForNull) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "EXPLANATION" : .FType = SAFDataType.SAF_dtMemo : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' DOCPENALTY is one of the seven amounts IsValid requires not all to be zero.
            .Name = "DOCPENALTY" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "DOCAMOUNT" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "APPROXDIFFERENCE" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "APPROXDIFFERENCEBASE" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "APPROXDIFFERENCEREF" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' AMOUNT is rounded to two decimals in Update and is part of the IsValid zero check.
            .Name = "AMOUNT" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "AMOUNTBASE" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "AMOUNTREF" : .FType = SAFDataType.SAF_dtMoney : .Attributes(ISAFFieldAttributeEnum.SAF_fatIsNull) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' This and the following ID columns all carry SAF_fatNoInsert and SAF_fatNoUpdate. The
            ' ones given SAF_itSecondary (IDSOURCEDOC, IDFACTINVOICE, IDSDINVOICEROW,
            ' IDPDINVOICEROW, IDGRCOMPANY, IDBRACCOUNT) are exactly the six indexes listed under
            ' SAF_oatClusterInfo, so the two lists must change together.
            .Name = "IDSOURCEDOC" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True : .IndexType = IndexTypeEnum.SAF_itSecondary
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' IDVDVOUCHER is the column named as Clustered in SAF_oatClusterInfo, and Delete reads
            ' it to find the voucher document.
            .Name = "IDVDVOUCHER" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGAREGISTER1" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGAREGISTER2" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGAREGISTER3" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGAREGISTER4" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGAREGISTER5" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGBREGISTER1" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGBREGISTER2" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGBREGISTER3" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGBREGISTER4" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGBREGISTER5" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDFACTINVOICE" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True : .IndexType = IndexTypeEnum.SAF_itSecondary
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDSDINVOICEROW" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True : .IndexType = IndexTypeEnum.SAF_itSecondary
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDPDINVOICEROW" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True : .IndexType = IndexTypeEnum.SAF_itSecondary
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGRCURRENCY" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDPCURRENCY" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDWORKER" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGRCOMPANY" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True : .IndexType = IndexTypeEnum.SAF_itSecondary
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGRDEPARTMENT" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGRPROJECT" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDDRSTORE" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDGRARTICLE" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDRATEDIFFARTICLE" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDAPPROXDIFFARTICLE" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDBRACCOUNT" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True : .IndexType = IndexTypeEnum.SAF_itSecondary
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDRATEDIFFACCOUNT" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "IDAPPROXDIFFACCOUNT" : .FType = SAFDataType.SAF_dtInt : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoInsert) = True : .Attributes(ISAFFieldAttributeEnum.SAF_fatNoUpdate) = True
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' Each link field names a target object type and a query whose <?> is filled from this
            ' row's column given in LinkProperty.Value, matched against the target column in
            ' LinkProperty.Name. Here ID of GDOCUMENT equals IDSOURCEDOC, and a dotted Field name
            ' such as "SourceDoc.X" resolves through this link.
            .Name = "SOURCEDOC" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GDOCUMENT" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDSOURCEDOC"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' The voucher link matches on the target's IDREF column, not on ID.
            .Name = "VDVOUCHER" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "VDVOUCHER" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "IDREF=<?>" : .LinkProperty.Name = "IDREF" : .LinkProperty.Value = "IDVDVOUCHER"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' VDVOUCHERADDENTRY is the one container link: the direction is reversed, with the
            ' target's IDVDVOUCHERROW matched to this row's ID. VDVoucherAddEntry is also listed
            ' in the cascade-delete table.
            .Name = "VDVOUCHERADDENTRY" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "VDVOUCHERADDENTRY" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsContainer
            .LinkQuery = "IDVDVOUCHERROW=<?>" : .LinkProperty.Name = "IDVDVOUCHERROW" : .LinkProperty.Value = "ID"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GAREGISTER1" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GAREGISTER1" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGAREGISTER1"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GAREGISTER2" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GAREGISTER2" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGAREGISTER2"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GAREGISTER3" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GAREGISTER3" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGAREGISTER3"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GAREGISTER4" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GAREGISTER4" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGAREGISTER4"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GAREGISTER5" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GAREGISTER5" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGAREGISTER5"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GBREGISTER1" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GBREGISTER1" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGBREGISTER1"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GBREGISTER2" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GBREGISTER2" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGBREGISTER2"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GBREGISTER3" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GBREGISTER3" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGBREGISTER3"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GBREGISTER4" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GBREGISTER4" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGBREGISTER4"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GBREGISTER5" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GBREGISTER5" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGBREGISTER5"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' The field is named FACTINVOICE but targets SDINVOICE, matched on IDREF from
            ' IDFACTINVOICE.
            .Name = "FACTINVOICE" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "SDINVOICE" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "IDREF=<?>" : .LinkProperty.Name = "IDREF" : .LinkProperty.Value = "IDFACTINVOICE"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "SDINVOICEROW" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "SDINVOICEROW" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDSDINVOICEROW"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "PDINVOICEROW" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "PDINVOICEROW" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDPDINVOICEROW"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GRCURRENCY" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRCURRENCY" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGRCURRENCY"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' PCURRENCY targets the same GRCURRENCY type as GRCURRENCY but is driven by
            ' IDPCURRENCY; the article and account links below repeat this pattern.
            .Name = "PCURRENCY" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRCURRENCY" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDPCURRENCY"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' WORKER targets the EREMPLOYEE object type.
            .Name = "WORKER" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "EREMPLOYEE" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDWORKER"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GRCOMPANY" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRCOMPANY" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGRCOMPANY"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GRDEPARTMENT" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRDEPARTMENT" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGRDEPARTMENT"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GRPROJECT" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRPROJECT" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGRPROJECT"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "DRSTORE" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "DRSTORE" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDDRSTORE"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "GRARTICLE" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRARTICLE" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDGRARTICLE"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' RATEDIFFARTICLE and APPROXDIFFARTICLE both resolve to GRARTICLE, each from its own
            ' ID column.
            .Name = "RATEDIFFARTICLE" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRARTICLE" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDRATEDIFFARTICLE"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "APPROXDIFFARTICLE" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "GRARTICLE" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDAPPROXDIFFARTICLE"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "BRACCOUNT" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "BRACCOUNT" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDBRACCOUNT"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            ' RATEDIFFACCOUNT and APPROXDIFFACCOUNT both resolve to BRACCOUNT, each from its own
            ' ID column.
            .Name = "RATEDIFFACCOUNT" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "BRACCOUNT" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDRATEDIFFACCOUNT"
        End With
        mFieldsTmp.Add(vField)
        vField = mFieldsTmp.newField
        With vField
            .Name = "APPROXDIFFACCOUNT" : .FType = SAFDataType.SAF_dtLink : .LinkObject = "BRACCOUNT" : .LinkAttributes = LinkAttributeEnum.SAF_lnaIsMember
            .LinkQuery = "ID=<?>" : .LinkProperty.Name = "ID" : .LinkProperty.Value = "IDAPPROXDIFFACCOUNT"
        End With
        mFieldsTmp.Add(vField)
        ' The base query selects every column of the table; Order and Filter set later are stored
        ' on mData alongside it.
        mData.Query = "SELECT * FROM VDVOUCHERROW"
    End Sub

#End Region


    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The type name is a fixed literal rather than taken from mData.
            Return "VDVoucherRow"
        End Get
    End Property

    ''' <summary>
    ''' This and the plain members that follow forward to mData with their arguments unchanged, so
    ''' each one needs SAFConnect to have been set first.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    ''' <summary>
    ''' The optional start bookmark is passed through as Nothing when omitted.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAF_fdrNone) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults (-1 rows, no start, no field list, bookmarks included) are passed to mData as
    ''' they are.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property


    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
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
    ''' Six attribute indexes are answered by this wrapper and every other index is forwarded to
    ''' mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds fresh params on each read: the clustered column IDVDVoucher, the primary
                ' column ID, and six secondary indexes named I_VDVoucherRow_<column>, each with a
                ' single Field_1 entry.
                Case ISAFObjectAttributeEnum.SAF_oatClusterInfo
                    Dim vParams As ISAFParams
                    vParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(vParams, "Clustered") = "IDVDVoucher"
                    SAFServFunctions.ParamsValue(vParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(vParams, "I_VDVoucherRow_IDSOURCEDOC", "Field_1") = "IDSOURCEDOC"
                    SAFServFunctions.ParamsValue(vParams, "I_VDVoucherRow_IDFACTINVOICE", "Field_1") = "IDFACTINVOICE"
                    SAFServFunctions.ParamsValue(vParams, "I_VDVoucherRow_IDSDINVOICEROW", "Field_1") = "IDSDINVOICEROW"
                    SAFServFunctions.ParamsValue(vParams, "I_VDVoucherRow_IDPDINVOICEROW", "Field_1") = "IDPDINVOICEROW"
                    SAFServFunctions.ParamsValue(vParams, "I_VDVoucherRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(vParams, "I_VDVoucherRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    Return vParams
                Case ISAFObjectAttributeEnum.SAF_oatCascadeDelete
                    ' Returns a five-by-three array in which each row holds an object or table
                    ' name, its column that refers to this row, and a flag; WDocumentRow is the
                    ' only entry with True, and Delete also clears WDocumentRow.IDVDVoucherRow
                    ' itself before deleting.
                    Return New Object(,) _
                        {{"VDVoucherAddEntry", "IDVDVOUCHERROW", False}, _
                         {"VPBalanceVoucher", "IDVDVOUCHERROW", False}, _
                         {"VPIMadeOutVoucher", "IDVDVOUCHERROW", False}, _
                         {"VPSettlVoucher", "IDVDVOUCHERROW", False}, _
                         {"WDocumentRow", "IDVDVOUCHERROW", True}}
                Case ISAFObjectAttributeEnum.SAF_oatValidErrorDescription
                    ' Returns the wrapper's own message set by IsValid, not the engine's
                    ' attribute.
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAF_oatWorkWithObject
                    Return False
                Case ISAFObjectAttributeEnum.SAF_oatIsMergeObject
                    Return False
                Case ISAFObjectAttributeEnum.SAF_oatLockLevel
                    ' The lock level is a fixed constant and ignores any value set on mData.
                    Return 8
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Writes use the same object-versus-value split as the Field setter. Every write goes
            ' to mData, but reads of the six indexes handled above never consult mData, so a value
            ' set for them is not returned here.
            If (IsReference(Value)) AndAlso (Not TypeOf Value Is String) Then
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
    ''' Sets the connection; mData is created only on the first assignment.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' On later assignments only mSAFConnect changes, and mData keeps the connection it was
            ' given when it was created.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData gets this wrapper as its parent before its connection and before
                ' InitFields adds the schema.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds the parent object in mParent without passing it to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the source document ID that Update compares against after saving, where 0 means none
    ''' was found. Update always overwrites it from the database, and the Field setter can overwrite
    ''' it when IDSourceDoc is assigned.
    ''' </summary>
    Private OldIDSourceDoc As Integer
End Class
