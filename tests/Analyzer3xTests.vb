Imports System.IO
Imports Xunit

''' <summary>
''' xUnit makes a new instance for each test and the base constructor creates Home first, so the
''' add-in folder and registry value set here last for one test only.
''' </summary>
Public Class Analyzer3xTests
    Inherits Launcher

    ''' <summary>StartBExAnalyzer3x finds sapbex.xla through the Path of HKCR\SAP.BusinessExplorer.Analyzer.</summary>
    Public Sub New()
        ' An empty file is enough, since the Excel stub's Workbooks.Open checks only that the file
        ' exists.
        Directory.CreateDirectory(Path.Combine(Home, "addins"))
        File.WriteAllText(Path.Combine(Home, "addins", "sapbex.xla"), "")
        SetRegistryValue("HKCR\SAP.BusinessExplorer.Analyzer", "Path", Path.Combine(Home, "addins"))
    End Sub

    <Fact>
    Public Sub WorkbookOpensAfterLogOn()
        ' The Data fields are system, user, language, server, system number, workbook, query,
        ' client and tool. The 3.x logon gets them as 0, user, system, server, the system number
        ' unchanged as 01, language, client and four empty values.
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,WB1,,100,ANA_3X"),
                "Excel: RunAutoMacros 1 of sapbex.xla", "sapbex.xla: LogOnWithParameters 0, JDOE, BWP, bwhost, 01, EN, 100, , , , ",
                "sapbex.xla: sapBEXreadWorkbook WB1")
    End Sub

    <Fact>
    Public Sub QueryGetsItsVariablesThroughASheet()
        ' The stub prints each Range row as its cells joined by " | ". The sheet is Sheet1 because
        ' the new query's workbook starts with no sheets. Matching is ordinal, so the macro names
        ' must keep this casing.
        Dim lExpected = Function(iRows() As String) {"sapbex.xla: sapBEXnewQuery ZQUERY1", "Excel: Worksheets.Add Sheet1", "sapbex.xla: SAPBEXsetVariables"}.
            Concat(iRows).Concat({"Excel: DisplayAlerts False", "Excel: Worksheet.Delete Sheet1", "sapbex.xla: SAPBEXrefresh True"}).ToArray()
        ' V2 has no LOW, so its third cell is never set and Range.Rows yields Nothing for it,
        ' printed as empty after the last " | ".
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,ZQUERY1,100,ANA_3X", "", "", "",
                        "VNAM=V1:SIGN=I:LOW=0001", "VNAM=V2:SIGN=E"),
                lExpected({"  V1 | I | 0001", "  V2 | E | "}))
        ' Each of the 21 RRX_VAR elements becomes one cell in document order, and empty elements
        ' such as HIGH give empty cells.
        InOrder(Request("<?xml version=""1.0""?><RRMX><CONNECTION><SYSTEM>BWP</SYSTEM><USER>JDOE</USER><SERVER>bwhost</SERVER>",
                        "<SYSNO>01</SYSNO></CONNECTION><OPEN_OBJECT><COMPID>ZQUERY1</COMPID></OPEN_OBJECT><TOOL>ANA_3X</TOOL>",
                        "<VAR_TABLE><RRX_VAR><VNAM>V1</VNAM><VARTYP>1</VARTYP><VPARSEL>P</VPARSEL><SIGN>I</SIGN><OPT>EQ</OPT>",
                        "<LOW>0001</LOW><LOW_EXT>1</LOW_EXT><HIGH></HIGH><HIGH_EXT></HIGH_EXT><LOWTXT>One</LOWTXT>",
                        "<LOWTXT_LEN>3</LOWTXT_LEN><HIGHTXT></HIGHTXT><HIGHTXT_LEN>0</HIGHTXT_LEN><HRYTXT></HRYTXT>",
                        "<HRYTXT_LEN>0</HRYTXT_LEN><VTXT>Var</VTXT><VTXT_LEN>3</VTXT_LEN><HELP_AVAIL>X</HELP_AVAIL>",
                        "<MSG_NR>0</MSG_NR><IOBJNM>0CALYEAR</IOBJNM><LOW_CMP>0001</LOW_CMP></RRX_VAR></VAR_TABLE></RRMX>"),
                lExpected({"  V1 | 1 | P | I | EQ | 0001 | 1 |  |  | One | 3 |  | 0 |  | 0 | Var | 3 | X | 0 | 0CALYEAR | 0001"}))
    End Sub

    <Fact>
    Public Sub LaunchVersionLegacyStartsThe3xAddIn()
        Dim lRequest = {"[Request]", "Data=BWP,JDOE,EN,bwhost,01,,,100,"}
        Assert.Contains("Excel: RunAutoMacros 1 of BExAnalyzer.xla", Request(lRequest))
        ' Request writes the file anew on each call, so the same lines run again after the
        ' launcher has deleted the file.
        SetRegistryValue("HKCU\Software\SAP\BEx\Analyzer", "LAUNCH_VERSION", "LEGACY")
        InOrder(Request(lRequest), "BExAnalyzer Tool: 'ANA_3X'", "Excel: RunAutoMacros 1 of sapbex.xla")
    End Sub

    <Fact>
    Public Sub UserSettingsLaunchLegacyVersionStartsThe3xAddIn()
        ' The stub reads this string through CBool, which turns "True" into True.
        SetRegistryValue("HKCU\Software\SAP\BEx\Analyzer", "LaunchLegacyVersion", "True")
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,,100,"),
                "BExAnalyzer Tool: 'ANA_3X'", "sapbex.xla: LogOnWithParameters 0, JDOE")
    End Sub

    <Fact>
    Public Sub MinimumVersionAboveTheAddInQuitsExcel()
        ' 99999 follows the three empty lines. Only the "BExAnalyzer 3x: " prefix is matched, so
        ' the message text itself is not checked.
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,WB1,,100,ANA_3X", "", "", "", "99999", "Update && please"),
                "Excel: RunAutoMacros 1 of sapbex.xla", "Excel: Quit", "BExAnalyzer 3x: ")
        ' An empty message reaches the message box too, which fails here for want of a display.
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,WB1,,100,ANA_3X", "", "", "", "99999", ""),
                "Excel: Quit", "BExAnalyzer 3x: ", "System.Windows.Forms")
    End Sub

End Class
