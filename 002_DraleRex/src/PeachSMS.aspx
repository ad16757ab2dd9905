<%@ Page AutoEventWireup="false" Inherits="DraleRex.PeachSMS" %>
<html><head id="Head1" runat="server"><title>SMS</title></head><body><form id="form1" runat="server">
<asp:Label id="Label1" runat="server" Text="Mobile" /> <asp:TextBox id="txtMobile" runat="server" /><br />
<asp:Label id="Label2" runat="server" Text="Message" /> <asp:TextBox id="txtMessage" runat="server" TextMode="MultiLine" /><br />
<asp:Label id="Label3" runat="server" Text="User" /> <asp:TextBox id="txtUserName" runat="server" /><br />
<asp:Label id="Label4" runat="server" Text="Password" /> <asp:TextBox id="txtPassword" runat="server" TextMode="Password" /><br />
<asp:Button id="btnSendSMS" runat="server" Text="Send" /> <asp:ImageButton id="ImageButton1" runat="server" Visible="false" /><br />
<asp:Label id="Label5" runat="server" Text="Status" /> <asp:TextBox id="txtStatus" runat="server" />
</form></body></html>
