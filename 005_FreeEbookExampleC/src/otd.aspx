<%@ Page Inherits="FreeEbookExample_C.FileDownloadPage" AutoEventWireup="false" %>
