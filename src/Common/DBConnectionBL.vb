Namespace BusinessLogicLayer
    ''' <summary>
    ''' The connection string that the database calls use; the report page sets it for each request.
    ''' </summary>
    Public Class DBConnectionBL
        Public Shared Property SetConnectionString As String
    End Class
End Namespace
