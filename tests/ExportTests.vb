''' <summary>
''' Exporting the procedures' rows to Excel (ReportResult=2) and PDF (ReportResult=3).
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test case, so each test gets its own Site
    ''' with an empty cookie jar and starts without a session.
    ''' </summary>
    Private ReadOnly Site As New Site()

    ' Each case: ReportFor, its query, the procedure it runs (and the name of its XML layout), and the
    ' first cell of the procedure's first row for that query.
    Public Shared ReadOnly Property Cases As New List(Of Object()) From {
        New Object() {"GRN_Browse", "GUID=0&ProjNo=1&SuppWise=true&FromDate=2024-04-01&ToDate=2024-04-30", "GRNSuppwise", "101"},
        New Object() {"GRN_Browse", "GUID=0&ProjNo=1&SuppWise=false&FromDate=2024-04-01&ToDate=2024-04-30", "GRNItemwise", "201"},
        New Object() {"GRN_PO", "SupplierId=0&MaterialNo=0&PoNo=0&MatCat=0&Tree_Id=&FromDate=2024-04-01&ToDate=2024-04-30&ProjNo=1&PoTypeId=0&Posr_no=0&Status=", "SitePOBrowse", "PO/24/001"},
        New Object() {"GTN_Browse", "GUID=0&MaterialCat_Id=0&Material_Id=0&PO_No=0&DateType=0&GRN_Status=0&ProjNo=1&From_Date=2024-04-01&To_Date=2024-04-30", "GTNBrowse", "301"},
        New Object() {"Issue_Browse", "challan_No=0&IsMaterialwisew=1&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&WBSFilter_Treename=All", "IssueRegItemiwse", "401"},
        New Object() {"Issue_Browse", "IsMaterialwisew=0&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&WBSFilter_Treename=All", "IssueReg", "411"},
        New Object() {"Issue Requst Slip Browse ", "FromDate=2024-04-01&ToDate=2024-04-30&ViewMode=0&Projectno=1&Status=", "IssueReqSlipBrowse", "501"},
        New Object() {"Material Return Browse", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "MatRetBrowse", "601"},
        New Object() {"EwayBillBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&IssGRN_Type=1&DateFilter=0&EWayBill_Id=0", "EWayBillBrowse", "331009871234"},
        New Object() {"Requisition_Browse", "Projectno=1&FromDate=2024-04-01&ToDate=2024-04-30&Status=&ExtraReq=false&Requisition=true", "SiteReqBrowseSumm", "701"},
        New Object() {"Requisition_BrowseDetails", "Fromdate=2024-04-01&Todate=2024-04-30&IsSummariseprint=1&Projectno=1&ExtraReq=0&DateValues=0", "SiteReqDetailBrowseSumm", "711"},
        New Object() {"Requisition_BrowseDetails", "Fromdate=2024-04-01&Todate=2024-04-30&IsSummariseprint=0&Projectno=1&ExtraReq=0&DateValues=0", "SiteReqDetailBrowse", "721"},
        New Object() {"WC_Browse", "Projectno=1&ProjectName=Tower A&FromDate=2024-04-01&ToDate=2024-04-30&ContractorNo=0&UnBilled=false&LabourNo=0&WONO=0&ExecutedBy=0&Billed=false&Approved=false&UnApproved=false&WORevNo=0&WBSFilter_Treename=All&GUID=0", "WCBrowse", "801"},
        New Object() {"Department_Labour_Browse", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&ApprovalStatusId=0&BillStatusId=0", "DeptLabourBrowse", "901"},
        New Object() {"Stock_Browse", "ProjNo=1&MatCat=0&MatNo=0&StoreId=0", "StockBrowse", "1"},
        New Object() {"MaterialTranReports", "Projectno=1&FromDate=2024-04-01&ToDate=2024-04-30", "MaterialTrans", "1001"},
        New Object() {"StockReports", "ReportId=1&GUID=0&Materialno=0&Storeno=1&Projectno=2&FromDate=2024-04-01&ToDate=2024-04-30", "StockTransaction", "2"},
        New Object() {"StockReports", "ReportId=2&GUID=0&Materialno=0&Storeno=1&Projectno=1&MatCatno=0&FromDate=2024-04-01&ToDate=2024-04-30", "StockRegister", "1"},
        New Object() {"StockReports", "ReportId=3&GUID=0&Materialno=0&Storeno=1&Projectno=1&FromDate=2024-04-01&ToDate=2024-04-30", "StockBackDated", "Tower A"},
        New Object() {"StockReports", "ReportId=4&GUID=0&Materialno=0&Storeno=1&Projectno=1&ProjectName=Tower A&Days=30-60-90&FromDate=2024-04-01&ToDate=2024-04-30", "StockAgeing", "Tower A"},
        New Object() {"Stock_Register_Contractor", "Projectno=1&Materialno=0&Contno=0&Storeno=0&FromDate=2024-04-01&ToDate=2024-04-30", "ContMatBrowse", "1"},
        New Object() {"Stock_Summary", "Projectno=1&MatCatID=0&Storeno=0&FromDate=2024-04-01&ToDate=2024-04-30", "StockSummary", "1"},
        New Object() {"Material_Reconcialation", "Projectno=1&Materialno=0&MatCatno=0&Storeno=0&FromDate=2024-04-01&ToDate=2024-04-30", "MatReconcilation", "1"},
        New Object() {"Sales Order", "GUID=0&SO_Id=0&ProjectId=1&CusomerId=0&Status=0&FromDate=2024-04-01&ToDate=2024-04-30&MaterialId=0", "SOBrowse", "SO/24/001"},
        New Object() {"Bill Browse", "ProjNo=1&Bill_Id=0&PartyId=0&Partytype=0&Status=0&FromDate=2024-04-01&ToDate=2024-04-30", "SalesBillBrowse", "INV/24/101"},
        New Object() {"Quality_Check", "ProjNo=1&lib_no=0&Tree_id=&Status=&IsDatefilter=0&FromDate=2024-04-01&ToDate=2024-04-30", "QualityCheck", "1101"}
    }

    ''' <summary>
    ''' Each Cases row runs once. ReportResult=2 makes the page's startup script hand JSON to the
    ''' client function ExportExcel, and that JSON lists the workbooks written for the procedure's
    ''' rows.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Cases))>
    Public Sub ExportsTheProcedureRowsToExcel(reportFor As String, query As String, procedure As String, firstCell As String)
        ' Response fails the test, with the page's lblMessage text, when the ExportExcel call is
        ' missing. Only the first listed file is read here.
        Dim files = Site.Response(Site.GetPage(2, reportFor, query), "ExportExcel").GetProperty("ExportExcelFileList")
        ' The file name is the site's own path with backslashes, and Download turns it into a URL
        ' under the site root.
        Dim rows = Site.SheetRows(Site.Download(files(0).GetProperty("FileName").GetString()))
        ' Row 0 of the sheet is the header of column names, as
        ' ExcelFiltersByTheQueryAndWritesAFileAPage shows, so rows(1)(0) is the first cell of the
        ' first data row.
        Assert.Equal(firstCell, rows(1)(0))
        ' LastCall reads only the newest RPC line of the SQL Server log, so the procedure named
        ' must be the last one the request called.
        Assert.Contains(procedure, Site.LastCall())
    End Sub

    ''' <summary>
    ''' ReportResult=3 sends the same rows to a PDF. The client function here is ShowPDFViwer, and
    ''' its JSON names the file in PDFFileName.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Cases))>
    Public Sub ExportsTheProcedureRowsToPdf(reportFor As String, query As String, procedure As String, firstCell As String)
        Dim response = Site.Response(Site.GetPage(3, reportFor, query), "ShowPDFViwer")
        Dim text = Site.PdfText(Site.Download(response.GetProperty("PDFFileName").GetString()))
        ' Layouts sit in src/105/Reports as XML_SITE_ExpRpt_ followed by the procedure name and
        ' any extension. Single throws when no file or more than one file matches, so each
        ' procedure needs exactly one layout.
        Dim layout = Directory.GetFiles(Path.Combine(Site.Folder, "105", "Reports"), "XML_SITE_ExpRpt_" & procedure & ".*").Single()
        ' The layout's root holds a document element whose ReportTitle and HeadingArray attributes
        ' hold the title and the comma-separated column headings.
        Dim document = Xml.Linq.XDocument.Load(layout).Root.Element("document")
        Assert.Contains(document.Attribute("ReportTitle").Value, text)
        ' Only the first heading is checked. For a HeadingArray of "A,B,C" the PDF must contain
        ' "A".
        Assert.Contains(document.Attribute("HeadingArray").Value.Split(","c)(0), text)
        ' The first cell must start a line of the layout text, after optional spaces, and be
        ' followed by whitespace. So a firstCell of "1" does not match a line that starts "101".
        ' Regex.Escape keeps characters such as "/" in "PO/24/001" literal.
        Assert.Matches("(?m)^\s*" & Regex.Escape(firstCell) & "\s", text)
    End Sub

    <Theory>
    <InlineData(2, "GRN_PO", "SupplierId=0&MaterialNo=0&PoNo=7&MatCat=0&Tree_Id=&FromDate=2024-04-01&ToDate=2024-04-30&ProjNo=1&PoTypeId=0&Posr_no=0&Status=", "@PO_No=7,")>
    <InlineData(3, "GRN_PO", "SupplierId=0&MaterialNo=0&PoNo=7&MatCat=0&Tree_Id=&FromDate=2024-04-01&ToDate=2024-04-30&ProjNo=1&PoTypeId=0&Posr_no=0&Status=", "@PO_No=7,")>
    <InlineData(2, "GTN_Browse", "GUID=42&MaterialCat_Id=0&Material_Id=0&PO_No=0&DateType=0&GRN_Status=0&ProjNo=1&From_Date=2024-04-01&To_Date=2024-04-30", "@GUID=42")>
    <InlineData(3, "GTN_Browse", "GUID=42&MaterialCat_Id=0&Material_Id=0&PO_No=0&DateType=0&GRN_Status=0&ProjNo=1&From_Date=2024-04-01&To_Date=2024-04-30", "@GUID=42")>
    <InlineData(3, "Issue_Browse", "challan_No=0&IsMaterialwisew=0&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&Issuing_Store=6&WBSFilter_Treename=All", "@issuing_store=6,")>
    <InlineData(3, "StockReports", "ReportId=1&GUID=0&Materialno=0&Storeno=1&Projectno=2&FromDate=2024-04-01&ToDate=2024-04-30", "@Project_id=2,")>
    <InlineData(3, "Quality_Check", "ProjNo=1&lib_no=5&Tree_id=&Status=&IsDatefilter=0&FromDate=2024-04-01&ToDate=2024-04-30", "@Lib_No=5,")>
    Public Sub HandsTheQueryFiltersToTheProcedure(result As Integer, reportFor As String, query As String, parameter As String)
        ' The page's output is ignored. Only the call that reaches the SQL Server log is checked.
        Site.GetPage(result, reportFor, query)
        Assert.Contains(parameter, Site.LastCall())
    End Sub

    <Fact>
    Public Sub ExcelFiltersByTheQueryAndWritesAFileAPage()
        ' Projects 1 and 3 hold five GRNs: two pages of three rows and two.
        Dim files = Site.Response(Site.GetPage(2, "GRN_Browse", "GUID=0&ProjNo=1,3&SuppWise=true"), "ExportExcel").GetProperty("ExportExcelFileList")
        Assert.Equal(2, files.GetArrayLength())
        ' The file names end in a five-digit page counter that starts at 1, one workbook per page.
        Assert.EndsWith("_00001.xlsx", files(0).GetProperty("FileName").GetString())
        Assert.EndsWith("_00002.xlsx", files(1).GetProperty("FileName").GetString())
        Dim first = Site.SheetRows(Site.Download(files(0).GetProperty("FileName").GetString()))
        Dim second = Site.SheetRows(Site.Download(files(1).GetProperty("FileName").GetString()))
        ' The header row holds the procedure's column names in order.
        Assert.Equal({"GRN_No", "GRN_Date", "Project_Id", "Project_Name", "SupplierId", "Supplier_Name", "Amount"}, first(0))
        ' The first page holds three rows and the second holds the remaining two.
        Assert.Equal({"101", "102", "105"}, first.Skip(1).Select(Function(r) r(0)))
        Assert.Equal({"106", "107"}, second.Skip(1).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub ExcelSaysNoRecordWhenTheFilterLeavesNoRows()
        ' Project 99 matches no rows. The ExportExcel call still happens, but it reports a failure
        ' instead of listing files.
        Dim response = Site.Response(Site.GetPage(2, "GRN_Browse", "GUID=0&ProjNo=99"), "ExportExcel")
        Assert.False(response.GetProperty("IsSuccess").GetBoolean())
        Assert.Equal("No Record", response.GetProperty("ClientMessage").GetString())
    End Sub

    <Fact>
    Public Sub ExportClearsTempFilesOlderThanADay()
        ' Excel exports keep their temporary files under src/Highrise_Report/105/ExcelTemp.
        Dim folder = Path.Combine(Site.Folder, "Highrise_Report", "105", "ExcelTemp")
        Directory.CreateDirectory(folder)
        Dim old = Path.Combine(folder, "old.xlsx")
        Dim recent = Path.Combine(folder, "recent.xlsx")
        File.WriteAllText(old, "")
        File.WriteAllText(recent, "")
        ' A write time two days back is past the one-day limit. The recent file keeps its current
        ' write time and must survive.
        File.SetLastWriteTime(old, DateTime.Now.AddDays(-2))
        ' This export finds no rows, so the clean-up happens even when no workbook is written.
        Site.GetPage(2, "GRN_Browse", "GUID=0&ProjNo=99")
        Assert.False(File.Exists(old))
        Assert.True(File.Exists(recent))
        ' The recent file is removed so that the folder is left as it was found.
        File.Delete(recent)
    End Sub

    <Fact>
    Public Sub PdfSaysNoRecordsOrAMissingLayout()
        ' A GRN_Browse query without SuppWise uses the GRNItemwise layout, and an empty result
        ' names that layout in the message.
        Assert.Equal("No Records Found !! --- > XML_SITE_ExpRpt_GRNItemwise.xml", Site.Message(Site.GetPage(3, "GRN_Browse", "GUID=0&ProjNo=99")))
        ' With the layout moved away, the message only has to begin with the not-found text,
        ' because more text may follow it.
        Site.WithoutFile("105/Reports/XML_SITE_ExpRpt_GRNItemwise.xml",
            Sub() Assert.StartsWith("XML_SITE_ExpRpt_GRNItemwise.xml Not Found", Site.Message(Site.GetPage(3, "GRN_Browse", "GUID=0&ProjNo=1"))))
    End Sub
End Class
