<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Reports.aspx.vb" Inherits="Online.Reports" %>
<%@ Register Assembly="Microsoft.ReportViewer.WebForms" Namespace="Microsoft.Reporting.WebForms" TagPrefix="rsweb" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Reports</title>
</head>
<body>
    <form id="frmReport" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <rsweb:ReportViewer ID="ReportViewer1" runat="server" />
    </form>
</body>
</html>
