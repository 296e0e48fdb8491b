''' <summary>
''' Viewing a report (ReportResult=1), showing it again on postback, and the failures the page reports.
''' </summary>
Public Class ViewReportTests
    ''' <summary>
    ''' Each test case gets its own Site, so no session carries over from another test.
    ''' </summary>
    Private ReadOnly Site As New Site()

    ''' <summary>
    ''' The expected file name is compared exactly, including case and spaces. So "IssueSlip.rpt"
    ''' and "IssueSlip.Rpt" come from different codes, and a GRN_Req request chooses its report by
    ''' FileName and the other parameters.
    ''' </summary>
    <Theory>
    <InlineData("GRN_PO", "ReportID=0&ReportwithTax=0&FromDate=2024-04-01&ToDate=2024-04-30&SelectionFormula={PO.Proj_No} EQ 1", "POBrowse.rpt")>
    <InlineData("GRN_PO", "ReportID=0&ReportwithTax=1&FromDate=2024-04-01&ToDate=2024-04-30&SelectionFormula={PO.Proj_No} EQ 1", "POBrowse_Tax.rpt")>
    <InlineData("GRN_PO", "ReportID=1&FileNameId=2&TCurrPO=0&SelectionFormula={PO.PO_No} EQ 7", "Purchase_Order_wo_rate.rpt")>
    <InlineData("GRN_PO", "ReportID=1&FileNameId=1&TCurrPO=1&SelectionFormula={PO.PO_No} EQ 7", "PurchaseForeign_Order.rpt")>
    <InlineData("GRN_PO", "ReportID=1&FileNameId=1&TCurrPO=0&SelectionFormula={PO.PO_No} EQ 7", "Purchase_Order.rpt")>
    <InlineData("GRN_Req", "FileName=Requisition Browse&Projectno=1,2&ProjectName=Tower A&FromDate=2024-04-01&ToDate=2024-04-30&MatCatNo=&MaterialName=&Materialno=&Status=1&ExtraReq=false&Requisition=true&PrintType=1&MatTreeId=", "ReqHeader.Rpt")>
    <InlineData("Requisition_Browse", "FileName=Requisition Browse&Projectno=1&ProjectName=Tower A&FromDate=2024-04-01&ToDate=2024-04-30&MatCatNo=&MaterialName=&Materialno=&Status=&ExtraReq=true&Requisition=false&PrintType=0", "ReqHeader_det.Rpt")>
    <InlineData("GRN_Req", "FileName=Issue Browse&challan_No=0&IsMaterialwisew=1&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&WBSFilter_Treename=All", "11 Registeritemwise.Rpt")>
    <InlineData("GRN_Req", "FileName=Issue Browse&challan_No=0&IsMaterialwisew=0&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&WBSFilter_Treename=All", "IssueRegister.Rpt")>
    <InlineData("GRN_Req", "FileName=Issue Browse&challan_No=12&ProjNo=1&Issue_Date=2024-04-05", "IssueSlip.Rpt")>
    <InlineData("GRN_Req", "FileName=DPR&DPRID=5", "DPR1.rpt")>
    <InlineData("GRN_Browse", "GUID=0&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "GRNRegisteritemwise.Rpt")>
    <InlineData("GTN_Report", "Challan_Date=2024-04-05&Challan_No=GT1&ProjNo=1", "rptGTN.rpt")>
    <InlineData("GTN_Browse", "GUID=0&MaterialCat_Id=0&Material_Id=0&PO_No=0&Challan_No=0&DateType=0&GRN_Status=0&ProjNo=1&From_Date=2024-04-01&To_Date=2024-04-30", "rptGTN.rpt")>
    <InlineData("Issue_Browse", "challan_No=0&IsMaterialwisew=1&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&InTransit=0&WBSFilter_Treename=All", "IssueRegisteritemwise.Rpt")>
    <InlineData("Issue_Browse", "IsMaterialwisew=1&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&InTransit=0&WBSFilter_Treename=All", "IssueRegisteritemwise.Rpt")>
    <InlineData("Issue_Estimated", "challan_No=0&IsMaterialwisew=0&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&InTransit=0&WBSFilter_Treename=All", "IssueRegister.Rpt")>
    <InlineData("Issue_Browse", "challan_No=12&ProjNo=1&Issue_Date=2024-04-05&ToDate=2024-04-30", "IssueSlip.rpt")>
    <InlineData("IssueToContractor", "challan_No=0&IsMaterialwisew=0&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&Issue_Type=1&WBSFilter_Treename=All", "IssueRegister.Rpt")>
    <InlineData("IssueToIST", "challan_No=12&ProjNo=1&Issue_Date=2024-04-05&ToDate=2024-04-30", "IssueSlip.Rpt")>
    <InlineData("Procurement_Plan", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "Procurement_Report.RPT")>
    <InlineData("Requisition_BrowseDetails", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "ReqTracking_summary.Rpt")>
    <InlineData("WC_Browse", "Projectno=1&ProjectName=Tower A&FromDate=2024-04-01&ToDate=2024-04-30&ContractorNo=0&UnBilled=false&LabourNo=0&WONO=0&ExecutedBy=0&Billed=false&Approved=false&UnApproved=false&WORevNo=0&WBSFilter_Treename=All&GUID=0", "WC_Browse.Rpt")>
    <InlineData("Quality_Check", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "Quality Check.rpt")>
    <InlineData("Department_Labour_Browse", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "dept labour.Rpt")>
    <InlineData("DPR", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "DPR1.rpt")>
    <InlineData("StockReports", "ReportId=1&GUID=0&Materialno=0&Storeno=1&Projectno=1&FromDate=2024-04-01&ToDate=2024-04-30", "StockRegister.rpt")>
    <InlineData("StockReports", "ReportId=2&GUID=0&Materialno=0&Storeno=1&Projectno=1&MatCatno=0&FromDate=2024-04-01&ToDate=2024-04-30", "StockValuation.rpt")>
    <InlineData("StockReports", "ReportId=3&GUID=0&Materialno=0&Storeno=1&Projectno=1&FromDate=2024-04-01&ToDate=2024-04-30", "Stock Backdated.rpt")>
    <InlineData("StockReports", "ReportId=4&GUID=0&Materialno=0&Storeno=1&Projectno=1&Days=30-60-90&FromDate=2024-04-01&ToDate=2024-04-30", "Rpt_StockAgeing.rpt")>
    <InlineData("Stock_Register_Contractor", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "ContMatBrowse.rpt")>
    <InlineData("Stock_Summary", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "StockSummary.rpt")>
    <InlineData("Material_Reconcialation", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "material Recon.Rpt")>
    <InlineData("MaterialTranReports", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "StockRegister_Ledger.rpt")>
    <InlineData("Bill Browse", "ProjNo=1&Bill_Id=9", "Invoice.rpt")>
    <InlineData("DelivaryChallan Browse", "challan_No=4&ProjNo=1", "DelivaryChallan.Rpt")>
    <InlineData("Sales Order", "SO_Id=3&mode=1", "SaleOrder.rpt")>
    <InlineData("Material Return Browse", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "Material Return Browse.rpt")>
    <InlineData("Rejected Material Return", "ProjNo=1&Materialno=0&ContractorId=0&SupplierId=0&RejectedorRetained=0&challan_No=0&FromDate=2024-04-01&ToDate=2024-04-30", "Reject Material Return.rpt")>
    <InlineData("Rejected Material Return", "ProjNo=1&Materialno=0&ContractorId=0&SupplierId=0&RejectedorRetained=0&challan_No=5&FromDate=2024-04-01&ToDate=2024-04-30", "Rejected material Return Slip.rpt")>
    <InlineData("EwayBillBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&IssGRN_Type=1&DateFilter=0&EWayBill_Id=0", "rptEwayBill.rpt")>
    <InlineData("MB", "MbId=3&Mode=3&TaskNo=7&Dpr_SrId=2", "DPR_MB.Rpt")>
    <InlineData("MB", "MbId=3,4&Mode=1&TaskNo=7&Dpr_SrId=2", "WC_Steel_MB.Rpt")>
    <InlineData("MB_Steel", "MbId=3&Mode=3&TaskNo=7&Dpr_SrId=2", "DPR_Steel_MB.Rpt")>
    <InlineData("Issue Requst Slip Browse ", "FromDate=2024-04-01&ToDate=2024-04-30&ReqiSlipNo=5&Mode=0&Projectno=1", "IssueReqSlip.rpt")>
    <InlineData("Issue Requst Slip Browse ", "FromDate=2024-04-01&ToDate=2024-04-30&ReqiSlipNo=&Mode=1&Projectno=1&ProjectName=Tower A&Status=1", "IssueReqSlipRegister.rpt")>
    <InlineData("IssueConsumptionBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&ChallanNo=0&Projectno=1&chkIntrans=1", "IssueInTransit.rpt")>
    <InlineData("IssueConsumptionBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&ChallanNo=0&Projectno=1&chkIntrans=0&isPrintMatWise=1", "MatConsumeRegisteritemwise.rpt")>
    <InlineData("IssueConsumptionBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&ChallanNo=0&Projectno=1&chkIntrans=0&isPrintMatWise=0", "MatConsumeRegister.rpt")>
    <InlineData("IssueConsumptionBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&ChallanNo=8&Projectno=1", "MatConsumeSlip.rpt")>
    <InlineData("Requisition_Slip", "ProjNo=1", "ReqWorkFlow.rpt")>
    <InlineData("Stock_Browse", "ProjNo=1", "store_status.rpt")>
    <InlineData("DPR Summary", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "DPR_Summary.rpt")>
    <InlineData("DPR CUMMULATIVE", "ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30", "DPR_CUMMULATIVE.rpt")>
    <InlineData("GatePassBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&ProjectIds=1&SupplierId=3", "rptInternalChallan.rpt")>
    <InlineData("GatePassBrowse", "Ic_ID=6", "Internalchallan.rpt")>
    Public Sub ShowsTheReportThatTheCodeNames(reportFor As String, query As String, reportFile As String)
        ' ReportResult=1 asks for the viewer page. The viewer's report-file part names the report
        ' that was loaded.
        Dim page = Site.GetPage(1, reportFor, query)
        ' An empty lblMessage shows that the page reported no failure before the report was
        ' chosen.
        Assert.Equal("", Site.Message(page))
        Assert.Equal(reportFile, Site.Viewer(page, "report-file"))
    End Sub

    <Fact>
    Public Sub BuildsTheSelectionFormulaFieldsParametersAndLogonsFromTheQuery()
        ' This query has several values, "1,2", for Projectno, and values for Status and MatCatNo.
        Dim page = Site.GetPage(1, "GRN_Req", "FileName=Requisition Browse&Projectno=1,2&ProjectName=Tower A&FromDate=2024-04-01&ToDate=2024-04-30&MatCatNo=4&MaterialName=&Materialno=&Status=1&ExtraReq=true&Requisition=true&PrintType=1&MatTreeId=")
        ' "1,2" becomes "In [1,2]", Status 1 becomes "In [1]" and MatCatNo 4 becomes "=  4". A
        ' TaskNo of 0 is added even though the query has none. 2024-04-01 becomes date(2024,4 ,1).
        ' The match is exact, so even the double and trailing spaces must stay.
        Assert.Equal("{Requisition_Header.Project_Id} In [1,2] and {Requisition_Header.ReqStatus_Id} In [1] and {Material_Lib.MCat1_Id} =  4 and {Requisition_Header.TaskNo} = 0 and {Requisition_Header.Requisition_date} >= date(2024,4 ,1)  and {Requisition_Header.Requisition_date} <= date(2024,4 ,30) ", Site.Viewer(page, "selection-formula"))
        ' The dates reach the formula fields quoted as day/month/year, so 2024-04-30 becomes
        ' '30/04/2024'. ProjectName fills Projnm.
        Assert.Equal("<tr><th>FromDate</th><td>'01/04/2024'</td></tr><tr><th>ToDate</th><td>'30/04/2024'</td></tr><tr><th>Projnm</th><td>'Tower A'</td></tr>", Site.Viewer(page, "formula-fields"))
        Assert.Equal("<tr><th>Requisition_Header</th><td>127.0.0.1,14330</td><td>HighrisePurchase</td></tr><tr><th>Material_Lib</th><td>127.0.0.1,14330</td><td>HighrisePurchase</td></tr>", Site.Viewer(page, "tables"))

        page = Site.GetPage(1, "Sales Order", "SO_Id=3&mode=2")
        ' For a Sales Order, mode turns into the report parameter @displayMode, with the value
        ' given in the query.
        Assert.Equal("<tr><th>@displayMode</th><td>2</td></tr>", Site.Viewer(page, "parameters"))
    End Sub

    ''' <summary>
    ''' Each row gives a query and the exact selection formula it must produce. In the GRN_Browse
    ''' row the apostrophe in D'Souza is doubled inside the quoted text. In the StockReports row the
    ''' Storeno list "1, 2" is kept as given inside the brackets.
    ''' </summary>
    <Theory>
    <InlineData("Bill Browse", "ProjNo=1&Bill_Id=9", "{Issue.Bill_Id} = 9 and {Statewise_RegNos.Ref_Type} = 3")>
    <InlineData("DelivaryChallan Browse", "challan_No=4&ProjNo=1", "{Issue.Challan_no}=4  and {Issue.ProjNo}=1")>
    <InlineData("GRN_Browse", "GUID=5&ProjNo=1&FromDate=2024-04-01&ToDate=2024-04-30&WBSFilter_Treename=Block A&UserName=D'Souza&HostName=PC1", "{GRN.GRN_Date} in date(2024,4 ,1) to date(2024,4 ,30) and {GRN.ProjNo} in [ 1] and {Rpt_GRNBrowse.guid} =5 and {Rpt_GRNBrowse.USER_NAME} ='D''Souza' and {Rpt_GRNBrowse.HOST_NAME} ='PC1'")>
    <InlineData("IssueConsumptionBrowse", "FromDate=2024-04-01&ToDate=2024-04-30&ChallanNo=0&Projectno=1&chkIntrans=0&isPrintMatWise=0&TreeId=01.02", " {Issue.ProjNo} =1and {Issue.Issue_Date} in date(2024,4,1) to date(2024,4,30)and {TASK.Tree_Id} like '01.02*'")>
    <InlineData("StockReports", "ReportId=2&GUID=0&Materialno=0&Storeno=1, 2&Projectno=1&MatCatno=0&FromDate=2024-04-01&ToDate=2024-04-30", "{Project.Projno} in [1] and {Stock.GoodQty} <> 0 and {Stock.StoreNo} in[ 1, 2]")>
    Public Sub FiltersTheReportByTheQuery(reportFor As String, query As String, selectionFormula As String)
        ' The message check comes first, so a page that failed before building its formula shows
        ' up as the failure.
        Dim page = Site.GetPage(1, reportFor, query)
        Assert.Equal("", Site.Message(page))
        ' The expected formulas keep the page's own spacing, such as "=1and" and "in[", so any
        ' change in how the text is joined shows up here.
        Assert.Equal(selectionFormula, Site.Viewer(page, "selection-formula"))
    End Sub

    <Fact>
    Public Sub PostbackShowsTheReportFromTheSessionUntilTheAppIsRecycled()
        ' This first request stores its report in the session, and its hidden form fields are what
        ' the postbacks send.
        Dim first = Site.GetPage(1, "GRN_PO", "ReportID=0&ReportwithTax=0&FromDate=2024-04-01&ToDate=2024-04-30&SelectionFormula={PO.Proj_No} EQ 1")
        Dim otherReport = Site.PageUrl(1, "Bill Browse", "ProjNo=1&Bill_Id=9")
        ' Posting to a Bill Browse address still shows the PO report, so a postback is answered
        ' from the session and not from the address's query.
        Dim again = Site.PostBack(first, otherReport)
        Assert.Equal("POBrowse.rpt", Site.Viewer(again, "report-file"))
        ' The formula comes back with "=" where the query gave "EQ".
        Assert.Equal("{PO.Proj_No} = 1", Site.Viewer(again, "selection-formula"))

        ' The requisition report is loaded before it is looked for: a missing one fails in Load.
        Site.WithoutFile("105/Reports/ReqHeader.Rpt",
            Sub()
                ' A report file missing at Load ends with the "Please wait..." message, and by the
                ' comment at the end of this test the application is recycled.
                Dim failed = Site.GetPage(1, "GRN_Req", "FileName=Requisition Browse&Projectno=1&ProjectName=A&FromDate=2024-04-01&ToDate=2024-04-30&MatCatNo=&MaterialName=&Materialno=&Status=1&ExtraReq=false&Requisition=true&PrintType=1")
                Assert.Equal("Please wait...", Site.Message(failed))
            End Sub)
        ' The stub's Recycle unloads the application after half a second and the next request
        ' starts it again. Two seconds lets that finish before the session is checked.
        Threading.Thread.Sleep(2000)
        ' The recycled application has lost the session, so the postback builds the report from the query.
        Assert.Equal("Invoice.rpt", Site.Viewer(Site.PostBack(first, otherReport), "report-file"))
    End Sub

    <Fact>
    Public Sub SaysWhichReportFileIsMissing()
        ' Invoice.rpt is looked up under src/105/Reports.
        Site.WithoutFile("105/Reports/Invoice.rpt",
            Sub() Assert.Equal("Invoice.rpt Not Found", Site.Message(Site.GetPage(1, "Bill Browse", "ProjNo=1&Bill_Id=9"))))
        ' For GRN_Req with FileName=DPR, DPR1.rpt is looked up in src/Reports instead of the 105
        ' folder.
        Site.WithoutFile("Reports/DPR1.rpt",
            Sub() Assert.Equal("DPR1.rpt Not Found", Site.Message(Site.GetPage(1, "GRN_Req", "FileName=DPR&DPRID=5"))))
    End Sub

    <Fact>
    Public Sub TakesTheReportOfTheGuidFolderAndReportsAnUnknownFormulaField()
        ' GUID=77 makes the page take POBrowse.rpt from the Reports/77 folder instead of the
        ' shared one.
        Dim folder = Path.Combine(Site.Folder, "105", "Reports", "77")
        Directory.CreateDirectory(folder)
        ' The file written here holds formula field names, one per line. With only fromdate
        ' listed, the field the page sets for ToDate is unknown, and the page reports the format
        ' as unsupported.
        File.WriteAllText(Path.Combine(folder, "POBrowse.rpt"), "fromdate" & vbLf)
        Try
            Dim page = Site.GetPage(1, "GRN_PO", "GUID=77&ReportID=0&ReportwithTax=0&FromDate=2024-04-01&ToDate=2024-04-30&SelectionFormula=")
            Assert.Equal("Incorrect/Unsupported Report Format Found.", Site.Message(page))
            ' Once todate is added, the same request loads and shows the report from the GUID
            ' folder.
            File.WriteAllText(Path.Combine(folder, "POBrowse.rpt"), "fromdate" & vbLf & "todate" & vbLf)
            page = Site.GetPage(1, "GRN_PO", "GUID=77&ReportID=0&ReportwithTax=0&FromDate=2024-04-01&ToDate=2024-04-30&SelectionFormula=")
            Assert.Equal("POBrowse.rpt", Site.Viewer(page, "report-file"))
        Finally
            ' The GUID folder is removed whether or not the assertions pass, so later tests use
            ' the shared POBrowse.rpt again.
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SaysWhichConnectionStringIsMissing()
        Dim config = Path.Combine(Site.Folder, "Web.config")
        Dim original = File.ReadAllText(config)
        ' Only the add element for HighrisePurchaseWebConnectionString is removed. Everything else
        ' in Web.config stays the same.
        File.WriteAllText(config, Regex.Replace(original, "<add name=""HighrisePurchaseWebConnectionString""[^>]*/>", ""))
        Try
            ' ASP.NET restarts the application when Web.config changes. The pause gives the site
            ' time to pick up the edited file before the request.
            Threading.Thread.Sleep(1500)
            Assert.Equal("Connection String(HighrisePurchaseWebConnectionString) Missing", Site.Message(Site.GetPage(1, "Bill Browse", "ProjNo=1&Bill_Id=9")))
        Finally
            ' The original Web.config is written back in Finally, and the second pause lets the
            ' site restart on it before the next test runs.
            File.WriteAllText(config, original)
            Threading.Thread.Sleep(1500)
        End Try
    End Sub
End Class
