Imports System.Data.SqlClient
Imports BusinessLogicLayer
Imports System.Web.UI
Imports System.Web.Security
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports Microsoft.Web.Administration
Imports System.Web.Services
Imports Newtonsoft.Json
Imports System.Web.Script.Services
Imports System.Reflection.Emit
Imports System.Web.UI.HtmlControls
Imports System.Collections.Specialized

Partial Class SiteViewBrowseReport
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds a ListDictionary from the query string and hands it to CreateExcel. The dictionary
    ''' holds the stored procedure under "SPName" and its "@" parameters, and the ReportFor value
    ''' picks which ones. CreateExcel runs the procedure through ReportExportBL and writes the Excel
    ''' pages. Each Case reads its own set of query keys, and one local often means different things
    ''' in different cases. For example, dGRNFromDate holds the PO, issue, work or requisition
    ''' from-date depending on the case.
    ''' </summary>
    Private Sub DisplayExcel()
        Dim cntrlist As ListDictionary
        Dim msg As New URLMessage()

        ' Locals that a case never sets keep their type defaults: Boolean False, Integer 0, Date
        ' DateTime.MinValue and String Nothing. ReportExportBL.ExportExcelReport swaps Nothing for
        ' DBNull.Value, so only the Nothing strings reach the procedure as SQL NULL. Zero, False
        ' and MinValue are sent as values.
        Dim filter_Deleted As Boolean
        Dim filter_Excluded As Boolean
        Dim filter_Rejected As Boolean
        Dim filter_Retained As Boolean
        Dim filter_UnBilled As Boolean
        Dim filter_Suppwise As Boolean

        Dim iGRN_Type As Integer
        Dim iConId As Integer
        Dim iMasta_No As Integer
        Dim iStoreNo As Integer
        Dim iIssue_Type As Integer
        Dim iSupp_No As Integer
        Dim iMat_No As Integer
        Dim iMCat1 As Integer
        Dim iChallanNo As Integer
        Dim iMaterialId As Integer

        Dim iPONo As Integer
        Dim iPoSrNo As Integer
        Dim iPoType As Integer
        Dim iReqSlipNO As Integer

        Dim reportFor As String
        Dim sProjNo As String
        Dim sProjName As String
        Dim sCatName As String
        Dim sCMatCatNo As String
        Dim sMaterialName As String
        Dim iHPartyId As Integer
        Dim iHSname As Integer
        Dim sEntryFromDate As String
        Dim sEntryToDate As String
        Dim sFromTime As String
        Dim sToTime As String
        Dim sFromReqnDate As String
        Dim sToReqDate As String
        Dim sChallanNo As String
        Dim filter_status As String

        Dim dChallanDate As DateTime
        Dim dGRNFromDate As DateTime
        Dim dGRNToDate As DateTime
        Dim dFromReturnDate As Date
        Dim dToReturnDate As Date
        Dim From_Date As Date
        Dim To_Date As Date

        Dim iDateFilter As Integer
        Dim iProNo As Integer
        ' Holds the GUID query value in the cases that read one. It is sent as @GUID and also
        ' passed to CreateExcel, which looks for the logo under that number. Cases that never read
        ' it pass 0.
        Dim lngStoreNo As Integer

        '-------------------------GateEntry------------------------------------
        Dim iBillNo As Integer
        Dim lngLabourNo As Integer
        Dim sGUID As String
        Dim iOpt_TestDate As Integer
        Dim iGRNStatus As Integer
        Dim sPOSRNo As Integer
        Dim sIssueType As String
        Dim lblTaskText As String
        Dim sTaskText As String
        Dim ViewMode As Integer
        Dim sEwayBillType As String
        Dim sDateFilter As String
        Dim iEwayBillId As Integer
        Dim bRequisition As Boolean
        Dim iExtraRe As Integer
        Dim iExtraReq As Integer
        Dim sRoleId As String
        Dim sUserId1 As String
        Dim sReqnFromDate As String
        Dim sReqnToDate As String
        Dim sReqdFromDate As String
        Dim sReqdToDate As String
        Dim iDateValues As Integer
        Dim PoId As Integer

        '-------------------------workcompletion------------------------------------
        Dim lngContractorNo As Integer
        Dim bUnApproved As Boolean
        Dim bOnlyBilled As Boolean
        Dim bApproved As Boolean
        Dim sLabourName As String
        Dim sContName As String
        Dim sWoName As String
        Dim SExecutedByName As String
        Dim lExecutedBy As Integer
        Dim iWorkord_No As Integer
        Dim iWorRevNo As Integer
        Dim sTreename As String
        Dim sTreeId As String
        Dim sUserName As String
        Dim sHostName As String
        Dim sHostName1 As String
        Dim sPartyName As String
        Dim sStoreNo As String
        Dim sMcat_id As Integer
        Dim iApprovalStatusId As Integer
        Dim iBillStatusId As Integer
        Dim iBillId As Integer
        Dim iCustGroup As Integer
        Dim iSoNo As Integer
        Dim piSoStatus As Integer
        Dim iStatus1 As Integer

        'Quality
        Dim iScno As Integer
        Dim TreeID As String
        Dim datFrom As String
        Dim dateTo As String
        Dim datFilter As Integer

        ' Every case that sends a user name parameter built from UserName first replaces this
        ' session value with one from the query string.
        Dim UserName As String = Session("username")
        Dim str As String = ""

        ' These start as "" or 0 rather than Nothing. So a case that leaves sProjNo or
        ' filter_status unset sends an empty string, not NULL, while the other string locals stay
        ' Nothing.
        sProjNo = ""
        filter_status = ""
        sHostName = ""
        iChallanNo = 0
        iMaterialId = 0
        cntrlist = New ListDictionary
        ' GetParam returns its default for an absent key, so a missing ReportFor comes back as "".
        ' The Select below is then skipped and cntrlist keeps no entries.
        reportFor = msg.GetParam("ReportFor", "").ToString()

        If reportFor <> String.Empty Then
            ' Each Case label is matched against the whole string, so the spacing in ReportFor
            ' must agree with the label, trailing spaces included.
            Select Case reportFor
                Case "GRN_Browse"
                    ' GetParam returns "" rather than Nothing for an absent key, so this IsNothing
                    ' test always passes. The inner <> "" test is what skips missing or empty
                    ' keys. Keys read later in this case overwrite earlier keys that fill the same
                    ' variable: GRNType after GRN_Type, SupplierId after SuppOrStoreNo, and
                    ' Projectno after ProjNo.
                    If Not IsNothing(msg.GetParam("ProjNo", "")) Then
                        If msg.GetParam("ProjNo", "") <> "" Then
                            sProjNo = msg.GetParam("ProjNo", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("challan_No", "")) Then
                        If msg.GetParam("challan_No", "") <> "" Then
                            ' challan_No goes through Server.UrlDecode. The ChallanNo key read
                            ' further down is taken as it comes and replaces this value when both
                            ' are present.
                            sChallanNo = Server.UrlDecode(msg.GetParam("challan_No", ""))
                        End If
                    Else
                        sChallanNo = "0"
                    End If

                    If Not IsNothing(msg.GetParam("GRN_Date", "")) Then
                        If msg.GetParam("GRN_Date", "") <> "" Then
                            ' Assigning text to a Date local uses VB's string-to-date conversion
                            ' under the current culture. Text that is not a date throws
                            ' InvalidCastException.
                            dGRNFromDate = msg.GetParam("GRN_Date", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("Challan_Date", "")) Then
                        If msg.GetParam("Challan_Date", "") <> "" Then
                            dChallanDate = msg.GetParam("Challan_Date", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("GrnStatus", "")) Then
                        If msg.GetParam("GrnStatus", "") <> "" Then
                            filter_status = msg.GetParam("GrnStatus", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("GRN_Type", "")) Then
                        If msg.GetParam("GRN_Type", "") <> "" Then
                            ' Assigning text to an Integer local converts it the same way, so text
                            ' that is not numeric throws InvalidCastException. The GRNType key
                            ' read below overrides this value when both keys are present.
                            iGRN_Type = msg.GetParam("GRN_Type", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("SuppOrStoreNo", "")) Then
                        If msg.GetParam("SuppOrStoreNo", "") <> "" Then
                            iSupp_No = msg.GetParam("SuppOrStoreNo", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("GRNType", "")) Then
                        If msg.GetParam("GRNType", "") <> "" Then
                            iGRN_Type = msg.GetParam("GRNType", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("Deleted", "")) Then
                        If msg.GetParam("Deleted", "") <> "" Then
                            ' A Boolean local accepts "True" or "False" text, or a number, where
                            ' any nonzero number counts as True. Other text throws
                            ' InvalidCastException.
                            filter_Deleted = msg.GetParam("Deleted", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("Excluded", "")) Then
                        If msg.GetParam("Excluded", "") <> "" Then
                            filter_Excluded = msg.GetParam("Excluded", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("ChallanNo", "")) Then
                        If msg.GetParam("ChallanNo", "") <> "" Then
                            sChallanNo = msg.GetParam("ChallanNo", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("MatCatNo", "")) Then
                        If msg.GetParam("MatCatNo", "") <> "" Then
                            sCMatCatNo = msg.GetParam("MatCatNo", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("MatCatName", "")) Then
                        If msg.GetParam("MatCatName", "") <> "" Then
                            sCatName = msg.GetParam("MatCatName", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("SuppWise", "")) Then
                        If msg.GetParam("SuppWise", "") <> "" Then
                            ' SuppWise decides the procedure at the end of this case. True picks
                            ' the supplier-wise export; False, or an absent key, picks the
                            ' item-wise one.
                            filter_Suppwise = msg.GetParam("SuppWise", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("Retained", "")) Then
                        If msg.GetParam("Retained", "") <> "" Then
                            filter_Retained = msg.GetParam("Retained", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("Rejected", "")) Then
                        If msg.GetParam("Rejected", "") <> "" Then
                            filter_Rejected = msg.GetParam("Rejected", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("ContName", "")) Then
                        If msg.GetParam("ContName", "") <> "" Then
                            sContName = msg.GetParam("ContName", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("Contno", "")) Then
                        If msg.GetParam("Contno", "") <> "" Then
                            iConId = msg.GetParam("Contno", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("SupplierId", "")) Then
                        If msg.GetParam("SupplierId", "") <> "" Then
                            iSupp_No = msg.GetParam("SupplierId", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("SupplierName", "")) Then
                        If msg.GetParam("SupplierName", "") <> "" Then
                            sPartyName = msg.GetParam("SupplierName", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("UnBilled", "")) Then
                        If msg.GetParam("UnBilled", "") <> "" Then
                            filter_UnBilled = msg.GetParam("UnBilled", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("MaterialName", "")) Then
                        If msg.GetParam("MaterialName", "") <> "" Then
                            sMaterialName = msg.GetParam("MaterialName", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("Materialno", "")) Then
                        If msg.GetParam("Materialno", "") <> "" Then
                            iMat_No = msg.GetParam("Materialno", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("ReceivingStoreNo", "")) Then
                        If msg.GetParam("ReceivingStoreNo", "") <> "" Then
                            iMasta_No = msg.GetParam("ReceivingStoreNo", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("IssuingStoreNo", "")) Then
                        If msg.GetParam("IssuingStoreNo", "") <> "" Then
                            iStoreNo = msg.GetParam("IssuingStoreNo", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("MaterialName", "")) Then
                        If msg.GetParam("MaterialName", "") <> "" Then
                            sMaterialName = msg.GetParam("MaterialName", "")
                        End If
                    End If


                    If Not IsNothing(msg.GetParam("Projectno", "")) Then
                        If msg.GetParam("Projectno", "") <> "" Then
                            sProjNo = msg.GetParam("Projectno", "")
                        End If
                    End If

                    If Not IsNothing(msg.GetParam("ProjectName", "")) Then
                        If msg.GetParam("ProjectName", "") <> "" Then
                            sProjName = msg.GetParam("ProjectName", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("DateSelection", "")) Then
                        If msg.GetParam("DateSelection", "") <> "" Then
                            ' DateSelection picks which pair of dates is read. 0 reads FromDate
                            ' and ToDate, 1 reads EntryFromDate and EntryToDate, and any other
                            ' number reads ChallanFromDate and ChallanToDate. An absent key leaves
                            ' 0.
                            iDateFilter = msg.GetParam("DateSelection", "")
                        End If
                    End If

                    ' For example, with DateSelection=1 only @EntryFromDate and @EntryToDate carry
                    ' dates. @FromDate and @ToDate were never set, and the challan pair is set to
                    ' Nothing below, so the procedure gets NULL for all four.
                    If iDateFilter = 0 Then
                        If Not IsNothing(msg.GetParam("FromDate", "")) Then
                            If msg.GetParam("FromDate", "") <> "" Then
                                sFromReqnDate = msg.GetParam("FromDate", "")
                                ' The value is parsed with Convert.ToDateTime under the current
                                ' culture and rewritten as yyyy/MM/dd. In that format "/" stands
                                ' for the culture's date separator, and the procedure receives the
                                ' text, not a Date. Text that can't be parsed throws
                                ' FormatException.
                                sFromReqnDate = Convert.ToDateTime(sFromReqnDate).ToString("yyyy/MM/dd")
                            End If
                        End If

                        If Not IsNothing(msg.GetParam("ToDate", "")) Then
                            If msg.GetParam("ToDate", "") <> "" Then
                                sToReqDate = msg.GetParam("ToDate", "")
                                sToReqDate = Convert.ToDateTime(sToReqDate).ToString("yyyy/MM/dd")
                            End If
                        End If

                        sEntryFromDate = Nothing
                        sEntryToDate = Nothing
                        sFromTime = Nothing
                        sToTime = Nothing
                    ElseIf iDateFilter = 1 Then
                        If Not IsNothing(msg.GetParam("EntryFromDate", "")) Then
                            If msg.GetParam("EntryFromDate", "") <> "" Then
                                sEntryFromDate = msg.GetParam("EntryFromDate", "")
                                sEntryFromDate = Convert.ToDateTime(sEntryFromDate).ToString("yyyy/MM/dd")
                            End If
                        End If

                        If Not IsNothing(msg.GetParam("EntryToDate", "")) Then
                            If msg.GetParam("EntryToDate", "") <> "" Then
                                sEntryToDate = msg.GetParam("EntryToDate", "")
                                sEntryToDate = Convert.ToDateTime(sEntryToDate).ToString("yyyy/MM/dd")
                            End If
                        End If

                        ' dGRNFromDate may already hold the GRN_Date value read above. Setting a
                        ' Date to Nothing puts it back to DateTime.MinValue.
                        dGRNFromDate = Nothing
                        dGRNToDate = Nothing
                        sFromTime = Nothing
                        sToTime = Nothing

                    Else
                        If Not IsNothing(msg.GetParam("ChallanFromDate", "")) Then
                            If msg.GetParam("ChallanFromDate", "") <> "" Then
                                sFromTime = msg.GetParam("ChallanFromDate", "")
                                sFromTime = Convert.ToDateTime(sFromTime).ToString("yyyy/MM/dd")
                            End If
                        End If

                        If Not IsNothing(msg.GetParam("ChallanToDate", "")) Then
                            If msg.GetParam("ChallanToDate", "") <> "" Then
                                sToTime = msg.GetParam("ChallanToDate", "")
                                sToTime = Convert.ToDateTime(sToTime).ToString("yyyy/MM/dd")
                            End If
                        End If

                        sEntryFromDate = Nothing
                        sEntryToDate = Nothing
                        dGRNFromDate = Nothing
                        dGRNToDate = Nothing
                    End If
                    If Not IsNothing(msg.GetParam("WBSFilter_Treename", "")) Then
                        If msg.GetParam("WBSFilter_Treename", "") <> "" Then
                            sTreename = msg.GetParam("WBSFilter_Treename", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("GUID", "")) Then
                        ' The text is compared with 0 as a number, so only a positive GUID is
                        ' kept. Text that is not numeric throws InvalidCastException.
                        If Not msg.GetParam("GUID", "") = "" AndAlso msg.GetParam("GUID", "") > 0 Then
                            lngStoreNo = msg.GetParam("GUID", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("UserName", "")) Then
                        If msg.GetParam("UserName", "") <> "" Then
                            sUserName = msg.GetParam("UserName", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("HostName", "")) Then
                        If msg.GetParam("HostName", "") <> "" Then
                            ' HostName fills sHostName1, which is sent as @Comp_Name. sHostName,
                            ' used by the stock cases, is a separate variable.
                            sHostName1 = msg.GetParam("HostName", "")
                        End If
                    End If
                    ' A missing challan number leaves sChallanNo as Nothing, and VB's = treats
                    ' Nothing as equal to "", so that request also takes this branch. Only an
                    ' absent, empty or "0" challan number chooses a procedure.
                    If sChallanNo = "0" Or sChallanNo = "" Then
                        If filter_Suppwise Then
                            ' The ".." between the database and the name makes SQL Server use the
                            ' default schema. ExportExcelReport uses this "SPName" entry as the
                            ' command text and sends every other entry as a parameter named by its
                            ' trimmed key.
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_GRNSuppwise")    '---Stored procedure name to fetch data
                            cntrlist.Add("@FromDate", sFromReqnDate)
                            cntrlist.Add("@ToDate", sToReqDate)
                            cntrlist.Add("@Project_Id", sProjNo)
                            cntrlist.Add("@SupplierId", iSupp_No)
                            ' @Mcat1_Id gets the MatCatNo text unchanged, while the supplier,
                            ' material and store ids go as Integers.
                            cntrlist.Add("@Mcat1_Id", sCMatCatNo)
                            cntrlist.Add("@mat_No1", iMat_No)
                            cntrlist.Add("@ContractorId", iConId)
                            cntrlist.Add("@Receiving_store1", iMasta_No)
                            cntrlist.Add("@Issuing_Store", iStoreNo)
                            ' AddWithValue sends these Boolean flags as bit values, so an unset
                            ' flag goes as 0, not NULL.
                            cntrlist.Add("@OnlyUnbilled", filter_UnBilled)
                            cntrlist.Add("@OnlyRetain", filter_Retained)
                            cntrlist.Add("@OnlyReject", filter_Rejected)
                            cntrlist.Add("@Dbc_Type", iGRN_Type)
                            cntrlist.Add("@GRN_Status", filter_status)
                            cntrlist.Add("@EntryFromDate", sEntryFromDate)
                            cntrlist.Add("@EntryToDate", sEntryToDate)
                            cntrlist.Add("@User_Name", sUserName)
                            cntrlist.Add("@Comp_Name", sHostName1)
                            ' This is 0 unless a positive GUID was given above.
                            cntrlist.Add("@GUID", lngStoreNo)
                            cntrlist.Add("@ChallanFromDate", sFromTime)
                            cntrlist.Add("@ChallanToDate", sToTime)
                        Else
                            ' The item-wise procedure gets the same parameter names and values as
                            ' the supplier-wise one.
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_GRNItemwise")    '---Stored procedure name to fetch data
                            cntrlist.Add("@FromDate", sFromReqnDate)
                            cntrlist.Add("@ToDate", sToReqDate)
                            cntrlist.Add("@Project_Id", sProjNo)
                            cntrlist.Add("@SupplierId", iSupp_No)
                            cntrlist.Add("@Mcat1_Id", sCMatCatNo)
                            cntrlist.Add("@mat_No1", iMat_No)
                            cntrlist.Add("@ContractorId", iConId)
                            cntrlist.Add("@Receiving_store1", iMasta_No)
                            cntrlist.Add("@Issuing_Store", iStoreNo)
                            cntrlist.Add("@OnlyUnbilled", filter_UnBilled)
                            cntrlist.Add("@OnlyRetain", filter_Retained)
                            cntrlist.Add("@OnlyReject", filter_Rejected)
                            cntrlist.Add("@Dbc_Type", iGRN_Type)
                            cntrlist.Add("@GRN_Status", filter_status)
                            cntrlist.Add("@EntryFromDate", sEntryFromDate)
                            cntrlist.Add("@EntryToDate", sEntryToDate)
                            cntrlist.Add("@User_Name", sUserName)
                            cntrlist.Add("@Comp_Name", sHostName1)
                            cntrlist.Add("@GUID", lngStoreNo)
                            cntrlist.Add("@ChallanFromDate", sFromTime)
                            cntrlist.Add("@ChallanToDate", sToTime)
                        End If
                    End If

                Case "GRN_PO"
                    iPONo = 0
                    iPoType = 0
                    iPoSrNo = 0
                    ' Every value in this case is assigned without a presence check. An absent
                    ' numeric or date key becomes "", which throws InvalidCastException, so each
                    ' key must be present. The zeroes set just above are always overwritten.
                    iSupp_No = msg.GetParam("SupplierId", "")
                    iMat_No = msg.GetParam("MaterialNo", "")
                    iPONo = msg.GetParam("PoNo", "")
                    iMCat1 = msg.GetParam("MatCat", "")
                    sTreeId = msg.GetParam("Tree_Id", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    sProjNo = msg.GetParam("ProjNo", "")
                    iPoType = msg.GetParam("PoTypeId", "")
                    iPoSrNo = msg.GetParam("Posr_no", "")
                    filter_status = msg.GetParam("Status", "")
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SitePOBrowse")   '---Stored procedure name to fetch data
                    cntrlist.Add("@Supplier_Id", iSupp_No)
                    cntrlist.Add("@Material_No", iMat_No)
                    cntrlist.Add("@PO_No", iPONo)
                    cntrlist.Add("@MCat1_id", iMCat1)
                    ' @Form_C is always 0 for this export, and the PO date range comes from
                    ' FromDate and ToDate.
                    cntrlist.Add("@Form_C", 0)
                    cntrlist.Add("@podetail_status", filter_status)
                    cntrlist.Add("@Tree_id", sTreeId)
                    cntrlist.Add("@Po_DateFrom", dGRNFromDate)
                    cntrlist.Add("@Po_DateTo", dGRNToDate)
                    cntrlist.Add("@Project_Id", sProjNo)
                    cntrlist.Add("@POType_Id", iPoType)
                    cntrlist.Add("@PO_SrNo", iPoSrNo)

                Case "GTN_Browse"
                    sGUID = msg.GetParam("GUID", "")
                    ' Val reads the leading number and gives 0 for empty or non-numeric text. So,
                    ' unlike the plain assignments in the other cases, a missing GUID here doesn't
                    ' throw.
                    lngStoreNo = Val(sGUID)
                    ' Convert.ToInt32 throws FormatException on "", so DateType and GRN_Status
                    ' must both be present.
                    iOpt_TestDate = Convert.ToInt32(msg.GetParam("DateType", ""))
                    iGRNStatus = Convert.ToInt32(msg.GetParam("GRN_Status", ""))
                    If Not IsNothing(msg.GetParam("ProjNo", "")) Then
                        If msg.GetParam("ProjNo", "") <> "" Then
                            ' A value of zero or below leaves iProNo at 0.
                            If Convert.ToInt32(msg.GetParam("ProjNo", "")) > 0 Then                 'For all projects pass -1
                                iProNo = Convert.ToInt32(msg.GetParam("ProjNo", ""))
                            End If
                        End If
                    End If
                    ' Both dates are required, because "" can't be converted to a Date.
                    From_Date = msg.GetParam("From_Date", "")
                    To_Date = msg.GetParam("To_Date", "")

                    If Not IsNothing(msg.GetParam("MaterialCat_Id", "")) Then
                        ' Comparing the text with 0 converts it to a number, and "" throws
                        ' InvalidCastException. So MaterialCat_Id, Material_Id and PO_No must be
                        ' present even when their value is 0.
                        If msg.GetParam("MaterialCat_Id", "") <> 0 Then
                            iMCat1 = msg.GetParam("MaterialCat_Id", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("Material_Id", "")) Then
                        If msg.GetParam("Material_Id", "") <> 0 Then
                            iMat_No = msg.GetParam("Material_Id", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("PO_No", "")) Then
                        If msg.GetParam("PO_No", "") <> 0 Then
                            sPOSRNo = msg.GetParam("PO_No", "")
                        End If
                    End If
                    ' Only project, date range, material, date type and GUID are sent to this
                    ' procedure.
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_GTNBrowse")    '---Stored procedure name to fetch data
                    cntrlist.Add("@Project_Id", iProNo)
                    cntrlist.Add("@FromDate", From_Date)
                    cntrlist.Add("@ToDate", To_Date)
                    cntrlist.Add("@Material_No", iMat_No)
                    cntrlist.Add("@opt_TestDate", iOpt_TestDate)
                    cntrlist.Add("@GUID", lngStoreNo)

                Case "Issue_Browse"
                    ' Assigning 0 stores the text "0". An absent challan_No then replaces it with
                    ' "", because GetParam's default is "".
                    sChallanNo = 0

                    If Not IsNothing(msg.GetParam("challan_No", "")) Then
                        sChallanNo = msg.GetParam("challan_No", "")
                    End If

                    ' Val gives 0 for "", "0" or non-numeric text. Only such challan values lead
                    ' into the filter reading and the procedure choice below.
                    If Val(sChallanNo) = 0 Then
                        If Not IsNothing(msg.GetParam("ProjNo", "")) Then
                            sProjNo = msg.GetParam("ProjNo", "")
                        End If
                        If Not IsNothing(msg.GetParam("ToDate", "")) Then
                            ' FromDate and ToDate are assigned without an empty check, so both
                            ' must be valid dates when this branch runs.
                            dGRNToDate = msg.GetParam("ToDate", "")
                        End If
                        If Not IsNothing(msg.GetParam("FromDate", "")) Then
                            dGRNFromDate = msg.GetParam("FromDate", "")
                        End If

                        If Not IsNothing(msg.GetParam("Cont_No", "")) Then
                            If msg.GetParam("Cont_No", "") <> "" Then
                                iConId = msg.GetParam("Cont_No", "")
                            End If
                        End If
                        If Not IsNothing(msg.GetParam("Issuing_Store", "")) Then
                            If msg.GetParam("Issuing_Store", "") <> "" Then
                                iMasta_No = msg.GetParam("Issuing_Store", "")
                            End If
                        End If
                        If Not IsNothing(msg.GetParam("Mat_No", "")) Then
                            If msg.GetParam("Mat_No", "") <> "" Then
                                iMat_No = msg.GetParam("Mat_No", "")
                            End If
                        End If
                        If Not IsNothing(msg.GetParam("Issue_Type", "")) Then
                            If msg.GetParam("Issue_Type", "") <> "" Then
                                iIssue_Type = msg.GetParam("Issue_Type", "")
                            End If
                        End If
                        If Not IsNothing(msg.GetParam("TaskStoreSuppNo", "")) Then
                            If msg.GetParam("TaskStoreSuppNo", "") <> "" Then
                                iSupp_No = msg.GetParam("TaskStoreSuppNo", "")
                            End If
                        End If
                        If Not IsNothing(msg.GetParam("MCat1_Id", "")) Then
                            If msg.GetParam("MCat1_Id", "") <> "" Then
                                iMCat1 = msg.GetParam("MCat1_Id", "")
                            End If
                        End If

                        If Not IsNothing(msg.GetParam("TaskName", "")) Then
                            lblTaskText = msg.GetParam("TaskName", "")
                        End If

                        If Not IsNothing(msg.GetParam("Issue_Type", "")) Then
                            sIssueType = msg.GetParam("Issue_Type", "")
                        End If

                        If Not IsNothing(msg.GetParam("WBSFilter_Treename", "")) Then
                            If msg.GetParam("WBSFilter_Treename", "") <> "" Then
                                sTreename = msg.GetParam("WBSFilter_Treename", "")
                            End If
                        End If
                        If Not IsNothing(msg.GetParam("WBSFilter_TreeId", "")) Then
                            If msg.GetParam("WBSFilter_TreeId", "") <> "" Then
                                sTreeId = msg.GetParam("WBSFilter_TreeId", "")
                            End If
                        End If
                        ' IsMaterialwisew is compared with 1 as a number. 1 picks the item-wise
                        ' issue register and any other number picks the plain register. An absent
                        ' key gives "", which throws InvalidCastException.
                        If msg.GetParam("IsMaterialwisew", "") = 1 Then
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_IssueRegItemiwse")   '---Stored procedure name to fetch data
                            cntrlist.Add("@Fromdate", dGRNFromDate)
                            cntrlist.Add("@Todate", dGRNToDate)
                            cntrlist.Add("@Project_Id", sProjNo)
                            cntrlist.Add("@issuing_store", iMasta_No)
                            cntrlist.Add("@mat_No", iMat_No)
                            cntrlist.Add("@Cont_No", iConId)
                            cntrlist.Add("@Issue_Type", iIssue_Type)
                            ' @challan_No carries whatever text made Val return 0 above, such as
                            ' "" or "0".
                            cntrlist.Add("@challan_No", sChallanNo)
                            cntrlist.Add("@TaskStoreSuppNo", iSupp_No)
                            cntrlist.Add("@MCat1_Id", iMCat1)
                            ' @Invoice_No is always 0, and @TaskTreeID is Nothing, so NULL, when
                            ' WBSFilter_TreeId was missing or empty.
                            cntrlist.Add("@Invoice_No", 0)
                            cntrlist.Add("@TaskTreeID", sTreeId)
                        Else
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_IssueReg")   '---Stored procedure name to fetch data
                            cntrlist.Add("@Fromdate", dGRNFromDate)
                            cntrlist.Add("@Todate", dGRNToDate)
                            cntrlist.Add("@Project_Id", sProjNo)
                            cntrlist.Add("@issuing_store", iMasta_No)
                            cntrlist.Add("@mat_No", iMat_No)
                            cntrlist.Add("@Cont_No", iConId)
                            cntrlist.Add("@Issue_Type", iIssue_Type)
                            cntrlist.Add("@challan_No", sChallanNo)
                            cntrlist.Add("@TaskStoreSuppNo", iSupp_No)
                            cntrlist.Add("@MCat1_Id", iMCat1)
                            cntrlist.Add("@Invoice_No", 0)
                            cntrlist.Add("@TaskTreeID", sTreeId)
                        End If
                    End If
                    'Issue Requst Slip Browse 
                Case "Issue Requst Slip Browse "
                    ' This Case label ends with a space, so ReportFor must include that trailing
                    ' space to reach it. Fromdate and ToDate are local to this case and are the
                    ' values sent as @From and @To.
                    Dim Fromdate As Date
                    Dim ToDate As Date

                    ' Assigned without a check, so FromDate and ToDate must be valid dates.
                    Fromdate = msg.GetParam("FromDate", "")
                    ToDate = msg.GetParam("ToDate", "")

                    iMCat1 = 0
                    iMat_No = 0
                    ViewMode = 0

                    ' The IsNothing test always passes here too, so ViewMode is converted even
                    ' when absent, and "" can't become an Integer. The keys also compared with
                    ' String.Empty are the optional ones.
                    If Not IsNothing(msg.GetParam("ViewMode", "")) Then
                        ViewMode = msg.GetParam("ViewMode", "")
                    End If
                    If Not IsNothing(msg.GetParam("Projectno", "")) Then
                        sProjNo = msg.GetParam("Projectno", "")
                    End If

                    If Not IsNothing(msg.GetParam("ProjectName", "")) Then
                        sProjName = msg.GetParam("ProjectName", "")
                    End If

                    If Not IsNothing(msg.GetParam("FromDate", "")) Then
                        dGRNFromDate = msg.GetParam("FromDate", "")
                    End If
                    If Not IsNothing(msg.GetParam("ToDate", "")) Then
                        dGRNToDate = msg.GetParam("ToDate", "")
                    End If
                    If Not IsNothing(msg.GetParam("Materialno", "")) Then
                        If msg.GetParam("Materialno", "") <> String.Empty Then
                            ' Convert.ToInt32 throws FormatException for non-numeric text and
                            ' OverflowException for values outside the Integer range.
                            iMat_No = Convert.ToInt32(msg.GetParam("Materialno", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("MatCat", "")) Then
                        If msg.GetParam("MatCat", "") <> String.Empty Then
                            iMCat1 = Convert.ToInt32(msg.GetParam("MatCat", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("IssueSoreId", "")) Then
                        If msg.GetParam("IssueSoreId", "") <> String.Empty Then
                            iMasta_No = Convert.ToInt32(msg.GetParam("IssueSoreId", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("TaskName", "")) Then
                        If msg.GetParam("TaskName", "") <> String.Empty Then
                            sTaskText = msg.GetParam("TaskName", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("TreeId", "")) Then
                        If msg.GetParam("TreeId", "") <> String.Empty Then
                            sTreeId = msg.GetParam("TreeId", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("IssueType", "")) Then
                        If msg.GetParam("IssueType", "") <> String.Empty Then
                            iIssue_Type = Convert.ToInt32(msg.GetParam("IssueType", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("ReqiSlipNo", "")) Then
                        If msg.GetParam("ReqiSlipNo", "") <> String.Empty Then
                            iReqSlipNO = Convert.ToInt32(msg.GetParam("ReqiSlipNo", ""))
                        End If
                    End If
                    ' Status is sent as text; an absent key gives "".
                    filter_status = msg.GetParam("Status", "")
                    'Stored procedure name to fetch data
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_IssueReqSlipBrowse")   '---Stored procedure name to fetch data
                    cntrlist.Add("@Proj_Id", sProjNo)
                    cntrlist.Add("@tree_id", sTreeId)
                    cntrlist.Add("@From", Fromdate)
                    cntrlist.Add("@To", ToDate)
                    cntrlist.Add("@ViewMode", ViewMode)
                    cntrlist.Add("@Store_No", iMasta_No)
                    cntrlist.Add("@Mat_Cat1", iMCat1)
                    cntrlist.Add("@Material_id", iMat_No)
                    cntrlist.Add("@Status", filter_status)
                    ' The two category codes and the reason are fixed at 0, 0 and "".
                    cntrlist.Add("@Category_Code", 0)
                    cntrlist.Add("@Category_Code2", 0)
                    cntrlist.Add("@Reason", "")
                    ' Neither iConId nor lngStoreNo is read in this case, so @ContractorId and
                    ' @GUID both go as 0, and CreateExcel gets 0 for its logo lookup.
                    cntrlist.Add("@ContractorId", iConId)
                    cntrlist.Add("@RequisiSlipNo", iReqSlipNO)
                    cntrlist.Add("@GUID", lngStoreNo)
                Case "Material Return Browse"
                    ' An absent ProjNo gives "" from GetParam, which matches sProjNo's starting
                    ' value.
                    If Not IsNothing(msg.GetParam("ProjNo", "")) Then
                        sProjNo = msg.GetParam("ProjNo", "")
                    End If
                    If Not IsNothing(msg.GetParam("StoreId", "")) Then
                        If msg.GetParam("StoreId", "") <> String.Empty Then
                            iMasta_No = Convert.ToInt32(msg.GetParam("StoreId", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("Materialno", "")) Then
                        If msg.GetParam("Materialno", "") <> String.Empty Then
                            iMat_No = Convert.ToInt32(msg.GetParam("Materialno", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("SupplierId", "")) Then
                        If msg.GetParam("SupplierId", "") <> String.Empty Then
                            iSupp_No = Convert.ToInt32(msg.GetParam("SupplierId", ""))
                        End If
                    End If

                    ' Both return dates are required, because "" can't be converted to a Date.
                    dFromReturnDate = msg.GetParam("FromDate", "")
                    dToReturnDate = msg.GetParam("ToDate", "")
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_MatRetBrowse")   '---Stored procedure name to fetch data
                    cntrlist.Add("@Project_Id", sProjNo)
                    cntrlist.Add("@StoreId", iMasta_No)
                    cntrlist.Add("@MatId", iMat_No)
                    cntrlist.Add("@SupplierId", iSupp_No)
                    cntrlist.Add("@Fromdate", dFromReturnDate)
                    cntrlist.Add("@Todate", dToReturnDate)
                    ' No GUID is read in this case, so @GUID is 0.
                    cntrlist.Add("@GUID", lngStoreNo)
                Case "EwayBillBrowse"
                    Dim dEwayFromDate As Date
                    Dim dEwayToDate As Date
                    dEwayFromDate = msg.GetParam("FromDate", "")
                    dEwayToDate = msg.GetParam("ToDate", "")
                    ' IssGRN_Type and DateFilter are sent as the text given, or "" when absent.
                    ' EWayBill_Id is converted to an Integer, so it must be numeric.
                    If Not IsNothing(msg.GetParam("IssGRN_Type", "")) Then       '' ---type of EwayBill
                        sEwayBillType = msg.GetParam("IssGRN_Type", "")
                    End If
                    If Not IsNothing(msg.GetParam("DateFilter", "")) Then        '' ---date range selection
                        sDateFilter = msg.GetParam("DateFilter", "")
                    End If
                    If Not IsNothing(msg.GetParam("EWayBill_Id", "")) Then
                        iEwayBillId = msg.GetParam("EWayBill_Id", "")
                    End If
                    ''Stored procedure name to fetch data
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_EWayBillBrowse")   '---Stored procedure name to fetch data
                    ' This export sends no @GUID, so CreateExcel gets 0 for its logo lookup.
                    cntrlist.Add("@EwayBillType", sEwayBillType)
                    cntrlist.Add("@EwayBillId", iEwayBillId)
                    cntrlist.Add("@DateFilter", sDateFilter)
                    cntrlist.Add("@FromDate", dEwayFromDate)
                    cntrlist.Add("@ToDate", dEwayToDate)

                Case "Requisition_Browse"
                    iMCat1 = 0
                    iMat_No = 0

                    If Not IsNothing(msg.GetParam("Projectno", "")) Then
                        sProjNo = msg.GetParam("Projectno", "")
                    End If
                    If Not IsNothing(msg.GetParam("ProjectName", "")) Then
                        sProjName = msg.GetParam("ProjectName", "")
                    End If
                    If Not IsNothing(msg.GetParam("FromDate", "")) Then
                        ' FromDate and ToDate are converted even when absent, so both must be
                        ' valid dates.
                        dGRNFromDate = msg.GetParam("FromDate", "")
                    End If
                    If Not IsNothing(msg.GetParam("ToDate", "")) Then
                        dGRNToDate = msg.GetParam("ToDate", "")
                    End If
                    If Not IsNothing(msg.GetParam("MatCatNo", "")) Then
                        If msg.GetParam("MatCatNo", "") <> String.Empty Then
                            iMCat1 = Convert.ToInt32(msg.GetParam("MatCatNo", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("MatCatName", "")) Then
                        sCatName = msg.GetParam("MatCatName", "")
                    End If
                    If Not IsNothing(msg.GetParam("MaterialName", "")) Then
                        sMaterialName = msg.GetParam("MaterialName", "")
                    End If
                    If Not IsNothing(msg.GetParam("Materialno", "")) Then
                        If msg.GetParam("Materialno", "") <> String.Empty Then
                            iMat_No = Convert.ToInt32(msg.GetParam("Materialno", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("Status", "")) Then
                        If msg.GetParam("Status", "") <> "" Then
                            filter_status = msg.GetParam("Status", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("ExtraReq", "")) Then
                        ' The text is compared as a Boolean. "False" or "0" gives 0, while "True"
                        ' or any nonzero number gives 1. An absent key gives "", which throws
                        ' InvalidCastException.
                        If msg.GetParam("ExtraReq", "") = False Then
                            iExtraRe = 0
                        Else
                            iExtraRe = 1
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("Requisition", "")) Then
                        If msg.GetParam("Requisition", "") = False Then
                            bRequisition = False
                        Else
                            bRequisition = True
                        End If
                    End If
                    ' MatTreeId, Userid and Roleid are optional. When one is missing, its local
                    ' stays Nothing and is sent as NULL.
                    If msg.GetParam("MatTreeId", "") <> "" Then
                        sTreeId = msg.GetParam("MatTreeId", "")
                    End If
                    If msg.GetParam("Userid", "") <> "" Then
                        sUserId1 = msg.GetParam("Userid", "")
                    End If
                    If msg.GetParam("Roleid", "") <> "" Then
                        sRoleId = msg.GetParam("Roleid", "")
                    End If
                    ''Stored procedure name to fetch data
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SiteReqBrowseSumm")
                    cntrlist.Add("@ProjNoList", sProjNo)
                    cntrlist.Add("@MatCatId", iMCat1)
                    cntrlist.Add("@MatId", iMat_No)
                    cntrlist.Add("@Status", filter_status)
                    cntrlist.Add("@ExtraRequisition", iExtraRe)
                    ' A Date still at DateTime.MinValue, the value of an unset Date, is sent as
                    ' Nothing and so as NULL. The trailing spaces in this key are removed by the
                    ' Trim in ExportExcelReport, so the parameter is @FromReqnDate.
                    If dGRNFromDate = DateTime.MinValue Then
                        cntrlist.Add("@FromReqnDate ", Nothing)
                    Else
                        cntrlist.Add("@FromReqnDate ", Convert.ToDateTime(dGRNFromDate))
                    End If
                    If dGRNToDate = DateTime.MinValue Then
                        cntrlist.Add("@ToReqnDate  ", Nothing)
                    Else
                        cntrlist.Add("@ToReqnDate  ", Convert.ToDateTime(dGRNToDate))
                    End If
                    ' On a String, = Nothing is also True for "". sTreeId is only ever given
                    ' non-empty text above, so this sends NULL exactly when MatTreeId was missing
                    ' or empty.
                    If sTreeId = Nothing Then
                        cntrlist.Add("@TreeId", Nothing)
                    Else
                        cntrlist.Add("@TreeId", sTreeId)
                    End If
                    cntrlist.Add("@RoleId", sRoleId)
                    cntrlist.Add("@UserId", sUserId1)

                Case "Requisition_BrowseDetails"
                    'Stored procedure name to fetch data
                    If msg.GetParam("Fromdate", "") <> "" Then
                        ' Both dates are optional here; when one is absent, its local keeps
                        ' DateTime.MinValue.
                        dGRNFromDate = CDate((msg.GetParam("Fromdate", "")).ToString)
                    End If
                    If msg.GetParam("Todate", "") <> "" Then
                        dGRNToDate = CDate((msg.GetParam("Todate", "")).ToString)
                    End If
                    If msg.GetParam("IsSummariseprint", "") <> "" Then
                        ' IsSummariseprint picks the procedure below: 1 gives the summary export
                        ' and any other value the detail export. An absent key leaves 0.
                        iExtraReq = CInt((msg.GetParam("IsSummariseprint", "")).ToString)
                    End If
                    iMCat1 = 0
                    iMat_No = 0
                    PoId = 0
                    iDateValues = 0
                    If Not IsNothing(msg.GetParam("Projectno", "")) Then
                        sProjNo = msg.GetParam("Projectno", "")
                    End If
                    If Not IsNothing(msg.GetParam("ProjectName", "")) Then
                        sProjName = msg.GetParam("ProjectName", "")
                    End If
                    If Not IsNothing(msg.GetParam("Status", "")) Then
                        If msg.GetParam("Status", "") <> "" Then
                            filter_status = msg.GetParam("Status", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("MatCatNo", "")) Then
                        If msg.GetParam("MatCatNo", "") <> String.Empty Then
                            iMCat1 = Convert.ToInt32(msg.GetParam("MatCatNo", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("Materialno", "")) Then
                        If msg.GetParam("Materialno", "") <> String.Empty Then
                            iMat_No = Convert.ToInt32(msg.GetParam("Materialno", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("ExtraReq", "")) Then
                        ' GetParam's default is a String, so the 0 becomes "0" and an absent
                        ' ExtraReq gives 0. Present text must convert to an Integer.
                        iExtraRe = msg.GetParam("ExtraReq", 0)
                    End If
                    If Not IsNothing(msg.GetParam("PoNo", "")) Then
                        If msg.GetParam("PoNo", "") <> String.Empty Then
                            PoId = Convert.ToInt32(msg.GetParam("PoNo", ""))
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("SuppNo", "")) Then
                        If msg.GetParam("SuppNo", "") <> String.Empty Then
                            iSupp_No = msg.GetParam("SuppNo", "")
                        End If
                    End If
                    If Not IsNothing(msg.GetParam("DateValues", "")) Then
                        If msg.GetParam("DateValues", "") <> String.Empty Then
                            iDateValues = msg.GetParam("DateValues", "")
                        End If
                    End If
                    ' DateValues decides which range the dates fill. 0 fills the requisition
                    ' range, and anything else fills the required range. For example, with
                    ' DateValues=1, @FromReqddate and @ToReqdDate get the dates while
                    ' @FromReqnDate and @ToReqnDate go as NULL.
                    If iDateValues = 0 Then
                        ' The Date is turned into text under the current culture here, and
                        ' Convert.ToDateTime reads it back under the same culture below. An unset
                        ' date gives the text of DateTime.MinValue, not Nothing.
                        sReqnFromDate = dGRNFromDate
                        sReqnToDate = dGRNToDate
                        sReqdFromDate = Nothing
                        sReqdToDate = Nothing
                    Else
                        sReqdFromDate = dGRNFromDate
                        sReqdToDate = dGRNToDate
                        sReqnFromDate = Nothing
                        sReqnToDate = Nothing
                    End If
                    ''Stored procedure name to fetch data
                    If iExtraReq = 1 Then
                        cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SiteReqDetailBrowseSumm")   '---Stored procedure name to fetch datas
                        cntrlist.Add("@ProjNoList", sProjNo)
                        cntrlist.Add("@MatCatId", iMCat1)
                        cntrlist.Add("@MatId", iMat_No)
                        cntrlist.Add("@PONo", PoId)
                        cntrlist.Add("@SuppId", iSupp_No)
                        cntrlist.Add("@ReqHId", 0)
                        cntrlist.Add("@Status", filter_status)
                        cntrlist.Add("@ExtraRequisition", iExtraRe)
                        ' On a String, = Nothing is True for Nothing or "". In that case the value
                        ' sent is Nothing, which ExportExcelReport turns into NULL.
                        If sReqnFromDate = Nothing Then
                            cntrlist.Add("@FromReqnDate ", sReqnFromDate)
                        Else
                            cntrlist.Add("@FromReqnDate ", Convert.ToDateTime(sReqnFromDate))
                        End If
                        If sReqnToDate = Nothing Then
                            cntrlist.Add("@ToReqnDate  ", sReqnToDate)
                        Else
                            ' A requisition to-date of day D is sent as midnight at the start of
                            ' day D+1, so requisitions timed any time on day D fall before it. The
                            ' required to-date further down gets no extra day.
                            cntrlist.Add("@ToReqnDate  ", Convert.ToDateTime(sReqnToDate).AddDays(1))
                        End If

                        If sReqdFromDate = Nothing Then
                            cntrlist.Add("@FromReqddate ", sReqdFromDate)
                        Else
                            cntrlist.Add("@FromReqddate ", Convert.ToDateTime(sReqdFromDate))
                        End If
                        If sReqdToDate = Nothing Then
                            cntrlist.Add("@ToReqdDate  ", sReqdToDate)
                        Else
                            cntrlist.Add("@ToReqdDate  ", Convert.ToDateTime(sReqdToDate))
                        End If
                    Else
                        ' The detail procedure gets the same parameter names and values as the
                        ' summary procedure above.
                        cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SiteReqDetailBrowse")   '---Stored procedure name to fetch datas
                        cntrlist.Add("@ProjNoList", sProjNo)
                        cntrlist.Add("@MatCatId", iMCat1)
                        cntrlist.Add("@MatId", iMat_No)
                        cntrlist.Add("@PONo", PoId)
                        cntrlist.Add("@SuppId", iSupp_No)
                        cntrlist.Add("@ReqHId", 0)
                        cntrlist.Add("@Status", filter_status)
                        cntrlist.Add("@ExtraRequisition", iExtraRe)
                        If sReqnFromDate = Nothing Then
                            cntrlist.Add("@FromReqnDate ", sReqnFromDate)
                        Else
                            cntrlist.Add("@FromReqnDate ", Convert.ToDateTime(sReqnFromDate))
                        End If
                        If sReqnToDate = Nothing Then
                            cntrlist.Add("@ToReqnDate  ", sReqnToDate)
                        Else
                            cntrlist.Add("@ToReqnDate  ", Convert.ToDateTime(sReqnToDate).AddDays(1))
                        End If

                        If sReqdFromDate = Nothing Then
                            cntrlist.Add("@FromReqddate ", sReqdFromDate)
                        Else
                            cntrlist.Add("@FromReqddate ", Convert.ToDateTime(sReqdFromDate))
                        End If
                        If sReqdToDate = Nothing Then
                            cntrlist.Add("@ToReqdDate  ", sReqdToDate)
                        Else
                            cntrlist.Add("@ToReqdDate  ", Convert.ToDateTime(sReqdToDate))
                        End If
                    End If

                Case "WC_Browse"
                    ' Projectno's 0 default becomes "0", so an absent project gives 0. The other
                    ' numeric, Boolean and date keys in this case are assigned with no check, so
                    ' each must be present, because "" can't be converted to those types.
                    iProNo = Convert.ToInt32(msg.GetParam("Projectno", 0))
                    sProjName = msg.GetParam("ProjectName", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    iConId = msg.GetParam("ContractorNo", "")
                    sContName = msg.GetParam("ContName", "")
                    filter_UnBilled = msg.GetParam("UnBilled", "")
                    lngLabourNo = msg.GetParam("LabourNo", "")
                    sLabourName = msg.GetParam("LabourName", "")
                    iWorkord_No = msg.GetParam("WONO", "")
                    sWoName = msg.GetParam("WONOName", "")
                    lExecutedBy = msg.GetParam("ExecutedBy", "")
                    SExecutedByName = msg.GetParam("ExecutedByName", "")
                    bOnlyBilled = msg.GetParam("Billed", "")
                    bApproved = msg.GetParam("Approved", "")
                    bUnApproved = msg.GetParam("UnApproved", "")
                    iWorRevNo = msg.GetParam("WORevNo", "")
                    sTreename = msg.GetParam("WBSFilter_Treename", "")
                    sTreeId = msg.GetParam("WBSFilter_TreeId", "")
                    lngStoreNo = msg.GetParam("GUID", "")

                    ''Stored procedure name to fetch data
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_WCBrowse")
                    cntrlist.Add("@ProjNo", iProNo)
                    cntrlist.Add("@LabourNo", lngLabourNo)
                    cntrlist.Add("@ContractorId", iConId)
                    cntrlist.Add("@WONO", iWorkord_No)
                    cntrlist.Add("@WoRevNo", iWorRevNo)
                    ' @SuppId carries the ExecutedBy id, and @Approved and @Billed carry the
                    ' Approved and Billed flags as bits.
                    cntrlist.Add("@SuppId", lExecutedBy)
                    cntrlist.Add("@Approved", bApproved)
                    cntrlist.Add("@Billed", bOnlyBilled)
                    If dGRNFromDate = DateTime.MinValue Then
                        cntrlist.Add("@FromDate ", dGRNFromDate)
                    Else
                        cntrlist.Add("@FromDate ", Convert.ToDateTime(dGRNFromDate))
                    End If
                    If dGRNToDate = DateTime.MinValue Then
                        cntrlist.Add("@ToDate  ", dGRNToDate)
                    Else
                        cntrlist.Add("@ToDate  ", Convert.ToDateTime(dGRNToDate))
                    End If
                    ' WBSFilter_TreeId was read with a "" default, so an absent tree id goes as an
                    ' empty string, not NULL.
                    cntrlist.Add("@Treeid", sTreeId)

                Case "Department_Labour_Browse"
                    ' Both dates are optional here; an absent one leaves DateTime.MinValue.
                    If msg.GetParam("FromDate", "") <> "" Then
                        dGRNFromDate = msg.GetParam("FromDate", "")
                    End If
                    If msg.GetParam("ToDate", "") <> "" Then
                        dGRNToDate = msg.GetParam("ToDate", "")
                    End If
                    If msg.GetParam("ProjNo", "") <> "" Then
                        ' A non-empty ProjNo is converted with Convert.ToInt32, so non-numeric
                        ' text throws FormatException. Only a positive value is kept; otherwise
                        ' iProNo stays 0.
                        If Convert.ToInt32(msg.GetParam("ProjNo", 0)) > 0 Then
                            iProNo = Convert.ToInt32(msg.GetParam("ProjNo", 0))
                        End If
                    End If
                    If msg.GetParam("Contractor", "") <> "" Then
                        If Convert.ToInt32(msg.GetParam("Contractor", 0)) > 0 Then
                            iConId = msg.GetParam("Contractor", 0)
                        End If
                    End If
                    If msg.GetParam("Labour_No", "") <> "" Then
                        If Convert.ToInt32(msg.GetParam("Labour_No", 0)) > 0 Then
                            lngLabourNo = Convert.ToInt32(msg.GetParam("Labour_No", 0))
                        End If
                    End If

                    If msg.GetParam("DeptBill_Id", "") <> "" Then
                        If Convert.ToInt32(msg.GetParam("DeptBill_Id", 0)) > 0 Then
                            iBillId = msg.GetParam("DeptBill_Id", 0)
                        End If
                    End If
                    ' Reset to "" so the tree id goes as an empty string, not NULL, when
                    ' WBSFilter_TreeId is absent.
                    sTreeId = ""
                    If Not IsNothing(msg.GetParam("WBSFilter_TreeId", "")) Then
                        If msg.GetParam("WBSFilter_TreeId", "") <> "" Then
                            sTreeId = msg.GetParam("WBSFilter_TreeId", "")
                        End If
                    End If
                    iApprovalStatusId = 0
                    If msg.GetParam("ApprovalStatusId", "") <> "" Then
                        ' The approval and bill status ids go as @ApprovedOnly and @Billedonly,
                        ' and each is 0 when its key is absent or empty.
                        iApprovalStatusId = msg.GetParam("ApprovalStatusId", "")
                    End If
                    iBillStatusId = 0
                    If msg.GetParam("BillStatusId", "") <> "" Then
                        iBillStatusId = msg.GetParam("BillStatusId", "")
                    End If
                    ''Stored procedure name to fetch data
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_DeptLabourBrowse")
                    cntrlist.Add("@ProjNo", iProNo)
                    cntrlist.Add("@LabourNo", lngLabourNo)
                    cntrlist.Add("@ContractorId", iConId)
                    cntrlist.Add("@Billedonly", iBillStatusId)
                    cntrlist.Add("@ApprovedOnly", iApprovalStatusId)
                    cntrlist.Add("@BillId", iBillId)
                    ' The same contractor id is sent as both @ContractorId and @DebitContractorId.
                    cntrlist.Add("@DebitContractorId", iConId)
                    If dGRNFromDate = DateTime.MinValue Then
                        cntrlist.Add("@FromDate ", dGRNFromDate)
                    Else
                        cntrlist.Add("@FromDate ", Convert.ToDateTime(dGRNFromDate))
                    End If
                    If dGRNToDate = DateTime.MinValue Then
                        cntrlist.Add("@ToDate  ", dGRNToDate)
                    Else
                        cntrlist.Add("@ToDate  ", Convert.ToDateTime(dGRNToDate))
                    End If
                    cntrlist.Add("@TreeID", sTreeId)
                Case "Stock_Browse"
                    ' MatCat and MatNo are assigned without a check, so both must be numeric.
                    iMCat1 = msg.GetParam("MatCat", "")
                    iMat_No = msg.GetParam("MatNo", "")
                    If msg.GetParam("ProjNo", "") <> "" Then
                        sProjNo = msg.GetParam("ProjNo", "")
                    End If
                    If msg.GetParam("StoreId", "") <> "" Then
                        sStoreNo = msg.GetParam("StoreId", "")
                    End If
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockBrowse")
                    cntrlist.Add("@ProjNos", sProjNo)
                    ' sStoreNo stays Nothing, so NULL, when StoreId is missing or empty, while
                    ' sProjNo falls back to its starting "".
                    cntrlist.Add("@StoreNo", sStoreNo)
                    cntrlist.Add("@MaterialNo", iMat_No)
                    cntrlist.Add("@McatID", iMCat1)
                Case "MaterialTranReports"
                    sProjNo = msg.GetParam("Projectno", "")
                    sMaterialName = msg.GetParam("MaterialName", "")
                    sProjName = msg.GetParam("ProjectName", "")
                    ' This replaces the session user name with the query's UserName, and the new
                    ' value is what @User_name carries.
                    UserName = msg.GetParam("UserName", "")
                    sHostName = msg.GetParam("HostName", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    iMCat1 = msg.GetParam("MaterialCatNo", 0)
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_MaterialTrans")
                    cntrlist.Add("@Project_id", sProjNo)
                    cntrlist.Add("@FromDate", dGRNFromDate)
                    cntrlist.Add("@ToDate", dGRNToDate)
                    cntrlist.Add("@User_name", UserName)
                    cntrlist.Add("@Host_name", sHostName)
                Case "StockReports"
                    Dim ReportId As Integer
                    ' ReportId selects one of four procedures below; any other value adds no
                    ' entries. An absent key gives "0", which converts to 0.
                    ReportId = Convert.ToInt32(msg.GetParam("ReportId", 0))
                    ' The 0 default becomes "0", so an absent GUID gives 0.
                    lngStoreNo = msg.GetParam("GUID", 0)
                    iMat_No = msg.GetParam("Materialno", 0)
                    sStoreNo = msg.GetParam("Storeno", "")
                    sMaterialName = msg.GetParam("MaterialName", "")
                    sProjNo = msg.GetParam("Projectno", "")
                    sProjName = msg.GetParam("ProjectName", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    ' The MatCatno text is sent unchanged as @MCat1_Id in the stock register
                    ' export.
                    sCMatCatNo = msg.GetParam("MatCatno", "")
                    UserName = msg.GetParam("LoginName", "")
                    sHostName = msg.GetParam("HostName", "")


                    Select Case ReportId
                        Case 1      'Stock and Transaction
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockTransaction")
                            cntrlist.Add("@Project_id", sProjNo)
                            cntrlist.Add("@FromDate", dGRNFromDate)
                            cntrlist.Add("@ToDate", dGRNToDate)
                            cntrlist.Add("@User_Name", UserName)
                            cntrlist.Add("@Comp_Name", sHostName)
                        Case 2      'Stock Register
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockRegister")
                            cntrlist.Add("@Project_Id", sProjNo)
                            cntrlist.Add("@StoreNos", sStoreNo)
                            cntrlist.Add("@MCat1_Id", sCMatCatNo)
                            cntrlist.Add("@MatNo", iMat_No)
                        Case 3     'Stock Back Dated
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockBackDated")
                            ' The back-dated export sends only the GUID.
                            cntrlist.Add("@GUID", lngStoreNo)
                        Case 4      'Stock Aging
                            cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockAgeing")
                            cntrlist.Add("@ProjectName", sProjName)
                            cntrlist.Add("@Filter1", sMaterialName)
                            ' @Filter2 is always "", while @Filter1 carries the material name.
                            cntrlist.Add("@Filter2", "")
                            cntrlist.Add("@User_Name", UserName)
                            cntrlist.Add("@Host_Name", sHostName)
                            cntrlist.Add("@GUID", lngStoreNo)
                    End Select
                Case "Stock_Register_Contractor"
                    'Contractor Stock register
                    iMat_No = msg.GetParam("Materialno", 0)
                    lngContractorNo = msg.GetParam("Contno", 0)
                    iMasta_No = msg.GetParam("Storeno", 0)
                    sMaterialName = msg.GetParam("MaterialName", "")
                    ' Projectno's default "0" gives 0 when absent, while both dates must be valid.
                    iProNo = Convert.ToInt32(msg.GetParam("Projectno", 0))
                    sProjName = msg.GetParam("ProjectName", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    UserName = msg.GetParam("UserName", "")
                    sHostName = msg.GetParam("HostName", "")
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_ContMatBrowse")
                    cntrlist.Add("@Project_id", iProNo)
                    cntrlist.Add("@Store_id", iMasta_No)
                    cntrlist.Add("@Cont_No", lngContractorNo)
                    cntrlist.Add("@Material_no", iMat_No)
                    cntrlist.Add("@FromDate", dGRNFromDate)
                    cntrlist.Add("@ToDate", dGRNToDate)
                    cntrlist.Add("@User_Name", UserName)
                    cntrlist.Add("@Comp_Name", sHostName)

                Case "Stock_Summary"
                    sMcat_id = msg.GetParam("MatCatID", 0)
                    ' Storeno's 0 default is the text "0", which is sent as @Store_Id when the key
                    ' is absent.
                    sStoreNo = msg.GetParam("Storeno", 0)
                    sMaterialName = msg.GetParam("MaterialName", "")
                    sProjNo = msg.GetParam("Projectno", "")
                    sProjName = msg.GetParam("ProjectName", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    UserName = msg.GetParam("UserName", "")
                    sHostName = msg.GetParam("HostName", "")


                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_StockSummary")
                    cntrlist.Add("@Project_id", sProjNo)
                    cntrlist.Add("@Store_Id", sStoreNo)
                    cntrlist.Add("@FromDate", dGRNFromDate)
                    cntrlist.Add("@ToDate", dGRNToDate)
                    cntrlist.Add("@User_Name", UserName)
                    cntrlist.Add("@Comp_Name", sHostName)



                Case "Material_Reconcialation"
                    iMat_No = msg.GetParam("Materialno", 0)
                    iMCat1 = msg.GetParam("MatCatno", 0)
                    sCatName = msg.GetParam("MatCatName", "")
                    iMasta_No = msg.GetParam("Storeno", 0)
                    sMaterialName = msg.GetParam("MaterialName", "")
                    iProNo = Convert.ToInt32(msg.GetParam("Projectno", 0))
                    sProjName = msg.GetParam("ProjectName", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    'Stored procedure name to fetch data
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_MatReconcilation")
                    ' The reconciliation export sends only the project and the date range.
                    cntrlist.Add("@Project_id", iProNo)
                    cntrlist.Add("@FromDate", dGRNFromDate)
                    cntrlist.Add("@ToDate", dGRNToDate)

                Case "Sales Order"
                    ' Every id and date in this case is assigned without a check, so each key must
                    ' be present and convertible.
                    iSoNo = msg.GetParam("SO_Id", "")
                    iProNo = msg.GetParam("ProjectId", "")
                    iCustGroup = msg.GetParam("CusomerId", "")
                    piSoStatus = msg.GetParam("Status", "")
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    iMat_No = msg.GetParam("MaterialId", "")
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SOBrowse")   '---Stored procedure name to fetch data
                    cntrlist.Add("@ProjNo", iProNo)
                    cntrlist.Add("@Cust_id", iCustGroup)
                    cntrlist.Add("@SO_Id", iSoNo)
                    cntrlist.Add("@SODetail_status", piSoStatus)
                    cntrlist.Add("@Mat_No", iMat_No)
                    cntrlist.Add("@FromDate", dGRNFromDate)
                    cntrlist.Add("@ToDate", dGRNToDate)

                Case "Bill Browse"
                    ' The project, bill, party, party type and status ids are optional and stay 0
                    ' when absent. FromDate and ToDate are required.
                    If msg.GetParam("ProjNo", "") <> "" Then
                        iProNo = Convert.ToInt32(msg.GetParam("ProjNo", ""))
                    End If
                    If msg.GetParam("Bill_Id", "") <> "" Then
                        iBillNo = msg.GetParam("Bill_Id", "")
                    End If
                    If msg.GetParam("PartyId", "") <> "" Then
                        iHPartyId = msg.GetParam("PartyId", "")
                    End If
                    If msg.GetParam("Partytype", "") <> "" Then
                        iHSname = msg.GetParam("Partytype", "")
                    End If
                    If msg.GetParam("Status", "") <> "" Then
                        iStatus1 = msg.GetParam("Status", "")
                    End If
                    dGRNFromDate = msg.GetParam("FromDate", "")
                    dGRNToDate = msg.GetParam("ToDate", "")
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_SalesBillBrowse")    '---Stored procedure name to fetch data
                    cntrlist.Add("@ProjNo", iProNo)
                    cntrlist.Add("@Party_id", iHPartyId)
                    cntrlist.Add("@Party_Type", iHSname)
                    cntrlist.Add("@Bill_id", iBillNo)
                    cntrlist.Add("@Issue_No", 0)
                    cntrlist.Add("@Status", iStatus1)
                    cntrlist.Add("@From_Date", dGRNFromDate)
                    cntrlist.Add("@To_Date", dGRNToDate)

                Case "Quality_Check"
                    ' The default "0" is compared with 0 as a number, so an absent lib_no is
                    ' skipped. Only a positive number is kept.
                    If msg.GetParam("lib_no", 0) <> 0 Then
                        If Convert.ToInt32(msg.GetParam("lib_no", 0)) > 0 Then
                            iScno = Convert.ToInt32(msg.GetParam("lib_no", 0))
                        End If
                    End If
                    If msg.GetParam("Tree_id", "") <> "" Then
                        TreeID = msg.GetParam("Tree_id", "")
                    End If
                    If msg.GetParam("ProjNo", 0) <> 0 Then
                        If Convert.ToInt32(msg.GetParam("ProjNo", 0)) > 0 Then
                            iProNo = Convert.ToInt32(msg.GetParam("ProjNo", 0))
                        End If
                    End If
                    filter_status = msg.GetParam("Status", "")
                    ' CInt("") throws InvalidCastException, so IsDatefilter must be present.
                    datFilter = CInt(msg.GetParam("IsDatefilter", ""))
                    If Not IsNothing(msg.GetParam("FromDate", "")) Then
                        ' datFrom and dateTo stay Nothing when absent and go as NULL. Otherwise
                        ' Convert.ToDateTime parses the text below.
                        If msg.GetParam("FromDate", "") <> "" Then datFrom = msg.GetParam("FromDate", "")
                    End If
                    If Not IsNothing(msg.GetParam("ToDate", "")) Then
                        If msg.GetParam("ToDate", "") <> "" Then dateTo = msg.GetParam("ToDate", "")
                    End If
                    cntrlist.Add("SPName", Catalog.HighriseReports & "..SP_SITE_ExpRpt_QualityCheck")    'Stored procedure name to fetch data(Sitevoice)
                    cntrlist.Add("@proj_no", iProNo)
                    cntrlist.Add("@TaskTreeID", TreeID)
                    cntrlist.Add("@IsDatefilter", datFilter)
                    If datFrom = Nothing Then
                        cntrlist.Add("@FromDate ", datFrom)
                    Else
                        cntrlist.Add("@FromDate ", Convert.ToDateTime(datFrom))
                    End If
                    If dateTo = Nothing Then
                        cntrlist.Add("@ToDate  ", dateTo)
                    Else
                        cntrlist.Add("@ToDate  ", Convert.ToDateTime(dateTo))
                    End If
                    cntrlist.Add("@Lib_No", iScno)
                    cntrlist.Add("@Status", filter_status)
            End Select
        End If

        'To create excel report
        Try
            ' CreateExcel runs the procedure named in cntrlist. When the result spans several
            ' pages, it sets "@PageIndex" in this same dictionary, and it sends the result to the
            ' page as a script call. lngStoreNo is the number it uses to find the logo.
            CreateExcel(cntrlist, lngStoreNo)
        Catch ex As Exception
            ' On failure the page is sent a call to its HidePrint script function. The exception
            ' thrown next carries only the original exception's message.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ajax", "HidePrint();", True)
            Throw New Exception(ex.Message)
        End Try
    End Sub
End Class
