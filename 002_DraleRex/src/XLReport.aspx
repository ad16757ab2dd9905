<%@ Page AutoEventWireup="false" Inherits="DraleRex.XLReport" %>
<html><body><form id="frmReport" runat="server">
<asp:Label id="lblDatabase" runat="server" />
<asp:DropDownList id="cmbMonths" runat="server" AutoPostBack="true"><asp:ListItem>Current</asp:ListItem></asp:DropDownList>
<asp:Label id="lblreport" runat="server" /><asp:DropDownList id="cmbReport" runat="server" />
</form></body></html>
