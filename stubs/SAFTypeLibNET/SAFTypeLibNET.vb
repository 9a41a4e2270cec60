' Stand-in for the SAF host's type library (Mellaria.SAF.SAFTypeLibNET): only the members that
' the plug-in calls. The host implements the interfaces; stubs/SAFHost does that here.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFLanguageEnum
        SAFLanguage_Current = -3
        SAFUnknown = -2
        SAF_Default = -1
        SAF_ENG = 0
        SAF_EST = 1
        SAF_RUS = 2
        SAFLanguage_EN = 10
    End Enum

    Public Enum SAFPluginTypeEnum
        saftypImport = 1
    End Enum

    Public Enum SAFMsgBoxStyle
        SAFMsgBoxOkCancel = 1
    End Enum

    Public Enum enuSAFNotifies
        SAFNotify_FormLoad = 1
        SAFNotify_IncProgressBar = 2
        SAFNotify_Status = 3
    End Enum

    Public Enum SQLExecuteEnum
        SQLExecute_Default = 0
        SQLExecute_AddNew = 1
    End Enum

    Public Enum ISAFFieldAttributeEnum
        SAFObjectField_Auto = 1
        SAFObjectField_Date = 2
        SAFObjectField_Numeric = 3
        SAFObjectField_AutoStr = 4
        SAFObjectField_IsForeignKey = 5
    End Enum

    Public Enum SAFDataType
        SAFDataType_Field = 0
        SAFDataType_Bit = 1
        SAFDataType_Table = 2
    End Enum

    Public Enum EnumSAFFieldLinkAttribute__1
        SAFLinkAttr_NotUpdatable = 2
    End Enum

    Public Enum ISAFConnectAttributeEnum
        SAFConnect_LanguageType = 1
    End Enum

    Public Enum SAFRecordSetType
        SAFRecordSetType_MDO = 1
    End Enum

    Public Interface ISAFCallback
        Function InputBox(id As Integer, params As ISAFParams, style As SAFMsgBoxStyle) As Boolean
        Function Notify(id As Integer, notifyType As enuSAFNotifies, text As String, value As Object) As Boolean
        Sub MsgBox(id As Integer, text As String)
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFApplication
        ReadOnly Property UserID As Integer
        ReadOnly Property Attributes(attribute As ISAFConnectAttributeEnum) As Object
        Sub ExecuteSQL(sql As String, Optional mode As SQLExecuteEnum = SQLExecuteEnum.SQLExecute_Default)
    End Interface

    ''' <summary>The host's application object, behind ISAFConnect.Parent.</summary>
    Public Interface ISAFApplication
        ReadOnly Property TableInfos As ISAFParams
        Function NewISAFParams() As ISAFParams
        Function Translate(name As String, fromLanguage As SAFLanguageEnum, toLanguage As SAFLanguageEnum) As String
        Function NewObject(name As String) As ISAFObject
        Function InitObject(sql As String, arg2 As String, arg3 As String, arg4 As String, recordSetType As SAFRecordSetType) As ISAFObject
    End Interface

    Public Interface ISAFObject
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property EOF As Boolean
        Function Field(name As String) As Object
        Sub NextRec()
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable(Of ISAFField)
        Function Exists(name As String) As Boolean
        Function Item(name As String) As ISAFField
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property Attributes(attribute As ISAFFieldAttributeEnum) As Boolean
        ReadOnly Property FType As SAFDataType
        ReadOnly Property LinkAttributes As Integer
        ReadOnly Property LinkProperty As ISAFParams
        ReadOnly Property LinkObject As String
        ReadOnly Property DefaultValue As Object
    End Interface

End Namespace
