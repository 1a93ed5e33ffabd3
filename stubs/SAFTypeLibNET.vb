' Stand-in for the host application server's type library SAFTypeLibNET, which no registry
' serves: only the interfaces, enums and constants that the module calls, in the forms it calls
' them. The values of the enums are this stand-in's own.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SQLExecuteEnum
        safExecuteNormal = 0
        SQL_EXEC_NO_STATISTICS = 1
        safExecuteFastForward = 2
        sqlExecuteExec = 4
        sqlExecuteMSSQLOnly = 8
    End Enum

    Public Enum SAFRecordSetType
        safStatic = 1
        rsReadOnly = 1
        SAFRST_READONLY = 1
        dbSnapshot = 1
        SAFSTATSET = 2
        SAFRecordSetTypeForwardOnly = 3
        SAFRecordSetTypeFFO = 3
        SAFRecordSetTypeO = 3
        SAFRecordSetTypeUpdatable = 4
        SAFRST_NORMAL = 4
        SAFRST_SPECIAL = 5
    End Enum

    Public Enum DBTypeEnum
        DBTYPEMSSQL = 1
        dbSQLServer = 1
        DBTypeVistaDB = 2
    End Enum

    Public Enum SAFLanguageEnum
        SAFPRODENGLISH = 0
        SAFLANG_ENGLISH = 0
        SAFPRODESTONIAN = 1
        SAFPRODRUSSIAN = 2
        SAFLANG_PORTUGUESE = 3
    End Enum

    Public Enum ISAFConnectAttributeEnum
        safConnectLang = 1
        SAFDebugger = 2
    End Enum

    Public Enum ISAFObjectAttributeEnum
        coTypeName = 1
        coObjRedirect = 2
        coObjErrDescription = 3
        AttrDispName = 4
        SAFObj_TABLENAME = 5
        SAFObj_NEW = 6
        SAFObjectAttribute_LogServErrors = 7
    End Enum

    Public Enum SAFServerAttributeEnum
        SAFSERV_CHECKRIGHTS = 1
        SAFSERV_STRONGSECURITY = 2
    End Enum

    Public Enum LogActionEnum
        logEventAggregate = 16
    End Enum

    <Flags>
    Public Enum SAFMsgBoxStyle
        vbApplicationModal = 0
        vbYesNo = 4
        vbQuestion = 32
        vbExclamation = 48
    End Enum

    Public Enum SAFMsgBoxResult
        vbYes = 6
        vbNo = 7
    End Enum

    Public Enum enuSAFNotifies
        safNotifyProgress = 1
        safNotifyProgressDone = 2
    End Enum

    Public Module SAFConstants
        Public Const SAF_MOVE_DOWN As Integer = 1
        Public Const SAF_MOVE_UP As Integer = 2
        ' Passed to ISAFObject.Attributes, so neither it nor its negative is an attribute value.
        Public Const SAF_DATA_FIXED_ORDER As Integer = 1000
    End Module

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property FType As Integer
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable(Of ISAFField)
        Function Exists(Name As String) As Boolean
        ReadOnly Property Item(Name As String) As ISAFField
    End Interface

    Public Interface ISAFObject
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        Sub NextRec()
        Sub PrevRec()
        ReadOnly Property Count As Integer
        Property Field(Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property SAFType As String
        ReadOnly Property SAFConnect As ISAFConnect
        Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object
        Function Execute(Name As String, Optional Params As SAFParamsTypeLib.ISAFParams = Nothing, Optional Flags As Integer = 0) As Object
        Function Find(Condition As String) As Boolean
        Sub Update()
        Property Bookmark As Object
        Property Order As String
        Sub Requery(Optional KeepPosition As Boolean = False)
    End Interface

    Public Interface ISAFServer
        Function InitObject(Source As String, Optional Fields As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.safStatic) As ISAFObject
        Function NewObject(TableName As String) As ISAFObject
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
        Function Translate(Key As String, Optional FromLanguage As SAFLanguageEnum = SAFLanguageEnum.SAFLANG_ENGLISH, Optional ToLanguage As SAFLanguageEnum = SAFLanguageEnum.SAFLANG_ENGLISH) As String
        ReadOnly Property TableInfos As SAFParamsTypeLib.ISAFParams
        Property Attributes(Attribute As SAFServerAttributeEnum) As Object
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        Sub ExecuteSQL(SQL As String, Optional Options As SQLExecuteEnum = SQLExecuteEnum.safExecuteNormal)
        Function GetOption(IDUser As Integer, Category As String, Name As String, DefValue As Object, Optional Reload As Boolean = False) As Object
        Sub SetOption(IDUser As Integer, Category As String, Name As String, Value As Object, Optional Reload As Boolean = False)
        Function GetUserOption(IDUser As Integer, Category As String, Name As String, DefValue As Object) As Object
        Function Execute(Name As String, Optional Params As SAFParamsTypeLib.ISAFParams = Nothing) As Object
        Property Attributes(Attribute As ISAFConnectAttributeEnum) As Object
        ReadOnly Property UserID As Integer
        ReadOnly Property DBType As DBTypeEnum
        Function GetAudit(IDUser As Integer, Category As String, ObjName As String, DefValue As Integer, Mask As Integer) As Integer
        Sub WriteLog(Action As LogActionEnum, ObjType As String, ObjID As Integer, Text As String, Code As String)
    End Interface

    Public Interface ISAFCallback
        Function MsgBox(ID As Integer, Prompt As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As SAFMsgBoxResult
        Sub Notify(ID As Integer, Notify As enuSAFNotifies, Text As String, Value As Object)
    End Interface

End Namespace
