' Builds a one-month turnover declaration as XML, with one row per partner tax code and country,
' from invoices chosen by the host's SAF object. ExportData takes the period from the deal dates
' when both are set, and otherwise from the document dates. It then runs two SQL queries. The
' first only gathers messages for partners that lack a tax office code or country. The second
' supplies the totals that become XML rows. The XML file is written only when no partner message
' was gathered; messages and runtime errors are appended to FileName plus ".err". The host must
' set the callback before ExportData, and the constructor creates the parameter set that
' SetOptions later updates.
Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.IO
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports System.Text
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper

Public Class SPTurnoverExp
    Implements ISAFImportExportNET


    ''' <summary>
    ''' Host callback used for message boxes, progress and cancellation checks; most calls in
    ''' ExportData use it without a Nothing check.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Created in the constructor with FileMask, Mode and ErrResponse defaults; SetOptions rewrites
    ''' FileMask.
    ''' </summary>
    Private me_Properties As ISAFParams
    ''' <summary>
    ''' Held only while SetOptions runs, then set back to Nothing.
    ''' </summary>
    Private me_SAFObject As ISAFObject
    Private me_Selection
    ''' <summary>
    ''' ExportData's FileName, possibly extended by SetFileName; the .err file uses the unextended
    ''' name, so "C:\out\vd" writes "C:\out\vd.xml" and "C:\out\vd.err".
    ''' </summary>
    Private me_FileName As String
    Private TempPath As String
    Private TempFile As String
    Private tmpFilter As String

    ' ISAFImportExportNET internal variable - do not change
    Private WriteOnly Property Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal Value As ISAFCallback)
            mCallback = Value
        End Set
    End Property

    ' ISAFImportExportNET internal variable - do not change
    Private Property Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(ByVal Value As ISAFParams)
            me_Properties = Value
        End Set
    End Property

    ' This function will be called by System Package to make an export of certain data
    Private Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim myFile As TextWriter
        Dim dateBegin As Date
        Dim dateEnd As Date
        Dim docDateBegin As Date
        Dim docDateEnd As Date
        Dim periodYear As String
        Dim taxCriteria As String
        Dim periodMonth As String
        Dim RegNo As String
        Dim companyId As Integer
        Dim CompanyObj As ISAFObject
        Dim percPart As Double
        Dim CntrESTSum As Double
        Dim Progress As Integer
        Dim TurnoverObj As ISAFObject
        Dim aTxt As String
        Dim aErrTxt As String
        Dim excTxt As String
        Dim ExportOk As Boolean
        Dim formImp As SAFCompNET.frmImpMessagesBase
        Dim strCriteria As String
        Dim addCriteria As String
        Dim docCriteria As String
        Dim vatCode As String

        aTxt = ""
        aErrTxt = ""
        addCriteria = ""
        ' excTxt starts non-empty so a jump to ERROR_EXCEPTION logs it; the normal path clears it
        ' before reaching that label.
        excTxt = SStr(safStrings.msg_ExError)
        myFile = Nothing
        On Error GoTo ERROR_EXCEPTION
        me_FileName = FileName
        ' 12/30/1899 is the zero of the VB Date serial; deal dates set the period only when both
        ' are later than it.
        If CDate(SAFObject.Field("DealDateBegin")) > #12/30/1899# AndAlso CDate(SAFObject.Field("DealDateEnd")) > #12/30/1899# Then

            ' Begin and end must share month and year, so a range from the last day of one month
            ' to the first of the next is rejected, however short it is.
            If Month(CDate(SAFObject.Field("DealDateBegin"))) <> Month(CDate(SAFObject.Field("DealDateEnd"))) OrElse _
                        Year(CDate(SAFObject.Field("DealDateBegin"))) <> Year(CDate(SAFObject.Field("DealDateEnd"))) Then
                mCallback.MsgBox(1, SStr(safStrings.msg_MustBeSameYearMonthDealDate), vbExclamation Or vbOKOnly, "", "", 0)
                GoTo WORK_EXCEPTION
            End If

            dateBegin = CDate(SAFObject.Field("DealDateBegin"))
            dateEnd = CDate(SAFObject.Field("DealDateEnd"))
            ' Inclusive deal-date bounds, added only in this branch; in the other branch
            ' addCriteria stays empty.
            addCriteria = " and s.dealdate<=" & SQLDate(dateEnd, False, True) & _
                    " and s.dealdate>=" & SQLDate(dateBegin, False, True)
            periodYear = CStr(Year(dateBegin))
            periodMonth = CStr(Month(dateBegin))
        Else
            ' After this check both document dates share year and month, so taking the year from
            ' the begin date and the month from the end date gives one consistent period.
            If Month(CDate(SAFObject.Field("DocBegDate"))) <> Month(CDate(SAFObject.Field("DocEndDate"))) OrElse _
                        Year(CDate(SAFObject.Field("DocBegDate"))) <> Year(CDate(SAFObject.Field("DocEndDate"))) Then
                mCallback.MsgBox(1, SStr(safStrings.msg_MustBeSameYearMonth), vbExclamation Or vbOKOnly, "", "", 0)
                GoTo WORK_EXCEPTION
            End If
            periodYear = CStr(Year(CDate(SAFObject.Field("DocBegDate"))))
            periodMonth = CStr(Month(CDate(SAFObject.Field("DocEndDate"))))
        End If
        docDateBegin = CDate(SAFObject.Field("DocBegDate"))
        docDateEnd = CDate(SAFObject.Field("DocEndDate"))
        ' The document-date filter applies in both branches, so a deal-date export is also
        ' narrowed by document date.
        docCriteria = " and s.docdate<=" & SQLDate(docDateEnd, False, True) & _
                    " and s.docdate>=" & SQLDate(docDateBegin, False, True)

        ' The tax filter goes into both row subqueries. For example, grtaxids "12, abc,7" becomes
        ' "t.id in(12,7)".
        If Convert.ToString(SAFObject.Field("grtaxids")) <> "" Then
            taxCriteria = " and t.id in(" & SafeIdList(Convert.ToString(SAFObject.Field("grtaxids"))) & ")"
        Else
            taxCriteria = ""
        End If


        ' Runs before the existence check, so the overwrite prompt is about the name that will
        ' actually be written.
        SetFileName()

        If System.IO.File.Exists(me_FileName) Then
            ' Answering No goes straight to cleanup; aErrTxt is still empty here, so nothing is
            ' written.
            If mCallback.MsgBox(123, SStr(safStrings.msg_OverwriteFile), vbYesNo Or vbQuestion, "", "", 0) = vbNo Then GoTo WORK_EXCEPTION
        End If

        On Error GoTo ERROR_EXCEPTION

        ' Lists only partners whose tax office code or country is NULL or empty, grouped by code
        ' and name so messages can name them. The s1 rows come from 'D' flow invoices and s2 rows
        ' from 'R' flow invoices; the sums here are not read.
        strCriteria = "select c.taxofficecode, c.country," & _
            "c.code, c.name, sum(case when s1.articletype<>'S' then s1.amountbase else 0 end) as kaubad, " & _
            " sum(s2.amountbase) as kolmnurk, sum(case when s1.articletype='S' then s1.amountbase else 0 end) as teenused" & _
            " from sdinvoice s" & _
            " inner join grcompany c on c.id=s.idgrcompany" & _
            " left join (select r.amountbase,r.iddoc,r.articletype " & _
            " from sdinvoicerow r" & _
            " inner join grarticle a on a.id=r.idgrarticle " & _
            " inner join sdinvoice s on s.id=r.idsdinvoice" & _
            " left join grtax t on t.id=r.idgrtax" & _
            " where s.inregionflow='D' " & taxCriteria & " ) s1 on s1.iddoc=s.id" & _
            " left join (select amountbase,iddoc " & _
            " from sdinvoicerow r inner join sdinvoice s on s.id=r.idsdinvoice " & _
            " left join grtax t on t.id=r.idgrtax" & _
            " where s.inregionflow='R' " & taxCriteria & ") s2 on s2.iddoc=s.id" & _
            " where s.inregionflow<>''" & _
            " and (isnull(c.taxofficecode,'')='' or isnull(c.country,'')='') " & _
            docCriteria & addCriteria & _
            " group by c.taxofficecode, c.country, c.code, c.name"

        TurnoverObj = SAFObject.SAFConnect.Parent.InitObject(strCriteria, "", "", "", SAFRecordSetType.SAFDynamicSet)

        ' Each listed partner adds exactly one message, chosen by which field is empty. Any
        ' message later blocks the XML file and is written to the .err file.
        While Not TurnoverObj.EOF
            If CStr(TurnoverObj.field("taxofficecode")) = "" AndAlso CStr(TurnoverObj.field("country")) = "" Then
                aErrTxt = aErrTxt & SStr(safStrings.msg_TaxOfficeCodeAndCountryMissing, CStr(TurnoverObj.field("code")), CStr(TurnoverObj.field("name"))) & vbCrLf
            ElseIf CStr(TurnoverObj.field("taxofficecode")) = "" Then
                aErrTxt = aErrTxt & SStr(safStrings.msg_TaxOfficeCodeMissing, CStr(TurnoverObj.field("code")), CStr(TurnoverObj.field("name"))) & vbCrLf
            ElseIf CStr(TurnoverObj.field("country")) = "" Then
                aErrTxt = aErrTxt & SStr(safStrings.msg_CountryCodeMissing, CStr(TurnoverObj.field("code")), CStr(TurnoverObj.field("name"))) & vbCrLf
            End If
            TurnoverObj.NextRec()
        End While

        ' Same totals without the missing-data filter, grouped only by tax code and country, so
        ' partners sharing both are merged into one XML row.
        strCriteria = "select c.taxofficecode, c.country," & _
            " sum(case when s1.articletype<>'S' then s1.amountbase else 0 end) as kaubad, " & _
            " sum(s2.amountbase) as kolmnurk, sum(case when s1.articletype='S' then s1.amountbase else 0 end) as teenused" & _
            " from sdinvoice s" & _
            " inner join grcompany c on c.id=s.idgrcompany" & _
            " left join (select r.amountbase,r.iddoc,r.articletype " & _
            " from sdinvoicerow r" & _
            " inner join grarticle a on a.id=r.idgrarticle " & _
            " inner join sdinvoice s on s.id=r.idsdinvoice" & _
            " left join grtax t on t.id=r.idgrtax" & _
            " where s.inregionflow='D' " & taxCriteria & " ) s1 on s1.iddoc=s.id" & _
            " left join (select amountbase,iddoc " & _
            " from sdinvoicerow r inner join sdinvoice s on s.id=r.idsdinvoice " & _
            " left join grtax t on t.id=r.idgrtax" & _
            " where s.inregionflow='R' " & taxCriteria & ") s2 on s2.iddoc=s.id" & _
            " where s.inregionflow<>''" & _
            docCriteria & addCriteria & _
            " group by c.taxofficecode, c.country"

        TurnoverObj = SAFObject.SAFConnect.Parent.InitObject(strCriteria, "", "", "", SAFRecordSetType.SAFDynamicSet)
        On Error GoTo ERROR_EXCEPTION
        If TurnoverObj.Count <> 0 Then
            ' Splits 100 percent over Count+1 steps. With 4 rows, percPart is 20 and the rows
            ' report 40, 60, 80 and 100.
            percPart = 100 / (TurnoverObj.Count + 1)
            Progress = 2
        Else
            ' No grouped rows means no file; partner messages, if any, are still written during
            ' cleanup.
            mCallback.MsgBox(123, SStr(safStrings.msg_DontExist), vbExclamation Or vbOKOnly, "", "", 0)
            GoTo WORK_EXCEPTION
        End If
        ' A False return from either Notify ends the export before any XML is written.
        If Not mCallback.Notify(1, 2, "", TurnoverObj.Count + 1) Then
            GoTo WORK_EXCEPTION
        End If
        If Not mCallback.Notify(1, 3, "", 1) Then
            GoTo WORK_EXCEPTION
        End If

        ' Check the company
        companyId = CInt(SAFObject.SAFConnect.GetOption(SAFObject.SAFConnect.UserID, "Owner", "GRCompany", "", False))
        ' The reporting company is the user's "Owner" GRCompany option; only its REGNO is read.
        CompanyObj = SAFObject.SAFConnect.Parent.InitObject("SELECT REGNO from GRCOMPANY WHERE ID=" & CStr(companyId), "", "", "", 4)
        RegNo = CompanyObj.Field("REGNO")
        ' An empty registration number stops the export, but messages from the first query still
        ' reach the .err file and dialog in cleanup.
        If RegNo = "" Then
            mCallback.MsgBox(1, SStr(safStrings.msg_RegNo), vbExclamation, "", "", 0)
            GoTo WORK_EXCEPTION
        End If
        CompanyObj = Nothing

        ' Start
        aTxt = aTxt & "<v1:VD_deklaratsioon xmlns:v1=""http://www.emta.ee/VD/xsd/webimport/v1"">"
        aTxt = aTxt & "<deklareerijaKood>" & RegNo & "</deklareerijaKood>" & vbCrLf
        aTxt = aTxt & "<perioodAasta>" & periodYear & "</perioodAasta>" & vbCrLf
        ' The month is written without padding, so March gives "3".
        aTxt = aTxt & "<perioodKuu>" & periodMonth & "</perioodKuu>" & vbCrLf

        aTxt = aTxt & "<aruandeRead>" & vbCrLf

        With TurnoverObj
            .FirstRec()
            While Not .EOF
                ' A row with all three sums zero writes no element but still advances progress.
                If CDbl(.field("teenused")) = 0 AndAlso CDbl(.field("kaubad")) = 0 AndAlso CDbl(.field("kolmnurk")) = 0 Then
                    ' This partner has no turnover for goods, services or triangular deals
                Else
                    aTxt = aTxt & "<aruandeRida>" & vbCrLf

                    ' Partner's VAT code
                    vatCode = CStr(.field("taxofficecode"))

                    ' Strips a country prefix from the partner's tax code. With country "XY",
                    ' "XY123456" becomes "123456"; a code without the prefix stays as it is. An
                    ' empty country gives Len 0, so Mid from position 1 leaves the code unchanged.
                    If CStr(.field("country")) = Left(vatCode, Len(.field("country"))) Then       'user data txt and Manual NRV have this same Emta code
                        vatCode = Mid(vatCode, Len(.field("country")) + 1)
                    ElseIf Left(CStr(.field("country")), 2) = Left(vatCode, 2) Then
                        ' In accordance with saf-8298 and EMTA changes on 10th june 2020 need to send only NRV code
                        vatCode = Mid(vatCode, 3)
                    End If
                    ' The riik attribute is at most the first two characters of the country,
                    ' whatever the stored length.
                    aTxt = aTxt & "<kmkrKood riik=""" & Left(CStr(.field("country")), 2) & """>" & _
                                            UTF8_Encode(vatCode) & "</kmkrKood>" & vbCrLf

                    ' Turnover - start
                    If CDbl(.field("kaubad")) <> 0 Then
                        CntrESTSum = CDbl(.field("kaubad"))
                        aTxt = aTxt & "<kaup>" & CStr(Round(CntrESTSum, 0)) & "</kaup>" & vbCrLf
                    End If

                    If CDbl(.field("kolmnurk")) <> 0 Then
                        CntrESTSum = CDbl(.field("kolmnurk"))
                        aTxt = aTxt & "<kolmnurktehing>" & CStr(Round(CntrESTSum, 0)) & "</kolmnurktehing>" & vbCrLf
                    End If

                    If CDbl(.field("teenused")) <> 0 Then
                        CntrESTSum = CDbl(.field("teenused"))
                        aTxt = aTxt & "<teenusteMyyk>" & CStr(Round(CntrESTSum, 0)) & "</teenusteMyyk>" & vbCrLf
                    End If
                    aTxt = aTxt & "</aruandeRida>" & vbCrLf
                End If


                ' Progress Info
                On Error Resume Next
                ' Until the loop ends, later rows included, a runtime error goes on with the
                ' next statement instead of jumping to ERROR_EXCEPTION.
                Progress = Progress + 1
                ' Using the 4-row example, the first row raises Progress from 2 to 3 and reports
                ' 20*(3-1) = 40 percent. A False return ends the export with no XML written.
                If Not mCallback.Notify(123, 3, SStr(safStrings.msg_Export) & Vb6Format((percPart * (Progress - 1)), "###") & " %", Nothing) Then
                    GoTo WORK_EXCEPTION
                End If
                .NextRec()
            End While
        End With
        ' Ends the Resume Next mode set inside the loop, so later errors jump to ERROR_EXCEPTION
        ' again.
        On Error GoTo ERROR_EXCEPTION

        aTxt = aTxt & "</aruandeRead>" & vbCrLf & "</v1:VD_deklaratsioon>"

        ' The file is replaced (append False) and encoded as UTF-8, but only when no partner
        ' message was gathered.
        If aTxt <> "" AndAlso aErrTxt = "" Then
            myFile = New StreamWriter(me_FileName, False, Encoding.UTF8)
            ' ExportOk is set before Write so that, if writing fails, ERROR_EXCEPTION still closes
            ' the open writer.
            ExportOk = True
            myFile.Write(aTxt)
            myFile.Close()
            mCallback.MsgBox(1, SStr(safStrings.msg_ExSuccess), vbInformation Or vbOKOnly, "", "", 0)
        End If

' Reached both after success and from every early stop; errors here are ignored so cleanup runs to
' the end.
WORK_EXCEPTION:
        On Error Resume Next
        If myFile IsNot Nothing Then
            myFile.Close()
        End If
        ExportOk = False

        ' Partner messages are appended, under a timestamp header, to FileName plus ".err", then
        ' shown in a dialog when a callback exists.
        If Trim(aErrTxt) <> "" Then
            myFile = New StreamWriter(FileName & ".err", True)
            myFile.Write(vbCrLf & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & aErrTxt)
            myFile.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, 1, " ", Nothing)
                mCallback.Notify(124, 0, "", Nothing)

                ' The dialog is modal, so ExportData returns only after the user closes it.
                formImp = New SAFCompNET.frmImpMessagesBase
                formImp.Text = SStr(safStrings.msg_ExpErrors)
                formImp.Messages = aErrTxt
                formImp.ShowDialog()
                formImp.Dispose()
                formImp = Nothing
            End If
        End If

        ' Clearing excTxt makes the ERROR_EXCEPTION block below do nothing on normal arrival.
        excTxt = ""
ERROR_EXCEPTION:
        ' An error that jumped here adds its description now: the On Error lines below clear it.
        ' On Error GoTo -1 ends the handling of that error, so On Error Resume Next holds here too.
        If excTxt <> "" Then excTxt = excTxt & vbCrLf & Err.Description
        On Error GoTo -1
        On Error Resume Next
        ' True only when a write failed after the writer was opened.
        If ExportOk Then
            myFile.Close()
            ExportOk = False
        End If
        ' The log entry holds the generic export error followed by the runtime error's
        ' description.
        If excTxt <> "" Then
            myFile = New StreamWriter(FileName & ".err", True)
            myFile.Write(vbCrLf & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & excTxt)
            myFile.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, 1, " ", Nothing)
                mCallback.MsgBox(124, excTxt, vbOKOnly Or vbExclamation, "", "", 0)
            End If
        End If
        ' Clears the error so it is not seen by the host after return.
        Err.Clear()
    End Function

    ' Keeps only the numeric ids of a comma-separated list
    Private Function SafeIdList(ByVal ids As String) As String
        ' Each part is trimmed and kept only if IsNumeric; CLng turns "3.0" into "3", and
        ' non-numeric parts are dropped.
        Dim result As New List(Of String)
        For Each id As String In Split(ids, ",")
            If IsNumeric(Trim(id)) Then result.Add(CStr(CLng(Trim(id))))
        Next
        Return String.Join(",", result)
    End Function

    ' This function will be called by System Package to set parameters of export
    Private Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        ' PluginDir stays empty, so FileMask gets the same value the constructor set.
        Dim PluginDir As String
        PluginDir = ""
        me_SAFObject = SAFObject
        ' Returns the default False when no object is given; otherwise True.
        If me_SAFObject Is Nothing Then
            Exit Function
        End If
        Select Case me_SAFObject.SAFType
        End Select
        ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strIFileMask, PluginDir, PluginDir)
        SetOptions = True
        me_SAFObject = Nothing
    End Function
    ''' <summary>
    ''' Defaults the host reads before SetOptions runs: the file mask, "Normal" mode and an "Ask"
    ''' error response.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        me_Properties = CreateParams()
        ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strIFileMask, "", "")
        ParamsValue(me_Properties, "Mode") = "Normal"
        ParamsValue(me_Properties, "ErrResponse") = "Ask"
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Releases the parameter set and any held SAF object.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        me_Properties = Nothing
        me_SAFObject = Nothing
    End Sub

    ''' <summary>
    ''' Appends ".xml" only to a non-blank name containing a backslash that doesn't already end in
    ''' ".xml" in any case. "C:\out\vd" becomes "C:\out\vd.xml", while "vd" is left as it is.
    ''' </summary>
    Private Sub SetFileName()
        If Trim(me_FileName) <> "" AndAlso InStr(me_FileName, "\") > 0 Then
            If UCase(Right(me_FileName, 4)) <> ".XML" Then
                me_FileName = me_FileName & ".xml"
            End If
        End If
    End Sub

    ' This function will be called by System Package to make an import to some file
    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
    End Function

    ' Returns a filter for the Save dialog
    Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    ' For compatibility - do not use
    Public Property Mode As String Implements ISAFImportExportNET.Mode
End Class
