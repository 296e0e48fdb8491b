''' <summary>
''' Reads the parameters that other pages pass to a report page in its query string.
''' </summary>
Public Class URLMessage
    Public Function GetParam(ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = HttpContext.Current.Request.QueryString(key)
        If value Is Nothing Then
            Return defaultValue
        End If
        Return value
    End Function
End Class
