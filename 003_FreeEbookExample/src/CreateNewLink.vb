Imports System.Web.Services

''' <summary>
''' This namespace identifies the SOAP messages. Client proxies are built against it, so changing it
''' breaks existing clients.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://onetimedownload.example/")> _
Public Class CreateNewLink
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Each link expires 30 days after its own CreateLink call. For example, a link created at
    ''' 09:00 on day 1 expires at 09:00 on day 31.
    ''' </summary>
    Const M_DAYSVALID As Integer = 30   'links expire in 30 days
    Const M_HOURSLINKACTIVE As Integer = 24    'don't let the link be activated until tomorrow
    ''' <summary>
    ''' The same expiry, activation delay and address limit are passed to the parent link and to
    ''' every book link.
    ''' </summary>
    Const M_MAXIPS As Integer = 2   'do not allow more than 2 different IPs
    ''' <summary>
    ''' All book links share linkset 1 under one parent, so GetChildLinks on the parent ID returns
    ''' them together.
    ''' </summary>
    Const M_LINKSETNUMBER As Integer = 1        'specify a linkset number.

    ''' <summary>
    ''' Every call creates a fresh parent link plus one child link per book. It returns a link to
    ''' the choice page that carries the parent ID. Description is only the text of that returned
    ''' link.
    ''' </summary>
    <WebMethod()> Public Function GetBookLink(ByVal Description As String) As String
        Dim strConnection As String
        Dim strBaseUrl As String
        Dim olp As Ralnorix.OneTimeDownload.DatabaseProvider
        Dim lm As Ralnorix.OneTimeDownload.LinkManager

        strConnection = Application("ConnectionString").ToString
        strBaseUrl = Application("OtdBaseUrl").ToString
        olp = CType(Application("ConnectionType"), Ralnorix.OneTimeDownload.DatabaseProvider)
        lm = New Ralnorix.OneTimeDownload.LinkManager(strConnection, olp)


        ' The parent link must be created first, because every book link below passes its ID as
        ' their parent.
        Dim strBookOptionLinkId As String   'Linkid for the page that presents the options

        'in a real application you would use this path probably from a configuration file
        'and would insure the user or aspnet_wp models had read permissions for the path
        Dim strPath As String
        ' MapPath resolves "books" relative to the directory of this service's request, so the
        ' folder must sit beside the service file.
        strPath = Server.MapPath("books") 'directory contianing the books

        'Build the links. Once the links have been created, you won't have to create them again.
        'But you will need to save their link IDs in a database somewhere. They are generated
        'based on the name of the web page so you can't generate them programmatically.

        'Note: The description is just a description. It has no meaning in terms of sorting
        'the links - that is what the linkset is for. So a linkset defines a group of 
        'links and a request string can specify more than one link if the linkset number
        'is the same. These links have a linkset of 1. They are distinguished by their request
        'string.

        strBookOptionLinkId = lm.CreateLink("BookChoice.aspx", _
            "Choose your free TechEd eBook", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS)
        'Visual Basic or C#
        lm.CreateLink(strPath & "\VBorCSharp.pdf", _
            "Visual Basic or C#: Which to Choose", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, _
            strBookOptionLinkId, M_LINKSETNUMBER)
        'Regular Expressions with .NET
        lm.CreateLink(strPath & "\RegEx.pdf", _
            "Regular Expressions with .NET", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, _
            strBookOptionLinkId, M_LINKSETNUMBER)
        'Obfuscating .NET
        lm.CreateLink(strPath & "\Obfuscating.pdf", _
            "Obfuscating .NET: Protecting your code from prying eyes", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, _
            strBookOptionLinkId, M_LINKSETNUMBER)

        'Tracing and Logging with .NET
        lm.CreateLink(strPath & "\TracingAndLogging.pdf", _
            "Tracing and Logging with .NET", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, _
            strBookOptionLinkId, M_LINKSETNUMBER)

        'Exploring .NET Volume 1
        lm.CreateLink(strPath & "\ExploringVol1.pdf", _
            "Exploring .NET Volume 1", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, _
            strBookOptionLinkId, M_LINKSETNUMBER)

        'Hijacking .NET Securty 
        lm.CreateLink(strPath & "\HijackingSecurity.pdf", _
            "Hijacking .NET Volume 1: Role based security", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, _
            strBookOptionLinkId, M_LINKSETNUMBER)

        'Introduction to NT/2000 Security with VB6
        lm.CreateLink(strPath & "\NTSecurityVB6.pdf", _
            "Introduction to NT/2000 Security with VB6", _
            Now.AddDays(M_DAYSVALID), M_HOURSLINKACTIVE, M_MAXIPS, _
            strBookOptionLinkId, M_LINKSETNUMBER)

        ' The returned URL targets the choice page, which checks the parent link and lists its
        ' children. The book files are never linked directly.
        Return lm.GetALink(strBookOptionLinkId, Description, strBaseUrl & "/Bookchoice.aspx")

    End Function

End Class
