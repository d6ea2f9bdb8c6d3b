' Presents one record set to COM callers through ISAFObject by wrapping an inner generic object,
' mData, to which nearly every member forwards unchanged. Setting SAFConnect is the call that must
' come first: on the first set it takes mData from the connection, makes this wrapper its parent
' and runs InitFields. InitFields defines the columns, the link fields that resolve ID columns to
' other objects, and the base query. Until then mData is Nothing, so any other member fails. Only
' Update, Field's setter, IsValid and a few Attributes keys add behaviour of their own.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None means COM clients created through the ProgId get no generated class
''' interface. They reach the object only through ISAFObject, its default interface, which is why
''' every member here is Private and bound with Implements.
''' </summary>
<ComVisible(True), _
 ProgId("VDVoucherAddEntry_NET.VDVoucherAddEntry"), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class VDVoucherAddEntry
    Implements SAFTypeLibNET.ISAFObject

#Region " Declarations "

    ''' <summary>
    ''' Stored by the SAFConnect setter. Besides supplying mData, it is used through its Parent to
    ''' create new params sets in Execute and in the saSortFields attribute.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' The inner object that does the real work for every forwarding member. It is Nothing until
    ''' SAFConnect is first set and is never replaced after that.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Held only for the Parent property. It is never handed to mData, whose own Parent stays this
    ''' wrapper.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Written only when IsValid fails and read only for the saErrorDescription attribute. It
    ''' starts empty and is not cleared when a later IsValid call succeeds, so it keeps the last
    ''' failure text.
    ''' </summary>
    Private mErrorDescription As String = ""

#End Region

#Region " Standard Generic Object Methods "

    ''' <summary>
    ''' Forwards to the inner object; no defaults or field values are set here.
    ''' </summary>
    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew

        Return mData.AddNew
    End Function
    ''' <summary>
    ''' If the caller passes no params, a fresh set is built from the connection's parent, and a
    ''' nonzero pID is stored under section "ID", key "1". Because params is ByRef, the caller gets
    ''' that new set back. If the caller does pass params, they go on unchanged and pID is ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is an Integer tested as a Boolean, so any nonzero value passes. For example, pID
            ' = 42 is written into params, while 0 skips the write.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' The third argument is always 0, so an ID reaches the inner Execute only inside params.
        Return mData.Execute(name, params, 0)

    End Function

#Region " Fields Initialization "
    ''' <summary>
    ''' Builds the whole field list of the inner object, then sets its base query. It runs only from
    ''' the SAFConnect setter, guarded so it happens once, and it must follow the creation of mData
    ''' because it starts by reading mData.Fields. The order is: the key, a flag column,
    ''' user-entered columns, hidden ID columns, then one link field per ID column.
    ''' </summary>
    Private Sub InitFields()

        ' Only these three type codes are named. The literal FType values used further down are
        ' passed on as they stand.
        Const SQL_BIT As Int32 = 3
        Const SQL_DOUBLE As Int32 = 5
        Const SQL_INT As Int32 = 4

        Dim lFields As SAFTypeLibNET.ISAFFields
        Dim lField As SAFTypeLibNET.ISAFField

        lFields = mData.Fields

        ' Clearing first makes the list exactly the definitions below, with nothing left over from
        ' the inner object's own setup.
        lFields.Clear()

        ' The read-only, hidden primary key. The Attributes getter reports this same column as
        ' both the "Clustered" and the "Primary" index.
        lField = lFields.newField()
        With lField
            .Name = "ID"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .IndexType = IndexTypeEnum.Primary
        End With
        lFields.Add(lField)


        ' Hidden but neither required nor marked not-null, unlike the hidden ID columns below.
        lField = lFields.newField()
        With lField
            .Name = "SYS_FLAGS"
            .FType = SQL_BIT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
        End With
        lFields.Add(lField)


        ' SORTNO, QUANTITY, EXPLANATION, AMOUNT, AMOUNTBASE and AMOUNTREF are the only fields left
        ' visible and marked required.
        lField = lFields.newField()
        With lField
            .Name = "SORTNO"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saRequired) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "QUANTITY"
            .FType = 20
            .Attributes(ISAFFieldAttributeEnum.saRequired) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "EXPLANATION"
            .FType = 12
            .Attributes(ISAFFieldAttributeEnum.saRequired) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "AMOUNT"
            .FType = SQL_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.saRequired) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "AMOUNTBASE"
            .FType = SQL_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.saRequired) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "AMOUNTREF"
            .FType = SQL_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.saRequired) = True
        End With
        lFields.Add(lField)


        ' Holds the row ID that the VDVOUCHERROW link field resolves. Update reads through that
        ' link, so this column must be filled before Update is called. Its Secondary index matches
        ' the I_VDVoucherAddEntry_IDVDVOUCHERROW entry in the Attributes getter.
        lField = lFields.newField()
        With lField
            .Name = "IDVDVOUCHERROW"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
            .IndexType = IndexTypeEnum.Secondary
        End With
        lFields.Add(lField)


        ' The D_ and C_ columns come in pairs for GAREGISTER1 to GAREGISTER5. All are hidden and
        ' not-null with no index, and each pair is later linked to the same target object.
        lField = lFields.newField()
        With lField
            .Name = "IDD_GAREGISTER1"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GAREGISTER1"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDD_GAREGISTER2"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GAREGISTER2"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDD_GAREGISTER3"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GAREGISTER3"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDD_GAREGISTER4"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GAREGISTER4"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDD_GAREGISTER5"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GAREGISTER5"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        ' Unlike the GA registers, each GB register has a single column. These are likewise
        ' hidden, not-null and unindexed.
        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER1"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER2"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER3"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER4"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER5"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        ' Not meant to be entered: Update overwrites it from the linked voucher row. The VDVOUCHER
        ' link matches this value against the target's IDREF, not its ID.
        lField = lFields.newField()
        With lField
            .Name = "IDVDVOUCHER"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
            .IndexType = IndexTypeEnum.Secondary
        End With
        lFields.Add(lField)


        ' IDWORKER and IDGRTAX are hidden, not-null and unindexed. Each is resolved by a link
        ' field (WORKER and GRTAX).
        lField = lFields.newField()
        With lField
            .Name = "IDWORKER"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDGRTAX"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        ' The company, account and article columns carry Secondary indexes. Together with
        ' IDVDVOUCHERROW and IDVDVOUCHER that makes seven, and the Attributes getter lists exactly
        ' these seven by hand, so adding or dropping an index here means editing both places.
        lField = lFields.newField()
        With lField
            .Name = "IDD_GRCOMPANY"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
            .IndexType = IndexTypeEnum.Secondary
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GRCOMPANY"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
            .IndexType = IndexTypeEnum.Secondary
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDD_ACCOUNT"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
            .IndexType = IndexTypeEnum.Secondary
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_ACCOUNT"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
            .IndexType = IndexTypeEnum.Secondary
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDGRARTICLE"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
            .IndexType = IndexTypeEnum.Secondary
        End With
        lFields.Add(lField)


        ' The department, project and store pairs have no index, so they do not appear in the
        ' saSortFields list.
        lField = lFields.newField()
        With lField
            .Name = "IDD_GRDEPARTMENT"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GRDEPARTMENT"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDD_GRPROJECT"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_GRPROJECT"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDD_DRSTORE"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField()
        With lField
            .Name = "IDC_DRSTORE"
            .FType = SQL_INT
            .Attributes(ISAFFieldAttributeEnum.saHidden) = True
            .Attributes(ISAFFieldAttributeEnum.saNotNull) = True
        End With
        lFields.Add(lField)


        ' Each link field uses FType 1000 and names a target object in LinkObject. It pairs a
        ' target column (LinkProperty.Name, repeated in LinkQuery) with a local column
        ' (LinkProperty.Value). Reading the field yields an object rather than a scalar, as Update
        ' and the dotted form of the Field setter rely on.
        lField = lFields.newField()
        With lField
            .Name = "VDVOUCHERROW"
            .FType = 1000
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVDVOUCHERROW"
            End With
        End With
        lFields.Add(lField)


        ' D_GAREGISTERn and C_GAREGISTERn both point at GAREGISTERn and differ only in the local
        ' column that supplies the key.
        lField = lFields.newField()
        With lField
            .Name = "D_GAREGISTER1"
            .FType = 1000
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER1"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GAREGISTER1"
            .FType = 1000
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER1"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_GAREGISTER2"
            .FType = 1000
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER2"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GAREGISTER2"
            .FType = 1000
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER2"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_GAREGISTER3"
            .FType = 1000
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER3"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GAREGISTER3"
            .FType = 1000
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER3"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_GAREGISTER4"
            .FType = 1000
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER4"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GAREGISTER4"
            .FType = 1000
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER4"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_GAREGISTER5"
            .FType = 1000
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER5"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GAREGISTER5"
            .FType = 1000
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER5"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER1"
            .FType = 1000
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER2"
            .FType = 1000
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER3"
            .FType = 1000
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER4"
            .FType = 1000
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER5"
            .FType = 1000
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        lFields.Add(lField)

        ' The only link keyed on the target's IDREF column instead of ID, in both LinkQuery and
        ' LinkProperty.
        lField = lFields.newField()
        With lField
            .Name = "VDVOUCHER"
            .FType = 1000
            .LinkObject = "VDVOUCHER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDVDVOUCHER"
            End With
        End With
        lFields.Add(lField)

        ' The field name WORKER differs from its target object EREMPLOYEE. Code must use WORKER
        ' (or IDWORKER) when reading this record.
        lField = lFields.newField()
        With lField
            .Name = "WORKER"
            .FType = 1000
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GRTAX"
            .FType = 1000
            .LinkObject = "GRTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_GRCOMPANY"
            .FType = 1000
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GRCOMPANY"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GRCOMPANY"
            .FType = 1000
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GRCOMPANY"
            End With
        End With
        lFields.Add(lField)

        ' D_ACCOUNT and C_ACCOUNT resolve against BRACCOUNT, whose name differs from the field
        ' names.
        lField = lFields.newField()
        With lField
            .Name = "D_ACCOUNT"
            .FType = 1000
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_ACCOUNT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_ACCOUNT"
            .FType = 1000
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_ACCOUNT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "GRARTICLE"
            .FType = 1000
            .LinkObject = "GRARTICLE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_GRDEPARTMENT"
            .FType = 1000
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GRDEPARTMENT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GRDEPARTMENT"
            .FType = 1000
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GRDEPARTMENT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_GRPROJECT"
            .FType = 1000
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GRPROJECT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_GRPROJECT"
            .FType = 1000
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GRPROJECT"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "D_DRSTORE"
            .FType = 1000
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_DRSTORE"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField()
        With lField
            .Name = "C_DRSTORE"
            .FType = 1000
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.lnForeignKey
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_DRSTORE"
            End With
        End With
        lFields.Add(lField)

        ' Set last, after the field list exists. The Query property can later replace this
        ' statement, since it writes straight to mData.Query.
        mData.Query = "SELECT * FROM VDVOUCHERADDENTRY"

    End Sub
#End Region

    ''' <summary>
    ''' A fixed type name, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "VDVoucherAddEntry"
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the inner object, so SAFConnect must already have been set or mData is Nothing.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' The voucher ID is copied from the linked voucher row before mData.Update runs. Reading
    ''' VDVoucherRow resolves the link through IDVDVOUCHERROW, so that column must already hold a
    ''' row ID. If the link yields no object, the access fails and Update is never reached.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update

        ' Writes through mData.Field directly, so neither the dotted-path branch nor the let_Field
        ' branch of this class's Field setter takes part. The value copied comes from the linked
        ' row's own IDVDVoucher field.
        mData.Field("IDVDVoucher") = _
                CType(mData.Field("VDVoucherRow"), SAFTypeLibNET.ISAFObject).Field("IDVDVoucher")

        ' The result is exactly the inner Update's result. The copy above has already happened
        ' even if this returns False.
        Return mData.Update
    End Function

    ''' <summary>
    ''' CancelUpdate and Delete only forward. The IDVDVOUCHER value written by Update is not touched
    ''' here.
    ''' </summary>
    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Both the offset and the optional start (Nothing by default) reach the inner Move unchanged.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    ''' <summary>
    ''' FirstRec, LastRec, PrevRec and NextRec forward to the inner object with no checks, so their
    ''' results and cursor effects are its own.
    ''' </summary>
    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    ''' <summary>
    ''' The count of the inner object's records under its current query and filter.
    ''' </summary>
    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Defaults are memberQuery True, deep False and localQuery False. Callers that omit arguments
    ''' get those values passed on explicitly.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)

    End Function

    ''' <summary>
    ''' Searches forward unless a direction is given; the search string goes on as is.
    ''' </summary>
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.Forward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Replaces the inner field list directly, bypassing InitFields. The index list in the
    ''' Attributes getter is hard-coded and keeps naming the seven original columns afterwards.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' Returns the inner object's link property, not one defined by this wrapper.
    ''' </summary>
    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows = -1 and includeBookmarks = True are the defaults passed on when the caller omits them.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows

        Return mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    ''' <summary>
    ''' Returns the collection the inner object exposes, which InitFields filled on the first
    ''' SAFConnect set.
    ''' </summary>
    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reading returns whatever the inner object returns for pIndex; no dotted-path splitting
    ''' happens on get. Setting picks one of three paths: object references are assigned as
    ''' references, names containing a dot are routed to a linked object, and all other values go
    ''' through let_Field.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is True for strings as well, so the String test keeps text values off
            ' the reference path and sends them to the dotted or let_Field branch.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The link-optimized attribute is switched on before the linked object is reached
                ' and is not switched back off afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.saLinkOptimized, True)
                ' Splits at the first dot only. For pIndex "WORKER.ID", p is 7, so Left gives
                ' "WORKER" and Mid from 8 gives "ID". Further dots stay in the remainder and are
                ' left to the linked object's Field.
                Dim p As Integer = InStr(1, pIndex, ".")
                ' The part before the dot must name a link field that resolves to an object; if it
                ' yields Nothing, the member access inside the With block fails.
                With CType(mData.Field(Left(pIndex, p - 1)), SAFTypeLibNET.ISAFObject)
                    .Field(Mid(pIndex, p + 1)) = Value
                End With
            Else
                ' Plain values (numbers, strings, dates) are assigned through the inner object's
                ' let form.
                mData.let_Field(pIndex, Value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query below are pure pass-throughs. What they hold is the inner object's
    ''' state, with Query first set by InitFields.
    ''' </summary>
    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF report the inner cursor; IsValid below also reads EOF.
    ''' </summary>
    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Calls the inner IsValid once. On failure it copies the inner error text into
    ''' mErrorDescription and returns False. On success, both the EOF branch and the final line
    ''' return True, so the result always matches the inner IsValid.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim valid As Boolean
            valid = mData.IsValid()
            If Not valid Then
                ' Captured here because the Attributes getter answers saErrorDescription from this
                ' field, not from mData.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription))
                IsValid = False
                Exit Property
            End If
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If
            IsValid = valid
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Four keys are answered locally and everything else is forwarded. saSortFields builds a new
    ''' params set on every call. The two-argument ParamsValue form gives "Clustered" and "Primary"
    ''' the value ID, and each secondary index gets a section named
    ''' I_VDVoucherAddEntry_&lt;column&gt; whose Field_1 names that column.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index

                Case ISAFObjectAttributeEnum.saSortFields
                    Dim lParams As SAFParamsTypeLib.ISAFParams
                    lParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "I_VDVoucherAddEntry_IDVDVOUCHERROW", "Field_1") = "IDVDVOUCHERROW"
                    SAFServFunctions.ParamsValue(lParams, "I_VDVoucherAddEntry_IDVDVOUCHER", "Field_1") = "IDVDVOUCHER"
                    SAFServFunctions.ParamsValue(lParams, "I_VDVoucherAddEntry_IDD_GRCOMPANY", "Field_1") = "IDD_GRCOMPANY"
                    SAFServFunctions.ParamsValue(lParams, "I_VDVoucherAddEntry_IDC_GRCOMPANY", "Field_1") = "IDC_GRCOMPANY"
                    SAFServFunctions.ParamsValue(lParams, "I_VDVoucherAddEntry_IDD_ACCOUNT", "Field_1") = "IDD_ACCOUNT"
                    SAFServFunctions.ParamsValue(lParams, "I_VDVoucherAddEntry_IDC_ACCOUNT", "Field_1") = "IDC_ACCOUNT"
                    SAFServFunctions.ParamsValue(lParams, "I_VDVoucherAddEntry_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    Return lParams

                ' Returns only what IsValid last stored, which can differ from the inner object's
                ' current error description.
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Return mErrorDescription

                ' saOptimized and saModified are always reported False, whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.saOptimized
                    Return False

                Case ISAFObjectAttributeEnum.saModified
                    Return False

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)

            ' Uses the same reference-versus-let split as the Field setter, and every key is
            ' forwarded. Setting saErrorDescription, saOptimized or saModified therefore changes
            ' mData, but the getter keeps answering those keys locally.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Tag lives on the inner object; the wrapper keeps no copy.
    ''' </summary>
    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter always stores the new connection, but mData is created and given a connection
    ''' only on the first set. A later set replaces mSAFConnect, which Execute and the Attributes
    ''' getter use, while mData keeps the connection it got first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner implementation comes from the connection; this wrapper only adds the
                ' field layout and the overrides around it.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent is set before SAFConnect and InitFields, so the inner object already
                ' points at this wrapper while its fields are being defined.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores and returns the caller's parent without passing it to mData, whose Parent stays this
    ''' wrapper.
    ''' </summary>
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
