' Stand-in for the SAF host's plug-in type library (Mellaria.SAF.SAFPluginNET): the interfaces
' a .NET plug-in implements and the type-info class it hands to the host.
Namespace Mellaria.SAF.SAFPluginNET

    Public Interface ISAFPluginNET
        Function CreatePlugin(name As String, Optional language As SAFLanguageEnum = SAFLanguageEnum.SAF_Default) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        ReadOnly Property ImportFileMask As String
        Property Properties As ISAFParams
        Function ExportData(safObject As ISAFObject, selection As Object, fileName As String) As Object
        Function SetOptions(safObject As ISAFObject, selection As Object) As Boolean
        Function ImportData(safConnect As ISAFConnect, fileName As String) As Object
    End Interface

    Public Interface IPluginTypeInfoNET
        Property ClassToReplace As String
        Property ClassName As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

End Namespace
