<%@ WebService Class="FreeEbookExample.CreateNewLink" %>
