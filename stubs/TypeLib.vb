' Stand-in for the host's type library (Mellaria.SAF.SAFTypeLibNET): the callback, connection,
' server and object interfaces and the enums the plug-ins name. Names that mean one thing share a
' value.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFLanguageEnum
        SAFLanguageUndefined = 0
        SAFLanguage_ENU = 1
        SAF_Eng = 1
        SAFEnglish = 1
        SAFLanguage_ETI = 2
        SAF_Est = 2
        SAFEstonian = 2
        eLangEST = 2
        safLanguageEST = 2
        SAF_Rus = 3
        SAFLanguage_FIN = 4
        eLangESL = 5
        safLanguageCurrent = 0
        SafLegacy = 0
        SAFLanguageDB = 0
    End Enum

    Public Enum SAFDataType
        safSmallInt = 2
        safInt = 3
        safFloat = 5
        safCurrency = 6
        safDate = 8
        safTinyint = 17
        safJoinSO = 100
        safString = 202
    End Enum

    Public Enum SAFServerAttributeEnum
        attLicensed = 1
        SAFAttHidden = 2
        SAFAttrEInvoice = 4
        ePropSystem = 8
        safSrvNeedsNoLicense = 0
    End Enum

    Public Enum SAFRecordSetType
        saCmdText = 1
        SAFDynaRecordSet = 2
        rsOpenForwardOnly = 3
        SAFCursorKeyset = 4
        SAFCursorStatic = 5
        eRead = 6
        eCreate = 7
        safRecordSetTypeSQL = 8
        safRecordSetTypeAppend = 9
    End Enum

    Public Enum ISAFObjectAttributeEnum
        saCloseObjectForce = 1
        saUnlockObject = 2
        safAttrForceUpdate = 3
        InsertVal = 4
        saNoPreRetrieval = 5
        eAllAttributes = 6
        safAttribCloseCursorOnDisconnect = 7
        safAttribValidationError = 8
    End Enum

    Public Enum enuSAFNotifies
        doProgress = 1
        doStartProgress = 2
        doEndLog = 3
        SAFCallbackRowsStatus = 4
        SAFCallbackRecord = 5
        SAFCallbackdone = 6
        SAFNotifyUpdateCaption = 7
        SAFNotifyEndProgress = 8
        eNotifyStart = 2
        eNotifyMessage = 9
        eNotifyEnd = 8
        eNotifyLog = 3
        safNotifyBeginOperation = 2
        safNotifyFirstInstance = 10
        safNotifyFinalInstance = 11
        safNotifyEndOperation = 8
    End Enum

    Public Enum SAFMsgBoxStyle
        OKOnly = 0
        OKCancel = 1
        Exclamation = 48
        SAFMsgBoxOKOnly = 0
        SAFMsgBoxExclamation = 48
        SAFMsgBoxIconExclamation = 48
        SAFMsgOKOnly = 0
        SAFMsgExclamation = 48
        vbOKOnly = 0
        vbExclamation = 48
    End Enum

    Public Enum SQLExecuteEnum
        SQLExecuteDefault = 0
        sqlINSERT = 1
        eSQLExecuteDefault = 0
        safSQLExecute = 0
        safSQLExecuteDirect = 2
        safSQLExecuteDefault = 0
    End Enum

    Public Enum LogActionEnum
        eActionInsert = 1
        safLogActionCreate = 1
    End Enum

    Public Enum ISAFConnectAttributeEnum
        saStringAttributes = 1
    End Enum

    Public Enum SAFPluginTypeEnum
        SAFPluginImportData = 1
        SAFPluginExportData = 2
    End Enum

    Public Interface ISAFCallback
        Function Notify(ID As Integer, What As enuSAFNotifies, Text As String, Value As Object) As Boolean
        Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As Object
        Function InputBox(ID As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Text As String) As Boolean
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property UserID As Integer
        ReadOnly Property Parent As ISAFServer
        Function GetUserOption(UserID As Integer, Category As String, Name As String, Optional DefaultValue As Object = Nothing, Optional Refresh As Boolean = True) As Object
        Function GetOption(UserID As Integer, Category As String, Name As String, Optional DefaultValue As Object = Nothing, Optional Refresh As Boolean = True) As Object
        Function Execute(Name As String, Params As ISAFParams) As Object
        Function ExecuteSQL(SQL As String, Optional Mode As SQLExecuteEnum = SQLExecuteEnum.SQLExecuteDefault) As Object
        ReadOnly Property Attributes(Attribute As ISAFConnectAttributeEnum) As Object
        Function GetAudit(UserID As Integer, Category As String, Name As String, DefaultValue As Integer, Mask As Integer) As Integer
        Sub WriteLog(Action As LogActionEnum, SAFType As String, ID As Integer, Text As String, DocNo As String, DocDate As Integer)
    End Interface

    Public Interface ISAFServer
        Function InitObject(Name As String, Optional Fields As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.SAFDynaRecordSet) As ISAFObject
        Function NewObject(Type As String) As ISAFObject
        Function newISAFParams() As ISAFParams
        Function Translate(Text As String, FromLanguage As SAFLanguageEnum, ToLanguage As SAFLanguageEnum) As String
    End Interface

    Public Interface ISAFField
        ReadOnly Property FType As SAFDataType
    End Interface

    Public Interface ISAFFields
        Default ReadOnly Property Item(Name As String) As ISAFField
        Function Exists(Name As String) As Boolean
    End Interface

    Public Interface ISAFObject
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        ReadOnly Property Count As Integer
        Default Property Field(Name As String) As Object
        Sub let_Field(Name As String, Value As Object)
        ReadOnly Property Fields As ISAFFields
        Sub NextRec()
        Sub AddNew()
        Sub Update()
        Sub Init()
        ReadOnly Property IsValid As Boolean
        Function Execute(Name As String, Params As ISAFParams, Flags As Integer) As Object
        Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object
        Property Filter As String
        ReadOnly Property SAFType As String
        ReadOnly Property SAFConnect As ISAFConnect
    End Interface

End Namespace
