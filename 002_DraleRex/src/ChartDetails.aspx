<%@ Page AutoEventWireup="false" Inherits="DraleRex.ChartDetails" %>
<html><body><form id="frmReport" runat="server">
<asp:Label id="lblDatabase" runat="server" />
<asp:DropDownList id="cmbMonths" runat="server" AutoPostBack="true"><asp:ListItem>Current</asp:ListItem></asp:DropDownList>
<asp:Label id="lblreport" runat="server" /><asp:DropDownList id="cmbReport" runat="server" />
<asp:Chart id="chartProduct" runat="server"><Series><asp:Series Name="S" /></Series><ChartAreas><asp:ChartArea Name="A" /></ChartAreas></asp:Chart>
<asp:Label id="Label1" runat="server" /><asp:TextBox id="txtExpenseDay" runat="server" />
<asp:Chart id="chartProductCurrent" runat="server"><Series><asp:Series Name="S" /></Series><ChartAreas><asp:ChartArea Name="A" /></ChartAreas></asp:Chart>
<asp:Chart id="chartAdHoc" runat="server"><Series><asp:Series Name="S" /></Series><ChartAreas><asp:ChartArea Name="A" /></ChartAreas></asp:Chart>
</form></body></html>
