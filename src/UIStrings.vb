' Holds the UI and message texts in a table with one row per string ID and one column per
' language. LoadSAFStrings fills the table and SStr reads it, so LoadSAFStrings must run first;
' the DefaultPlugin constructor calls it. SStr picks the column for the shared SAFLang, falls back
' to English, and replaces each %s with the passed arguments in order. Map_Str stores one row and
' copies English into the Estonian and Russian cells wherever those are empty.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Module UIStrings

    'String IDs. Add new entries above last one.
    Public Enum safStrings
        ''' <summary>
        ''' str_First and str_Last are sentinels. SStr returns an empty string for them and for any
        ''' value outside the range between them.
        ''' </summary>
        str_First = 0

        strIFileMask

        'msgbox buttons captions (F2)
        strmboxAbort
        strmboxCancel
        strmboxHelp
        strmboxIgnore
        strmboxNo
        strmboxOK
        strmboxRetry
        strmboxYes
        strmboxReport
        strmboxDontDisplay

        'labels and Info messages
        'if yes no
        strYes
        strNo

        msg_ExSuccess
        msg_ExError
        msg_OverwriteFile
        msg_DontExist
        msg_CannotExport
        msg_MustBeSameYearMonth
        msg_MustBeSameYearMonthDealDate
        msg_RegNo
        msg_TaxOfficeCodeMissing
        msg_CountryCodeMissing
        msg_TaxOfficeCodeAndCountryMissing
        msg_ExpErrors
        msg_Export
        msg_sav

        ''' <summary>
        ''' str_Last also sizes the first dimension of the table. An entry placed after it would
        ''' make Map_Str index past the array, and SStr would return an empty string for it.
        ''' </summary>
        str_Last
    End Enum

    'String table
    Private strArray(,) As String


    'This is for initializing strings in the array
    ''' <summary>
    ''' Called from the DefaultPlugin constructor, so strings load once per instance.
    ''' </summary>
    Public Sub LoadSAFStrings()

        ' 1st dimension is Number of Strings + 1
        ReDim strArray(safStrings.str_Last, 5)

        ' The ReDim above discards earlier contents, so each call rebuilds the whole table from
        ' the assignments below. Every Russian text here is empty, so that column ends up holding
        ' the English text.
        Dim sid As safStrings, s_Eng As String, s_Est As String, s_Rus As String

        sid = safStrings.strIFileMask
        ' SStr fills the two placeholders from two arguments in order. With only one argument, the
        ' second placeholder becomes empty.
        s_Eng = "VD form export file (*%s.xml)|*%s.xml"
        s_Est = "VD vormi andmevahetusfail (*%s.xml)|*%s.xml"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strYes
        s_Eng = "Yes"
        s_Est = "Jah"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strNo
        s_Eng = "No"
        s_Est = "Ei"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_ExSuccess
        s_Eng = "Data exported successfully"
        s_Est = "Andmete eksport lõppes edukalt"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_ExError
        s_Eng = "Export error - aborted. File can be already opened."
        s_Est = "Viga ekspordil - katkestatud. Fail võib olla juba avatud."
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_OverwriteFile
        s_Eng = "File already exists. Overwrite?"
        s_Est = "Selline fail on juba olemas, kas kirjutada üle?"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_DontExist
        s_Eng = "Report has no data."
        s_Est = "Andmed puuduvad."
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_CannotExport
        s_Eng = "Export failed. Invalid data."
        s_Est = "Viga ekspordil - katkestatud. Mõned andmed puuduvad."
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_MustBeSameYearMonth
        s_Eng = "First and last date must be in the same year and month"
        s_Est = "Aruande kuupäevad peavad olema sama kuu ja aasta omad"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_MustBeSameYearMonthDealDate
        s_Eng = "Dealdates should be in the same year and month"
        s_Est = "Aruande tehingukuupäevad peavad olema sama kuu ja aasta omad"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_RegNo
        s_Eng = "Own company register code is missing."
        s_Est = "Omafirma registrikood puudub."
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_TaxOfficeCodeMissing
        ' SStr(msg_TaxOfficeCodeMissing, "X", "12") yields "X(12) - Tax office code is missing".
        s_Eng = "%s(%s) - Tax office code is missing"
        s_Est = "%s(%s) -  puudub KMKR kood"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_CountryCodeMissing
        s_Eng = "%s(%s) - Country code is missing"
        s_Est = "%s(%s) - puudub riigi tunnus"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_TaxOfficeCodeAndCountryMissing
        s_Eng = "%s(%s) - Tax office code and country code are missing"
        s_Est = "%s(%s) - Puuduvad KMKR kood ja riigi tunnus"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)
        sid = safStrings.msg_ExpErrors
        s_Eng = "Export errors"
        s_Est = "Ekspordi vead"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_Export
        s_Eng = "Exporting data... "
        s_Est = "Andmete eksportimine..."
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.msg_sav
        s_Eng = "Saving data file..."
        s_Est = "Andmete faili salvestamine..."
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        'Msgbox buttons
        sid = safStrings.strmboxOK
        ' The ampersand marks the access key letter in a button caption.
        s_Eng = "&OK"
        s_Est = "&OK"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxAbort
        s_Eng = "&Abort"
        s_Est = "K&atkesta"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxCancel
        s_Eng = "&Cancel"
        s_Est = "Ka&tkesta"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxIgnore
        s_Eng = "&Ignore"
        s_Est = "&Ignoreeri"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxHelp
        s_Eng = "&Help"
        s_Est = "A&bi"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxNo
        s_Eng = "&No"
        s_Est = "&Ei"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxRetry
        s_Eng = "&Retry"
        s_Est = "P&roovi veel"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxYes
        s_Eng = "&Yes"
        s_Est = "&Jah"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxReport
        s_Eng = "Re&port..."
        s_Est = "Re&port..."
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

        sid = safStrings.strmboxDontDisplay
        s_Eng = "&Don't display this dialog"
        s_Est = "Ära seda dialoogi enam &näita"
        s_Rus = ""
        Map_Str(sid, s_Eng, s_Est, s_Rus)

    End Sub

    Public Function SStr(ByVal sID As safStrings, ByVal ParamArray Params() As Object) As String

        ' An ID outside the sentinel range, or an ID with no text in either its language cell or
        ' the English cell, gives an empty result.
        SStr = ""

        If (sID > safStrings.str_First) And (sID < safStrings.str_Last) Then

            ' When SAFLang lies outside the idEng to idRus range, SStr stays empty here, and the
            ' next line falls back to the English text. An empty cell falls back the same way.
            If (SAFLang >= LangConsts.idEng) And (SAFLang <= LangConsts.idRus) Then
                SStr = strArray(sID, SAFLang)
            End If

            If Len(SStr) = 0 Then SStr = strArray(sID, LangConsts.idEng)

            ' An empty ParamArray has UBound -1. Without arguments the text is returned with any
            ' %s left as it is.
            If UBound(Params) >= 0 Then

                Dim Tmp() As String
                Dim i1 As Integer, i2 As Integer

                ' Split returns one more piece than there are placeholders. The loop runs to the
                ' larger of the piece count and the argument count, appending piece i and then
                ' argument i. For "%s(%s) - Country code is missing" with "X" and "12", the pieces
                ' "", "(" and ") - Country code is missing" produce "X(12) - Country code is
                ' missing". Extra arguments are appended at the end.
                Tmp = Split(SStr, "%s")
                SStr = ""
                i2 = UBound(Params)
                If UBound(Tmp) > i2 Then i2 = UBound(Tmp)
                For i1 = 0 To i2
                    If i1 <= UBound(Tmp) Then SStr = SStr & Tmp(i1)
                    ' Convert.ToString turns a Nothing argument into an empty string.
                    If i1 <= UBound(Params) Then SStr = SStr & Convert.ToString(Params(i1))
                Next

            End If

        Else
            SStr = ""
        End If

    End Function


    ''' <summary>
    ''' Writes one table row. An empty Estonian or Russian text is replaced by the English one, so
    ''' SStr finds text in every language column.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")

        strArray(sID, LangConsts.idEng) = s_Eng
        strArray(sID, LangConsts.idEst) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, LangConsts.idRus) = If(Len(s_Rus) > 0, s_Rus, s_Eng)

    End Sub

End Module
