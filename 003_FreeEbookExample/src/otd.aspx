<%@ Page Inherits="FreeEbookExample.FileDownloadPage" AutoEventWireup="false" %>
