<%@ Page AutoEventWireup="false" Inherits="DraleRex.ChartDetailsMonthly" %>
<html><body><form id="frmChartDetails" runat="server">
<asp:Label id="lblDatabase" runat="server" />
<asp:DropDownList id="cmbMonths" runat="server" AutoPostBack="true"><asp:ListItem>Current</asp:ListItem></asp:DropDownList>
<asp:Chart id="chartProduct" runat="server"><Series><asp:Series Name="S" /></Series><ChartAreas><asp:ChartArea Name="A" /></ChartAreas></asp:Chart>
<asp:Chart id="chartProductCurrent" runat="server"><Series><asp:Series Name="S" /></Series><ChartAreas><asp:ChartArea Name="A" /></ChartAreas></asp:Chart>
</form></body></html>
