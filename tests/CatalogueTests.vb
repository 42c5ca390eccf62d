Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFEInvoiceImpExpNET

''' <summary>
''' Checks the plug-in catalogue of DefaultPlugin: the types it lists, creating each one by its
''' short class name, and the language of the texts the created plug-ins carry.
''' </summary>
Public Class CatalogueTests

    <Fact>
    Public Sub PluginTypesListFiveAndEachIsCreatedByNameWhateverItsCase()
        Dim host As ISAFPluginNET = New DefaultPlugin
        Dim types = host.PluginTypes()
        Assert.Equal(5, types.Count)
        For Each info In types
            ' The short name is the last dotted part of ClassName. Passing it lower-cased to
            ' CreatePlugin checks that the lookup ignores case, and comparing the created object's
            ' type name with it checks that the lookup still found the right class.
            Dim name As String = info.ClassName.Split("."c).Last()
            Assert.Contains(SAFLanguageEnum.SAFLanguage_FIN, info.Description.Keys)
            Dim plugin As ISAFImportExportNET = host.CreatePlugin(name.ToLowerInvariant())
            Assert.NotNull(plugin)
            Assert.Equal(name, plugin.GetType().Name)
            Assert.NotNull(SAFServFunctions.ParamsValue(plugin.Properties, "NeedLicense"))
            ' Export plug-ins keep their file filter in the FileMask entry of Properties, while
            ' the others expose it as ImportFileMask, so each branch reads the place that its kind
            ' fills.
            If info.PluginType = SAFPluginTypeEnum.SAFPluginExportData Then
                Assert.EndsWith(".xml", SAFServFunctions.ParamsValue(plugin.Properties, "FileMask"))
            Else
                Assert.EndsWith(".xml", plugin.ImportFileMask)
            End If
        Next
        Assert.Null(host.CreatePlugin("NoSuchPlugin"))
    End Sub

    <Fact>
    Public Sub EstonianLanguageGivesEstonianMessages()
        Dim host As ISAFPluginNET = New DefaultPlugin
        Dim plugin = host.CreatePlugin("RegisterExp", SAFLanguageEnum.SAFLanguage_ETI)
        ' When ImportFileMask is Nothing or empty, the concatenation reduces to FileMask. The
        ' assertion therefore holds whichever of the two carries the Estonian text. The Finnish
        ' request after it is expected to give the English text.
        Assert.StartsWith("Registri fail", plugin.ImportFileMask & SAFServFunctions.ParamsValue(plugin.Properties, "FileMask"))
        plugin = host.CreatePlugin("RegisterExp", SAFLanguageEnum.SAFLanguage_FIN)
        Assert.StartsWith("Register file", SAFServFunctions.ParamsValue(plugin.Properties, "FileMask"))
    End Sub

End Class
