' Builds Excel files for the site view report and passes the outcome to browser script.
' CreateExcel gets the report data set through ReportExportBL and exports only if table 2 has
' rows. It then writes either one workbook from that data set, or one workbook per page by
' re-querying with @PageIndex set. The relative path of each workbook is collected, and the
' resulting ExportExcelResponse is serialized to JSON for a client-side ExportExcel call.
#Region "Namespace"
Imports System.Data
Imports System.IO
Imports System.Collections
Imports CrystalDecisions.Web
Imports BusinessLogicLayer
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports System.Web
#End Region
Partial Public Class SiteViewBrowseReport
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Methods"

#Region "Database Methods"

    Private Sub CreateExcel(paramsDictionary As Collections.Specialized.ListDictionary, GUID As Integer)
        Dim Response As New ExportExcelResponse
        Dim PageIndex As Integer = 1
        Dim LogoFilePathR As String = ""
        Dim Tabledt As DataSet
        Dim status As Boolean = False
        Dim listEx As New List(Of ExportExcelFileList)
        Dim ReportExportBL As New ReportExportBL()
        Tabledt = ReportExportBL.ExportExcelReport(paramsDictionary)

        If Tabledt.Tables(2) IsNot Nothing AndAlso Tabledt.Tables(2).Rows.Count > 0 Then

            Dim PageCount As Integer
            ' Total_Pages is read from the first row of table 0 and converted implicitly to
            ' Integer.
            PageCount = Tabledt.Tables(0).Rows(0)("Total_Pages").ToString()

            Dim ExportExcelFileList As New ExportExcelFileList
            Dim List As New ArrayList
            ' The tick count is taken once, so every page of one export shares a suffix, e.g.
            ' name, ticks, "_00003" for page 3.
            Dim ReGEN As String = DateTime.Now.Ticks.ToString()


            ' The default logo is used when the stored path is blank or the file is not on disk.
            If Tabledt.Tables(0).Rows(0)("LogoFilePath").ToString().Trim() = "" Then
                LogoFilePathR = Services.ReportCall(CStr(EnumSetting.ReportType.SiteView), "login-logo.PNG", GUID)
            Else
                If Not IO.File.Exists(Tabledt.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()) Then
                    LogoFilePathR = Services.ReportCall(CStr(EnumSetting.ReportType.SiteView), "login-logo.PNG", GUID)
                Else
                    LogoFilePathR = Tabledt.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()
                End If
            End If

            If PageCount = 1 Then
                ' A single page reuses the first query's data and is numbered "00001". List(0) is
                ' the success flag and List(1) the file name.
                List = CustomSpreadsheetService.CreateExcelDocument(Tabledt, Tabledt.Tables(0).Rows(0)("ReportFileName").ToString() + ReGEN + "_" + PageIndex.ToString("D5"), LogoFilePathR, EnumSetting.ReportType.SiteView)
                If List(0) = True Then
                    status = True
                    ExportExcelFileList.FileName = "\Highrise_Report\" & CStr(EnumSetting.ReportType.SiteView) & "\ExcelTemp\" & List(1)
                    listEx.Add(ExportExcelFileList)
                Else
                    status = False
                End If
            Else


                ' The loop is zero-based but pages are one-based, so index 0 requests @PageIndex 1
                ' and names the file "_00001".
                For PageIndex = 0 To PageCount - 1

                    ExportExcelFileList = New ExportExcelFileList

                    paramsDictionary("@PageIndex") = PageIndex + 1
                    Tabledt = ReportExportBL.ExportExcelReport(paramsDictionary)

                    If Tabledt.Tables(0).Rows(0)("LogoFilePath").ToString().Trim() = "" Then
                        LogoFilePathR = Services.ReportCall(CStr(EnumSetting.ReportType.SiteView), "login-logo.PNG", GUID)
                    Else
                        If Not IO.File.Exists(Tabledt.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()) Then
                            LogoFilePathR = Services.ReportCall(CStr(EnumSetting.ReportType.SiteView), "login-logo.PNG", GUID)
                        Else
                            LogoFilePathR = Tabledt.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()
                        End If
                    End If


                    List = CustomSpreadsheetService.CreateExcelDocument(Tabledt, Tabledt.Tables(0).Rows(0)("ReportFileName").ToString() + ReGEN + "_" + (PageIndex + 1).ToString("D5"), LogoFilePathR, EnumSetting.ReportType.SiteView)

                    ' A page whose table 2 is empty still had a workbook created, but it is not
                    ' added to the list and leaves status unchanged.
                    If Tabledt.Tables(2) IsNot Nothing AndAlso Tabledt.Tables(2).Rows.Count > 0 Then

                        If List(0) = True Then

                            status = True
                            ExportExcelFileList.FileName = "\Highrise_Report\" & CStr(EnumSetting.ReportType.SiteView) & "\ExcelTemp\" & List(1)
                            listEx.Add(ExportExcelFileList)
                        Else
                            ' The first failed page ends the loop, and files already listed are
                            ' then left out of the response.
                            status = False
                            Exit For
                        End If
                    End If

                Next

            End If

            If (status) Then
                Response.IsSuccess = True
                Response.ExportExcelFileList = listEx
            Else
                Response.IsSuccess = False
            End If
        Else
            Response.ClientMessage = "No Record"
            Response.IsSuccess = False
        End If

        ' This runs in every branch, so the client always receives a response object.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ajax", "ExportExcel(" & JsonConvert.SerializeObject(Response) & ");", True)
    End Sub
#End Region

#End Region

End Class
