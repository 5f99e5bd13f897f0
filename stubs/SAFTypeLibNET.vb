' Stand-in for the host's type library (Mellaria.SAF.SAFTypeLibNET), which cannot be had here:
' the interfaces, enums and constants that the plug-in in src/ uses, with only the members it calls.
' The host stand-in in SAFHost/ implements the interfaces.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFServer
        ReadOnly Property SAFConnect As ISAFConnect
        Function InitObject(Source As String, Order As String, Filter As String, Fields As String, RecordSetType As SAFRecordSetType) As ISAFObject
        Function NewObject(SAFType As String) As ISAFObject
        Function Translate(Text As String, FromLanguage As SAFLanguageEnum, ToLanguage As SAFLanguageEnum) As String
        Function newISAFParams() As ISAFParams
        ReadOnly Property Attributes(Attribute As SAFServerAttributeEnum) As Object
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        Function ExecuteSQL(SQL As String, Mode As SQLExecuteEnum) As Object
        ReadOnly Property UserID As Integer
        Function GetUserOption(IDUser As Integer, Category As String, Name As String, DefaultValue As Object, AllUsers As Boolean) As Object
        ReadOnly Property DBType As DBTypeEnum
        Function Execute(Name As String, Argument As Object) As Object
        Function GetAudit(IDUser As Integer, Category As String, SAFType As String, ID As Integer, Action As Integer) As Integer
        Sub WriteLog(Action As LogActionEnum, SAFType As String, ID As Integer, Text As String, DocNo As String, DocDate As Integer)
        ReadOnly Property Attributes(Attribute As Integer) As Object
    End Interface

    Public Interface ISAFObject
        ReadOnly Property SAFType As String
        Property Field(Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        Property Attributes(Attribute As ISAFObjectAttributeEnum) As Object
        Sub FirstRec()
        Sub NextRec()
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        Sub AddNew()
        Sub Update()
        ReadOnly Property IsValid As Boolean
        ReadOnly Property Count As Integer
        Function Find(Criteria As String, Direction As SAFFindDirectionEnum) As Boolean
        Function Execute(Method As String, Params As ISAFParams, Flags As Integer) As Object
        ReadOnly Property SAFConnect As ISAFConnect
        Property Filter As String
        ReadOnly Property Parent As ISAFObject
        ReadOnly Property Order As String
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Default ReadOnly Property Item(Name As String) As ISAFField
        Function Exists(Name As String) As Boolean
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property FType As SAFDataType
        ReadOnly Property Size As Integer
        ReadOnly Property Attributes(Attribute As ISAFFieldAttributeEnum) As Object
        ReadOnly Property LinkAttributes As Integer
        ReadOnly Property LinkObject As String
        ReadOnly Property LinkProperty As ISAFLinkProperty
        ReadOnly Property LinkQuery As String
    End Interface

    ''' <summary>The two ends of a link: Value is the source field, Name the target's.</summary>
    Public Interface ISAFLinkProperty
        ReadOnly Property Name As String
        ReadOnly Property Value As String
    End Interface

    Public Interface ISAFCallback
        Function Notify(Sender As Integer, Code As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) As Boolean
        Function MsgBox(Sender As Integer, Prompt As String, Style As Integer, Title As String, HelpFile As String, Optional Context As Integer = 0) As Integer
    End Interface

    Public Enum SAFLanguageEnum
        SAFDefaultLang = 0
        SAFLangCurrent = 1
        safUILanguage = 1
        safLngUserInterface = 1
        salDefault = 1
        SAFLangScript = 2
        safLngEnglish = 2
        salUser = 2
        SAFEstLang = 4
    End Enum

    Public Enum SAFRecordSetType
        srOpen = 0
        srDynaset = 1
        rsReadOnly = 2
        saoStatic = 3
        saoReadOnly = 4
        saoSAFUser = 5
        saoDynamic = 6
        SQL_RECORD = 7
        SAFRecordSetTypeSQL = 8
        SAFRecordSetTypeSearch = 9
        RSSAFObject = 10
        RSSAFIndex = 11
        safRecordsetPre = 12
        safRecordsetMeta = 13
        rstOpenForwardOnly = 14
    End Enum

    Public Enum SQLExecuteEnum
        sqlxecCommitSQL = 0
        saoSQLBatch = 1
        saoSQLDirect = 2
        SQL_EXECUTE = 3
        SQL_EXECUTE_NORECORDS = 4
        SQLExecNoRecords = 4
    End Enum

    Public Enum ISAFObjectAttributeEnum
        saboRestricted = 1
        saboIDTName = 2
        NameAttribute = 2
        saoaErrorString = 3
    End Enum

    Public Enum ISAFFieldAttributeEnum
        FADesignItem = 1
        FAIgnoreAttr = 2
    End Enum

    Public Enum ISAFField2Attributes
        safLACategory = &H1000
        safLAOLC = &H2000
        safLANameField = &H4000
    End Enum

    ''' <summary>How a list link is filled; each value holds the SAFLA_Relation bit.</summary>
    Public Enum SLinkAttributeEnum
        salPropertyFromObject = &H101
        salPropertyFromList = &H201
        salPropertyFromListRec = &H401
    End Enum

    Public Enum SAFDataType
        FTString = 1
        FTSelector = 2
        FTInteger = 3
        FTText = 4
        FTFormattedMemo = 5
        FTCurrency = 6
        FTFloat = 7
        FTDateTime = 8
        FTPrice = 9
        FTAmount = 10
        FTQty = 11
        FTBoolean = 12
        FTDateTime2 = 13
        FTSAFGUID = 14
        FTReal = 15
        FTProxy = 16
        DT_LINK = 16
        SAFT_BumID = 16
        SAFT_Key = 14
        SAFT_Bum = 1
        SAFT_String = 1
    End Enum

    Public Enum SAFFindDirectionEnum
        saoFindForward = 1
    End Enum

    Public Enum enuSAFNotifies
        safNotifySetAction = 1
        sannEnteringMaster = 1
        safNotifySetProgress = 2
        safNotifySetTotal = 3
        sanWorking = 3
        safProgressMessage = 3
        safNotifyAdvance = 4
        safProgress = 4
        safweight = 5
    End Enum

    Public Enum SAFServerAttributeEnum
        saaRecOnly = 1
        saaCanWriteData = 2
        saaProgram = 3
    End Enum

    Public Enum SAFMsgBoxStyle
        safbsCritical = 16
        safbsInformation = 64
    End Enum

    Public Enum DBTypeEnum
        dbtypeSQL = 1
        dbtypeSQLite = 2
    End Enum

    Public Enum LogActionEnum
        laUpdate = 2
    End Enum

    Public Enum SAFPluginTypeEnum
        PluginImport = 1
        spt_Import = 1
        SAFPluginTypeAdoImp = 1
        PluginExport = 2
        safPluginImportExport = 3
    End Enum

    ''' <summary>Link and field attribute flags, and the message box styles and answers.</summary>
    Public Module SAFConstants
        Public Const SAFLA_Relation As Integer = &H1
        Public Const SAFLA_Composition As Integer = &H2
        Public Const SAFLA_Connection As Integer = &H4
        Public Const SAFCA_Parent As Integer = &H8
        Public Const SAFLA_Initial As Integer = &H10
        Public Const SAFFA_Exclusion As Integer = 4

        Public Const safOKOnly As Integer = 0
        Public Const safYesNo As Integer = 4
        Public Const safQuestion As Integer = 32
        Public Const safExclamation As Integer = 48
        Public Const safInformation As Integer = 64
        Public Const safYes As Integer = 6
        Public Const safNo As Integer = 7
    End Module

End Namespace
