<%@ Page Inherits="FreeEbookExample_C.BookChoice" AutoEventWireup="false" %>
<html>
<head><title>Choose your free eBook</title></head>
<body>
  <p><asp:Label id="lblChoose" runat="server">Choose one of the eBooks below. Once you download one, the others are no longer offered.</asp:Label></p>
  <p><asp:Label id="lblChosen" runat="server">This is the eBook you chose. Click it to download it.</asp:Label></p>
  <asp:Panel id="Panel1" runat="server" />
</body>
</html>
