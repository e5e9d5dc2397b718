<%@ Page Inherits="FreeEbookExample_C.LinkInvalidChoice" AutoEventWireup="false" %>
<html>
<head><title>Download link</title></head>
<body>
  <p><asp:Label id="lblLinkInvalid" runat="server" Visible="false">This download link is not valid.</asp:Label></p>
  <p><asp:Label id="lblExpired" runat="server" Visible="false">This download link has expired.</asp:Label></p>
  <p><asp:Label id="lblIP" runat="server" Visible="false">This download link has already been used from too many computers.</asp:Label></p>
  <p><asp:Label id="lblServerError" runat="server" Visible="false">The server could not check this download link. Please try again later.</asp:Label></p>
  <p><asp:Label id="lblExcluded" runat="server" Visible="false">Another eBook has already been chosen with this link.</asp:Label></p>
</body>
</html>
