' Stand-in for the host's type library (Mellaria.SAF.SAFTypeLibNET): only the types and members
' that the plug-in uses.
Namespace SAFTypeLibNET
    ' The values agree with ServFunctions.LangConsts, whose columns 1 to 3 are English, Estonian
    ' and Russian; Hungarian lies outside them.
    Public Enum SAFLanguageEnum
        SAFLangDefault = 0
        SAFLangEnglish = 1
        SAFLangEstonia = 2
        SAFLangHungarian = 4
    End Enum

    Public Enum SAFPluginTypeEnum
        SAFTypeLib
    End Enum

    ' The plug-in passes SAFDynamicSet, and 4 for its REGNO query; the stand-in reads all rows for both.
    Public Enum SAFRecordSetType
        SAFDynamicSet = 2
        SAFReadOnlySet = 4
    End Enum

    ' The host's messages and progress, handed to the plug-in.
    Public Interface ISAFCallback
        Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Buttons As MsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As MsgBoxResult
        Function Notify(ByVal ID As Integer, ByVal Action As Integer, ByVal Text As String, ByVal Value As Object) As Boolean
    End Interface

    ' Rows of a query, or the parameters of a report.
    Public Interface ISAFObject
        Property Field(ByVal Name As String) As Object
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        ReadOnly Property EOF As Boolean
        ReadOnly Property Count As Integer
        Sub FirstRec()
        Sub NextRec()
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property UserID As Integer
        ReadOnly Property Parent As ISAFConnect
        Function GetOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal AllUsers As Boolean) As Object
        Function InitObject(ByVal SQL As String, ByVal Option1 As String, ByVal Option2 As String, ByVal Option3 As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject
    End Interface
End Namespace
