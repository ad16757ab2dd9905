<%@ Page AutoEventWireup="false" Inherits="DraleRex.Reports" %>
<html><head id="Head1" runat="server"><title>Report</title></head>
<body><form id="frmReport" runat="server"><input type="submit" value="Show report" /></form></body></html>
