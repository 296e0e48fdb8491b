' Builds one page of a site-view browse report as a PDF. GeneratePDF reads layout settings from an
' XML file through XMLReportHeading and gets a DataSet from the business layer. PDFDevelopment
' renders that data, and the resulting bytes are written to a temp folder under the application
' root. The relative path and the paging counts go back in an ExportExcelResponse. Other shared
' helpers append text to a log file, resolve a report file path with a per-id fallback, and start
' or recycle a configured IIS application pool.
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Web.HttpContext
Imports System.Web.Hosting
Imports System.Web.Services
Imports System.Xml
Imports BusinessLogicLayer
Imports System
Imports System.Text
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Web.Security
Imports System.Collections.Specialized
Imports CrystalDecisions.CrystalReports
Imports System.Collections.Generic
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json


Partial Public Class SiteViewBrowseReport
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    ''On 9/13/2017 for Pdf generation to find the exact pdf - start
    Public Class ExportExcelResponse
        ''' <summary>
        ''' Result object returned by GeneratePDF. On failure paths IsSuccess is False and
        ''' ClientMessage holds the reason.
        ''' </summary>
        Public Property IsSuccess As Boolean
        Public Property ClientMessage As String
        Public Property Result As String
        Public Property ExportExcelFileList As List(Of ExportExcelFileList)
        Public Property TotalPages As Integer
        Public Property TottalFileCount As Integer
        Public Property TotalRecordCount As Integer
        Public Property CurrentFileIndex As Integer
        Public Property PDFFileName As String

    End Class
    Public Class ExportExcelFileList
        Public Property FileName As String
    End Class
    ''On 9/13/2017 for Pdf generation to find the exact pdf - end
    Private Shared Function GeneratePDF(ByVal paramsDictionary As ListDictionary, ByVal XMLFilePath As String, ByVal PageIndex As Integer, ByVal xmlrootdirectoryname As String, ByVal ClientLogoPath As String) As ExportExcelResponse
        Dim strPDFFilePath As String = ""
        Dim tempfilepath As String = ""

        Dim _ExportExcelResponse As New ExportExcelResponse()
        ' A missing XML file returns early, before the database is queried.
        If Not System.IO.File.Exists(XMLFilePath) Then
            _ExportExcelResponse.IsSuccess = False
            _ExportExcelResponse.ClientMessage = "XML Not Configured !!"
            Return _ExportExcelResponse
        End If

        ''Get The Reports for Load
        Dim ds As DataSet


        ' Called outside the Try below, so a load or parse failure here, or in ExportExcelReport,
        ' propagates to the caller instead of being turned into a ClientMessage.
        Dim xmlprop As XMLReportProperties = XMLReportHeading(XMLFilePath)
        Dim reportData As New BusinessLogicLayer.ReportExportBL()
        ' The first row of table 0 supplies Total_Pages and TotalRows, and table 2 holds the rows
        ' to render.
        ds = reportData.ExportExcelReport(paramsDictionary)

        ' Rendering is attempted only when table 2 has at least one row. Otherwise the caller gets
        ' "No Records Found !!".
        If ds.Tables(2) IsNot Nothing AndAlso ds.Tables(2).Rows.Count > 0 Then



            Try
                ' Margins, page size, fonts and orientation all come from the XML layout.
                ' PageIndex is passed through so the renderer knows which page it is producing.
                Dim objPDFDevelopment As New PDFDevelopment(xmlprop.LeftMargin, xmlprop.RightMargin, xmlprop.PageSize, xmlprop.ReportTitle, PageIndex, xmlprop.Font, xmlprop.HeadingFontSize, xmlprop.HeadingFontWeight, xmlprop.FooterFontSize, xmlprop.FooterFontWeight, xmlprop.Orientation)

                objPDFDevelopment.HighrisePDFReports_Browsing(ds, XMLFilePath, xmlprop.HeadingLevel, xmlprop.strColumnWidthsarray, xmlprop.strColumnHeadingsarray, xmlrootdirectoryname, ClientLogoPath)


                ' The tick count keeps names distinct across repeated calls for the same session
                ' and page. For example, title Sites, fingerprint abc and page 3 give
                ' Sites_abc_<ticks>_3.pdf.
                strPDFFilePath = xmlprop.ReportTitle & "_" & HttpContext.Current.Session("BrowserFingerPrintKey") & "_" & DateTime.Now.Ticks.ToString() & "_" & PageIndex & ".pdf"
                tempfilepath = HostingEnvironment.ApplicationPhysicalPath & "Highrise_Report\" & EnumSetting.ReportType.SiteView & "\PdfTemp\" & strPDFFilePath

                'Generating Report
                Dim objReportFile As New System.IO.FileStream(tempfilepath, System.IO.FileMode.Create)

                ' The rendered bytes are read through the ITextLetterBase interface.
                ' FileMode.Create replaces any file already at that path.
                objReportFile.Write(CType(objPDFDevelopment, ITextLetterBase).DocumentBytes, 0, CType(objPDFDevelopment, ITextLetterBase).DocumentBytes.Length)

                objReportFile.Close()


                _ExportExcelResponse.IsSuccess = True
                ' The path is relative to the application root with a leading backslash, so the
                ' client can request the file directly.
                _ExportExcelResponse.PDFFileName = "\Highrise_Report\" & EnumSetting.ReportType.SiteView & "\PdfTemp\" & strPDFFilePath
                ' If these conversions fail, the Catch reports failure even though the PDF file
                ' has already been written.
                _ExportExcelResponse.TottalFileCount = Convert.ToInt32(ds.Tables(0).Rows(0)("Total_Pages").ToString())

                _ExportExcelResponse.TotalRecordCount = Convert.ToInt32(ds.Tables(0).Rows(0)("TotalRows").ToString())

                _ExportExcelResponse.CurrentFileIndex = PageIndex

            Catch ex As Exception
                _ExportExcelResponse.IsSuccess = False
                _ExportExcelResponse.ClientMessage = ex.Message.ToString()

            End Try

        Else
            _ExportExcelResponse.IsSuccess = False
            _ExportExcelResponse.ClientMessage = "No Records Found !!"

        End If
        Return _ExportExcelResponse

    End Function

    ''' <summary>
    ''' Reads layout settings from the element with id document and the TableHeadings element. If
    ''' either is absent, a default XMLReportProperties is returned with nothing filled. List
    ''' attributes are split on commas, so HeadingArray "Site,City,State" yields three headings, and
    ''' ColumnWidths is expected to line up with them.
    ''' </summary>
    Private Shared Function XMLReportHeading(ByVal xmlfilepath As String) As XMLReportProperties

        Dim reportproperty As New XMLReportProperties()
        Dim xmlTop As XmlElement
        Dim xmlBottom As XmlElement

        Dim doc As XmlDocument = New XmlDocument()
        doc.Load(xmlfilepath)
        xmlTop = TryCast(doc.SelectSingleNode("//document[@id='document']"), XmlElement)
        xmlBottom = TryCast(doc.SelectSingleNode("//TableHeadings[@id='TableHeadings']"), XmlElement)

        ' Both elements are required. Numeric attributes that are missing or non-numeric throw
        ' from Convert or CInt.
        If xmlTop IsNot Nothing AndAlso xmlBottom IsNot Nothing Then
            reportproperty.LeftMargin = Convert.ToInt32(xmlTop.GetAttribute("LeftMargin"))
            reportproperty.RightMargin = Convert.ToInt32(xmlTop.GetAttribute("RightMargin"))
            reportproperty.PageSize = xmlTop.GetAttribute("PageSize")
            reportproperty.ReportTitle = xmlTop.GetAttribute("ReportTitle")
            reportproperty.strColumnHeadingsarray = xmlTop.GetAttribute("HeadingArray").ToString().Split(","c)
            reportproperty.strColumnWidthsarray = xmlBottom.GetAttribute("ColumnWidths").ToString().Split(","c)
            reportproperty.HeadingLevel = Convert.ToInt32(xmlBottom.GetAttribute("HeadingLevel"))
            reportproperty.HeadingFontSize = CInt(xmlTop.GetAttribute("HeadingFontSize"))
            reportproperty.HeadingFontWeight = CInt(xmlTop.GetAttribute("HeadingFontWeight"))
            reportproperty.Font = xmlTop.GetAttribute("Font")
            reportproperty.FooterFontSize = CInt(xmlTop.GetAttribute("FooterFontSize"))
            reportproperty.FooterFontWeight = CInt(xmlTop.GetAttribute("FooterFontWeight"))
            reportproperty.Orientation = Convert.ToInt32(xmlTop.GetAttribute("Orientation"))
        End If

        Return reportproperty
    End Function

    ''' <summary>
    ''' Shows lblMessage. Any exception raised while doing so is swallowed by the empty Catch.
    ''' </summary>
    Private Sub ExceptionHandler(ByVal ex As Exception, ByVal strAdditionalInfo As String)
        Try

            Dim sb As New StringBuilder()
            sb.Append("User=" & Session("username"))

            If strAdditionalInfo.Length > 0 Then
                sb.Append("; Additional Info=" & strAdditionalInfo)
            End If

            lblMessage.Visible = True

        Catch exx As Exception
        End Try

    End Sub
    ''' <summary>
    ''' On the first call the file is created holding only the message. Later calls append a blank
    ''' spacer line and a timestamped separator before each message.
    ''' </summary>
    Protected Shared Sub Logerror(ByVal err As String)
        Dim strPath As String = "C:\Highrise_Documents\rerport.txt"
        If Not File.Exists(strPath) Then
            Dim sw = System.IO.File.CreateText(strPath)
            sw.WriteLine(err)
            sw.Flush()
            sw.Close()
        Else
            Dim sw = System.IO.File.AppendText(strPath)
            sw.WriteLine("                                                                                         ")
            sw.WriteLine("Logged At:" & DateTime.Now & "********************************************************************")
            sw.WriteLine(err)
            sw.Flush()
            sw.Close()
        End If
    End Sub

    ''' <summary>
    ''' Prefers a report stored under a folder named after intGUID and falls back to the shared
    ''' Reports folder. For example, name a.rpt with id 5 checks 102\Reports\5\a.rpt first, then
    ''' 102\Reports\a.rpt. Paths are mapped relative to the current request.
    ''' </summary>
    Public Shared Function ReportCall(strReportName As String, intGUID As Integer) As String
        Dim rptFilePath As String
        Dim strfilepath = HttpContext.Current.Server.MapPath(102 & "\Reports\" & intGUID & "\" & strReportName)
        If File.Exists(strfilepath) Then
            rptFilePath = HttpContext.Current.Server.MapPath(102 & "\Reports\" & intGUID & "\" & strReportName)
        Else
            rptFilePath = HttpContext.Current.Server.MapPath(102 & "\Reports\" & strReportName)
        End If
        Return rptFilePath
    End Function

    'Recycles Application Pool.
    Public Shared Sub RecycleAppPool()
        ' The Using block disposes the ServerManager once the pool has been handled.
        Using serverMgr As New Microsoft.Web.Administration.ServerManager
            Dim pools As Microsoft.Web.Administration.ApplicationPoolCollection = serverMgr.ApplicationPools
            ' The pool name comes from the ReportingApplicationPool app setting. Nothing is done
            ' when the lookup yields no pool.
            Dim pool As Microsoft.Web.Administration.ApplicationPool = pools(ConfigurationManager.AppSettings("ReportingApplicationPool"))

            If Not pool Is Nothing Then
                ' A stopped pool is started rather than recycled, so either way the pool ends up
                ' running.
                If pool.State = Microsoft.Web.Administration.ObjectState.Stopped Then
                    pool.Start()
                Else
                    pool.Recycle()
                End If
            End If
        End Using

    End Sub

End Class
