' Stand-in for the SAF framework's type library (the SAF application server cannot be had).
' It holds the interfaces and enums that the business objects in src/ call, and no more.
' Enum members that play one role under several spellings share one value.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFObject
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        ReadOnly Property SAFType() As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count() As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FIND_NEXT) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty() As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields() As ISAFFields
        Default Property Field(ByVal pIndex As String) As Object
        Property Order() As String
        Property Filter() As String
        Property Query() As String
        ReadOnly Property BOF() As Boolean
        ReadOnly Property EOF() As Boolean
        ReadOnly Property IsValid() As Boolean
        Property Bookmark() As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag() As Object
        Property SAFConnect() As ISAFConnect
        Property Parent() As ISAFObject
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent() As ISAFServer
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(ByVal sql As String, Optional ByVal options As Object = Nothing) As Object
        Function Execute(ByVal name As String, Optional ByVal params As ISAFParams = Nothing) As Object
        Function GetOption(ByVal userID As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object
        Function GetUserOption(ByVal userID As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object
        Function GetAudit(ByVal userID As Object, ByVal section As String, ByVal objType As String, Optional ByVal defaultValue As Object = 0, Optional ByVal level As Object = Nothing) As Object
        Function WriteLog(ByVal action As LogActionEnum, ByVal objType As String, ByVal recID As Object, ByVal description As String, ByVal name As Object, Optional ByVal docDate As Object = Nothing) As Boolean
        ReadOnly Property UserID() As Integer
        ReadOnly Property DBType() As DBTypeEnum
        Sub BeginTrans(Optional ByVal type As SAFTransactionType = SAFTransactionType.SAFTransactionReadCommitted)
        Sub CommitTrans()
        Sub Rollback()
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(ByVal field As ISAFField)
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Item(ByVal index As Object) As ISAFField
    End Interface

    Public Interface ISAFField
        Property Name() As String
        Property FType() As SAFDataType
        Property Size() As Integer
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean
        Property IndexType() As IndexTypeEnum
        Property LinkObject() As String
        Property LinkAttributes() As LinkAttributeEnum
        Property LinkQuery() As String
        ReadOnly Property LinkProperty() As ISAFProperty
        Property DefaultValue() As Object
    End Interface

    Public Interface ISAFProperty
        Property Name() As String
        Property Value() As Object
    End Interface

    Public Interface ISAFCallback
        Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object
        Function MsgBox(Optional ByVal callerID As Integer = 0, Optional ByVal Prompt As String = "", Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult
        Function Notify(Optional ByVal callerID As Integer = 0, Optional ByVal eNotify As enuSAFNotifies = 0, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean
        Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOKCancel, Optional ByVal Title As String = "") As Boolean
        Function AfterUpdate(ByRef Params As ISAFParams) As Object
    End Interface

    ''' <summary>Field types. The hundreds give the kind of value: 1 integer, 2 number, 3 text,
    ''' 4 date, 5 yes/no, 6 GUID, 7 linked object, 8 memo.</summary>
    Public Enum SAFDataType
        sfcLong = 100 : sfcInt = 100 : ISAF_FIELD_Integer = 100 : ISAF_FIELD_Long = 100 : SAFInteger = 100 : SAFDWord = 100
        SAFInt32 = 100 : sdtLong = 100 : sdtByte = 100
        SAFCurrency = 200 : SAFDouble = 200 : SAFPercent = 200 : sdtCurrency = 200 : sdtDouble = 200
        sfcstring = 300 : ISAF_FIELD_String = 300 : SAFString = 300 : sdtVarChar = 300
        sfcDateTime = 400 : ISAF_FIELD_DateTime = 400 : SAFDateTime = 400 : sdtDate = 400
        SAFBoolean = 500
        SAFGUID = 600
        Obj = 700 : sdtObject = 700
        SAFText = 800 : sdtBlob = 800
        FTypeInteger = 100 : FTypeLong = 100 : sdSAFINTEGER = 100 : sdSAFFLAGS = 100 : [Double] = 100 : [Integer] = 100 : FTypeCurrency = 200 : sdSAFNUMERIC = 200 : [Currency] = 200 : sdSAFSTRING = 300 : [String] = 300 : sdSAFTIMESTAMP = 400 : FTypeObject = 700 : sdSAFOBJECT = 700 : LinkObject = 700 : sdSAFMEMO = 800
        adBigInt = 100 : adSmallInt = 100 : SAFLong = 100 : adNumeric = 200 : adDBMoney = 200 : adDBTimeStamp = 400 : SAFDate = 400 : adInteger = 100 : SAFObject = 700
        saftInteger = 100 : saftSmallInt = 100 : saftMoney = 200 : saftFloat = 200 : saftDecimal = 200 : saftString = 300 : saftTime = 400 : saftBoolean = 500 : saftGUID = 600 : saftClass = 700 : saftMemo = 800
        adULInteger = 100 : adDouble = 200 : adSingle = 200 : adTotalXCurrency = 200 : adVarWChar = 300 : adDate = 400 : adBoolean = 500 : adGUID = 600 : adObject = 700 : adLongVarWChar = 800
        sdtInteger = 100 : sdtSmallInt = 100 : sdtDecFloat = 200 : sdtFloat = 200 : sdtString = 300 : sdtBoolean = 500 : sdtGuid = 600 : sdtLink = 700 : sdtMemo = 800
        Int = 100 : Bool = 100 : Curr = 200 : Money = 200 : Float = 200 : Text = 300 : TimeStamp = 400 : [Boolean] = 500 : GUID = 600 : Frame = 700 : Text_Unlimited = 800
        Number = 100 : mlng = 100 : bBOOL = 100 : mCurr = 200 : mDbl = 200 : mPercent = 200 : msStr = 300 : mStr = 300 : msDate = 400 : mGUID = 600 : mobj = 700
        DataType_Int = 100 : DataType_Long = 100 : DataType_Flags = 100 : SAFInt = 100 : sadtInteger = 100 : sadtWord = 100 : dbInteger = 100 : dbLong = 100 : DataType_Double = 200 : SAF_Number = 200 : adCurrency = 200 : sCls_Curr = 200 : sCls_Numeric = 200 : DataType_Text = 300 : sadtText = 300 : dbText = 300 : sdtStringCB = 300 : sadtParameter = 300 : sadtVariant = 300 : DataType_DateTime = 400 : sadtDate = 400 : dbDate = 400 : DataType_Boolean = 500 : SAFBool = 500 : sadtBoolean = 500 : dbBoolean = 500 : sCls_Bool = 500 : DataType_ObjectLink = 700 : adIDispatch = 700 : sCls_Object = 700 : SAFMemo = 800 : dbMemo = 800
    End Enum

    Public Enum ISAFFieldAttributeEnum
        sfcfldNoUpdate = 1 : ISAF_FA_UNIQUE = 1 : SAFAutoincrementField = 1 : SAFAutoInc = 1 : sfaAutoIncrement = 1
        sfcfldNoDisplay = 2 : ISAF_FA_CASESENSITIVE = 2 : SAFReadOnly = 2 : sfaKey = 2
        sfcfldSysInternalUse = 3 : ISAF_FA_SYSTEM = 3 : SAFSys = 3 : SAFIsSystem = 3
        sfcfldMustHaveValue = 4 : ISAF_FA_MUSTENTER = 4 : SAFMandatory = 4 : SAFNotNull = 4 : sfaRequired = 4
        ISAF_FA_SHOWNULL = 5 : sfaNullable = 5
        SAFIsAggregate = 6 : SAFIsAggregateKey = 7 : SAFIsCached = 8 : SAFIsSHD = 9 : SAFTransparent = 10 : sfaUpdatable = 11
        FieldAttributeKey = 21 : FieldAttributeRequired = 22 : FieldAttributeComputed = 23 : FieldAttributeNotNull = 24 : sdSAFFldPrimary = 25 : sdSAFFldCannotModify = 26 : sdSAFFldRequired = 27 : sdSAFFldNoTransfer = 28 : sdSAFFldNotNull = 29 : BrowseOnly = 30 : Mandatory = 31 : [ReadOnly] = 32 : CascadeUpdate = 33
        Required = 40 : Indexed = 41 : ForeignKey = 42 : SAFIsPrimary = 43 : SAFRequired = 44 : SAFCopy = 45 : SAFIsForeign = 46
        safoNotForEdit = 50 : safoSystem = 51 : saifNoDSDesign = 52 : safoNotEmpty = 53 : safoNotSaveable = 54 : safoNotNull = 55 : safoLinkField = 56
        saUpdateKey = 60 : saSysField = 61 : saVisible = 62 : saEditable = 63 : saDispOnly = 64 : saCalculatedKey = 65 : saLinkField = 66
        ISAFField_AttributeEnum_Mandatory = 70 : ISAFField_AttributeEnum_FixedNumbersSet = 71 : ISAFField_AttributeEnum_Deletable = 72 : ISAFField_AttributeEnum_IgnoreDefault = 73 : ISAFField_AttributeEnum_AllowNull = 74 : ISAFField_AttributeEnum_ReadOnly = 75 : ISAFField_AttributeEnum_PartOfLink = 76
        SAFFieldSystem = 80 : SAFFieldIsData = 81 : SAFFieldNotNULL = 82 : SAFFieldNullable = 83 : SAFFieldTracking = 84 : SAFFieldImmutable = 85 : SAFFieldFrameData = 86
        Unique = 90 : Statistic = 91 : Searchable = 92 : VDCalculated = 93
        FieldAttrib_Mandatory = 100 : FieldAttrib_NoSearch = 101 : FieldAttrib_ReadOnly = 102 : FieldAttrib_ToUpdate = 103 : FieldAttrib_Visible = 104 : Field_ForeignKey = 105 : Field_KeyProperty = 106 : Field_Required = 107 : Field_Update = 108 : Field_Visible = 109 : SAFEditable = 110 : SAFEmptyValue = 111 : SAFFieldHidden = 112 : SAFFieldIsKey = 113 : SAFFieldPersistStore = 114 : SAFFieldReadOnly = 115 : SAFFieldRequired = 116 : SAFFieldReserved = 117 : SAFFieldSubTotal = 118 : SAFIDField = 119 : SAFLinkToTable = 120 : SAFMustLookup = 121 : SAFNoAudit = 122 : SAFNoBrowse = 123 : SAFNotNullValue = 124 : SAF_FIELDCLUSTERED = 125 : SAF_FIELDPRIMARY = 126 : SAF_FIELDSAVECHANGED = 127 : SAF_FIELDSAVEDEFAULT = 128 : sCls_Key = 129 : sCls_NotNull = 130 : sCls_ReadOnly = 131 : sCls_Unique = 132 : safFAIsNull = 133 : safFANoCase = 134 : safFANoDupes = 135 : safFANullable = 136 : safFAPrimaryKey = 137 : safaArray = 138 : safaKey = 139 : safaMultiSelect = 140 : safaReadOnly = 141 : safaRequired = 142
    End Enum

    Public Enum IndexTypeEnum
        sfcindexUnique = 1 : ISAF_IDX_Ascending = 1 : IndexUnique = 1 : sitPrimary = 1
        sfcindexFast = 2 : ISAF_IDX_NonUnique = 2 : Index = 2 : SAFIndex = 2 : sitIndexed = 2
        SAFIndex2 = 3
        IndexTypePrimaryKey = 1 : sdSAFINDEXPRIMARY = 1 : sdSAFINDEXUNIQUE = 1 : Increasing = 1 : IndexTypePrimary = 2 : sdSAFINDEXREL = 2 : Normal = 2
        CLUSTERED = 1 : SAFUniqueIndex = 1 : NONCLUSTERED = 2 : SAFNormalIndex = 2
        saixUnique = 1 : saixIndex = 2
        saUniqueIndexType = 1 : saNonClusteredIndexType = 2
        sdtIndex = 2 : sdtFKIndex = 2
        SAFIdxUnique = 1 : SAFIdxObjKey = 2
        keyNormal = 2
        Index_Primary = 1 : SAFIXPrimaryKey = 1 : SAFIndexUnique = 1 : SAFUnique = 1 : SAF_ASCENDING_UNIQUE_INDEX = 1 : sCls_Primary = 1 : safITPrimary = 1 : safITUnique = 1 : Index_Secundary = 2 : MULTIPLE_IX = 2 : SAFIXForeignKey = 2 : SAFIndexDuplicates = 2 : SAFIndexForeignKey = 2 : SAF_ASCENDING_INDEX = 2 : SINGLE_IX = 2 : sCls_Index = 2 : safEqFields = 2 : SAFIndexNoIndex = 0
    End Enum

    Public Enum LinkAttributeEnum As Long
        None = 0 : laDefault = 0
        oneToOne = 1 : ManyToOne = 2 : Aggregate = 4 : cascadeDelete = 8 : noCascadeDelete = 16 : SAFGenerateIndex = 32 : SAFBigCSV = 64
        laUpdate = 128 : laOneCollection = 256 : laDelete = 8 : laAddNew = 1024
        LinkAttributeEnforceIntegrity = 2048 : sdSAFLinkRecords = 4096 : sdSAFLinkMany = 8192 : sdSAFLinkFields = 16384 : LinkFieldMustExist = 32768
        CASCADEORDER = 65536 : SAFSystemLinkMask = 131072
        saflkDeleteCascade = 8 : saflkOneToOne = 262144 : saflkOneToMany = 524288 : saflkReadOnly = 1048576 : saflkRecursive = 2097152
        saDelNone = 0 : saOutgoing = 4194304 : saAllowSimpleCopy = 8388608 : saOneToOne = 16777216 : saOutgoingGroup = 8 : saHasVirtualChild = 67108864 : saIncoming = 134217728
        sdtReadOnly = 268435456 : sdtChildExists = 8 : sdtOnEntry = 1073741824 : sdtFixedNumbersSet = 4096 : sdtLinkWithLogin = 8192 : sdtFKOnEntry = 16384
        SAFLinkForObjectAlias = 2147483648 : SAFLinkForRelationDown = 8 : SAFLinkOneToMany = 8589934592 : SAFLinkFrameForRelationDown = 17179869184 : SAFLinkForRelation = 34359738368
        OneToMany = 137438953472 : OneToOneReadOnly = 274877906944 : OneToManyReadOnly = 549755813888 : Dependant = 8 : AutoLink = 2199023255552 : NoCascade = 4398046511104
        Link_IgnoredForUpdate = 8796093022208 : SAFCascadeUpdate = 17592186044416 : SAFCollection = 35184372088832 : SAFConnectionRequired = 70368744177664 : SAFIsCollection = 140737488355328 : SAFIsMember = 281474976710656 : SAFLinkClustered = 562949953421312 : SAFLinkPrimary = 1125899906842624 : SAFLinkRecordSet = 2251799813685248 : SAFLookupOnly = 4503599627370496 : SAFNoLookup = 9007199254740992 : SAFRestrictDelete = 18014398509481984 : SAFRestrictUpdate = 36028797018963968 : SAFRuleCascade = 72057594037927936 : SAF_DOALL = 144115188075855872 : SAF_LINKATTR_HARD = 288230376151711744 : sCls_Parent = 576460752303423488 : safLATCreateMode = 1152921504606846976 : safLATOneToMany = 2305843009213693952 : safLATOneToOne = 4611686018427387904 : samLocal = 65536 : samServer = 131072 : samTable = 262144
    End Enum

    ''' <summary>Object attributes. Roles (values as PDReceiptD writes them): 55 index definitions,
    ''' 39 referring tables, 37 last error, 7 set before a dotted field write, 12 cleared on a failed
    ''' save, 8 the current record is new, 10 and 11 two that the classes answer False.</summary>
    Public Enum ISAFObjectAttributeEnum
        sfcTableUserDefinedINFO = 55 : ISAF_OA_DEFAULTINDEXFIELDS = 55 : saUniqueClause = 55 : SAFOBJECT_CLUSTERING = 55 : oaClusteredIndexes = 55
        sfcTableUserDefinedGROUP_ACCESS_RIGHT = 39 : ISAF_OA_BINDINGRELATIONS = 39 : saInverseChkField = 39 : SAFOBJECT_RULES = 39 : oaCascadeDelete = 39
        sfcLastErrorDescription = 37 : ISAF_OA_DESCRIPTION = 37 : ISAF_OA_ERRORDESCRIPTION = 37 : saErrorDescription = 37 : SAFOBJECT_LASTERROR = 37 : oaErrorDescription = 37
        sfcObjFlattenFields = 7 : ISAF_OA_FIELDMODE = 7 : saDoNotUpdateParams = 7 : SAFOBJECT_AUTOEXPAND = 7 : oaUpdatable = 7
        sfcCanAddNew = 12 : saJustErrorDescription = 12 : saIsModified = 12 : oaDeleteable = 12
        saIsNew = 8
        sfcObjMustHaveValue = 10 : ISAF_OA_HASERROR = 10 : saPersistent = 10 : SAFOBJECT_READONLY = 10 : oaPrintable = 10
        sfcObjCreateRecord = 11 : ISAF_OA_CHECKDEPENDFIELDS = 11 : saWithLog = 11 : SAFOBJECT_REQUERYFAILEDREC = 11 : oaSecurityUpdatable = 11
        SAFCustomModule = 101 : SAFSQLQuery = 102 : SAFOBJECT_TABLEID = 103 : oaMaxResultSetLimit = 104
        oaMoveNext = 201 : oaMovePrevious = 202 : oaMoveable = 203
        sfcobjModal = 3077 : ISAF_OA_INTERNALVERSION = 3075 : saAccessType = 3076
        ObjectAttributeJoinStruc = 55 : sdSAFAttrIndexes = 55 : SAFFilterParams = 55 : sdSAFAttrDependents = 39 : ObjectAttributeErrorDescription = 37 : sdSAFAttrError = 37 : ErrorDescription = 37 : ObjectAttributeForceSetting = 7 : sdSAFAttrForceRec = 7 : IncludeLinkedObjects = 7 : sdSAFAttrSuccess = 12 : ObjectAttributeChangingEF = 10 : sdSAFAttrCalculated = 10 : InView = 10 : ObjectAttributeChangingFF = 11 : sdSAFAttrCalcFields = 11 : AllowNull = 11 : sdSAFAttrErrorNo = 301 : ObjectState = 302
        OBJECT_INDEX_DEFS = 55 : SAFPrimaryKeyProperty = 55 : OBJECT_LAST_ERROR = 37 : SAF_OBJ_UPDATABLE_CHILDREN = 7 : SAFDirtyLocalFields = 7 : OBJECT_ATTRIBUTES = 10 : SAFIsTree = 10 : OBJECT_LOADED = 11 : SAFHasMembers = 11 : OBJECT_DEFAULT_ORDER = 303 : OBJECT_SYSTEM = 304 : SAFNumericKey = 305
        safoajPersonalizationDefaultQuery = 55 : saoaAuditColumns = 39 : safoaErrorInfoText = 37 : safoaLinkedFieldChanged = 7 : safoaDuringFieldsAssignment = 12 : safoaIsNewRec = 8 : saoaReadOnly = 10 : saoaWriteOnFetch = 11 : saoaObjectSaveMask = 306 : safoajRefDoc = 307
        av_ErrorDescription = 37 : SaveErrMsg = 37 : sc_NewRecord = 8 : sc_FirstRecord = 309 : saAllownodisc = 310 : saLazyload = 311 : saClustercount = 312 : saObjectViewName = 313 : saObjectViewSelect = 314
        SAFObjectAttribute_LinkParams = 55 : SAFObjectAttribute_DetailsObjects = 39 : SAFErrorDescription = 37 : SAFObjectAttribute_Error = 37 : SAFObjectAttribute_Autoload = 7 : SAFNewRecord = 12 : SAFNewObject = 8 : SAFObjectAttribute_AutoIncrement = 10 : SAFObjectAttribute_FlowAutoInc = 11 : SAFObjectAttribute_AccessLevel = 315 : oaReleaseObject = 316 : ISAFObject_ObjectAttribute_HistoryObject = 317 : ISAFObject_ObjectAttribute_Properties = 318
        sfaObjectAttrErrorsDescription = 37 : AttrObjectError = 37 : sfaObjectAttrAddNew = 8 : sfaObjectAttrDirty = 12 : AttrTOData = 39 : AttrAllowPathFields = 7 : AttrDefaultFieldsCreated = 10 : AttrBackupData = 11 : AttrLoadByDefault = 319 : AttrSAFClassID = 320 : SAFObjIsBased = 321
        SAFObjectAttributeEnumClustered = 55 : SAFObjectAttributeEnumCascadeRelations = 39 : SAFObjectAttributeEnumErrorDescription = 37 : SAFObjectAttributeEnumAttrModified = 7 : SAFIsDirty = 12 : SAFHasChanged = 322 : SAFObjectAttributeEnumAttrGround = 10 : SAFObjectAttributeEnumAttrNoChangeStructure = 11 : SAFObjectAttributeEnumTransactionMask = 323 : MainTable = 101 : SQLJoin = 102
        Object_ClusterInfo = 55 : SAFObjectAttributeIndexes = 55 : SAFAttributesEx = 55 : SAFObject_AttribGetClusteredSet = 55 : sfaClusteredFields = 55 : SAFObjectInitParams = 55 : SAFParams = 55 : sCls_Param = 55 : SAFObjectAttributeChildObjects = 39 : SAFSubRecordsList = 39 : SAF_RELATEDMEMBERS = 39 : sfaDetailsArray = 39 : SAFObjectObjectLinks = 39 : Object_ErrorDescription = 37 : SAFObjectAttributeError = 37 : SAFObjectErrorDescription = 37 : SAFObjectLastError = 37 : SAFObject_AttribLastError = 37 : SAF_ERRORDESCRIPTION = 37 : sCls_ErrorDescription = 37 : sfaErrorDescription = 37 : Object_Modified = 7 : SAFObjectIsLink = 7 : SAFObjectAttributeIsMultiField = 7 : SAFObject_AttribGettingFieldNames = 7 : SAF_FIELDSALL = 7 : SAFObjectDeepAssignPath = 7 : sCls_ChangeParent = 7 : SAFUseFullName = 7 : sfaForceRefresh = 7 : SAFObjectAutoCreateField = 0 : sCls_IsNew = 8 : sCls_IsDirty = 10 : SAFObjectIsNew = 10 : SAFObjectEdit = 11 : Object_OptimisticLock = 10 : Object_QuerySync = 11 : Object_SAFSuperType = 324 : SAFObjectStructureFlags = 325 : SAFObjectAttributeUseCursor = 10 : SAFObjectAttributeUseBookmarks = 11 : SAFObjectAttributeCursorType = 326 : SAFCreateUnexiting = 10 : SAFUseRefObject = 11 : SAFFieldList = 327 : SAFObject_AttribBinary = 10 : SAFObject_AttribSynchronize = 11 : SAFObject_AttribAccessLevel = 328 : SAF_FIELDPARENTFILTER = 10 : SAF_FIELDFILTERMASTER = 11 : SAFObjectDeleted = 10 : SAFObjectCalculate = 11 : SAFObjectFlags = 329 : SAFIsProxy = 10 : SAFIsPrimitive = 11 : sfaReadOnly = 10 : sfaListAllowPage = 11 : sfaDefaultListStyle = 330
    End Enum

    Public Enum SAFFindDirectionEnum
        FIND_NEXT = 0 : sfdNext = 0 : SAFFindDown = 0 : Find_First = 0 : FIND_FORWARD = 0 : SAFFindDirectionNext = 0 : SAFFindForward = 0 : sCls_Next = 0 : SAFFirst = 0 : saxFindFirstBased = 0 : sdSAFFindDirectionDown = 0 : FindDirectionNext = 0 : sfcfindBiDirectional = 0 : ISAF_FIND_NEXT = 0 : SAFFindDirectionNone = 0
    End Enum

    Public Enum SQLExecuteEnum
        SQLExecuteNoRecords = 1 : SQLExecute_Default = 0 : SQLExecute_NoDTCConnect = 2 : soUpdate = 4 : sqlRefreshViewColumns = 8
        OBJECT_FLAG_USER_TABLE = 16
        sqlexeCommand = 32 : sqlSilentExec = 64
        cdExecNoRecords = 1 : SAFExecChange = 128 : SQLExecDirect = 256 : SQLExecNoResult = 1
        SQLExecuteSP = 512 : DoNotLog = 1024 : CheckInstead = 2048 : SAFSQLFireTriggers = 4096
        SQL_SIMPLE = 0 : Standard = 0 : NoRecords = 1 : SQLEXECUTE_RUN_EXEC_SQL = 256
        SQLExecuteDefault = 0 : enmExecuteNoRecords = 1 : SQLExecuteRunOnLocalServer = 8192
        sqlExecuteStandard = 0 : SQLLocalConnection = 0 : sqlExecuteIgnoreErrors = 16384 : sqlExecuteLongQuery = 32768 : sqlReturnRowsCount = 65536 : sqlRowsCount = 65536
    End Enum

    Public Enum DBTypeEnum
        DBType_SQLServer = 1 : DBTypeANSI = 2
        DBTypeVIEW = 1
        saftMSQL = 1
        MSSQL = 1
        SAFDBTypeSQLServer = 1
        dbSQLServer = 1
    End Enum

    Public Enum SAFLanguageEnum
        sfclngUser = 1 : ISAF_LAN_EN = 1 : slCurrent = 1
        sfclngDefault = 2 : ISAF_LAN_LC = 2 : slInternational = 2
        Italian = 3 : Spanish = 4
        Slovak = 5 : Czech = 6
        saflgMTLocalized = 7
        safNatLang = 1 : safInterfaceLang = 2
        laNative = 1 : laForeign = 2
        UserLanguage = 1 : SAF_LANG_USER = 1 : DatabaseLanguage = 2 : SAF_LANG_DEFAULT = 2 : sfaEnglish = 8 : sfaCroatian = 9
        enuTranslate = 1 : SAFDatabase = 2 : SAFLanguageFrench = 1 : SAFLanguageDutch = 2 : enmLangLocal = 1 : enmLangEnglish = 2 : SAFLanguageDB = 1 : SAFLanguageEXE = 2
        English = 2 : enuSAFLanguageEnglish = 2 : slConnectionUILng = 1 : slSystem = 2
    End Enum

    Public Enum LogActionEnum
        UDPATE = 2 : LogAction_DealStateChanged = 3
        saflgaChangeDoc = 4
        SAFAIUpdate = 2 : logUpdate = 2
        SAFLogAction_Update = 2
        Updated = 2
    End Enum

    Public Enum SAFRecordSetType
        saftStatic = 1 : saRSReadOnly = 1 : srtObject = 2 : SAFRecordSet_ForwardOnly = 3 : SAFRecordSet_Information = 1 : SAFRecordSet_DbBrowser = 1 : sdtDynamicReadOnly = 1
        saftDynamic = 4 : saftForwardOnly = 3
        rsForwardOnly = 3 : safrsForward = 3 : SAFForwardCursor = 3 : SAFForwardSingleCursor = 3 : safrsDynamic = 4 : SAFRecordSetUpdatable = 4
        SAFSnapshot = 1 : SAFStatic = 1 : AsReadOnly = 1 : SAFForwardOnlyTypeSnapshot = 3 : AsForwardOnly = 3 : SAFDynamic = 4 : AsReadWrite = 4 : SAFDynasetTypeSmallDynaset = 4 : AsClientCursor = 8
        rsSQLSelect = 1 : ForwardOnly = 3 : Dynamic = 4 : rsSQLOpenDynamic = 4
        SAFServerCursor = 4 : enmObject = 4 : SAFOpenDynamic = 4 : enmRecordSet = 3 : SAFOpenForwardOnly = 3
        Table = 4 : SAFForwardOnly = 3 : dbOpenForwardOnly = 3 : sstReportCursor = 3
    End Enum

    Public Enum SAFMsgBoxResult
        OK = 1 : Cancel = 2
        safNo = 7
        MsgYes = 6 : mbbrNo = 7
    End Enum

    Public Enum SAFMsgBoxStyle
        MsgBoxOK = 0 : MsgBoxOKCancel = 1
        saflInformation = 64 : saflOkCancel = 1
        saflExclamation = 48
        MsgBoxOKOnly = 0 : safYesNo = 4 : safQuestion = 32 : MsgBoxExclamation = 48 : SAFMsgBoxExclamation = 48 : safExclamation = 48 : safInformation = 64 : safDefaultButton2 = 256
        MsgYesNo = 4 : mbbstNoYes = 4 : MsgQuestion = 32 : mbbstError = 16 : mbbstInfo = 64
        OKCancel = 1 : Exclamation = 48 : SAF_MB_ICONINFORMATION = 64
        SAFMsgBoxOkOnly = 0 : enmMsgBoxOkOnly = 0
        sasExclamation = 48
    End Enum

    Public Enum enuSAFNotifies
        Notifies_StartProgress = 1 : saflNotifyProgress = 2 : Notifies_Progress = 2 : Notifies_EndProgress = 3
        saflNotifyOpenProgressBar = 1 : saflNotifyComplete = 3
        SAFProgresStart = 1 : SAFNotifyPrepare = 1 : SAFNotifyStep = 2 : SAFProgresEnd = 3 : SAFNotifyOK = 3 : SAFSheetNamModified = 4
        SAFNotify_NotifyProgress = 2 : SAFNotify_PauseProgress = 5 : SAFNotify_FinishProgress = 3
        SAFNotifyErrors = 6 : SAFClearStatus = 7 : SAFHideStatus = 8
        SAFStartOperation = 1 : enmNotifyStartIndeterminate = 1 : SAFNotifiesMsgText_Initiate = 1 : SAFStartInit = 2 : enmNotifyStopIndeterminate = 2 : SAFNotifiesMsgText_Update = 2 : SAFEndOperation = 3 : enmNotifyAlarm = 3 : SAFNotifiesMsgText_Terminate = 3
        SAFPBSetCount = 1 : sarInit = 1 : SAFPBIncrement = 2 : sarUpdateProgress = 2 : SAFPBExit = 3 : sarTerminate = 3
    End Enum

    Public Enum ISAFConnectAttributeEnum
        SAFCallBack = 1 : SAFDeleteMode = 4
        SAFSetLastTmpTable = 2 : sacaRegisterTable = 3
    End Enum

    Public Enum SAFTransactionType
        SAFTransactionReadCommitted = 0 : SAFTransactionSerializable = 1
    End Enum

    Public Enum SAFFormIDEnum
        SAF_DPInventoryB_Form = 1001
    End Enum

    Public Enum ISAFBuildFlagEnum
        SAFBuildFullStruc = 1 : SAFBuildFullUpgrade = 2 : SAFRefreshFullContent = 4
    End Enum

    Public Enum SAFLinkedObjectAttributeEnum
        SAFCreateUnexiting = 10 : SAFUseRefObject = 11 : SAFUseObjectFields = 0 : SAFErrorDescription = 37
    End Enum

    Public Enum enuAuditOperations
        auditAddOnImp = 4
    End Enum

    Public Enum SAFErrorEnum
        saDeleteFailure = -2147220892
    End Enum

    ''' <summary>The framework's constants: names of fields and objects, modules, translation.</summary>
    Public Module SAFConstants
        ''' <summary>The modules the server's attributes say are enabled.</summary>
        Public Const saSAFDoc As String = "SAFDoc"
        Public Const saSAFDocBl As String = "SAFDocBl"
        ''' <summary>Translation context and language.</summary>
        Public Const SAF_CTX_TEXT As Integer = 1
        Public Const SAF_LNG_DEFAULT As Integer = 0
        Public Const NOTIFY_ROUTINESTART As enuSAFNotifies = enuSAFNotifies.SAFStartOperation
        Public Const NOTIFY_ROUTINEPROGRESS As enuSAFNotifies = enuSAFNotifies.SAFStartInit
        Public Const NOTIFY_ROUTINEEND As enuSAFNotifies = enuSAFNotifies.SAFEndOperation
        Public Const SAFNotifyEnum_StartObject As enuSAFNotifies = enuSAFNotifies.SAFStartOperation
        Public Const SAFNotifyEnum_Processed As enuSAFNotifies = enuSAFNotifies.SAFStartInit
        Public Const SAFNotifyEnum_Ended As enuSAFNotifies = enuSAFNotifies.SAFEndOperation
        Public Const SAFSQLExecuteEnum_Flush As SQLExecuteEnum = SQLExecuteEnum.SQLExecuteDefault
        Public Const SAFDBTypeEnum_ANSI As DBTypeEnum = DBTypeEnum.DBTypeANSI
        Public Const SAFConnectAttributeEnum_DeleteMode As ISAFConnectAttributeEnum = ISAFConnectAttributeEnum.SAFDeleteMode
        Public Const SAFMsgBoxStyleEnum_Error As SAFMsgBoxStyle = SAFMsgBoxStyle.mbbstError
        Public Const SAFLanguageEnum_USA As SAFLanguageEnum = SAFLanguageEnum.English
        Public Const SAFLanguageEnum_current As SAFLanguageEnum = SAFLanguageEnum.slCurrent
        Public Const SAF_ID As String = "ID"
        Public Const SAFModuleL_DDMOVEMENT As String = "L_DDMOVEMENT"
        Public Const SAFObjBDBOOKINGORDER As String = "BDBOOKINGO"
        Public Const SAFObjBBOOKING As String = "BBOOKING"
        Public Const SAFObjBTBOOKING As String = "BTBOOKING"
        Public Const SAFObjDRSTORE As String = "DRSTORE"
        Public Const SAFObjEREMPLOYEE As String = "EREMPLOYEE"
        Public Const SAFObjGAREGISTER1 As String = "GAREGISTER1"
        Public Const SAFObjGAREGISTER2 As String = "GAREGISTER2"
        Public Const SAFObjGAREGISTER3 As String = "GAREGISTER3"
        Public Const SAFObjGAREGISTER4 As String = "GAREGISTER4"
        Public Const SAFObjGAREGISTER5 As String = "GAREGISTER5"
        Public Const SAFObjGBREGISTER1 As String = "GBREGISTER1"
        Public Const SAFObjGBREGISTER2 As String = "GBREGISTER2"
        Public Const SAFObjGBREGISTER3 As String = "GBREGISTER3"
        Public Const SAFObjGBREGISTER4 As String = "GBREGISTER4"
        Public Const SAFObjGBREGISTER5 As String = "GBREGISTER5"
        Public Const SAFObjGDCONTRACT As String = "GDCONTRACT"
        Public Const SAFObjGDDRAFT As String = "GDDRAFT"
        Public Const SAFObjGDOCREL As String = "GDOCREL"
        Public Const SAFObjGDOCUMENT As String = "GDOCUMENT"
        Public Const SAFObjGRBANKACCOUNT As String = "GRBANKACCOUNT"
        Public Const SAFObjGRCOMPANY As String = "GRCOMPANY"
        Public Const SAFObjGRCURRENCY As String = "GRCURRENCY"
        Public Const SAFObjGRDEPARTMENT As String = "GRDEPARTMENT"
        Public Const SAFObjGRDOCSERIES As String = "GRDOCSERIES"
        Public Const SAFObjGRDOCTYPE As String = "GRDOCTYPE"
        Public Const SAFObjGRPROJECT As String = "GRPROJECT"
        Public Const SAFObjGRTAX As String = "GRTAX"
        Public Const SAFObjPDORDER As String = "PDORDER"
        Public Const SAFObjSAFBTRANSACTION As String = "SAFBTRANSACTION"
        Public Const SAFObjSAFUSER As String = "SAFUSER"
        Public Const SAFObjVDVOUCHERROW As String = "VDVOUCHERROW"
        Public Const SafObjBRACCOUNT As String = "BRACCOUNT"
        Public Const SafObjDDSTOREDROW As String = "DDSTOREDROW"
        Public Const SafObjGDTAX As String = "GDTAX"
        Public Const SafObjGRCOMMENT As String = "GRCOMMENT"
        Public Const SafObjSAFFILE As String = "SAFFILE"
        Public Const SafObjSAFNOTEROW As String = "SAFNOTEROW"
        Public Const _APPROXDIFFERENCE As String = "APPROXDIFFERENCE"
        Public Const _APPROXDIFFERENCEBASE As String = "APPROXDIFFERENCEBASE"
        Public Const _APPROXDIFFERENCEREF As String = "APPROXDIFFERENCEREF"
        Public Const _BDBOOKINGORDER As String = "BDBOOKINGORDER"
        Public Const _BOOKSTATE As String = "BOOKSTATE"
        Public Const _BRACCOUNT As String = "BRACCOUNT"
        Public Const _DDSTOREDROW As String = "DDSTOREDROW"
        Public Const _DEALDATE As String = "DEALDATE"
        Public Const _DEALSTATE As String = "DEALSTATE"
        Public Const _DESCRIPTION As String = "DESCRIPTION"
        Public Const _DESCRIPTION2 As String = "DESCRIPTION2"
        Public Const _DOC1DRAFT As String = "DOC1DRAFT"
        Public Const _DOC2DRAFT As String = "DOC2DRAFT"
        Public Const _DOCDATE As String = "DOCDATE"
        Public Const _DOCDDSDROW As String = "DOCDDSDROW"
        Public Const _DOCGUID As String = "DOCGUID"
        Public Const _DOCNAME As String = "DOCNAME"
        Public Const _DOCNO As String = "DOCNO"
        Public Const _DOCSTATE As String = "DOCSTATE"
        Public Const _DRSTORE As String = "DRSTORE"
        Public Const _EREMPLOYEE As String = "EREMPLOYEE"
        Public Const _EXCHANGERATE As String = "EXCHANGERATE"
        Public Const _EXCHANGERATEREF As String = "EXCHANGERATEREF"
        Public Const _EXPLANATION As String = "EXPLANATION"
        Public Const _EXTERNALID As String = "EXTERNALID"
        Public Const _FILESOURCE As String = "FILESOURCE"
        Public Const _GAREGISTER1 As String = "GAREGISTER1"
        Public Const _GAREGISTER2 As String = "GAREGISTER2"
        Public Const _GAREGISTER3 As String = "GAREGISTER3"
        Public Const _GAREGISTER4 As String = "GAREGISTER4"
        Public Const _GAREGISTER5 As String = "GAREGISTER5"
        Public Const _GBREGISTER1 As String = "GBREGISTER1"
        Public Const _GBREGISTER2 As String = "GBREGISTER2"
        Public Const _GBREGISTER3 As String = "GBREGISTER3"
        Public Const _GBREGISTER4 As String = "GBREGISTER4"
        Public Const _GBREGISTER5 As String = "GBREGISTER5"
        Public Const _GDCONTRACT As String = "GDCONTRACT"
        Public Const _GDOCUMENT As String = "GDOCUMENT"
        Public Const _GDTAX As String = "GDTAX"
        Public Const _GRCOMMENT As String = "GRCOMMENT"
        Public Const _GRCOMPANY As String = "GRCOMPANY"
        Public Const _GRCURRENCY As String = "GRCURRENCY"
        Public Const _GRDEPARTMENT As String = "GRDEPARTMENT"
        Public Const _GRDOCTYPE As String = "GRDOCTYPE"
        Public Const _GRPROJECT As String = "GRPROJECT"
        Public Const _GRTAX As String = "GRTAX"
        Public Const _IDBRACCOUNT As String = "IDBRACCOUNT"
        Public Const _IDCREATEDDOC1 As String = "IDCREATEDDOC1"
        Public Const _IDCREATEDDOC2 As String = "IDCREATEDDOC2"
        Public Const _IDDOC As String = "IDDOC"
        Public Const _IDDRSTORE As String = "IDDRSTORE"
        Public Const _IDEREMPLOYEE As String = "IDEREMPLOYEE"
        Public Const _IDGAREGISTER1 As String = "IDGAREGISTER1"
        Public Const _IDGAREGISTER2 As String = "IDGAREGISTER2"
        Public Const _IDGAREGISTER3 As String = "IDGAREGISTER3"
        Public Const _IDGAREGISTER4 As String = "IDGAREGISTER4"
        Public Const _IDGAREGISTER5 As String = "IDGAREGISTER5"
        Public Const _IDGBREGISTER1 As String = "IDGBREGISTER1"
        Public Const _IDGBREGISTER2 As String = "IDGBREGISTER2"
        Public Const _IDGBREGISTER3 As String = "IDGBREGISTER3"
        Public Const _IDGBREGISTER4 As String = "IDGBREGISTER4"
        Public Const _IDGBREGISTER5 As String = "IDGBREGISTER5"
        Public Const _IDGDCONTRACT As String = "IDGDCONTRACT"
        Public Const _IDGDOCUMENT As String = "IDGDOCUMENT"
        Public Const _IDGRCOMPANY As String = "IDGRCOMPANY"
        Public Const _IDGRCURRENCY As String = "IDGRCURRENCY"
        Public Const _IDGRDEPARTMENT As String = "IDGRDEPARTMENT"
        Public Const _IDGRDOCSERIES As String = "IDGRDOCSERIES"
        Public Const _IDGRDOCTYPE As String = "IDGRDOCTYPE"
        Public Const _IDGRPROJECT As String = "IDGRPROJECT"
        Public Const _IDGRTAX As String = "IDGRTAX"
        Public Const _IDNEXTDOC As String = "IDNEXTDOC"
        Public Const _IDOWNER As String = "IDOWNER"
        Public Const _IDOWNERBACC As String = "IDOWNERBACC"
        Public Const _IDPARTNER As String = "IDPARTNER"
        Public Const _IDPARTNERBACC As String = "IDPARTNERBACC"
        Public Const _IDPDORDER As String = "IDPDORDER"
        Public Const _IDPREVDOC As String = "IDPREVDOC"
        Public Const _IDREF As String = "IDREF"
        Public Const _IDSAFFILE As String = "IDSAFFILE"
        Public Const _IDSAFUSER As String = "IDSAFUSER"
        Public Const _IDSENDERSTORE As String = "IDSENDERSTORE"
        Public Const _IDSOURCEDOC As String = "IDSOURCEDOC"
        Public Const _IDWORKER As String = "IDWORKER"
        Public Const _ISAPPROXIMATED As String = "ISAPPROXIMATED"
        Public Const _ISCERTIFIED As String = "ISCERTIFIED"
        Public Const _ISCHANGED As String = "ISCHANGED"
        Public Const _JOURNALENTRY As String = "JOURNALENTRY"
        Public Const _NEXTDOCREL As String = "NEXTDOCREL"
        Public Const _OWNER As String = "OWNER"
        Public Const _OWNERBACC As String = "OWNERBACC"
        Public Const _PARTNER As String = "PARTNER"
        Public Const _PARTNERBACC As String = "PARTNERBACC"
        Public Const _PDORDER As String = "PDORDER"
        Public Const _PENALTYPERCENT As String = "PENALTYPERCENT"
        Public Const _PREVDOCREL As String = "PREVDOCREL"
        Public Const _PROMPTDATE As String = "PROMPTDATE"
        Public Const _REFERENCENO As String = "REFERENCENO"
        Public Const _REFTYPE As String = "REFTYPE"
        Public Const _REXCHANGERATE As String = "REXCHANGERATE"
        Public Const _REXCHANGERATEREF As String = "REXCHANGERATEREF"
        Public Const _SAFBTRANSACTION As String = "SAFBTRANSACTION"
        Public Const _SAFFILE As String = "SAFFILE"
        Public Const _SAFNOTEROW As String = "SAFNOTEROW"
        Public Const _SAFUSER As String = "SAFUSER"
        Public Const _SENDERSTORE As String = "SENDERSTORE"
        Public Const _SOURCEDOCNO As String = "SOURCEDOCNO"
        Public Const _SOURCEDOCSAFBT As String = "SOURCEDOCSAFBT"
        Public Const _SOURCEDOCVDVROW As String = "SOURCEDOCVDVROW"
        Public Const _SYS_FLAGS As String = "SYS_FLAGS"
        Public Const _TAXAMOUNT As String = "TAXAMOUNT"
        Public Const _TAXAMOUNTBASE As String = "TAXAMOUNTBASE"
        Public Const _TAXAMOUNTREF As String = "TAXAMOUNTREF"
        Public Const _TJOURNALENTRY As String = "TJOURNALENTRY"
        Public Const _TOTALAMOUNT As String = "TOTALAMOUNT"
        Public Const _TOTALAMOUNTBASE As String = "TOTALAMOUNTBASE"
        Public Const _TOTALAMOUNTREF As String = "TOTALAMOUNTREF"
        Public Const _TS As String = "TS"
        Public Const _USEPACKAGE As String = "USEPACKAGE"
        Public Const _WORKER As String = "WORKER"
    End Module

    Public Module SAFCommon
        ''' <summary>The link query of a link by ID.</summary>
        Public Const IDStr As String = "ID=<?>"
    End Module

End Namespace

Namespace Mellaria.SAF.SAFConst
    ''' <summary>Execution flags of the framework.</summary>
    Public Class SAFConst
        Public Const SQLExecSync As Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum = Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecDirect
    End Class
End Namespace

Namespace Mellaria.SAF.SAFConstsNS
    ' The framework's constants, as the classes that import SAFConstsNS name them.
    Public Class SAFDataTypeConsts
        Public Const SAFDataType_LONG As SAFTypeLibNET.SAFDataType = SAFTypeLibNET.SAFDataType.SAFLong
        Public Const SAFDataType_SHORT As SAFTypeLibNET.SAFDataType = SAFTypeLibNET.SAFDataType.SAFInt
        Public Const SAFDataType_DOUBLE As SAFTypeLibNET.SAFDataType = SAFTypeLibNET.SAFDataType.SAFDouble
        Public Const SAFDataType_CURRENCY As SAFTypeLibNET.SAFDataType = SAFTypeLibNET.SAFDataType.SAFCurrency
        Public Const SAFDataType_OBJECT As SAFTypeLibNET.SAFDataType = SAFTypeLibNET.SAFDataType.SAFObject
    End Class

    Public Class SAFFieldAttributeEnumConsts
        Public Const SAFFieldAttribute_HIDDEN As SAFTypeLibNET.ISAFFieldAttributeEnum = SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldHidden
        Public Const SAFFieldAttribute_NOT_NULLABLE As SAFTypeLibNET.ISAFFieldAttributeEnum = SAFTypeLibNET.ISAFFieldAttributeEnum.SAFNotNullValue
        Public Const SAFFieldAttribute_NOT_SEARCHABLE As SAFTypeLibNET.ISAFFieldAttributeEnum = SAFTypeLibNET.ISAFFieldAttributeEnum.FieldAttrib_NoSearch
        Public Const SAFFieldAttribute_NOT_UPDATABLE As SAFTypeLibNET.ISAFFieldAttributeEnum = SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldReadOnly
        Public Const SAFFieldAttribute_STOREONLY As SAFTypeLibNET.ISAFFieldAttributeEnum = SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore
    End Class

    Public Class IndexTypeEnumConsts
        Public Const IndexType_CLUSTERED As SAFTypeLibNET.IndexTypeEnum = SAFTypeLibNET.IndexTypeEnum.CLUSTERED
        Public Const IndexType_UNIQUE As SAFTypeLibNET.IndexTypeEnum = SAFTypeLibNET.IndexTypeEnum.SAFUnique
    End Class

    Public Class LinkAttributeEnumConsts
        Public Const LinkAttribute_UPDATECASCADE As SAFTypeLibNET.LinkAttributeEnum = SAFTypeLibNET.LinkAttributeEnum.SAFCascadeUpdate
        Public Const LinkAttribute_UPDATECASCADEONDELETE As SAFTypeLibNET.LinkAttributeEnum = SAFTypeLibNET.LinkAttributeEnum.cascadeDelete
        Public Const LinkAttribute_ONETOMANY As SAFTypeLibNET.LinkAttributeEnum = SAFTypeLibNET.LinkAttributeEnum.OneToMany
    End Class

    Public Class SAFObjectAttributeEnumConsts
        Public Const SAFObjectAttribute_FDPARSING As SAFTypeLibNET.ISAFObjectAttributeEnum = 1
        Public Const SAFObjectAttribute_FDNONULL As SAFTypeLibNET.ISAFObjectAttributeEnum = 2
        Public Const SAFObjectAttribute_FDCREATEOBJECT As SAFTypeLibNET.ISAFObjectAttributeEnum = 4
        Public Const SAFObjectAttribute_INDEXES As SAFTypeLibNET.ISAFObjectAttributeEnum = SAFTypeLibNET.ISAFObjectAttributeEnum.sfcTableUserDefinedINFO
        Public Const SAFObjectAttribute_EXTRAMEMBERS As SAFTypeLibNET.ISAFObjectAttributeEnum = SAFTypeLibNET.ISAFObjectAttributeEnum.sfcTableUserDefinedGROUP_ACCESS_RIGHT
        Public Const SAFObjectAttribute_INVALIDDETAIL As SAFTypeLibNET.ISAFObjectAttributeEnum = SAFTypeLibNET.ISAFObjectAttributeEnum.sfcLastErrorDescription
        Public Const SAFObjectAttribute_RUNNING As SAFTypeLibNET.ISAFObjectAttributeEnum = 10
        Public Const SAFObjectAttribute_WORKING As SAFTypeLibNET.ISAFObjectAttributeEnum = 11
        Public Const SAFObjectAttribute_CURRENTQUERYLEVEL As SAFTypeLibNET.ISAFObjectAttributeEnum = 331
    End Class
End Namespace
