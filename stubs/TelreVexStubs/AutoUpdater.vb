' Stands in for AutoUpdater.NET's update check: Start(url) downloads the update XML at the url
' (<item> with <version> and <url>), compares its version with the running program's and
' raises CheckForUpdateEvent with what it found, or with Error set when the check failed.
Imports System.Net.Http
Imports System.Reflection
Imports System.Xml.Linq

Namespace AutoUpdaterDotNET

    Public Delegate Sub CheckForUpdateEventHandler(args As UpdateInfoEventArgs)

    Public Class UpdateInfoEventArgs
        Inherits EventArgs

        Public Property IsUpdateAvailable As Boolean
        Public Property CurrentVersion As String
        Public Property InstalledVersion As Version
        Public Property DownloadURL As String
        Public Property [Error] As Exception
    End Class

    Public Class AutoUpdater
        Public Shared Event CheckForUpdateEvent As CheckForUpdateEventHandler
        Public Shared ReportErrors As Boolean
        Public Shared Synchronous As Boolean
        Public Shared HttpUserAgent As String

        ''' <summary>
        ''' Checks on the calling thread when Synchronous is set, else on a pool thread.
        ''' </summary>
        Public Shared Sub Start(appCast As String)
            ' The program is the entry assembly; where a host runs it (a test runner) it is the caller.
            Dim lobjProgram = If(Assembly.GetEntryAssembly(), Assembly.GetCallingAssembly())
            If Synchronous Then
                CheckForUpdate(appCast, lobjProgram)
            Else
                Task.Run(Sub() CheckForUpdate(appCast, lobjProgram))
            End If
        End Sub

        Private Shared Sub CheckForUpdate(appCast As String, lobjProgram As Assembly)
            Dim lobjArgs As New UpdateInfoEventArgs()
            Try
                lobjArgs.InstalledVersion = lobjProgram.GetName().Version
                Using lobjClient As New HttpClient()
                    If Not String.IsNullOrEmpty(HttpUserAgent) Then lobjClient.DefaultRequestHeaders.UserAgent.ParseAdd(HttpUserAgent)
                    Dim lobjItem = XDocument.Parse(lobjClient.GetStringAsync(appCast).GetAwaiter().GetResult()).Descendants("item").First()
                    lobjArgs.CurrentVersion = lobjItem.Element("version").Value.Trim()
                    lobjArgs.DownloadURL = CStr(lobjItem.Element("url"))?.Trim()
                    lobjArgs.IsUpdateAvailable = New Version(lobjArgs.CurrentVersion) > lobjArgs.InstalledVersion
                End Using
            Catch ex As Exception
                lobjArgs.Error = ex
            End Try
            RaiseEvent CheckForUpdateEvent(lobjArgs)
        End Sub
    End Class

End Namespace
