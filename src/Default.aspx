<%@ Page Language="C#" AutoEventWireup="false" Inherits="_Default" %>
<%@ Register Assembly="CrystalDecisions" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title><%= Session["Lics"] %></title></head>
<body>
    <form id="DocumentR" runat="server">
        <CR:CrystalReportViewer ID="myCrystalReportViewer" runat="server" />
        <asp:Button ID="Button1" runat="server" Text="Close" />
        <asp:Label ID="Label1" runat="server" Text="-1" Visible="false" />
    </form>
</body>
</html>
