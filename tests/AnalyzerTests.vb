Imports System.IO
Imports Xunit

Public Class AnalyzerTests
    Inherits Launcher

    <Fact>
    Public Sub NoArgumentStartsExcelWithTheAddIn()
        ' The add-in is expected from ExeFolder, the src build folder matching the tests' own.
        InOrder(Run(""), "Excel: Visible True",
                "Excel: Workbooks.Open " & Path.Combine(ExeFolder, "BExAnalyzer.xla"),
                "Excel: RunAutoMacros 1 of BExAnalyzer.xla", "BExAnalyzer: Main - Succeeded!")
    End Sub

    <Fact>
    Public Sub WorkbookPathSplitAtSpacesIsOpenedAndKept()
        ' Run appends this path unquoted, so the process gets it split at its two spaces into
        ' three arguments, which must be joined back into one file name.
        Dim lWorkbook = Path.Combine(Home, "My Reports", "Sales 2026.xlsx")
        Directory.CreateDirectory(Path.GetDirectoryName(lWorkbook))
        File.WriteAllText(lWorkbook, "")
        InOrder(Run(lWorkbook), "Excel: RunAutoMacros 1 of BExAnalyzer.xla", "Excel: Workbooks.Open " & lWorkbook)
        ' The workbook must survive the run, unlike a request file, which Request requires to be
        ' deleted.
        Assert.True(File.Exists(lWorkbook))
    End Sub

    <Fact>
    Public Sub QueryOpensAfterLogOn()
        Dim lOutput = Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,ZQUERY1,100,", "", "", "")
        ' The system number 01 arrives as 1. The stub joins arguments with ", ", so the vbLf right
        ' after "False, " pins the last one, the ticket, as empty.
        InOrder(lOutput, "BExAnalyzer.xla: LogOn JDOE, BWP, bwhost, 1, 100, EN, , , , , False, " & vbLf,
                "BExAnalyzer.xla: runQuery ZQUERY1")
        ' Without variables no table is handed over, so GetConnect is never called.
        Assert.DoesNotContain("GetConnect", lOutput)
    End Sub

    <Fact>
    Public Sub QueryGetsItsVariablesAndTheRouterTicket()
        ' Variable fields split at colons and are percent-decoded, so A%3AB gives LOW=A:B. The two
        ' lines after the variables become the tenth and twelfth logon arguments.
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,ZQUERY1,100,", "", "", "",
                        "VNAM=V1:SIGN=I:LOW=A%3AB", "VNAM=V2:SIGN=E:LOW=5", "/H/gate/S/3299", "TICKET2"),
                "BExAnalyzer.xla: LogOn JDOE, BWP, bwhost, 1, 100, EN, , , , /H/gate/S/3299, False, TICKET2",
                "BExAnalyzer.xla: GetConnect.VarTable 2 rows", "BExAnalyzer.xla: GetConnect.ProcessRRMXQuerVar True",
                "BExAnalyzer.xla: runQuery ZQUERY1", "VNAM=V1, SIGN=I, LOW=A:B", "VNAM=V2, SIGN=E, LOW=5")
    End Sub

    <Fact>
    Public Sub WorkbookWithVariablesIsRefreshed()
        ' An ampersand separates fields too. The stub prints the runWorkbook call before the
        ' variable table, which fixes the order of the last two lines.
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,WB1,,100,", "", "", "", "VNAM=V1&LOW=7"),
                "BExAnalyzer.xla: GetConnect.VarTable 1 rows", "BExAnalyzer.xla: runWorkbook WB1, True", "VNAM=V1, LOW=7")
    End Sub

    <Fact>
    Public Sub XmlRequestWithVariables()
        ' VARTYP and VPARSEL are absent from RRX_VAR, yet they are expected as empty columns
        ' between VNAM and SIGN.
        InOrder(Request("<?xml version=""1.0""?>",
                        "<RRMX><CONNECTION><SYSTEM>BWP</SYSTEM><USER>JDOE</USER><LANGUAGE>EN</LANGUAGE><SERVER>bwhost</SERVER>",
                        "<SYSNO>01</SYSNO><CLIENT>100</CLIENT></CONNECTION><OPEN_OBJECT><COMPID>ZQUERY1</COMPID></OPEN_OBJECT>",
                        "<VAR_TABLE><RRX_VAR><VNAM>V1</VNAM><SIGN>I</SIGN><OPT>EQ</OPT><LOW>0001</LOW></RRX_VAR></VAR_TABLE></RRMX>"),
                "BExAnalyzer.xla: LogOn JDOE, BWP, bwhost, 1, 100, EN", "BExAnalyzer.xla: GetConnect.VarTable 1 rows",
                "BExAnalyzer.xla: runQuery ZQUERY1", "VNAM=V1, VARTYP=, VPARSEL=, SIGN=I, OPT=EQ, LOW=0001")
    End Sub

    <Fact>
    Public Sub XmlRequestWithoutVariables()
        ' The vbLf right after WB1 means runWorkbook gets the workbook alone, without the True
        ' that comes with a variable table.
        InOrder(Request("<?xml version=""1.0""?>",
                        "<RRMX><CONNECTION><SYSTEM>BWP</SYSTEM><USER>JDOE</USER><LANGUAGE>EN</LANGUAGE><SERVER>bwhost</SERVER>",
                        "<SYSNO>01</SYSNO><CLIENT>100</CLIENT></CONNECTION><OPEN_OBJECT><WBID>WB1</WBID></OPEN_OBJECT></RRMX>"),
                "BExAnalyzer.xla: LogOn JDOE, BWP, bwhost, 1, 100, EN", "BExAnalyzer.xla: runWorkbook WB1" & vbLf)
    End Sub

    <Fact>
    Public Sub QueryViewOpens()
        Assert.Contains("BExAnalyzer.xla: runQueryView QV1",
                        Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,QV1,100,ANA_OPEN_QV"))
    End Sub

    <Fact>
    Public Sub EmptyRequestStartsExcelWithoutLogOn()
        Dim lOutput = Request("")
        InOrder(lOutput, "Excel: RunAutoMacros 1 of BExAnalyzer.xla", "Logon Info was not provided")
        Assert.DoesNotContain("LogOn", lOutput)
    End Sub

    <Fact>
    Public Sub RequestWithoutUserOpensNothing()
        ' With the user empty, the stub's logon returns False, since its first argument is the
        ' user. The logon info then starts with that empty user.
        Dim lOutput = Request("[Request]", "Data=BWP,,EN,bwhost,01,,ZQUERY1,100,")
        InOrder(lOutput, "--- !!! A Connection could not be established !!! ---", "Logon Info: / BWP/ bwhost/ 1/ 100/ EN/ / ")
        Assert.DoesNotContain("runQuery", lOutput)
    End Sub

End Class
