''' <summary>
''' xUnit tests check that DefaultPlugin advertises a single import plugin type, with its class
''' mapping, 74 supported types and per-language descriptions, and that CreatePlugin builds the
''' importer only for its own name.
''' </summary>
Public Class PluginTests

    Private ReadOnly _plugin As ISAFPluginNET = New DefaultPlugin

    <Fact>
    Public Sub PluginTypesOffersTheOneImport()
        ' Assert.Single fails unless PluginTypes returns exactly one entry.
        Dim info = Assert.Single(_plugin.PluginTypes())
        Assert.Equal("CSVImport.CSVImporter", info.ClassToReplace)
        Assert.Equal("SAFCSVImportNET.CSVImport", info.ClassName)
        Assert.Equal(SAFPluginTypeEnum.saftypImport, info.PluginType)
        Assert.Equal(74, info.SupportedSAFTypes.Count)
        Assert.Contains("GRArticle", info.SupportedSAFTypes)
        Assert.Equal("SAF andmete import (TXT, CSV)", info.Description(SAFLanguageEnum.SAF_EST))
        Assert.Equal("SAF data import (TXT, CSV)", info.Description(SAFLanguageEnum.SAF_Default))
    End Sub

    <Fact>
    Public Sub CreatePluginMatchesCSVImportInAnyCase()
        ' The lowercase name checks that CreatePlugin matches names without regard to case.
        Assert.Equal("TXT (CSV) import (*.txt; *.csv)|*.txt; *.csv", _plugin.CreatePlugin("csvimport").ImportFileMask)
        Assert.Null(_plugin.CreatePlugin("CSVExport"))
    End Sub

End Class
