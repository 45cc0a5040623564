<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="SMS.aspx.vb" Inherits="Online.PeachSMS" %>
<!DOCTYPE html>
<html>
<head>
    <title>Send SMS</title>
</head>
<body>
    <form id="form1" runat="server">
    <div>
        <asp:ImageButton ID="ImageButton1" runat="server" AlternateText="SMS" />
        <p><asp:Label ID="Label1" runat="server" Text="Send an SMS" /></p>
        <p><asp:Label ID="Label2" runat="server" Text="Mobile" /> <asp:TextBox ID="txtMobile" runat="server" /></p>
        <p><asp:Label ID="Label3" runat="server" Text="Message" /> <asp:TextBox ID="txtMessage" runat="server" TextMode="MultiLine" Rows="4" Columns="40" /></p>
        <p><asp:Label ID="Label4" runat="server" Text="User name" /> <asp:TextBox ID="txtUserName" runat="server" /></p>
        <p><asp:Label ID="Label5" runat="server" Text="Password" /> <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
        <p><asp:Button ID="btnSendSMS" runat="server" Text="Send SMS" /></p>
        <p><asp:TextBox ID="txtStatus" runat="server" ReadOnly="true" Columns="60" /></p>
    </div>
    </form>
</body>
</html>
