<%@ Page Language="C#" Inherits="HS_Calendar" AutoEventWireup="false" %>
<html>
<head><title>Event Calendar</title></head>
<body>
  <form id="form1" runat="server">
    <asp:Calendar id="HSCal" runat="server" SelectionMode="Day" />
    <br />
    <asp:TextBox id="DateSelect" runat="server" Width="442px" />
  </form>
</body>
</html>
