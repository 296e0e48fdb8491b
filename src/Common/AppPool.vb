''' <summary>
''' Recycles the reporting application pool and clears old export files.
''' </summary>
Public Class AppPool
    Public Function Recycle() As String
        SiteViewBrowseReport.RecycleAppPool()
        Return "Application pool " & ConfigurationManager.AppSettings("ReportingApplicationPool") & " recycled"
    End Function

    ''' <summary>
    ''' Makes sure Highrise_Report\module\folder exists under the site and deletes its files older than a day.
    ''' </summary>
    Public Shared Sub RecycleFiles(ByVal reportType As EnumSetting.ReportType, ByVal folder As String)
        Dim tempFolder As String = Path.Combine(HostingEnvironment.ApplicationPhysicalPath, "Highrise_Report", CInt(reportType).ToString(), folder)
        Directory.CreateDirectory(tempFolder)
        For Each tempFile As String In Directory.GetFiles(tempFolder)
            If File.GetLastWriteTime(tempFile) < DateTime.Now.AddDays(-1) Then
                File.Delete(tempFile)
            End If
        Next
    End Sub
End Class
