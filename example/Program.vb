' Plays the host's part: loads the plug-in, lists its type and runs the VD export on the database
' that SAF_PG_CONNECTION names (see stubs/PgSAFConnect.vb).
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFVDXMLExportNET

Module Program
    Function Main(ByVal Args() As String) As Integer
        ' The language, output file and both document dates are required; with fewer arguments
        ' only the usage line is printed and the exit code is 1.
        If Args.Length < 4 Then
            Console.WriteLine("usage: mono Example.exe English|Estonia|Hungarian FILE.xml DOCBEGIN DOCEND [DEALBEGIN DEALEND] [TAXIDS]")
            Return 1
        End If
        Dim Host As ISAFPluginNET = New DefaultPlugin()
        For Each Info In Host.PluginTypes()
            Console.WriteLine(Info.ClassName & " (replaces " & Info.ClassToReplace & ") for " & String.Join(", ", Info.SupportedSAFTypes) & ": " & Info.Description(SAFLanguageEnum.SAFLangEnglish))
        Next

        ' The language argument gets the prefix SAFLang, so Estonia becomes SAFLangEstonia;
        ' Enum.Parse matches case-sensitively here and throws on a name the enum lacks.
        Dim Export = Host.CreatePlugin("SPTurnoverExp", [Enum].Parse(GetType(SAFLanguageEnum), "SAFLang" & Args(0)))
        Export.Callback = New ConsoleCallback()
        Dim Params As New SAFRowsObject(New PgSAFConnect(1), "SPTurnover")
        Params.Field("DocBegDate") = CDate(Args(2))
        Params.Field("DocEndDate") = CDate(Args(3))
        If Args.Length >= 6 Then
            Params.Field("DealDateBegin") = CDate(Args(4))
            Params.Field("DealDateEnd") = CDate(Args(5))
        End If
        ' An odd argument count means a trailing tax ids argument: with 5 arguments it is Args(4),
        ' with 7 it is Args(6), and 4 or 6 arguments give none.
        If Args.Length Mod 2 = 1 Then Params.Field("grtaxids") = Args(Args.Length - 1)
        Export.SetOptions(Params, Nothing)
        Console.WriteLine("FileMask: " & Export.Properties("FileMask"))
        ' ExportData's result is not checked, so Main returns 0 even when the plug-in refuses; the
        ' outcome shows only through the callback's messages.
        Export.ExportData(Params, Nothing, Args(1))
        Return 0
    End Function

    ' Prints the plug-in's messages and asks the console for Yes or No.
    Class ConsoleCallback
        Implements ISAFCallback

        Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Buttons As MsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As MsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine(Prompt)
            ' And 7 keeps only the button bits, so YesNo with an icon (4 + 32 = 36) still asks;
            ' any other button set gets Ok without waiting.
            If (Buttons And 7) <> MsgBoxStyle.YesNo Then Return MsgBoxResult.Ok
            Console.Write("y/n? ")
            ' Only a lowercase y answers Yes; anything else, including Y or an empty line, gives
            ' No.
            Return If(Console.ReadLine() = "y", MsgBoxResult.Yes, MsgBoxResult.No)
        End Function

        Function Notify(ByVal ID As Integer, ByVal Action As Integer, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
            ' Returning True lets the export go on; the tests show that False stops it with no
            ' file.
            If Trim(Text) <> "" Then Console.WriteLine(Text)
            Return True
        End Function
    End Class
End Module
