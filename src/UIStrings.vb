Class UIStrings
    Inherits SAF.Addins.UIStrings
    ''' <summary>
    ''' Called from the DefaultPlugin constructor, so strings load once per instance.
    ''' </summary>
    Public Shared Sub LoadSAFStrings()
        UIStrings.LanguageBaseID = 2100
        UIStrings.getStringTable(999)
    End Sub
End Class
