' Registers one import plugin with a host through ISAFPluginNET. The constructor fills the shared
' UI string table and enables code-page encodings. PluginTypes reports what the plugin is: the
' class it replaces, its own class name, its import kind, the type and link names it accepts, and
' a description per language. CreatePlugin then sets the module-wide gSAFLanguage that SStr reads
' for every later message, and returns a new CSVImport only when the requested name matches.
Option Compare Text
Imports Mellaria.SAF.SAFPluginNET

Public Class DefaultPlugin
    Implements ISAFPluginNET

    Sub New()
        ' This fills _strArray, which SStr indexes. Each new DefaultPlugin reloads the whole
        ' table, and the same entries are written again.
        LoadSAFStrings()
        ' CSVImport reads files as Windows-1252, which .NET knows only through this provider.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' The language is stored in module state rather than in the returned object, so the most
    ''' recent call decides the language of every SStr message. SAFUnknown becomes SAF_Default; if
    ''' that value lies outside the ENG to RUS range, SStr falls back to English text.
    ''' </summary>
    Private Function CreatePlugin(ByVal name As String, Optional ByVal language As Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum = Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_Default) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
        If language = Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAFUnknown Then
            gSAFLanguage = Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_Default
        Else : gSAFLanguage = language
        End If
        ' Any name other than CSVImport leaves the result as Nothing, so callers must check for
        ' Nothing rather than expect an exception.
        CreatePlugin = Nothing
        ' Option Compare Text makes this string match case-insensitive, so "csvimport" also
        ' creates a CSVImport.
        Select Case name
            Case "CSVImport"
                CreatePlugin = New CSVImport
        End Select
    End Function

    ''' <summary>
    ''' Each call builds a new set holding one type-info entry, so callers get no shared instance to
    ''' mutate.
    ''' </summary>
    Private Function PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
        PluginTypes = New HashSet(Of IPluginTypeInfoNET)
        Dim typeInfo As IPluginTypeInfoNET
        typeInfo = New PluginTypeInfoNET
        With typeInfo
            ' ClassToReplace and ClassName are plain strings that the host resolves. A typo here
            ' is not caught at compile time.
            .ClassToReplace = "CSVImport.CSVImporter"
            .ClassName = "SAFCSVImportNET.CSVImport"
            .PluginType = Mellaria.SAF.SAFTypeLibNET.SAFPluginTypeEnum.saftypImport
            ' List of supported SAF types/links
            .SupportedSAFTypes = New HashSet(Of String)
            ' Names starting with "@" are kept in the same set as ordinary type names. The default
            ' HashSet comparer is ordinal, so Option Compare Text does not make lookups in it
            ' case-insensitive.
            .SupportedSAFTypes.Add("@Admin")
            .SupportedSAFTypes.Add("@DAOEnabled")
            .SupportedSAFTypes.Add("@SQLServerEnabled")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRArticleCat")
            .SupportedSAFTypes.Add("GRArtCompletion")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRCompContPerson")
            .SupportedSAFTypes.Add("GRCompanyCat")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("GRProjectCat")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("GRDepartmentCat")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("DRStoreCat")
            .SupportedSAFTypes.Add("GRBank")
            .SupportedSAFTypes.Add("GRTax")
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("BRAccountCat")
            .SupportedSAFTypes.Add("BRAccountType")
            .SupportedSAFTypes.Add("GRCurrency")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("EREmployeeCat")
            .SupportedSAFTypes.Add("GRDocType")
            .SupportedSAFTypes.Add("GRDocSeries")
            .SupportedSAFTypes.Add("GRPriceList")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister1Cat")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister2Cat")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister3Cat")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister4Cat")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GARegister5Cat")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister1Cat")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister2Cat")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister3Cat")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister4Cat")
            .SupportedSAFTypes.Add("GBRegister5")
            .SupportedSAFTypes.Add("GBRegister5Cat")
            .SupportedSAFTypes.Add("WRPerson")
            .SupportedSAFTypes.Add("DRPosition")
            .SupportedSAFTypes.Add("DRPositionCat")
            .SupportedSAFTypes.Add("DRIntrCNCode")
            .SupportedSAFTypes.Add("ERTraining")
            .SupportedSAFTypes.Add("ERSanction")
            .SupportedSAFTypes.Add("ERPosition")
            .SupportedSAFTypes.Add("ERLanguage")
            .SupportedSAFTypes.Add("ERDivision")
            .SupportedSAFTypes.Add("ERActivity")
            .SupportedSAFTypes.Add("WRDisability")
            .SupportedSAFTypes.Add("WRHoliday")
            .SupportedSAFTypes.Add("WREducation")
            .SupportedSAFTypes.Add("WRJob")
            .SupportedSAFTypes.Add("ERJob")
            .SupportedSAFTypes.Add("ERDocument")
            .SupportedSAFTypes.Add("ERHoliday")
            .SupportedSAFTypes.Add("ERDisability")
            .SupportedSAFTypes.Add("WRPayAccount")
            .SupportedSAFTypes.Add("WRPayAccountCat")
            .SupportedSAFTypes.Add("WRPayHoldback")
            .SupportedSAFTypes.Add("WRPayHoldbackCat")
            .SupportedSAFTypes.Add("WROECD")
            .SupportedSAFTypes.Add("WRIncome")
            .SupportedSAFTypes.Add("WRFormula")
            .SupportedSAFTypes.Add("ERWork")
            .SupportedSAFTypes.Add("EREmploymentAct")
            ' Plugin description
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            ' Dictionary.Add throws on a repeated key, so each language may be added only once.
            .Description.Add(Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_Default, "SAF data import (TXT, CSV)")
            .Description.Add(Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_EST, "SAF andmete import (TXT, CSV)")
            .Description.Add(Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_ENG, "SAF data import (TXT, CSV)")
        End With
        ' The set always holds exactly one entry.
        PluginTypes.Add(typeInfo)
    End Function

End Class
