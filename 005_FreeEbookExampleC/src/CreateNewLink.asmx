<%@ WebService Class="FreeEbookExample_C.CreateNewLink" %>
