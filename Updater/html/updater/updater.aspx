<%@ Page Language="C#" Inherits="_WebForm1" AutoEventWireup="false" %>
<html>
<head id="Head1" runat="server"><%= GetHeadContent() %></head>
<body onload="<%= GetBodyOnLoad() %>">
  <%= GetBodyContent() %>
  <form id="Form1" runat="server">
    <h2><asp:Label id="LblTitle" runat="server" Text="BravoBex Updater" /></h2>
    <p><asp:Label id="LabelHelp" runat="server" /></p>
    <p><asp:Label id="LblMessage" runat="server" /></p>
    <asp:PlaceHolder id="PlaceHolder1" runat="server" />
    <asp:PlaceHolder id="PlaceHolder2" runat="server" />
    <asp:Table id="KeyTable" runat="server">
      <asp:TableRow>
        <asp:TableCell CssClass="updater_pending">Pending restart</asp:TableCell>
        <asp:TableCell CssClass="updater_notavail">Not available</asp:TableCell>
      </asp:TableRow>
    </asp:Table>
    <p>
      <asp:Button id="ButPrev" runat="server" Text="Previous" />
      <asp:Button id="ButNext" runat="server" Text="Next" />
      <asp:Button id="ButMore" runat="server" Text="More Updates" />
      <asp:Button id="ButCancelPending" runat="server" Text="Cancel Pending" />
    </p>
  </form>
</body>
</html>
