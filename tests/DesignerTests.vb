Imports Xunit

Public Class DesignerTests
    Inherits Launcher

    <Fact>
    Public Sub QueryDesignerLogsOnWithTheFileValues()
        ' The designer tools log on through CommunicationFactory rather than an add-in. Its stub
        ' keeps the system number as Long, so 01 prints as 1, and the empty query field gives
        ' (none).
        InOrder(Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,,100,QD"),
                "CommunicationFactory.LogOnWithParameters: user JDOE, system BWP, server bwhost, sysno 1, client 100, language EN",
                "Query Designer: opens (none) on system BWP, client 100, user JDOE")
    End Sub

    <Fact>
    Public Sub QueryDesignerEditOpensTheQuery()
        Assert.Contains("Query Designer: opens ZQUERY1 on system BWP, client 100, user JDOE",
                        Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,ZQUERY1,100,QD_EDIT"))
    End Sub

    <Fact>
    Public Sub ReportDesignerStarts()
        Assert.Contains("Report Designer: opens (none) on system BWP, client 100, user JDOE",
                        Request("[Request]", "Data=BWP,JDOE,EN,bwhost,01,,,100,RD"))
    End Sub

    <Fact>
    Public Sub NonNumericSystemNumberStartsNoDesigner()
        ' XX can't be a system number, so the run must end in the critical error before any
        ' designer starts.
        Dim lOutput = Request("[Request]", "Data=BWP,JDOE,EN,bwhost,XX,,,100,QD")
        Assert.Contains("BExAnalyzer: Main - CriticalProgramError", lOutput)
        Assert.DoesNotContain("Designer:", lOutput)
    End Sub

End Class
