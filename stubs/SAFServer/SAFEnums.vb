' Stand-in for the enums of the server's type library Mellaria.SAF.SAFTypeLibNET, written from their
' use in src/: each file names a meaning in its own words; the names of one meaning share a value,
' and the numeric literals in the files keep their meaning.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFDataType

        ' boolean (ISOUTGO, ISCHANGED, ISCERTIFIED, GROSS_NET, SHOW*/COUNT*/COMPUTE* flags) -- FType 1
        CPYFIELD_BOOLEAN = 1
        [Boolean] = 1
        Bool = 1
        SAFBoolean = 1
        SAF_dtBool = 1
        Logical = 1
        saftBoolean = 1
        sldBoolean = 1
        STypeBoolean = 1
        daBoolean = 1
        SAFBooleanType = 1
        sdChar = 1
        sdByte = 1

        ' small integer (SYS_FLAGS; also MONTHCOUNT, DAYSFROM/DAYSTO) -- FType 3
        CPYFIELD_SMALLINT = 3
        Int = 3
        SAFLongInteger = 3
        sdDTByte = 3
        SAF_dtByte = 3
        sldInteger = 3
        attByte = 3
        sdInt16 = 3
        SAFBits = 3
        saftLong = 3
        [Integer] = 3
        daByte = 3
        SAF_Short = 3
        t_string = 3
        edtBinary = 3
        SAFTypei4 = 3
        SAFIntType = 3
        SAFByte = 3
        dtDouble = 3
        sdtSYSTEM = 3
        STypeShort = 3
        enuSAFDTBoolean = 3
        sdLong = 3

        ' integer / ID (ID, ID* foreign keys, DOCNO, VOUCHERNO, SORTNO, GROUPS) -- FType 4
        CPYFIELD_INTEGER = 4
        Num = 4
        [Long] = 4
        SAFID = 4
        sdDTInteger = 4
        SAF_dtInt = 4
        sldLong = 4
        attInteger = 4
        sdInt32 = 4
        SAFInteger = 4
        SAFLong = 4
        saftInteger = 4
        Numeric = 4
        daInteger = 4
        SAF_Integer = 4
        t_integer = 4
        edtLong = 4
        SAFTypen = 4
        SAFLongType = 4
        dtInteger = 4
        sdtINTEGER = 4
        STypeLong = 4
        enuSAFDTLongint = 4
        sdInteger = 4

        ' money / amount (*AMOUNT*, *FLOW*, *BALANCE*, *AMOUNTMIN/MAX) -- FType 5
        CPYFIELD_CURRENCY = 5
        Curr = 5
        Money = 5
        SAFDouble = 5
        sdDTMoney = 5
        SAF_dtMoney = 5
        sldCurrency = 5
        attMoney = 5
        sdCurrency = 5
        SAFCurrency = 5
        saftCurrency = 5
        daCurrency = 5
        SAF_Currency = 5
        t_double = 5
        edtCurrency = 5
        SAFTypem = 5
        SAFCurrencyType = 5
        dtCurrency = 5
        sdtNUMERIC = 5
        STypeMoney = 5
        sdDouble = 5

        ' floating-point number (EXCHANGERATE*, REXCHANGERATE*; RATEDIFFPROFIT* in VPBalanceDoc/VPIMadeOutDoc/VPSettlDoc) -- FType 6
        CPYFIELD_FLOAT = 6
        Dbl = 6
        attDouble = 6
        SAFTypef = 6
        sdtCURRENCY = 6

        ' date/time (TS, DOCDATE, *DATE, *PERIOD, PENALTYBEGIN/END) -- FType 8
        CPYFIELD_DATETIME = 8
        DateTime = 8
        Time = 8
        SAFDateTime = 8
        sdDTDate = 8
        sldDateTime = 8
        attDateTime = 8
        sdDateTime = 8
        daDateTime = 8
        SAF_DateTime = 8
        edtDate = 8
        SAFTypetd = 8
        SAFDateTimeType = 8
        sdtDATETIME = 8
        STypeDate = 8
        enuSAFDTDateTime = 8

        ' string with .Size (CODE, NAME, DOCSTATE, SOURCEDOCNO, REPORTTYPE, CurrencyMode) -- FType 10
        CPYFIELD_STRING = 10
        Str = 10
        SAF_dtString = 10
        sldChar = 10
        attString = 10
        sdString = 10
        SAFString = 10
        SAFText = 10
        saftString = 10
        [String] = 10
        daStr = 10
        edtString = 10
        SAFTypeS = 10
        SAFWideStringType = 10
        sdtTEXT = 10
        STypeString = 10
        enuSAFDTChar = 10

        ' memo / long text without .Size (EXPLANATION, DESCRIPTION, *IDS and *CODES id lists) -- FType 12
        CPYFIELD_MEMO = 12
        Arr = 12
        Mem = 12
        Memo = 12
        SAF_dtMemo = 12
        sldList = 12
        SAFStringCollection = 12
        SAFClassMember = 12
        STypeLongMultiPurpose = 12
        enuSAFDTText = 12

        ' GUID (DOCGUID only) -- FType 15
        CPYFIELD_GUID = 15
        GUID = 15

        ' decimal / percent / quantity (PENALTYPERCENT, QUANTITY) -- FType 20
        CPYFIELD_DOUBLE = 20
        Percent = 20
        Int2 = 20
        attNumeric = 20
        daFloat = 20
        SAFTypen4 = 20
        sdtPERCENT = 20

        ' link to another object (fields with .LinkObject; no column) -- FType 1000
        CPYFIELD_OBJECT = 1000
        [Object] = 1000
        Link = 1000
        SAFLink = 1000
        sdDTObject = 1000
        SAF_dtLink = 1000
        sldHeader = 1000
        sldPointer = 1000
        attObject = 1000
        sdObject = 1000
        SAFEmbeddedObject = 1000
        SAFObject = 1000
        saftBase = 1000
        Table = 1000
        daObject = 1000
        SAF_DataObj = 1000
        t_object = 1000
        edtObject = 1000
        SAFTypeO = 1000
        SAFObjectType = 1000
        SAFClass = 1000
        dtReference = 1000
        sdtLINK = 1000
        STypeObject = 1000
        enuSAFDTLink = 1000
        safRef = 1000
    End Enum

    Public Enum ISAFFieldAttributeEnum

        ' extra flag found only on text fields of Size 127 (names, codes, SOURCEDOCNO, *ORDER) -- literal 1; meaning not clear
        CPYFIELDATTRIBUTE_COLHIDDEN = 1
        [Unicode] = 1
        NoCopy = 1
        SAF_fatSpaceForNull = 1
        sldIRequired = 1
        attrRequired = 1
        sdaRequired = 1
        Persist = 1
        saffaCalculated = 1
        faUnique = 1
        faNullable = 1
        SAFFieldAttributeHidden = 1
        SAFDefaultAttribute = 1
        SAFFieldObject = 1
        sfaINSERT = 1
        enuSAFFAVisible = 1
        SAF_FA_COMPARISON = 1
        sdKeyName = 1

        ' primary key: used only on the ID field (with IndexType primary/clustered) -- literal 2 (VPIMadeOutPenalty .Attributes(2))
        SAFFAClusteredIndex = 2
        sdFAIsPrimary = 2
        saReadOnly = 2
        SAF_fatKey = 2
        sldIPrimaryKey = 2
        attrClustered = 2
        sdaKey = 2
        saffaPrimaryKey = 2
        sfPrimaryKey = 2
        faClustered = 2
        SAF_Key = 2
        faHidden = 2
        SAFFieldAttributeVirtual = 2
        SAFPKAttribute = 2
        SAFFieldKey = 2
        SAFIndex = 2
        sfaKEY = 2
        SAFIDField = 2
        enuSAFFAPrimaryKey = 2
        safFieldAttrClustered = 2
        SAF_FA_NULLABLEVALUE = 2
        sdCaption = 2

        ' system field, not null: ID, SYS_FLAGS, TS, DOCGUID, REXCHANGERATE* and every ID* foreign key -- literal 3
        CPYFIELDATTRIBUTE_NOTNULL = 3
        [Key] = 3
        [ReadOnly] = 3
        saHidden = 3
        SAF_fatNoInsert = 3
        SAFFAMust = 3
        sdFASystem = 3
        sldINotNull = 3
        attrPrimaryKey = 3
        sdaChanged = 3
        SAFFieldAttributeSystem = 3
        SAFFieldAttributeRequired = 3
        SAFFieldAttributeReadOnly = 3
        Retrieve = 3
        saffaWriteAcc = 3
        sfReadOnly = 3
        faMandatory = 3
        SAF_ReadOnly = 3
        saf_Inv = 3
        SAFNotNullAttribute = 3
        SAFFieldSystem = 3
        NoCreate = 3
        SAFPrimaryKey = 3
        sfaHIDDEN = 3
        NotSaved = 3
        SysCanRead = 3
        enuSAFFARequired = 3
        safFieldAttrHidden = 3
        SAF_FA_UNIQUE = 3
        sdKey = 3
        sdEditable = 3

        ' foreign-key ID (ID* field paired with a link field; also REFTYPE); the server stand-in stores 0 as NULL for it -- literal 4
        CPYFIELDATTRIBUTE_HIDDEN = 4
        Hidden = 4
        saNotNull = 4
        SAF_fatNoUpdate = 4
        SAFFAIndexed = 4
        sdFARequired = 4
        sldIVersionable = 4
        attrUpdate = 4
        sdaSearchable = 4
        SAFFieldAttributeLookup = 4
        CanBeNull = 4
        saffaWriteReq = 4
        sfProtected = 4
        faIndirectLink = 4
        SAF_Mandatory = 4
        faForeignKey = 4
        SAFFKAttribute = 4
        SAFFieldLinkData = 4
        NoInsert = 4
        SAFReqExst = 4
        sfaMANDATORY = 4
        SysLegal = 4
        enuSAFFAIDField = 4
        safFieldAttrNotNull = 4
        SAF_FA_NULLED_ZERO = 4
        sdMustEnter = 4

        ' ordinary data field, nullable (amounts, dates, flags, texts, report parameters) -- literal 5
        CPYFIELDATTRIBUTE_USERDEFINED = 5
        Nullable = 5
        Required = 5
        SAFFANullable = 5
        sdFAMandatory = 5
        saRequired = 5
        SAF_fatIsNull = 5
        sldVisAttr = 5
        attrServerOnly = 5
        sdaEditable = 5
        SuccesiveDepend = 5
        saffaReadAcc = 5
        sfInvisible = 5
        faReadonly = 5
        SAF_NotNull = 5
        saf_NonDB = 5
        faRequired = 5
        SAFFieldAttributeFromOtherFields = 5
        SAFRequiredAttribute = 5
        SAFFieldClassMember = 5
        SAFFieldAttributeSearchable = 5
        NonPersistent = 5
        SAFNotNull = 5
        sfaREADONLY = 5
        SysFilter = 5
        enuSAFFAListField = 5
        safFieldAttrReadOnly = 5
        SAF_FA_POVERWRITE = 5
        sdDisplayOnly = 5

        ' read-only single-row link to the base document row (the GDOCUMENT link of the voucher wrappers only) -- literal 6
        CPYFIELDATTRIBUTE_READONLY = 6
        IndexOnly = 6
        Inherit = 6

        ' field or link of the base document (GDOCUMENT), not of the object's own table (voucher wrappers only) -- literal 8
        CPYFIELDATTRIBUTE_SYSTEM = 8
        noSet = 8
        NoHistory = 8

        ' set only on ISCERTIFIED (voucher wrappers) -- literal 12; meaning not clear
        CPYFIELDATTRIBUTE_OBSOLETE = 12
        NoUpdate = 12
        [_Custom] = 12
    End Enum

    Public Enum ISAFObjectAttributeEnum

        ' structure params: ISAFParams with "Clustered"/"Primary" key fields and per-index entries ("I_<Type>_<Field>","Field_n"/"Unique"); built by each wrapper on read; src never reads it from mData -- params (ISAFParams)
        SAF_OA_STRUCTURE_PARAMS = 55
        CPYSAFOBJECT_CLUSTERSETTING = 55
        Clustered = 55
        SAFAIndexes = 55
        sdOAIndices = 55
        SAF_OA_TBLINK = 55
        saSortFields = 55
        SAF_oatClusterInfo = 55
        sldSOClusterFields = 55
        attrServerQueries = 55
        sdoDefaultEditParams = 55
        SAFPrimaryParamsKeys = 55
        asoaCreateParams = 55
        soMemberDefaultValues = 55
        taPrimaryKey = 55
        SAF_ClusteredParams = 55
        saf_IndexInfo = 55
        objReqIndexFields = 55
        SAFObjectAttributeClusterInfo = 55
        SAFLinkFilterParams = 55
        SAFDefaultParamsAttribute = 55
        SAFDynamicClustered = 55
        SAFObjectAttributeClusteredPrimary = 55
        oaClusteredIndex = 55
        oatSORT = 55
        SAFDefaultProcessObject = 55
        enuSAFOACE_QueryParams = 55
        safObjAttrParamsForAddNew = 55
        sdCreateInputParams = 55

        ' dependencies: 2-D Object(n,2) array, one row per dependent object: (type/table name, its column referencing this ID, Boolean flag) -- Object(,) array
        CPYSAFOBJECT_MEMBERS = 39
        Delete_Relations = 39
        SAF_OA_LINKS = 39
        SAF_oatCascadeDelete = 39
        sldSOSlaves = 39
        attrCascadeDeletes = 39
        SAFEnlistmentTableArray = 39
        asoaInsertRollback = 39
        soMembers = 39
        taChildRules = 39
        saf_ChildLinks = 39
        SAFObjectAttributeDetailInfo = 39
        SAFObjectChildrenList = 39
        SAFObjectAttributeLinkPropForDel = 39
        SAFLinks = 39
        oatLOCAL_REQUERIES = 39
        SAFConnectedObjects = 39
        enuSAFOAC_Childs = 39

        ' error description: last validation/save error text (read after IsValid = False, also written on a refused Update) -- String
        SAF_OA_ERRORDESCRIPTION = 37
        SAF_OA_ERROR_DESCRIPTION = 37
        ErrorDescription = 37
        SAFAError = 37
        SAFObjectAttributeErrorDescription = 37
        saf_ErrorDescription = 37
        oaErrorDescription = 37
        CPYSAFOBJECT_ERRORDESCRIPTION = 37
        ChkResults = 37
        sdOAErrorDescription = 37
        saErrorDescription = 37
        SAF_oatValidErrorDescription = 37
        sSYS_ConstraintErrorDescription = 37
        sldSOErrorDescription = 37
        attrErrorDescription = 37
        sdoLastErrDesc = 37
        SAFObjectErrorDescription = 37
        OA_ERRORDESCRIPTION = 37
        asoaLastError = 37
        soErrorInfo = 37
        taErrorDescription = 37
        objValErrDesc = 37
        SAFLastError = 37
        SAFErrorDescription = 37
        SAFErrMsg = 37
        oatERROR_DESCRIPTION = 37
        enuSAFOAEErrorDescription = 37
        safObjAttrErrorDescription = 37
        sdErrorDescription = 37
        SAFCOLastError = 37
        saftLastError = 37

        ' fixed Boolean #1: answered False by the wrappers (first of the two fixed-False cases after the error text); VRCashDesk calls it CanSearch, VDBank CanDelete; exact meaning unknown -- Boolean
        SAF_OA_CANSEARCH = 3
        CPYSAFOBJECT_CANDELETE = 3
        MayBeEmpty = 3
        SAFAReadOnly = 3
        sdOAUnicode = 3
        SAF_OA_OBJECT_LOCKED = 3
        saOptimized = 3
        SAF_oatWorkWithObject = 3
        sldSOReadOnly = 3
        attrDirtyObject = 3
        sdoIsReadOnly = 3
        SAFAllowNull = 3
        OA_ISVALIDASRELATION = 3
        asoaLocalQuery = 3
        soErrorCode = 3
        taIsReadOnly = 3
        SAF_Modified = 3
        saf_IsNew = 3
        objReadOnly = 3
        SAFObjectAttributeLocked = 3
        SAFIsValueChanged = 3
        SAFSplitAttribute = 3
        SAFObjectDeleted = 3
        SAFObjectAttributeAllowUserMakeNew = 3
        oaMultivalued = 3
        SAFAllowUpdate = 3
        oatCAN_INSERT = 3
        SAFIsLocked = 3
        enuSAFOAInsert = 3
        safObjAttrCalculatedContext = 3
        sdDisabled = 3

        ' fixed Boolean #2: answered False by the wrappers (second fixed-False case); VRCashDesk calls it CanUpdate, VDBank Cache; exact meaning unknown -- Boolean
        SAF_OA_CANUPDATE = 6
        CPYSAFOBJECT_CACHE = 6
        DoNotCloneParentRef = 6
        SAFAChanged = 6
        sdOASelectOnly = 6
        SAF_OA_OBJECT_UPDATED = 6
        saModified = 6
        SAF_oatIsMergeObject = 6
        sldSOIsActive = 6
        attrIsDirty = 6
        sdoIsWriteOnly = 6
        SAFReadOnly = 6
        OA_INSERTRELATION = 6
        asoaNoDelete = 6
        soValidationFailed = 6
        taTransactionRoot = 6
        SAF_Updated = 6
        saf_IsDeleted = 6
        objNoInsert = 6
        SAFObjectAttributeReadOnly = 6
        SAFIsValuesFromDB = 6
        SAFQoKAttribute = 6
        SAFObjectModified = 6
        SAFObjectAttributeAllowUserDel = 6
        oaSynonym = 6
        oatCAN_UPDATE = 6
        SAFIsLogical = 6
        enuSAFOADelete = 6
        safObjAttrFieldsAccessible = 6
        sdDisabledTree = 6

        ' object type: fixed per-class number answered by the wrapper (75, 22, 23, 17, 67, 71, 3163 ...; VPBalanceDebt answers DBNull) -- Integer
        SAF_OA_OBJECTTYPE = 28
        CPYSAFOBJECT_STATISTICSTYPE = 28
        LoadSequence = 28
        SAFAQueryOptions = 28
        sdOACurEditMask = 28
        SAF_OA_PRIORITY = 28
        SAF_oatLockLevel = 28
        sldSORep = 28
        attrLinkType = 28
        sdoEditType = 28
        SAFActiveConnection = 28
        SAFObjectAttributeIdentityCodeDefined = 28
        SAFOrderDepthAttribute = 28
        SAFObjectOnExecFunctionHook = 28
        SAFObjectAttributeListFields = 28
        oaMaxStringLength = 28
        SAFMaxLength = 28
        oatCLUSTER_INDEX_TYPE = 28
        SAFObjectType = 28
        enuSAFOACOMRefCount = 28
        safObjAttrInsertWithNoFields = 28
        sdObjectDescription = 28

        ' fixed Boolean True (only VBalanceBank/VBalanceCash, last Case, after the object-type number); meaning unknown, value is a free pick -- Boolean
        SAFAExecuteQuery = 62
        sdOAEncrypted = 62

        ' is-new-record: read from mData at the start of Update (True while the current record was added and not yet saved) -- Boolean
        IsNewRecord = 17
        CPYSAFOBJECT_ISNEWRECORD = 17
        ForceNullValue = 17

        ' update-ok: set False on mData when DocUpdate / a uniqueness check refuses the save (after CancelUpdate) -- Boolean
        CPYSAFOBJECT_UPDATEOK = 22
        [Update] = 22
        OldStateFlag = 22
        SAF_OA_CANCREATE = 22

        ' requery-needed: set True on the DocObj taken from Params before it is requeried / its document number rewritten -- Boolean
        CPYSAFOBJECT_REQUERYNEEDED = 49
        RequeryAll = 49

        ' base-rowset SQL: SELECT on the parent table that limits it to this class (DocName filter), set in InitFields just before mData.Query -- String (SQL)
        CPYSAFOBJECT_LINKWHERE = 21
        JoinSQL = 21
        [Query] = 21

        ' table name: storage table of the fields (VDVoucher.InitFields.vb: "L_VDVOUCHER"); value is a free pick -- String
        [Table] = 61

        ' linked-write flag: set True on mData before a dotted name "A.B" is written into the object linked through field A (all Field setters); the Or-combined members (SAFAAuto/SAFAObserve, SAFCascadeUpdate/SAFCascadeDelete/SAFAuxiliary) are all 7, so their Or is 7 -- Boolean
        SAF_OA_STRUCTLEVEL = 7
        CPYSAFOBJECT_CASCADEEDIT = 7
        AbsAddRef = 7
        sdOALoadLink = 7
        SAF_OA_ALLOW_UNREFERENCED_VALUES = 7
        saLinkOptimized = 7
        SAF_oatSubProperty = 7
        sdoClusteredRequery = 7
        OA_DEEP = 7
        asoaLinkChanged = 7
        soDisableDependancies = 7
        SAF_POV_Deep = 7
        saf_dot_change = 7
        objSubstObject = 7
        SAFObjectAttributeDeepUpdate = 7
        SAFLinkUpdate = 7
        SAFParentAttribute = 7
        SAFLetFieldName = 7
        SAFObjectAttributeFreeMember = 7
        oaReference = 7
        SAFFieldObject = 7
        oatEXEC_EVENTS = 7
        SAFAttributeLocked = 7
        enuSAFCFull = 7
        safObjAttrImmediateChanges = 7
        sdQuickField = 7
        attrCreateLink = 7
        SAFAAuto = 7
        SAFAObserve = 7
        SAFCascadeUpdate = 7
        SAFCascadeDelete = 7
        SAFAuxiliary = 7

        ' parts of the linked-write flag written as a sum: mData.Attributes(taCache + taClear) = True; taCache + taClear = 7. Values 2 and 5 are reserved for these parts only -- Boolean (sum = 7)
        taCache = 2
        taClear = 5

        ' release-recordset flag: set True on a recordset from Parent.InitObject just before it is set to Nothing; value is a free pick; SAFCOFirstRec/SAFCONextRec/SAFCOCloseRec are only used Or-combined, all 60 -- Boolean
        enuSAFEOFBOFDeleted = 60
        SAFCOFirstRec = 60
        SAFCONextRec = 60
        SAFCOCloseRec = 60
        saftCloseRecordset = 60
        SAFRecordSet_DestroyOnDisconnectSet = 60
    End Enum

    ''' <summary>Index kind of a field (ISAFField.IndexType).</summary>
    Public Enum IndexTypeEnum
        ' Secondary (non-unique) index: foreign-key ID fields and searchable columns. CType(1, IndexTypeEnum).
        CPYINDEX_SECONDARY = 1
        IT_NON_UNIQUE = 1
        IndIDX_MULTIPLE = 1
        IndexAll = 1
        IndexDesc = 1
        NonClusteredIndex = 1
        SAFIndexForeign = 1
        SAFIndexTypeSimple = 1
        SAFRequiredType = 1
        SAF_Secondary = 1
        SAF_TI_DXCODE = 1
        SAF_TI_REFERLINK = 1
        SAF_itSecondary = 1
        Secondary = 1
        Simple = 1
        enuParentChild = 1
        idxTypeMultiple = 1
        idx_SecondaryLocal = 1
        indCustom1 = 1
        itLinkIdx = 1
        itSECONDARY = 1
        safIndexTypeInverted = 1
        sdIdxNormal = 1
        sdSingle = 1
        sldIndexDefault = 1
        ssIndYes = 1
        itPrimaryForeign = 1
        ' Primary (unique, clustered) key: the ID field, or IDREF in document classes. CType(2, IndexTypeEnum).
        CPYINDEX_PRIMARY = 2
        ClusteredIndex = 2
        IT_UNIQUE = 2
        IndIDX_UNIQUE = 2
        IndexAsc = 2
        IndexForeign = 2
        Primary = 2
        SAFIndexPrimary = 2
        SAFIndexType = 2
        SAFIndexTypeDefault = 2
        SAF_Primary = 2
        SAF_TI_PRIMARY = 2
        SAF_itPrimaryExternal = 2
        enuNonClustered = 2
        idxTypeClustered = 2
        idx_Primary = 2
        indClustered = 2
        itPrimary = 2
        safIndexTypePrimary = 2
        sdGeneral = 2
        sdIdxPrimary = 2
        sdItClustered = 2
        sfindPrimary = 2
        sldIndexPrimary = 2
        ssIndPrimary = 2
        itUnique = 2
    End Enum

    ''' <summary>
    ''' Link flags of an object field (ISAFField.LinkAttributes), combined with Or/+. Decomposed from
    ''' the literals in VDBalanceDoc against the same links in VDBank, VDCash and VDVoucher.InitFields.vb:
    ''' 16384 = lookup, 8192 = one-to-many, 4096 = one-to-one, 1 = cascade delete, 2 = cascade save.
    ''' </summary>
    <System.Flags>
    Public Enum LinkAttributeEnum
        ' No extra flag: added to every link in VPBalanceDoc (erObject + erProperty on lookups, erMember + erProperty on the child set), so it must add nothing (guess).
        erProperty = 0
        ' Cascade delete: the linked records are deleted with this one (4097 = 4096 + 1, 8193 = 8192 + 1).
        CPYLINK_DETAIL = 1
        Vector = 1
        CascadeDelete = 1
        laCascadeDelete = 1
        saf_LinkCascadeDelete = 1
        enuLDelete = 1
        SAFLinkAttributeCascadeDeep = 1
        laHierarchy = 1
        SAFLinkAttributeFreeMember = 1
        saflaCluster = 1
        LinkAppendQuery = 1
        sldlaEntityReference = 1
        ' Cascade save/update: the linked records are saved with this one (4099 = 4096 + 2 + 1, 8195 = 8192 + 2 + 1).
        CPYLINK_SYSTEM = 2
        Requery = 2
        CascadeSave = 2
        saf_LinkCascadeUpdate = 2
        laDeferCheck = 2
        enuLanyIDFieldView = 2
        SAFAuxiliary = 2
        ' One-to-one: a single linked record that belongs to this one (GDOCUMENT header, JOURNALENTRY).
        CPYLINK_SINGLEROW = 4096
        SingleObject = 4096
        OneToOne = 4096
        ' One-to-many: the child records whose key column equals this record's ID (LinkQuery "IDxxx=<?>").
        CPYLINK_CASCADEDELALLOWED = 8192
        [Array] = 8192
        OneToMany = 8192
        SAF_lnaIsContainer = 8192
        erMember = 8192
        SAFLinkAttributeCascade = 8192
        laFilterMembers = 8192
        laMultiRecord = 8192
        saf_LinkCollection = 8192
        SAFLinkObjectMultiLink = 8192
        SAFLinkObjectMultiRef = 8192
        SAFLinkOneToManyUpdateSuppressDDC = 8192
        SAFLinkAttributeNotForCopy = 8192
        SAFMember = 8192
        lnkONDELETE_CASCADE = 8192
        LinkAggregate = 8192
        enuLOneChild = 8192
        SAF_LTA_SINGLE = 8192
        saflaMaster = 8192
        sldlaShowInEditor = 8192
        ' Lookup (many-to-one reference): the record whose ID equals this record's IDxxx field (LinkQuery "ID=<?>").
        CPYLINK_NORECPRELOADALLOWED = 16384
        ObjectLoad = 16384
        Lookup = 16384
        LAObjectTarget = 16384
        sdLADefaultLeftJoin = 16384
        lnForeignKey = 16384
        SAF_lnaIsMember = 16384
        sldlaFixedRef = 16384
        erObject = 16384
        slaSimple = 16384
        SAFLinkAttributeLookup = 16384
        LA_ReadOnly = 16384
        saflaMasterPlus = 16384
        laMemberQuery = 16384
        laLinkMasterFields = 16384
        SAF_LA_Forced = 16384
        saf_LinkOnly = 16384
        lkaOneToOne = 16384
        SAFLinkObjectComplex = 16384
        SAFLinkParentAttribute = 16384
        SAFLinkManyToOneLookup = 16384
        SAFLinkAttributeMember = 16384
        laDontExpand = 16384
        SAFCluster = 16384
        lnkTRANSACTIONABLE = 16384
        LinkMaster = 16384
        enuLOneParent = 16384
        safLinkAutoQuery = 16384
        SAF_LTA_CACHETABEX = 16384
        sdLinkNonInit = 16384
        sdLinkNonQueryWrite = 16384
    End Enum

    ''' <summary>Record-set kind passed as the last argument of InitObject.</summary>
    Public Enum SAFRecordSetType
        ' Read-only scrollable set: select lists read in loops and counted with .Count (BRAccount/GRCurrency lists). CType(1, SAFRecordSetType).
        SAFSReadOnly = 1
        enuSAFDynamicset = 1
        saftForwardCursor = 1
        ssDynamic = 1
        ForwardOnly = 1
        CPYSAFRecord_ForwardOnlyOPDB = 1
        ' Forward-only / default set: one record opened by ID (MakeReport headers, SELECT ... WHERE ID=), and objects opened by type with "0=1" for AddNew/Update. CType(4, SAFRecordSetType).
        CPYSAFRECORD_SINGLEROWSET = 4
        Snapshot = 4
        SAFForwardType = 4
        sldForwardOnly = 4
        SAFRecordSetDefault = 4
        SAFDBStaticForwardRecordSet = 4
        SAFForwardOnly = 4
        SQLSelect = 4
        ssStatic = 4
        SAFFastForwardOnly = 4
        enuSAFRSReadOnly = 4
        SAF_REC_FORWARD_ONLY = 4
        enuSAFStatic = 4
        SAFSBatchOptimistic = 4
        saftDynamicCursor = 4
        ' Disconnected read-only set (8 + 1): short selects (count(*), BBooking/BTBooking IDs, partner codes), still counted with .Count. CType(9, SAFRecordSetType).
        Disconnected = 9
        CPYSAFRecord_ForwardOnlyOPDB_NoCount = 9
        enuSAFForwardOnlyset = 9
        SAFSForwardOnly = 9
    End Enum

    ''' <summary>Options of ISAFConnect.ExecuteSQL (second argument).</summary>
    <System.Flags>
    Public Enum SQLExecuteEnum
        ' Default execution (the UPDATE before OnDelete and the clean-up deletes of created documents). CType(0, SQLExecuteEnum).
        Normal = 0
        CPYSQLEXECUTE_SELF = 0
        SAF_sqeNoCheck = 0
        enuSQLDefault = 0
        saftDefault = 0
        seDefault = 0
        SAFExecuteSQL = 0
        enuSQLRemoteNoLog = 0
        SQLExecute = 0
        enuSAFSQLExecute = 0
        ' In (its own) transaction / committed: single-row UPDATE of L_VDVoucher. CType(1, SQLExecuteEnum).
        CPYSQLEXECUTE_SINGLEROW = 1
        SQLCommit = 1
        ' Errors suppressed: a failing statement gives False instead of raising (RunQuery's column test, VDVoucher.UpdateTableStruc.vb).
        SQLSuppressErrors = 2
        SQLQueryAndIgnoreErrors = 2
        ' Non-query, no record set, outside the open transaction: temp-table CREATE/DROP/INSERT and clearing UPDATEs. CType(4, SQLExecuteEnum).
        NoRecords = 4
        CPYSQLEXECUTE_CASCADE = 4
        SQLNonquery = 4
        SAFExecuteNonQuery = 4
        efOnlyExecute = 4
        saftExecute = 4
        enuSQLRemote = 4
        SQLExecuteNoTransaction = 4
        ' Non-query in transaction (4 + 1): UPDATE GDocument SET SourceDocNo/Explanation by ID. CType(5, SQLExecuteEnum).
        NoRecordsInTrans = 5
        CPYSQLEXECUTE_VISIBLEROWS = 5
        ' No command timeout: long INSERT ... SELECT report statements (guess: own flag).
        seNoTimeout = 8
    End Enum

    ''' <summary>Arguments 2 and 3 of Translate(key, X, Y). Every call passes the same pair: X is 2, Y is 1.</summary>
    Public Enum SAFLanguageEnum
        ' Second argument: target/current language in which the text is wanted (English, current UI language). CType(1, SAFLanguageEnum).
        SAF_L_ERRORDESCRIPTION = 1
        SAFLanguage_EN = 1
        sldLanguageId = 1
        SAFBul = 1
        CPYSAFLanguage_English = 1
        enuSAFCurrent = 1
        SAFLanguageCF01 = 1
        SAFLanguage = 1
        saftENG = 1
        SAFLanguageEnglish = 1
        SAFLanguageENU = 1
        enuEnglish = 1
        ' First argument: source/local language (dictionary) the key belongs to. CType(2, SAFLanguageEnum).
        SAF_L_LOCAL = 2
        SAFLanguage_BG = 2
        sldObjectPropertyName = 2
        SAFEng = 2
        CPYSAFLanguage_Albanian = 2
        enuSAFForms = 2
        SAFLanguageCF02 = 2
        SFOLanguage = 2
        saftBGN = 2
        SAFLanguageDefault = 2
        enuRussian = 2
    End Enum

    ''' <summary>Buttons/icon of ISAFCallback.MsgBox and InputBox; values as VB's MsgBoxStyle.</summary>
    Public Enum SAFMsgBoxStyle
        ' OK button only (VB MsgBoxStyle.OkOnly).
        OK = 0
        ' OK and Cancel buttons (VB MsgBoxStyle.OkCancel), used by InputBox.
        OKCancel = 1
        MsgBoxOkCancel = 1
        SAFOKCancel = 1
        saftOKCancel = 1
        ' Exclamation icon (VB MsgBoxStyle.Exclamation): warnings and the report-error message (CType(48, ...), VPPassbook's vbExclamation at the same place as SAFMsgError/enuSAFError).
        Exclamation = 48
        vbExclamation = 48
        MsgBoxExclamation = 48
        SAFExclamation = 48
        saftExclamation = 48
        SAFMsgError = 48
        enuSAFError = 48
        ' Information icon (VB MsgBoxStyle.Information): closing message of a run. CType(64, ...).
        MsgBoxInformation = 64
        SAFInformation = 64
    End Enum

    ''' <summary>Answer of ISAFCallback.MsgBox; values as VB's MsgBoxResult. No member is named in src.</summary>
    Public Enum SAFMsgBoxResult
        ' OK pressed (VB MsgBoxResult.Ok).
        OK = 1
        ' Cancel pressed (VB MsgBoxResult.Cancel).
        Cancel = 2
        ' Abort pressed (VB MsgBoxResult.Abort).
        Abort = 3
        ' Retry pressed (VB MsgBoxResult.Retry).
        Retry = 4
        ' Ignore pressed (VB MsgBoxResult.Ignore).
        Ignore = 5
        ' Yes pressed (VB MsgBoxResult.Yes).
        Yes = 6
        ' No pressed (VB MsgBoxResult.No).
        No = 7
    End Enum

    ''' <summary>Action written by ISAFConnect.WriteLog.</summary>
    Public Enum LogActionEnum
        ' Record added/created (documents created or aggregated by a command). CType(1, LogActionEnum).
        LogActionAddFromExtApp = 1
        SAFLAInsert = 1
        SAF_LA_INSERT = 1
        enuSAFLogAdd = 1
        saftInput = 1
    End Enum

    ''' <summary>Direction of ISAFObject.Find. Only used as the default of the Find parameter.</summary>
    Public Enum SAFFindDirectionEnum
        ' Default: search forward from the first/current record. CType(0, ...), literal 0 and Nothing in other files.
        CPYFIND_ALL = 0
        FirstForward = 0
        Forward = 0
        NEXT_ = 0
        SAFFindDefaultDirection = 0
        SAFFindDirectionFirstRec = 0
        SAFFindFirst = 0
        SAFFindForward = 0
        SAFFind_AnyPos = 0
        SAF_FD_DOWN = 0
        SAF_fdrNone = 0
        dirFORWARD = 0
        fndDown = 0
        fsSearchNext = 0
        sdFindAny = 0
        sdFindStart = 0
        sdFirst = 0
        sffCurrent = 0
        sldForwardFind = 0
        ssSeekDown = 0
    End Enum

    ''' <summary>Kind of ISAFCallback.Notify progress notice.</summary>
    Public Enum enuSAFNotifies
        ' End of the run: progress removed/finished. CType(0, enuSAFNotifies).
        AFMT_CPY_PROGRESS_OK = 0
        Finish = 0
        enuSAFProgressEnd = 0
        SAFNEnd = 0
        saftWakeUp = 0
        SAFNotifyRemoveProgress = 0
        SAFNotifyEventEndWork = 0
        SAFNotifyStopWait = 0
        enuAfterLoop = 0
        ' Start: progress shown, vParam = number of steps. CType(2, enuSAFNotifies).
        AFMT_CPY_PROGRESS_MAX = 2
        Start = 2
        enuSAFProgress = 2
        SAFNArrow = 2
        saftSleep = 2
        SAFNotifySetProgress = 2
        SAFNotifyEventBeginWork = 2
        SAFNotifyStartWait = 2
        SAFNotifyPercentsDone = 2
        enuBeforeLoop = 2
        ' Next step; the callback's False answer cancels the run. CType(3, enuSAFNotifies).
        AFMT_CPY_PROGRESS_CREATE_NEW_DOCUMENT = 3
        Progress = 3
        enuSAFCheckTerminate = 3
        SAFNProcessEnd = 3
        saftAlive = 3
        SAFNotifyNextProgress = 3
        SAFNotifyEventNext = 3
        SAFNotifyUpdateWait = 3
        SAFNotifyNextStep = 3
        enuProgress = 3
    End Enum

    ''' <summary>Attribute of the connection (ISAFConnect.Attributes).</summary>
    Public Enum ISAFConnectAttributeEnum
        ' Report table: set to the name of the table a MakeReport has just filled (VPFlowRow, VPPassbookRow/Amount, VPTelebankRow) (value: guess).
        SAFConnectAttributeEnlistmentTable = 1
        SAFConnectAttributeLockReportTable = 1
        enuSAFCRequery = 1
    End Enum

    ''' <summary>
    ''' Constants used unqualified through "Imports Mellaria.SAF.SAFTypeLibNET.SAFConst" (VPPassbook):
    ''' a caller ID, a notice kind, index kinds and field types, so a class of typed constants rather
    ''' than one enum.
    ''' </summary>
    Public NotInheritable Class SAFConst
        Private Sub New()
        End Sub

        ' Caller ID passed to ISAFCallback.Notify/MsgBox; every other file passes 1001 at this place.
        Public Const MESSAGE_MAKEREPORT As Integer = 1001
        ' End-of-run notice (same as enuSAFNotifies 0).
        Public Const SAFNotifyFinished As enuSAFNotifies = enuSAFNotifies.Finish
        ' Primary index of the ID field.
        Public Const IndexTypePrimary As IndexTypeEnum = IndexTypeEnum.Primary
        ' Secondary index of IDSAFShortCut/IDSAFForms.
        Public Const IndexTypeSecondary As IndexTypeEnum = IndexTypeEnum.Secondary
        ' Field types, aligned with the same fields in VPInvoicesMadeOut/VPFlow (values come from SAFDataType).
        ' ID and IDxxx integer key fields.
        Public Const SAFWORDType As SAFDataType = SAFDataType.SAFInteger
        ' SYS_FLAGS.
        Public Const SAFLONGType As SAFDataType = SAFDataType.SAFByte
        ' Yes/no field (SHOWHALFANDPRINTED; VPFlow's SHOWNULLFLOWS is SAFBoolean).
        Public Const SAFBooleanType As SAFDataType = SAFDataType.SAFBoolean
        ' Date fields (DOCBEGDATE, DOCENDDATE).
        Public Const SAFDateType As SAFDataType = SAFDataType.SAFDateTime
        ' CurrencyMode, text of size 10 (a string type in every other file).
        Public Const SAFPreciseNumericType As SAFDataType = SAFDataType.SAFString
        ' Link (object) fields.
        Public Const SAFOSetType As SAFDataType = SAFDataType.SAFClass
    End Class

    ''' <summary>Modules enabled on the server (ISAFServer.Attributes).</summary>
    Public Enum SAFServerAttributeEnum
        SAFServerAttributePayments = 1
        SAFServerAttributeSalaries = 2
    End Enum

    ''' <summary>Kind of ISAFConnect.BeginTrans.</summary>
    Public Enum SAFTransactionType
        PreventBlocking = 0
        SAFWithLock = 1
    End Enum

    ''' <summary>Direction of a stored-procedure parameter (AddSPParams).</summary>
    Public Enum SAFParamTypeEnum
        enuSAFInputParam = 1
        enuSAFOutputParam = 2
    End Enum

    ''' <summary>Type of a stored-procedure parameter (AddSPParams), as the numbers the other calls pass.</summary>
    Public Enum SAFDataTypeEnum
        enuSAFLong = 3
        enuSAFString = 200
    End Enum
End Namespace


' ---------------------------------------------------------------------------------------------
' Summary of meanings (from uses in src; "guess" = not fixed by a literal or a same-place use)
'
' SQLExecuteEnum (flags):
'   default: 0. VDBalanceDoc passes CType(0), VDBank CPYSQLEXECUTE_SELF and VDCash Normal where
'     VDVoucher.Delete passes SQLSuppressErrors; enuSQLRemoteNoLog, SAFExecuteSQL and saftDefault
'     stand where VDBalanceDoc passes 0 for clean-up deletes of created documents. SAF_sqeNoCheck: guess.
'   suppress errors: 2 (SQLSuppressErrors, SQLQueryAndIgnoreErrors), a flag of its own, so that a
'     failing statement gives False (RunQuery tests a column this way, VDVoucher.UpdateTableStruc.vb).
'   non-query (no record set returned): 4 (NoRecords, SQLNonquery, SAFExecuteNonQuery, efOnlyExecute).
'   no transaction: 4 (guess). SQLExecuteNoTransaction (VPPassbook temp table) and enuSQLRemote
'     (VDVoucher.CreateVoucher.vb temp table) match VDBalanceDoc's CType(4) CREATE/DROP of its temp table.
'   in transaction/commit: 1 (CPYSQLEXECUTE_SINGLEROW; SQLCommit guess). 5 = 4 + 1 = non-query
'     in transaction (NoRecordsInTrans, CPYSQLEXECUTE_VISIBLEROWS).
'   return rows: no value in src clearly asks for rows (ExecuteSQL results are never read).
'     If one does, it is 0, the default. seNoTimeout = 8 is a guess.
' SAFRecordSetType:
'   forward-only: 4 (SAFForwardType, sldForwardOnly, SAF_REC_FORWARD_ONLY, SAFFastForwardOnly, ...).
'     It is also the type of the header opened by ID in MakeReport and of objects opened with
'     "0=1" for AddNew/Update (enuSAFStatic, SAFSBatchOptimistic, saftDynamicCursor), so the
'     stand-in must allow updates on 4.
'   read-only: 1 (SAFSReadOnly, enuSAFDynamicset, saftForwardCursor; used with .Count).
'   disconnected: 9 = 8 + 1 (Disconnected, CPYSAFRecord_ForwardOnlyOPDB_NoCount), still used with .Count.
'   dynamic: no value has this meaning in use; the "Dynamic" names line up with 1
'     (enuSAFDynamicset, ssDynamic) or 4 (saftDynamicCursor).
'   ForwardOnly/CPYSAFRecord_ForwardOnlyOPDB/ssDynamic = 1 and enuSAFForwardOnlyset = 9 are
'     guesses: in each of those files every other name has its own value.
' SAFLanguageEnum: every Translate call is Translate(key, <2>, <1>).
'   2 = first argument: source/local language of the key (names: local, BG, Forms, ObjectPropertyName).
'   1 = second argument: the language wanted (English/current, ErrorDescription, LanguageId).
'   Which one is the "kind of text" is not clear from src: the names are mixed. Only the pair (2, 1)
'   is ever passed.
' LinkAttributeEnum flags: 1 cascade delete, 2 cascade save/update, 4096 one-to-one (single linked
'   record), 8192 one-to-many (child set), 16384 lookup (many-to-one reference).
'   16384 = lookup; 4097 = one-to-one + cascade delete; 4099 = one-to-one + save + delete;
'   8192 = one-to-many; 8193 = one-to-many + cascade delete; 8195 = one-to-many + save + delete.
'   Guesses: where a file names a child set with two or three words, the word other than the
'   one-to-many one is cascade delete (1) or cascade save (2); erProperty = 0.
' ---------------------------------------------------------------------------------------------
