<%@ Page AutoEventWireup="false" Inherits="DraleRex.XLReport" %>
<html><body><form id="frmReport" runat="server">
<asp:Label id="lblDatabase" runat="server" />
<asp:DropDownList id="cmbMonths" runat="server" AutoPostBack="true"><asp:ListItem>Current</asp:ListItem>
<asp:ListItem>January</asp:ListItem><asp:ListItem>February</asp:ListItem><asp:ListItem>March</asp:ListItem><asp:ListItem>April</asp:ListItem><asp:ListItem>May</asp:ListItem><asp:ListItem>June</asp:ListItem>
<asp:ListItem>July</asp:ListItem><asp:ListItem>August</asp:ListItem><asp:ListItem>September</asp:ListItem><asp:ListItem>October</asp:ListItem><asp:ListItem>November</asp:ListItem><asp:ListItem>December</asp:ListItem></asp:DropDownList>
<asp:Label id="lblreport" runat="server" /><asp:DropDownList id="cmbReport" runat="server" />
</form></body></html>
