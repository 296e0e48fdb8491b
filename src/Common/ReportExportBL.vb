Namespace BusinessLogicLayer
    ''' <summary>
    ''' Runs the export stored procedures of the reports.
    ''' </summary>
    Public Class ReportExportBL
        ''' <summary>
        ''' Runs the procedure that "SPName" names, every other entry a parameter, and returns its result sets.
        ''' </summary>
        Public Function ExportExcelReport(ByVal paramsDictionary As ListDictionary) As DataSet
            Dim ds As New DataSet()
            Using con As New SqlConnection(DBConnectionBL.SetConnectionString)
                Using cmd As New SqlCommand(paramsDictionary("SPName").ToString(), con)
                    cmd.CommandType = CommandType.StoredProcedure
                    For Each entry As DictionaryEntry In paramsDictionary
                        If entry.Key.ToString() <> "SPName" Then
                            cmd.Parameters.AddWithValue(entry.Key.ToString().Trim(), If(entry.Value, DBNull.Value))
                        End If
                    Next
                    Using adapter As New SqlDataAdapter(cmd)
                        adapter.Fill(ds)
                    End Using
                End Using
            End Using
            Return ds
        End Function
    End Class
End Namespace
