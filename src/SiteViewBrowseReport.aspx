<%@ Page Language="C#" AutoEventWireup="false" Inherits="SiteViewBrowseReport" %>
<%@ Register Assembly="App" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Site Report</title>
    <script type="text/javascript">
        function fileUrl(path) {
            return path.replace(/\\/g, "/");
        }
        function ShowPDFViwer(response) {
            var viewer = document.getElementById("PDFReports");
            viewer.style.display = "block";
            viewer.innerHTML = '<iframe id="PDFFrame" style="width:100%;height:90vh" src="' + fileUrl(response.PDFFileName) + '"></iframe>';
        }
        function ExportExcel(response) {
            var message = document.getElementById("lblMessage");
            if (!response.IsSuccess) {
                message.innerText = response.ClientMessage || "Export failed";
                return;
            }
            var list = document.getElementById("ExcelFiles");
            for (var i = 0; i < response.ExportExcelFileList.length; i++) {
                var link = document.createElement("a");
                link.href = fileUrl(response.ExportExcelFileList[i].FileName);
                link.download = link.href.split("/").pop();
                link.innerText = link.download;
                list.appendChild(link);
                list.appendChild(document.createElement("br"));
            }
        }
        function HidePrint() {
            document.getElementById("ExcelFiles").style.display = "none";
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="lblrepotName" runat="server" />
        <asp:Label ID="lblMessage" runat="server" />
        <asp:HiddenField ID="hdfDev" runat="server" />
        <input type="hidden" id="hdParentPage" runat="server" />
        <asp:HiddenField ID="hdfPageName" runat="server" />
        <asp:HiddenField ID="HiddenField1" runat="server" />
        <div id="ExcelFiles"></div>
        <CR:CrystalReportViewer ID="CRReport" runat="server" />
        <div id="PDFReports" runat="server" style="display:none"></div>
    </form>
</body>
</html>
