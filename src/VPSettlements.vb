' Presents one settlement record set to COM clients by wrapping an inner generic data object and
' forwarding almost every recordset call to it, while adding its own field schema, named commands
' and locally answered attributes. Assigning SAFConnect first creates the inner object from the
' connection, points it back at this wrapper and builds the field list, so that assignment must
' come before any other member is used, since most of them dereference mData or mSAFConnect.
' Execute sends three command names to local methods and passes every other name on to the inner
' object. MakeReport reloads this type by ID and hands the record to a voucher object that builds
' the report. SwitchBaseRefFields acts on the two child tables linked to a settlement through its
' ID.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients reach this class
''' only through ISAFObject, which is why every interface member below can be Private.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("VPSettlements_NET.VPSettlements")> _
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class VPSettlements
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property; MakeReport, Execute and Attributes use its
    ''' Parent to load objects, create objects and build parameter sets.
    ''' </summary>
    Dim mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner data object that does the real recordset work; it is created once, on the first
    ''' SAFConnect assignment, and receives nearly every forwarded call.
    ''' </summary>
    Dim mData As SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Owner supplied through the Parent property; it is stored and returned but not used anywhere
    ''' else in this class.
    ''' </summary>
    Dim mParent As SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Text returned when the SAFErrorDescription attribute is read.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' Answers True in every state, without consulting mData.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Loads the settlement whose ID is in Params, places the loaded object in Params under "Obj",
    ''' runs MakePaymentReport on a new VDVoucher object with the same parameter set, and then
    ''' writes the ID back as "ReturnID". Results travel only through Params, and the function's own
    ''' return value is empty.
    ''' </summary>
    Function MakeReport(ByRef Params As SAFParamsTypeLib.ISAFParams)

        Dim pObj As SAFTypeLibNET.ISAFObject, pDocManager As SAFTypeLibNET.ISAFObject
        ' Without an "ID" entry nothing is loaded and Params is left unchanged.
        If SAFServFunctions.ParamsCount(Params, "ID") > 0 Then
            ' Builds the filter from the ID value; for example ID 42 gives "ID=42". Me.SAFType
            ' supplies "VPSettlements", so this call reloads a record of this same type.
            pObj = mSAFConnect.Parent.InitObject(Me.SAFType, "", "ID=" & SAFServFunctions.ParamsValue(Params, "ID", "1"), "", SAFTypeLibNET.SAFRecordSetType.SAFRecordSetDefault)
            ' EOF means no record matched the ID, and in that case neither the report nor ReturnID
            ' is produced.
            If Not pObj.EOF Then
                ' The voucher object receives the loaded record only through this shared parameter
                ' set, so this step must come before the Execute call.
                SAFServFunctions.ParamsValue(Params, "Obj") = pObj
                pDocManager = mSAFConnect.Parent.NewObject("VDVoucher")
                ' Params is passed as it is, so MakePaymentReport sees every entry the caller
                ' supplied, together with "Obj".
                pDocManager.Execute("MakePaymentReport", Params, 0)
                ' Set only after the report call returns; it repeats the incoming ID rather than
                ' anything the report produced.
                SAFServFunctions.ParamsValue(Params, "ReturnID") = SAFServFunctions.ParamsValue(Params, "ID", "1")
            End If
            ' Releases the loaded object whether or not a record was found.
            pObj = Nothing
        End If

    End Function

    ''' <summary>
    ''' Empty hook. Execute("AfterUpdate") lands here and returns nothing.
    ''' </summary>
    Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams)

    End Function

    ''' <summary>
    ''' Calls SwitchCurFields once on VPSettlDoc and once on VPSettlVoucher. Each call is limited to
    ''' the rows whose owner column matches this settlement's ID.
    ''' </summary>
    Function SwitchBaseRefFields(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        ' With Resume Next, a failure on one statement does not stop the next, so an error in the
        ' first table does not keep the second from running, and no error reaches the caller. If
        ' the ID cannot be read, tDocID keeps its default of 0 and both filters compare against 0.
        On Error Resume Next

1:      Dim tDocID As Integer = SAFServFunctions.ParamsValue(pParams, "ID", "1")
        ' The owner column name is built from tOwnerName; for example ID 7 gives the filter
        ' "IDVPSettlements=7". The two table names match the ones that the SAFConnectedObjects
        ' attribute reports.
        Dim tOwnerName As String, tDocTableName As String, tVoucherTableName As String

2:      tOwnerName = "VPSettlements"
3:      tDocTableName = "VPSettlDoc"
4:      tVoucherTableName = "VPSettlVoucher"

5:      SAFServFunctions.SwitchCurFields(mSAFConnect, tDocTableName, pParams, "ID" & tOwnerName & "=" & tDocID)
6:      SAFServFunctions.SwitchCurFields(mSAFConnect, tVoucherTableName, pParams, "ID" & tOwnerName & "=" & tDocID)

    End Function

    ''' <summary>
    ''' Dispatches a named command. Any name other than the three local ones goes to mData, which
    ''' receives 0 in place of pID. Because of Option Compare Text, the Select Case matching ignores
    ''' case, so "makereport" also reaches MakeReport.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' pID is used only when the caller passes no parameter set; with a caller-supplied set,
        ' pID is ignored.
        If params Is Nothing Then
            ' params is ByRef, so the newly created set is also handed back to the caller.
            params = mSAFConnect.Parent.newISAFParams
            ' The Integer-to-Boolean test skips 0, which is also the default, so an ID is stored
            ' only when pID is nonzero.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "SwitchBaseRefFields" : Return SwitchBaseRefFields(params)
            Case "MakeReport" : Return MakeReport(params)
            ' The parameter set, whether caller-supplied or newly created, is passed through
            ' unchanged.
            Case Else : Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list from scratch, and the order of the Add calls is the
    ''' field order. The list holds the ID and flag fields, a block of filter fields, catalog ID
    ''' fields, two aggregate links to child tables and master links to catalogs; after the fields,
    ''' the base query is set. It is called only from the SAFConnect setter, when mData is first
    ''' created.
    ''' </summary>
    Private Sub InitFields()
        Dim pField As SAFTypeLibNET.ISAFField
        With mData.Fields
            ' Clearing first means the list never keeps stale or duplicate fields from an earlier
            ' structure.
            .Clear()

            ' Each field follows the same pattern: newField, configure it, then Add; a field that
            ' is configured but not added is not part of the structure.
            pField = .newField

            With pField
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                ' ID is both the identity field and the primary index, and it is marked NotSaved.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIDField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NotSaved) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.Primary
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' Marked NotSaved like ID.
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.STypeShort
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.NotSaved) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' Start of the SysFilter block. Each *IDS field in it uses the multi-purpose long
                ' type.
                .Name = "BRACCOUNTIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "COMPUTEPENALTIES"
                .FType = SAFTypeLibNET.SAFDataType.STypeBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' The boolean filter fields in this block are COMPUTEPENALTIES, COUNTDOCDATE,
                ' COUNTHALFPAYMENTS, PREPAYMENTSONLY and SHOWBALANCEDOC.
                .Name = "COUNTDOCDATE"
                .FType = SAFTypeLibNET.SAFDataType.STypeBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "COUNTHALFPAYMENTS"
                .FType = SAFTypeLibNET.SAFDataType.STypeBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "ENDDATE"
                .FType = SAFTypeLibNET.SAFDataType.STypeDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GAREGISTER1IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GAREGISTER2IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GAREGISTER3IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GAREGISTER4IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GAREGISTER5IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GBREGISTER1IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GBREGISTER2IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GBREGISTER3IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GBREGISTER4IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GBREGISTER5IDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GRCOMPANYIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GRDEPARTMENTIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GRDOCTYPEIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GRPROJECTIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "INVOICEACCOUNTIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' PAYMENTAMOUNTMAX and PAYMENTAMOUNTMIN form a money pair, as do TOTALAMOUNTMAX
                ' and TOTALAMOUNTMIN; PAYMENTBEGDATE and PAYMENTENDDATE form a date pair.
                .Name = "PAYMENTAMOUNTMAX"
                .FType = SAFTypeLibNET.SAFDataType.STypeMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "PAYMENTAMOUNTMIN"
                .FType = SAFTypeLibNET.SAFDataType.STypeMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "PAYMENTBEGDATE"
                .FType = SAFTypeLibNET.SAFDataType.STypeDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "PAYMENTENDDATE"
                .FType = SAFTypeLibNET.SAFDataType.STypeDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "PREPAYMENTSONLY"
                .FType = SAFTypeLibNET.SAFDataType.STypeBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "RECEIVERIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "REPORTTYPE"
                .FType = SAFTypeLibNET.SAFDataType.STypeString
                ' REPORTTYPE holds a single character.
                .Size = 1
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "SHOWBALANCEDOC"
                .FType = SAFTypeLibNET.SAFDataType.STypeBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "TOTALAMOUNTMAX"
                .FType = SAFTypeLibNET.SAFDataType.STypeMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "TOTALAMOUNTMIN"
                .FType = SAFTypeLibNET.SAFDataType.STypeMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "WORKERIDS"
                .FType = SAFTypeLibNET.SAFDataType.STypeLongMultiPurpose
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' The SysLegal and SysCanRead fields from here down to IDRECEIVERCAT are the local
                ' keys that the master links further down read through LinkProperty.Value; for
                ' example, the BRACCOUNTCAT link uses IDBRACCOUNTCAT.
                .Name = "IDBRACCOUNTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "IDINVOICEACCOUNTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "IDGRCOMPANYCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "IDGRDEPARTMENTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "IDGRPROJECTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "IDWORKERCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' IDSAFUSER is the key for the SAFUSER master link.
                .Name = "IDSAFUSER"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "IDRECEIVERCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' IDSAFShortCut and IDSAFForms get secondary indexes, but no link field in this
                ' list refers to them.
                .Name = "IDSAFShortCut"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.Secondary
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "IDSAFForms"
                .FType = SAFTypeLibNET.SAFDataType.STypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysLegal) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysCanRead) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.Secondary
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "CurrencyMode"
                .FType = SAFTypeLibNET.SAFDataType.STypeString
                ' Unlike the other filter fields, CurrencyMode is a ten-character string.
                .Size = 10
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SysFilter) = True
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' Aggregate link to the VPSETTLDOC child collection. The query and LinkProperty
                ' both name IDVPSETTLEMENTS on the child side and ID on this side, which ties the
                ' children to the current settlement.
                .Name = "VPSETTLDOC"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                .LinkObject = "VPSETTLDOC"
                ' The two link flags are combined by addition.
                .LinkAttributes = LinkAttributeEnum.LinkAggregate + LinkAttributeEnum.LinkAppendQuery
                .LinkQuery = "IDVPSETTLEMENTS=<?>"
                With .LinkProperty
                    .Name = "IDVPSETTLEMENTS"
                    .Value = "ID"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                ' Same link shape as VPSETTLDOC, for the voucher child collection.
                .Name = "VPSETTLVOUCHER"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                .LinkObject = "VPSETTLVOUCHER"
                .LinkAttributes = LinkAttributeEnum.LinkAggregate + LinkAttributeEnum.LinkAppendQuery
                .LinkQuery = "IDVPSETTLEMENTS=<?>"
                With .LinkProperty
                    .Name = "IDVPSETTLEMENTS"
                    .Value = "ID"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "BRACCOUNTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                .LinkObject = "BRACCOUNTCAT"
                ' Master links point the other way from the aggregate links: each looks up one
                ' catalog row whose ID equals a local key field.
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNTCAT"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "INVOICEACCOUNTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                ' Targets the same BRACCOUNTCAT object as the previous field but reads
                ' IDINVOICEACCOUNTCAT, so the two links can resolve to different rows.
                .LinkObject = "BRACCOUNTCAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDINVOICEACCOUNTCAT"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GRCOMPANYCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                .LinkObject = "GRCOMPANYCAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANYCAT"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GRDEPARTMENTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                .LinkObject = "GRDEPARTMENTCAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENTCAT"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "GRPROJECTCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                .LinkObject = "GRPROJECTCAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECTCAT"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "WORKERCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                ' The field name and the linked object differ here: WORKERCAT reads EREMPLOYEECAT.
                .LinkObject = "EREMPLOYEECAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKERCAT"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "SAFUSER"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(pField)

            pField = .newField

            With pField
                .Name = "RECEIVERCAT"
                .FType = SAFTypeLibNET.SAFDataType.STypeObject
                ' RECEIVERCAT reuses the GRCOMPANYCAT object and is keyed by IDRECEIVERCAT.
                .LinkObject = "GRCOMPANYCAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkMaster
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDRECEIVERCAT"
                End With
            End With
            .Add(pField)

        End With

        ' Base query for the inner object; the Query property can replace it later.
        mData.Query = "SELECT * FROM VPSETTLEMENTS"
    End Sub

    ''' <summary>
    ''' Fixed type name; MakeReport passes it to InitObject to reload this type.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "VPSettlements"
        End Get
    End Property

    ''' <summary>
    ''' Forwards initialization to the inner object, so the fields must already exist; the
    ''' SAFConnect setter guarantees that.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew

    End Function

    ''' <summary>
    ''' The only forwarding method that does extra work: CheckIDFields runs on the inner object
    ''' before the save, and the save's result is returned.
    ''' </summary>
    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        SAFServFunctions.CheckIDFields(mData)
        Update = mData.Update

    End Function

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate

    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete

    End Function

    ''' <summary>
    ''' Move and the record-navigation methods that follow forward their arguments and return the
    ''' inner object's result unchanged.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)

    End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec

    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec

    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec

    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec

    End Function

    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count

        End Get
    End Property

    ''' <summary>
    ''' The optional defaults declared here are the ones forwarded when callers omit arguments.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)

    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)

    End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)

    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' By default, -1 rows and includeBookmarks True are passed through.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter forwards directly. The setter picks one of three paths: object references take
    ''' reference assignment, dotted names set a field on a linked object, and anything else is a
    ''' plain value assignment.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)

        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types, so they are excluded here to make them take the value
            ' path. An object value with a dotted name also takes this branch first.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The inner object is marked locked before the linked object is reached.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeLocked, True)
                Dim tDotPos As Integer
                Dim pObj As SAFTypeLibNET.ISAFObject
                ' Only the first dot splits the name. For "BRACCOUNTCAT.NAME", tDotPos is 13, the
                ' linked field is "BRACCOUNTCAT" and "NAME" is set on it; for "A.B.C", the rest,
                ' "B.C", is handed to the linked object's own Field setter.
                tDotPos = InStr(1, pIndex, ".")
                pObj = mData.Field(Left(pIndex, tDotPos - 1))
                pObj.Field(Mid(pIndex, tDotPos + 1)) = Value

            Else
                mData.let_Field(pIndex, Value)

            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query hold no local state; each reads and writes the inner object
    ''' directly.
    ''' </summary>
    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value

        End Set
    End Property
    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value

        End Set
    End Property
    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value

        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF

        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value

        End Set
    End Property

    ''' <summary>
    ''' Six attribute indexes are answered locally without reading mData, and every other index is
    ''' forwarded. SAFIsLocked and SAFIsLogical always return False, even after the dotted Field
    ''' setter has set the lock attribute on the inner object.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFDefaultProcessObject
                    Dim Params As SAFParamsTypeLib.ISAFParams
                    ' A new parameter set is built on every read, with "Clustered" and "Primary"
                    ' both set to "ID".
                    Params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(Params, "Clustered") = "ID"
                    ParamsValue(Params, "Primary") = "ID"
                    Return Params
                Case ISAFObjectAttributeEnum.SAFConnectedObjects
                    ' Bounds (1, 2) give two rows of three columns: child table name, its link
                    ' column, and a False flag.
                    Dim tConnected(1, 2) As Object
                    tConnected(0, 0) = "VPSettlDoc"
                    tConnected(0, 1) = "IDVPSETTLEMENTS"
                    tConnected(0, 2) = False
                    tConnected(1, 0) = "VPSettlVoucher"
                    tConnected(1, 1) = "IDVPSETTLEMENTS"
                    tConnected(1, 2) = False
                    Return tConnected
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFIsLocked
                    Return False
                Case ISAFObjectAttributeEnum.SAFIsLogical
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectType
                    Return 71
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal Value As Object)
            ' Uses the same reference-versus-value split as the Field setter, and all writes go to
            ' the inner object.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, not on this wrapper.
    ''' </summary>
    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value

        End Set
    End Property

    ''' <summary>
    ''' Stores the connection each time it is set, but creates and configures the inner object only
    ''' on the first assignment; later assignments keep the original inner object and field list.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect

        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner object comes from the connection and exists only from this point on;
                ' any member that reaches mData before this fails.
                mData = mSAFConnect.GetISAFObjectImpl
                ' Setting the wrapper as the inner object's Parent lets that object refer back to
                ' this class, and this must happen before InitFields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stored separately from the inner object's Parent, which always points at this wrapper.
    ''' </summary>
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent

        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value

        End Set
    End Property

End Class
