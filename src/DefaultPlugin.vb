' Acts as the plugin entry point for the host. Construction builds the string table. PluginTypes
' reports one plugin type, which describes the SPTurnoverExp exporter. CreatePlugin first sets the
' shared language that message lookups use, then creates that exporter by name. Option Compare
' Text makes the name match in CreatePlugin case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET.SAFPluginTypeEnum
Public Class DefaultPlugin
    Implements Mellaria.SAF.SAFPluginNET.ISAFPluginNET
    ''' <summary>
    ''' Rebuilds the module-wide string table so that SStr has text before any plugin is created.
    ''' </summary>
    Public Sub New()
        UIStrings.LoadSAFStrings()
    End Sub

    Private Function CreatePlugin(Name As String, Optional Language As SAF.SAFTypeLibNET.SAFLanguageEnum = SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLangEnglish) As SAFPluginNET.ISAFImportExportNET Implements SAFPluginNET.ISAFPluginNET.CreatePlugin
        ' SAFLangDefault is stored as English. The chosen value goes into the shared SAFLang, so
        ' later SStr lookups use this language.
        If Language = SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLangDefault Then
            ServFunctions.SAFServFunctions.SAFLang = SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLangEnglish
        Else
            ServFunctions.SAFServFunctions.SAFLang = Language
        End If

        Dim Plugin As SAFPluginNET.ISAFImportExportNET = Nothing

        ' Any name other than SPTurnoverExp returns Nothing.
        Select Case Name
            Case "SPTurnoverExp"
                Plugin = New SPTurnoverExp()
        End Select

        Return Plugin
    End Function
    ''' <summary>
    ''' Returns a set with a single entry that ties the SPTurnoverExp class to the SPTurnover type
    ''' it supports and to per-language descriptions.
    ''' </summary>
    Private Function PluginTypes() As HashSet(Of SAFPluginNET.IPluginTypeInfoNET) Implements SAFPluginNET.ISAFPluginNET.PluginTypes
        Dim Plist As New HashSet(Of SAFPluginNET.IPluginTypeInfoNET)
        Dim PluginInfo As SAFPluginNET.IPluginTypeInfoNET = New SAFPluginNET.PluginTypeInfoNET

        With PluginInfo
            .ClassName = "SAFVDXMLExportNET.SPTurnoverExp"
            .ClassToReplace = "SAFVDXMLExport.SPTurnoverExp"
            .PluginType = SAFTypeLib
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SPTurnover")
            .Description = New Dictionary(Of SAF.SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLangEnglish, "VD form export (XML)")
            .Description.Add(SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLangEstonia, "VD vormi eksport (XML)")
            .Description.Add(SAF.SAFTypeLibNET.SAFLanguageEnum.SAFLangHungarian, "VD form export (XML)")
        End With
        Plist.Add(PluginInfo)

        Return Plist
    End Function
End Class
