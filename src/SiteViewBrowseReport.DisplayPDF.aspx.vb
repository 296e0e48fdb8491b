Option Explicit On
Imports DboUser
Imports boSITE_ReportType
Imports adminDb
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.HtmlControls.HtmlControl
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.HttpServerUtility
Imports System.Web.Configuration
Imports System.Collections.Specialized
Imports System.Web.HttpContext
Imports System.Text
Imports System.IO
Imports System.IO.File
Imports ClsPdfWatermark
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports BL

Partial Public Class SiteViewBrowseReport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the parameter set for one site browse report, chosen by the ReportFor request value,
    ''' and picks the matching XML report definition file name. It then hands both to GeneratePDF
    ''' and returns that response. The method is Shared, so it reaches the request only through
    ''' HttpContext.Current and the URLMessage it creates, and it must run on a thread where that
    ''' context is set. Conversion errors raised inside the Select Case reach the caller. Failures
    ''' while locating the files or rendering come back as a response with IsSuccess False.
    ''' </summary>
    Private Shared Function DisplayPDF(PageIndex As Integer, xmlrootdirectoryname As String) As ExportExcelResponse
        'variables
        Dim LobjURLMessage As New URLMessage
        Dim procName As String
        Dim xmlFilePath As String = ""
        ' TmpFileName starts empty and is set only where a branch adds its procedure. When
        ' ReportFor matches no case, or a sub-choice adds nothing, the empty name goes on to
        ' Services.ReportCall. The error message then ends with nothing after the arrow.
        Dim TmpFileName As String = ""
        Dim query As String
        Dim Lstrfilter1 As String

        Dim ReportFor As String
        Dim WithSPFRM As Boolean
        Dim Challan_Date, GRN_Date, EntryToDate As DateTime
        Dim vEntryToDate As DateTime


        Dim Challan_No, Uconrite1, ContName, Status, maincathd, ExeBy, vWTaskId As String
        Dim vFDate, vTDate As DateTime
        Dim vStoreno As Integer
        Dim LstrUser_Name As String
        Dim LstrCom_Name As String
        Dim GRN_Id As Integer
        Dim Grn_Type As Integer
        Dim contno As Integer
        Dim mcat1_id As Integer
        Dim UnBilled As Boolean
        Dim Retained As Boolean
        Dim Rejected As Boolean
        Dim Billed, Approved, UnApproved As Boolean
        Dim GUID As Integer
        Dim Deleted As Boolean
        Dim Excluded As Boolean
        Dim SuppWise As Boolean
        Dim maincatno As Integer
        Dim matno As Integer
        Dim SuppOrStoreNo As Integer
        Dim ReceivingStoreNo As Integer
        Dim IssuingStoreNo As Integer
        Dim ProjNo As String = ""
        Dim ProjNoIn As Integer
        Dim ProjectName, ReqNO As String
        Dim TmpStoreNo As String
        Dim opt As Integer
        Dim GRN_Status As String = ""
        Dim username As String = HttpContext.Current.Session("username")
        Dim Tree_id As String
        Dim MaterialCatName, MaterialName As String
        Dim LstrHost_Name As String = ""
        Dim LstrGRNTreeNodes As String = ""
        Dim WBSFilter_Treename As String
        Dim Desc_ As String
        ' GUID starts at 0, so a branch that never reads it passes 0 wherever it adds @GUID. The
        ' requisition slip and material return branches are examples. The value is also always
        ' handed to Services.ReportCall after the Select.
        GUID = 0
        ' Params is one ListDictionary that holds the procedure name under the plain key SPName
        ' and the procedure arguments under keys starting with @. ListDictionary.Add throws
        ' ArgumentException on a repeated key, so each key may be added only once per request.
        ' Keys are compared exactly, so a key with trailing spaces such as "@ToDate  " is a
        ' different entry from "@ToDate".
        Dim Params As New ListDictionary
        Dim NavURL As New StringBuilder
        ' The Select Case matches this text against the case labels as whole strings. A value that
        ' matches no label adds no parameters and leaves TmpFileName empty. Some labels contain
        ' spaces, and one ends with a space.
        ReportFor = LobjURLMessage.GetParam("ReportFor", "").ToString
        ' Visual Basic identifiers are case-insensitive, so GRN_Type here and Grn_Type below are
        ' the same Integer variable. It starts at 0, and only the GRN_Browse and WC_Browse
        ' branches change it.
        GRN_Type = 0
        Select Case ReportFor
            Case "GRN_Browse"

                ' Most reads in this branch use the same two-step guard: skip when GetParam
                ' returns Nothing, then skip when it returns an empty string. The second check
                ' matters for Integer, Boolean and DateTime targets, because implicit conversion
                ' of "" to those types throws InvalidCastException. A skipped value keeps its
                ' type's default: 0, False, DateTime.MinValue, or Nothing for strings.
                If IsNothing(LobjURLMessage.GetParam("ProjNo", "")) = False Then
                    If LobjURLMessage.GetParam("ProjNo", "") <> "" Then
                        ProjNo = LobjURLMessage.GetParam("ProjNo", "")
                    End If
                End If
                ' Challan_No ends in one of three states. It is "0" when GetParam returns Nothing,
                ' the URL-decoded text when the value is non-empty, and Nothing when the value is
                ' an empty string. UrlDecode turns, for example, "A%2F12" into "A/12". The check
                ' before the procedure set-up treats Nothing and "" alike, so both Nothing and "0"
                ' mean no challan number.
                If Not IsNothing(LobjURLMessage.GetParam("challan_No", "")) Then
                    If (LobjURLMessage.GetParam("challan_No", "")) <> "" Then
                        Challan_No = HttpContext.Current.Server.UrlDecode((LobjURLMessage.GetParam("challan_No", "")))
                    End If
                Else
                    Challan_No = "0"
                End If

                ' GRN_Date and Challan_Date are DateTime variables, so non-empty text is converted
                ' with the current culture's date rules. Text that does not parse throws
                ' InvalidCastException here, outside the Try block.
                If IsNothing(LobjURLMessage.GetParam("GRN_Date", "")) = False Then
                    If LobjURLMessage.GetParam("GRN_Date", "") <> "" Then
                        GRN_Date = LobjURLMessage.GetParam("GRN_Date", "")
                    End If
                End If

                If IsNothing(LobjURLMessage.GetParam("Challan_Date", "")) = False Then
                    If LobjURLMessage.GetParam("Challan_Date", "") <> "" Then
                        Challan_Date = LobjURLMessage.GetParam("Challan_Date", "")
                    End If
                End If

                If IsNothing(LobjURLMessage.GetParam("GrnStatus", "")) = False Then
                    If LobjURLMessage.GetParam("GrnStatus", "") <> "" Then
                        GRN_Status = LobjURLMessage.GetParam("GrnStatus", "")
                    End If
                End If

                ' GRN_Type and GRNType both feed Grn_Type. GRNType is read later, so it wins when
                ' both are present: GRN_Type=1 with GRNType=2 leaves 2, which is passed as
                ' @Dbc_Type.
                If IsNothing(LobjURLMessage.GetParam("GRN_Type", "")) = False Then
                    If LobjURLMessage.GetParam("GRN_Type", "") <> "" Then
                        Grn_Type = LobjURLMessage.GetParam("GRN_Type", "")
                    End If
                End If

                ' SuppOrStoreNo is set here and can be overwritten by the SupplierId read further
                ' down. If SuppOrStoreNo=3 and SupplierId=8 are both sent, @SupplierId receives 8.
                If IsNothing(LobjURLMessage.GetParam("SuppOrStoreNo", "")) = False Then
                    If LobjURLMessage.GetParam("SuppOrStoreNo", "") <> "" Then
                        SuppOrStoreNo = LobjURLMessage.GetParam("SuppOrStoreNo", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("GRNType", "")) = False Then
                    If LobjURLMessage.GetParam("GRNType", "") <> "" Then
                        Grn_Type = LobjURLMessage.GetParam("GRNType", "")
                    End If
                End If

                If IsNothing(LobjURLMessage.GetParam("Deleted", "")) = False Then
                    If LobjURLMessage.GetParam("Deleted", "") <> "" Then
                        Deleted = LobjURLMessage.GetParam("Deleted", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Excluded", "")) = False Then
                    If LobjURLMessage.GetParam("Excluded", "") <> "" Then
                        Excluded = LobjURLMessage.GetParam("Excluded", "")
                    End If
                End If
                ' ChallanNo is assigned without URL decoding. When non-empty it replaces whatever
                ' challan_No produced above, and it decides whether the procedure is set up.
                If IsNothing(LobjURLMessage.GetParam("ChallanNo", "")) = False Then
                    If LobjURLMessage.GetParam("ChallanNo", "") <> "" Then
                        Challan_No = LobjURLMessage.GetParam("ChallanNo", "")
                    End If
                End If
                ' maincathd is a String, so the category number reaches @Mcat1_Id as text, exactly
                ' as received.
                If IsNothing(LobjURLMessage.GetParam("MatCatNo", "")) = False Then
                    If LobjURLMessage.GetParam("MatCatNo", "") <> "" Then
                        maincathd = LobjURLMessage.GetParam("MatCatNo", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("MatCatName", "")) = False Then
                    If LobjURLMessage.GetParam("MatCatName", "") <> "" Then
                        MaterialCatName = LobjURLMessage.GetParam("MatCatName", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("SuppWise", "")) = False Then
                    If LobjURLMessage.GetParam("SuppWise", "") <> "" Then
                        ' SuppWise becomes a Boolean through Visual Basic's string conversion.
                        ' "True" and "False" convert, and so does numeric text, where "0" is False
                        ' and any other number is True. This flag later selects the supplier-wise
                        ' or the item-wise procedure.
                        SuppWise = LobjURLMessage.GetParam("SuppWise", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Retained", "")) = False Then
                    If LobjURLMessage.GetParam("Retained", "") <> "" Then
                        Retained = LobjURLMessage.GetParam("Retained", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Rejected", "")) = False Then
                    If LobjURLMessage.GetParam("Rejected", "") <> "" Then
                        Rejected = LobjURLMessage.GetParam("Rejected", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("ContName", "")) = False Then
                    If LobjURLMessage.GetParam("ContName", "") <> "" Then
                        ContName = LobjURLMessage.GetParam("ContName", "")
                    End If
                End If
                ' Contno fills contno, which is passed as @ContractorId. Empty text leaves it at
                ' 0.
                If IsNothing(LobjURLMessage.GetParam("Contno", "")) = False Then
                    If LobjURLMessage.GetParam("Contno", "") <> "" Then
                        contno = LobjURLMessage.GetParam("Contno", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("SupplierId", "")) = False Then
                    If LobjURLMessage.GetParam("SupplierId", "") <> "" Then
                        SuppOrStoreNo = LobjURLMessage.GetParam("SupplierId", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("SupplierName", "")) = False Then
                    If LobjURLMessage.GetParam("SupplierName", "") <> "" Then
                        ExeBy = LobjURLMessage.GetParam("SupplierName", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("UnBilled", "")) = False Then
                    If LobjURLMessage.GetParam("UnBilled", "") <> "" Then
                        UnBilled = LobjURLMessage.GetParam("UnBilled", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("MaterialName", "")) = False Then
                    If LobjURLMessage.GetParam("MaterialName", "") <> "" Then
                        MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Materialno", "")) = False Then
                    If LobjURLMessage.GetParam("Materialno", "") <> "" Then
                        matno = LobjURLMessage.GetParam("Materialno", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("ReceivingStoreNo", "")) = False Then
                    If LobjURLMessage.GetParam("ReceivingStoreNo", "") <> "" Then
                        ReceivingStoreNo = LobjURLMessage.GetParam("ReceivingStoreNo", "")
                    End If
                End If
                ' IssuingStoreNo is stored in vStoreno, and vStoreno is what the procedure
                ' receives as @Issuing_Store. ReceivingStoreNo separately feeds @Receiving_store1.
                If IsNothing(LobjURLMessage.GetParam("IssuingStoreNo", "")) = False Then
                    If LobjURLMessage.GetParam("IssuingStoreNo", "") <> "" Then
                        vStoreno = LobjURLMessage.GetParam("IssuingStoreNo", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("MaterialName", "")) = False Then
                    If LobjURLMessage.GetParam("MaterialName", "") <> "" Then
                        MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                    End If
                End If
                ' Projectno is read after ProjNo, so when both are present Projectno decides
                ' @Project_Id. For example, ProjNo=5 and Projectno=7 passes "7". ProjNo stays a
                ' String, so the value passes as text.
                If IsNothing(LobjURLMessage.GetParam("Projectno", "")) = False Then
                    If LobjURLMessage.GetParam("Projectno", "") <> "" Then
                        ProjNo = LobjURLMessage.GetParam("Projectno", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("ProjectName", "")) = False Then
                    If LobjURLMessage.GetParam("ProjectName", "") <> "" Then
                        ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                    End If
                End If
                Dim Dateselection As Integer
                Dim TmpChallanFromdate, TmpChallanToDate, TmpEntryFromdate, TmpEntryToDate, TmpFromdate, TmpToDate As String
                ' Dateselection keeps 0 when DateSelection is absent or empty. The plain
                ' FromDate/ToDate pair is therefore the default date filter.
                If IsNothing(LobjURLMessage.GetParam("DateSelection", "")) = False Then
                    If LobjURLMessage.GetParam("DateSelection", "") <> "" Then
                        Dateselection = LobjURLMessage.GetParam("DateSelection", "")
                    End If
                End If

                ' Only one pair of date strings gets values: 0 picks FromDate/ToDate, 1 picks the
                ' entry dates, and any other number picks the challan dates. The other pairs end
                ' as Nothing and reach the procedure as Nothing. TmpFromdate and TmpToDate are
                ' assigned only in the 0 case, and unassigned local strings are Nothing.
                If Dateselection = 0 Then
                    If IsNothing(LobjURLMessage.GetParam("FromDate", "")) = False Then
                        If LobjURLMessage.GetParam("FromDate", "") <> "" Then
                            TmpFromdate = (LobjURLMessage.GetParam("FromDate", ""))
                            ' Convert.ToDateTime parses the text with the current culture, and the
                            ' custom format rewrites it year first: 5 March 2024 becomes
                            ' "2024/03/05". In .NET custom formats "/" stands for the culture's
                            ' date separator, so under a culture that uses "-" the result is
                            ' "2024-03-05". Unparseable text throws FormatException before the Try
                            ' block.
                            TmpFromdate = Convert.ToDateTime(TmpFromdate).ToString("yyyy/MM/dd")
                        End If
                    End If

                    If IsNothing(LobjURLMessage.GetParam("ToDate", "")) = False Then
                        If LobjURLMessage.GetParam("ToDate", "") <> "" Then
                            TmpToDate = (LobjURLMessage.GetParam("ToDate", ""))
                            TmpToDate = Convert.ToDateTime(TmpToDate).ToString("yyyy/MM/dd")

                        End If
                    End If
                    ' Clearing the entry and challan strings keeps the procedure from receiving
                    ' more than one active date range.
                    TmpEntryFromdate = Nothing
                    TmpEntryToDate = Nothing
                    TmpChallanFromdate = Nothing
                    TmpChallanToDate = Nothing
                ElseIf Dateselection = 1 Then

                    If IsNothing(LobjURLMessage.GetParam("EntryFromDate", "")) = False Then
                        If LobjURLMessage.GetParam("EntryFromDate", "") <> "" Then
                            TmpEntryFromdate = (LobjURLMessage.GetParam("EntryFromDate", ""))
                            ' The entry dates are normalised the same way as FromDate, so a value
                            ' such as "05-Mar-2024" reaches @EntryFromDate in the same year-first
                            ' text form.
                            TmpEntryFromdate = Convert.ToDateTime(TmpEntryFromdate).ToString("yyyy/MM/dd")

                        End If
                    End If

                    If IsNothing(LobjURLMessage.GetParam("EntryToDate", "")) = False Then
                        If LobjURLMessage.GetParam("EntryToDate", "") <> "" Then
                            TmpEntryToDate = (LobjURLMessage.GetParam("EntryToDate", ""))
                            TmpEntryToDate = Convert.ToDateTime(TmpEntryToDate).ToString("yyyy/MM/dd")

                        End If
                    End If
                    ' Setting a DateTime to Nothing stores DateTime.MinValue. Only the string
                    ' pairs are passed to the procedure in this branch.
                    GRN_Date = Nothing
                    EntryToDate = Nothing
                    TmpChallanFromdate = Nothing
                    TmpChallanToDate = Nothing
                Else

                    If IsNothing(LobjURLMessage.GetParam("ChallanFromDate", "")) = False Then
                        If LobjURLMessage.GetParam("ChallanFromDate", "") <> "" Then
                            TmpChallanFromdate = (LobjURLMessage.GetParam("ChallanFromDate", ""))
                            ' The challan pair is the fallback for every Dateselection other than
                            ' 0 and 1. For example, 2 or 5 both land here, and the values go to
                            ' @ChallanFromDate and @ChallanToDate.
                            TmpChallanFromdate = Convert.ToDateTime(TmpChallanFromdate).ToString("yyyy/MM/dd")

                        End If
                    End If

                    If IsNothing(LobjURLMessage.GetParam("ChallanToDate", "")) = False Then
                        If LobjURLMessage.GetParam("ChallanToDate", "") <> "" Then
                            TmpChallanToDate = (LobjURLMessage.GetParam("ChallanToDate", ""))
                            TmpChallanToDate = Convert.ToDateTime(TmpChallanToDate).ToString("yyyy/MM/dd")

                        End If
                    End If
                    TmpEntryFromdate = Nothing
                    TmpEntryToDate = Nothing

                    GRN_Date = Nothing
                    EntryToDate = Nothing

                End If

                'WBS Filter
                If IsNothing(LobjURLMessage.GetParam("WBSFilter_Treename", "")) = False Then
                    If LobjURLMessage.GetParam("WBSFilter_Treename", "") <> "" Then
                        ' WBSFilter_Treename is read here but does not appear among the GRN
                        ' procedure parameters.
                        WBSFilter_Treename = LobjURLMessage.GetParam("WBSFilter_Treename", "")
                    End If
                End If
                'GUID
                If IsNothing(LobjURLMessage.GetParam("GUID", "")) = False Then
                    ' CDbl accepts any numeric text, so "12" passes the > 0 test and is then
                    ' converted to Integer 12 on assignment. Zero or negative values leave GUID at
                    ' 0. Non-numeric text throws InvalidCastException at the CDbl call.
                    If LobjURLMessage.GetParam("GUID", "") <> "" AndAlso CDbl(LobjURLMessage.GetParam("GUID", "")) > 0 Then
                        GUID = LobjURLMessage.GetParam("GUID", "")
                    End If
                End If

                If IsNothing(LobjURLMessage.GetParam("UserName", "")) = False Then
                    If LobjURLMessage.GetParam("UserName", "") <> "" Then
                        ' UserName and HostName become @User_Name and @Comp_Name. They stay
                        ' Nothing when absent or empty.
                        LstrUser_Name = LobjURLMessage.GetParam("UserName", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("HostName", "")) = False Then
                    If LobjURLMessage.GetParam("HostName", "") <> "" Then
                        LstrCom_Name = LobjURLMessage.GetParam("HostName", "")
                    End If
                End If
                ' The procedure is set up only when no challan number was given. With a real
                ' challan number, Params stays empty and TmpFileName stays "", and those are what
                ' reach the file lookup after the Select. A Nothing Challan_No compares equal to
                ' "" under Visual Basic string comparison. `Or` evaluates both comparisons.
                If Challan_No = "0" Or Challan_No = "" Then
                    ' SuppWise True selects the supplier-wise procedure, and False or absent
                    ' selects the item-wise one. The two lists add the same keys in the same order
                    ' and differ only in SPName and the XML file name.
                    If SuppWise = True Then ' 1        
                        ' The procedure name is Catalog.HighriseReports followed by "..". In SQL
                        ' Server this three-part form is database..procedure, with the schema left
                        ' to the default.
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_GRNSuppwise")
                        Params.Add("@FromDate", TmpFromdate)
                        Params.Add("@ToDate", TmpToDate)
                        Params.Add("@Project_Id", ProjNo)
                        Params.Add("@SupplierId", SuppOrStoreNo)
                        Params.Add("@Mcat1_Id", maincathd)
                        Params.Add("@mat_No1", matno)
                        Params.Add("@ContractorId", contno)
                        Params.Add("@Receiving_store1", ReceivingStoreNo)
                        Params.Add("@Issuing_Store", vStoreno)
                        Params.Add("@OnlyUnbilled", UnBilled)
                        Params.Add("@OnlyRetain", Retained)
                        Params.Add("@OnlyReject", Rejected)
                        Params.Add("@Dbc_Type", Grn_Type)
                        Params.Add("@GRN_Status", GRN_Status)
                        Params.Add("@EntryFromDate", TmpEntryFromdate)
                        Params.Add("@EntryToDate", TmpEntryToDate)
                        Params.Add("@User_Name", LstrUser_Name)
                        Params.Add("@Comp_Name", LstrCom_Name)
                        Params.Add("@GUID", GUID)
                        Params.Add("@ChallanFromDate", TmpChallanFromdate)
                        Params.Add("@ChallanToDate", TmpChallanToDate)
                        ' TmpFileName names the XML report definition. Services.ReportCall turns
                        ' it into a file path once the Select has finished.
                        TmpFileName = "XML_SITE_ExpRpt_GRNSuppwise.xml"
                    Else ' 2
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_GRNItemwise")
                        Params.Add("@FromDate", TmpFromdate)
                        Params.Add("@ToDate", TmpToDate)
                        Params.Add("@Project_Id", ProjNo)
                        Params.Add("@SupplierId", SuppOrStoreNo)
                        Params.Add("@Mcat1_Id", maincathd)
                        Params.Add("@mat_No1", matno)
                        Params.Add("@ContractorId", contno)
                        Params.Add("@Receiving_store1", ReceivingStoreNo)
                        Params.Add("@Issuing_Store", vStoreno)
                        Params.Add("@OnlyUnbilled", UnBilled)
                        Params.Add("@OnlyRetain", Retained)
                        Params.Add("@OnlyReject", Rejected)
                        Params.Add("@Dbc_Type", Grn_Type)
                        Params.Add("@GRN_Status", GRN_Status)
                        Params.Add("@EntryFromDate", TmpEntryFromdate)
                        Params.Add("@EntryToDate", TmpEntryToDate)
                        Params.Add("@User_Name", LstrUser_Name)
                        Params.Add("@Comp_Name", LstrCom_Name)
                        Params.Add("@GUID", GUID)
                        Params.Add("@ChallanFromDate", TmpChallanFromdate)
                        Params.Add("@ChallanToDate", TmpChallanToDate)
                        TmpFileName = "XML_SITE_ExpRpt_GRNItemwise.xml"

                    End If
                End If
            ' In GRN_PO every value is assigned without a Nothing or empty check, so each one must
            ' be present and convertible to its target type. A non-numeric PoNo or a FromDate that
            ' is not a date throws InvalidCastException before any parameter is added.
            Case "GRN_PO"
                Dim Tmp_PONO, POTypeId, POSrNo As Integer
                Dim MaterialCat, TreeID, POStatus, PoFromDate, PoToDate, TmpProjNo As String
                Tmp_PONO = 0
                POTypeId = 0
                POSrNo = 0

                ' SupplierId, MaterialNo, PoNo, MatCat, PoTypeId and Posr_no all land in Integer
                ' variables through implicit conversion. Tree_Id and ProjNo are kept as text.
                SuppOrStoreNo = LobjURLMessage.GetParam("SupplierId", "")

                matno = LobjURLMessage.GetParam("MaterialNo", "")
                Tmp_PONO = LobjURLMessage.GetParam("PoNo", "")
                maincatno = LobjURLMessage.GetParam("MatCat", "")
                TreeID = LobjURLMessage.GetParam("Tree_Id", "")
                ' FromDate and ToDate are held in the DateTime variables GRN_Date and
                ' vEntryToDate. They are passed as @Po_DateFrom and @Po_DateTo.
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                vEntryToDate = LobjURLMessage.GetParam("ToDate", "")
                ProjNo = LobjURLMessage.GetParam("ProjNo", "")
                POTypeId = LobjURLMessage.GetParam("PoTypeId", "")
                POSrNo = LobjURLMessage.GetParam("Posr_no", "")
                ' The Status text goes to @podetail_status. @Form_C is always 0 for this report.
                GRN_Status = LobjURLMessage.GetParam("Status", "")


                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SitePOBrowse")
                Params.Add("@Supplier_Id", SuppOrStoreNo)
                Params.Add("@Material_No", matno)
                Params.Add("@PO_No", Tmp_PONO)
                Params.Add("@MCat1_id", maincatno)
                Params.Add("@Form_C", 0)
                Params.Add("@podetail_status", GRN_Status)
                Params.Add("@Tree_id", TreeID)
                Params.Add("@Po_DateFrom", GRN_Date)
                Params.Add("@Po_DateTo", vEntryToDate)
                Params.Add("@Project_Id", ProjNo)
                Params.Add("@POType_Id", POTypeId)
                Params.Add("@PO_SrNo", POSrNo)
                TmpFileName = "XML_SITE_ExpRpt_SitePOBrowse.xml"

            ' GTN_Browse builds a smaller parameter list: project, date range, material, date-type
            ' option and GUID.
            Case "GTN_Browse"
                Dim GTN_ID, TestDate As String
                Dim StoreNo, MatCat, OptTestDate, GRNStatus, Tmp_PONO As Integer
                GTN_ID = LobjURLMessage.GetParam("GUID", "")
                ' Val reads the leading number of the text and returns 0 when there is none. An
                ' empty value gives 0 and "45x" gives 45, so this line does not throw on odd
                ' input.
                GUID = Val(GTN_ID)
                ' Convert.ToInt32 on an empty string throws FormatException, so DateType and
                ' GRN_Status must be numeric text when supplied.
                OptTestDate = Convert.ToInt32(LobjURLMessage.GetParam("DateType", ""))
                GRNStatus = Convert.ToInt32(LobjURLMessage.GetParam("GRN_Status", ""))

                If IsNothing(LobjURLMessage.GetParam("ProjNo", "")) = False Then
                    ' AndAlso short-circuits, so Convert.ToInt32 runs only on non-empty text.
                    ' ProjNoIn stays 0 unless the value is a positive integer.
                    If LobjURLMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(LobjURLMessage.GetParam("ProjNo", "")) > 0 Then
                        ProjNoIn = Convert.ToInt32(LobjURLMessage.GetParam("ProjNo", ""))
                    End If
                End If

                ' From_Date and To_Date are assigned straight into DateTime variables. Each must
                ' be convertible date text.
                GRN_Date = LobjURLMessage.GetParam("From_Date", "")
                EntryToDate = LobjURLMessage.GetParam("To_Date", "")

                If IsNothing(LobjURLMessage.GetParam("MaterialCat_Id", "")) = False Then
                    ' CDbl requires numeric text here. A value of 0 leaves the Integer at its
                    ' default of 0, and any other number is assigned.
                    If CDbl(LobjURLMessage.GetParam("MaterialCat_Id", "")) <> 0 Then
                        MatCat = LobjURLMessage.GetParam("MaterialCat_Id", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Material_Id", "")) = False Then
                    If CDbl(LobjURLMessage.GetParam("Material_Id", "")) <> 0 Then
                        matno = LobjURLMessage.GetParam("Material_Id", "")
                    End If
                End If

                If IsNothing(LobjURLMessage.GetParam("PO_No", "")) = False Then
                    If CDbl(LobjURLMessage.GetParam("PO_No", "")) <> 0 Then
                        Tmp_PONO = LobjURLMessage.GetParam("PO_No", "")

                    End If
                End If
                ' The GTN procedure receives ProjNoIn, the two dates, matno, OptTestDate and GUID.
                ' GUID comes from the Val conversion above.
                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_GTNBrowse")
                Params.Add("@Project_Id", ProjNoIn)
                Params.Add("@FromDate", GRN_Date)
                Params.Add("@ToDate", EntryToDate)
                Params.Add("@Material_No", matno)
                Params.Add("@opt_TestDate", OptTestDate)
                Params.Add("@GUID", GUID)
                TmpFileName = "XML_SITE_ExpRpt_GTNBrowse.xml"
            Case "Issue_Browse" ' Issue Report
                ' Assigning the Integer 0 to the String Challan_No stores "0". That is the value
                ' kept when challan_No is Nothing.
                Challan_No = 0
                If IsNothing(LobjURLMessage.GetParam("challan_No", "")) = False Then

                    Challan_No = LobjURLMessage.GetParam("challan_No", "")

                End If
                ' Val gives 0 for "0", for "" and for text with no leading digits. Only in that
                ' case are the filters read and a procedure set up. A nonzero challan number
                ' leaves Params empty.
                If Val(Challan_No) = 0 Then
                    If IsNothing(LobjURLMessage.GetParam("ProjNo", "")) = False Then
                        ProjNo = LobjURLMessage.GetParam("ProjNo", "")
                    End If
                    If IsNothing(LobjURLMessage.GetParam("ToDate", "")) = False Then
                        EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                    End If
                    If IsNothing(LobjURLMessage.GetParam("FromDate", "")) = False Then
                        GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                    End If
                    If IsNothing(LobjURLMessage.GetParam("Cont_No", "")) = False Then
                        If LobjURLMessage.GetParam("Cont_No", "") <> "" Then
                            contno = LobjURLMessage.GetParam("Cont_No", "")
                        End If
                    End If
                    If IsNothing(LobjURLMessage.GetParam("Issuing_Store", "")) = False Then
                        If LobjURLMessage.GetParam("Issuing_Store", "") <> "" Then
                            ' The Issuing_Store request value is kept in ReceivingStoreNo, which
                            ' is what goes to @issuing_store.
                            ReceivingStoreNo = LobjURLMessage.GetParam("Issuing_Store", "")
                        End If
                    End If
                    If IsNothing(LobjURLMessage.GetParam("Mat_No", "")) = False Then
                        If LobjURLMessage.GetParam("Mat_No", "") <> "" Then
                            matno = LobjURLMessage.GetParam("Mat_No", "")
                        End If
                    End If
                    If IsNothing(LobjURLMessage.GetParam("Issue_Type", "")) = False Then
                        If LobjURLMessage.GetParam("Issue_Type", "") <> "" Then
                            ' Issue_Type is read twice. Here it is converted to Integer into opt,
                            ' which becomes @Issue_Type. It is also copied as text into vWTaskId
                            ' further down.
                            opt = LobjURLMessage.GetParam("Issue_Type", "")
                        End If
                    End If
                    If IsNothing(LobjURLMessage.GetParam("TaskStoreSuppNo", "")) = False Then
                        If LobjURLMessage.GetParam("TaskStoreSuppNo", "") <> "" Then
                            SuppOrStoreNo = LobjURLMessage.GetParam("TaskStoreSuppNo", "")
                        End If
                    End If
                    If IsNothing(LobjURLMessage.GetParam("MCat1_Id", "")) = False Then
                        If LobjURLMessage.GetParam("MCat1_Id", "") <> "" Then
                            maincatno = LobjURLMessage.GetParam("MCat1_Id", "")
                        End If
                    End If
                    If IsNothing(LobjURLMessage.GetParam("TaskName", "")) = False Then

                        ' TaskName is stored in LstrGRNTreeNodes only when GetParam returns
                        ' something other than Nothing.
                        LstrGRNTreeNodes = LobjURLMessage.GetParam("TaskName", "")

                    End If
                    If IsNothing(LobjURLMessage.GetParam("Issue_Type", "")) = False Then

                        vWTaskId = LobjURLMessage.GetParam("Issue_Type", "")

                    End If
                    If IsNothing(LobjURLMessage.GetParam("WBSFilter_Treename", "")) = False Then
                        If LobjURLMessage.GetParam("WBSFilter_Treename", "") <> "" Then
                            WBSFilter_Treename = LobjURLMessage.GetParam("WBSFilter_Treename", "")
                        End If
                    End If
                    If IsNothing(LobjURLMessage.GetParam("WBSFilter_TreeId", "")) = False Then
                        If LobjURLMessage.GetParam("WBSFilter_TreeId", "") <> "" Then
                            ' WBSFilter_TreeId fills Tree_id, which goes to @TaskTreeID. It
                            ' remains Nothing when the value is absent or empty.
                            Tree_id = LobjURLMessage.GetParam("WBSFilter_TreeId", "")
                        End If
                    End If

                    ' The GetParam result is compared with the number 1, so Visual Basic converts
                    ' the text to a number first. "1" selects the item-wise issue register, and
                    ' any other number selects the plain register. Empty or non-numeric text
                    ' throws InvalidCastException.
                    If (LobjURLMessage.GetParam("IsMaterialwisew", "")) = 1 Then
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_IssueRegItemiwse")
                        Params.Add("@Fromdate", GRN_Date)
                        Params.Add("@Todate", EntryToDate)
                        Params.Add("@Project_Id", ProjNo)
                        Params.Add("@issuing_store", ReceivingStoreNo)
                        Params.Add("@mat_No", matno)
                        Params.Add("@Cont_No", contno)
                        Params.Add("@Issue_Type", opt)
                        ' Challan_No reaching @challan_No is always text whose Val is 0, because
                        ' of the check that opens this block.
                        Params.Add("@challan_No", Challan_No)
                        Params.Add("@TaskStoreSuppNo", SuppOrStoreNo)
                        Params.Add("@MCat1_Id", maincatno)
                        ' @Invoice_No is always 0 in both issue procedures. Both lists carry the
                        ' same keys and differ only in SPName and the XML file.
                        Params.Add("@Invoice_No", 0)
                        Params.Add("@TaskTreeID", Tree_id)
                        TmpFileName = "XML_SITE_ExpRpt_IssueRegItemiwse.xml"
                    Else
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_IssueReg")
                        Params.Add("@Fromdate", GRN_Date)
                        Params.Add("@Todate", EntryToDate)
                        Params.Add("@Project_Id", ProjNo)
                        Params.Add("@issuing_store", ReceivingStoreNo)
                        Params.Add("@mat_No", matno)
                        Params.Add("@Cont_No", contno)
                        Params.Add("@Issue_Type", opt)
                        Params.Add("@challan_No", Challan_No)
                        Params.Add("@TaskStoreSuppNo", SuppOrStoreNo)
                        Params.Add("@MCat1_Id", maincatno)
                        Params.Add("@Invoice_No", 0)
                        Params.Add("@TaskTreeID", Tree_id)
                        TmpFileName = "XML_SITE_ExpRpt_IssueReg.xml"
                    End If

                End If
            ' The case label ends with a space, so ReportFor must carry that trailing space to
            ' reach this branch.
            Case "Issue Requst Slip Browse "

                ' CDate throws at once when FromDate or ToDate is missing or is not a date. These
                ' two parsed values, not GRN_Date and EntryToDate, are what go to @From and @To.
                Dim FromDateFilter As DateTime = CDate(LobjURLMessage.GetParam("FromDate", ""))
                Dim ToDateFilter As DateTime = CDate(LobjURLMessage.GetParam("ToDate", ""))
                maincatno = 0
                matno = 0
                Dim ViewMode As Integer = 0

                If Not IsNothing(LobjURLMessage.GetParam("ViewMode", "")) Then
                    ' ViewMode is converted to Integer without an empty check. It must be numeric
                    ' whenever GetParam returns something other than Nothing.
                    ViewMode = LobjURLMessage.GetParam("ViewMode", "")
                End If

                If Not IsNothing(LobjURLMessage.GetParam("Projectno", "")) Then
                    ProjNo = LobjURLMessage.GetParam("Projectno", "")
                End If
                If Not IsNothing(LobjURLMessage.GetParam("ProjectName", "")) Then
                    ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                End If
                If Not IsNothing(LobjURLMessage.GetParam("FromDate", "")) Then
                    GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                End If
                If Not IsNothing(LobjURLMessage.GetParam("ToDate", "")) Then
                    EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                End If
                ' Convert.ToInt32 runs only on non-empty text, so an empty Materialno leaves matno
                ' at the 0 set just above.
                If IsNothing(LobjURLMessage.GetParam("Materialno", "")) = False Then
                    If (LobjURLMessage.GetParam("Materialno", "") <> String.Empty) Then
                        matno = Convert.ToInt32(LobjURLMessage.GetParam("Materialno", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("MatCat", "")) = False Then
                    If (LobjURLMessage.GetParam("MatCat", "") <> String.Empty) Then
                        maincatno = Convert.ToInt32(LobjURLMessage.GetParam("MatCat", ""))
                    End If
                End If
                ' IssueSoreId is the exact request name read here. It is stored in
                ' ReceivingStoreNo and sent as @Store_No.
                If IsNothing(LobjURLMessage.GetParam("IssueSoreId", "")) = False Then
                    If (LobjURLMessage.GetParam("IssueSoreId", "") <> String.Empty) Then
                        ReceivingStoreNo = Convert.ToInt32(LobjURLMessage.GetParam("IssueSoreId", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("TaskName", "")) = False Then
                    If (LobjURLMessage.GetParam("TaskName", "") <> String.Empty) Then
                        Desc_ = LobjURLMessage.GetParam("TaskName", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("TreeId", "")) = False Then
                    If (LobjURLMessage.GetParam("TreeId", "") <> String.Empty) Then
                        Tree_id = LobjURLMessage.GetParam("TreeId", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("IssueType", "")) = False Then
                    If (LobjURLMessage.GetParam("IssueType", "") <> String.Empty) Then
                        opt = Convert.ToInt32(LobjURLMessage.GetParam("IssueType", ""))
                    End If
                End If
                Dim ReqiSlipNo As Integer
                If IsNothing(LobjURLMessage.GetParam("ReqiSlipNo", "")) = False Then
                    If (LobjURLMessage.GetParam("ReqiSlipNo", "") <> String.Empty) Then
                        ReqiSlipNo = Convert.ToInt32(LobjURLMessage.GetParam("ReqiSlipNo", ""))
                    End If
                End If

                ' Status is read with no guard and passed as @Status, whether it arrives as
                ' Nothing or as text.
                GRN_Status = LobjURLMessage.GetParam("Status", "")
                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_IssueReqSlipBrowse")
                Params.Add("@Proj_Id", ProjNo)
                Params.Add("@tree_id", Tree_id)
                Params.Add("@From", FromDateFilter)
                Params.Add("@To", ToDateFilter)
                Params.Add("@ViewMode", ViewMode)
                Params.Add("@Store_No", ReceivingStoreNo)
                Params.Add("@Mat_Cat1", maincatno)
                Params.Add("@Material_id", matno)
                Params.Add("@Status", GRN_Status)
                ' @Category_Code, @Category_Code2 and @Reason are fixed at 0, 0 and an empty
                ' string. @ContractorId and @GUID are not read in this branch, so both carry 0:
                ' contno is an unassigned Integer and GUID keeps its starting value.
                Params.Add("@Category_Code", 0)
                Params.Add("@Category_Code2", 0)
                Params.Add("@Reason", "")
                Params.Add("@ContractorId", contno)
                Params.Add("@RequisiSlipNo", ReqiSlipNo)
                Params.Add("@GUID", GUID)
                TmpFileName = "XML_SITE_ExpRpt_IssueReqSlipBrowse.xml"

            ' In Material Return Browse, the store, material and supplier numbers default to 0
            ' when their request values are empty. Convert.ToInt32 runs only on non-empty text.
            Case "Material Return Browse"
                Dim Mainstoreno, MatId, SuppId As Integer
                Dim FromDateFilter, TodateFilter As DateTime

                If IsNothing(LobjURLMessage.GetParam("ProjNo", "")) = False Then
                    ProjNo = LobjURLMessage.GetParam("ProjNo", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("StoreId", "")) = False Then
                    If (LobjURLMessage.GetParam("StoreId", "") <> String.Empty) Then
                        Mainstoreno = Convert.ToInt32(LobjURLMessage.GetParam("StoreId", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Materialno", "")) = False Then
                    If (LobjURLMessage.GetParam("Materialno", "") <> String.Empty) Then
                        MatId = Convert.ToInt32(LobjURLMessage.GetParam("Materialno", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("SupplierId", "")) = False Then
                    If (LobjURLMessage.GetParam("SupplierId", "") <> String.Empty) Then
                        SuppId = Convert.ToInt32(LobjURLMessage.GetParam("SupplierId", ""))
                    End If
                End If

                ' Both dates are required. CDate throws InvalidCastException when either is
                ' missing or unparseable, and nothing in this branch catches it.
                FromDateFilter = CDate(LobjURLMessage.GetParam("FromDate", ""))
                TodateFilter = CDate(LobjURLMessage.GetParam("ToDate", ""))

                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_MatRetBrowse")
                Params.Add("@Project_Id", ProjNo)
                Params.Add("@StoreId", Mainstoreno)
                Params.Add("@MatId", MatId)
                Params.Add("@SupplierId", SuppId)
                Params.Add("@Fromdate", FromDateFilter)
                Params.Add("@Todate", TodateFilter)
                Params.Add("@GUID", GUID)
                TmpFileName = "XML_SITE_ExpRpt_MatRetBrowse.xml"
            ' EwayBillBrowse requires FromDate and ToDate as dates. The type and date-filter texts
            ' stay Nothing when absent. EWayBill_Id is converted to Integer whenever it is not
            ' Nothing.
            Case "EwayBillBrowse"

                Dim FromDate, ToDate As DateTime
                Dim EWayType, DateFilter, EwayBill_Type As String
                Dim EWayId As Integer

                FromDate = CDate(LobjURLMessage.GetParam("FromDate", ""))
                ToDate = CDate(LobjURLMessage.GetParam("ToDate", ""))
                If IsNothing(LobjURLMessage.GetParam("IssGRN_Type", "")) = False Then
                    EWayType = LobjURLMessage.GetParam("IssGRN_Type", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("DateFilter", "")) = False Then
                    DateFilter = LobjURLMessage.GetParam("DateFilter", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("EWayBill_Id", "")) = False Then
                    EWayId = LobjURLMessage.GetParam("EWayBill_Id", "")
                End If

                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_EWayBillBrowse")
                Params.Add("@EwayBillType", EWayType)
                Params.Add("@EwayBillId", EWayId)
                Params.Add("@DateFilter", DateFilter)
                Params.Add("@FromDate", FromDate)
                Params.Add("@ToDate", ToDate)
                TmpFileName = "XML_SITE_ExpRpt_EWayBillBrowse.xml"
            ' Requisition_Browse sends a summary query covering projects, material, status,
            ' extra-requisition flag, date range, tree, role and user.
            Case "Requisition_Browse"

                Dim TreeID As String
                Dim RootID As Integer
                Dim RoleId, UserId As String
                maincatno = 0
                matno = 0

                If IsNothing(LobjURLMessage.GetParam("Projectno", "")) = False Then
                    ProjNo = LobjURLMessage.GetParam("Projectno", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("ProjectName", "")) = False Then
                    ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                End If

                If IsNothing(LobjURLMessage.GetParam("FromDate", "")) = False Then
                    ' FromDate is assigned straight into the DateTime GRN_Date. When GetParam
                    ' returns Nothing the date keeps DateTime.MinValue, which the date checks
                    ' further down treat as no date.
                    GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("ToDate", "")) = False Then
                    EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("MatCatNo", "")) = False Then
                    If (LobjURLMessage.GetParam("MatCatNo", "") <> String.Empty) Then
                        ' The material category is converted only from non-empty text. Otherwise
                        ' maincatno keeps the 0 set at the top of this branch.
                        maincatno = Convert.ToInt32(LobjURLMessage.GetParam("MatCatNo", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("MatCatName", "")) = False Then
                    MaterialCatName = LobjURLMessage.GetParam("MatCatName", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("MaterialName", "")) = False Then
                    MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("Materialno", "")) = False Then
                    If (LobjURLMessage.GetParam("Materialno", "") <> String.Empty) Then
                        matno = Convert.ToInt32(LobjURLMessage.GetParam("Materialno", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Status", "")) = False Then
                    If LobjURLMessage.GetParam("Status", "") <> "" Then
                        GRN_Status = LobjURLMessage.GetParam("Status", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("ExtraReq", "")) = False Then

                    ' The text is compared with the Boolean False, so it is converted to Boolean
                    ' first. "False" or "0" gives opt 0, and "True" or any nonzero number gives
                    ' opt 1. When GetParam returns Nothing, opt keeps its default of 0.
                    If LobjURLMessage.GetParam("ExtraReq", "") = False Then
                        opt = 0
                    Else
                        opt = 1
                    End If
                End If
                If (IsNothing(LobjURLMessage.GetParam("Requisition", "")) = False) Then
                    ' Requisition goes through the same Boolean conversion: "False" or "0" clears
                    ' WithSPFRM, and other convertible values set it.
                    If (LobjURLMessage.GetParam("Requisition", "") = False) Then
                        WithSPFRM = False
                    Else
                        WithSPFRM = True
                    End If
                End If
                ' These three reads have no IsNothing guard. Visual Basic's <> "" treats Nothing
                ' as equal to "", so a Nothing value also skips the assignment.
                If LobjURLMessage.GetParam("MatTreeId", "") <> "" Then
                    Tree_id = LobjURLMessage.GetParam("MatTreeId", "")
                End If
                If LobjURLMessage.GetParam("Userid", "") <> "" Then
                    UserId = LobjURLMessage.GetParam("Userid", "")
                End If
                If LobjURLMessage.GetParam("Roleid", "") <> "" Then
                    RoleId = LobjURLMessage.GetParam("Roleid", "")
                End If

                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SiteReqBrowseSumm")
                Params.Add("@ProjNoList", ProjNo)
                Params.Add("@MatCatId", maincatno)
                Params.Add("@MatId", matno)
                Params.Add("@Status", GRN_Status)
                Params.Add("@ExtraRequisition", opt)

                ' GRN_Date is a DateTime, so = Nothing tests for DateTime.MinValue, which is its
                ' value when FromDate was not supplied. In that case the key gets Nothing,
                ' otherwise the date. The keys "@FromReqnDate " and "@ToReqnDate  " are added with
                ' their trailing spaces exactly as written.
                If (GRN_Date = Nothing) Then
                    Params.Add("@FromReqnDate ", Nothing)

                Else
                    Params.Add("@FromReqnDate ", Convert.ToDateTime(GRN_Date))
                End If

                If (EntryToDate = Nothing) Then
                    Params.Add("@ToReqnDate  ", Nothing)
                Else
                    Params.Add("@ToReqnDate  ", Convert.ToDateTime(EntryToDate))
                End If
                ' For a String, = Nothing is true both for Nothing and for "". Either one sends
                ' Nothing as @TreeId.
                If Tree_id = Nothing Then
                    Params.Add("@TreeId", Nothing)
                Else
                    Params.Add("@TreeId", Tree_id)
                End If

                ' RoleId and UserId stay Nothing unless Roleid and Userid were non-empty.
                Params.Add("@RoleId", RoleId)
                Params.Add("@UserId", UserId)
                TmpFileName = "XML_SITE_ExpRpt_SiteReqBrowseSumm.xml"

            ' Requisition_BrowseDetails chooses between a summary and a detail procedure. It also
            ' decides which date pair, requisition date or required date, carries the Fromdate and
            ' Todate range.
            Case "Requisition_BrowseDetails"

                Dim Summarise As Integer
                Dim PONo As Integer
                Dim FromReqnDate, ToReqnDate, FromReqdDate, ToReqdDate As String

                If (LobjURLMessage.GetParam("Fromdate", "") <> "") Then
                    ' CDate runs only on non-empty text. When Fromdate or Todate is empty,
                    ' GRN_Date or EntryToDate stays DateTime.MinValue.
                    GRN_Date = CDate(LobjURLMessage.GetParam("Fromdate", "").ToString())
                End If
                If (LobjURLMessage.GetParam("Todate", "") <> "") Then
                    EntryToDate = CDate(LobjURLMessage.GetParam("Todate", "").ToString())
                End If
                If (LobjURLMessage.GetParam("IsSummariseprint", "") <> "") Then
                    ' IsSummariseprint set to 1 selects the summary procedure. Any other number,
                    ' or an empty value leaving Summarise at 0, selects the detail procedure.
                    Summarise = CInt(LobjURLMessage.GetParam("IsSummariseprint", "").ToString())
                End If
                maincatno = 0
                matno = 0
                PONo = 0
                Dim ViewMode As Integer = 0
                If IsNothing(LobjURLMessage.GetParam("Projectno", "")) = False Then
                    ProjNo = LobjURLMessage.GetParam("Projectno", "")
                End If
                If IsNothing(LobjURLMessage.GetParam("ProjectName", "")) = False Then
                    ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                End If

                If IsNothing(LobjURLMessage.GetParam("Status", "")) = False Then
                    If LobjURLMessage.GetParam("Status", "") <> "" Then
                        GRN_Status = LobjURLMessage.GetParam("Status", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("MatCatNo", "")) = False Then
                    If (LobjURLMessage.GetParam("MatCatNo", "") <> String.Empty) Then
                        maincatno = Convert.ToInt32(LobjURLMessage.GetParam("MatCatNo", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("Materialno", "")) = False Then
                    If (LobjURLMessage.GetParam("Materialno", "") <> String.Empty) Then
                        matno = Convert.ToInt32(LobjURLMessage.GetParam("Materialno", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("ExtraReq", "")) = False Then

                    ' ExtraReq is read with a default of 0 and assigned to opt with no empty
                    ' check. It must convert to Integer whenever GetParam returns something other
                    ' than Nothing.
                    opt = LobjURLMessage.GetParam("ExtraReq", 0)

                End If
                If IsNothing(LobjURLMessage.GetParam("PoNo", "")) = False Then
                    If (LobjURLMessage.GetParam("PoNo", "") <> String.Empty) Then
                        PONo = Convert.ToInt32(LobjURLMessage.GetParam("PoNo", ""))
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("SuppNo", "")) = False Then
                    If (LobjURLMessage.GetParam("SuppNo", "") <> String.Empty) Then
                        ' SuppNo goes into the Integer SuppOrStoreNo by implicit conversion once
                        ' it is non-empty. It reaches both procedures as @SuppId.
                        SuppOrStoreNo = LobjURLMessage.GetParam("SuppNo", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("DateValues", "")) = False Then
                    If (LobjURLMessage.GetParam("DateValues", "") <> String.Empty) Then
                        ' DateValues fills ViewMode. It decides below whether the range filters by
                        ' requisition date (0) or by required date (any other number).
                        ViewMode = LobjURLMessage.GetParam("DateValues", "")
                    End If
                End If
                ' The DateTime values become strings here through the current culture's default
                ' format. Only the pair not chosen is set to Nothing. When Fromdate was empty,
                ' GRN_Date is DateTime.MinValue and its text is not empty, so the = Nothing test
                ' below fails and MinValue is passed back as a date.
                If ViewMode = 0 Then
                    FromReqnDate = GRN_Date
                    ToReqnDate = EntryToDate
                    FromReqdDate = Nothing
                    ToReqdDate = Nothing
                Else
                    FromReqdDate = GRN_Date
                    ToReqdDate = EntryToDate
                    FromReqnDate = Nothing
                    ToReqnDate = Nothing
                End If
                ' Both procedure lists carry the same keys in the same order: project, category,
                ' material, PO, supplier, a fixed @ReqHId of 0, status, extra flag and four dates.
                ' They differ only in SPName and the XML file.
                If Summarise = 1 Then
                    Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SiteReqDetailBrowseSumm")
                    Params.Add("@ProjNoList", ProjNo)
                    Params.Add("@MatCatId", maincatno)
                    Params.Add("@MatId", matno)
                    Params.Add("@PONo", PONo)
                    Params.Add("@SuppId", SuppOrStoreNo)
                    Params.Add("@ReqHId", 0)
                    Params.Add("@Status", GRN_Status)
                    Params.Add("@ExtraRequisition", opt)
                    ' For a String, = Nothing matches Nothing or "". That key then receives the
                    ' Nothing or empty value itself, and any other text is converted to a
                    ' DateTime.
                    If (FromReqnDate = Nothing) Then
                        Params.Add("@FromReqnDate ", FromReqnDate)
                    Else
                        Params.Add("@FromReqnDate ", Convert.ToDateTime(FromReqnDate))
                    End If

                    If (ToReqnDate = Nothing) Then
                        Params.Add("@ToReqnDate  ", ToReqnDate)
                    Else
                        ' AddDays(1) moves the upper requisition-date bound one day forward, so
                        ' 05/03/2024 00:00 becomes 06/03/2024 00:00. The required-date bound is
                        ' passed without this shift.
                        Params.Add("@ToReqnDate  ", Convert.ToDateTime(ToReqnDate).AddDays(1))

                    End If
                    If (FromReqdDate = Nothing) Then
                        Params.Add("@FromReqddate ", FromReqdDate)
                    Else
                        Params.Add("@FromReqddate ", Convert.ToDateTime(FromReqdDate))
                    End If

                    If (ToReqdDate = Nothing) Then
                        Params.Add("@ToReqdDate  ", ToReqdDate)
                    Else
                        Params.Add("@ToReqdDate  ", Convert.ToDateTime(ToReqdDate))
                    End If
                    TmpFileName = "XML_SITE_ExpRpt_SiteReqDetailBrowseSumm.xml"
                Else
                    ' The detail list matches the summary list, including the one-day shift on the
                    ' requisition-date upper bound. Only the procedure name and XML file differ.
                    Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SiteReqDetailBrowse")
                    Params.Add("@ProjNoList", ProjNo)
                    Params.Add("@MatCatId", maincatno)
                    Params.Add("@MatId", matno)
                    Params.Add("@PONo", PONo)
                    Params.Add("@SuppId", SuppOrStoreNo)
                    Params.Add("@ReqHId", 0)
                    Params.Add("@Status", GRN_Status)
                    Params.Add("@ExtraRequisition", opt)
                    If (FromReqnDate = Nothing) Then
                        Params.Add("@FromReqnDate ", FromReqnDate)
                    Else
                        Params.Add("@FromReqnDate ", Convert.ToDateTime(FromReqnDate))
                    End If

                    If (ToReqnDate = Nothing) Then
                        Params.Add("@ToReqnDate  ", ToReqnDate)
                    Else
                        ' The same one-day shift applies here: a Todate of 31/01/2024 reaches the
                        ' detail procedure as 01/02/2024 00:00.
                        Params.Add("@ToReqnDate  ", Convert.ToDateTime(ToReqnDate).AddDays(1))

                    End If
                    If (FromReqdDate = Nothing) Then
                        Params.Add("@FromReqddate ", FromReqdDate)
                    Else
                        Params.Add("@FromReqddate ", Convert.ToDateTime(FromReqdDate))
                    End If

                    If (ToReqdDate = Nothing) Then
                        Params.Add("@ToReqdDate  ", ToReqdDate)
                    Else
                        Params.Add("@ToReqdDate  ", Convert.ToDateTime(ToReqdDate))
                    End If
                    TmpFileName = "XML_SITE_ExpRpt_SiteReqDetailBrowse.xml"
                End If


            ' WC_Browse reads every value without an empty check. Projectno is converted with a
            ' default of 0, and the other values must be present and convertible to their target
            ' types.
            Case "WC_Browse"

                ProjNoIn = Convert.ToInt32(LobjURLMessage.GetParam("Projectno", 0))
                ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                contno = LobjURLMessage.GetParam("ContractorNo", "")
                ContName = LobjURLMessage.GetParam("ContName", "")
                UnBilled = LobjURLMessage.GetParam("UnBilled", "")
                ' Several request values are stored in variables named for other reports. LabourNo
                ' goes to vStoreno and then @LabourNo. WONO goes to GRN_Id and then @WONO.
                ' ExecutedBy goes to SuppOrStoreNo and then @SuppId. WORevNo goes to Grn_Type and
                ' then @WoRevNo.
                vStoreno = LobjURLMessage.GetParam("LabourNo", "")
                Status = LobjURLMessage.GetParam("LabourName", "")
                GRN_Id = LobjURLMessage.GetParam("WONO", "")
                ReqNO = LobjURLMessage.GetParam("WONOName", "")
                SuppOrStoreNo = LobjURLMessage.GetParam("ExecutedBy", "")
                ExeBy = LobjURLMessage.GetParam("ExecutedByName", "")

                ' Billed and Approved are converted to Boolean and sent as @Billed and @Approved.
                ' "True" and "False" and numeric text convert, while empty text throws.
                Billed = LobjURLMessage.GetParam("Billed", "")
                Approved = LobjURLMessage.GetParam("Approved", "")
                UnApproved = LobjURLMessage.GetParam("UnApproved", "")
                Grn_Type = LobjURLMessage.GetParam("WORevNo", "")
                WBSFilter_Treename = LobjURLMessage.GetParam("WBSFilter_Treename", "")
                Tree_id = LobjURLMessage.GetParam("WBSFilter_TreeId", "")

                ' GUID is assigned directly here, replacing its starting value of 0. It is not
                ' among this report's procedure parameters, but it is still handed to
                ' Services.ReportCall.
                GUID = LobjURLMessage.GetParam("GUID", "")


                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_WCBrowse")

                Params.Add("@ProjNo", ProjNoIn)
                Params.Add("@LabourNo", vStoreno)
                Params.Add("@ContractorId", contno)

                Params.Add("@WONO", GRN_Id)
                Params.Add("@WoRevNo", Grn_Type)
                Params.Add("@SuppId", SuppOrStoreNo)
                Params.Add("@Approved", Approved)
                Params.Add("@Billed", Billed)
                ' GRN_Date and EntryToDate come straight from the request, so a date that converts
                ' to DateTime.MinValue is sent as Nothing. The date keys carry trailing spaces as
                ' written.
                If (GRN_Date = Nothing) Then
                    Params.Add("@FromDate ", GRN_Date)
                Else
                    Params.Add("@FromDate ", Convert.ToDateTime(GRN_Date))
                End If

                If (EntryToDate = Nothing) Then
                    Params.Add("@ToDate  ", EntryToDate)
                Else
                    Params.Add("@ToDate  ", Convert.ToDateTime(EntryToDate))
                End If
                Params.Add("@Treeid", Tree_id)
                TmpFileName = "XML_SITE_ExpRpt_WCBrowse.xml"

            ' Department_Labour_Browse reads each filter only when its text is non-empty. The
            ' numeric filters must also be positive to replace their default of 0.
            Case "Department_Labour_Browse"
                Dim BillId As Integer
                Dim ApprovalStatusId As Integer
                Dim BillStatusId As Integer
                If (LobjURLMessage.GetParam("FromDate", "") <> "") Then
                    GRN_Date = CDate(LobjURLMessage.GetParam("FromDate", ""))
                End If
                If (LobjURLMessage.GetParam("ToDate", "") <> "") Then
                    EntryToDate = CDate(LobjURLMessage.GetParam("ToDate", ""))
                End If

                ' Each guard needs non-empty text and a converted value above 0. AndAlso keeps
                ' Convert.ToInt32 from running on an empty string, so "0" and "" both leave
                ' ProjNoIn at 0.
                If (LobjURLMessage.GetParam("ProjNo", "") <> "" AndAlso Convert.ToInt32(LobjURLMessage.GetParam("ProjNo", 0)) > 0) Then
                    ProjNoIn = Convert.ToInt32(LobjURLMessage.GetParam("ProjNo", 0))
                End If

                If (LobjURLMessage.GetParam("Contractor", "") <> "" AndAlso Convert.ToInt32(LobjURLMessage.GetParam("Contractor", 0)) > 0) Then
                    ' contno is sent twice, as @ContractorId and as @DebitContractorId, so both
                    ' carry the same contractor number.
                    contno = LobjURLMessage.GetParam("Contractor", 0)
                End If
                If (LobjURLMessage.GetParam("Labour_No", "") <> "" AndAlso Convert.ToInt32(LobjURLMessage.GetParam("Labour_No", 0)) > 0) Then
                    vStoreno = Convert.ToInt32(LobjURLMessage.GetParam("Labour_No", 0))
                End If

                If (LobjURLMessage.GetParam("DeptBill_Id", "") <> "" AndAlso Convert.ToInt32(LobjURLMessage.GetParam("DeptBill_Id", 0)) > 0) Then
                    BillId = LobjURLMessage.GetParam("DeptBill_Id", 0)
                End If
                'WBS Filter
                Tree_id = ""
                ' Tree_id was reset to "" just before this check, so @TreeID receives an empty
                ' string rather than Nothing when no WBS filter is given.
                If IsNothing(LobjURLMessage.GetParam("WBSFilter_TreeId", "")) = False Then
                    If LobjURLMessage.GetParam("WBSFilter_TreeId", "") <> "" Then
                        Tree_id = LobjURLMessage.GetParam("WBSFilter_TreeId", "")
                    End If
                End If

                ' ApprovalStatusId and BillStatusId default to 0. CInt throws on non-numeric text.
                ' The values go to @ApprovedOnly and @Billedonly.
                ApprovalStatusId = 0
                If (LobjURLMessage.GetParam("ApprovalStatusId", "") <> "") Then
                    ApprovalStatusId = CInt(LobjURLMessage.GetParam("ApprovalStatusId", ""))
                End If

                BillStatusId = 0
                If (LobjURLMessage.GetParam("BillStatusId", "") <> "") Then
                    BillStatusId = CInt(LobjURLMessage.GetParam("BillStatusId", ""))
                End If

                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_DeptLabourBrowse")

                Params.Add("@ProjNo", ProjNoIn)
                Params.Add("@LabourNo", vStoreno)
                Params.Add("@ContractorId", contno)

                Params.Add("@Billedonly", BillStatusId)
                Params.Add("@ApprovedOnly", ApprovalStatusId)
                ' BillId keeps 0 unless DeptBill_Id is a positive integer. It is passed as
                ' @BillId.
                Params.Add("@BillId", BillId)

                Params.Add("@DebitContractorId", contno)

                ' The DateTime default, DateTime.MinValue, stands for an absent date and is sent
                ' as Nothing. A parsed date is sent as itself, because Convert.ToDateTime on a
                ' DateTime returns the same value.
                If (GRN_Date = Nothing) Then
                    Params.Add("@FromDate ", GRN_Date)
                Else
                    Params.Add("@FromDate ", Convert.ToDateTime(GRN_Date))
                End If

                If (EntryToDate = Nothing) Then
                    Params.Add("@ToDate  ", EntryToDate)
                Else
                    Params.Add("@ToDate  ", Convert.ToDateTime(EntryToDate))
                End If

                Params.Add("@TreeID", Tree_id)

                TmpFileName = "XML_SITE_ExpRpt_DeptLabourBrowse.xml"
            ' Stock_Browse assigns MatCat and MatNo straight into Integers, so both must be
            ' numeric. ProjNo and the store id stay as text.
            Case "Stock_Browse"
                Dim TypeValue, PASSING_NO As Integer
                Dim Tmp_Todate, TmpProjNo As String
                Dim Finyrstart, project_code, description, vFinance_year, MaterialCat, MaterialNo As String

                maincatno = LobjURLMessage.GetParam("MatCat", "")
                matno = LobjURLMessage.GetParam("MatNo", "")
                If (LobjURLMessage.GetParam("ProjNo", "") <> "") Then
                    ProjNo = LobjURLMessage.GetParam("ProjNo", "")
                End If
                If (LobjURLMessage.GetParam("StoreId", "") <> "") Then
                    ' TmpStoreNo stays Nothing when StoreId is empty, and @StoreNo then receives
                    ' Nothing.
                    TmpStoreNo = LobjURLMessage.GetParam("StoreId", "")

                End If

                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockBrowse")

                Params.Add("@ProjNos", ProjNo)
                Params.Add("@StoreNo", TmpStoreNo)
                Params.Add("@MaterialNo", matno)
                Params.Add("@McatID", maincatno)
                TmpFileName = "XML_SITE_ExpRpt_StockBrowse.XML"
            ' MaterialTranReports passes only the project, the two dates, and the user and host
            ' names. The material and category values read here are not among its parameters.
            Case "MaterialTranReports" 'Material Transaction Reports
                ProjNo = LobjURLMessage.GetParam("Projectno", "")
                MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                LstrUser_Name = LobjURLMessage.GetParam("UserName", "")
                LstrCom_Name = LobjURLMessage.GetParam("HostName", "")
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                maincatno = LobjURLMessage.GetParam("MaterialCatNo", 0)
                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_MaterialTrans")
                Params.Add("@Project_id", ProjNo)
                Params.Add("@FromDate", GRN_Date)
                Params.Add("@ToDate", EntryToDate)
                Params.Add("@User_name", LstrUser_Name)
                Params.Add("@Host_name", LstrCom_Name)
                TmpFileName = "XML_SITE_ExpRpt_MaterialTrans.xml"
            ' StockReports picks one of four procedures by ReportId. Any other number, including
            ' the default 0, adds no parameters and leaves TmpFileName empty.
            Case "StockReports"
                Dim ReportId As Integer
                ' Convert.ToInt32 is given the GetParam result with a default of 0. A non-numeric
                ' string throws FormatException.
                ReportId = Convert.ToInt32(LobjURLMessage.GetParam("ReportId", 0))

                ' GUID is read with a default of 0. Cases 3 and 4 pass it as @GUID, and it is also
                ' handed to Services.ReportCall after the Select.
                GUID = LobjURLMessage.GetParam("GUID", 0)
                matno = LobjURLMessage.GetParam("Materialno", 0)
                TmpStoreNo = LobjURLMessage.GetParam("Storeno", "")
                MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                ProjNo = LobjURLMessage.GetParam("Projectno", "")
                ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                ' The MatCatno text is kept in the String maincathd and used as @MCat1_Id by the
                ' stock register.
                maincathd = LobjURLMessage.GetParam("MatCatno", "")
                LstrUser_Name = LobjURLMessage.GetParam("LoginName", "")
                LstrCom_Name = LobjURLMessage.GetParam("HostName", "")
                ' Each case adds its own complete key set and XML file name. A key from one case
                ' never reaches another case's procedure.
                Select Case ReportId
                    Case 1 'Stock Transaction Reports
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockTransaction")
                        Params.Add("@Project_id", ProjNo)
                        Params.Add("@FromDate", GRN_Date)
                        Params.Add("@ToDate", EntryToDate)
                        Params.Add("@User_Name", LstrUser_Name)
                        Params.Add("@Comp_Name", LstrCom_Name)
                        TmpFileName = "XML_SITE_ExpRpt_StockTransaction.xml"
                    Case 2 '  Stock Register
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockRegister")
                        Params.Add("@Project_Id", ProjNo)
                        Params.Add("@StoreNos", TmpStoreNo)
                        Params.Add("@MCat1_Id", maincathd)
                        Params.Add("@MatNo", matno)
                        TmpFileName = "XML_SITE_ExpRpt_StockRegister.xml"
                    Case 3 'Back Dated Stock reports
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockBackDated")
                        Params.Add("@GUID", GUID)
                        TmpFileName = "XML_SITE_ExpRpt_StockBackDated.xml"
                    Case 4 'Stock Ageing              
                        Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockAgeing")
                        Params.Add("@ProjectName", ProjectName)
                        Params.Add("@Filter1", MaterialName)
                        Params.Add("@Filter2", "")
                        Params.Add("@User_Name", LstrUser_Name)
                        Params.Add("@Host_Name", LstrCom_Name)
                        Params.Add("@GUID", GUID)
                        TmpFileName = "XML_SITE_ExpRpt_StockAgeing.xml"
                End Select
            ' Stock_Register_Contractor uses its own contractorno variable for @Cont_No instead of
            ' the shared contno.
            Case "Stock_Register_Contractor"
                Dim vflag As Integer
                Dim val As Integer
                Dim contractorno As Integer
                matno = LobjURLMessage.GetParam("Materialno", 0)
                contractorno = LobjURLMessage.GetParam("Contno", 0)
                ReceivingStoreNo = LobjURLMessage.GetParam("Storeno", 0)
                MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                ' Projectno is converted with Convert.ToInt32 into ProjNoIn, so this report sends
                ' @Project_id as a number.
                ProjNoIn = Convert.ToInt32(LobjURLMessage.GetParam("Projectno", 0))
                ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                LstrUser_Name = LobjURLMessage.GetParam("UserName", "")
                LstrCom_Name = LobjURLMessage.GetParam("HostName", "")
                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_ContMatBrowse")
                Params.Add("@Project_id", ProjNoIn)
                Params.Add("@Store_id", ReceivingStoreNo)
                Params.Add("@Cont_No", contractorno)
                Params.Add("@Material_no", matno)
                Params.Add("@FromDate", GRN_Date)
                Params.Add("@ToDate", EntryToDate)
                Params.Add("@User_Name", LstrUser_Name)
                Params.Add("@Comp_Name", LstrCom_Name)
                TmpFileName = "XML_SITE_ExpRpt_ContMatBrowse.xml"
            ' In Stock_Summary, assigning the Storeno value to the String TmpStoreNo turns a
            ' numeric value into its text, which is sent as @Store_Id.
            Case "Stock_Summary"
                Dim MainStoreno, MatCatno As Integer
                Dim sMatCatno As Integer
                sMatCatno = LobjURLMessage.GetParam("MatCatID", 0)
                TmpStoreNo = LobjURLMessage.GetParam("Storeno", 0)
                MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                ProjNo = LobjURLMessage.GetParam("Projectno", "")
                ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                LstrUser_Name = LobjURLMessage.GetParam("UserName", "")
                LstrCom_Name = LobjURLMessage.GetParam("HostName", "")
                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockSummary")
                Params.Add("@Project_id", ProjNo)
                Params.Add("@Store_Id", TmpStoreNo)
                Params.Add("@FromDate", GRN_Date)
                Params.Add("@ToDate", EntryToDate)
                Params.Add("@User_Name", LstrUser_Name)
                Params.Add("@Comp_Name", LstrCom_Name)
                TmpFileName = "XML_SITE_ExpRpt_StockSummary.xml"
            ' Material_Reconcialation passes only the project number and the two dates. The other
            ' values read here are not parameters of its procedure.
            Case "Material_Reconcialation"

                matno = LobjURLMessage.GetParam("Materialno", 0)
                maincatno = LobjURLMessage.GetParam("MatCatno", 0)
                MaterialCatName = LobjURLMessage.GetParam("MatCatName", "")
                ReceivingStoreNo = LobjURLMessage.GetParam("Storeno", 0)
                MaterialName = LobjURLMessage.GetParam("MaterialName", "")
                ProjNoIn = Convert.ToInt32(LobjURLMessage.GetParam("Projectno", 0))
                ProjectName = LobjURLMessage.GetParam("ProjectName", "")
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_MatReconcilation")
                Params.Add("@Project_id", ProjNoIn)
                Params.Add("@FromDate", GRN_Date)
                Params.Add("@ToDate", EntryToDate)

                TmpFileName = "XML_SITE_ExpRpt_MatReconcilation.xml"

            ' Sales Order assigns every value straight into its target type with no empty check.
            ' CusomerId is the request name read exactly as written.
            Case "Sales Order"

                Dim SOId, SODetStatus, CustId, SODetStatusNo As Integer

                SOId = LobjURLMessage.GetParam("SO_Id", "")
                ProjNoIn = LobjURLMessage.GetParam("ProjectId", "")
                CustId = LobjURLMessage.GetParam("CusomerId", "")
                SODetStatus = LobjURLMessage.GetParam("Status", "")
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")
                matno = LobjURLMessage.GetParam("MaterialId", "")
                ' GUID is replaced by the request value here. It does not go into Params, but
                ' Services.ReportCall receives it.
                GUID = LobjURLMessage.GetParam("GUID", "")


                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SOBrowse")
                Params.Add("@ProjNo", ProjNoIn)
                Params.Add("@Cust_id", CustId)
                Params.Add("@SO_Id", SOId)
                Params.Add("@SODetail_status", SODetStatus)
                Params.Add("@Mat_No", matno)
                Params.Add("@FromDate", GRN_Date)
                Params.Add("@ToDate", EntryToDate)
                TmpFileName = "XML_SITE_ExpRpt_SOBrowse.xml"
            ' Bill Browse fills each numeric filter only from non-empty text, so an empty filter
            ' leaves that variable at 0.
            Case "Bill Browse"

                Dim Bill_Id, PartyId, partyType, SalesStatus As Integer

                If (LobjURLMessage.GetParam("ProjNo", "") <> "") Then
                    ProjNoIn = Convert.ToInt32(LobjURLMessage.GetParam("ProjNo", ""))
                End If
                If (LobjURLMessage.GetParam("Bill_Id", "") <> "") Then
                    Bill_Id = LobjURLMessage.GetParam("Bill_Id", "")


                End If
                If (LobjURLMessage.GetParam("PartyId", "") <> "") Then
                    PartyId = LobjURLMessage.GetParam("PartyId", "")

                End If
                If (LobjURLMessage.GetParam("Partytype", "") <> "") Then
                    partyType = LobjURLMessage.GetParam("Partytype", "")

                End If
                If (LobjURLMessage.GetParam("Status", "") <> "") Then
                    SalesStatus = LobjURLMessage.GetParam("Status", "")

                End If

                ' The date range is assigned without a guard, so FromDate and ToDate must be
                ' convertible to DateTime.
                GRN_Date = LobjURLMessage.GetParam("FromDate", "")
                EntryToDate = LobjURLMessage.GetParam("ToDate", "")

                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SalesBillBrowse")
                Params.Add("@ProjNo", ProjNoIn)
                Params.Add("@Party_id", PartyId)
                Params.Add("@Party_Type", partyType)
                Params.Add("@Bill_id", Bill_Id)
                ' @Issue_No is always 0 for the sales bill report.
                Params.Add("@Issue_No", 0)
                Params.Add("@Status", SalesStatus)
                Params.Add("@From_Date", GRN_Date)
                Params.Add("@To_Date", EntryToDate)
                TmpFileName = "XML_SITE_ExpRpt_SalesBillBrowse.xml"
            ' Quality_Check sends project, task tree, a date-filter flag, an optional date range,
            ' library number and status.
            Case "Quality_Check"
                Dim TreeId, FromDate, ToDate As String
                Dim LibNo, ProjectNo, IsDatefilter As Integer

                ' The request value is compared with 0 as a number, so empty or non-numeric text
                ' throws InvalidCastException here.
                If (LobjURLMessage.GetParam("lib_no", 0) <> 0 AndAlso Convert.ToInt32(LobjURLMessage.GetParam("lib_no", 0)) > 0) Then
                    LibNo = Convert.ToInt32(LobjURLMessage.GetParam("lib_no", 0))
                End If
                If (LobjURLMessage.GetParam("Tree_id", "") <> "") Then
                    TreeId = LobjURLMessage.GetParam("Tree_id", "")
                End If
                If (LobjURLMessage.GetParam("ProjNo", 0) <> 0 AndAlso Convert.ToInt32(LobjURLMessage.GetParam("ProjNo", 0)) > 0) Then
                    ProjNoIn = Convert.ToInt32(LobjURLMessage.GetParam("ProjNo", 0))
                End If
                ' LibNo is assigned here whatever the guard above decided. Any integer, including
                ' 0 or a negative number, therefore reaches @Lib_No.
                LibNo = Convert.ToInt32(LobjURLMessage.GetParam("lib_no", 0))
                GRN_Status = LobjURLMessage.GetParam("Status", "")
                ' IsDatefilter is converted to Integer with no empty check and passed as
                ' @IsDatefilter.
                IsDatefilter = LobjURLMessage.GetParam("IsDatefilter", "")
                If IsNothing(LobjURLMessage.GetParam("FromDate", "")) = False Then
                    If LobjURLMessage.GetParam("FromDate", "") <> "" Then
                        FromDate = LobjURLMessage.GetParam("FromDate", "")
                    End If
                End If
                If IsNothing(LobjURLMessage.GetParam("ToDate", "")) = False Then
                    If LobjURLMessage.GetParam("ToDate", "") <> "" Then
                        ToDate = LobjURLMessage.GetParam("ToDate", "")
                    End If
                End If
                Params.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_QualityCheck")
                Params.Add("@proj_no", ProjNoIn)
                Params.Add("@TaskTreeID", TreeId)
                Params.Add("@IsDatefilter", IsDatefilter)
                ' A FromDate or ToDate left as Nothing sends Nothing. Otherwise Convert.ToDateTime
                ' parses the text with the current culture, and unparseable text throws
                ' FormatException outside the Try block.
                If (FromDate = Nothing) Then
                    Params.Add("@FromDate ", FromDate)
                Else
                    Params.Add("@FromDate ", Convert.ToDateTime(FromDate))
                End If

                If (ToDate = Nothing) Then
                    Params.Add("@ToDate  ", ToDate)
                Else
                    Params.Add("@ToDate  ", Convert.ToDateTime(ToDate))
                End If

                Params.Add("@Lib_No", LibNo)
                Params.Add("@Status", GRN_Status)
                TmpFileName = "XML_SITE_ExpRpt_QualityCheck.xml"
        End Select
        ' ResponseValue starts as a new object so the Catch block has an instance to mark as
        ' failed when an error happens before GeneratePDF returns.
        Dim ResponseValue As New ExportExcelResponse
        ' Only this block is guarded. Exceptions raised while reading request values in the Select
        ' above are not caught here and reach the caller.
        Try
            ' Services.ReportCall turns the site-view report type, the XML file name and GUID into
            ' a file path. A path to a missing file stops the export through the IOException
            ' below.
            xmlFilePath = Services.ReportCall(EnumSetting.ReportType.SiteView, TmpFileName, GUID)
            If (Not File.Exists(xmlFilePath)) Then
                ' The IOException is caught just below, which turns it into a failed response. A
                ' missing stock browse definition gives the message
                ' "XML_SITE_ExpRpt_StockBrowse.XML Not Found --- >
                ' XML_SITE_ExpRpt_StockBrowse.XML".
                Throw New IOException(TmpFileName & " Not Found")
            End If

            ' logoimg
            Dim imgpath As String = Services.ReportCall(EnumSetting.ReportType.SiteView, "login-logo.PNG", LobjURLMessage.GetParam("GUID", "").ToString())
            ' The logo path is resolved from the raw GUID request text, not the GUID variable.
            ' When that file does not exist, a fixed web image address takes its place, so a
            ' missing logo never stops the PDF.
            If (Not File.Exists(imgpath)) Then
                imgpath = "http://www.dordezo.example/images/dordezo-logo.jpg"
            End If

            ' GeneratePDF receives the parameter dictionary, the verified XML path, the page index
            ' and root directory name passed into this method, and the logo path. Its response
            ' replaces the placeholder object.
            ResponseValue = GeneratePDF(Params, xmlFilePath, PageIndex, xmlrootdirectoryname, imgpath)

            ' An unsuccessful response is turned into an exception so it goes through the same
            ' Catch block and gets the file name appended to its client message.
            If (Not ResponseValue.IsSuccess) Then
                Throw New Exception(ResponseValue.ClientMessage)
            End If

        Catch ex As Exception
            ' The Catch sets IsSuccess and ClientMessage on whichever object ResponseValue holds
            ' at that moment: the response GeneratePDF returned, or the placeholder when the
            ' failure came earlier. The message is the exception text, " --- > " and the XML file
            ' name.
            ResponseValue.IsSuccess = False
            ResponseValue.ClientMessage = ex.Message + " --- > " + TmpFileName

        End Try
        ' The caller always gets a response object from the guarded part. Success or failure is
        ' read from IsSuccess, and the reason from ClientMessage.
        Return ResponseValue
    End Function

End Class
