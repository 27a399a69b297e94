' Stand-in for the host's service functions (Mellaria.SAF.ServFunctions): only the members that
' the plug-in calls.
Imports System.Globalization
Imports System.Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace ServFunctions
    Public Module SAFServFunctions
        ' Columns of a string table; SAFLanguageEnum gives English and Estonian the same values.
        Public Enum LangConsts
            idEng = 1
            idEst = 2
            idRus = 3
        End Enum

        ' The language of the plug-in's texts.
        Public SAFLang As SAFLanguageEnum = SAFLanguageEnum.SAFLangEnglish

        ' The date as a SQL literal, with its time when WithTime, in quotes when Quoted.
        Public Function SQLDate(ByVal Value As Date, ByVal WithTime As Boolean, ByVal Quoted As Boolean) As String
            SQLDate = Value.ToString(If(WithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
            If Quoted Then SQLDate = "'" & SQLDate & "'"
        End Function

        ' The plug-in's writer encodes its file in UTF-8, so the text goes in as it is, but for
        ' what UTF-8 cannot hold (a lone surrogate), which is replaced.
        Public Function UTF8_Encode(ByVal Text As String) As String
            Return Encoding.UTF8.GetString(Encoding.UTF8.GetBytes(Text))
        End Function

        Public Function CreateParams() As ISAFParams
            Return New SAFParams()
        End Function

        ' A name not set reads as Nothing.
        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal Name As String) As Object
            Get
                Dim Value As Object = Nothing
                Params.TryGetValue(Name, Value)
                Return Value
            End Get
            Set(ByVal Value As Object)
                Params(Name) = Value
            End Set
        End Property

        Private Class SAFParams
            Inherits Dictionary(Of String, Object)
            Implements ISAFParams

            Public Sub New()
                MyBase.New(StringComparer.OrdinalIgnoreCase)
            End Sub
        End Class
    End Module
End Namespace
