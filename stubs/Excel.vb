' Stand-in for Microsoft Excel, reached through CreateObject("Excel.Application"), and for its
' add-ins BExAnalyzer.xla and sapbex.xla, recognised by their file names. Excel is a host program
' that can't be had here: this keeps the workbooks it is given and prints each call that changes
' something, so a run shows what the launcher asked for.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Excel

    <ProgId("Excel.Application")>
    Public Class Application

        Public Const AnalyzerAddIn As String = "BExAnalyzer.xla"
        Public Const Analyzer3xAddIn As String = "sapbex.xla"
        Public Const AddInVersion As String = "7.0.1000"

        Public ReadOnly Version As String = "16.0"
        ''' <summary>
        ''' A fixed number here, where Excel gives the handle of its main window.
        ''' </summary>
        Public ReadOnly hwnd As Integer = 4711
        Public ReadOnly Workbooks As New Workbooks(Me)
        Public ActiveWorkbook As Workbook
        Private pConnection As New Connection

        ''' <summary>
        ''' Visible and DisplayAlerts only print and can't be read back, whereas Excel keeps both
        ''' readable and acts on them.
        ''' </summary>
        Public WriteOnly Property Visible() As Boolean
            Set(ByVal value As Boolean)
                Console.WriteLine("Excel: Visible " & value)
            End Set
        End Property

        Public WriteOnly Property DisplayAlerts() As Boolean
            Set(ByVal value As Boolean)
                Console.WriteLine("Excel: DisplayAlerts " & value)
            End Set
        End Property

        ''' <summary>
        ''' Loads nothing: the result only says whether the file exists, where Excel registers the
        ''' XLL.
        ''' </summary>
        Public Function RegisterXLL(ByVal Filename As String) As Boolean
            Console.WriteLine("Excel: RegisterXLL " & Filename)
            Return File.Exists(Filename)
        End Function

        Public Sub Quit()
            Console.WriteLine("Excel: Quit")
        End Sub

        ''' <summary>
        ''' Runs a macro of an open add-in; "book!macro" names the add-in. An unknown macro, or one
        ''' whose add-in is not open, raises a COMException as Excel does.
        ''' </summary>
        Public Function Run(ByVal Macro As String, ByVal ParamArray Args() As Object) As Object
            Dim lName As String = Macro.Substring(Macro.IndexOf("!") + 1)
            Dim lAddIn As String = Nothing
            Select Case lName.ToLower()
                Case "logon", "runquery", "runqueryview", "runworkbook", "getconnect", "getbex"
                    lAddIn = AnalyzerAddIn
                Case "logonwithparameters", "sapbexreadworkbook", "sapbexnewquery", "sapbexsetvariables", "sapbexrefresh"
                    lAddIn = Analyzer3xAddIn
            End Select
            If lAddIn Is Nothing OrElse Not Workbooks.IsOpen(lAddIn) OrElse _
               (Macro.Contains("!") AndAlso Not Macro.StartsWith(lAddIn & "!", StringComparison.OrdinalIgnoreCase)) Then
                Throw New COMException("Cannot run the macro '" & Macro & "': it is not in an open workbook.")
            End If
            Select Case lName.ToLower()
                Case "getconnect"
                    Return pConnection
                Case "getbex"
                    Return New BExTarget()
            End Select
            Console.WriteLine(lAddIn & ": " & lName & " " & String.Join(", ", Args))
            Select Case lName.ToLower()
                Case "logon"
                    Return Args(0) <> "" AndAlso Args(1) <> "" AndAlso Args(2) <> ""
                Case "logonwithparameters"
                    Return Args(1) <> "" AndAlso Args(2) <> "" AndAlso Args(3) <> ""
                Case "runquery", "runworkbook"
                    Connection.PrintRows(pConnection.VarTable)
                    ActiveWorkbook = Workbooks.Add(Args(0))
                Case "sapbexreadworkbook", "sapbexnewquery"
                    ActiveWorkbook = Workbooks.Add(Args(0))
                Case "sapbexsetvariables"
                    For Each lRow In CType(Args(0), Range).Rows
                        Console.WriteLine("  " & String.Join(" | ", lRow))
                    Next
            End Select
            Return Nothing
        End Function

    End Class

    Public Class Workbooks
        Private ReadOnly pExcel As Application
        Private ReadOnly pBooks As New List(Of Workbook)

        Friend Sub New(ByVal iExcel As Application)
            pExcel = iExcel
        End Sub

        ''' <summary>Names match without regard to case; one that is not open raises a COMException.</summary>
        Default Public ReadOnly Property Item(ByVal Index As String) As Workbook
            Get
                If Not IsOpen(Index) Then Throw New COMException("Subscript out of range: no open workbook " & Index)
                Return pBooks.Find(Function(b) String.Equals(b.Name, Index, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Friend Function IsOpen(ByVal iName As String) As Boolean
            Return pBooks.Exists(Function(b) String.Equals(b.Name, iName, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function Add(ByVal iName As String) As Workbook
            Dim lBook As New Workbook(iName)
            pBooks.Add(lBook)
            Return lBook
        End Function

        ''' <summary>Opens only a file that exists, else raises a COMException as Excel does.</summary>
        Public Function Open(ByVal Filename As String) As Workbook
            Console.WriteLine("Excel: Workbooks.Open " & Filename)
            If Not File.Exists(Filename) Then
                Throw New COMException("'" & Filename & "' could not be found.")
            End If
            Dim lBook = Add(Path.GetFileName(Filename))
            If lBook.Name.EndsWith(".xla", StringComparison.OrdinalIgnoreCase) Then
                lBook.Properties("Version") = Application.AddInVersion
            Else
                pExcel.ActiveWorkbook = lBook
            End If
            Return lBook
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Name As String
        Public ReadOnly Worksheets As New Worksheets()
        Friend ReadOnly Properties As New Dictionary(Of String, Object)

        Friend Sub New(ByVal iName As String)
            Name = iName
        End Sub

        Public Sub RunAutoMacros(ByVal Which As Integer)
            Console.WriteLine("Excel: RunAutoMacros " & Which & " of " & Name)
        End Sub

        Public Function CustomDocumentProperties(ByVal Index As String) As DocumentProperty
            ' A name never set throws KeyNotFoundException here, where Excel raises a COM error.
            Return New DocumentProperty With {.Value = Properties(Index)}
        End Function
    End Class

    Public Class DocumentProperty
        Public Value As Object
    End Class

    Public Class Worksheets
        Private ReadOnly pSheets As New List(Of Worksheet)

        ''' <summary>
        ''' New workbooks start with no sheets here, unlike Excel's. Names come from the count, so
        ''' after a Delete a name can repeat, which Excel never allows.
        ''' </summary>
        Public Function Add() As Worksheet
            Dim lSheet As New Worksheet(Me, "Sheet" & (pSheets.Count + 1))
            pSheets.Add(lSheet)
            Console.WriteLine("Excel: Worksheets.Add " & lSheet.Name)
            Return lSheet
        End Function

        Default Public ReadOnly Property Item(ByVal Index As String) As Worksheet
            Get
                ' Names match case-sensitively and a missing one gives Nothing, where Excel
                ' ignores case and raises an error.
                Return pSheets.Find(Function(s) s.Name = Index)
            End Get
        End Property

        Friend Sub Remove(ByVal iSheet As Worksheet)
            pSheets.Remove(iSheet)
        End Sub
    End Class

    Public Class Worksheet
        Public ReadOnly Name As String
        Private ReadOnly pParent As Worksheets
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        Friend Sub New(ByVal iParent As Worksheets, ByVal iName As String)
            pParent = iParent
            Name = iName
        End Sub

        ''' <summary>A leading apostrophe marks text and is not part of the value, as in Excel.</summary>
        Public Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Object
            Get
                Return New Range(Me, Row, Column, Row, Column)
            End Get
            Set(ByVal value As Object)
                If TypeOf value Is String AndAlso value.StartsWith("'") Then value = value.Substring(1)
                Values(Row & "," & Column) = value
            End Set
        End Property

        Public Function Range(ByVal Cell1 As Range, ByVal Cell2 As Range) As Range
            ' Cell1 is taken as top-left and Cell2 as bottom-right, so reversed corners yield no
            ' rows; Excel accepts either order.
            Return New Range(Me, Cell1.Top, Cell1.Left, Cell2.Top, Cell2.Left)
        End Function

        ''' <summary>
        ''' Deletes with no prompt, where Excel asks unless DisplayAlerts is False.
        ''' </summary>
        Public Sub Delete()
            Console.WriteLine("Excel: Worksheet.Delete " & Name)
            pParent.Remove(Me)
        End Sub
    End Class

    Public Class Range
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Top, Left, Bottom, Right As Integer

        Friend Sub New(ByVal iSheet As Worksheet, ByVal iTop As Integer, ByVal iLeft As Integer, ByVal iBottom As Integer, ByVal iRight As Integer)
            Sheet = iSheet : Top = iTop : Left = iLeft : Bottom = iBottom : Right = iRight
        End Sub

        Friend Iterator Function Rows() As IEnumerable(Of String())
            For lRow = Top To Bottom
                Dim lValues As New List(Of String)
                For lColumn = Left To Right
                    Dim lValue As Object = Nothing
                    Sheet.Values.TryGetValue(lRow & "," & lColumn, lValue)
                    lValues.Add(lValue)
                Next
                Yield lValues.ToArray()
            Next
        End Function
    End Class

    ''' <summary>The connection object of BExAnalyzer.xla that GetConnect returns.</summary>
    Public Class Connection
        Private pVarTable As DataTable

        Public Property VarTable() As DataTable
            Get
                Return pVarTable
            End Get
            Set(ByVal value As DataTable)
                pVarTable = value
                Console.WriteLine("BExAnalyzer.xla: GetConnect.VarTable " & value.Rows.Count & " rows")
            End Set
        End Property

        Public WriteOnly Property ProcessRRMXQuerVar() As Boolean
            Set(ByVal value As Boolean)
                Console.WriteLine("BExAnalyzer.xla: GetConnect.ProcessRRMXQuerVar " & value)
            End Set
        End Property

        Friend Shared Sub PrintRows(ByVal iTable As DataTable)
            If iTable Is Nothing Then Return
            For Each lRow As DataRow In iTable.Rows
                Console.WriteLine("  " & String.Join(", ", iTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & lRow(c).ToString())))
            Next
        End Sub
    End Class

    ''' <summary>What BExAnalyzer.xla!GetBEx returns for a workbook.</summary>
    Public Class BExTarget
        Public Sub RefreshWithVarTable(ByVal iVarTable As DataTable)
            Console.WriteLine("BExAnalyzer.xla: RefreshWithVarTable")
            Connection.PrintRows(iVarTable)
        End Sub
    End Class

End Namespace
