Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFVDXMLExportNET
Imports Xunit

' SAFLang is shared state: no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PluginTests
    ''' <summary>
    ''' A new host for each test, since xUnit builds a new instance for every test.
    ''' </summary>
    Private ReadOnly Host As ISAFPluginNET = New DefaultPlugin()

    <Fact>
    Public Sub PluginTypesListsTheOneExport()
        ' Assert.Single fails unless the set holds exactly one entry, and returns that entry.
        Dim Info = Assert.Single(Host.PluginTypes())
        Assert.Equal("SAFVDXMLExportNET.SPTurnoverExp", Info.ClassName)
        Assert.Equal("SAFVDXMLExport.SPTurnoverExp", Info.ClassToReplace)
        Assert.Equal(SAFPluginTypeEnum.SAFTypeLib, Info.PluginType)
        Assert.Equal("SPTurnover", Assert.Single(Info.SupportedSAFTypes))
        ' Three descriptions are given, and Hungarian gets the English text.
        Assert.Equal(3, Info.Description.Count)
        Assert.Equal("VD form export (XML)", Info.Description(SAFLanguageEnum.SAFLangEnglish))
        Assert.Equal("VD vormi eksport (XML)", Info.Description(SAFLanguageEnum.SAFLangEstonia))
        Assert.Equal("VD form export (XML)", Info.Description(SAFLanguageEnum.SAFLangHungarian))
    End Sub

    <Fact>
    Public Sub CreatePluginKnowsOnlyTheExportInAnyCase()
        ' The class name matches in any case; an unknown name gives Nothing rather than an
        ' exception.
        Assert.IsType(Of SPTurnoverExp)(Host.CreatePlugin("spturnoverexp"))
        Assert.Null(Host.CreatePlugin("SPTurnoverImp"))
    End Sub

    <Theory>
    <InlineData(SAFLanguageEnum.SAFLangDefault, "VD form export file (*.xml)|*.xml")>
    <InlineData(SAFLanguageEnum.SAFLangHungarian, "VD form export file (*.xml)|*.xml")>
    <InlineData(SAFLanguageEnum.SAFLangEstonia, "VD vormi andmevahetusfail (*.xml)|*.xml")>
    Public Sub PropertiesAndSetOptionsGiveTheFileMaskInTheLanguage(ByVal Language As SAFLanguageEnum, ByVal Mask As String)
        Dim Export = Host.CreatePlugin("SPTurnoverExp", Language)
        ' The properties hold the mask, mode and error response as soon as the plug-in is created,
        ' before SetOptions.
        Assert.Equal(Mask, Export.Properties("FileMask"))
        Assert.Equal("Normal", Export.Properties("Mode"))
        Assert.Equal("Ask", Export.Properties("ErrResponse"))
        Export.Properties("FileMask") = ""
        ' SetOptions with no object returns False and leaves the blanked mask as it is.
        Assert.False(Export.SetOptions(Nothing, Nothing))
        Assert.Equal("", Export.Properties("FileMask"))
        ' With an SPTurnover object and no connection, SetOptions returns True and restores the
        ' mask in the plug-in's language.
        Assert.True(Export.SetOptions(New SAFRowsObject(Nothing, "SPTurnover"), Nothing))
        Assert.Equal(Mask, Export.Properties("FileMask"))
    End Sub
End Class
