' Stand-in for the BW frontend libraries (com.sap.bi.et): the BW server, its logon, the Query and
' Report Designers and the user settings of the Analyzer add-in are hosts that can't be had here.
' These classes hold only the members that BExAnalyzer.vb calls; they keep what they are given and
' print what they are asked to do.
Imports Microsoft.Win32

Namespace com.sap.bi.et

    Public Enum Application
        QueryDesigner
        ReportDesigner
    End Enum

End Namespace

Namespace com.sap.bi.et.Communication

    Public Class SAPConnection
        Public User, System, Server, Client, Language As String
        Public SysNo As Long
        Public ReadOnly IsNW70ServerOrHigher As Boolean = True
    End Class

    Public Class CommunicationFactory

        Public Shared SAPConnection As SAPConnection

        Public Shared ReadOnly Property Connected() As Boolean
            Get
                Return SAPConnection IsNot Nothing
            End Get
        End Property

        Public Shared Sub LogOnWithParameters(ByVal iParent As IntPtr, ByVal iWithGUI As Boolean, ByVal iUser As String, _
                                              ByVal iSystem As String, ByVal iServer As String, ByVal iSysNo As Long, _
                                              ByVal iClient As String, ByVal iLanguage As String, ByVal iSNCName As String, _
                                              ByVal iSNCQuality As String, ByVal iUseSNC As Boolean, ByVal iTicket As String, _
                                              ByVal iTimeout As Integer, ByVal iRouter As String, ByVal iPassword As String)
            SAPConnection = New SAPConnection With {.User = iUser, .System = iSystem, .Server = iServer, _
                                                    .SysNo = iSysNo, .Client = iClient, .Language = iLanguage}
            Console.WriteLine("CommunicationFactory.LogOnWithParameters: user " & iUser & ", system " & iSystem & _
                              ", server " & iServer & ", sysno " & iSysNo & ", client " & iClient & ", language " & iLanguage)
        End Sub

        Public Shared Function CheckComponentVersion(ByVal iApplication As com.sap.bi.et.Application, ByVal iOwner As Object) As Boolean
            Return Connected
        End Function

        Public Shared Sub LogOff()
            Console.WriteLine("CommunicationFactory.LogOff")
            SAPConnection = Nothing
        End Sub

    End Class

End Namespace

Namespace com.sap.bi.et.common

    Public Class BExSAPConnection
        Public Class ForeignSystem
            Inherits Exception
        End Class
    End Class

    Public Class BExTextPool
        Public Shared Function BWTextReport(ByVal iArea As String, ByVal iNumber As String, ByVal iDefault As String, ByVal iParameters() As String) As String
            Return iDefault
        End Function
    End Class

    Public Class BExTools

        Public Interface IQueryDesigner
            Property QueryName() As String
            Sub Run()
        End Interface

        Public Interface IReportDesigner
            Property ReportName() As String
            Sub Run()
        End Interface

        Public Shared Function QueryDesigner(ByVal iModulePath As String) As IQueryDesigner
            Return New Designer("Query Designer")
        End Function

        Public Shared Function ReportDesigner(ByVal iModulePath As String) As IReportDesigner
            Return New Designer("Report Designer")
        End Function

        Private Class Designer
            Implements IQueryDesigner, IReportDesigner

            Private ReadOnly pTitle As String
            Private pName As String = ""

            Public Sub New(ByVal iTitle As String)
                pTitle = iTitle
            End Sub

            Public Property Name() As String Implements IQueryDesigner.QueryName, IReportDesigner.ReportName
                Get
                    Return pName
                End Get
                Set(ByVal value As String)
                    pName = value
                End Set
            End Property

            Public Sub Run() Implements IQueryDesigner.Run, IReportDesigner.Run
                Dim ioConnection = com.sap.bi.et.Communication.CommunicationFactory.SAPConnection
                Console.WriteLine(pTitle & ": opens " & If(pName = "", "(none)", pName) & " on system " & ioConnection.System & _
                                  ", client " & ioConnection.Client & ", user " & ioConnection.User)
            End Sub
        End Class

    End Class

End Namespace

Namespace com.sap.bi.et.analyzer.addin

    ''' <summary>
    ''' Reached through CreateObject by its full name. LaunchLegacyVersion reads the per-user value
    ''' LaunchLegacyVersion under HKCU\Software\SAP\BEx\Analyzer, and is False without it.
    ''' </summary>
    Public Class BExComUserSettings
        Public ReadOnly Property LaunchLegacyVersion() As Boolean
            Get
                Dim iKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\Analyzer")
                Return iKey IsNot Nothing AndAlso CBool(iKey.GetValue("LaunchLegacyVersion", False))
            End Get
        End Property
    End Class

End Namespace
