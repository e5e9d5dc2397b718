<%@ Application Inherits="FreeEbookExample_C.Global" %>
