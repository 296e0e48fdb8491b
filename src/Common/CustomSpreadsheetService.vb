Imports OfficeOpenXml

''' <summary>
''' Writes a page of a report's rows as an Excel workbook.
''' </summary>
Public Class CustomSpreadsheetService
    ''' <summary>
    ''' Writes table 2 of ds under a header row of its column names, with the logo above it when the
    ''' logo can be read, into Highrise_Report\module\ExcelTemp\fileName.xlsx under the site.
    ''' Returns {True, the file's name}, or {False, the reason} when it can't be written.
    ''' </summary>
    Public Shared Function CreateExcelDocument(ByVal ds As DataSet, ByVal fileName As String, ByVal logoPath As String, ByVal ModuleId As Integer) As ArrayList
        Dim result As New ArrayList()
        Try
            Dim folder As String = Path.Combine(HostingEnvironment.ApplicationPhysicalPath, "Highrise_Report", ModuleId.ToString(), "ExcelTemp")
            Directory.CreateDirectory(folder)
            Using package As New ExcelPackage()
                Dim sheet As ExcelWorksheet = package.Workbook.Worksheets.Add("Report")
                Dim headerRow As Integer = 1
                If File.Exists(logoPath) Then
                    Try
                        Dim logo = sheet.Drawings.AddPicture("Logo", New FileInfo(logoPath))
                        logo.SetPosition(0, 0, 0, 0)
                        logo.SetSize(120, 40)
                        headerRow = 4
                    Catch ex As Exception
                        ' A logo that can't be read is left out.
                    End Try
                End If
                sheet.Cells(headerRow, 1).LoadFromDataTable(ds.Tables(2), True)
                sheet.Row(headerRow).Style.Font.Bold = True
                package.SaveAs(New FileInfo(Path.Combine(folder, fileName & ".xlsx")))
            End Using
            result.Add(True)
            result.Add(fileName & ".xlsx")
        Catch ex As Exception
            result.Add(False)
            result.Add(ex.Message)
        End Try
        Return result
    End Function
End Class
