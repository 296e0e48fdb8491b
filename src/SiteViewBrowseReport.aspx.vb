' Serves a report page that, on first load, picks one of three outputs from the numeric
' ReportResult parameter: a Crystal Reports viewer, an Excel export or a PDF shown by a
' client-side viewer. Page_Init does all the work; DisplayReport, DisplayExcel and DisplayPDF are
' inherited or defined elsewhere in the class. On postback, a report document kept in session is
' re-bound through ShowReport so the viewer can page without rebuilding it. Any failure is logged
' and turned into a message in lblMessage.
Imports System.Math
Imports System.Web.UI.WebControls
Imports BusinessLogicLayer

''' <summary>
''' Description of SiteViewBrowseReport.
''' </summary>
Partial Public Class SiteViewBrowseReport
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents lblrepotName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents CRReport As Global.CrystalDecisions.Web.CrystalReportViewer
    ''' <summary>
    ''' Carries the "Dev" app setting to client script in the PDF branch.
    ''' </summary>
    Protected WithEvents hdfDev As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdParentPage As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdfPageName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenField1 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents PDFReports As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Public Sub New()
    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Runs in Init rather than Load, so the viewer has its source before its own events need it.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.ViewState("Querystring") = Request.QueryString()
        lblMessage.Visible = False
        Dim objMessage As New URLMessage
        Dim ReportResult As Integer = 0
        ' Val yields 0 for a missing or non-numeric value, so "3" selects the PDF branch while
        ' "abc" runs no branch at all.
        ReportResult = Val(objMessage.GetParam("ReportResult", ""))

        Dim strModuleCode As String = Constants.MODULE_LIST.REPORT.ToString
        Try
            If Not IsPostBack Then
                ' Fails early with a named message if the setting is missing, so the catch block
                ' shows that name rather than a null reference error.
                If IsNothing(System.Configuration.ConfigurationManager.ConnectionStrings("HighrisePurchaseWebConnectionString")) Then
                    Throw New Exception("Connection String(" & "HighrisePurchaseWebConnectionString" & ") Missing")
                End If
                DBConnectionBL.SetConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("HighrisePurchaseWebConnectionString").ToString()

                ReportResult = Val(objMessage.GetParam("ReportResult", ""))

                If ReportResult = 1 Then
                    DisplayReport()
                ElseIf ReportResult = 2 Then
                    ' The Excel and PDF branches clear their temp folder, then switch to the
                    ' report connection string before exporting.
                    AppPool.RecycleFiles(EnumSetting.ReportType.SiteView, "ExcelTemp")
                    DBConnectionBL.SetConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("HighriseReportConnectionString").ToString()
                    CRReport.Visible = False
                    lblMessage.Text = ""
                    lblMessage.Visible = True
                    DisplayExcel()
                ElseIf ReportResult = 3 Then
                    AppPool.RecycleFiles(EnumSetting.ReportType.SiteView, "PdfTemp")
                    DBConnectionBL.SetConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("HighriseReportConnectionString").ToString()
                    CRReport.Visible = False
                    lblMessage.Text = ""
                    lblMessage.Visible = True
                    Dim objResponse As ExportExcelResponse
                    ' The setting is read unguarded, so a missing "Dev" key raises an exception
                    ' that ends in the catch block.
                    hdfDev.Value = System.Configuration.ConfigurationManager.AppSettings("Dev").ToString()
                    ' The returned response is serialized whole to JSON and passed to ShowPDFViwer
                    ' in the browser.
                    objResponse = DisplayPDF(1, strModuleCode)
                    If objResponse.IsSuccess Then
                        System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ajax", "ShowPDFViwer(" & Newtonsoft.Json.JsonConvert.SerializeObject(objResponse) & ");", True)
                    Else
                        ' Rethrowing sends ClientMessage to the catch block, which displays it as
                        ' the label text.
                        Throw New System.Exception(objResponse.ClientMessage)
                    End If
                End If
            ElseIf (Not IsNothing(Session("HighriseSiteReportDocument"))) Then
                ' Reusing the session copy skips regenerating the report on each postback.
                Dim objReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument = DirectCast(Session("HighriseSiteReportDocument"), CrystalDecisions.CrystalReports.Engine.ReportDocument)
                ShowReport(objReportDocument)
            Else
                ' With no stored document, a postback rebuilds the report.
                DisplayReport()
            End If
        Catch ex As Exception
            Dim objws As New Logger()
            objws.WriteToFile("Report Exception : " & ex.ToString())

            ' A "Load report" failure triggers an application pool recycle and a "Please wait..."
            ' message, so the next request starts in a fresh process.
            If ex.Message.ToString.Trim.Contains("Load report") Then
                lblMessage.Text = "Please wait..."
                lblMessage.Visible = True
                Dim objAppPool As New AppPool
                objAppPool.Recycle()
            ElseIf ex.Message.ToString.Trim.Contains("Invalid index. (Exception from HRESULT:") Then
                lblMessage.Text = "Incorrect/Unsupported Report Format Found."
                lblMessage.Visible = True
            Else
                lblMessage.Text = ex.Message
                lblMessage.Visible = True
            End If
        End Try
    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub
    ''' <summary>
    ''' Releases the viewer at the end of each request and forces a collection, which frees the
    ''' report resources it held.
    ''' </summary>
    Protected Sub viewBrowseReport_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        Me.CRReport.Dispose()
        GC.Collect()
    End Sub
#End Region

#Region "Discard Code"


    ''' <summary>
    ''' Points every table of the report at the reporting database from app settings, then binds the
    ''' document to the viewer with the logo and group-tree toggle hidden.
    ''' </summary>
    Private Sub ShowReport(ByVal rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        ' Set database logon information
        Dim myTables As CrystalDecisions.CrystalReports.Engine.Tables
        Dim myTable As CrystalDecisions.CrystalReports.Engine.Table
        Dim myTableLogonInfo As CrystalDecisions.Shared.TableLogOnInfo
        Dim myConnectionInfo As New CrystalDecisions.Shared.ConnectionInfo()
        myConnectionInfo.DatabaseName = System.Configuration.ConfigurationManager.AppSettings("ReportsInitialCatalog").ToString()
        myConnectionInfo.ServerName = System.Configuration.ConfigurationManager.AppSettings("ReportsDatasourceName").ToString()
        myConnectionInfo.IntegratedSecurity = System.Configuration.ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString()
        ' Credentials are set only when the setting is "FALSE" after trimming and upper-casing, so
        ' " false " also matches; any other value keeps integrated security.
        If ("FALSE" = System.Configuration.ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString().Trim().ToUpper) Then
            myConnectionInfo.UserID = System.Configuration.ConfigurationManager.AppSettings("ReportsUserID").ToString()
            myConnectionInfo.Password = System.Configuration.ConfigurationManager.AppSettings("ReportsPassword").ToString()
        End If

        myTables = rptDoc.Database.Tables
        ' Each table needs its own logon info; without it the viewer would use the connection
        ' saved in the report file.
        For Each myTable In myTables
            myTableLogonInfo = myTable.LogOnInfo
            myTableLogonInfo.ConnectionInfo = myConnectionInfo
            myTable.ApplyLogOnInfo(myTableLogonInfo)
        Next myTable
        CRReport.HasCrystalLogo = False
        CRReport.HasToggleGroupTreeButton = False
        CRReport.ReportSource = rptDoc
        CRReport.DataBind()
    End Sub

    ''' <summary>
    ''' Polls HasRecords at most ReportDelay times, with no pause between checks, and stops at the
    ''' first check that finds records.
    ''' </summary>
    Private Sub ReportDelay(ByVal objReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Dim count As Integer = 0
        While count < System.Configuration.ConfigurationManager.AppSettings("ReportDelay")
            If objReportDocument.HasRecords Then
                Exit While
            End If
            count += 1
        End While
    End Sub
#End Region


End Class
