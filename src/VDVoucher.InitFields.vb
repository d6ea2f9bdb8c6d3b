Imports System.Data.SqlClient
Imports Mellaria.SAF.SAFServFunctions
Imports Mellaria.SAF.SAFParams
Imports System.Math
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class VDVoucher
    Implements ISAFObject
    Implements ISAFCallback

    ''' <summary>
    ''' Builds the full field list of the voucher: scalar fields first, then links, then the table
    ''' and queries. Every link is declared after the field its LinkProperty Value names, and that
    ''' order is kept throughout.
    ''' </summary>
    Private Sub InitFields()
        ' newField is reassigned from fields.newField before every block. Each With block
        ' therefore configures only the object that call has just returned, and fields.Add then
        ' hands that object to the collection. A new field follows the same three steps: obtain,
        ' set, add.
        Dim newField As ISAFField
        ' fields is taken from mData.Fields once and used for every Add below. The two Attributes
        ' assignments at the end go to mData itself, not to this collection.
        Dim fields As ISAFFields
        ' Reading mData.Fields requires mData to exist before InitFields runs, because the sub
        ' creates no object of its own. If mData were Nothing, this line would fail before any
        ' field is built.
        fields = mData.Fields
        ' Clearing first means the set holds exactly the fields added below, however often
        ' InitFields runs.
        fields.Clear()

        ' ID is read only and not required, and the links whose Value is "ID" take their key from
        ' it.
        newField = fields.newField
        ' ID is a Long, as are PAYMENTBALANCECODE, DOCNO and all thirty hidden key fields:
        ' IDVRCASHDESK, IDREF, and the twenty-eight from IDPARTNERBACC to IDBRACCOUNT. Every field
        ' that a link names as its Value is therefore of one type.
        With newField
            .Name = "ID"
            .FType = SAFDataType.Long
            ' Across the whole list, each scalar field carries exactly one of ReadOnly or
            ' Required, never both and never neither. ID starts the read-only group, which also
            ' holds SYS_FLAGS, TS, the two R exchange rates, DOCGUID, the hidden keys and REFTYPE.
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        ' Fields enter the collection in the order of these Add calls. Adding ID first means that
        ' every later link whose Value is "ID" names a field that is already present when that
        ' link is added.
        fields.Add(newField)

        ' The fields from here through ACCOUNTCODES carry no NoHistory flag, unlike the amount,
        ' date and state fields that follow them.
        newField = fields.newField
        ' 127 characters is the width of five fields: STATEREFERENCENO, PARTNERNAME, PARTNERADDR,
        ' SOURCEDOCNO and EXTERNALID. Those are exactly the five fields that carry NoCopy, so
        ' width and that flag go together here.
        With newField
            .Name = "STATEREFERENCENO"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' Size 1 allows a single character, the same width as DOCSTATE and DEALSTATE. A
        ' two-character value such as "AB" exceeds the declared Size.
        With newField
            .Name = "PAYMENTTYPE"
            .FType = SAFDataType.Str
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' PAYMENTCOST is three characters of text, the same Size as COUNTRY. It is not one of the
        ' nine Money fields, so code that reads it receives a string and not an amount type.
        With newField
            .Name = "PAYMENTCOST"
            .FType = SAFDataType.Str
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' PAYMENTBALANCECODE sits among the string payment fields but is a Long with no Size. It
        ' is required like its neighbours.
        With newField
            .Name = "PAYMENTBALANCECODE"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        ' NoCopy is set only on STATEREFERENCENO, PARTNERNAME, PARTNERADDR, SOURCEDOCNO and
        ' EXTERNALID. The partner and account ID and code lists do not carry it.
        newField = fields.newField
        ' PARTNERNAME and PARTNERADDR are both required 127-character text with NoCopy. The
        ' partner key itself lives in the hidden IDPARTNER field that the PARTNER lookup reads.
        With newField
            .Name = "PARTNERNAME"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        ' PARTNERIDS and PARTNERCODES are required memo fields with no Size set. The single
        ' partner key IDPARTNER is a separate indexed Long further down.
        newField = fields.newField
        ' Mem fields get no Size anywhere in this sub. There are six of them: PARTNERIDS,
        ' PARTNERCODES, ACCOUNTIDS, ACCOUNTCODES, EXPLANATION and DESCRIPTION.
        With newField
            .Name = "PARTNERIDS"
            .FType = SAFDataType.Mem
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' Nothing in this sub ties PARTNERCODES to PARTNERIDS, or either list to IDPARTNER.
        ' Whatever code writes these fields has to keep the lists and the single key consistent
        ' with each other.
        With newField
            .Name = "PARTNERCODES"
            .FType = SAFDataType.Mem
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PARTNERADDR"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' ISOUTGO is one of five Bool fields. The other four, ISCHANGED, ISCERTIFIED,
        ' ISAPPROXIMATED and GROSS_NET, carry NoHistory, while ISOUTGO does not.
        With newField
            .Name = "ISOUTGO"
            .FType = SAFDataType.Bool
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        ' At 512 characters this is the widest string field here; every other Str field is 127 or
        ' less.
        newField = fields.newField
        ' At 512 the Size is four times the 127 used by the other long text fields. A
        ' 300-character value, for example, fits here but would exceed every other Str field in
        ' the list.
        With newField
            .Name = "FILESOURCE"
            .FType = SAFDataType.Str
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' COUNTRY allows three characters, matching PAYMENTCOST, so a four-character value exceeds
        ' the declared Size.
        With newField
            .Name = "COUNTRY"
            .FType = SAFDataType.Str
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        ' ACCOUNTIDS and ACCOUNTCODES mirror the partner pair: both are required memo text with no
        ' Size.
        newField = fields.newField
        ' The single account key read by the BRACCOUNT lookup is the hidden, indexed IDBRACCOUNT,
        ' declared much further down. Nothing here relates that key to the ACCOUNTIDS or
        ' ACCOUNTCODES text.
        With newField
            .Name = "ACCOUNTIDS"
            .FType = SAFDataType.Mem
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "ACCOUNTCODES"
            .FType = SAFDataType.Mem
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        fields.Add(newField)

        ' SYS_FLAGS and TS share ID's pattern: read only, not required and kept out of history.
        newField = fields.newField
        ' SYS_FLAGS is the only Int in the list, just as PENALTYPERCENT is the only Int2. Every
        ' other whole-number field is a Long.
        With newField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' TS is one of four Time fields, with PROMPTDATE, DOCDATE and DEALDATE. It is the only one
        ' of the four that is read only and not required.
        With newField
            .Name = "TS"
            .FType = SAFDataType.Time
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' Each amount comes in three Money fields: plain, BASE and REF. TAXAMOUNT and
        ' APPROXDIFFERENCE follow the same pattern, and all nine are required.
        newField = fields.newField
        ' The plain, BASE and REF amounts are separate stored fields, and nothing in this sub
        ' derives one from another. Whatever fills them has to keep the three values in step.
        With newField
            .Name = "TOTALAMOUNT"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' TAXAMOUNT, TAXAMOUNTBASE and TAXAMOUNTREF repeat the TOTALAMOUNT trio flag for flag:
        ' Money, Required and NoHistory, with no IndexType.
        With newField
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' SOURCEDOCNO is one of the IndexAll fields. The others are REFERENCENO, DOCNAME, DOCGUID,
        ' DOCDATE, DEALDATE, IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE.
        newField = fields.newField
        ' SOURCEDOCNO is the only field that combines NoCopy with an index. The other four NoCopy
        ' fields leave IndexType unset.
        With newField
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            ' The ten IndexAll fields break down as four text fields (SOURCEDOCNO, REFERENCENO,
            ' DOCNAME, REFTYPE), two Time fields (DOCDATE, DEALDATE), the Guid DOCGUID, and three
            ' hidden Long keys (IDPARTNER, IDGRCOMPANY, IDBRACCOUNT).
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        ' REXCHANGERATEREF and REXCHANGERATE are read only and not required. EXCHANGERATEREF and
        ' EXCHANGERATE further down are required and writable.
        newField = fields.newField
        ' All four exchange-rate fields are Dbl rather than Money. Rates therefore hold a
        ' floating-point type, while the nine amount fields use Money.
        With newField
            .Name = "REXCHANGERATEREF"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' REFERENCENO has the same Size of 20 as DOCNAME, and both are required and indexed with
        ' IndexAll. A 21-character reference exceeds the declared Size.
        With newField
            .Name = "REFERENCENO"
            .FType = SAFDataType.Str
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        newField = fields.newField
        ' PROMPTDATE is the only required Time field with no index. DOCDATE and DEALDATE are both
        ' IndexAll.
        With newField
            .Name = "PROMPTDATE"
            .FType = SAFDataType.Time
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' Stored as Int2 rather than Money or Dbl, so this percentage holds whole numbers only.
        newField = fields.newField
        With newField
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.Int2
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' ISCHANGED is stored like any other required field, and nothing in this sub sets it when
        ' other fields change. Its value comes only from whatever code writes it.
        With newField
            .Name = "ISCHANGED"
            .FType = SAFDataType.Bool
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' _Custom is set on this field alone.
        newField = fields.newField
        ' In this block _Custom is assigned before FType, whereas every other block sets FType
        ' first. The attributes set are otherwise the same as those of the Bool fields around it.
        With newField
            .Name = "ISCERTIFIED"
            .Attributes(ISAFFieldAttributeEnum._Custom) = True
            .FType = SAFDataType.Bool
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.Bool
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GROSS_NET"
            .FType = SAFDataType.Bool
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' EXTERNALID has the same 127 width and NoCopy flag as SOURCEDOCNO, but no index. Of the
        ' two, only SOURCEDOCNO is declared as an indexed key.
        With newField
            .Name = "EXTERNALID"
            .FType = SAFDataType.Str
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' EXPLANATION and DESCRIPTION are the two Mem fields outside the partner and account
        ' lists. Both carry NoHistory, which none of the four list fields does.
        With newField
            .Name = "EXPLANATION"
            .FType = SAFDataType.Mem
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' The writable EXCHANGERATEREF and EXCHANGERATE are declared as a pair, like their
        ' read-only R counterparts. Nothing in this sub copies a value between a writable rate and
        ' its read-only twin.
        With newField
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.Dbl
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' DOCSTATE, DEALSTATE and BOOKSTATE are the three state codes. Only BOOKSTATE receives a
        ' DefaultValue, so this sub presets nothing for DOCSTATE or DEALSTATE.
        With newField
            .Name = "DOCSTATE"
            .FType = SAFDataType.Str
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' DOCNO is a required Long with no index, whereas DOCNAME, declared next, is indexed text.
        With newField
            .Name = "DOCNO"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DOCNAME"
            .FType = SAFDataType.Str
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        ' Unlike DOCNO and DOCNAME, DOCGUID is read only and not required; it is indexed.
        newField = fields.newField
        ' DOCGUID is the only field of type Guid in the list.
        With newField
            .Name = "DOCGUID"
            .FType = SAFDataType.Guid
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        newField = fields.newField
        ' DOCDATE and DEALDATE are the two indexed Time fields, and both are required.
        With newField
            .Name = "DOCDATE"
            .FType = SAFDataType.Time
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.Mem
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' DEALSTATE mirrors DOCSTATE exactly: one required character with NoHistory and no index.
        With newField
            .Name = "DEALSTATE"
            .FType = SAFDataType.Str
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DEALDATE"
            .FType = SAFDataType.Time
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        ' BOOKSTATE is the only field here with a DefaultValue. It allows two characters, where
        ' DOCSTATE and DEALSTATE allow one.
        newField = fields.newField
        ' The default "N" is one character, which fits within the Size of 2. A default of three or
        ' more characters would exceed it.
        With newField
            .Name = "BOOKSTATE"
            .FType = SAFDataType.Str
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        ' APPROXDIFFERENCE and its BASE and REF companions are declared apart from the
        ' ISAPPROXIMATED flag. Nothing in this sub sets one from the other.
        With newField
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' Like IDREF, IDVRCASHDESK lacks NoHistory, unlike the other hidden ID fields below.
        ' VRCASHDESK looks its target up through this field.
        newField = fields.newField
        ' IDVRCASHDESK is the only lookup key declared before the links begin. The other
        ' twenty-eight lookup keys follow VRCASHDESK, in the block from IDPARTNERBACC to
        ' IDBRACCOUNT.
        With newField
            .Name = "IDVRCASHDESK"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        End With
        fields.Add(newField)

        ' IDREF holds the GDOCUMENT key used by the join. It also keys the VDVOUCHERROW and
        ' VDVOUCHERADDENTRY links, while every other child link keys on ID. It is the only field
        ' indexed as IndexForeign, and unlike most hidden IDs it lacks NoHistory.
        newField = fields.newField
        With newField
            .Name = "IDREF"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.IndexForeign
        End With
        fields.Add(newField)

        ' GDOCUMENT is tied one to one through IDREF, not ID. LinkProperty ID takes its value from
        ' IDREF, the same key the Query attribute joins on. CascadeSave and CascadeDelete make
        ' that record save and delete together with the voucher, and Inherit is set on no other
        ' field in this list.
        newField = fields.newField
        With newField
            .Name = "GDOCUMENT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.Inherit) = True
            .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.CascadeSave Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            ' Here the property Name, ID, is a column of GDOCUMENT, while Value, IDREF, is a field
            ' of this voucher. With IDREF = 42, the query ID=<?> targets GDOCUMENT record 42, the
            ' same row the Query join pairs with this voucher.
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        fields.Add(newField)

        ' Voucher rows are found through IDVDVOUCHER = IDREF, the same key as GDOCUMENT.
        ' SOURCEDOCVDVROW further down reaches the same VDVOUCHERROW object through IDSOURCEDOC =
        ' ID instead. Changing which field feeds either link changes which rows load. These rows
        ' save and delete with the voucher.
        newField = fields.newField
        ' VDVOUCHERROW, GDOCUMENT and DDSTOREDROW are the only three links that carry CascadeSave,
        ' and all three also carry CascadeDelete.
        With newField
            .Name = "VDVOUCHERROW"
            .FType = SAFDataType.Link
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.CascadeSave Or LinkAttributeEnum.CascadeDelete
            ' With IDREF = 42, IDVDVOUCHER=<?> selects rows whose IDVDVOUCHER is 42. The voucher's
            ' own ID plays no part in choosing them.
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        fields.Add(newField)

        ' This link is also keyed by IDREF, but it is plain OneToMany with no cascade flags.
        ' Saving or deleting the voucher through this link therefore leaves these entries alone.
        newField = fields.newField
        With newField
            .Name = "VDVOUCHERADDENTRY"
            .FType = SAFDataType.Link
            .LinkObject = "VDVOUCHERADDENTRY"
            ' With no cascade flags, this link's attribute value is plain OneToMany. It shares
            ' that value with SOURCEDOCVDVROW, BDBOOKINGORDER, SOURCEDOCSAFBT, SAFBTRANSACTION,
            ' DOCDDSDROW, SAFNOTEROW, DOC1DRAFT and DOC2DRAFT, nine links in all.
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDVDVOUCHER=<?>"
            With .LinkProperty
                .Name = "IDVDVOUCHER"
                .Value = "IDREF"
            End With
        End With
        fields.Add(newField)

        ' Lookup links all follow one pattern. LinkQuery filters the target by ID, LinkProperty
        ' Name repeats that column, and Value names the local ID field. Nothing here checks the
        ' query text and the two names against each other, so a rename has to touch all three.
        newField = fields.newField
        ' The four links GDOCUMENT, VDVOUCHERROW, VDVOUCHERADDENTRY and VRCASHDESK sit between
        ' IDREF and the block of hidden keys, not with the other links after REFTYPE. Each still
        ' follows the field its Value names.
        With newField
            .Name = "VRCASHDESK"
            .FType = SAFDataType.Link
            .LinkObject = "VRCASHDESK"
            ' Twenty-nine links use Lookup, and each reads a different hidden Long, so no lookup
            ' shares its key field with another. None of the twenty-nine adds any cascade flag to
            ' Lookup.
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVRCASHDESK"
            End With
        End With
        fields.Add(newField)

        ' From here to IDBRACCOUNT, each hidden Long holds the key that a lookup link further down
        ' reads through its LinkProperty Value. Renaming one of these fields means renaming that
        ' Value too.
        newField = fields.newField
        With newField
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            ' All twenty-eight fields in this block carry ReadOnly, Hidden and NoHistory, and none
            ' carries Required. Only three of them also get an IndexType.
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' Registers A and B come in five numbered slots each. Every slot pairs with the
        ' GAREGISTERn or GBREGISTERn lookup of the same number.
        newField = fields.newField
        With newField
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' The B slots repeat the A slots flag for flag. A sixth slot for either register would
        ' need one hidden ID field here and one matching lookup link further down, both using the
        ' new number.
        newField = fields.newField
        With newField
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDDRSTORE"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRTAX"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSAFUSER"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDOWNER"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDPARTNER"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            ' IDPARTNER, IDGRCOMPANY and IDBRACCOUNT are the only indexed fields among the
            ' twenty-eight hidden keys. IDOWNER, which also feeds a GRCOMPANY lookup, has no
            ' index.
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDWORKER"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSAFFILE"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.Long
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .IndexType = IndexTypeEnum.IndexAll
        End With
        fields.Add(newField)

        ' REFTYPE is text of up to 30 characters, read only, hidden and indexed; no link in this
        ' list reads it.
        newField = fields.newField
        ' REFTYPE is the last scalar field, and every field added after it is a Link.
        With newField
            .Name = "REFTYPE"
            .FType = SAFDataType.Str
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.IndexAll
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
        End With
        fields.Add(newField)

        ' This link reaches rows of VDVOUCHERROW whose IDSOURCEDOC holds this voucher's ID, which
        ' is a different set from the VDVOUCHERROW link keyed by IDREF. It carries no cascade
        ' flags.
        newField = fields.newField
        ' With ID = 7 and IDREF = 42, VDVOUCHERROW loads rows whose IDVDVOUCHER is 42, while this
        ' link loads rows whose IDSOURCEDOC is 7. The two sets can have no row in common.
        With newField
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.Link
            ' From this link on, every link sets NoHistory. The four links declared before the
            ' hidden key block are the only links without it.
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' PARTNERBACC and OWNERBACC both look up GRBANKACCOUNT, through IDPARTNERBACC and
        ' IDOWNERBACC respectively.
        newField = fields.newField
        With newField
            .Name = "PARTNERBACC"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "OWNERBACC"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        fields.Add(newField)

        ' Comments are found by IDGDOCUMENT = ID. They are deleted with the voucher but not saved
        ' with it, and GDTAX below follows the same rule.
        newField = fields.newField
        ' GRCOMMENT, GDTAX, SAFNOTEROW, SAFBTRANSACTION and DDSTOREDROW all query IDGDOCUMENT with
        ' this voucher's ID. None of them uses IDREF, even though the Query join reaches GDOCUMENT
        ' through IDREF.
        With newField
            .Name = "GRCOMMENT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRCOMMENT"
            ' Five OneToMany links carry CascadeDelete without CascadeSave: GRCOMMENT, PREVDOCREL,
            ' NEXTDOCREL, GDTAX and TJOURNALENTRY.
            .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' PREVDOCREL and NEXTDOCREL both point at GDOCREL, one through IDPREVDOC and one through
        ' IDNEXTDOC. Both cascade on delete, so removing the voucher removes its relations in
        ' either direction.
        newField = fields.newField
        ' With ID = 7, PREVDOCREL loads GDOCREL rows whose IDPREVDOC is 7, and NEXTDOCREL loads
        ' rows whose IDNEXTDOC is 7. A relation row holding 7 in both columns would appear in both
        ' lists.
        With newField
            .Name = "PREVDOCREL"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GDTAX"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' This is one to one with BBOOKING through IDDOC = ID. It is deleted with the voucher but
        ' not saved with it. TJOURNALENTRY further down reaches BTBOOKING through the same IDDOC
        ' column as one to many, also deleting only.
        newField = fields.newField
        ' JOURNALENTRY and GDOCUMENT are the only two OneToOne links. Every other link that is not
        ' a Lookup is OneToMany.
        With newField
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' Each register lookup loads the object of the same name by ID, taking the key from the
        ' matching numbered ID field.
        newField = fields.newField
        ' For each register link, the field name and LinkObject are the same string, and the key
        ' field is that string with ID in front. GAREGISTER1 therefore reads IDGAREGISTER1, and
        ' all ten register links follow this naming.
        With newField
            .Name = "GAREGISTER1"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GAREGISTER2"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GAREGISTER3"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GAREGISTER4"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GAREGISTER5"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            ' Because the Value strings are not checked here, giving GBREGISTER1 the Value
            ' IDGBREGISTER2 would make it load the record keyed for slot 2. Nothing in this sub
            ' would signal the mismatch.
            .Name = "GBREGISTER1"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GBREGISTER2"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GBREGISTER3"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GBREGISTER4"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GBREGISTER5"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            ' From DRSTORE through SAFUSER, each lookup uses one name three times, for the field,
            ' the LinkObject and, with ID in front, the key field. OWNER and PARTNER below break
            ' that pattern.
            .Name = "DRSTORE"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRPROJECT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        fields.Add(newField)

        ' GRTAX loads one record through IDGRTAX. GDTAX, declared earlier, is a OneToMany link
        ' keyed by IDGDOCUMENT = ID with CascadeDelete. The names differ by one letter but reach
        ' different objects in different ways.
        newField = fields.newField
        With newField
            .Name = "GRTAX"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        fields.Add(newField)

        ' The currency key is held in IDGRCURRENCY, apart from the exchange-rate fields. Nothing
        ' in this sub ties EXCHANGERATE or EXCHANGERATEREF to the currency this link loads.
        newField = fields.newField
        With newField
            .Name = "GRCURRENCY"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SAFUSER"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(newField)

        ' OWNER, PARTNER and GRCOMPANY all look up GRCOMPANY, each through its own ID field. Which
        ' link a caller reads decides which company comes back.
        newField = fields.newField
        ' If IDOWNER = 3 and IDPARTNER = 5, OWNER loads GRCOMPANY record 3 and PARTNER loads
        ' record 5. Both come from the same object type, and neither field name matches its
        ' LinkObject.
        With newField
            .Name = "OWNER"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PARTNER"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCOMPANY"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        fields.Add(newField)

        ' WORKER and EREMPLOYEE both look up EREMPLOYEE, through IDWORKER and IDEREMPLOYEE
        ' respectively.
        newField = fields.newField
        ' WORKER's field name differs from its LinkObject, EREMPLOYEE. The EREMPLOYEE link below
        ' uses that same name for field, object and key field.
        With newField
            .Name = "WORKER"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        fields.Add(newField)

        ' The field name differs from its LinkObject. This link loads BDBOOKINGO rows by
        ' IDSOURCEDOC = ID, with no cascade flags.
        newField = fields.newField
        ' IDSOURCEDOC is the column of three links from this voucher: SOURCEDOCVDVROW,
        ' BDBOOKINGORDER and SOURCEDOCSAFBT. Each targets a different object, and all are keyed by
        ' ID.
        With newField
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' With ID = 7, JOURNALENTRY loads the BBOOKING whose IDDOC is 7, and this link loads every
        ' BTBOOKING row whose IDDOC is 7. Both carry CascadeDelete, and neither carries
        ' CascadeSave.
        newField = fields.newField
        With newField
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' SAFBTRANSACTION is reached twice: here by IDSOURCEDOC, and below by IDGDOCUMENT. Neither
        ' link cascades.
        newField = fields.newField
        ' With ID = 7, this link loads SAFBTRANSACTION rows whose IDSOURCEDOC is 7. The
        ' SAFBTRANSACTION link below loads rows whose IDGDOCUMENT is 7, so the two lists need not
        ' match.
        With newField
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            ' GDCONTRACT loads a single record through IDGDCONTRACT. The GDDRAFT links further
            ' down are instead one to many and keyed by this voucher's ID.
            .Name = "GDCONTRACT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        fields.Add(newField)

        ' Two links reach DDSTOREDROW. This one goes through IDGDOCUMENT and cascades on save and
        ' delete, while DOCDDSDROW goes through IDDOC with no cascade flags.
        newField = fields.newField
        ' With ID = 7, this link loads DDSTOREDROW rows whose IDGDOCUMENT is 7, and DOCDDSDROW
        ' loads those whose IDDOC is 7. Only the first set carries CascadeSave and CascadeDelete.
        With newField
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.CascadeSave Or LinkAttributeEnum.CascadeDelete
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' This link goes through IDDOC rather than IDGDOCUMENT and does not cascade, so these rows
        ' survive deletion of the voucher by this path.
        newField = fields.newField
        With newField
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' SAFFILE is a lookup through IDSAFFILE with no cascade flag. It is separate from the
        ' FILESOURCE text field.
        newField = fields.newField
        With newField
            .Name = "SAFFILE"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        fields.Add(newField)

        ' Note rows use the same IDGDOCUMENT = ID key as GRCOMMENT and GDTAX, but they carry no
        ' cascade flags.
        newField = fields.newField
        With newField
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        ' GDDRAFT rows can point here through IDCREATEDDOC1 or IDCREATEDDOC2. Each column has its
        ' own link, and neither link cascades.
        newField = fields.newField
        ' With ID = 7, a GDDRAFT row with IDCREATEDDOC1 = 7 appears under DOC1DRAFT, and one with
        ' IDCREATEDDOC2 = 7 under DOC2DRAFT. A row holding 7 in both columns appears under both
        ' links.
        With newField
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.OneToMany
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "BRACCOUNT"
            .FType = SAFDataType.Link
            .Attributes(ISAFFieldAttributeEnum.NoHistory) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.Lookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        ' This is the last field added. The Table and Query attributes are set only after the
        ' field list is complete, so a new field appended here still comes before them.
        fields.Add(newField)

        ' The Table attribute names L_VDVOUCHER as where these fields are stored. The Query
        ' attribute reads that table joined to GDOCUMENT on L_VDVOUCHER.IDREF = GDOCUMENT.ID.
        ' Because the join is INNER, a voucher row whose IDREF has no matching GDOCUMENT row drops
        ' out of that result.
        mData.Attributes(ISAFObjectAttributeEnum.Table) = "L_VDVOUCHER"
        ' With a voucher row whose IDREF is 42, the join returns one combined row if GDOCUMENT has
        ' a record with ID 42. If it has none, that voucher row is absent from this result.
        mData.Attributes(ISAFObjectAttributeEnum.Query) = "SELECT * FROM L_VDVOUCHER INNER JOIN GDOCUMENT ON L_VDVOUCHER.IDREF = GDOCUMENT.ID"
        ' mData.Query reads VDVOUCHER, not L_VDVOUCHER or the join above. It is set apart from the
        ' Query attribute, so editing one of the two leaves the other as it was.
        mData.Query = "SELECT * FROM VDVOUCHER"
    End Sub

End Class
