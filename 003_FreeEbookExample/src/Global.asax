<%@ Application Inherits="FreeEbookExample.Global" %>
