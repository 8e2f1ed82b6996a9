Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Runs the built BExAnalyzer.exe under mono as its own process, as a user does, with HOME,
''' MONO_REGISTRY_PATH and TEMP in a folder of the test's own, and returns what it prints.
''' </summary>
Public MustInherit Class Launcher
    Implements IDisposable

    Protected ReadOnly Home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Protected Shared ReadOnly ExeFolder As String = AppDomain.CurrentDomain.BaseDirectory.Replace("/tests/bin/", "/src/bin/")

    Public Sub New()
        Directory.CreateDirectory(Home)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Home, True)
    End Sub

    ''' <summary>Writes a string value where Mono keeps the registry: HKCU under HOME, HKCR under MONO_REGISTRY_PATH.</summary>
    Protected Sub SetRegistryValue(ByVal iKey As String, ByVal iName As String, ByVal iValue As String)
        Dim lKey = iKey.ToLower().Replace("\", "/")
        Dim lFolder = Path.Combine(Home, lKey.Replace("hkcu/", ".mono/registry/CurrentUser/").Replace("hkcr/", "machine/ClassesRoot/"))
        Dim lFile = Path.Combine(lFolder, "values.xml")
        Directory.CreateDirectory(lFolder)
        Dim lValues = If(File.Exists(lFile), XElement.Load(lFile), New XElement("values"))
        lValues.Add(New XElement("value", New XAttribute("name", iName), New XAttribute("type", "string"), iValue))
        lValues.Save(lFile)
    End Sub

    Protected Function Run(ByVal iArguments As String) As String
        Dim lStart As New ProcessStartInfo("mono", """" & Path.Combine(ExeFolder, "BExAnalyzer.exe") & """ " & iArguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        lStart.EnvironmentVariables("HOME") = Home
        lStart.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Home, "machine")
        lStart.EnvironmentVariables("TEMP") = Home
        lStart.EnvironmentVariables("MONO_IOMAP") = "all"
        lStart.EnvironmentVariables("MONO_TRACE_LISTENER") = "Console.Out"
        lStart.EnvironmentVariables.Remove("DISPLAY")
        Using lProcess = Process.Start(lStart)
            Dim lOutput = lProcess.StandardOutput.ReadToEnd()
            lProcess.WaitForExit()
            Return lOutput
        End Using
    End Function

    ''' <summary>Runs a request file of these lines; after the run it must be gone.</summary>
    Protected Function Request(ByVal ParamArray iLines() As String) As String
        Dim lFile = Path.Combine(Home, "request.bex")
        File.WriteAllText(lFile, String.Join(vbLf, iLines))
        Dim lOutput = Run("""" & lFile & """")
        Assert.False(File.Exists(lFile), "the request file is deleted")
        Return lOutput
    End Function

    ''' <summary>Asserts that the lines stand in the output in this order.</summary>
    Protected Shared Sub InOrder(ByVal iOutput As String, ByVal ParamArray iLines() As String)
        Dim lAt = 0
        For Each lLine In iLines
            Dim lFound = iOutput.IndexOf(lLine, lAt, StringComparison.Ordinal)
            Assert.True(lFound >= 0, "'" & lLine & "' after position " & lAt & " in:" & vbLf & iOutput)
            lAt = lFound + lLine.Length
        Next
    End Sub

End Class
