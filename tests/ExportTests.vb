Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFVDXMLExportNET
Imports Xunit

' Runs the export as the host does, on the database of stubs/pgstart.sh.
Public Class ExportTests
    Implements ISAFCallback

    ' The owner (1) and partners: P1 and P2 share a VAT code and country, P4's rows are all outside tax 1.
    ' March 2026: P1 goods 100.40 and a service 50, P2 goods 200.20, P3 a triangular deal 75.25.
    Private Const Data As String = "
truncate grcompany, grarticle, grtax, sdinvoice, sdinvoicerow, safoption;
insert into safoption values (1, 'Owner', 'GRCompany', '1');
insert into grarticle values (1); insert into grtax values (1), (2);
insert into grcompany values (1, 'OWN', 'Owner', '10000001', null, 'EE'),
  (2, 'P1', 'Alpha', null, 'FI12345678', 'FI'), (3, 'P2', 'Alpha branch', null, 'FI12345678', 'FI'),
  (4, 'P3', 'Beta', null, '123456789', 'DE'), (5, 'P4', 'Zero', null, 'LV40003', 'LV');
insert into sdinvoice values (10, 2, 'D', '2026-03-05', '2026-02-27'), (11, 3, 'D', '2026-03-31', '2026-03-31'),
  (12, 4, 'R', '2026-03-10', '2026-03-10'), (13, 4, 'D', '2026-04-01', '2026-04-01'),
  (14, 5, 'D', '2026-03-15', '2026-03-15'), (15, 2, '', '2026-03-05', '2026-03-05');
insert into sdinvoicerow values (1, 10, 10, 1, 1, 'G', 100.40), (2, 10, 10, 1, 1, 'S', 50), (3, 10, 10, 1, 2, 'G', 1000),
  (4, 11, 11, 1, 1, 'G', 200.20), (5, 12, 12, 1, 1, 'G', 75.25), (6, 13, 13, 1, 1, 'G', 5000),
  (7, 14, 14, 1, 2, 'G', 300), (8, 15, 15, 1, 1, 'G', 700);"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder, message list
    ''' and defaults, and the constructor reloads the data.
    ''' </summary>
    Private ReadOnly Connect As New PgSAFConnect(1)
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly FileName As String = Path.Combine(Folder, "vd.xml")
    Private ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Prompts are answered Yes and Notify lets the export continue unless a test changes these
    ''' mid-run.
    ''' </summary>
    Private Answer As MsgBoxResult = MsgBoxResult.Yes
    Private Proceed As Boolean = True

    ''' <summary>
    ''' Truncating and reinserting Data for each test undoes a test's edits (a cleared register
    ''' code, deleted options, added partners) before the next test runs.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        Connect.Query(Data)
    End Sub

    ''' <summary>
    ''' Only MsgBox prompts are recorded, so Export returns exactly the plug-in's message boxes;
    ''' Notify texts are never kept.
    ''' </summary>
    Private Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Buttons As MsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As MsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Prompt)
        Return Answer
    End Function

    Private Function Notify(ByVal ID As Integer, ByVal Action As Integer, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
        Return Proceed
    End Function

    ' Exports with document dates, optional deal dates and tax ids 1 and a word, and gives its messages.
    Private Function Export(ByVal DocBegin As Date, ByVal DocEnd As Date, Optional ByVal DealBegin As Date = Nothing, Optional ByVal DealEnd As Date = Nothing) As String
        Dim Plugin = CType(New DefaultPlugin(), ISAFPluginNET).CreatePlugin("SPTurnoverExp", SAFLanguageEnum.SAFLangEnglish)
        Dim Params As New SAFRowsObject(Connect, "SPTurnover")
        Params.Field("DocBegDate") = DocBegin
        Params.Field("DocEndDate") = DocEnd
        ' An omitted Date parameter is #1/1/0001#, equal to Nothing, so unset deal dates are never
        ' written and the plug-in reads them as absent.
        If DealBegin <> Nothing Then Params.Field("DealDateBegin") = DealBegin
        If DealEnd <> Nothing Then Params.Field("DealDateEnd") = DealEnd
        ' Tax ids of 1 and a non-numeric word: the expected files hold only tax 1 amounts, so the
        ' 1000 and 300 rows under tax 2 never appear.
        Params.Field("grtaxids") = "1, x"
        ' Cleared before each run, so the returned text holds only this export's prompts.
        Messages.Clear()
        Plugin.Callback = Me
        Plugin.ExportData(Params, Nothing, FileName)
        Return String.Join(vbLf, Messages)
    End Function

    <Fact>
    Public Sub ExportWritesTheMonthsDeclaration()
        ' March invoices 10, 11, 12, 14 and 15 qualify by document date, but the expected file
        ' leaves out invoice 15 (empty type) and P4 (only tax 2). P1 and P2 share FI12345678 and
        ' merge: goods 100.40 + 200.20 = 300.60, written as 301. P3's R invoice gives the
        ' triangular 75.25, written as 75.
        Assert.Equal("Data exported successfully", Export(#3/1/2026#, #3/31/2026#))
        ' The file starts with the UTF-8 byte order mark EF BB BF.
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, File.ReadAllBytes(FileName).Take(3))
        Assert.Equal("<v1:VD_deklaratsioon xmlns:v1=""http://www.emta.ee/VD/xsd/webimport/v1""><deklareerijaKood>10000001</deklareerijaKood>" & vbCrLf &
            "<perioodAasta>2026</perioodAasta>" & vbCrLf & "<perioodKuu>3</perioodKuu>" & vbCrLf & "<aruandeRead>" & vbCrLf &
            "<aruandeRida>" & vbCrLf & "<kmkrKood riik=""DE"">123456789</kmkrKood>" & vbCrLf & "<kolmnurktehing>75</kolmnurktehing>" & vbCrLf & "</aruandeRida>" & vbCrLf &
            "<aruandeRida>" & vbCrLf & "<kmkrKood riik=""FI"">12345678</kmkrKood>" & vbCrLf & "<kaup>301</kaup>" & vbCrLf & "<teenusteMyyk>50</teenusteMyyk>" & vbCrLf & "</aruandeRida>" & vbCrLf &
            "</aruandeRead>" & vbCrLf & "</v1:VD_deklaratsioon>", File.ReadAllText(FileName, Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub DealDatesFilterTheInvoicesAndSetThePeriod()
        ' Document dates spanning March and April pass because the deal dates are given. February
        ' deal dates match only invoice 10 (deal date 2026-02-27), so the period becomes 2/2026
        ' and the single row holds goods 100.40 → 100 and service 50.
        Assert.Equal("Data exported successfully", Export(#3/1/2026#, #4/30/2026#, #2/1/2026#, #2/28/2026#))
        Dim Xml = File.ReadAllText(FileName)
        Assert.Contains("<perioodAasta>2026</perioodAasta>" & vbCrLf & "<perioodKuu>2</perioodKuu>", Xml)
        Assert.Contains("<kaup>100</kaup>" & vbCrLf & "<teenusteMyyk>50</teenusteMyyk>", Xml)
        ' Split yields one more piece than the number of matches, so subtracting one counts the
        ' rows.
        Assert.Equal(1, Split(Xml, "<aruandeRida>").Length - 1)
    End Sub

    <Fact>
    Public Sub ExportRefusesWithoutWritingAFile()
        ' Each refusal leaves exactly one prompt: document dates spanning two months, deal dates
        ' spanning two months, and a month without invoices.
        Assert.Equal("First and last date must be in the same year and month", Export(#3/1/2026#, #4/30/2026#))
        Assert.Equal("Dealdates should be in the same year and month", Export(#3/1/2026#, #3/31/2026#, #2/1/2026#, #3/31/2026#))
        Assert.Equal("Report has no data.", Export(#1/1/2025#, #1/31/2025#))
        Connect.Query("update grcompany set regno = null where id = 1")
        Assert.Equal("Own company register code is missing.", Export(#3/1/2026#, #3/31/2026#))
        ' The register code is restored so the later exports in this test fail only for their own
        ' reason.
        Connect.Query("update grcompany set regno = '10000001' where id = 1")
        ' Notify returning False stops the export with no message and no file.
        Proceed = False
        Assert.Equal("", Export(#3/1/2026#, #3/31/2026#))
        Assert.False(File.Exists(FileName))
        File.WriteAllText(FileName, "kept")
        ' Proceed is still False, yet the overwrite prompt appears, so it is asked before the
        ' point where Notify's False stopped the previous run; answering No keeps the old content.
        Answer = MsgBoxResult.No
        Assert.Equal("File already exists. Overwrite?", Export(#3/1/2026#, #3/31/2026#))
        Assert.Equal("kept", File.ReadAllText(FileName))
    End Sub

    <Fact>
    Public Sub ExportErrorsAreShownAndLogged()
        ' Without the owner option, the export fails converting an empty string to Integer; the
        ' shown text is the fixed message, a CRLF, then the exception's message.
        Connect.Query("delete from safoption")
        Dim Shown = Export(#3/1/2026#, #3/31/2026#)
        Assert.Equal("Export error - aborted. File can be already opened." & vbCrLf & "Conversion from string """" to type 'Integer' is not valid.", Shown)
        ' The same text is also appended to FileName with .err added, after a line ending in
        ' asterisks.
        Assert.EndsWith(" ******" & vbCrLf & Shown, File.ReadAllText(FileName & ".err"))
        Assert.False(File.Exists(FileName))
        Connect.Query("insert into safoption values (1, 'Owner', 'GRCompany', '1')")
        ' With the folder gone, writing fails with .NET's "Could not find a part of the path"
        ' message, which includes the path, hence StartsWith.
        Directory.Delete(Folder, True)
        Assert.StartsWith("Export error - aborted. File can be already opened." & vbCrLf & "Could not find", Export(#3/1/2026#, #3/31/2026#))
    End Sub

    <Fact>
    Public Sub PartnersWithoutVatCodeOrCountryAreListedInsteadOfTheFile()
        ' P5 lacks a VAT code, P6 has an empty country and P7 lacks both.
        Connect.Query("insert into grcompany values (6, 'P5', 'Gamma', null, null, 'SE'), (7, 'P6', 'Delta', null, 'SE556', ''),
  (8, 'P7', 'Eta', null, null, null);
insert into sdinvoice values (16, 6, 'D', '2026-03-02', null), (17, 7, 'D', '2026-03-02', null), (18, 8, 'R', '2026-03-02', null)")
        Dim Shown As String = Nothing
        ' The plug-in shows these errors in a frmImpMessagesBase dialog; every 100 ms the timer
        ' copies its caption and text into Shown and closes it, so the export can return.
        Dim Closer As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler Closer.Tick, Sub()
                                    For Each Dialog In Application.OpenForms.OfType(Of frmImpMessagesBase).ToList()
                                        Shown = Dialog.Text & vbLf & Dialog.Messages
                                        Dialog.Close()
                                    Next
                                End Sub
        ' The errors go to the dialog rather than MsgBox, so no prompt is recorded and no XML file
        ' is written.
        Assert.Equal("", Export(#3/1/2026#, #3/31/2026#))
        Closer.Dispose()
        Assert.False(File.Exists(FileName))
        Dim Errors = File.ReadAllText(FileName & ".err")
        Assert.StartsWith(vbCrLf & "****** Errors ", Errors)
        Assert.StartsWith("Export errors" & vbLf, Shown)
        ' Each line reads code(name) - reason and ends with CRLF in both the log and the dialog.
        For Each Line In {"P5(Gamma) - Tax office code is missing", "P6(Delta) - Country code is missing", "P7(Eta) - Tax office code and country code are missing"}
            Assert.Contains(Line & vbCrLf, Errors)
            Assert.Contains(Line & vbCrLf, Shown)
        Next
    End Sub
End Class
