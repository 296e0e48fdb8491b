Imports System.IO
Imports System.Data.SqlClient
Imports Connection
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BusinessLogicLayer.HighriseSite
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpApplication
Imports CrystalDecisions.Reports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Color
Imports BusinessLogicLayer

Partial Public Class SiteViewBrowseReport
    Inherits System.Web.UI.Page

#Region "Show Report Method"
    ''' <summary>
    ''' Turns URL parameters into one loaded Crystal ReportDocument. The ReportFor value picks a
    ''' branch. Most branches resolve a template path through Services.ReportCall, passing the
    ''' request GUID, and throw an IOException if that file does not exist. They then Load it, fill
    ''' display formula fields, and assign a record selection formula built in sb. Every branch that
    ''' finishes normally reaches the shared tail, which puts the document in Session and calls
    ''' ShowReport. The one exception is the FileNameId 2 purchase order print, which does the same
    ''' two steps itself and leaves early.
    ''' </summary>
    Private Sub DisplayReport()
        ' All branches read their inputs through GetParam(name, default), and many of them treat a
        ' Nothing result and an empty string as separate cases. The default passed in varies:
        ' usually an empty string, sometimes 0 or -1. Values that come back as strings are
        ' converted implicitly by VB when they are assigned to Integer, Date or Boolean locals or
        ' compared with numbers. A text that cannot be converted raises an InvalidCastException at
        ' that point.
        Dim objUrlMessage As New URLMessage

        Dim isGRNWise As Boolean = False
        Dim isInspection As Boolean = False
        Dim IsExcluded, IsUnBilled, IsSupwise, chkRetain, chkReject As Boolean
        Dim IsBilled, IsApproved, IsUnApproved As Boolean
        ' Date locals that no branch assigns keep Date.MinValue. Formula fields built from them
        ' then show day 01, month 01, year 0001. Selection clauses built from them use date(1,1
        ' ,1).
        Dim Fdate, Todate, ChallanDate As Date
        Dim whr As String
        ' Starts at 0 so that a GRN_PO request without a ReportID falls into the browse-list case.
        ' A StockReports request without a ReportId matches no case.
        Dim ReportId As Integer = 0
        Dim IsSummariseprint As Integer
        Dim FileNameId As Integer
        Dim TCurrPO As Integer
        Dim WORevNo As Integer
        Dim ReportwithTax As Integer

        Dim UserName, SuppOrderNo As String
        Dim HostName As String = ""
        ' Starts as the session user name. The StockReports branch and the stock or ledger
        ' branches overwrite it with the UserName or LoginName URL parameter before filtering on
        ' it.
        Dim LoginName As String = Session("username")
        Dim Guid As Integer
        Dim ModeType As String
        Dim IssueType As Integer
        Dim IssueTypeText As String
        Dim ProjNo As Integer
        Dim Message As String = ""
        Dim InTransit As Integer
        'Display  Detail Slip
        Dim ChallanNo As String
        Dim Ch_Date As Date
        Dim MaterialName As String
        Dim Materialno As Integer
        Dim Contno, TaskStoreSuppNo, StoreNo As Integer
        Dim Contname, MaterialCat, MatCatName, WONOName As String
        Dim ProjectName As String
        Dim TaskName As String
        Dim StatusId As String = ""
        Dim WONO As Integer
        Dim LabNo As Integer
        Dim OrderBy As String
        Dim MatCatno As Integer
        Dim ProjSelect As String = ""
        Dim GrnType As Integer
        Dim SuppNo As Integer
        Dim DateSelection As Integer
        Dim WBSFilter_Treename As String = ""
        Dim WBSFilter_TreeId As String = ""
        Dim RequiSitionId As String
        Dim ExecutedBy As Integer
        Dim ExecutedByName As String
        'lib_no and tree_id
        Dim lib_no As Integer
        Dim Tree_id As String
        ' Holds filter values handed over in Context.Items under ReportFilterCriteria. Only the
        ' GRN_Req and Requisition_Browse branch reads it, and only when no FileName parameter is
        ' supplied.
        Dim ReportCriteria As Dictionary(Of String, Object)
        ' Builds the Crystal record selection formula one clause at a time. Each branch opens with
        ' a clause that has no leading "and" and adds optional clauses that begin with "and". Some
        ' branches begin without a leading clause, in which case the first appended clause is the
        ' one starting with "and". The finished string is assigned to RecordSelectionFormula.
        Dim sb As New System.Text.StringBuilder()

        Dim Tracking As Integer
        Dim DateFilter As String
        Dim EWayBill_Id As Integer
        Dim MbId, TaskNo As String
        Dim Dpr_SrId As Integer
        Dim ReportName As String
        Dim SiteViewReportName As String

        ' A single document instance serves the whole request. Whichever branch runs loads exactly
        ' one template into it, and the same object is later stored in Session and rendered.
        Dim SiteBrowseReport As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim ReportFor As String

        ' The dispatch key. Its text must exactly match one of the Case labels below, including
        ' case and any trailing space. An unknown key loads nothing, yet still reaches the Session
        ' store and ShowReport with an empty document.
        ReportFor = objUrlMessage.GetParam("ReportFor", "").ToString()
        Dim log As Logger = New Logger()
        ' The ReportFor value is written to the log file on every call, before any branch runs.
        ' The log therefore shows which report was requested even when a later step throws.
        log.WriteToFile("Report Exception : " & ReportFor.ToString())
        ' When ReportFor is empty the whole Select is skipped. Execution goes straight to storing
        ' the unloaded document and calling ShowReport.
        If ReportFor <> String.Empty Then
            Select Case ReportFor
                Case "GRN_PO"
                    Dim SelectionFormula As String = objUrlMessage.GetParam("SelectionFormula", "").ToString()
                    ' The caller sends the selection formula with the letters EQ in place of the
                    ' equals sign. String.Replace is ordinal and case-sensitive, so every
                    ' uppercase EQ in the text is turned into "=", while a lowercase eq is left
                    ' alone.
                    SelectionFormula = SelectionFormula.Replace("EQ", "=")
                    If objUrlMessage.GetParam("ReportID", "") <> "" Then
                        ReportId = objUrlMessage.GetParam("ReportID", "")
                    End If
                    ' ReportID 0 prints the purchase order browse list over a date range. ReportID
                    ' 1 prints a single purchase order in one of three layouts. Any other ReportID
                    ' matches neither case, so no template is loaded.
                    Select Case ReportId
                        Case 0
                            If objUrlMessage.GetParam("ReportwithTax", "") <> "" Then
                                ReportwithTax = objUrlMessage.GetParam("ReportwithTax", "").ToString
                            End If
                            ' A missing ReportwithTax leaves the Integer at 0, which selects
                            ' POBrowse.rpt. Any nonzero value selects the tax variant.
                            If ReportwithTax = 0 Then
                                ' Services.ReportCall turns the report type, the template file
                                ' name and the GUID parameter into the path that is then tested
                                ' with File.Exists and passed to Load.
                                SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "POBrowse.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                lblrepotName.Text = "POBrowse.rpt"
                            Else
                                SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "POBrowse_Tax.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                lblrepotName.Text = "POBrowse_Tax.rpt"
                            End If

                            ' The label is set before this test, so the exception message names
                            ' the missing template, for example "POBrowse_Tax.rpt Not Found".
                            If File.Exists(SiteViewReportName) = False Then
                                Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                            End If
                            ' Each date is replaced only when its parameter is non-empty.
                            ' Otherwise it stays Date.MinValue, and the heading fields below print
                            ' that value.
                            If objUrlMessage.GetParam("FromDate", "") <> "" Then
                                Fdate = objUrlMessage.GetParam("FromDate", "")
                            End If
                            If objUrlMessage.GetParam("ToDate", "") <> "" Then
                                Todate = objUrlMessage.GetParam("ToDate", "")
                            End If

                            SiteBrowseReport.Load(SiteViewReportName)
                            ' Formula fields take Crystal formula text, so each date is wrapped in
                            ' single quotes as a string literal. A Fdate with day 7 and month 3
                            ' becomes '07/03/' followed by the four-digit year.
                            SiteBrowseReport.DataDefinition.FormulaFields("fromdate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                            SiteBrowseReport.DataDefinition.FormulaFields("todate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                            ' The caller's formula is used as is, after the EQ replacement. The
                            ' date parameters only feed the heading fields; this method adds no
                            ' date clause of its own.
                            SiteBrowseReport.RecordSelectionFormula = SelectionFormula

                        Case 1
                            ' Both values are read only when GetParam returns something other than
                            ' Nothing. When the test fails, FileNameId and TCurrPO keep 0, which
                            ' selects the plain Purchase_Order.rpt layout.
                            If objUrlMessage.GetParam("FileNameId", "") IsNot Nothing Then
                                FileNameId = objUrlMessage.GetParam("FileNameId", "").ToString()
                            End If

                            If objUrlMessage.GetParam("TCurrPO", "") IsNot Nothing Then
                                TCurrPO = objUrlMessage.GetParam("TCurrPO", "").ToString()
                            End If

                            ' FileNameId 2 takes priority over TCurrPO. It selects the layout
                            ' without rates, stores and shows the document itself, and exits the
                            ' Sub. The shared tail of the method is therefore never reached on
                            ' this path.
                            If FileNameId = 2 Then
                                SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "Purchase_Order_wo_rate.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                lblrepotName.Text = "Purchase_Order_wo_rate.rpt"

                                SiteBrowseReport.Load(SiteViewReportName)
                                SiteBrowseReport.RecordSelectionFormula = SelectionFormula

                                Session("HighriseSiteReportDocument") = SiteBrowseReport

                                Call ShowReport(SiteBrowseReport)
                                Exit Sub
                            ElseIf TCurrPO = 1 Then
                                SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "PurchaseForeign_Order.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                lblrepotName.Text = "PurchaseForeign_Order.rpt"
                            Else
                                SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "Purchase_Order.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                lblrepotName.Text = "Purchase_Order.rpt"
                            End If

                            If File.Exists(SiteViewReportName) = False Then
                                Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                            End If
                            SiteBrowseReport.Load(SiteViewReportName)
                            SiteBrowseReport.RecordSelectionFormula = SelectionFormula
                    End Select

                ' On the first request the criteria arrive in Context.Items and are copied into
                ' ViewState. A postback of the same page, when Context.Items no longer holds them,
                ' then reads the copy from ViewState instead.
                Case "GRN_Req", "Requisition_Browse"

                    If Context.Items("ReportFilterCriteria") IsNot Nothing Then
                        ReportCriteria = Context.Items("ReportFilterCriteria")
                        ViewState("ReportFilterCriteria") = ReportCriteria
                    Else
                        ReportCriteria = ViewState("ReportFilterCriteria")

                    End If
                    ' When a FileName parameter is present, its value picks a sub-report. When it
                    ' is Nothing, the FileName entry of the criteria dictionary is used instead,
                    ' which requires that dictionary to hold the key.
                    If Not IsNothing(objUrlMessage.GetParam("FileName", "")) Then

                        Select Case objUrlMessage.GetParam("FileName", "")
                            Case "Requisition Browse"
                                ' Zero means "no filter" for both values. The category and
                                ' material clauses below are appended only when the parsed number
                                ' is nonzero.
                                Dim MCat1_Id As Integer = 0
                                Dim Material_No As Integer = 0
                                If Not IsNothing(objUrlMessage.GetParam("Projectno", "")) Then
                                    ProjSelect = objUrlMessage.GetParam("Projectno", "")
                                End If
                                If Not IsNothing(objUrlMessage.GetParam("ProjectName", "")) Then
                                    ProjectName = objUrlMessage.GetParam("ProjectName", "")
                                End If


                                If Not IsNothing(objUrlMessage.GetParam("FromDate", "")) Then
                                    Fdate = objUrlMessage.GetParam("FromDate", "")
                                End If
                                If Not IsNothing(objUrlMessage.GetParam("ToDate", "")) Then
                                    Todate = objUrlMessage.GetParam("ToDate", "")

                                End If

                                ' Convert.ToInt32 is called only on a non-empty value, because
                                ' Convert.ToInt32 throws a FormatException on an empty string. A
                                ' non-numeric text would still throw here.
                                If Not IsNothing(objUrlMessage.GetParam("MatCatNo", "")) AndAlso objUrlMessage.GetParam("MatCatNo", "") <> String.Empty Then
                                    MCat1_Id = Convert.ToInt32(objUrlMessage.GetParam("MatCatNo", ""))
                                End If

                                If Not IsNothing(objUrlMessage.GetParam("MatCatName", "")) Then
                                    MatCatName = objUrlMessage.GetParam("MatCatName", "")
                                End If
                                If Not IsNothing(objUrlMessage.GetParam("MaterialName", "")) Then
                                    MaterialName = objUrlMessage.GetParam("MaterialName", "")
                                End If
                                If Not IsNothing(objUrlMessage.GetParam("Materialno", "")) AndAlso objUrlMessage.GetParam("Materialno", "") <> String.Empty Then
                                    Material_No = Convert.ToInt32(objUrlMessage.GetParam("Materialno", ""))
                                End If

                                If Not IsNothing(objUrlMessage.GetParam("Status", "")) AndAlso objUrlMessage.GetParam("Status", "") <> "" Then
                                    StatusId = objUrlMessage.GetParam("Status", "")
                                End If
                                If Not IsNothing(objUrlMessage.GetParam("ExtraReq", "")) Then
                                    ' CBool accepts "True"/"False" or numeric text. Tracking 1
                                    ' later restricts the rows to requisitions with TaskNo 0.
                                    If CBool(objUrlMessage.GetParam("ExtraReq", "")) = False Then
                                        Tracking = 0
                                    Else
                                        Tracking = 1
                                    End If
                                End If

                                ' The Requisition flag decides which date column the range applies
                                ' to: Requisition_date when true, requirement_date when false.
                                If Not IsNothing(objUrlMessage.GetParam("Requisition", "")) Then
                                    If CBool(objUrlMessage.GetParam("Requisition", "")) = False Then
                                        isGRNWise = False
                                    Else
                                        isGRNWise = True
                                    End If
                                End If

                                If Not IsNothing(objUrlMessage.GetParam("PrintType", "")) Then
                                    IsSummariseprint = objUrlMessage.GetParam("PrintType", "")
                                End If

                                ' PrintType 1 loads the summary header template. Any other value,
                                ' including the default 0, loads the detailed one. The same flag
                                ' later decides whether the task tree filter is added.
                                If IsSummariseprint = 1 Then
                                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "ReqHeader.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                    SiteBrowseReport.Load(SiteViewReportName)
                                    lblrepotName.Text = "ReqHeader.rpt"
                                Else
                                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "ReqHeader_det.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                    SiteBrowseReport.Load(SiteViewReportName)
                                    lblrepotName.Text = "ReqHeader_det.rpt"
                                End If


                                If File.Exists(SiteViewReportName) = False Then
                                    Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                                End If

                                ' ProjSelect is placed inside a Crystal list literal. A value of
                                ' "3,7" yields {Requisition_Header.Project_Id} In [3,7], which
                                ' matches rows of either project.
                                sb.Append("{Requisition_Header.Project_Id} In [" + ProjSelect + "]")


                                ' StatusId is also a list text for In [...]. When it is empty, no
                                ' status clause is added and the page tells the user that all
                                ' statuses are included.
                                If StatusId <> String.Empty Then
                                    sb.Append(" and {Requisition_Header.ReqStatus_Id} In [" + StatusId + "]")
                                Else
                                    lblMessage.Text = "No Status Select! Report will be generated for all status"

                                End If

                                If Not MCat1_Id = 0 Then
                                    sb.Append(" and {Material_Lib.MCat1_Id} =  " & MCat1_Id & "")
                                End If

                                If Not Material_No = 0 Then
                                    sb.Append(" and {Requisition_Header.Material_Id} =  " & Material_No & "")
                                End If
                                If Tracking = 1 Then
                                    sb.Append(" and {Requisition_Header.TaskNo} = 0")
                                End If
                                ' Both bounds are inclusive and built from the date parts. Month 3
                                ' and day 7 produce the text date(YYYY,3 ,7). The stray space
                                ' before the day is accepted by the Crystal date function.
                                If isGRNWise Then
                                    sb.Append(" and {Requisition_Header.Requisition_date} >= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") ")
                                    sb.Append(" and {Requisition_Header.Requisition_date} <= date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ") ")
                                Else
                                    sb.Append(" and {Requisition_Header.requirement_date} >= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") ")
                                    sb.Append(" and {Requisition_Header.requirement_date} <= date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ") ")
                                End If
                                If IsSummariseprint = 1 Then
                                    Dim Strfilevalue As String
                                    Strfilevalue = ""
                                    If objUrlMessage.GetParam("MatTreeId", "") <> "" Then
                                        Strfilevalue = objUrlMessage.GetParam("MatTreeId", "")
                                    End If
                                    If Not Strfilevalue = "" Then
                                        ' Embedded single quotes are doubled so the tree id stays
                                        ' inside its Crystal string literal. The appended '*'
                                        ' turns like into a prefix match, so the tree id 01.02
                                        ' matches 01.02 and everything below it.
                                        sb.Append(" And {Task.Tree_Id} like '" & Replace(Strfilevalue, "'", "''") & "' + '*' ")
                                    End If
                                End If

                                ' These names must match formula fields defined in the loaded
                                ' template. The project name is inserted between quotes as
                                ' entered.
                                SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                                SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                                SiteBrowseReport.DataDefinition.FormulaFields("Projnm").Text = "'" & ProjectName & "'"

                            Case "Issue Browse"
                                ' The Integer 0 is stored in the String as "0". Val then reads the
                                ' challan number numerically: Val("") and Val("0") are both 0 and
                                ' select the register, while Val("15") selects the single-slip
                                ' layout.
                                ChallanNo = 0
                                If Not IsNothing(objUrlMessage.GetParam("challan_No", "")) Then
                                    ChallanNo = objUrlMessage.GetParam("challan_No", "")
                                End If
                                If Val(ChallanNo) = 0 Then

                                    ' IsMaterialwisew 1 picks the item-wise register and anything
                                    ' else picks IssueRegister.Rpt. When the parameter is Nothing,
                                    ' the label text is left unchanged and that text is used as
                                    ' the template name.
                                    If Not IsNothing(objUrlMessage.GetParam("IsMaterialwisew", "")) Then
                                        If objUrlMessage.GetParam("IsMaterialwisew", "") = 1 Then
                                            lblrepotName.Text = "11 Registeritemwise.Rpt"
                                        Else
                                            lblrepotName.Text = "IssueRegister.Rpt"
                                        End If

                                    End If

                                    ' The label text doubles as the template file name passed to
                                    ' ReportCall, so the label must already hold a valid name at
                                    ' this point.
                                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                                    If File.Exists(SiteViewReportName) = False Then
                                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                                    End If

                                    SiteBrowseReport.Load(SiteViewReportName)

                                    If Not IsNothing(objUrlMessage.GetParam("ProjNo", "")) Then
                                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                                        ' The project clause opens the formula. The filters after
                                        ' it all start with "and".
                                        sb.Append(" {Issue.ProjNo}=" & ProjNo & "")
                                    End If

                                    If Not IsNothing(objUrlMessage.GetParam("ToDate", "")) Then
                                        Todate = objUrlMessage.GetParam("ToDate", "")
                                    End If
                                    If Not IsNothing(objUrlMessage.GetParam("FromDate", "")) Then
                                        Fdate = objUrlMessage.GetParam("FromDate", "")
                                        ' ToDate is read before FromDate, so the range clause can
                                        ' use both values. The Crystal form "= date(...) to
                                        ' date(...)" tests membership in an inclusive range.
                                        ' Without a FromDate parameter no date clause is added at
                                        ' all.
                                        sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")
                                    End If


                                    ' Each numeric filter needs a non-Nothing, non-empty value
                                    ' that VB converts to a number greater than 0. Val then strips
                                    ' the text to its leading number before it is written into the
                                    ' formula.
                                    If Not IsNothing(objUrlMessage.GetParam("Cont_No", "")) AndAlso objUrlMessage.GetParam("Cont_No", "") <> "" AndAlso objUrlMessage.GetParam("Cont_No", "") > 0 Then
                                        sb.Append("  and {Issue.Cont_No} =" & Val(objUrlMessage.GetParam("Cont_No", "")) & "")
                                    End If
                                    If Not IsNothing(objUrlMessage.GetParam("Issuing_Store", "")) AndAlso objUrlMessage.GetParam("Issuing_Store", "") <> "" AndAlso objUrlMessage.GetParam("Issuing_Store", "") > 0 Then
                                        sb.Append("  and {Issue.Issuing_Store} =" & Val(objUrlMessage.GetParam("Issuing_Store", "")) & "")
                                    End If
                                    If Not IsNothing(objUrlMessage.GetParam("Mat_No", "")) AndAlso objUrlMessage.GetParam("Mat_No", "") <> "" AndAlso objUrlMessage.GetParam("Mat_No", "") > 0 Then
                                        sb.Append("  and {Issue.Mat_No} =" & Val(objUrlMessage.GetParam("Mat_No", "")) & "")
                                    End If
                                    If Not IsNothing(objUrlMessage.GetParam("Issue_Type", "")) AndAlso objUrlMessage.GetParam("Issue_Type", "") <> "" AndAlso objUrlMessage.GetParam("Issue_Type", "") > 0 Then
                                        sb.Append("  and {Issue.Issue_Type} =" & Val(objUrlMessage.GetParam("Issue_Type", "")) & "")
                                    End If
                                    ' Filtering by TaskStoreSuppNo also fixes Issue_Type to 2. If
                                    ' an Issue_Type filter with another value is also present, the
                                    ' two clauses exclude each other and no rows match.
                                    If Not IsNothing(objUrlMessage.GetParam("TaskStoreSuppNo", "")) AndAlso objUrlMessage.GetParam("TaskStoreSuppNo", "") <> "" AndAlso objUrlMessage.GetParam("TaskStoreSuppNo", "") > 0 Then
                                        sb.Append("  and {Issue.TaskStoreSuppNo} =" & Val(objUrlMessage.GetParam("TaskStoreSuppNo", "")) & "")
                                        sb.Append("  and {Issue.Issue_Type} =2")
                                    End If
                                    If Not IsNothing(objUrlMessage.GetParam("MCat1_Id", "")) AndAlso objUrlMessage.GetParam("MCat1_Id", "") <> "" AndAlso objUrlMessage.GetParam("MCat1_Id", "") > 0 Then
                                        sb.Append("  and {Material_Lib.MCat1_Id} =" & Val(objUrlMessage.GetParam("MCat1_Id", "")) & "")
                                    End If

                                    If Not IsNothing(objUrlMessage.GetParam("TaskName", "")) Then
                                        TaskName = objUrlMessage.GetParam("TaskName", "")
                                    End If

                                    If Not IsNothing(objUrlMessage.GetParam("Issue_Type", "")) Then
                                        IssueTypeText = objUrlMessage.GetParam("Issue_Type", "")
                                    End If

                                    If Not IsNothing(objUrlMessage.GetParam("WBSFilter_Treename", "")) AndAlso objUrlMessage.GetParam("WBSFilter_Treename", "") <> "" Then
                                        WBSFilter_Treename = objUrlMessage.GetParam("WBSFilter_Treename", "")
                                    End If
                                    If Not IsNothing(objUrlMessage.GetParam("WBSFilter_TreeId", "")) AndAlso objUrlMessage.GetParam("WBSFilter_TreeId", "") <> "" Then
                                        WBSFilter_TreeId = objUrlMessage.GetParam("WBSFilter_TreeId", "")
                                    End If
                                    ' WBSFilter_Treename starts as an empty string, and only the
                                    ' exact text "All" skips this clause. With an empty tree id
                                    ' the clause becomes like '*', which matches every tree but
                                    ' still limits Issue_Type to 1, 4 or 7.
                                    If WBSFilter_Treename <> "All" Then
                                        sb.Append(" and {TASK.Tree_Id} like '" & Replace(Trim(WBSFilter_TreeId), "'", "''") & "*' and {Issue.Issue_Type} in [1,4,7]")
                                    End If

                                    SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                                    SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                                    ' The heading shows the raw Issue_Type parameter text, not a
                                    ' description of it.
                                    SiteBrowseReport.DataDefinition.FormulaFields("IssueType").Text = "'" & IssueTypeText & "'"
                                Else
                                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "IssueSlip.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                    lblrepotName.Text = "IssueSlip.rpt"

                                    If File.Exists(SiteViewReportName) = False Then
                                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                                    End If
                                    SiteBrowseReport.Load(SiteViewReportName)
                                    ' The single-slip path reads ProjNo, Issue_Date and ToDate
                                    ' straight from Request.QueryString rather than through
                                    ' objUrlMessage.
                                    If Not IsNothing(Request.QueryString("ProjNo")) Then
                                        ProjNo = Request.QueryString("ProjNo")
                                    End If

                                    If Not IsNothing(Request.QueryString("Issue_Date")) Then
                                        Fdate = Request.QueryString("Issue_Date")
                                    End If

                                    ' The challan number is concatenated without quotes, so
                                    ' Crystal compares it as a number. Without a ToDate the date
                                    ' clause is an exact match on Fdate.
                                    sb.Append("{Issue.challan_No}=" + ChallanNo + " ")
                                    sb.Append(" and {Issue.ProjNo}=" & ProjNo & "")
                                    If Not IsNothing(Request.QueryString("ToDate")) Then
                                        Todate = Request.QueryString("ToDate")
                                        sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")
                                    Else
                                        sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ")")
                                    End If
                                End If

                            Case "DPR"
                                Dim DPRID As Integer

                                ' The label is set first because it is also used to build the
                                ' mapped path and the error message.
                                lblrepotName.Text = "DPR1.rpt"

                                ' Without a positive DPRID no clause is appended and the selection
                                ' formula stays empty, so no record filter is applied.
                                If Not IsNothing(Request.QueryString("DPRID")) AndAlso Request.QueryString("DPRID") <> "" AndAlso Convert.ToInt32(Request.QueryString("DPRID")) > 0 Then
                                    DPRID = Convert.ToInt32(Request.QueryString("DPRID"))
                                    sb.Append("{V_DailyLabour.DPR_SrID}=" & DPRID & "")
                                End If
                                ' This nested DPR path finds the template through Server.MapPath
                                ' under a Reports folder. The top-level DPR branch goes through
                                ' ReportCall instead.
                                SiteViewReportName = Server.MapPath("Reports\" & lblrepotName.Text)
                                If File.Exists(SiteViewReportName) = False Then

                                    Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                                End If

                                SiteBrowseReport.Load(SiteViewReportName)

                        End Select

                    Else

                        ' The dictionary lookup requires a FileName entry. The builder is then
                        ' replaced with a fresh one so that no earlier text leaks into this
                        ' formula.
                        If Not ReportCriteria("FileName") Is Nothing Then
                            sb = New System.Text.StringBuilder()

                            Select Case ReportCriteria("FileName").ToString().Trim


                                Case "IssueToContractor"

                                    ' The number is parsed as an Integer and stored back as text.
                                    ' Ch_Date is cast from the dictionary value and must hold a
                                    ' Date.
                                    ChallanNo = Convert.ToInt32(ReportCriteria("Report_ChallanNo"))
                                    Ch_Date = ReportCriteria("Report_IssueDate")

                                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "IssueSlip.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                                    lblrepotName.Text = "IssueSlip.rpt"
                                    If File.Exists(SiteViewReportName) = False Then
                                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                                    End If

                                    SiteBrowseReport.Load(SiteViewReportName)
                                    ' Both the challan number and the issue date must match, the
                                    ' date exactly, so one slip prints.
                                    sb.Append("{Issue.challan_No}=" + ChallanNo + " and {Issue.Issue_Date}=date(" & Ch_Date.Year & "," & Ch_Date.Month & " ," & Ch_Date.Day & ")")

                                Case "Issue Browse"
                            End Select
                        End If

                    End If
                    ' Every sub-report of this branch shares this assignment, including the
                    ' Requisition Browse path, whose clauses were built above.
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                Case "GRN_Browse"

                    'Get the Ch_NO by Query string
                    If Not IsNothing(objUrlMessage.GetParam("ProjNo", "")) AndAlso objUrlMessage.GetParam("ProjNo", "") <> "" Then
                        ' ProjNo is read first, but a non-empty Projectno read later overwrites
                        ' it. With ProjNo 5 and Projectno 8, ProjSelect ends as "8".
                        ProjSelect = objUrlMessage.GetParam("ProjNo", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("challan_No", "")) Then
                        If objUrlMessage.GetParam("challan_No", "") <> "" Then
                            ' challan_No is URL-decoded here. A non-empty ChallanNo parameter read
                            ' later replaces it without decoding. When challan_No is Nothing the
                            ' value becomes "0"; when it is empty, ChallanNo stays Nothing.
                            ChallanNo = Server.UrlDecode(objUrlMessage.GetParam("challan_No", ""))
                        End If
                    Else
                        ChallanNo = "0"
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("GRN_Date", "")) AndAlso objUrlMessage.GetParam("GRN_Date", "") <> "" Then
                        Fdate = objUrlMessage.GetParam("GRN_Date", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Challan_Date", "")) AndAlso objUrlMessage.GetParam("Challan_Date", "") <> "" Then
                        ChallanDate = objUrlMessage.GetParam("Challan_Date", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("GrnStatus", "")) AndAlso objUrlMessage.GetParam("GrnStatus", "") <> "" Then
                        StatusId = objUrlMessage.GetParam("GrnStatus", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("GRN_Type", "")) AndAlso objUrlMessage.GetParam("GRN_Type", "") <> "" Then
                        ' GRN_Type is read first, and GRNType, when present, overrides it.
                        GrnType = objUrlMessage.GetParam("GRN_Type", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("SuppOrStoreNo", "")) AndAlso objUrlMessage.GetParam("SuppOrStoreNo", "") <> "" Then
                        ' SuppOrStoreNo fills SuppNo first, and a non-empty SupplierId read later
                        ' takes precedence.
                        SuppNo = objUrlMessage.GetParam("SuppOrStoreNo", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("GRNType", "")) AndAlso objUrlMessage.GetParam("GRNType", "") <> "" Then
                        GrnType = objUrlMessage.GetParam("GRNType", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("Deleted", "")) AndAlso objUrlMessage.GetParam("Deleted", "") <> "" Then
                        isInspection = objUrlMessage.GetParam("Deleted", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Excluded", "")) AndAlso objUrlMessage.GetParam("Excluded", "") <> "" Then
                        IsExcluded = objUrlMessage.GetParam("Excluded", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("ChallanNo", "")) AndAlso objUrlMessage.GetParam("ChallanNo", "") <> "" Then
                        ChallanNo = objUrlMessage.GetParam("ChallanNo", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("MatCatNo", "")) AndAlso objUrlMessage.GetParam("MatCatNo", "") <> "" Then
                        MaterialCat = objUrlMessage.GetParam("MatCatNo", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("MatCatName", "")) AndAlso objUrlMessage.GetParam("MatCatName", "") <> "" Then
                        MatCatName = objUrlMessage.GetParam("MatCatName", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("SuppWise", "")) AndAlso objUrlMessage.GetParam("SuppWise", "") <> "" Then
                        IsSupwise = objUrlMessage.GetParam("SuppWise", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Retained", "")) AndAlso objUrlMessage.GetParam("Retained", "") <> "" Then
                        chkRetain = objUrlMessage.GetParam("Retained", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Rejected", "")) AndAlso objUrlMessage.GetParam("Rejected", "") <> "" Then
                        chkReject = objUrlMessage.GetParam("Rejected", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("ContName", "")) AndAlso objUrlMessage.GetParam("ContName", "") <> "" Then
                        Contname = objUrlMessage.GetParam("ContName", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Contno", "")) AndAlso objUrlMessage.GetParam("Contno", "") <> "" Then
                        Contno = objUrlMessage.GetParam("Contno", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("SupplierId", "")) AndAlso objUrlMessage.GetParam("SupplierId", "") <> "" Then
                        SuppNo = objUrlMessage.GetParam("SupplierId", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("SupplierName", "")) AndAlso objUrlMessage.GetParam("SupplierName", "") <> "" Then
                        SuppOrderNo = objUrlMessage.GetParam("SupplierName", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("UnBilled", "")) AndAlso objUrlMessage.GetParam("UnBilled", "") <> "" Then
                        IsUnBilled = objUrlMessage.GetParam("UnBilled", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("MaterialName", "")) AndAlso objUrlMessage.GetParam("MaterialName", "") <> "" Then
                        MaterialName = objUrlMessage.GetParam("MaterialName", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Materialno", "")) AndAlso objUrlMessage.GetParam("Materialno", "") <> "" Then
                        Materialno = objUrlMessage.GetParam("Materialno", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("ReceivingStoreNo", "")) AndAlso objUrlMessage.GetParam("ReceivingStoreNo", "") <> "" Then
                        StoreNo = objUrlMessage.GetParam("ReceivingStoreNo", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("IssuingStoreNo", "")) AndAlso objUrlMessage.GetParam("IssuingStoreNo", "") <> "" Then
                        TaskStoreSuppNo = objUrlMessage.GetParam("IssuingStoreNo", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("MaterialName", "")) AndAlso objUrlMessage.GetParam("MaterialName", "") <> "" Then
                        MaterialName = objUrlMessage.GetParam("MaterialName", "")

                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Projectno", "")) AndAlso objUrlMessage.GetParam("Projectno", "") <> "" Then
                        ProjSelect = objUrlMessage.GetParam("Projectno", "")

                    End If

                    If Not IsNothing(objUrlMessage.GetParam("ProjectName", "")) AndAlso objUrlMessage.GetParam("ProjectName", "") <> "" Then
                        ProjectName = objUrlMessage.GetParam("ProjectName", "")

                    End If
                    ' The same DateSelection number chooses both which pair of date parameters is
                    ' read here and which GRN date column the range is applied to below: 0 for GRN
                    ' date, 1 for entry date, anything else for challan date.
                    If Not IsNothing(objUrlMessage.GetParam("DateSelection", "")) AndAlso objUrlMessage.GetParam("DateSelection", "") <> "" Then
                        DateSelection = objUrlMessage.GetParam("DateSelection", "")

                    End If


                    If DateSelection = 0 Then
                        If Not IsNothing(objUrlMessage.GetParam("FromDate", "")) AndAlso objUrlMessage.GetParam("FromDate", "") <> "" Then
                            Fdate = objUrlMessage.GetParam("FromDate", "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("ToDate", "")) AndAlso objUrlMessage.GetParam("ToDate", "") <> "" Then
                            Todate = objUrlMessage.GetParam("ToDate", "")
                        End If
                    ElseIf DateSelection = 1 Then
                        If Not IsNothing(objUrlMessage.GetParam("EntryFromDate", "")) AndAlso objUrlMessage.GetParam("EntryFromDate", "") <> "" Then
                            Fdate = objUrlMessage.GetParam("EntryFromDate", "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("EntryToDate", "")) AndAlso objUrlMessage.GetParam("EntryToDate", "") <> "" Then
                            Todate = objUrlMessage.GetParam("EntryToDate", "")
                        End If
                    Else
                        If Not IsNothing(objUrlMessage.GetParam("ChallanFromDate", "")) AndAlso objUrlMessage.GetParam("ChallanFromDate", "") <> "" Then
                            Fdate = objUrlMessage.GetParam("ChallanFromDate", "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("ChallanToDate", "")) AndAlso objUrlMessage.GetParam("ChallanToDate", "") <> "" Then
                            Todate = objUrlMessage.GetParam("ChallanToDate", "")
                        End If

                    End If

                    If Not IsNothing(objUrlMessage.GetParam("WBSFilter_Treename", "")) AndAlso objUrlMessage.GetParam("WBSFilter_Treename", "") <> "" Then
                        WBSFilter_Treename = objUrlMessage.GetParam("WBSFilter_Treename", "")
                    End If


                    ' The GUID is kept only when the value converts to a number above 0. It is
                    ' then used in the Rpt_GRNBrowse clause.
                    If Not IsNothing(objUrlMessage.GetParam("GUID", "")) AndAlso (objUrlMessage.GetParam("GUID", "") <> "" And objUrlMessage.GetParam("GUID", "") > 0) Then
                        Guid = objUrlMessage.GetParam("GUID", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("UserName", "")) AndAlso objUrlMessage.GetParam("UserName", "") <> "" Then
                        UserName = objUrlMessage.GetParam("UserName", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("HostName", "")) AndAlso objUrlMessage.GetParam("HostName", "") <> "" Then
                        HostName = objUrlMessage.GetParam("HostName", "")
                    End If

                    ' VB compares a Nothing string as equal to "", so a ChallanNo that was never
                    ' set also leads to the register. Any other text prints a single GRN slip.
                    If ChallanNo = "0" Or ChallanNo = "" Then
                        ' The SuppWise flag picks the supplier-wise register. When it is false or
                        ' missing, the item-wise register is used.
                        If IsSupwise Then
                            SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "GRNRegister.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = "GRNRegister.rpt"
                        Else
                            SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "GRNRegisteritemwise.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = "GRNRegisteritemwise.rpt"
                        End If

                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                        End If
                        SiteBrowseReport.Load(SiteViewReportName)
                        If DateSelection = 0 Then
                            ' The range is written as "in date(...) to date(...)", which includes
                            ' both end days.
                            sb.Append("{GRN.GRN_Date} in date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")
                        ElseIf DateSelection = 1 Then
                            sb.Append("{GRN.entry_date} in date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")
                        Else
                            sb.Append("{GRN.Challan_Date} in date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")
                        End If
                        If StatusId <> "" Then
                            sb.Append(" and {GRN.GRN_Status} in [ " & StatusId & "]")
                        End If
                        ' VB identifiers ignore case, so ContNo here is the Contno local filled
                        ' from the Contno parameter. A contractor filter also fixes GRN_Type to 4.
                        If Not ContNo = 0 Then

                            ' The contractor, supplier and issuing-store filters each fix a
                            ' different GRN_Type: 4, 1 and 2. Because all clauses are joined with
                            ' and, giving two of these filters at once matches no rows.
                            sb.Append(" and {GRN.SuppOrStoreNo} = " & ContNo & " and {GRN.GRN_Type}=4")

                        End If
                        If Not StoreNo = 0 Then

                            sb.Append(" and {GRN.Receiving_Store} = " & StoreNo & "")

                        End If
                        If Not SuppNo = 0 Then
                            sb.Append("  and {GRN.SuppOrStoreNo} = " & SuppNo & " and {GRN.GRN_Type}=1")

                        End If
                        If Not Materialno = 0 Then
                            sb.Append("  and {GRN.Mat_No} =" & Materialno & "")
                        End If

                        ' GrnType 1 keeps type-1 GRNs that are linked to a purchase order line.
                        ' GrnType 3 keeps type-1 GRNs without such a link. Any other positive
                        ' value is matched directly against GRN_Type.
                        If GrnType > 0 Then
                            If GrnType = 1 Then '---------Usage For shifting PO/Contractor WO wise GRN 
                                sb.Append(" and {GRN.PODetail_Id} <> 0 and {GRN.GRN_Type} =1")
                            ElseIf GrnType = 3 Then '---------Usage For shifting Opening GRN 
                                sb.Append("   and {GRN.PODetail_Id} = 0 and {GRN.GRN_Type} =1")
                            Else '----------Show GRN 
                                sb.Append("and {GRN.GRN_Type} =" & GrnType & "")
                            End If

                        End If

                        If IsUnBilled Then
                            sb.Append(" and {GRN.Bill_Id} =0")
                        End If

                        If TaskStoreSuppNo > 0 Then

                            sb.Append(" and {GRN.SuppOrStoreNo} =" & TaskStoreSuppNo & " and {GRN.GRN_Type}=2")
                        End If
                        ' When both checkboxes are set, a row qualifies if either quantity is
                        ' nonzero. With only one set, that quantity alone must be nonzero.
                        If chkReject = True And chkRetain = True Then
                            sb.Append("  and  ( {GRN.rejected_Qty} <>0 or {GRN.retained_Qty} <>0 )")
                        ElseIf chkRetain = True Then
                            sb.Append(" and {GRN.retained_Qty} <>0")
                        ElseIf chkReject = True Then
                            sb.Append(" and {GRN.rejected_Qty} <>0")
                        End If
                        ' The project list clause is always appended. ProjSelect is therefore
                        ' expected to hold at least one project number.
                        sb.Append(" and {GRN.ProjNo} in [ " & ProjSelect & "]")

                        If Not MaterialCat = 0 Then
                            sb.Append(" and {Material_Lib.MCat1_Id}in [ " & MaterialCat & "]")
                        End If
                        ' Unless the tree name is "All", rows must also match the Rpt_GRNBrowse
                        ' entries for this GUID, user name and host name. The user and host values
                        ' have their single quotes doubled.
                        If WBSFilter_Treename <> "All" Then
                            sb.Append(" and {Rpt_GRNBrowse.guid} =" & Guid & " and {Rpt_GRNBrowse.USER_NAME} ='" & Replace(UserName, "'", "''") & "' and {Rpt_GRNBrowse.HOST_NAME} ='" & Replace(HostName, "'", "''") & "'")
                        End If
                        SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                        SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"

                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()


                    Else
                        ' The slip is selected by the quoted challan text, the project list, the
                        ' exact challan date and a GRN status other than 2. The type and supplier
                        ' clauses narrow it further only when those values are nonzero.
                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "GRNSlip.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = "GRNSlip.rpt"

                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                        End If

                        SiteBrowseReport.Load(SiteViewReportName)
                        sb.Append("{GRN.challan_No}='" & Replace(ChallanNo, "'", "''") & "' ")
                        sb.Append(" And {GRN.ProjNo} in [" & ProjSelect & "]")
                        sb.Append(" and {GRN.Challan_Date}= date(" & ChallanDate.Year & "," & ChallanDate.Month & " ," & ChallanDate.Day & ")")
                        sb.Append(" and {Grn.grn_status}<>2")

                        If GrnType <> 0 Then
                            sb.Append(" and  {GRN.GRN_Type}=" & GrnType & " ")
                        End If
                        If SuppNo <> 0 Then
                            sb.Append(" and  {GRN.SuppOrStoreNo}=" & SuppNo & "")
                        End If

                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                    End If
                Case "GTN_Report"
                    ' The parameter is converted to a Date here, so an empty or invalid value
                    ' throws before any clause is built.
                    Dim DateType As Date = objUrlMessage.GetParam("Challan_Date", "")
                    Dim challanNoPara As String = objUrlMessage.GetParam("Challan_No", "")
                    Dim projNoPara As Integer
                    If Not IsNothing(objUrlMessage.GetParam("ProjNo", "")) AndAlso objUrlMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ProjNo", "")) > 0 Then
                        projNoPara = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                        sb.Append("{GTN.Project_Id}=" & projNoPara & "")
                    End If
                    If Not IsNothing(challanNoPara) AndAlso challanNoPara <> "" Then
                        sb.Append(" and {GTN.Challan_No} = '" & Replace(challanNoPara, "'", "''") & "'")
                    End If
                    ' A Date is a value type, so IsNothing is always false for it and this clause
                    ' is always added. The yyyy,MM,dd format pads month and day, giving
                    ' Date(YYYY,03,07).
                    If Not IsNothing(DateType) Then
                        sb.Append(" and {GTN.Challan_Date} = Date(" & Format(DateType, "yyyy,MM,dd") & ")")
                    End If
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "rptGTN.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "rptGTN.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "GTN_Browse"
                    Dim strguid As String
                    Dim strProjNo As Integer
                    Dim GrnStatus As Integer
                    Dim DateType As Integer

                    strguid = objUrlMessage.GetParam("GUID", "")
                    ' Both values are converted without an empty check, so DateType and GRN_Status
                    ' must be present and numeric.
                    DateType = Convert.ToInt32(objUrlMessage.GetParam("DateType", ""))
                    GrnStatus = Convert.ToInt32(objUrlMessage.GetParam("GRN_Status", ""))

                    If Not IsNothing(objUrlMessage.GetParam("ProjNo", "")) AndAlso objUrlMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ProjNo", "")) > 0 Then
                        strProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                        sb.Append("{GTN.Project_Id}=" & strProjNo & "")
                    End If
                    If Not IsNothing(strguid) AndAlso strguid <> "" Then
                        ' The GUID text is written without quotes, so the VehicleMaster.GUID
                        ' column is compared as a number.
                        sb.Append(" AND {VehicleMaster.GUID} = " & strguid & "")
                    End If
                    Dim FromDt, ToDt As Date


                    FromDt = CDate(objUrlMessage.GetParam("From_Date", ""))
                    ToDt = CDate(objUrlMessage.GetParam("To_Date", ""))

                    ' DateType 0 filters on the test date and any other value on the challan date.
                    ' Both bounds are inclusive.
                    If DateType = 0 Then
                        sb.Append(" and {GTN.Test_Date} >= date(" & FromDt.Year & "," & FromDt.Month & " ," & FromDt.Day & ") ")
                        sb.Append(" and {GTN.Test_Date} <= date(" & ToDt.Year & "," & ToDt.Month & " ," & ToDt.Day & ") ")
                    Else
                        sb.Append(" and {GTN.Challan_Date} >= date(" & FromDt.Year & "," & FromDt.Month & " ," & FromDt.Day & ") ")
                        sb.Append(" and {GTN.Challan_Date} <= date(" & ToDt.Year & "," & ToDt.Month & " ," & ToDt.Day & ") ")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("MaterialCat_Id", "")) AndAlso objUrlMessage.GetParam("MaterialCat_Id", "") <> 0 Then
                        sb.Append(" AND {Material_lib.MCat1_Id}=" & Val(objUrlMessage.GetParam("MaterialCat_Id", "")) & "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("Material_Id", "")) AndAlso objUrlMessage.GetParam("Material_Id", "") <> 0 Then
                        sb.Append(" AND {Material_lib.Material_No}=" & Val(objUrlMessage.GetParam("Material_Id", "")) & "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("PO_No", "")) AndAlso objUrlMessage.GetParam("PO_No", "") <> 0 Then
                        sb.Append(" AND {PO_Detail.PO_No}= " & Val(objUrlMessage.GetParam("PO_No", "")) & "")
                    End If

                    ' Status 1 keeps GTNs that already have a GRN and 2 keeps those without one.
                    ' Statuses 3 and 4 match the Pass or Fail test result, and 5 keeps rows with a
                    ' rejected quantity. Any other value adds no clause.
                    Select Case GrnStatus
                        Case 1
                            sb.Append(" AND {GTN.Grn_No} > 0")
                        Case 2
                            sb.Append(" AND {GTN.Grn_No} = 0")
                        Case 3
                            sb.Append(" AND {GTN.Test_Status}= 'Pass' ")
                        Case 4
                            sb.Append(" AND {GTN.Test_Status}= 'Fail' ")
                        Case 5
                            sb.Append(" AND {GTN.Rejected_Qty} > 0 ")
                    End Select

                    If Not IsNothing(objUrlMessage.GetParam("Challan_No", "")) AndAlso objUrlMessage.GetParam("Challan_No", "") <> 0 Then
                        ' Trim on the Crystal side removes stored padding from the challan number
                        ' before it is compared with the quoted parameter.
                        sb.Append(" AND Trim({GTN.Challan_No}) = '" & Replace(objUrlMessage.GetParam("Challan_No", ""), "'", "''") & "'")
                    End If

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "rptGTN.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "rptGTN.rpt"

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                ' These four keys share one path. A zero or empty challan number prints an issue
                ' register and any other number prints a single issue slip. Unlike the nested
                ' Issue Browse path, numeric parameters are inserted here as raw text, without
                ' Val.
                Case "Issue_Estimated", "Issue_NonEstimated", "Issue_Browse", "MatIssueTaskwise"

                    ChallanNo = 0
                    If Not IsNothing(objUrlMessage.GetParam("challan_No", "")) Then
                        ChallanNo = objUrlMessage.GetParam("challan_No", "")
                    End If
                    If Val(ChallanNo) = 0 Then

                        If Not IsNothing(objUrlMessage.GetParam("IsMaterialwisew", "")) Then
                            If objUrlMessage.GetParam("IsMaterialwisew", "") = 1 Then
                                lblrepotName.Text = "IssueRegisteritemwise.Rpt"
                            Else
                                lblrepotName.Text = "IssueRegister.Rpt"
                            End If

                        End If

                        If Not IsNothing(objUrlMessage.GetParam("ProjNo", "")) Then
                            ProjSelect = objUrlMessage.GetParam("ProjNo", "")
                            ' Here the project parameter is treated as a list, so "3,7" selects
                            ' issues from either project.
                            sb.Append(" {Issue.ProjNo} In [" + ProjSelect + "]")
                        End If

                        If Not IsNothing(objUrlMessage.GetParam("ToDate", "")) Then
                            Todate = objUrlMessage.GetParam("ToDate", "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("FromDate", "")) Then
                            Fdate = objUrlMessage.GetParam("FromDate", "")
                            sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")


                        End If


                        If Not IsNothing(objUrlMessage.GetParam("Cont_No", "")) AndAlso objUrlMessage.GetParam("Cont_No", "") <> "" AndAlso objUrlMessage.GetParam("Cont_No", "") > 0 Then
                            sb.Append(" and {Issue.Cont_No} =" & objUrlMessage.GetParam("Cont_No", "") & "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("Issuing_Store", "")) AndAlso objUrlMessage.GetParam("Issuing_Store", "") <> "" AndAlso objUrlMessage.GetParam("Issuing_Store", "") > 0 Then
                            sb.Append("  and {Issue.Issuing_Store} =" & objUrlMessage.GetParam("Issuing_Store", "") & "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("Mat_No", "")) AndAlso objUrlMessage.GetParam("Mat_No", "") <> "" AndAlso objUrlMessage.GetParam("Mat_No", "") > 0 Then
                            sb.Append("  and {Issue.Mat_No} =" & objUrlMessage.GetParam("Mat_No", "") & "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("Issue_Type", "")) AndAlso objUrlMessage.GetParam("Issue_Type", "") <> "" AndAlso objUrlMessage.GetParam("Issue_Type", "") > 0 Then
                            sb.Append("  and {Issue.Issue_Type} =" & objUrlMessage.GetParam("Issue_Type", "") & "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("TaskStoreSuppNo", "")) AndAlso objUrlMessage.GetParam("TaskStoreSuppNo", "") <> "" AndAlso objUrlMessage.GetParam("TaskStoreSuppNo", "") > 0 Then
                            sb.Append("  and {Issue.TaskStoreSuppNo} =" & objUrlMessage.GetParam("TaskStoreSuppNo", "") & "")
                            sb.Append("  and {Issue.Issue_Type} =2")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("MCat1_Id", "")) AndAlso objUrlMessage.GetParam("MCat1_Id", "") <> "" AndAlso objUrlMessage.GetParam("MCat1_Id", "") > 0 Then
                            sb.Append("  and {Material_Lib.MCat1_Id} =" & objUrlMessage.GetParam("MCat1_Id", "") & "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("WoNo", "")) AndAlso objUrlMessage.GetParam("WoNo", "") <> "" AndAlso objUrlMessage.GetParam("WoNo", "") > 0 Then
                            sb.Append("  and {Issue.WO_No} =" & objUrlMessage.GetParam("WoNo", "") & "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("TaskName", "")) Then
                            TaskName = objUrlMessage.GetParam("TaskName", "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("Issue_Type", "")) Then
                            IssueTypeText = objUrlMessage.GetParam("Issue_Type", "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("WBSFilter_Treename", "")) AndAlso objUrlMessage.GetParam("WBSFilter_Treename", "") <> "" Then
                            WBSFilter_Treename = objUrlMessage.GetParam("WBSFilter_Treename", "")
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("WBSFilter_TreeId", "")) AndAlso objUrlMessage.GetParam("WBSFilter_TreeId", "") <> "" Then
                            WBSFilter_TreeId = objUrlMessage.GetParam("WBSFilter_TreeId", "")
                        End If

                        ' The item-wise register pairs the tree filter with Issue_Type 1, 4 or 7,
                        ' while the plain register filters on the tree alone. An empty tree name
                        ' equals Nothing in VB, so it also suppresses the clause.
                        If lblrepotName.Text = "IssueRegisteritemwise.Rpt" Then

                            If Not WBSFilter_Treename = "All" And Not WBSFilter_Treename = Nothing Then
                                sb.Append(" and {TASK.Tree_Id} like '" & Replace(Trim(WBSFilter_TreeId), "'", "''") & "*' and {Issue.Issue_Type} in [1,4,7]")
                            End If
                        End If
                        If lblrepotName.Text = "IssueRegister.Rpt" Then

                            If Not WBSFilter_Treename = "All" And Not WBSFilter_Treename = Nothing Then
                                sb.Append(" and {TASK.Tree_Id} like '" & Replace(Trim(WBSFilter_TreeId), "'", "''") & "*'")
                            End If
                        End If

                        If Not IsNothing(objUrlMessage.GetParam("IssueTran_type", "")) AndAlso objUrlMessage.GetParam("IssueTran_type", "") <> "" Then
                            ' The transaction-type clause applies only when the issue type text is
                            ' "2" or "6". For any other type the parameter is ignored.
                            If IssueTypeText = "2" Or IssueTypeText = "6" Then
                                sb.Append("  and {Issue.IssueTrans_Type} =" & objUrlMessage.GetParam("IssueTran_type", "") & "")
                            End If
                        End If

                        If Not IsNothing(objUrlMessage.GetParam("InTransit", "")) Then
                            ' The default of -1 keeps InTransit off when the value is absent. For
                            ' issue type 2 with InTransit 1, only issues with no GRN number are
                            ' kept.
                            InTransit = objUrlMessage.GetParam("InTransit", -1)
                            If IssueTypeText = "2" And InTransit = 1 Then

                                sb.Append("  and isnull( {GRN.Grn_no})=true")

                            End If
                        End If

                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                        End If
                        SiteBrowseReport.Load(SiteViewReportName)
                        ' The heading dates come from whatever Fdate and Todate hold. When
                        ' FromDate was missing, Fdate stays Date.MinValue.
                        SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                        SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                        SiteBrowseReport.DataDefinition.FormulaFields("IssueType").Text = "'" & IssueTypeText & "'"

                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                    Else
                        If objUrlMessage.GetParam("Issue_Date", "") <> "" Then
                            Fdate = objUrlMessage.GetParam("Issue_Date", "")
                        End If

                        ' The slip is selected by the unquoted challan number, optionally the
                        ' project list, and either a date range or the exact issue date.
                        sb.Append("{Issue.challan_No}=" + ChallanNo + " ")
                        If objUrlMessage.GetParam("ProjNo", "") <> "" Then
                            ProjSelect = objUrlMessage.GetParam("ProjNo", "")
                            sb.Append(" and {Issue.ProjNo} In [" + ProjSelect + "]")
                        End If
                        If objUrlMessage.GetParam("ToDate", "") <> "" Then
                            Todate = objUrlMessage.GetParam("ToDate", "")
                            sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")

                        Else
                            sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ")")
                        End If

                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "IssueSlip.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = "IssueSlip.rpt"
                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                        End If

                        SiteBrowseReport.Load(SiteViewReportName)
                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                    End If


                Case "IssueToContractor", "IssueToIST"

                    ' Assigning 0 stores "0". The comparison with 0 that follows converts the text
                    ' back to a number, so a missing challan number prints the register.
                    ChallanNo = 0
                    If objUrlMessage.GetParam("challan_No", "") <> "" Then
                        ChallanNo = objUrlMessage.GetParam("challan_No", "")
                    End If
                    If ChallanNo = 0 Then

                        ' Unlike the shared Issue branch, this path tests only for an empty string
                        ' before reading each parameter. The nonzero checks rely on VB converting
                        ' the text for the greater-than comparison.
                        If objUrlMessage.GetParam("IsMaterialwisew", "") <> "" Then
                            If objUrlMessage.GetParam("IsMaterialwisew", "") = 1 Then
                                lblrepotName.Text = "IssueRegisteritemwise.Rpt"
                            Else
                                lblrepotName.Text = "IssueRegister.Rpt"
                            End If

                        End If

                        If objUrlMessage.GetParam("ProjNo", "") <> "" Then
                            ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                            sb.Append(" {Issue.ProjNo}=" & ProjNo & "")
                        End If

                        If objUrlMessage.GetParam("ToDate", "") <> "" Then
                            Todate = objUrlMessage.GetParam("ToDate", "")
                        End If
                        If objUrlMessage.GetParam("FromDate", "") <> "" Then
                            Fdate = objUrlMessage.GetParam("FromDate", "")
                            sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")

                        End If

                        If objUrlMessage.GetParam("Cont_No", "") <> "" AndAlso objUrlMessage.GetParam("Cont_No", "") <> "" AndAlso objUrlMessage.GetParam("Cont_No", "") > 0 Then
                            ' The + operator joins strings here, so the parameter text goes into
                            ' the formula unchanged.
                            sb.Append("  and {Issue.Cont_No} =" + objUrlMessage.GetParam("Cont_No", "") + "")
                        End If
                        If objUrlMessage.GetParam("Issuing_Store", "") <> "" AndAlso objUrlMessage.GetParam("Issuing_Store", "") <> "" AndAlso objUrlMessage.GetParam("Issuing_Store", "") > 0 Then
                            sb.Append("  and {Issue.Issuing_Store} =" + objUrlMessage.GetParam("Issuing_Store", "") + "")
                        End If
                        If objUrlMessage.GetParam("Mat_No", "") <> "" AndAlso objUrlMessage.GetParam("Mat_No", "") <> "" AndAlso objUrlMessage.GetParam("Mat_No", "") > 0 Then
                            sb.Append("  and {Issue.Mat_No} =" + objUrlMessage.GetParam("Mat_No", "") + "")
                        End If
                        If objUrlMessage.GetParam("Issue_Type", "") <> "" AndAlso objUrlMessage.GetParam("Issue_Type", "") <> "" AndAlso objUrlMessage.GetParam("Issue_Type", "") > 0 Then
                            sb.Append("  and {Issue.Issue_Type} =" + objUrlMessage.GetParam("Issue_Type", "") + "")
                        End If
                        If objUrlMessage.GetParam("TaskStoreSuppNo", "") <> "" AndAlso objUrlMessage.GetParam("TaskStoreSuppNo", "") <> "" AndAlso objUrlMessage.GetParam("TaskStoreSuppNo", "") > 0 Then
                            sb.Append("  and {Issue.TaskStoreSuppNo} =" + objUrlMessage.GetParam("TaskStoreSuppNo", "") + "")
                            sb.Append("  and {Issue.Issue_Type} =2")
                        End If
                        If objUrlMessage.GetParam("MCat1_Id", "") <> "" AndAlso objUrlMessage.GetParam("MCat1_Id", "") <> "" AndAlso objUrlMessage.GetParam("MCat1_Id", "") > 0 Then
                            sb.Append("  and {Material_Lib.MCat1_Id} =" + objUrlMessage.GetParam("MCat1_Id", "") + "")
                        End If
                        If objUrlMessage.GetParam("TaskName", "") <> "" Then
                            TaskName = objUrlMessage.GetParam("TaskName", "")
                        End If
                        If objUrlMessage.GetParam("Issue_Type", "") <> "" Then
                            IssueTypeText = objUrlMessage.GetParam("Issue_Type", "")
                        End If

                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                        End If
                        SiteBrowseReport.Load(SiteViewReportName)

                        SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                        SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                        SiteBrowseReport.DataDefinition.FormulaFields("IssueType").Text = "'" & IssueTypeText & "'"

                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                    Else
                        If objUrlMessage.GetParam("ProjNo", "") <> "" Then
                            ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                        End If
                        If objUrlMessage.GetParam("Issue_Date", "") <> "" Then
                            Fdate = objUrlMessage.GetParam("Issue_Date", "")
                        End If


                        ' The single slip needs the challan number and a single project number.
                        ' When ProjNo is absent, the clause compares with 0.
                        sb.Append("{Issue.challan_No}=" + ChallanNo + " ")
                        sb.Append(" and {Issue.ProjNo}=" & ProjNo & "")

                        If objUrlMessage.GetParam("ToDate", "") <> "" Then
                            Todate = objUrlMessage.GetParam("ToDate", "")
                            sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")

                        Else
                            sb.Append(" and {Issue.Issue_Date}= date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ")")
                        End If


                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "IssueSlip.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = "IssueSlip.rpt"
                        ' On this path the template is loaded before its existence is checked. The
                        ' exception message still names IssueSlip.rpt.
                        SiteBrowseReport.Load(SiteViewReportName)

                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                        End If

                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                    End If

                Case "Procurement_Plan"
                    If objUrlMessage.GetParam("FromDate", "") <> "" Then
                        Fdate = objUrlMessage.GetParam("FromDate", "")
                    End If
                    If objUrlMessage.GetParam("ToDate", "") <> "" Then
                        Todate = objUrlMessage.GetParam("ToDate", "")
                    End If
                    If objUrlMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ProjNo", "")) > 0 Then
                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                        sb.Append("{Project.Projno}=" & ProjNo & " ")
                    End If
                    ' The window is tested against the start date minus the lead time, so a row
                    ' appears when that earlier date falls inside the range. Here the dates are
                    ' formatted with ToString("yyyy,MM,dd").
                    sb.Append("and  ({Rpt_Procurenment.Start_dt}-{Rpt_Procurenment.Lead_Time}) in date( " + Fdate.ToString("yyyy,MM,dd") + " ) TO Date (" + Todate.ToString("yyyy,MM,dd") + " )")
                    If Not objUrlMessage.GetParam("user_name", "") = "" Then

                        UserName = objUrlMessage.GetParam("user_name", "")
                        ' The user name is trimmed and its single quotes are doubled before it is
                        ' compared with the stored user_name.
                        sb.Append("and {Rpt_Procurenment.user_name}='" & Replace(UserName.Trim(), "'", "''") & "' ")
                    End If
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "Procurement_Report.RPT", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "Procurement_Report.rpt"

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                    SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"


                Case "Requisition_BrowseDetails"
                    Dim str3 As String
                    ' As in GRN_PO, the caller supplies the whole selection formula with EQ
                    ' standing in for the equals sign.
                    str3 = objUrlMessage.GetParam("SelectionFormula", "").ToString()
                    str3 = str3.Replace("EQ", "=")
                    If Not (objUrlMessage.GetParam("Fromdate", "") = "") Then
                        Fdate = CType(objUrlMessage.GetParam("Fromdate", "").ToString(), Date)
                    End If
                    If Not (objUrlMessage.GetParam("Todate", "") = "") Then
                        Todate = CType(objUrlMessage.GetParam("Todate", "").ToString(), Date)
                    End If


                    If Not (objUrlMessage.GetParam("IsSummariseprint", "") = "") Then
                        IsSummariseprint = objUrlMessage.GetParam("IsSummariseprint", "").ToString()
                    End If
                    ' IsSummariseprint 1 selects ReqTracking1.rpt and any other value the summary
                    ' layout. The name of the parameter and the choice it makes run in opposite
                    ' directions.
                    If (IsSummariseprint = 1) Then
                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "ReqTracking1.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = "ReqTracking1.rpt"
                    Else
                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "ReqTracking_summary.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = "ReqTracking_summary.rpt"
                    End If

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")

                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.DataDefinition.FormulaFields("Fromdate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("Todate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                    ' The project heading is set only when ProjNames is given. Otherwise the
                    ' template's own value for Projnm stays.
                    If Not (objUrlMessage.GetParam("ProjNames", "") = "") Then
                        SiteBrowseReport.DataDefinition.FormulaFields("Projnm").Text = "'" & objUrlMessage.GetParam("ProjNames", "") & "'"
                    End If
                    SiteBrowseReport.RecordSelectionFormula = str3


                Case "WC_Browse"

                    ' Every WC_Browse parameter is read without a presence check. An empty text
                    ' assigned to an Integer, Date or Boolean local raises an
                    ' InvalidCastException, so the caller must send all of these keys.
                    ProjNo = Convert.ToInt32(objUrlMessage.GetParam("Projectno", 0))
                    ProjectName = objUrlMessage.GetParam("ProjectName", "")
                    Fdate = objUrlMessage.GetParam("FromDate", "")
                    Todate = objUrlMessage.GetParam("ToDate", "")
                    ContNo = objUrlMessage.GetParam("ContractorNo", "")
                    Contname = objUrlMessage.GetParam("ContName", "")
                    IsUnBilled = objUrlMessage.GetParam("UnBilled", "")
                    LabNo = objUrlMessage.GetParam("LabourNo", "")
                    OrderBy = objUrlMessage.GetParam("LabourName", "")
                    WONo = objUrlMessage.GetParam("WONO", "")
                    WONOName = objUrlMessage.GetParam("WONOName", "")
                    ExecutedBy = objUrlMessage.GetParam("ExecutedBy", "")
                    ExecutedByName = objUrlMessage.GetParam("ExecutedByName", "")
                    IsBilled = objUrlMessage.GetParam("Billed", "")
                    IsApproved = objUrlMessage.GetParam("Approved", "")
                    IsUnApproved = objUrlMessage.GetParam("UnApproved", "")
                    WORevNo = objUrlMessage.GetParam("WORevNo", "")
                    WBSFilter_Treename = objUrlMessage.GetParam("WBSFilter_Treename", "")
                    WBSFilter_TreeId = objUrlMessage.GetParam("WBSFilter_TreeId", "")
                    Guid = objUrlMessage.GetParam("GUID", "")

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "WC_Browse.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "WC_Browse.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    ' The completion date range is the leading clause. Each nonzero id appends an
                    ' exact-match filter after it.
                    sb.Append("{Work_Completion.WC_Date} in date(" & Fdate.Year & "," & Fdate.Month & " ," & Fdate.Day & ") to date(" & Todate.Year & "," & Todate.Month & " ," & Todate.Day & ")")

                    If ProjNo <> 0 Then
                        sb.Append(" And {Project.Projno} = " & ProjNo & "")
                    End If
                    If LabNo <> 0 Then
                        sb.Append(" And {WO_Detail.Labour_No} = " & LabNo & "")
                    End If
                    If ContNo <> 0 Then
                        sb.Append(" And {WO_Header.Contractor_Id} =  " & ContNo & "")
                    End If
                    If WONo <> 0 Then
                        sb.Append(" And {WO_Header.WO_No} = " & WONo & "")
                    End If
                    If WORevNo <> 0 Then
                        sb.Append(" And {WO_Detail.Revision} = " & WORevNo & "")
                    End If
                    If ExecutedBy <> 0 Then
                        sb.Append(" And {contractor_BY.contno} = " & ExecutedBy & "")
                    End If
                    ' Billed and UnBilled are tested separately. If both are true the clauses
                    ' contradict each other and no rows match; the same holds for Approved and
                    ' UnApproved.
                    If IsBilled Then
                        sb.Append(" and {Work_Completion.RABill_Id} <> 0 ")
                    End If
                    If IsUnBilled Then
                        sb.Append(" and {Work_Completion.RABill_Id} = 0 ")
                    End If
                    If IsApproved Then
                        sb.Append(" and {Work_Completion.Status} = 1 ")
                    End If
                    If IsUnApproved Then
                        sb.Append(" and {Work_Completion.Status} = 0 ")
                    End If
                    ' A missing tree name is treated as "All", so no tree clause is added.
                    If WBSFilter_Treename = Nothing Then
                        WBSFilter_Treename = "All"
                    End If
                    If Not WBSFilter_Treename = "All" Then
                        sb.Append(" and {TASK.Tree_Id} like '" & Replace(Trim(WBSFilter_TreeId), "'", "''") & "*'")
                    End If
                    ' The GUID is always appended, unquoted, against Project.GUID.
                    sb.Append(" and {Project.GUID} = " & Guid & "")
                    ' This template receives its dates as report parameters through
                    ' SetParameterValue instead of formula field text.
                    SiteBrowseReport.SetParameterValue("FromDate", Fdate)
                    SiteBrowseReport.SetParameterValue("ToDate", Todate)

                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()


                Case "Quality_Check"

                    ' GetParam is given a numeric default of 0 here, and lib_no is used only when
                    ' it is positive.
                    If Not (objUrlMessage.GetParam("lib_no", 0) = 0) AndAlso (objUrlMessage.GetParam("lib_no", 0) > 0) Then
                        lib_no = Convert.ToInt32(objUrlMessage.GetParam("lib_no", 0))
                        sb.Append("{task_lib.lib_no}=" & lib_no & "")
                    End If
                    If Not (objUrlMessage.GetParam("Tree_id", "") = "") Then
                        Tree_id = objUrlMessage.GetParam("Tree_id", "")
                        ' startswith matches every tree id that begins with the given text.
                        ' Embedded quotes are doubled.
                        sb.Append(" and {task.tree_id} startswith '" & Replace(Tree_id, "'", "''") & "'")
                    End If

                    If Not (objUrlMessage.GetParam("ProjNo", 0) = 0) AndAlso (objUrlMessage.GetParam("ProjNo", 0) > 0) Then
                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", 0))
                        sb.Append(" And {Project.projno}=" & ProjNo & "")
                    End If

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "Quality Check.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "Quality Check.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "Department_Labour_Browse"
                    If objUrlMessage.GetParam("FromDate", "") <> "" Then
                        Fdate = objUrlMessage.GetParam("FromDate", "")
                    End If
                    If objUrlMessage.GetParam("ToDate", "") <> "" Then
                        Todate = objUrlMessage.GetParam("ToDate", "")
                    End If

                    ' The work-date range is the leading clause. The later filters are joined
                    ' without a space after the previous clause, which ends in a space.
                    sb.Append("{DeptLabour_Detail.Work_date} IN Date (" + Fdate.ToString("yyyy,MM,dd") + " ) TO Date (" + Todate.ToString("yyyy,MM,dd") + " )")
                    If objUrlMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ProjNo", 0)) > 0 Then
                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", 0))
                        sb.Append("and {DeptLabour_Detail.Proj_No}=" & ProjNo & " ")
                    End If

                    If objUrlMessage.GetParam("Contractor", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("Contractor", 0)) > 0 Then
                        ContNo = objUrlMessage.GetParam("Contractor", 0)
                        sb.Append("and {DeptLabour_Detail.Contractor}=" & ContNo & " ")
                    End If

                    If objUrlMessage.GetParam("Labour_No", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("Labour_No", 0)) > 0 Then
                        LabNo = Convert.ToInt32(objUrlMessage.GetParam("Labour_No", 0))
                        sb.Append("and {DeptLabour_Detail.Labour_No}=" & LabNo & "")
                    End If
                    Dim DeptBill_Id As Integer
                    If objUrlMessage.GetParam("DeptBill_Id", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("DeptBill_Id", 0)) > 0 Then
                        DeptBill_Id = objUrlMessage.GetParam("DeptBill_Id", 0)
                        sb.Append(" and{ DeptLabour_Detail.DeptBill_Id}=" & DeptBill_Id & " ")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("WBSFilter_Treename", "")) AndAlso objUrlMessage.GetParam("WBSFilter_Treename", "") <> "" Then
                        WBSFilter_Treename = objUrlMessage.GetParam("WBSFilter_Treename", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("WBSFilter_TreeId", "")) AndAlso objUrlMessage.GetParam("WBSFilter_TreeId", "") <> "" Then
                        WBSFilter_TreeId = objUrlMessage.GetParam("WBSFilter_TreeId", "")
                    End If
                    If Not WBSFilter_Treename = "All" Then
                        sb.Append(" and {TASK.Tree_Id} like '" & Replace(Trim(WBSFilter_TreeId), "'", "''") & "*'")
                    End If

                    ' Detail rows with Status 1 are always excluded, whatever other filters are
                    ' given.
                    sb.Append(" and { DeptLabour_Detail.Status} <> 1")

                    Dim ApprovalStatusId As Integer = 0
                    If objUrlMessage.GetParam("ApprovalStatusId", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ApprovalStatusId", 0)) > 0 Then
                        ApprovalStatusId = objUrlMessage.GetParam("ApprovalStatusId", "")
                    End If

                    ' ApprovalStatusId 1 keeps approved headers and 2 keeps the others. The bill
                    ' status works the same way: 1 means a bill exists and 2 means none.
                    Select Case ApprovalStatusId
                        Case 1
                            sb.Append(" AND { DeptLabour_Header.Is_Approved } = 1")

                        Case 2
                            sb.Append(" AND { DeptLabour_Header.Is_Approved } <> 1")
                    End Select

                    Dim BillStatusId As Integer = 0
                    If objUrlMessage.GetParam("BillStatusId", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("BillStatusId", 0)) > 0 Then
                        BillStatusId = objUrlMessage.GetParam("BillStatusId", "")
                    End If

                    Select Case BillStatusId
                        Case 1
                            sb.Append(" AND { DeptLabour_Detail.DeptBill_Id } > 0")

                        Case 2
                            sb.Append(" AND { DeptLabour_Detail.DeptBill_Id } = 0")
                    End Select


                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "dept labour.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "dept labour.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "DPR"
                    Dim DPRID As Integer
                    If objUrlMessage.GetParam("DPRID", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("DPRID", 0)) > 0 Then
                        DPRID = Convert.ToInt32(objUrlMessage.GetParam("DPRID", 0))
                        sb.Append("{V_DailyLabour.DPR_SrID}=" & DPRID & "")
                    End If

                    ' The top-level DPR key finds DPR1.rpt through ReportCall, unlike the DPR path
                    ' nested under GRN_Req, which maps a local Reports folder.
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "DPR1.rpt", objUrlMessage.GetParam("GUID", "").ToString())

                    lblrepotName.Text = "DPR1.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                Case "StockReports"
                    ' ReportId picks one of four stock templates: 1 register, 2 valuation, 3
                    ' back-dated stock, 4 ageing. Any other value loads nothing.
                    ReportId = Convert.ToInt32(objUrlMessage.GetParam("ReportId", 0))
                    Guid = objUrlMessage.GetParam("GUID", 0)
                    Materialno = objUrlMessage.GetParam("Materialno", 0)
                    whr = objUrlMessage.GetParam("Storeno", "")
                    MaterialName = objUrlMessage.GetParam("MaterialName", "")
                    ProjSelect = objUrlMessage.GetParam("Projectno", "")
                    ProjectName = objUrlMessage.GetParam("ProjectName", "")
                    Fdate = objUrlMessage.GetParam("FromDate", "")
                    Todate = objUrlMessage.GetParam("ToDate", "")
                    LoginName = objUrlMessage.GetParam("LoginName", "")
                    HostName = objUrlMessage.GetParam("HostName", "")
                    Select Case ReportId
                        Case 1                          'Stock Register

                            SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "StockRegister.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = "StockRegister.rpt"
                            If File.Exists(SiteViewReportName) = False Then
                                Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                            End If

                            SiteBrowseReport.Load(SiteViewReportName)
                            SiteBrowseReport.DataDefinition.FormulaFields("MaterialName").Text = "'" & MaterialName & "'"
                            SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                            SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                            SiteBrowseReport.DataDefinition.FormulaFields("ProjNm").Text = "'" & ProjectName & "'"
                            ' The stock register rows are selected by the user name and host name
                            ' parameters, so each caller sees only the rows stored under its own
                            ' pair.
                            sb.Append("{StockRegister_Report.UserName}= '" & Replace(LoginName, "'", "''") & "' and {StockRegister_Report.HostName}='" & Replace(HostName, "'", "''") & "' and {StockRegister_Report.HostName}='" & Replace(HostName, "'", "''") & "'")
                            SiteBrowseReport.RecordSelectionFormula = sb.ToString()


                        Case 2
                            MaterialCat = objUrlMessage.GetParam("MatCatno", "")

                            SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "StockValuation.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = "StockValuation.rpt"
                            If File.Exists(SiteViewReportName) = False Then
                                Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                            End If

                            SiteBrowseReport.Load(SiteViewReportName)
                            sb.Append("{Project.Projno} in [" + ProjSelect + "]")
                            sb.Append(" and {Stock.GoodQty} <> 0")
                            ' Val reads only the leading number of the store list. "3,5" gives 3
                            ' and adds the full list clause, while "0,5" gives 0 and adds no store
                            ' filter at all.
                            If Val(whr) <> 0 Then
                                sb.Append(" and {Stock.StoreNo} in[ " & whr & "]")
                            End If
                            If Materialno <> 0 Then
                                sb.Append(" and {Stock.MatNo} = " & Materialno & "")
                            End If
                            ' The category list follows the same Val rule: only a nonzero leading
                            ' number adds the In [...] clause.
                            If Val(MaterialCat) <> 0 Then
                                sb.Append(" and {Material_lib.MCat1_Id} in[" + MaterialCat + "]")
                            End If
                            SiteBrowseReport.DataDefinition.FormulaFields("Projnm").Text = "'" & ProjectName & "'"
                            SiteBrowseReport.RecordSelectionFormula = sb.ToString()


                        Case 3
                            SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "Stock Backdated.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = "Stock Backdated.rpt"
                            If File.Exists(SiteViewReportName) = False Then
                                Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                            End If

                            SiteBrowseReport.Load(SiteViewReportName)
                            If Materialno > 0 Then
                                ' Without a material number the formula stays empty, so no record
                                ' filter is applied.
                                sb.Append("{RPT_STOCK.MatNo}=" & Materialno)
                            End If
                            SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                        Case 4 'Stock Ageing
                            SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "Rpt_StockAgeing.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = "Stock Rpt_StockAgeing"
                            '-Existance Of File
                            If File.Exists(SiteViewReportName) = False Then
                                Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                            End If
                            ' The ageing rows are selected by the GUID parameter.
                            sb.Append("{Rpt_StockAgeing.GUID}=" & Guid & "")

                            Dim days As String
                            If Not IsNothing(objUrlMessage.GetParam("Days", "")) AndAlso objUrlMessage.GetParam("Days", "") <> "" Then
                                days = objUrlMessage.GetParam("Days", "")
                            End If
                            ' Days must hold at least three parts separated by hyphens. For
                            ' example, "30-60-90" gives the headings 30Days, 60Days and 90Days.
                            ' Fewer parts, or no Days value at all, make this split fail.
                            Dim str() As String = days.Split("-")
                            Dim dsc1 As String = str(0) & "Days"
                            Dim dsc2 As String = str(1) & "Days"
                            Dim dsc3 As String = str(2) & "Days"
                            SiteBrowseReport.Load(SiteViewReportName)
                            SiteBrowseReport.DataDefinition.FormulaFields("Projnm").Text = "'" & ProjectName & "'"
                            SiteBrowseReport.DataDefinition.FormulaFields("Day1").Text = "'" & dsc1 & "'"
                            SiteBrowseReport.DataDefinition.FormulaFields("Day2").Text = "'" & dsc2 & "'"
                            SiteBrowseReport.DataDefinition.FormulaFields("Day3").Text = "'" & dsc3 & "'"
                            SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                    End Select

                Case "Stock_Register_Contractor"
                    Materialno = objUrlMessage.GetParam("Materialno", 0)
                    ContNo = objUrlMessage.GetParam("Contno", 0)
                    StoreNo = objUrlMessage.GetParam("Storeno", 0)
                    MaterialName = objUrlMessage.GetParam("MaterialName", "")

                    ProjNo = Convert.ToInt32(objUrlMessage.GetParam("Projectno", 0))
                    ProjectName = objUrlMessage.GetParam("ProjectName", "")
                    Fdate = objUrlMessage.GetParam("FromDate", "")
                    Todate = objUrlMessage.GetParam("ToDate", "")
                    LoginName = objUrlMessage.GetParam("UserName", "")
                    HostName = objUrlMessage.GetParam("HostName", "")

                    ' The user name and host name clauses always apply. The store, contractor and
                    ' material filters are added only when their values are nonzero.
                    sb.Append(" {Rpt_StockRegisterContractor.Username}='" & Replace(LoginName, "'", "''") & "'")
                    sb.Append(" And {Rpt_StockRegisterContractor.Hostname}='" & Replace(HostName, "'", "''") & "'")
                    If StoreNo <> 0 Then
                        sb.Append(" And {Rpt_StockRegisterContractor.store_id}=" & StoreNo & "")
                    End If
                    If ContNo <> 0 Then
                        sb.Append(" And {Rpt_StockRegisterContractor.Cont_No}=" & ContNo & "")
                    End If

                    If Materialno <> 0 Then
                        sb.Append("And {Rpt_StockRegisterContractor.material_no}=" & Materialno & "")
                    End If

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "ContMatBrowse.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "ContMatBrowse.rpt"

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"

                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                Case "Stock_Summary"
                    Dim MatCatID As Integer
                    MatCatID = objUrlMessage.GetParam("MatCatID", 0)
                    whr = objUrlMessage.GetParam("Storeno", 0)
                    MaterialName = objUrlMessage.GetParam("MaterialName", "")
                    ProjSelect = objUrlMessage.GetParam("Projectno", "")
                    ProjectName = objUrlMessage.GetParam("ProjectName", "")
                    Fdate = objUrlMessage.GetParam("FromDate", "")
                    Todate = objUrlMessage.GetParam("ToDate", "")
                    LoginName = objUrlMessage.GetParam("UserName", "")
                    HostName = objUrlMessage.GetParam("HostName", "")


                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "StockSummary.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "StockSummary.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    ' whr comes from Storeno with a default of 0. The store clause is added only
                    ' when it compares greater than 0.
                    sb.Append("{StockSummary_ReportNew.Project_Id} in[ " & ProjSelect & "]")
                    If whr > 0 Then
                        sb.Append(" and {StockSummary_ReportNew.Store_id} in[ " & whr & "]")
                    End If

                    sb.Append(" and {StockSummary_ReportNew.Loginname} = '" & Replace(LoginName, "'", "''") & "'")
                    sb.Append(" and {StockSummary_ReportNew.Hostname} = '" & Replace(HostName, "'", "''") & "'")

                    SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "Material_Reconcialation"
                    Materialno = objUrlMessage.GetParam("Materialno", 0)
                    MatCatno = objUrlMessage.GetParam("MatCatno", 0)
                    MatCatName = objUrlMessage.GetParam("MatCatName", "")
                    StoreNo = objUrlMessage.GetParam("Storeno", 0)
                    MaterialName = objUrlMessage.GetParam("MaterialName", "")
                    ProjNo = Convert.ToInt32(objUrlMessage.GetParam("Projectno", 0))
                    ProjectName = objUrlMessage.GetParam("ProjectName", "")
                    Fdate = objUrlMessage.GetParam("FromDate", "")
                    Todate = objUrlMessage.GetParam("ToDate", "")

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "material Recon.Rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "material Recon.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    ' No RecordSelectionFormula is assigned in this branch, so the template's
                    ' saved selection is kept. The parameters only feed the heading formula
                    ' fields.
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.DataDefinition.FormulaFields("Project").Text = "'" & ProjectName & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("Mat_Cat").Text = "'" & MatCatName & "'"

                Case "MaterialTranReports"
                    MaterialName = objUrlMessage.GetParam("MaterialName", "")
                    ProjectName = objUrlMessage.GetParam("ProjectName", "")
                    LoginName = objUrlMessage.GetParam("UserName", "")
                    HostName = objUrlMessage.GetParam("HostName", "")
                    Fdate = objUrlMessage.GetParam("FromDate", "")
                    Todate = objUrlMessage.GetParam("ToDate", "")
                    MatCatno = objUrlMessage.GetParam("MaterialCatNo", 0)

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "StockRegister_Ledger.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "StockRegister_Ledger.rpt"
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.DataDefinition.FormulaFields("MaterialName").Text = "'" & MaterialName & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("ProjNm").Text = "'" & ProjectName & "'"
                    ' The ledger rows are selected by user name and host name, and optionally by
                    ' material category id.
                    sb.Append("{StockRegister_Report.UserName}= '" & Replace(LoginName, "'", "''") & "' and {StockRegister_Report.HostName}='" & Replace(HostName, "'", "''") & "' ")
                    If MatCatno <> 0 Then
                        sb.Append(" and {Material_Categories.MCat_Id} =" & MatCatno & "")
                    End If
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "Bill Browse"
                    Dim Bill_Id As Integer

                    lblrepotName.Text = "Invoice.rpt"
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    If objUrlMessage.GetParam("ProjNo", "") <> "" Then
                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                    End If
                    If objUrlMessage.GetParam("Bill_Id", "") <> "" Then
                        Bill_Id = objUrlMessage.GetParam("Bill_Id", "")

                    End If

                    ' Bill_Id stays 0 when the parameter is empty. The registration clause always
                    ' requires Ref_Type 3.
                    sb.Append("{Issue.Bill_Id} = " & Bill_Id & "")
                    sb.Append(" and {Statewise_RegNos.Ref_Type} = 3")
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "DelivaryChallan Browse"

                    If objUrlMessage.GetParam("challan_No", "") <> "" Then
                        ' The challan number is parsed as an Integer, stored as text, and
                        ' concatenated unquoted, so a non-numeric value throws during parsing.
                        ChallanNo = Convert.ToInt32(objUrlMessage.GetParam("challan_No", ""))
                    End If
                    If objUrlMessage.GetParam("ProjNo", "") <> "" Then
                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", ""))
                    End If
                    lblrepotName.Text = "DelivaryChallan.Rpt"
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)

                    sb.Append("{Issue.Challan_no}=" + ChallanNo + " ")
                    sb.Append(" and {Issue.ProjNo}=" & ProjNo)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                Case "Sales Order"	'' for sales order 
                    Dim SO_Id As Integer
                    lblrepotName.Text = "SaleOrder.rpt"
                    Dim modevalue As String
                    modevalue = objUrlMessage.GetParam("mode", "")
                    If objUrlMessage.GetParam("SO_Id", "") <> "" Then
                        SO_Id = Convert.ToInt32(objUrlMessage.GetParam("SO_Id", ""))
                    End If
                    sb.Append("{SaleOrder_Header.SO_Id}=" & SO_Id)
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    ' The mode text goes to the template's @displayMode parameter. The SO_Id
                    ' clause picks one order, with 0 used when no id is given.
                    SiteBrowseReport.SetParameterValue("@displayMode", modevalue)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "Material Return Browse"
                    lblrepotName.Text = "Material Return Browse.rpt"
                    If Not IsNothing(objUrlMessage.GetParam("ProjNo", "")) Then
                        ProjSelect = objUrlMessage.GetParam("ProjNo", "")
                        ' The project parameter is compared with =, so this branch expects a
                        ' single project number.
                        sb.Append("{V_supp_browse.ProjNo}=" & ProjSelect & "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("StoreId", "")) AndAlso objUrlMessage.GetParam("StoreId", "") <> String.Empty AndAlso Convert.ToInt32(objUrlMessage.GetParam("StoreId", "")) > 0 Then
                        StoreNo = Convert.ToInt32(objUrlMessage.GetParam("StoreId", ""))
                        sb.Append(" and {V_supp_browse.Issuing_Store}=" & StoreNo & "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Materialno", "")) AndAlso objUrlMessage.GetParam("Materialno", "") <> String.Empty AndAlso Convert.ToInt32(objUrlMessage.GetParam("Materialno", "")) > 0 Then
                        Materialno = Convert.ToInt32(objUrlMessage.GetParam("Materialno", ""))
                        sb.Append(" and {V_supp_browse.Mat_No}=" & Materialno & "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("SupplierId", "")) AndAlso objUrlMessage.GetParam("SupplierId", "") <> String.Empty AndAlso Convert.ToInt32(objUrlMessage.GetParam("SupplierId", "")) > 0 Then
                        SuppNo = Convert.ToInt32(objUrlMessage.GetParam("SupplierId", ""))
                        sb.Append(" and {V_supp_browse.TaskStoreSuppNo}=" & SuppNo & "")
                    End If
                    Dim FromDt, ToDt As Date
                    ' CDate requires both date parameters. Both bounds are inclusive.
                    FromDt = CDate(objUrlMessage.GetParam("FromDate", ""))
                    ToDt = CDate(objUrlMessage.GetParam("ToDate", ""))
                    sb.Append(" and {V_supp_browse.Issue_Date} >= date(" & FromDt.Year & "," & FromDt.Month & " ," & FromDt.Day & ") ")
                    sb.Append(" and {V_supp_browse.Issue_Date} <= date(" & ToDt.Year & "," & ToDt.Month & " ," & ToDt.Day & ") ")
                    lblrepotName.Text = "Material Return Browse.rpt"

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = (sb.ToString)


                Case "Rejected Material Return"
                    Dim RejectOpt As Integer = 0

                    If Not IsNothing(objUrlMessage.GetParam("ProjNo", "")) Then

                        ' The project, material, contractor and supplier values are each kept only
                        ' when non-empty and greater than 0; otherwise they keep their defaults.
                        If (objUrlMessage.GetParam("ProjNo", "") <> "" And objUrlMessage.GetParam("ProjNo", "") > 0) Then
                            ProjSelect = objUrlMessage.GetParam("ProjNo", "")
                        End If
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("Materialno", "")) Then
                        If (objUrlMessage.GetParam("Materialno", "") <> "" And objUrlMessage.GetParam("Materialno", "") > 0) Then
                            Materialno = objUrlMessage.GetParam("Materialno", "")
                        End If
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("ContractorId", "")) Then
                        If (objUrlMessage.GetParam("ContractorId", "") <> "" And objUrlMessage.GetParam("ContractorId", "") > 0) Then
                            ContNo = objUrlMessage.GetParam("ContractorId", "")
                        End If
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("SupplierId", "")) Then
                        If (objUrlMessage.GetParam("SupplierId", "") <> "" And objUrlMessage.GetParam("SupplierId", "") > 0) Then
                            SuppNo = objUrlMessage.GetParam("SupplierId", "")
                        End If
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("RejectedorRetained", "")) Then
                        RejectOpt = objUrlMessage.GetParam("RejectedorRetained", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("challan_No", "")) Then ' this case has a two challan one is rejected to Contractor.another is rejected to Vendor.
                        ' Here the challan text is compared with "0" as a string, so "10" passes
                        ' while "-5" does not, because '-' sorts before '0'. A missing parameter
                        ' sets "0" and prints the register.
                        If objUrlMessage.GetParam("challan_No", "") <> "" And objUrlMessage.GetParam("challan_No", "") > "0" Then
                            ChallanNo = objUrlMessage.GetParam("challan_No", "")
                        End If
                    Else
                        ChallanNo = "0"
                    End If

                    Dim FromDt, ToDt As Date
                    FromDt = CDate(objUrlMessage.GetParam("FromDate", ""))
                    ToDt = CDate(objUrlMessage.GetParam("ToDate", ""))

                    If ChallanNo = "0" Or ChallanNo = "" Then
                        sb.Append("{Issue.ProjNo} =" & ProjSelect & "")
                        sb.Append(" and {Issue.Issue_Date} >= date(" & FromDt.Year & "," & FromDt.Month & " ," & FromDt.Day & ") ")
                        sb.Append(" and {Issue.Issue_Date} <= date(" & ToDt.Year & "," & ToDt.Month & " ," & ToDt.Day & ") ")
                        If ContNo <> 0 Then
                            ' The contractor filter implies Issue_Type 6 and the supplier filter
                            ' implies Issue_Type 3, so giving both matches nothing.
                            sb.Append(" and {Issue.cont_no} = " & ContNo & " and {Issue.Issue_Type}=6")
                        End If
                        If SuppNo <> 0 Then
                            sb.Append(" and {Issue.taskStoreSuppNo} = " & SuppNo & " and {Issue.Issue_Type}=3")
                        End If

                        If Materialno <> 0 Then
                            sb.Append("  and {Issue.Mat_No} =" & Materialno & "")
                        End If

                        ' RejectedorRetained 0 lists rejected quantities and any other value lists
                        ' retained quantities.
                        If RejectOpt = 0 Then
                            sb.Append("and {Issue.rejected_qty} >0")
                        Else : sb.Append(" and {Issue.retained_qty}  >0")
                        End If
                        lblrepotName.Text = "Reject Material Return.rpt"

                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                        SiteBrowseReport.Load(SiteViewReportName)
                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                    Else
                        ' With a challan number, the slip is selected by that number and the
                        ' project alone, and the date range is not applied.
                        sb.Append("{Issue.challan_no}=" & ChallanNo & "")
                        sb.Append(" And {Issue.ProjNo} =" & ProjSelect & "")
                        lblrepotName.Text = "Rejected material Return Slip.rpt"

                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                        SiteBrowseReport.Load(SiteViewReportName)
                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                    End If

                Case "EwayBillBrowse"
                    Dim FdateIn, TdateIn As Date
                    Dim Ifss As String
                    lblrepotName.Text = "rptEwayBill.rpt"

                    FdateIn = objUrlMessage.GetParam("FromDate", "")
                    TdateIn = objUrlMessage.GetParam("ToDate", "")
                    If Not IsNothing(objUrlMessage.GetParam("IssGRN_Type", "")) Then
                        Ifss = objUrlMessage.GetParam("IssGRN_Type", "")
                        ' The IssGRN_Type text is the leading clause and is inserted unquoted.
                        sb.Append("{Eway_Bill.IssGRN_Type}=" + Ifss + "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("DateFilter", "")) Then
                        DateFilter = objUrlMessage.GetParam("DateFilter", "")
                    End If
                    ' DateFilter holds text compared with 0. Zero filters on the e-way bill date;
                    ' anything else filters on the invoice or challan date.
                    If DateFilter = 0 Then

                        sb.Append(" and {Eway_Bill.EwayBill_Date} >= date(" & FdateIn.Year & "," & FdateIn.Month & " ," & FdateIn.Day & ") ")

                        sb.Append(" and {Eway_Bill.EwayBill_Date} <= date(" & TdateIn.Year & "," & TdateIn.Month & " ," & TdateIn.Day & ") ")
                    Else

                        sb.Append(" and {Eway_Bill.InvoiceChallan_Date} >= date(" & FdateIn.Year & "," & FdateIn.Month & " ," & FdateIn.Day & ") ")

                        sb.Append(" and {Eway_Bill.InvoiceChallan_Date} <= date(" & TdateIn.Year & "," & TdateIn.Month & " ," & TdateIn.Day & ") ")
                    End If


                    If Not IsNothing(objUrlMessage.GetParam("EWayBill_Id", "")) Then
                        EWayBill_Id = objUrlMessage.GetParam("EWayBill_Id", "")
                        ' An EWayBill_Id greater than 0 narrows the output to one bill. Otherwise
                        ' the range lists all bills in it.
                        If EWayBill_Id > 0 Then
                            sb.Append(" and {Eway_Bill.EWayBill_Id}=" & EWayBill_Id & "")
                        End If
                    End If
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)

                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()


                Case "MB"
                    If Not IsNothing(objUrlMessage.GetParam("MbId", "")) Then
                        MbId = objUrlMessage.GetParam("MbId", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Mode", "")) Then
                        ModeType = objUrlMessage.GetParam("Mode", "").ToString()

                    End If
                    If Not IsNothing(objUrlMessage.GetParam("TaskNo", "")) Then
                        TaskNo = objUrlMessage.GetParam("TaskNo", "").ToString()

                    End If

                    If Not IsNothing(objUrlMessage.GetParam("Dpr_SrId", "")) Then
                        Dpr_SrId = objUrlMessage.GetParam("Dpr_SrId", "").ToString()

                    End If
                    ' Mode 3 prints the DPR measurement for one task and DPR. Modes 1 and 2 print
                    ' the steel layout for the listed tasks. Any other mode sets no template name,
                    ' and the label's current text is used.
                    If ModeType = 3 Then
                        sb.Append(" {DPR_MB.Task_No} = " & TaskNo & "")
                        sb.Append(" and {DPR_Detail.DPR_SrID}=" & Dpr_SrId & "")
                        lblrepotName.Text = "DPR_MB.Rpt"
                    ElseIf ModeType = 1 Or ModeType = 2 Then
                        sb.Append(" {MB_Record.Task_No} In [" + MbId + "] ")
                        lblrepotName.Text = "WC_Steel_MB.Rpt"

                    End If
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())


                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "MB_Steel"
                    If Not IsNothing(objUrlMessage.GetParam("MbId", "")) Then
                        MbId = objUrlMessage.GetParam("MbId", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Mode", "")) Then
                        ModeType = objUrlMessage.GetParam("Mode", "").ToString()

                    End If
                    If Not IsNothing(objUrlMessage.GetParam("TaskNo", "")) Then
                        TaskNo = objUrlMessage.GetParam("TaskNo", "").ToString()

                    End If

                    If Not IsNothing(objUrlMessage.GetParam("Dpr_SrId", "")) Then
                        Dpr_SrId = objUrlMessage.GetParam("Dpr_SrId", "").ToString()

                    End If
                    ' Only mode 3 sets ReportName. In every other mode the name stays Nothing, and
                    ' that value is passed to ReportCall.
                    If ModeType = 3 Then
                        sb.Append("{DPR_MB.MB_Id} In [" + MbId + "] ")
                        ReportName = "DPR_Steel_MB.Rpt"

                    End If
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, ReportName, objUrlMessage.GetParam("GUID", "").ToString())

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(ReportName & ".rpt Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()


                ' The key ends in a space, so the calling page must send ReportFor with that
                ' trailing space for this branch to run.
                Case "Issue Requst Slip Browse "
                    Dim FromDt, ToDt As Date
                    Dim CheckISrs As Integer
                    Dim Mode As Integer

                    FromDt = CDate(objUrlMessage.GetParam("FromDate", ""))
                    ToDt = CDate(objUrlMessage.GetParam("ToDate", ""))
                    MatCatno = 0
                    Materialno = 0
                    Mode = 0
                    CheckISrs = 0

                    If Not IsNothing(objUrlMessage.GetParam("ReqiSlipNo", "")) AndAlso objUrlMessage.GetParam("ReqiSlipNo", "") <> String.Empty Then
                        CheckISrs = Convert.ToInt32(objUrlMessage.GetParam("ReqiSlipNo", ""))

                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Mode", "")) Then
                        Mode = objUrlMessage.GetParam("Mode", "")
                    End If
                    If Not IsNothing(objUrlMessage.GetParam("Projectno", "")) Then
                        ProjSelect = objUrlMessage.GetParam("Projectno", "")
                        ' Mode 1 treats the project parameter as a list, and any other mode as a
                        ' single number. Mode 1 also enables the tree filter further down.
                        If Mode = 1 Then
                            sb.Append(" {Issue_ReqSlip.ProjNo} in [ " + ProjSelect + "]")
                        Else
                            sb.Append(" {Issue_ReqSlip.ProjNo} =" & ProjSelect & "")
                        End If

                    End If
                    If Not IsNothing(objUrlMessage.GetParam("FromDate", "")) Then
                        Fdate = objUrlMessage.GetParam("FromDate", "")

                    End If
                    If Not IsNothing(objUrlMessage.GetParam("ToDate", "")) Then
                        Todate = objUrlMessage.GetParam("ToDate", "")

                    End If

                    ' A positive slip number prints one issue request slip. Otherwise the register
                    ' is printed with the optional filters.
                    If CheckISrs > 0 Then

                        lblrepotName.Text = "IssueReqSlip.rpt"


                        sb.Append(" and  {Issue_ReqSlip.IssueReqSlip_No} =" & CheckISrs & "")
                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & ".rpt Not Found")
                        End If
                        SiteBrowseReport.Load(SiteViewReportName)
                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                    Else

                        lblrepotName.Text = "IssueReqSlipRegister.rpt"

                        If Not IsNothing(objUrlMessage.GetParam("ProjectName", "")) Then
                            ProjectName = objUrlMessage.GetParam("ProjectName", "")

                        End If

                        If Not IsNothing(objUrlMessage.GetParam("Materialno", "")) AndAlso objUrlMessage.GetParam("Materialno", "") <> String.Empty Then
                            Materialno = Convert.ToInt32(objUrlMessage.GetParam("Materialno", ""))
                            If Materialno <> 0 Then
                                sb.Append(" and {Issue_ReqSlip.Mat_No}=" & Materialno & "")
                            End If
                        End If

                        If Not IsNothing(objUrlMessage.GetParam("MatCat", "")) AndAlso objUrlMessage.GetParam("MatCat", "") <> String.Empty Then
                            MatCatno = Convert.ToInt32(objUrlMessage.GetParam("MatCat", ""))
                            If MatCatno <> 0 Then
                                sb.Append(" and {Material_Lib.MCat1_Id}=" & MatCatno & "")
                            End If
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("IssueSoreId", "")) AndAlso objUrlMessage.GetParam("IssueSoreId", "") <> String.Empty Then
                            StoreNo = Convert.ToInt32(objUrlMessage.GetParam("IssueSoreId", ""))
                            If StoreNo <> 0 Then
                                sb.Append(" and {Issue_ReqSlip.IssRequest_Store}=" & StoreNo & "")
                            End If
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("TreeId", "")) AndAlso objUrlMessage.GetParam("TreeId", "") <> String.Empty Then
                            WBSFilter_TreeId = objUrlMessage.GetParam("TreeId", "")
                            If Mode = 1 Then
                                sb.Append("and {TASK.Tree_Id} like '" & Replace(WBSFilter_TreeId, "'", "''") & "*'")
                            End If

                        End If
                        If Not IsNothing(objUrlMessage.GetParam("IssueType", "")) AndAlso objUrlMessage.GetParam("IssueType", "") <> String.Empty Then
                            IssueType = Convert.ToInt32(objUrlMessage.GetParam("IssueType", ""))

                        End If
                        If Not IsNothing(objUrlMessage.GetParam("Status", "")) AndAlso objUrlMessage.GetParam("Status", "") <> String.Empty Then
                            StatusId = objUrlMessage.GetParam("Status", "")
                            ' StatusId text is compared numerically. Status 1 keeps open issues.
                            ' Status 2 adds that the good quantity does not exceed the issued
                            ' quantity. Statuses 3 and 4 match Issue.Status 1 and 2.
                            If StatusId = 1 Then
                                sb.Append("and {Issue.Status} = 0")
                            End If

                            If StatusId = 2 Then
                                sb.Append("and {Issue.Good_Qty} <= {V_IssueReqSlipIssueQty.IssueQty}")
                                sb.Append("and {Issue.Status} = 0")
                            End If
                            If StatusId = 3 Then
                                sb.Append(" and {Issue.Status}=1")
                            End If
                            If StatusId = 4 Then
                                sb.Append(" and {Issue.Status}=2")
                            End If
                        End If

                        SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                        If File.Exists(SiteViewReportName) = False Then
                            Throw New System.IO.IOException(lblrepotName.Text & ".rpt Not Found")
                        End If
                        SiteBrowseReport.Load(SiteViewReportName)
                        SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                        SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(Fdate, "dd/MM/yyyy") & "'"
                        SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(Todate, "dd/MM/yyyy") & "'"

                    End If

                Case "IssueConsumptionBrowse"
                    Dim FDateIn, TDateIn As Date
                    Dim slipNo As Integer
                    Dim chkInTrans As Integer
                    Dim isprintMatWise As Integer

                    ' Both dates are required here, because CDate throws on a missing or invalid
                    ' value.
                    FDateIn = CDate(objUrlMessage.GetParam("FromDate", ""))

                    TDateIn = CDate(objUrlMessage.GetParam("ToDate", ""))

                    MatCatno = 0
                    Materialno = 0
                    slipNo = 0

                    If Not IsNothing(objUrlMessage.GetParam("ChallanNo", "")) Then
                        ChallanNo = objUrlMessage.GetParam("ChallanNo", "")
                    End If

                    If Not IsNothing(objUrlMessage.GetParam("Projectno", "")) Then
                        ProjSelect = objUrlMessage.GetParam("Projectno", "")

                        sb.Append(" {Issue.ProjNo} =" & ProjSelect & "")
                    End If

                    ' The range clause always follows the project clause. Year, Month and Day are
                    ' the VB helper functions, so this form has no extra spaces.
                    sb.Append("and {Issue.Issue_Date} in date(" & Year(FDateIn) & "," & Month(FDateIn) & "," & Day(FDateIn) & ") to date(" & Year(TDateIn) & "," & Month(TDateIn) & "," & Day(TDateIn) & ")")
                    If Val(ChallanNo) = 0 Then
                        If Not IsNothing(objUrlMessage.GetParam("Cont_No", "")) AndAlso objUrlMessage.GetParam("Cont_No", "") <> String.Empty Then
                            ContNo = Convert.ToInt32(objUrlMessage.GetParam("Cont_No", ""))
                            If ContNo <> 0 Then
                                sb.Append(" and {Issue.Cont_No}=" & ContNo & "")
                            End If
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("IssueSoreId", "")) AndAlso objUrlMessage.GetParam("IssueSoreId", "") <> String.Empty Then
                            StoreNo = Convert.ToInt32(objUrlMessage.GetParam("IssueSoreId", ""))
                            If StoreNo <> 0 Then
                                sb.Append(" and {Issue.Issuing_Store}=" & StoreNo & "")
                            End If
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("Materialno", "")) AndAlso objUrlMessage.GetParam("Materialno", "") <> String.Empty Then
                            Materialno = Convert.ToInt32(objUrlMessage.GetParam("Materialno", ""))
                            If Materialno <> 0 Then
                                sb.Append(" and {Issue.Mat_No}=" & Materialno & "")
                            End If
                        End If
                        If Not IsNothing(objUrlMessage.GetParam("IssueType", "")) AndAlso objUrlMessage.GetParam("IssueType", "") <> String.Empty Then
                            IssueType = Convert.ToInt32(objUrlMessage.GetParam("IssueType", ""))
                            sb.Append(" and {Issue.Issue_Type}=" & IssueType & "")

                        End If
                        If Not IsNothing(objUrlMessage.GetParam("TaskStoreSuppNo", "")) AndAlso objUrlMessage.GetParam("TaskStoreSuppNo", "") <> String.Empty Then
                            SuppNo = Convert.ToInt32(objUrlMessage.GetParam("TaskStoreSuppNo", ""))
                            ' The supplier clause repeats Issue_Type using IssueType. When no
                            ' IssueType was given, that value is 0.
                            sb.Append(" and {Issue.TaskStoreSuppNo}=" & SuppNo & " and {Issue.Issue_Type}=" & IssueType & "")

                        End If

                        If Not IsNothing(objUrlMessage.GetParam("MatCat", "")) AndAlso objUrlMessage.GetParam("MatCat", "") <> String.Empty Then
                            MatCatno = Convert.ToInt32(objUrlMessage.GetParam("MatCat", ""))
                            If MatCatno <> 0 Then
                                sb.Append(" and {Material_Lib.MCat1_Id}=" & MatCatno & "")
                            End If
                        End If


                        If Not IsNothing(objUrlMessage.GetParam("TreeId", "")) AndAlso objUrlMessage.GetParam("TreeId", "") <> String.Empty Then
                            WBSFilter_TreeId = objUrlMessage.GetParam("TreeId", "")

                            sb.Append("and {TASK.Tree_Id} like '" & Replace(WBSFilter_TreeId, "'", "''") & "*'")
                        End If


                        chkInTrans = 0
                        If Not IsNothing(objUrlMessage.GetParam("chkIntrans", "")) AndAlso objUrlMessage.GetParam("chkIntrans", "") <> String.Empty Then
                            chkInTrans = Convert.ToInt32(objUrlMessage.GetParam("chkIntrans", ""))

                        End If
                        isprintMatWise = 0
                        If Not IsNothing(objUrlMessage.GetParam("isPrintMatWise", "")) AndAlso objUrlMessage.GetParam("isPrintMatWise", "") <> String.Empty Then
                            isprintMatWise = Convert.ToInt32(objUrlMessage.GetParam("isPrintMatWise", ""))

                        End If

                        ' With chkIntrans 1 the in-transit layout wins over the item-wise choice.
                        ' A nonzero challan number prints the consumption slip for that challan
                        ' instead.
                        If chkInTrans = 1 Then
                            lblrepotName.Text = "IssueInTransit.rpt"
                        Else
                            If isprintMatWise = 1 Then
                                lblrepotName.Text = "MatConsumeRegisteritemwise.rpt"
                            Else
                                lblrepotName.Text = "MatConsumeRegister.rpt"
                            End If
                        End If
                    Else
                        sb.Append(" and {Issue.challan_No}=" & ChallanNo & "")
                        lblrepotName.Text = "MatConsumeSlip.rpt"
                    End If

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())

                    If File.Exists(SiteViewReportName) = False Then

                        Throw New System.IO.IOException(lblrepotName.Text & ".rpt Not Found")

                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                    ' The headings always use the two dates parsed above, whichever layout was
                    ' chosen.
                    SiteBrowseReport.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(FDateIn, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(TDateIn, "dd/MM/yyyy") & "'"

                Case "Requisition_Slip"

                    If objUrlMessage.GetParam("RequiSitionId", "") <> "" Then
                        RequiSitionId = objUrlMessage.GetParam("RequiSitionId", "")
                        ' RequiSitionId is a list text, so several requisitions can be printed
                        ' together. With no ids the formula stays empty.
                        sb.Append("{Requisition_Header.ReqH_id} In [" + RequiSitionId + "]")

                    End If
                    lblrepotName.Text = "ReqWorkFlow.rpt"
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()


                Case "Stock_Browse"

                    WBSFilter_TreeId = ""
                    ' With the tree id forced to an empty string, the clause is like '*' and
                    ' matches every material. It gives the formula a first clause so that the
                    ' optional project and store filters can begin with "and".
                    sb.Append("{Material_Lib.tree_id} Like'" & WBSFilter_TreeId & "*'")

                    If objUrlMessage.GetParam("ProjNo", "") <> "" Then
                        ProjSelect = objUrlMessage.GetParam("ProjNo", "")
                        sb.Append("and {Store.Project_Id} In [" + ProjSelect + "]")
                    End If
                    If objUrlMessage.GetParam("StoreId", "") <> "" Then
                        whr = objUrlMessage.GetParam("StoreId", "")
                        sb.Append("and {Store.StoreId} In [" + whr + "]")

                    End If
                    lblrepotName.Text = "store_status.rpt"
                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "DPR Summary"
                    Dim FromDt, ToDt As Date
                    Dim DPRID As Integer
                    FromDt = CDate(objUrlMessage.GetParam("FromDate", ""))
                    ToDt = CDate(objUrlMessage.GetParam("ToDate", ""))

                    If objUrlMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ProjNo", 0)) > 0 Then
                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", 0))
                        ' The project and DPR clauses are optional. The inclusive DPR date range
                        ' is always added.
                        sb.Append("{DPR_Header.proj_no}=" & ProjNo & "")
                    End If
                    If objUrlMessage.GetParam("DPRID", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("DPRID", 0)) > 0 Then
                        DPRID = Convert.ToInt32(objUrlMessage.GetParam("DPRID", 0))
                        sb.Append("and {DPR_Header.DPR_SrID}=" & DPRID & "")
                    End If

                    sb.Append(" and {DPR_Header.DPR_Date} >= date(" & FromDt.Year & "," & FromDt.Month & " ," & FromDt.Day & ") ")

                    sb.Append(" and {DPR_Header.DPR_Date} <= date(" & ToDt.Year & "," & ToDt.Month & " ," & ToDt.Day & ") ")

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "DPR_Summary.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "DPR_Summary.rpt"

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()

                Case "DPR CUMMULATIVE"

                    Dim FromDt, ToDt As Date
                    FromDt = CDate(objUrlMessage.GetParam("FromDate", ""))
                    ToDt = CDate(objUrlMessage.GetParam("ToDate", ""))

                    ' Only the project filter is applied; the two dates are parsed but play no
                    ' part in the formula.
                    If objUrlMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ProjNo", 0)) > 0 Then
                        ProjNo = Convert.ToInt32(objUrlMessage.GetParam("ProjNo", 0))
                        sb.Append("{DPR_Header.proj_no}=" & ProjNo & "")
                    End If

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, "DPR_CUMMULATIVE.rpt", objUrlMessage.GetParam("GUID", "").ToString())
                    lblrepotName.Text = "DPR_CUMMULATIVE.rpt"

                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If

                    SiteBrowseReport.Load(SiteViewReportName)
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()
                Case "GatePassBrowse"
                    Dim Ic_ID As Integer
                    Dim ProjectIds As Integer
                    Dim FromDt, ToDt As Date
                    If objUrlMessage.GetParam("Ic_ID", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("Ic_ID", 0)) > 0 Then
                        Ic_ID = Convert.ToInt32(objUrlMessage.GetParam("Ic_ID", 0))
                    End If

                    ' With no positive Ic_ID, the register is printed over an inclusive date range
                    ' with optional filters. A positive Ic_ID prints that single challan, and the
                    ' dates are left unset.
                    If Ic_ID = 0 Then
                        FromDt = CDate(objUrlMessage.GetParam("FromDate", ""))
                        ToDt = CDate(objUrlMessage.GetParam("ToDate", ""))
                        lblrepotName.Text = "rptInternalChallan.rpt"
                        If objUrlMessage.GetParam("ProjectIds", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("ProjectIds", 0)) > 0 Then
                            ProjectIds = Convert.ToInt32(objUrlMessage.GetParam("ProjectIds", 0))
                            If ProjectIds > 0 Then
                                sb.Append("{Internal_Challan.Project_Id}=" & ProjectIds & "")
                            Else
                                sb.Append("{Internal_Challan.Project_Id} <> 0")
                            End If
                        End If
                        If objUrlMessage.GetParam("SupplierId", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("SupplierId", 0)) > 0 Then
                            SuppNo = Convert.ToInt32(objUrlMessage.GetParam("SupplierId", 0))
                            If SuppNo <> 0 Then
                                sb.Append(" and {supplier.suppno}=" & SuppNo & "")
                            End If
                        End If

                        Dim GateNoInMade As Integer
                        If objUrlMessage.GetParam("Gate_NoIn", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("Gate_NoIn", 0)) > 0 Then
                            GateNoInMade = Convert.ToInt32(objUrlMessage.GetParam("Gate_NoIn", 0))
                            If GateNoInMade <> 0 Then
                                sb.Append("and {Internal_Challan.Gate_No_In}=" & GateNoInMade & "")
                            End If
                        End If

                        Dim ICTypeId As Integer
                        If objUrlMessage.GetParam("IC_Type_Id", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("IC_Type_Id", 0)) > 0 Then
                            ICTypeId = Convert.ToInt32(objUrlMessage.GetParam("IC_Type_Id", 0))
                            If ICTypeId <> 0 Then
                                sb.Append("and {Internal_Challan.IC_Type_Id}=" & ICTypeId & "")
                            End If
                        End If

                        Dim GateNoOutMade As Integer
                        If objUrlMessage.GetParam("Gate_NoOut", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("Gate_NoOut", 0)) > 0 Then
                            GateNoOutMade = Convert.ToInt32(objUrlMessage.GetParam("Gate_NoOut", 0))
                            If GateNoOutMade <> 0 Then
                                sb.Append("and {Internal_Challan.Gate_No_out}=" & GateNoOutMade & "")
                            End If
                        End If

                        Dim PendingCheckOut As Integer
                        If objUrlMessage.GetParam("Pending_CheckOut", "") <> "" AndAlso Convert.ToInt32(objUrlMessage.GetParam("Pending_CheckOut", 0)) > 0 Then
                            PendingCheckOut = Convert.ToInt32(objUrlMessage.GetParam("Pending_CheckOut", 0))
                            If PendingCheckOut <> 0 Then
                                ' Pending_CheckOut adds a filter for challans whose outgoing gate
                                ' number is still 0.
                                sb.Append("and {Internal_Challan.Gate_No_Out}=" & 0 & "")
                            End If
                        End If
                        sb.Append(" and {Internal_Challan.IC_Date} >= date(" & FromDt.Year & "," & FromDt.Month & " ," & FromDt.Day & ") ")
                        sb.Append(" and {Internal_Challan.IC_Date} <= date(" & ToDt.Year & "," & ToDt.Month & " ," & ToDt.Day & ") ")

                    Else
                        lblrepotName.Text = "Internalchallan.rpt"
                        sb.Append(" {Internal_Challan.IC_Id}=" & Ic_ID & "")
                    End If

                    SiteViewReportName = Services.ReportCall(EnumSetting.ReportType.SiteView, lblrepotName.Text, objUrlMessage.GetParam("GUID", "").ToString())
                    If File.Exists(SiteViewReportName) = False Then
                        Throw New System.IO.IOException(lblrepotName.Text & " Not Found")
                    End If
                    SiteBrowseReport.Load(SiteViewReportName)
                    ' On the single-challan path FromDt and ToDt were never assigned, so these
                    ' headings show Date.MinValue.
                    SiteBrowseReport.DataDefinition.FormulaFields("fromdate").Text = "'" & Format(FromDt, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.DataDefinition.FormulaFields("todate").Text = "'" & Format(ToDt, "dd/MM/yyyy") & "'"
                    SiteBrowseReport.RecordSelectionFormula = sb.ToString()
            End Select


        End If


        ' The loaded document is kept in Session under the same key that the early FileNameId 2
        ' path uses, then handed to ShowReport for display.
        Session("HighriseSiteReportDocument") = SiteBrowseReport
        Call ShowReport(SiteBrowseReport)

    End Sub
#End Region

End Class
