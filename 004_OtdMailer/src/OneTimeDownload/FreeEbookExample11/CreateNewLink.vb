' Client proxy that sends a Description string to a SOAP service's GetBookLink operation and
' returns the string it answers with. A call runs either synchronously through GetBookLink, or as
' a pair where BeginGetBookLink starts the request and EndGetBookLink, given its IAsyncResult,
' returns the result. All calls go to the Url set in the constructor.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OneTimeDownload.FreeEbookExample11
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CreateNewLinkSoap",  _
        [Namespace]:="http://onetimedownload.example/")>  _
    Public Class CreateNewLink
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' The endpoint defaults to a local service; callers can assign Url after construction
            ' to reach another host.
            Me.Url = "http://localhost/FreeEbookExample11/CreateNewLink.asmx"
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://onetimedownload.example/GetBookLink", RequestNamespace:="http://onetimedownload.example/", ResponseNamespace:="http://onetimedownload.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetBookLink(ByVal Description As String) As String
            Dim results() As Object = Me.Invoke("GetBookLink", New Object() {Description})
            ' Invoke returns the response's values as an array, and the operation's single return
            ' value sits at index 0.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetBookLink(ByVal Description As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetBookLink", New Object() {Description}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Expects the IAsyncResult that BeginGetBookLink returned; the result is read from index 0
        ''' as in the synchronous call.
        ''' </summary>
        Public Function EndGetBookLink(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
