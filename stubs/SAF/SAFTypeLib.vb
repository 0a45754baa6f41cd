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
        ReadOnly Property Parent() As SAFServer
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(ByVal sql As String, Optional ByVal options As Object = Nothing) As Object
        Function Execute(ByVal name As String, Optional ByVal params As ISAFParams = Nothing) As Object
        Function GetOption(ByVal userID As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object
        Function GetUserOption(ByVal userID As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object
        Function GetAudit(ByVal userID As Object, ByVal section As String, ByVal objType As String, Optional ByVal defaultValue As Object = 0, Optional ByVal level As Object = Nothing) As Object
        Function WriteLog(ByVal action As LogActionEnum, ByVal objType As String, ByVal recID As Object, ByVal description As String, ByVal name As Object, Optional ByVal docDate As Object = Nothing) As Boolean
        ReadOnly Property UserID() As Integer
        ReadOnly Property DBType() As DBTypeEnum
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
        Function MsgBox(ByVal userID As Object, ByVal text As String, Optional ByVal style As SAFMsgBoxStyle = SAFMsgBoxStyle.saflInformation) As Object
        Function Notify(ByVal userID As Object, ByVal kind As enuSAFNotifies, Optional ByVal text As String = "", Optional ByVal value As Object = Nothing) As Object
        Function InputBox(ByVal userID As Object, ByRef params As ISAFParams, Optional ByVal style As SAFMsgBoxStyle = SAFMsgBoxStyle.saflOkCancel) As Boolean
    End Interface

    ''' <summary>Field types. The hundreds give the kind of value: 1 integer, 2 number, 3 text,
    ''' 4 date, 5 yes/no, 6 GUID, 7 linked object, 8 memo.</summary>
    Public Enum SAFDataType
        sfcLong = 100 : sfcInt = 100 : ISAF_FIELD_Integer = 100 : ISAF_FIELD_Long = 100 : SAFInteger = 100 : SAFDWord = 100
        sfcstring = 300 : ISAF_FIELD_String = 300 : SAFString = 300
        sfcDateTime = 400 : ISAF_FIELD_DateTime = 400 : SAFDateTime = 400
    End Enum

    Public Enum ISAFFieldAttributeEnum
        sfcfldNoUpdate = 1 : ISAF_FA_UNIQUE = 1 : SAFAutoincrementField = 1
        sfcfldNoDisplay = 2 : ISAF_FA_CASESENSITIVE = 2 : SAFReadOnly = 2
        sfcfldSysInternalUse = 3 : ISAF_FA_SYSTEM = 3 : SAFSys = 3
        sfcfldMustHaveValue = 4 : ISAF_FA_MUSTENTER = 4 : SAFMandatory = 4
        ISAF_FA_SHOWNULL = 5
    End Enum

    Public Enum IndexTypeEnum
        sfcindexUnique = 1 : ISAF_IDX_Ascending = 1 : IndexUnique = 1
        sfcindexFast = 2 : ISAF_IDX_NonUnique = 2 : Index = 2
    End Enum

    Public Enum LinkAttributeEnum
        None = 0
    End Enum

    ''' <summary>Object attributes. Roles: 1 index definitions, 2 referring tables, 3 last error,
    ''' 6 set before a dotted field write, 7 cleared on a failed save, 8 the current record is new.</summary>
    Public Enum ISAFObjectAttributeEnum
        sfcTableUserDefinedINFO = 1 : ISAF_OA_DEFAULTINDEXFIELDS = 1 : saUniqueClause = 1
        sfcTableUserDefinedGROUP_ACCESS_RIGHT = 2 : ISAF_OA_BINDINGRELATIONS = 2 : saInverseChkField = 2
        sfcLastErrorDescription = 3 : ISAF_OA_DESCRIPTION = 3 : ISAF_OA_ERRORDESCRIPTION = 3 : saErrorDescription = 3
        sfcObjFlattenFields = 6 : ISAF_OA_FIELDMODE = 6 : saDoNotUpdateParams = 6
        sfcCanAddNew = 7 : saJustErrorDescription = 7
        sfcObjMustHaveValue = 10 : ISAF_OA_HASERROR = 10 : saPersistent = 10
        sfcObjCreateRecord = 11 : ISAF_OA_CHECKDEPENDFIELDS = 11 : saWithLog = 11
        sfcobjModal = 3077 : ISAF_OA_INTERNALVERSION = 3075 : saAccessType = 3076
    End Enum

    Public Enum SAFFindDirectionEnum
        FIND_NEXT = 0 : sfcfindBiDirectional = 0 : ISAF_FIND_NEXT = 0 : SAFFindDirectionNone = 0
    End Enum

    Public Enum SQLExecuteEnum
        SQLExecuteNoRecords = 1
    End Enum

    Public Enum DBTypeEnum
        DBType_SQLServer = 1
    End Enum

    Public Enum SAFLanguageEnum
        sfclngUser = 1 : ISAF_LAN_EN = 1
        sfclngDefault = 2 : ISAF_LAN_LC = 2
    End Enum

    Public Enum LogActionEnum
        UDPATE = 2
    End Enum

    Public Enum SAFRecordSetType
        saftStatic = 1
    End Enum

    Public Enum SAFMsgBoxStyle
        saflInformation = 64 : saflOkCancel = 1
    End Enum

    Public Enum enuSAFNotifies
        saflNotifyProgress = 2
    End Enum

End Namespace
