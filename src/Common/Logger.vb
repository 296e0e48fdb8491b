''' <summary>
''' Appends timestamped lines to the site's log file, Log\ReportLog.txt under the site's folder.
''' </summary>
Public Class Logger
    Private Shared ReadOnly FileLock As New Object()

    Public Sub WriteToFile(ByVal text As String)
        Dim folder As String = Path.Combine(HostingEnvironment.ApplicationPhysicalPath, "Log")
        SyncLock FileLock
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "ReportLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & Environment.NewLine)
        End SyncLock
    End Sub
End Class
