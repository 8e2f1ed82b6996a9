' Launches one of several reporting front ends from a command-line argument that names either a
' request file (any extension containing "bex") or an ordinary file to open in Excel. A request
' file is parsed into the module-level p* fields, either as XML or as a line-based format.
' ApplySettings may then pick the legacy tool from registry or user settings. Main dispatches on
' pTool to the Excel add-in start, the legacy add-in start, or a designer logon followed by the
' designer start. The required order is trace setup, parsing, ApplySettings, then the start
' function, and Main deletes the request file afterwards whatever the outcome.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Globalization
Imports System.Threading.Thread
Imports System.Web

Imports com.sap.bi.et
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExTools

''' <summary>
''' All state lives in private module-level fields that Main fills once and the start functions
''' read, so each process handles exactly one request.
''' </summary>
Module BExAnalyzer

#Region "Constants"

    ' definition of BI Modules called by the BExAnalyzer
    ' these modules will be called either for BEx Analyzer using New Analyzer Architecture or for kill Task
    Private Const cToolBExAnalyzerQueryView As String = "ANA_OPEN_QV"   ' BEx Analyzer with Query or Workbook
    Private Const cToolReportDesignerStart As String = "RD"             ' Report Designer
    Private Const cToolQueryDesignerStart As String = "QD"              ' Query Designer
    Private Const cToolQueryDesignerEdit As String = "QD_EDIT"          ' Query Designer Edit
    Private Const cTool3xAnalyzer As String = "ANA_3X"                  ' BEx Analyzer for Excel

    ''' <summary>
    ''' TracesFolder joins these three names under the TEMP folder, giving TEMP\BW\Analyzer\Traces.
    ''' </summary>
    Private Const cFolderTraces As String = "Traces"
    Private Const cFolderBW As String = "BW"
    Private Const cFolderAnalyzer As String = "Analyzer"

    ' XML Elements: see schema "RRMX_Schema.xsd"

#End Region 'Constants

#Region "Properties"

    ''' <summary>
    ''' Filled by ExtractFileContent from the request file. They stay Nothing when no request file
    ''' was read, and VB compares Nothing equal to "" in the checks that follow.
    ''' </summary>
    Private pSystem As String
    Private pUser As String
    Private pLanguage As String
    Private pServer As String
    Private pSysNo As String
    Private pWbid As String
    Private pCompid As String
    Private pClient As String
    Private pTool As String
    Private pSNCName As String
    Private pSNCQuality As String
    Private pTicket As String

    ''' <summary>
    ''' Passed as the last argument of the add-in LogOn call. It comes from the XML Ticket2 element,
    ''' or from the line that follows the router entry in the line format.
    ''' </summary>
    Private pTicket2 As String = "" 'will be filled with unicode ticket value
    ''' <summary>
    ''' Nothing turns off the add-in version check in CreateBexAnalyzerExcelApplication and
    ''' StartBExAnalyzer3x; otherwise it holds the minimum last version segment as a number string.
    ''' </summary>
    Private pMinAnaVersion As String = Nothing
    ''' <summary>
    ''' Text shown in the message box when the add-in version is too low; every "&amp;&amp;" in it
    ''' is replaced by the actual version.
    ''' </summary>
    Private pMessage As String = Nothing
    ''' <summary>
    ''' Variable selections; stays Nothing when the request carries none. Start functions treat
    ''' Nothing and zero rows alike.
    ''' </summary>
    Private pVarTable As DataTable = Nothing

    ''' <summary>
    ''' Holds the last entry starting with "/H/" in the line format, or the XML Router element.
    ''' </summary>
    Private pRouter As String = "" 'will be filled with saprouter name value
    ''' <summary>
    ''' Only the XML format sets this; it is forwarded to the Query Designer logon, while the Report
    ''' Designer logon always passes False.
    ''' </summary>
    Private pWithGUI As Boolean = False

    ''' <summary>
    ''' Text is looked up through BExTextPool by text class and number, with the English string as
    ''' the fallback.
    ''' </summary>
    Public ReadOnly Property AlreadyStarted() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "784", "Please close Excel before you start the BExAnalyzer", New String() {})
        End Get
    End Property

    Friend ReadOnly Property BusinessExplorer() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "687", "Business Explorer", New String() {})
        End Get
    End Property

    ''' <summary>
    ''' Static reads TEMP only once per process. If TEMP is unset, the Nothing value joins as an
    ''' empty string and the result becomes "\BW\Analyzer\Traces".
    ''' </summary>
    Private ReadOnly Property TracesFolder() As String
        Get
            Static TempPath As String = System.Environment.GetEnvironmentVariable("TEMP")
            TracesFolder = TempPath + "\" + cFolderBW + "\" + cFolderAnalyzer + "\" + cFolderTraces
        End Get
    End Property

#End Region

#Region "Main()"

    ''' <summary>
    ''' Runs on a single-threaded apartment, which the COM automation of Excel and of the designer
    ''' components uses.
    ''' </summary>
    <STAThread()> _
    Sub Main(ByVal ParamArray iArray() As String)

        Dim lFilePath As String = Nothing
        Dim lFileExtension As String = Nothing
        Dim lFileExists As Boolean
        Dim lRequestFile As Boolean = True
        Dim oExcel As Object = Nothing
        Dim lParametersFound As Boolean = False ' will be changed to True if the request file holds parameters

        ' Called first so that RFC_TRACE_DIR is set before any connection, and so that every later
        ' Trace line can reach the optional log file.
        ActivateTrace()
        ' Arguments are joined with single spaces, so an unquoted path split by the shell is
        ' rebuilt, e.g. "C:\My" and "req.bex" give "C:\My req.bex".
        lFilePath = FileHelper.GetFilePath(iArray)
        lFileExists = FileHelper.DoesFileExist(lFilePath)
        ' A path to a missing file is treated like no argument at all; GetFileExtension then
        ' returns "" and the request-file flag turns False below.
        If lFileExists = False Then lFilePath = Nothing
        lFileExtension = GetFileExtension(lFilePath)
        ' Any extension containing "bex" counts as a request file. GetFileExtension lowercases the
        ' extension, so "REQ.BEX" matches too.
        If InStr(lFileExtension, "bex") = 0 Then lRequestFile = False
        Trace.WriteLine("***********************************************************")
        Trace.WriteLine("BExAnalyzer.exe called:")
        Trace.WriteLine("  - File Path: " & lFilePath)
        Trace.WriteLine("  - File Extension: " & lFileExtension)
        ' The origin trace is only a guess from the argument: no path, a request file, or some
        ' other file.
        If lFilePath Is Nothing Then
            Trace.WriteLine("  triggered from Windows")
        Else
            If lRequestFile = True Then
                Trace.WriteLine("  triggered from BW server using transaction RRMX/RRMXP")
            Else
                Trace.WriteLine("  triggered from ???")
            End If
        End If
        Trace.WriteLine("***********************************************************")

        Try
            ' Without a request file, Excel is started with its add-ins. An existing file given as
            ' the argument is opened as a workbook, and no logon takes place.
            If lRequestFile = False Then
                ' Basis Area RRMX/RRMXP
                oExcel = CreateBexAnalyzerExcelApplication()
                ' The open is attempted only when the argument named an existing file.
                If lFilePath Is Nothing = False Then
                    ' file name parameter is given by the caller
                    If lFileExists = True Then
                        ' parameter is used to open the given workbook directly
                        Try
                            ' An open failure is only traced. Excel keeps running and Main still
                            ' reports success because oExcel is set.
                            oExcel.Workbooks.Open(lFilePath)
                        Catch ex As COMException
                            Trace.WriteLine("BExAnalyzer: Main - Open Workbook File - " & ex.Message)
                            ' do not raise error in this case
                        End Try
                    End If
                End If
            Else
                ' Tools Area RRMXP
                ' A request file is given and is read for retrieving the parameters
                If lFilePath Is Nothing = False Then
                    If lFileExists = True Then
                        ' lParametersFound becomes the iLogon argument of StartBExAnalyzer. It is True
                        ' for any non-empty command file, and False when the file is missing or
                        ' empty.
                        lParametersFound = ExtractFileContent(lFilePath)
                    End If
                End If
                ' Must run after parsing, because ApplySettings only acts when the request gave no
                ' workbook id, no component id and no tool.
                ApplySettings()
                Trace.WriteLine("BExAnalyzer Tool: '" & pTool & "'")
                ' Exit Try skips the Select Case, but the Finally block still traces the result
                ' and deletes the request file.
                If pTool = "" Or pTool = cToolBExAnalyzerQueryView Then
                    ' BEx Analyzer for Excel Open View, logging on when the request file held parameters
                    oExcel = StartBExAnalyzer(lParametersFound)
                    Exit Try
                End If
                ' An unknown tool code matches no Case, leaves oExcel Nothing, and the Finally
                ' block traces it as a failure.
                Select Case pTool
                    ' The designer branches never set oExcel, so the Finally trace reports
                    ' "failed" for them even when the designer ran.
                    Case cToolQueryDesignerStart
                        ' Query Designer
                        If LogonWithParameters(Application.QueryDesigner, pUser, pSystem, pServer, pSysNo, pLanguage, pClient, pSNCName, pSNCQuality, pTicket, pRouter, pWithGUI) = True Then
                            StartQueryDesigner()
                        End If
                    ' The edit variant passes the component id from the request as the query name
                    ' to open.
                    Case cToolQueryDesignerEdit
                        ' Query Designer Edit
                        If LogonWithParameters(Application.QueryDesigner, pUser, pSystem, pServer, pSysNo, pLanguage, pClient, pSNCName, pSNCQuality, pTicket, pRouter, pWithGUI) = True Then
                            StartQueryDesigner(pCompid)
                        End If
                    ' The Report Designer always logs on with the GUI flag False, whatever the
                    ' request held.
                    Case cToolReportDesignerStart
                        ' Report Designer
                        If LogonWithParameters(Application.ReportDesigner, pUser, pSystem, pServer, pSysNo, pLanguage, pClient, pSNCName, pSNCQuality, pTicket, pRouter, False) = True Then
                            StartReportDesigner()
                        End If
                    ' The legacy start logs on itself, through the add-in macros rather than
                    ' CommunicationFactory.
                    Case cTool3xAnalyzer
                        ' BEx Analyzer for Excel
                        oExcel = StartBExAnalyzer3x(pMinAnaVersion, pMessage)
                End Select
            End If
        Catch ex As Exception
            ' Any exception from parsing or starting, including the wrapped "FormatIssue" and
            ' "CriticalProgramError", ends here. Excel is quit only if oExcel was already assigned
            ' in Main.
            Trace.WriteLine("BExAnalyzer: Main - " & ex.Message())
            If oExcel Is Nothing = False Then
                Trace.WriteLine("BExAnalyzer: Main - Excel.Application Object was terminated")
                oExcel.Quit()
                oExcel = Nothing
            End If
        Finally
            ' Success is judged only by whether an Excel object is held at this point.
            If oExcel Is Nothing Then
                Trace.WriteLine("BExAnalyzer: Main - Excel.Application Object failed")
            Else
                Trace.WriteLine("BExAnalyzer: Main - Succeeded!")
            End If
            ' The trace is closed before the file deletion, so nothing about the deletion is
            ' logged.
            Trace.Close()
            ' A request file is deleted after every run, successful or not, and a failed deletion
            ' is ignored. Other files passed as the argument are never deleted.
            If lRequestFile = True Then
                If lFilePath Is Nothing = False Then
                    If FileHelper.DoesFileExist(lFilePath) Then
                        Try
                            'Delete the file
                            System.IO.File.Delete(lFilePath)
                        Catch ex As Exception
                            'No further exception handling required
                        End Try
                    End If
                End If
            End If
        End Try
    End Sub

#End Region 'Main()

    ''' <summary>
    ''' RFC_TRACE_DIR is set for this process only when it is unset, so an existing value takes
    ''' precedence. A file listener is added only when the analyzer's TraceBExAnalyzerProject
    ''' registry value is "X" or "TRUE", compared after ToUpper.
    ''' </summary>
    Private Sub ActivateTrace()

        ' check and prepare traces

        If Environment.GetEnvironmentVariable("RFC_TRACE_DIR") Is Nothing Then
            Environment.SetEnvironmentVariable("RFC_TRACE_DIR", TracesFolder)
        End If

        ' for 2008 add a trace file

        Dim idotraceoption As Boolean
        Try
            ' A missing key leaves tracing off. A missing value makes value Nothing, so ToUpper
            ' throws, the Catch swallows it, and tracing stays off as well.
            Dim iKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\Analyzer")
            If iKey IsNot Nothing Then
                Dim value As String = iKey.GetValue("TraceBExAnalyzerProject")
                If value.ToUpper().Equals("X") Or value.ToUpper().Equals("TRUE") Then
                    idotraceoption = True
                Else
                    idotraceoption = False
                End If
            End If
        Catch ex As Exception
            'No further exception handling required
        End Try

        Dim ioTime As DateTime
        Dim ioTimeString As String
        Dim ioTraceName As String
        Dim ioCounter As Integer

        ' The date and time parts are not zero-padded, so a time of 9:05:07 adds "_9_5_7" to the
        ' name.
        If idotraceoption Then
            ioTime = DateTime.Now
            ioTimeString = ioTime.Year.ToString + "_" + ioTime.Month.ToString + _
                "_" + ioTime.Day.ToString + "_" + ioTime.Hour.ToString + _
                "_" & ioTime.Minute & "_" & ioTime.Second

            ' The name ends with "_" so that the counter appended below follows it directly.
            ioTraceName = TracesFolder + "\BexAnalyzer_" + ioTimeString + "_"

            'search next free filename (seldom more than one loop needed)
            While File.Exists(ioTraceName & ioCounter & ".log")
                ioCounter = ioCounter + 1
            End While

            ioTraceName = ioTraceName & ioCounter & ".log"

            Try
                ' File.Create does not create missing folders. Without an existing Traces folder
                ' the exception is swallowed and no log file is written.
                Trace.Listeners.Add(New TextWriterTraceListener(File.Create(ioTraceName)))
            Catch ex As Exception
                'No further exception handling required
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns the lowercased, trimmed text after the last dot in the whole path, or "" when there
    ''' is no dot or the path is Nothing.
    ''' </summary>
    Private Function GetFileExtension(ByVal iFilePath As String) As String
        If InStr(iFilePath, ".") = 0 Then
            GetFileExtension = ""
        Else
            ' InStr is 1-based, and each hit restarts the search one past the dot. For
            ' "C:\a.b\req.bex" the hits are at 5 and 11, so Mid starts at 12 and gives "bex".
            Dim ioLastIndex As Integer = 1
            Dim ioThisIndex As Integer = 0
            While ioLastIndex <> 0
                ioLastIndex = InStr(ioLastIndex, iFilePath, ".")
                If ioLastIndex <> 0 Then
                    ioLastIndex = ioLastIndex + 1
                    ioThisIndex = ioLastIndex - 1
                End If
            End While
            GetFileExtension = Trim(Mid(iFilePath, ioThisIndex + 1)).ToLower
        End If
    End Function

    ''' <summary>
    ''' Fills the p* fields from a request file in one of two formats. Returns False only for an
    ''' empty file, and True otherwise even when fields stay empty.
    ''' </summary>
    Private Function ExtractFileContent(ByVal iFilePath As String) As Boolean
        Dim lContent As String = Nothing
        ' The whole text is read here to detect the format; the line format is later read again
        ' through GetFileLines.
        Dim iTextReader As TextReader = New StreamReader(iFilePath)
        Dim lRouterIndex = 0

        lContent = iTextReader.ReadToEnd()
        iTextReader.Close()
        ' content is empty? stop
        If lContent.Length <= 0 Then
            Return False
        End If

        ' RRMX can also be called with <?Xml version format - Start
        If lContent.Substring(0, 20).ToLower.Trim.StartsWith("<?xml") Then
            Dim ioResult = Deserialize(lContent)
            pSystem = ioResult.Connection.System
            pUser = ioResult.Connection.User
            pLanguage = ioResult.Connection.Language
            pServer = ioResult.Connection.Server
            pSysNo = ioResult.Connection.SysNo
            pClient = ioResult.Connection.Client
            pSNCName = ioResult.Connection.SNCName
            pSNCQuality = ioResult.Connection.SNCQuality
            pTicket = ioResult.Connection.Ticket
            pTicket2 = ioResult.Connection.Ticket2
            pRouter = ioResult.Connection.Router

            pWbid = ioResult.OpenObject.WorkbookID
            pCompid = ioResult.OpenObject.QueryID
            pTool = ioResult.Tool
            pMinAnaVersion = ioResult.MinAnaVersion
            pMessage = ioResult.Message

            ' Variables are converted only when the array has elements; otherwise pVarTable keeps
            ' its earlier value of Nothing.
            If ioResult.Var IsNot Nothing AndAlso ioResult.Var.Length > 0 Then
                pVarTable = ExtractVarTableFromXML(ioResult.Var)
            End If

            ' pWithGUI is set only in the XML branch; the line format leaves it False.
            pWithGUI = ioResult.With_GUI

        Else ' RRMX can also be called with <?Xml version format - End

            ' In the line format, the first line is skipped. The next line holds comma-separated
            ' connection data prefixed with "Data=", and each later line holds one value.
            Dim ioLines = FileHelper.GetFileLines(iFilePath)
            ' Padding to 5 lines keeps RemoveAt(0) and the indexing below valid for short files.
            ' After the removal at least 4 lines remain, so ioValues ends with at least 9 + 3 = 12
            ' entries.
            ioLines.EnsureValues(5)
            ioLines.RemoveAt(0)

            Dim ioValues As New StringArrayList
            Trace.WriteLine("------------- File content ------------- ")
            ' ioValues index 0 to 8 come from the comma-separated line, and later lines follow. A
            ' line with more than 9 fields shifts every later index.
            For i = 0 To ioLines.Count - 1
                If i = 0 Then
                    Dim ioSub = New StringArrayList()
                    ioSub.Add(ioLines(i).Split(","))
                    ' For example "Data=SYS,USR,EN,host,00,WB1,,100," gives pSystem "SYS", pSysNo
                    ' "00", pWbid "WB1", pCompid "", pClient "100" and pTool "". Missing trailing
                    ' fields are padded with "".
                    ioSub.EnsureValues(9)
                    ' Only the first field loses its "Data=" label; Replace removes it wherever it
                    ' occurs in that field.
                    ioSub(0) = ioSub(0).Replace("Data=", "") 'remove label text
                    ioValues.Add(ioSub)
                    Trace.WriteLine("System " & ioValues.Item(0) & "; User " & ioValues.Item(1))
                Else
                    ioValues.Add(ioLines(i))
                    Trace.WriteLine(ioLines(i))
                End If
            Next
            Trace.WriteLine("------------- End of File Content -------------")
            Trace.WriteLine(" ")
            Trace.Flush()

            ' set default values
            pSystem = ioValues(0)
            pUser = ioValues.Item(1)
            pLanguage = ioValues.Item(2)
            pServer = ioValues(3)
            pSysNo = ioValues(4)
            pWbid = ioValues(5)
            pCompid = ioValues(6)
            pClient = ioValues(7)
            pTool = ioValues(8)
            pSNCName = ioValues(9)
            pSNCQuality = ioValues(10)
            pTicket = ioValues(11)

            ' By default entries 12 and 13 are the minimum version and the message, and variables
            ' start at 14. If entry 12 already starts with "VNAM=", there is neither version nor
            ' message, and variables start at 12.
            Dim iVariablesStart As Integer = 14

            If ioValues.Count > 12 Then
                pMinAnaVersion = ioValues(12)
                If pMinAnaVersion.StartsWith("VNAM=") Then
                    iVariablesStart = 12
                    pMinAnaVersion = Nothing
                End If
            End If

            ' The message is read only when a version is present. An empty message becomes
            ' Nothing, which the version check turns back into "".
            If pMinAnaVersion IsNot Nothing Then
                If ioValues.Count > 13 Then
                    pMessage = ioValues(13)
                    If pMessage = "" Then
                        pMessage = Nothing
                    End If
                End If
            End If

            ' check if variables are present
            If ioValues.Count > iVariablesStart Then
                ' Lines from iVariablesStart on that start with "VNAM=" become table rows; other
                ' lines in that range are ignored there.
                pVarTable = ExtractVarTableFromCommaSeparatedContent(ioValues, iVariablesStart)
            End If

            ' search the router entrie (last entry that has two "/" encapsulated)
            For ioEntrieCounter = ioValues.Count - 1 To 0 Step -1
                ' The search runs backwards, so the last "/H/" entry wins. When none matches,
                ' pRouter keeps its initial "" and lRouterIndex stays 0.
                If ioValues(ioEntrieCounter).StartsWith("/H/") Then
                    pRouter = ioValues(ioEntrieCounter)
                    lRouterIndex = ioEntrieCounter
                    Exit For
                End If
            Next

            ' if another entrie follows the router, it is the new ticket (instead SNC)
            If lRouterIndex > 0 AndAlso (ioValues.Count - 1) > lRouterIndex Then
                ' The entry right after the router becomes pTicket2, e.g. a router at index 12 in
                ' 14 entries takes entry 13.
                pTicket2 = ioValues(lRouterIndex + 1)
            End If

        End If


        Return True
    End Function

#Region "BExAnalyzer 8.0"

    ''' <summary>
    ''' Any malformed XML is rethrown as a generic exception, which Main's Catch traces. Only the
    ''' first RRMX element anywhere in the document is deserialized.
    ''' </summary>
    Private Function Deserialize(ByVal iXMLString As String) As BExDeSer_RRMX

        Dim doc As New XmlDocument
        Try
            doc.LoadXml(iXMLString)
        Catch ex As XmlException
            Throw New System.Exception("CritialProgramError", ex)
        End Try

        Dim nodes As XmlNodeList
        nodes = doc.GetElementsByTagName("RRMX")

        If nodes.Count > 0 Then
            Dim nodeXML As String = nodes.Item(0).OuterXml
            Dim nodeReader As XmlTextReader
            ' The reader parses the element's OuterXml as a fragment, so the serializer sees RRMX
            ' as its root element.
            nodeReader = New XmlTextReader(nodeXML, XmlNodeType.Element, Nothing)
            Dim serializer As New XmlSerializer(GetType(BExDeSer_RRMX))
            Return CType(serializer.Deserialize(nodeReader), BExDeSer_RRMX)
        Else
            ' Without an RRMX element a default instance is returned, with whatever defaults that
            ' class gives its members.
            Return (New BExDeSer_RRMX())
        End If
    End Function

    ''' <summary>
    ''' Column names come from the first "VNAM=" entry at or after iVariablesStart. Rows come from
    ''' every such entry, so all entries must use only keys present in the first one, or
    ''' DataRow.Item throws ArgumentException.
    ''' </summary>
    Private Function ExtractVarTableFromCommaSeparatedContent(ByVal iValues As StringArrayList, ByVal iVariablesStart As Integer) As DataTable
        ' cereate DataTable new for filling with pParameter
        Dim ioVarTable As New DataTable
        Dim ioColumn As DataColumn
        Dim lValue As String = Nothing
        ' Only the first matching entry is needed here to define the columns.
        For j As Integer = iVariablesStart To iValues.Count - 1

            If iValues(j).StartsWith("VNAM=") Then
                ' variable definitions are given
                lValue = iValues(j)
                Exit For
            End If

        Next

        ' Without any "VNAM=" entry the table has no columns and no rows, which the start
        ' functions treat as having no variables.
        If lValue Is Nothing = False Then
            ' first var name is present - analyze structure and add columns to table
            Trace.WriteLine("Workbook contains Variables")
            ' Pairs are separated by ":" and, when the entry contains no ":", by "&". For example
            ' "VNAM=V1&SIGN=I&OPT=EQ&LOW=A%20B" yields the columns VNAM, SIGN, OPT and LOW.
            Dim ioVariables = lValue.Split(":")
            If ioVariables.Length <= 1 Then
                ioVariables = lValue.Split("&")
            End If
            Dim ioKeyValuePair() As String
            For Each Variable In ioVariables
                ioKeyValuePair = Variable.Split("=")
                ' A key repeated within the first entry makes Columns.Add throw
                ' DuplicateNameException.
                ioColumn = New DataColumn(ioKeyValuePair(0), GetType(String))
                ioVarTable.Columns.Add(ioColumn)
                Trace.WriteLine("Var: " & ioColumn.ToString())
            Next
        End If

        For j As Integer = iVariablesStart To iValues.Count - 1
            If iValues(j).StartsWith("VNAM=") Then AppendVarRow(ioVarTable, iValues(j))
        Next

        Return ioVarTable
    End Function

    ''' <summary>
    ''' Adds one row from a single "VNAM=" entry. It splits the entry the same way as the column
    ''' setup, and keys without a value are left DBNull.
    ''' </summary>
    Private Sub AppendVarRow(ByVal iDataTable As DataTable, ByVal lValue As String)

        ' insert rows
        Dim ioDataRow As DataRow
        ioDataRow = iDataTable.NewRow()

        Dim ioKeyValuePair() As String

        Dim ioVariables = lValue.Split(":")
        If ioVariables.Length <= 1 Then
            ioVariables = lValue.Split("&")
        End If

        For Each Variable In ioVariables
            ioKeyValuePair = Variable.Split("=")
            ' Split("=") cuts at every "=", so only the text between the first and second "=" is
            ' stored. A literal "=" in a value must therefore arrive URL-encoded.
            If ioKeyValuePair.Length > 1 Then
                ' UrlDecode turns "%20" and "+" into spaces, so "LOW=A%20B" is stored as "A B".
                ioDataRow.Item(ioKeyValuePair(0)) = HttpUtility.UrlDecode(ioKeyValuePair(1))
            End If
        Next
        iDataTable.Rows.Add(ioDataRow)
    End Sub

    ''' <summary>
    ''' Builds a table with a fixed set of 21 string columns and one row per element. The column
    ''' order matters because Set3xVariables writes the columns to the worksheet by position.
    ''' </summary>
    Private Function ExtractVarTableFromXML(ByVal iVarArray As Array) As DataTable
        ' use work area for creation of data table
        Dim ioVarTable As New DataTable
        Dim ioColumn As DataColumn
        ' template DataTable for filling with variables
        ioColumn = New DataColumn("VNAM", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("VARTYP", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("VPARSEL", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("SIGN", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("OPT", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("LOW", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("LOW_EXT", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("HIGH", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("HIGH_EXT", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("LOWTXT", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("LOWTXT_LEN", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("HIGHTXT", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("HIGHTXT_LEN", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("HRYTXT", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("HRYTXT_LEN", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("VTXT", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("VTXT_LEN", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("HELP_AVAIL", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("MSG_NR", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("IOBJNM", GetType(String))
        ioVarTable.Columns.Add(ioColumn)
        ioColumn = New DataColumn("LOW_CMP", GetType(String))
        ioVarTable.Columns.Add(ioColumn)

        For Each ioVar In iVarArray
            ' Each element must be a BExDeSer_Var, or the cast throws.
            Dim avar As BExDeSer_Var = CType(ioVar, BExDeSer_Var)
            Dim ioRow As DataRow = ioVarTable.NewRow()
            ioRow.Item("VNAM") = avar.VNAM
            ioRow.Item("VARTYP") = avar.VARTYP
            ioRow.Item("VPARSEL") = avar.VPARSEL
            ioRow.Item("SIGN") = avar.SIGN
            ioRow.Item("OPT") = avar.OPT
            ioRow.Item("LOW") = avar.LOW
            ioRow.Item("LOW_EXT") = avar.LOW_EXT
            ioRow.Item("HIGH") = avar.HIGH
            ioRow.Item("HIGH_EXT") = avar.HIGH_EXT
            ioRow.Item("LOWTXT") = avar.LOWTXT
            ioRow.Item("LOWTXT_LEN") = avar.LOWTXT_LEN
            ioRow.Item("HIGHTXT") = avar.HIGHTXT
            ioRow.Item("HIGHTXT_LEN") = avar.HIGHTXT_LEN
            ioRow.Item("HRYTXT") = avar.HRYTXT
            ioRow.Item("HRYTXT_LEN") = avar.HRYTXT_LEN
            ioRow.Item("VTXT") = avar.VTXT
            ioRow.Item("VTXT_LEN") = avar.VTXT_LEN
            ioRow.Item("HELP_AVAIL") = avar.HELP_AVAIL
            ioRow.Item("MSG_NR") = avar.MSG_NR
            ioRow.Item("IOBJNM") = avar.IOBJNM
            ioRow.Item("LOW_CMP") = avar.LOW_CMP
            ioVarTable.Rows.Add(ioRow)
        Next
        Return ioVarTable

    End Function

#End Region

#Region "BExAnalyzer 7.x"

    ''' <summary>
    ''' Acts only when the request named no workbook, component or tool, which includes runs with no
    ''' request file, since Nothing equals "" here. The registry setting is checked first, then the
    ''' user settings COM object.
    ''' </summary>
    Private Sub ApplySettings()
        If pWbid = "" AndAlso pCompid = "" AndAlso pTool = "" Then
            ' Set defaults - service level 1
            Dim iKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\Analyzer\", False)
            If iKey IsNot Nothing Then
                ' The default "" makes a missing value count as not legacy.
                If iKey.GetValue("LAUNCH_VERSION", "") = "LEGACY" Then
                    ' Version and message are cleared so that the legacy start skips its add-in
                    ' version check.
                    pTool = cTool3xAnalyzer
                    pMinAnaVersion = Nothing
                    pMessage = Nothing
                End If
            End If
            If pTool = "" Then
                Try
                    ' The late-bound CreateObject fails when the class is not registered; the
                    ' Catch leaves pTool empty, so the current add-in is started.
                    If CreateObject("com.sap.bi.et.analyzer.addin.BExComUserSettings").LaunchLegacyVersion = True Then '7.0 or higher
                        ' set legacy version bol file path
                        pTool = cTool3xAnalyzer
                        pMinAnaVersion = Nothing
                        pMessage = Nothing
                    End If
                Catch ex As Exception
                    ' nothing set - pTool gets empty string
                    pTool = ""
                End Try
            End If
        End If
    End Sub

#Region "Start Functions"

    ''' <summary>
    ''' Returns a visible Excel instance with the add-in loaded. It returns Nothing when creation
    ''' fails, when any later step throws (Excel is then quit), or when the add-in version is below
    ''' iMinVersion (Excel is quit after the message).
    ''' </summary>
    Private Function CreateBexAnalyzerExcelApplication(Optional ByVal iMinVersion As String = Nothing, Optional ByVal iMessage As String = Nothing) As Object
        ' Description: generic function that creates an Excel.Application object, loads necessary add-ins and assures the instance is visible
        Dim oExcel As Object = Nothing
        Dim SBex_Add_In_Location As String
        Try
            ' Sets the culture of the current thread, so the late-bound Excel calls and the later
            ' CInt conversions run under en-US for the rest of the process.
            CurrentThread.CurrentCulture = New CultureInfo("en-US")
            oExcel = CreateObject("Excel.Application")
            Trace.WriteLine("Excel.Application object successfully created")
            oExcel.Visible = True

            Dim autoLoadValue As Boolean = False
            Dim iKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\Analyzer")
            If iKey IsNot Nothing Then
                Try
                    ' A missing value converts to False. A value that cannot convert to Boolean is
                    ' also treated as False.
                    autoLoadValue = CType(iKey.GetValue("LoadAddinsOnStartup"), Boolean)
                Catch ex As Exception
                    autoLoadValue = False
                End Try
            End If
            Trace.WriteLine("Load Addins On Startup = " & autoLoadValue)

            If autoLoadValue Then
                'Loop: Load add-ins from Register entries
                'Step 1: Identify the correct "Software\Microsoft\Office\nn.n\Excel\Options" registry key based on the Excel version
                Dim xlsVersion As String = oExcel.Version
                ' Excel's Version string, e.g. "16.0", selects the Options key. If no such key
                ' exists, the first two characters plus ".0" are tried, e.g. "14.1" becomes
                ' "14.0".
                iKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & xlsVersion & "\Excel\Options")
                If iKey Is Nothing Then
                    xlsVersion = CLng(Left(xlsVersion, 2)) & ".0"
                    iKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & xlsVersion & "\Excel\Options")
                End If
                If iKey IsNot Nothing Then
                    Dim ioValueNames() As String = iKey.GetValueNames
                    For iIndex As Integer = 0 To ioValueNames.Length - 1
                        ' Excel keeps its add-ins in value names starting with "OPEN", such as
                        ' OPEN and OPEN1. The main add-in is skipped here because step 2 loads it.
                        If ioValueNames(iIndex).StartsWith("OPEN") Then
                            SBex_Add_In_Location = iKey.GetValue(ioValueNames(iIndex))
                            SBex_Add_In_Location = SBex_Add_In_Location.Replace("""", "")
                            If SBex_Add_In_Location.EndsWith("BExAnalyzer.xla", StringComparison.OrdinalIgnoreCase) = False Then ' 8.2'
                                ' Excel stores the read-only switch as a "/R " prefix before the
                                ' path; the quotes were already stripped above.
                                If SBex_Add_In_Location.StartsWith("/R ", StringComparison.OrdinalIgnoreCase) Then
                                    SBex_Add_In_Location = SBex_Add_In_Location.Substring(3) 'remove '/R ' prefix
                                End If
                                Dim addIn As Object = Nothing
                                Try
                                    ' XLL files are registered through RegisterXLL. Other files
                                    ' are opened as workbooks, and their auto-open macros run,
                                    ' since the argument 1 is xlAutoOpen.
                                    If SBex_Add_In_Location.EndsWith("XLL", StringComparison.OrdinalIgnoreCase) = False Then
                                        addIn = oExcel.Workbooks.Open(SBex_Add_In_Location)
                                        If addIn IsNot Nothing Then
                                            addIn.RunAutoMacros(1)
                                        End If
                                        Trace.WriteLine("BExAnalyzer: Add-In loaded '" & SBex_Add_In_Location & "'")
                                    Else
                                        oExcel.RegisterXLL(SBex_Add_In_Location)
                                    End If
                                Catch ex As Exception
                                    ' If the open succeeded but a later step threw, the auto
                                    ' macros are still tried once. The error is traced either way.
                                    Try
                                        If addIn IsNot Nothing Then
                                            addIn.RunAutoMacros(1)
                                        End If
                                        Trace.WriteLine("BExAnalyzer: Add-In loaded '" & SBex_Add_In_Location & "'")
                                    Catch exAddin As Exception
                                        ' do not do anything
                                    End Try
                                    Trace.WriteLine("BExAnalyzer: error loading Addin " & SBex_Add_In_Location)
                                    Trace.WriteLine("BExAnalyzer: " & ex.Message)
                                    Trace.Flush()
                                End Try
                            End If
                        End If
                    Next
                End If
            End If

            'Step 2: Try to open the sapbex.xla or bw2analyzer.xla from the location given in the registry key
            SBex_Add_In_Location = GetXlaPath()
            ' The 15 characters cut off are "BExAnalyzer.xla", so the trace shows the folder with
            ' a trailing backslash.
            Trace.WriteLine("BExAnalyzer: Add-In Path '" & SBex_Add_In_Location.Substring(0, SBex_Add_In_Location.Length - 15) & "'")
            Try
                ' The add-in is looked up by name before opening. The Catch block opens it again
                ' after a one-second pause, and a failure there is only traced, so Excel continues
                ' without the add-in.
                If oExcel.Workbooks("BExAnalyzer.xla") Is Nothing = False Then
                    Dim addIn = oExcel.Workbooks.Open(SBex_Add_In_Location)
                    addIn.RunAutoMacros(1)    ' SP 8.3
                    Trace.WriteLine("BExAnalyzer: Add-In loaded '" & SBex_Add_In_Location & "'")
                End If
            Catch ex As COMException
                Try
                    'check if it is a COMException - 0x800706BE or 0x800706BA - e.g. during RC of AWL.xla or as virus scan alter, the file is not available and a COMException is thrown
                    'wait and try next possibility. If all try fails, just exit the application
                    'update: do not interupt work when problems occur - current work will be canceled and the bug should be fixed
                    Sleep(1000)
                    Dim addIn = oExcel.Workbooks.Open(SBex_Add_In_Location)
                    ' SP 8.4
                    addIn.RunAutoMacros(1)
                    Trace.WriteLine("BExAnalyzer: Add-In loaded '" & SBex_Add_In_Location & "'")
                Catch tryexLastTry As Exception
                    Trace.WriteLine("BExAnalyzer.xla cannot be loaded from location '" & SBex_Add_In_Location.Substring(0, SBex_Add_In_Location.Length - 15) & "'")
                    Trace.WriteLine("BExAnalyzer: " & tryexLastTry.Message)
                    Trace.Flush()
                End Try
            End Try

            ' The version check compares only the last dot segment of the add-in's Version
            ' property. Any error while reading or converting it is only traced, and the check is
            ' skipped.
            If iMinVersion Is Nothing = False Then
                Try
                    Dim lVersion As String = oExcel.Workbooks("BExAnalyzer.xla").CustomDocumentProperties("Version").Value
                    ' For example, a Version of "7.30.8" leaves "8". With iMinVersion "9" the
                    ' check fails, Excel quits, and the message shows "8" in place of "&&".
                    lVersion = lVersion.Substring(lVersion.LastIndexOf(".") + 1)

                    Trace.WriteLine("BExAnalyzer.xla Minimum Version: " & iMinVersion & "; BExAnalyzer.xla Actual Version: " & lVersion)

                    If CInt(lVersion) < CInt(iMinVersion) Then
                        If oExcel Is Nothing = False Then
                            oExcel.quit
                        End If

                        MsgBox(If(iMessage, "").Replace("&&", lVersion), MsgBoxStyle.Critical, "BEx Analyzer")

                        Return Nothing
                    End If
                Catch exVersion As Exception
                    Trace.WriteLine("BExAnalyzer: " & exVersion.Message)
                    Trace.Flush()
                End Try
            End If

            'set the ProcessID of the Excelprocess in the hWnd (and holds it unmodified) for a 100% identification of the Excel instance (#614469 & 0000729817 2007)
            SetProp(New IntPtr(CInt(oExcel.hwnd)), "Process ID", New IntPtr(GetCurrentProcessId()))
            ' Both calls convert Excel's hwnd with CInt. GetCurrentProcessId in the SetProp call
            ' above returns the id of this launcher process, which is stored as the "Process ID"
            ' window property of Excel's main window.
            SetForegroundWindow(New IntPtr(CInt(oExcel.hwnd)))        ' bringt den Focus nach oben im Taskmanager
        Catch ex As Exception
            Trace.WriteLine("BExAnalyzer: " & ex.Message)
            Trace.Flush()
            ' Quitting here keeps a failed start from leaving a visible Excel instance without the
            ' add-in setup.
            If oExcel Is Nothing = False Then
                oExcel.quit               ' if anything fails try to quit the excel application so that the ExceProcess is
            End If
            oExcel = Nothing
        End Try

        Return oExcel
    End Function

    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer

    ''' <summary>
    ''' The SetPropA alias marshals the property name as an ANSI string.
    ''' </summary>
    Private Declare Function SetProp Lib "user32" Alias "SetPropA" (ByVal hwnd As IntPtr, _
                                                                   ByVal lpString As String, _
                                                                   ByVal hData As IntPtr) As Integer

    Private Declare Function GetCurrentProcessId Lib "kernel32" () As Integer

    ''' <summary>
    ''' Reads the add-in folder from the Path value of the class key, or else from the default value
    ''' of its Path subkey. For the legacy add-in, sapbex.xla is returned without an existence
    ''' check; BExAnalyzer.xla is returned only if the file exists.
    ''' </summary>
    Private Function GetXlaPath(Optional ByVal i3xAnalyzer As Boolean = False) As String
        Try
            Dim lKey As String = "SAP.BusinessExplorer.Analyzer"
            Dim iKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(lKey, False)
            If iKey IsNot Nothing Then
                Dim path As Object = iKey.GetValue("Path")
                If path Is Nothing Then
                    Dim subkey As RegistryKey = iKey.OpenSubKey("Path", False)
                    If subkey IsNot Nothing Then
                        path = subkey.GetValue("")
                    End If
                End If
                If path IsNot Nothing Then
                    If i3xAnalyzer Then
                        Return path.ToString() & "\" & "sapbex.xla"
                    Else
                        Dim ioXLA As String = path.ToString() & "\" & "BExAnalyzer.xla"
                        If File.Exists(ioXLA) Then
                            Return ioXLA
                        Else
                            Trace.WriteLine("BExAnalyzer.GetXlaPath: XLA not found at " & ioXLA)
                            Trace.Flush()
                        End If
                    End If
                Else
                    Trace.WriteLine("BExAnalyzer.GetXlaPath: path value for key " & lKey & " not found")
                    Trace.Flush()
                End If
            Else
                Trace.WriteLine("BExAnalyzer.GetXlaPath: key " & lKey & " not found")
                Trace.Flush()
            End If
        Catch exGXP As Exception
            Trace.WriteLine("BExAnalyzer.GetXlaPath failed: " & exGXP.Message)
            Trace.Flush()
        End Try

        ' The fallback places BExAnalyzer.xla next to this executable. String.Replace is
        ' case-sensitive, so the executable name must match "BExAnalyzer.exe" exactly for the path
        ' to change.
        Return Assembly.GetExecutingAssembly().Location.Replace("BExAnalyzer.exe", "BExAnalyzer.xla")
    End Function

    ''' <summary>
    ''' Starts Excel with the add-in. When iLogon is True it also logs on and opens the requested
    ''' object. With iLogon False, the logon value stays False and only the "not provided" trace is
    ''' written.
    ''' </summary>
    Private Function StartBExAnalyzer(Optional ByVal iLogon As Boolean = True) As Object
        ' starts the BEx Analyzer via Excel
        Dim oExcel As Object = CreateBexAnalyzerExcelApplication(pMinAnaVersion, pMessage)
        ' The result is assigned before logon. If Excel creation failed, the function returns
        ' Nothing without attempting a logon.
        StartBExAnalyzer = oExcel

        Dim lLogonValue As Boolean

        If oExcel Is Nothing = False Then
            ' Integer.Parse throws FormatException for an empty or non-numeric system number, e.g.
            ' "" from a short request file, and this is rethrown as "FormatIssue". The LogOn macro
            ' receives its arguments by position, so their order must match the add-in.
            Try
                If iLogon = True Then
                    'call addin logon method
                    lLogonValue = oExcel.Run("LogOn", _
                        pUser, _
                        pSystem, _
                        pServer, _
                        Integer.Parse(pSysNo), _
                        pClient, _
                        pLanguage, _
                        pSNCName, _
                        pSNCQuality, _
                        pTicket, _
                        pRouter, _
                        False, _
                        pTicket2)

                End If

                ' After logon, the query view code opens pCompid as a view. Otherwise a component
                ' id takes precedence over a workbook id, and with neither, the session stays
                ' logged on with nothing opened.
                If lLogonValue Then
                    ' Logon successful
                    If pTool = cToolBExAnalyzerQueryView Then
                        ' Open Query/ View
                        oExcel.Run("runQueryView", pCompid)
                        Trace.WriteLine("--- runQueryView (BExConnect.RunQueryView) succeeded! ---")
                    Else
                        If pCompid <> "" Then
                            ' Open Query from Infoprovider
                            If pVarTable Is Nothing OrElse pVarTable.Rows.Count = 0 Then
                                ' call runQuery with querid
                                oExcel.Run("runQuery", pCompid)
                                Trace.WriteLine("--- runQuery (BExConnect.RunQuery) succeeded! ---")
                            Else
                                ' The variable table is handed to the connection object returned
                                ' by the add-in before runQuery, so the query can take over the
                                ' selections.
                                Dim ioBW As Object
                                ioBW = oExcel.Run("GetConnect")
                                ioBW.VarTable = pVarTable       ' SP 8.3
                                If pVarTable Is Nothing = False Then
                                    ioBW.ProcessRRMXQuerVar = True  ' SP 8.3 (only allow default variant when also variables are filled)
                                End If
                                oExcel.Run("runQuery", pCompid)
                                Trace.WriteLine("--- runQuery (BExConnect.RunQuery) succeeded! ---")
                            End If
                        ElseIf pWbid <> "" Then
                            ' Open Workbook from local disc or using path with guid
                            If pVarTable Is Nothing OrElse pVarTable.Rows.Count = 0 Then
                                oExcel.Run("runWorkbook", pWbid)
                                Trace.WriteLine("--- runWorkbook (BExConnect.RunWorkbook) succeeded! ---")
                            Else
                                ' The variables are first assigned to the connection, then the
                                ' workbook is opened with True. If that throws, the workbook is
                                ' opened again and the variables are applied to the active
                                ' workbook through GetBEx.
                                Try
                                    oExcel.Run("GetConnect").VarTable = pVarTable       ' SP 8.4, assign variable values
                                    oExcel.Run("runWorkbook", pWbid, True)     ' SP 8.4
                                    Trace.WriteLine("--- Refresh with VarTable succeeded! ---")
                                Catch ex As Exception
                                    oExcel.Run("runWorkbook", pWbid, True)     ' SP 8.4
                                    Trace.WriteLine("--- runWorkbook DoNot Refresh (BExConnect.RunWorkbook) succeeded! ---")
                                    Dim ioBExTarget As Object = oExcel.ActiveWorkbook()
                                    oExcel.Run("BExAnalyzer.xla!GetBEx", ioBExTarget).RefreshWithVarTable(pVarTable)     ' SP 8.4, assign variable values
                                    Trace.WriteLine("--- Refresh with VarTable succeeded! ---")
                                End Try
                            End If
                        Else
                            ' all parameters were missed
                        End If
                    End If
                Else
                    ' This path is reached when logon failed, and also when iLogon was False,
                    ' because lLogonValue is never set then.
                    Trace.WriteLine("--- !!! A Connection could not be established !!! ---")

                    If iLogon Then
                        ' The trace lists the connection data but leaves out the tickets and the
                        ' router. Parsing the system number again can throw here as well.
                        Trace.WriteLine("Logon Info: " & pUser & "/ " & pSystem & "/ " & pServer & "/ " & _
                            Integer.Parse(pSysNo) & "/ " & pClient & "/ " & pLanguage & "/ " & _
                            pSNCName & "/ " & pSNCQuality)
                    Else
                        Trace.WriteLine("Logon Info was not provided")
                    End If
                End If
            Catch fEx As FormatException
                ' Both Catch blocks wrap the error with a short marker message that Main's Catch
                ' traces.
                StartBExAnalyzer = oExcel
                Throw New System.Exception("FormatIssue", fEx)
            Catch ex As Exception
                StartBExAnalyzer = oExcel
                Throw New System.Exception("IssueUnknown", ex)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Starts Excel with the legacy add-in and no extra add-ins. It logs on through the add-in's
    ''' LogOnWithParameters macro, opens a workbook or query, and applies variables. A failed
    ''' version check returns Nothing before any logon.
    ''' </summary>
    Private Function StartBExAnalyzer3x(Optional ByVal iMinVersion As String = Nothing, Optional ByVal iMessage As String = Nothing) As Object
        Dim oExcel As Object = Nothing
        Dim sapbex_Add_In_Location As String
        Dim lLogonValue As Boolean
        Try
            CurrentThread.CurrentCulture = New CultureInfo("en-US")
            oExcel = CreateObject("Excel.Application")
            oExcel.Visible = True

            sapbex_Add_In_Location = GetXlaPath(True)
            Try
                ' Same lookup-then-open pattern as the current add-in. Here the retry has no
                ' pause, and its failure is silently ignored.
                If Not oExcel.Workbooks("sapbex.xla") Is Nothing Then
                    Dim addIn = oExcel.Workbooks.Open(sapbex_Add_In_Location)
                    addIn.RunAutoMacros(1)
                End If
            Catch ex As COMException
                Try
                    'check if the addin is available - in some environments there occurs a permission problem
                    'update: if a problem occurs and the execution of tasks will be interupted, the error should be detected
                    'and solved - do not avoid the problem
                    Dim addIn = oExcel.Workbooks.Open(sapbex_Add_In_Location)
                    addIn.RunAutoMacros(1)
                Catch ex2 As Exception
                End Try
            End Try

            ' Unlike the current add-in start, the minimum version here comes from the caller and
            ' is only traced on error.
            If iMinVersion Is Nothing = False Then
                Try
                    Dim lVersion As String = oExcel.Workbooks("sapbex.xla").CustomDocumentProperties("Version").Value
                    lVersion = lVersion.Substring(lVersion.LastIndexOf(".") + 1)

                    If CInt(lVersion) < CInt(iMinVersion) Then
                        If oExcel Is Nothing = False Then
                            oExcel.quit
                        End If

                        MsgBox(If(iMessage, "").Replace("&&", lVersion), MsgBoxStyle.Critical, "BEx Analyzer")

                        Return Nothing
                    End If
                Catch exVersion As Exception
                    Trace.WriteLine("BExAnalyzer 3x: " & exVersion.Message)
                End Try
            End If
        Catch ex As Exception
            Trace.WriteLine("BExAnalyzer 3x: " & ex.Message)
            Trace.Flush()
            If Not oExcel Is Nothing Then
                oExcel.quit                  '  if anything fails try to quit the excel application so that the ExceProcess is
            End If
            oExcel = Nothing
        End Try

        ' The router-aware macro signature is tried first. Any exception leads to the older
        ' signature without the router, and an exception there propagates to Main. The system
        ' number is passed as a string here.
        Try
            'call addin logon method 7.1 (pRouter)
            lLogonValue = oExcel.Run("LogOnWithParameters", 0, pUser, pSystem, pServer, pSysNo, pLanguage, pClient, pSNCName, pSNCQuality, pTicket, pRouter)
        Catch ex As Exception
            'call addin logon method 7.0 (without pRouter)
            lLogonValue = oExcel.Run("LogOnWithParameters", 0, pUser, pSystem, pServer, pSysNo, pLanguage, pClient, pSNCName, pSNCQuality, pTicket)
        End Try

        ' Here a workbook id takes precedence over a component id, the reverse of
        ' StartBExAnalyzer.
        If lLogonValue Then
            'Logon successful
            If Not pWbid Is Nothing AndAlso pWbid <> "" Then
                oExcel.Run("sapBEXreadWorkbook", pWbid)
                Trace.WriteLine("--- sapBEXreadWorkbook succeeded! ---")
            ElseIf Not pCompid Is Nothing AndAlso pCompid <> "" Then
                oExcel.Run("sapBEXnewQuery", pCompid)
                Trace.WriteLine("--- sapBEXnewQuery succeeded! ---")
            End If

            ' Variables are applied after the object is opened, and they trigger a refresh.
            If Not pVarTable Is Nothing AndAlso pVarTable.Rows.Count > 0 Then
                Set3xVariables(oExcel, pVarTable)
                Trace.WriteLine("--- Set3xVariables succeeded! ---")
            End If
        End If

        Return oExcel
    End Function

    ''' <summary>
    ''' Copies the table into a 2-D array, writes it to a temporary worksheet, and passes that range
    ''' to the legacy variable macro. It then deletes the sheet without a prompt and refreshes.
    ''' </summary>
    Private Sub Set3xVariables(ByRef iExcel As Object, ByVal iVarTable As DataTable)
        ' The upper bounds are Count - 1; the caller only calls this with at least one row.
        Dim iVariables(iVarTable.Rows.Count - 1, iVarTable.Columns.Count - 1) As String
        Dim iVarRow As DataRow
        Dim RowIndex As Integer
        For Each iVarRow In iVarTable.Rows
            For ColIndex As Integer = 0 To iVarTable.Columns.Count - 1
                iVariables(RowIndex, ColIndex) = iVarRow(ColIndex).ToString
            Next
            RowIndex += 1
        Next
        ' The new sheet is added to the active workbook, which the preceding open call is expected
        ' to have created.
        Dim ioSheet As Object = iExcel.ActiveWorkbook.Worksheets.Add
        For Row As Integer = 0 To iVarTable.Rows.Count - 1
            For Col As Integer = 0 To iVarTable.Columns.Count - 1
                ' The leading apostrophe makes Excel store each value as text, so for example
                ' "0001" keeps its zeros. DBNull values become "".
                ioSheet.Cells(Row + 1, Col + 1) = "'" + iVariables(Row, Col)
            Next
        Next
        ' For 2 rows of the 21 XML columns, the range is A1:U2.
        Dim ioRange As Object = ioSheet.Range(ioSheet.Cells(1, 1), ioSheet.Cells(iVarTable.Rows.Count, iVarTable.Columns.Count))
        iExcel.Run("SAPBEX.xla!SAPBEXsetVariables", ioRange)
        ' DisplayAlerts is switched off so that the sheet deletion does not ask for confirmation,
        ' and it stays off afterwards.
        iExcel.DisplayAlerts = False
        iExcel.ActiveWorkbook.Worksheets(ioSheet.Name).Delete
        iExcel.Run("SAPBEX.xla!SAPBEXrefresh", True)
    End Sub

    'Choose Report or Query
    Private Sub StartQueryDesigner(Optional ByVal iQuery As String = "")
        ' create QueryDesigner class and put into DTPM
        Dim lModulePath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' The designer is loaded from the folder of this executable. A FileNotFoundException is
        ' only traced and nothing runs, while other exceptions reach Main. An empty query name
        ' starts the designer without opening a query.
        Dim QueryDesigner As IQueryDesigner = Nothing

        Try
            QueryDesigner = BExTools.QueryDesigner(lModulePath)
        Catch ex As System.IO.FileNotFoundException
            Trace.WriteLine("StartQueryDesigner: " & ex.Message)
        End Try

        If (QueryDesigner Is Nothing) = False Then
            QueryDesigner.QueryName = iQuery
            QueryDesigner.Run()
        End If
    End Sub

    Private Sub StartReportDesigner(Optional ByVal iReport As String = "")
        ' create ReportDesigner class and put into DTPM
        Dim lModulePath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' Same pattern as the Query Designer. Main always passes an empty report name.
        Dim ReportDesigner As IReportDesigner = Nothing

        Try
            ReportDesigner = BExTools.ReportDesigner(lModulePath)
        Catch ex As System.IO.FileNotFoundException
            Trace.WriteLine("StartReportDesigner: " & ex.Message)
        End Try

        If (ReportDesigner Is Nothing) = False Then
            ReportDesigner.ReportName = iReport
            ReportDesigner.Run()
        End If
    End Sub

    ''' <summary>
    ''' Logs on only when no connection exists yet. It then logs off again and returns False if the
    ''' component version check fails or the server is older than 7.0. An existing connection
    ''' returns True without these checks.
    ''' </summary>
    Private Function LogonWithParameters(ByVal iApplication As Application, _
                                         ByVal iUser As String, _
                                         ByVal iSystemId As String, _
                                         ByVal iServer As String, _
                                         ByVal iSysNo As String, _
                                         ByVal iLanguage As String, _
                                         ByVal iClient As String, _
                                         ByVal iSNCName As String, _
                                         ByVal iSNCQuality As String, _
                                         Optional ByVal iTicket As String = "", _
                                         Optional ByVal iRouter As String = "", _
                                         Optional ByVal iWithGUI As Boolean = False) As Boolean
        ' A non-BI system or a type initialization failure is only traced, and the function then
        ' returns the connection state. Any other exception, including a FormatException from
        ' Long.Parse on the system number, is rethrown as "CriticalProgramError".
        Try
            ' if no connection is present get BW backend parameters
            If CommunicationFactory.Connected = False Then
                ' this function will exit Try-Catch and return false if no logon succeeds
                Try
                    CommunicationFactory.LogOnWithParameters(New System.IntPtr(0), _
                                                             iWithGUI, _
                                                             iUser, _
                                                             iSystemId, _
                                                             iServer, _
                                                             Long.Parse(iSysNo), _
                                                             iClient, _
                                                             iLanguage, _
                                                             iSNCName, _
                                                             iSNCQuality, _
                                                             False, _
                                                             iTicket, _
                                                             -1, _
                                                             iRouter, _
                                                             "")

                Catch ex As NullReferenceException
                    ' Only NullReferenceException is wrapped here; every other error from the
                    ' logon reaches the outer handlers.
                    Throw New System.Exception("CriticalProgramError", ex)
                End Try

                ' The checks run only when the logon produced a connection; a refused logon simply
                ' returns False below.
                If CommunicationFactory.Connected Then
                    If CommunicationFactory.CheckComponentVersion(iApplication, Nothing) = False Then
                        CommunicationFactory.LogOff()
                        Return False
                    End If
                    If CommunicationFactory.SAPConnection.IsNW70ServerOrHigher = False Then
                        CommunicationFactory.LogOff()
                        Return False
                    End If
                End If
            End If
        Catch ex As BExSAPConnection.ForeignSystem
            ' logon attempt on BW system
            Trace.WriteLine("Logon - System is not a BI system")
        Catch ex As TypeInitializationException
            ' logon attempt on TX BSP
            Trace.WriteLine("Logon - " & ex.Message)
        Catch ex As Exception
            Throw New System.Exception("CriticalProgramError", ex)
        End Try

        Return CommunicationFactory.Connected
    End Function

#End Region 'Start Functions

#End Region

    ' helper Class to save paths, file names
    Public Class FileHelper

        ''' <summary>
        ''' An empty argument array gives "" rather than Nothing, and DoesFileExist then reports
        ''' False for it.
        ''' </summary>
        Public Shared Function GetFilePath(iArray() As String) As String
            ' function will provide the path and file name of ParamArray of strings
            Dim ioStringBuilder As StringBuilder = New StringBuilder()
            Dim ioFirst As Boolean = True
            If iArray.Length > 0 Then
                For Each filename In iArray
                    If ioFirst = False Then
                        ioStringBuilder.Append(" ") 'continue to append file name parts
                    End If
                    ioFirst = False
                    ioStringBuilder.Append(filename)
                Next
            End If
            Return ioStringBuilder.ToString()
        End Function

        ''' <summary>
        ''' File.Exists gives False for Nothing or empty paths.
        ''' </summary>
        Public Shared Function DoesFileExist(ByVal path As String) As Boolean
            'function returns true if  the path avaibable to the caller exists. False otherwise.
            If File.Exists(path) Then
                DoesFileExist = True
            Else
                DoesFileExist = False
            End If
        End Function

        ''' <summary>
        ''' Returns an empty list when the file is missing. Lines are returned without their line
        ''' terminators.
        ''' </summary>
        Public Shared Function GetFileLines(ByVal path As String) As StringArrayList
            ' function will store all lines in the file in the until all lines in the file are read
            GetFileLines = New StringArrayList()

            If DoesFileExist(path) = True Then
                Dim ioSr As StreamReader = File.OpenText(path)
                Dim ioString As String
                Do
                    ' ReadLine returns Nothing at end of file, which ends the loop before Nothing
                    ' can be added.
                    ioString = ioSr.ReadLine()
                    If (ioString Is Nothing) Then Exit Do
                    GetFileLines.Add(ioString)
                Loop Until (ioString Is Nothing)
                ioSr.Close()
            End If
        End Function

    End Class

    ' helper class - weil VB kein String Array dynamisch erzeugen kann
    Public Class StringArrayList

#Region "Properties"

        ''' <summary>
        ''' ArrayList holds the values as Object; the Item getter converts them to String on the way
        ''' out.
        ''' </summary>
        Private pArrayList As ArrayList

#End Region

#Region "Constructor"

        Public Sub New()
            pArrayList = New ArrayList
        End Sub

        ''' <summary>
        ''' The capacity only preallocates space; Count stays 0 until items are added.
        ''' </summary>
        Public Sub New(ByVal capacity As Integer)
            pArrayList = New ArrayList(capacity)
        End Sub

        ''' <summary>
        ''' The items are added after the capacity is set, so Count equals the array length.
        ''' </summary>
        Public Sub New(ByVal capacity As Integer, ByVal items() As String)
            Me.New(capacity)
            Me.Add(items)
        End Sub

#End Region 'Constructor

#Region "methods"

        Public ReadOnly Property Count() As Integer
            Get
                Return pArrayList.Count
            End Get
        End Property

        'fill array with empty values until capacity
        Public Sub Initialize(ByVal items As Integer)
            ' Overwrites the first items entries with "" and appends "" until Count reaches items.
            ' For example, 3 entries with Initialize(5) gives 3 overwritten and 2 appended;
            ' entries beyond items are kept.
            For index As Integer = 0 To items - 1
                If index <= pArrayList.Count - 1 Then
                    Me.Item(index) = ""
                Else
                    pArrayList.Add("")
                End If
            Next
        End Sub

        ''' <summary>
        ''' Fills up to the list's Capacity, which can exceed Count and so add entries. Count is
        ''' used only when Capacity is zero.
        ''' </summary>
        Public Sub Initialize()
            If pArrayList.Capacity = 0 Then
                Me.Initialize(pArrayList.Count)
            Else
                Me.Initialize(pArrayList.Capacity)
            End If
        End Sub

        'make sure there is a item at given index (empty for strings)
        Public Sub EnsureValues(ByVal items As Integer)
            ' Unlike Initialize, existing non-Nothing values are kept, and Nothing becomes "". For
            ' example, ["a"] with EnsureValues(3) gives ["a", "", ""].
            For index As Integer = 0 To items - 1
                If index <= pArrayList.Count - 1 Then
                    If Me.Item(index) Is Nothing Then
                        Me.Item(index) = ""
                    End If
                Else
                    pArrayList.Add("")
                End If
            Next
        End Sub

        ''' <summary>
        ''' This overload calls Initialize and therefore blanks existing values, unlike
        ''' EnsureValues(items).
        ''' </summary>
        Public Sub EnsureValues()
            If pArrayList.Capacity = 0 Then
                Me.Initialize(pArrayList.Count)
            Else
                Me.Initialize(pArrayList.Capacity)
            End If
        End Sub

#Region "Add"

        Public Sub Add(ByVal value As String)
            pArrayList.Add(value)
        End Sub

        ''' <summary>
        ''' Appends the entries of another list in order, each through that list's String indexer.
        ''' </summary>
        Public Sub Add(ByVal items As StringArrayList)
            For index As Integer = 0 To items.Count - 1
                pArrayList.Add(items(index))
            Next
        End Sub

        Public Sub Add(ByVal items() As String)
            For index As Integer = 0 To items.Length - 1
                pArrayList.Add(items(index))
            Next
        End Sub

#End Region 'Add

        ''' <summary>
        ''' An index outside 0 to Count - 1 throws ArgumentOutOfRangeException from the underlying
        ''' ArrayList.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As String
            Get
                Return pArrayList.Item(index)
            End Get
            Set(ByVal value As String)
                pArrayList.Item(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Shifts later entries up by one; index may equal Count to append.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal value As String)
            pArrayList.Insert(index, value)
        End Sub

        Public Sub Remove(ByVal value As String)
            pArrayList.Remove(value)
        End Sub

        ''' <summary>
        ''' Shifts later entries down by one, so every later index falls by one.
        ''' </summary>
        Public Sub RemoveAt(ByVal index As Integer)
            pArrayList.RemoveAt(index)
        End Sub

        Public Sub Contains(ByVal item As String)
            pArrayList.Contains(item)
        End Sub

        Public Sub IndexOf(ByVal value As String)
            pArrayList.IndexOf(value)
        End Sub

#End Region 'methods

    End Class

End Module
