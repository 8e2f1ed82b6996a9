Imports System.IO
Imports Xunit

Public Class StartOptionTests
    Inherits Launcher

    <Fact>
    Public Sub AddInFolderComesFromTheRegistry()
        Dim lFolder = Path.Combine(Home, "addin")
        Directory.CreateDirectory(lFolder)
        File.WriteAllText(Path.Combine(lFolder, "BExAnalyzer.xla"), "")
        ' An empty name sets the default value of the Path subkey. The expected path is joined
        ' with a backslash.
        SetRegistryValue("HKCR\SAP.BusinessExplorer.Analyzer\Path", "", lFolder)
        Assert.Contains("Excel: Workbooks.Open " & lFolder & "\BExAnalyzer.xla", Run(""))

        ' The Path value comes before the subkey; a folder without the add-in falls back to the exe's.
        SetRegistryValue("HKCR\SAP.BusinessExplorer.Analyzer", "Path", Home)
        InOrder(Run(""), "BExAnalyzer.GetXlaPath: XLA not found at " & Home & "\BExAnalyzer.xla",
                "Excel: Workbooks.Open " & Path.Combine(ExeFolder, "BExAnalyzer.xla"))
    End Sub

    <Fact>
    Public Sub MinimumVersionAboveTheAddInQuitsExcel()
        ' The stub's add-in version 7.0.1000 is compared by its last part, 1000. 99999 is above
        ' it, so Excel quits before the message box, which fails since Run removes DISPLAY.
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,ZQUERY1,100,", "", "", "", "99999", "Update && please"),
                "BExAnalyzer.xla Minimum Version: 99999; BExAnalyzer.xla Actual Version: 1000", "Excel: Quit",
                "System.Windows.Forms")
        ' 1001 is just above 1000, so the XML form must quit too. &amp; is XML's ampersand.
        Assert.Contains("Excel: Quit", Request("<?xml version=""1.0""?><RRMX><MIN_ANA_VERSION>1001</MIN_ANA_VERSION><MESSAGE>Update &amp;&amp;</MESSAGE></RRMX>"))

        ' A minimum equal to 1000 is met, so Excel stays and the query runs.
        Dim lOutput = Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,ZQUERY1,100,", "", "", "", "1000", "Update && please")
        Assert.DoesNotContain("Excel: Quit", lOutput)
        Assert.Contains("BExAnalyzer.xla: runQuery ZQUERY1", lOutput)
    End Sub

    <Fact>
    Public Sub AddInsAreLoadedOnStartup()
        Dim lTools = Path.Combine(Home, "Tools Addin.xla")
        File.WriteAllText(lTools, "")
        SetRegistryValue("HKCU\Software\SAP\BEx\Analyzer", "LoadAddinsOnStartup", "1")
        Dim lOptions = "HKCU\Software\Microsoft\Office\16.0\Excel\Options"
        ' The /R and the quotes must be stripped, as the add-in is expected to open by its plain
        ' path.
        SetRegistryValue(lOptions, "OPEN", "/R """ & lTools & """")
        ' The .xll goes to RegisterXLL. Only the call is checked, though the stub returns False
        ' for the absent file.
        SetRegistryValue(lOptions, "OPEN1", Path.Combine(Home, "calc.xll"))
        ' The stub's Workbooks.Open throws for this absent file, and the run must report it yet
        ' still succeed.
        SetRegistryValue(lOptions, "OPEN2", Path.Combine(Home, "missing.xla"))
        ' This BExAnalyzer.xla must be skipped: its path may not appear in the output at all.
        SetRegistryValue(lOptions, "OPEN3", Path.Combine(Home, "BExAnalyzer.xla"))
        Dim lOutput = Run("")
        ' The registry lists the values in no fixed order.
        InOrder(lOutput, "Excel: Workbooks.Open " & lTools, "Excel: RunAutoMacros 1 of Tools Addin.xla")
        Assert.Contains("Excel: RegisterXLL " & Path.Combine(Home, "calc.xll"), lOutput)
        Assert.Contains("BExAnalyzer: error loading Addin " & Path.Combine(Home, "missing.xla"), lOutput)
        InOrder(lOutput, "Excel: Workbooks.Open " & Path.Combine(ExeFolder, "BExAnalyzer.xla"), "BExAnalyzer: Main - Succeeded!")
        Assert.DoesNotContain(Path.Combine(Home, "BExAnalyzer.xla"), lOutput)
    End Sub

    <Fact>
    Public Sub TraceIsAlsoWrittenToAFile()
        Dim lTraces = Path.Combine(Home, "BW", "Analyzer", "Traces")
        Directory.CreateDirectory(lTraces)
        SetRegistryValue("HKCU\Software\SAP\BEx\Analyzer", "TraceBExAnalyzerProject", "true")
        Run("")
        ' Single demands exactly one trace file under Home, which Run passes as HOME.
        Dim lFile = Directory.GetFiles(lTraces, "BexAnalyzer_*_0.log").Single()
        Assert.Contains("BExAnalyzer: Main - Succeeded!", File.ReadAllText(lFile))
    End Sub

End Class
