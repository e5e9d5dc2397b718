/*
 * Calls the GetBookLink operation of a SOAP web service through SoapHttpClientProtocol, sending a
 * description string and returning the string reply. A blocking call and a Begin/End asynchronous
 * pair use the same operation and argument layout.
 */
namespace OtdMailer_C.OneTimeDownload.FreeEbookExample11_C {
    using System.Diagnostics;
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="CreateNewLinkSoap", Namespace="http://OneTimeDownload.example/")]
    public class CreateNewLink : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        public CreateNewLink() {
            // The default endpoint is a local server; callers may set Url before calling.
            this.Url = "http://localhost/FreeEbookExample11_C/CreateNewLink.asmx";
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://OneTimeDownload.example/GetBookLink", RequestNamespace="http://OneTimeDownload.example/", ResponseNamespace="http://OneTimeDownload.example/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string GetBookLink(string Description) {
            object[] results = this.Invoke("GetBookLink", new object[] {
                        Description});
            // The reply's first element is cast to string, and a non-string value throws
            // InvalidCastException.
            return ((string)(results[0]));
        }
        
        public System.IAsyncResult BeginGetBookLink(string Description, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetBookLink", new object[] {
                        Description}, callback, asyncState);
        }
        
        public string EndGetBookLink(System.IAsyncResult asyncResult) {
            // The asyncResult must be the one returned by BeginGetBookLink.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
    }
}
