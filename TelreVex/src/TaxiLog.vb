Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary> Very small, dependency-free log utility usable from any layer. </summary>
Public NotInheritable Class TaxiLog
    Public Shared Property Enabled As Boolean = True

    ''' <summary>
    ''' Fixed once per process under the startup folder's Log subfolder.
    ''' </summary>
    Private Shared ReadOnly _logFile As String =
        Path.Combine(Application.StartupPath, "Log", "TaxiRouterLog.log")

    Private Sub New()
    End Sub   ' no instances

    ''' <summary>Appends one line with timestamp.</summary>
    Public Shared Sub Info(ByVal text As String)
        If Not Enabled Then Return
        Try
            Dim dirName As String = Path.GetDirectoryName(_logFile)
            ' CreateDirectory is harmless if another thread creates the folder first, so it can
            ' sit outside the lock.
            If Not Directory.Exists(dirName) Then Directory.CreateDirectory(dirName)
            ' Locks on the type, so appends from different threads in this process never
            ' interleave within the file.
            SyncLock GetType(TaxiLog)
                File.AppendAllText(_logFile,
                    $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff}  {text}{Environment.NewLine}")
            End SyncLock
        Catch
            ' Never throw from logging
        End Try
    End Sub

    ''' <summary>Writes ------------- separator line (helps visually).</summary>
    Public Shared Sub Separator()
        ' Always writes 80 dashes.
        If Enabled Then Info(New String("-"c, 80))
    End Sub

    ''' <summary>Delete existing log file (optional at app start-up).</summary>
    Public Shared Sub Clear()
        Try
            ' Runs even when Enabled is False, and errors are swallowed like in Info.
            If File.Exists(_logFile) Then File.Delete(_logFile)
        Catch
        End Try
    End Sub
End Class
