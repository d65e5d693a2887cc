' Stand-in for the ERP server's type library SAFTypeLib: the enums and interfaces with the members
' that src/ calls, and a plain server over SQLite (see README and ../shared/STANDIN.md).
Option Compare Text

Namespace SAFTypeLib

    Public Enum SAFRecordSetType
        SAFOBJECT_NORMAL
        SAFOBJECT_LIST
        SORSETOPTION_OPTIONREADONLY
        efrsAdoForwardOnly
        efrsAdoKeysetUpd
        efrsAdoStatic
        enumDynamicRecordSet
        saftypeADOStatic
        srsAlias
        ssRSTdynamic
        ssRSTsnapshot
    End Enum

    Public Enum SQLExecuteEnum
        SQLEXEC_DEFAULT = 0
        enumNormalSQLExecution = 1
        seOnlyExecute = 2
        enumQuerySQL = 3
        SQLEXEC_NOTRANS = 4
        enumUpdateSQLExecution = 5
    End Enum

    Public Enum DBTypeEnum
        MSSQL
        SDB_Access
        ssDBorcl
    End Enum

    Public Enum SAFLanguageEnum
        enumLangDefault = 0
        enumLangEng = 1
        SL_ENG = 3
        SL_RUS = 5
    End Enum

    Public Enum ISAFObjectAttributeEnum
        enumObjectName = 1
        saAttrObjType
        enumID
        enumErrDescription
        saftypeAttRemoveSortOldBookmark
        ssOAsetAllLevels
    End Enum

    Public Enum ISAFConnectAttributeEnum
        ssCoSetIDall = 20
    End Enum

    Public Enum SAFServerAttributeEnum
        SRVATTR_ISSQL
        SRVATTR_READONLY_SECURITY_OVERIDE
    End Enum

    Public Enum SAFFindDirectionEnum
        enumFindFirst
    End Enum

    Public Enum LogActionEnum
        enumAggr
    End Enum

    Public Enum ISAFSearchEnum
        saftypeNext = 1
        saftypePrev = 2
    End Enum

    Public Enum ISAFScopeEnum
        saftypeScope_System = 0
        saftypeScope_System_Branch = 1
    End Enum

    Public Enum SAFMsgBoxStyle
        sbsOKOnly = 0
        sbsYesNo = 4
    End Enum

    Public Enum SAFMsgBoxResult
        sbrOK = 1
        sbrYes = 6
        sbrNo = 7
    End Enum

    Public Enum enuSAFNotifies
        sntMessage
        sntRepaint
    End Enum

    Public Interface ISAFParams
        Property Item(ByVal Key As String) As Object
        Sub let_Item(ByVal Key As String, ByVal Value As Object)
        Function Exists(ByVal Key As String) As Boolean
        ReadOnly Property Count As Integer
        Property ParamsValue(ByVal Key As String) As Object
        Function ParamsObject(ByVal Key As String) As ISAFParams
    End Interface

    Public Interface ISAFCallback
        Function MsgBox(ByVal ID As Integer, ByVal Text As String, Optional ByVal Style As SAFMsgBoxStyle = SAFMsgBoxStyle.sbsOKOnly) As SAFMsgBoxResult
        Sub Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, Optional ByVal Text As String = "", Optional ByVal Value As Integer = 0)
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property FType As Integer
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Function Exists(ByVal Name As String) As Boolean
        Function Item(ByVal Name As String) As ISAFField
    End Interface

    Public Interface ISAFServer
        Function InitObject(ByVal Source As String, Optional ByVal Fields As String = "", Optional ByVal Filter As String = "",
                            Optional ByVal Order As String = "", Optional ByVal RSType As SAFRecordSetType = SAFRecordSetType.SAFOBJECT_NORMAL) As ISAFObject
        Function NewObject(ByVal TableName As String) As ISAFObject
        Function newISAFParams() As ISAFParams
        Function Translate(ByVal Key As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.enumLangDefault,
                           Optional ByVal DefaultLanguage As SAFLanguageEnum = SAFLanguageEnum.enumLangDefault) As String
        ReadOnly Property TableInfos As ISAFParams
        ReadOnly Property Attributes(ByVal Attr As SAFServerAttributeEnum) As Object
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        ReadOnly Property DBType As DBTypeEnum
        Property Attributes(ByVal Attr As ISAFConnectAttributeEnum) As Object
        Sub ExecuteSQL(ByVal SQL As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.SQLEXEC_DEFAULT)
        Function GetOption(ByVal Scope As Integer, ByVal Category As String, ByVal Name As String,
                           Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object
        Sub SetOption(ByVal Scope As Integer, ByVal Category As String, ByVal Name As String, ByVal Value As Object)
        Function GetUserOption(ByVal IDSAFUser As Integer, ByVal Category As String, ByVal Name As String,
                               Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Reload As Boolean = False) As Object
        Function GetAudit(ByVal Scope As Integer, ByVal Category As String, ByVal ObjectName As String,
                          ByVal DefaultValue As Integer, ByVal Mask As Integer) As Integer
        Sub WriteLog(ByVal Action As LogActionEnum, ByVal ObjectName As String, ByVal ID As Integer, ByVal Text As String,
                     ByVal Code As String, ByVal Flags As Integer)
        Function Execute(ByVal Name As String, ByVal Params As ISAFParams) As Object
    End Interface

    Public Interface ISAFObject
        Default Property Field(ByVal Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        Property Attributes(ByVal Attr As ISAFObjectAttributeEnum) As Object
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        ReadOnly Property Count As Integer
        Property Bookmark As Object
        Property Order As String
        Sub NextRec()
        Sub PrevRec()
        Sub Update()
        Sub Requery()
        Function Find(ByVal Condition As String, Optional ByVal Direction As SAFFindDirectionEnum = SAFFindDirectionEnum.enumFindFirst) As Boolean
        Function Execute(ByVal Name As String, ByVal Params As ISAFParams, Optional ByVal Flags As Integer = 0) As Object
    End Interface

End Namespace
