''' <summary>
''' Finds a module's report file: the one in the folder of the GUID first, then the module's shared one.
''' </summary>
Public Class Services
    Public Shared Function ReportCall(ByVal ModuleId As String, ByVal FileName As String, ByVal GUID As String) As String
        Dim strfilepath As String = HttpContext.Current.Server.MapPath(ModuleId & "\Reports\" & GUID & "\" & FileName)
        If File.Exists(strfilepath) Then
            Return strfilepath
        End If
        Return HttpContext.Current.Server.MapPath(ModuleId & "\Reports\" & FileName)
    End Function
End Class
