Imports Microsoft.Win32
Imports System.IO
Imports Ralnorix.MachineLicense
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Constants for selecting between the SQL Client and OLE DB interops
''' </summary>
Public Enum DatabaseProvider
    SqlClient
    OleDb
    ODBC
End Enum


''' <summary>
''' Link status returned by the link manager object
''' </summary>
Public Enum LinkStatus
    Valid
    Expired
    Excluded
    Invalid
    IpLimited
    Exception
End Enum

''' <summary>
''' The link manager object creates, manages and serves one time downloads.
''' </summary>
Public Class LinkManager

    ''' <summary>
    ''' Every public method builds its own LinkStore from this connection string and provider
    ''' and disposes it in Finally, so no connection outlives a call.
    ''' </summary>
    Dim con As String
    Dim prov As DatabaseProvider

    ''' <summary>
    ''' Each row is an extension and its content type. The field is public, so callers can
    ''' replace the table, but keys must stay lowercase.
    ''' </summary>
    Public MimeMap(,) As String = {{".jpg", "image/jpeg"}, {".gif", "image/gif"}, _
                                   {".bmp", "image/bmp"}, {".tif", "image/tiff"}, _
                                   {".tiff", "image/tiff"}, {".pdf", "application/pdf"}, _
                                   {".rtf", "application/rtf"}, {".zip", "application/zip"}, _
                                   {".doc", "application/msword"}}

    Public Sub New(ByVal ConnectionString As String, ByVal ConnectionType As DatabaseProvider)
        con = ConnectionString
        prov = ConnectionType
        ' Validation runs in the constructor and throws on failure, so no instance exists
        ' without passing the license check.
        ValidateLicense()
    End Sub

    Private Shared licenseStatus As ValidationStatus
    Private Shared currentLicense As ClientLicense

    Private Shared Sub ValidateLicense()
        'If we were to use this object in a server environment we would need to 
        'consider if we were running this under the context of a user or the
        'system.  The machine license class uses a combination of machine GUID
        'and user information to validate the license. This means that our license code
        'may fail when using this control in ASP.NET. To resolve this we always use
        'the system name.  This has some drawbacks given the shared nature of web servers
        'which makes this control run better as a scheduled application than an
        'IIS page. However in this case the web page just serves the file so the activity should
        'be minimal.
        If currentLicense Is Nothing Then
            currentLicense = New ClientLicense("OneTimeDownload5M10")
            If currentLicense Is Nothing Then
                Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.NoLicense)
            End If
        End If

        ' The license is shared by all instances. Once it reports Licensed or DemoVersion,
        ' later constructions skip verification.
        If Not currentLicense.Licensed AndAlso Not currentLicense.DemoVersion Then
            SyncLock currentLicense
                licenseStatus = currentLicense.VerifyLicense(True)
                ' The state is checked again after verifying inside the lock, because another
                ' thread may have changed it while this one waited.
                If Not currentLicense.Licensed AndAlso Not currentLicense.DemoVersion Then
                    Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.VerificationError, New String() {currentLicense.GetResultDescription(licenseStatus)})
                End If
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Verifies that the database has been installed and is accessable.
    ''' </summary>
    Public Sub VerifyDB()

        Dim db As LinkStore

        db = New LinkStore(con, prov)
        Try
            db.EnsureSchema()
        Catch ex As Exception
            Throw ex
        Finally
            db.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Create a link for the given file path. The returned string is
    ''' a GUID that uniquely identifies the link.
    ''' </summary>
    ''' <param name="FilePath">The full physical path to the file to link</param>
    ''' <param name="Description">A free format string to identify the link. Cannot be null string.</param>
    ''' <param name="ExpirationDate">The date after which the link stops working</param>
    ''' <param name="ActiveHours">The number of hours this link is active. If 0, this link is always active.</param>
    ''' <param name="MaxIPs">The maximum number of IP addresses permitted to access the file</param>
    ''' <returns>GUID of created link</returns>
    Public Function CreateLink(ByVal FilePath As String, ByVal Description As String, ByVal ExpirationDate As Date, _
                                ByVal ActiveHours As Integer, ByVal MaxIPs As Integer) As String
        ' This overload creates a link with no parent and an exclusion set of -1.
        Return CreateLink(FilePath, Description, ExpirationDate, ActiveHours, MaxIPs, Nothing, -1)
    End Function

    ''' <summary>
    ''' Create a link for the given file path. The returned string is
    ''' a GUID that uniquely identifies the link.  
    ''' </summary>
    ''' <param name="FilePath">The full physical path to the file to link</param>
    ''' <param name="Description">A free format string to identify the link. Cannot be null string.</param>
    ''' <param name="ExpirationDate">The date after which the link stops working</param>
    ''' <param name="ActiveHours">The number of hours this link is active. If 0, this link is always active.</param>
    ''' <param name="MaxIPs">The maximum number of IP addresses permitted to access the file</param>
    ''' <param name="ParentID">The parent link. Used for links that need to be disabled within a group of links</param>
    ''' <param name="ExclusionSet">The in an exclusion set, linked files do not give access to files that do not belong in the set</param>
    ''' <returns>GUID of created link</returns>
    ''' <remarks>Links sharing an exclusion set are disabled when one of the links
    ''' in the set is followed. See the XML description for more information.</remarks>
    Public Function CreateLink(ByVal FilePath As String, ByVal Description As String, ByVal ExpirationDate As Date, _
                                ByVal ActiveHours As Integer, ByVal MaxIPs As Integer, ByVal ParentID As String, ByVal ExclusionSet As Integer) As String


        Dim db As New LinkStore(con, prov)
        Try
            CreateLink = db.CreateLink(FilePath, Description, ExpirationDate, ActiveHours, MaxIPs, ParentID, ExclusionSet)
        Catch ex As Exception
            Throw ex
        Finally
            db.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Create a string that creates a hyperlink to the file with the given LinkId.
    ''' </summary>
    ''' <param name="LinkId">The Link ID returned when the link was created</param>
    ''' <param name="Description">Description string. May not be null string (Buggy HTML control otherwise). </param>
    ''' <param name="BaseURL">The base URL for the link. If null string, the control uses the current URL</param>
    ''' <returns>HTML anchor that links to the Ralnorix ASPX file</returns>
    ''' <remarks>An anchor that can be embedded in an HTML page or used as
    '''          the .Text property of an HTML Anchor control.</remarks>
    Public Function GetALink(ByVal LinkId As String, ByVal Description As String, ByVal BaseURL As String) As String

        ' An empty description falls back to the link ID, so the anchor always has visible
        ' text.
        If Description = "" Then Description = LinkId

        ' Only the description is HTML-encoded. The href is taken from GetSimpleLink.
        Return "<a href=""" + GetSimpleLink(LinkId, BaseURL) + """>" + System.Web.HttpUtility.HtmlEncode(Description) + "</a>"

    End Function

    ''' <summary>
    ''' Create a string that provides the URL to a RedirectHandler on the Web server.
    ''' </summary>
    ''' <param name="LinkId">The Link ID returned when the link was created</param>
    ''' <param name="BaseURL">The base URL for the link. If null string, the control uses the current URL</param>
    ''' <returns>URL string, not including http://, to otd.aspx</returns>
    ''' <remarks>The file otd.aspx must exist on the server to follow
    '''          links. See the documentation for more information.</remarks>
    Public Function GetSimpleLink(ByVal LinkId As String, ByVal BaseURL As String) As String
        If BaseURL <> "" Then
            Dim lowerUrl As String
            lowerUrl = BaseURL.ToLower
            If Not lowerUrl.EndsWith(".aspx") AndAlso _
               Not lowerUrl.EndsWith(".asp") AndAlso _
               Not lowerUrl.EndsWith(".html") AndAlso _
               Not lowerUrl.EndsWith(".htm") Then
                If Not BaseURL.EndsWith("/") Then
                    BaseURL = BaseURL + "/"
                End If
                BaseURL = BaseURL + "otd.aspx"
            End If
        Else
            BaseURL = "otd.aspx"
        End If

        Return BaseURL + "?LinkID=" + LinkId
    End Function

    ''' <summary>
    ''' Create a string that provides the URL to an aspx file on the Web server.
    ''' </summary>
    ''' <param name="LinkId">The Link ID returned when the link was created</param>
    ''' <param name="Description">Description string. may be null string for this call.. </param>
    ''' <param name="BaseURL">The base URL for the link. If null string, the control uses the current URL</param>
    ''' <returns>Link object</returns>
    ''' <remarks>The file otd.aspx must exist on the server to follow
    '''          links. See the documentation for more information.</remarks>
    Public Function GetHyperLink(ByVal LinkId As String, ByVal Description As String, ByVal BaseURL As String) As HyperLink
        Dim link As New HyperLink
        link.NavigateUrl = GetSimpleLink(LinkId, BaseURL)
        ' Unlike GetALink, the description is not replaced when empty.
        link.Text = Description
        Return link
    End Function


    ''' <summary>
    ''' Given a link id, return the full path to the file or null string if error
    ''' </summary>
    ''' <param name="LinkId">The Link ID returned when the link was created</param>
    ''' <param name="Ip"> Ip of client. Pass Request.UserHostAddress</param>
    ''' <param name="ls"> Returned link status</param>
    ''' <returns>Path to file or null string</returns>
    Public Function GetFilePath(ByVal LinkId As String, ByVal Ip As String, ByRef ls As LinkStatus) As String
        Dim db As New LinkStore(con, prov)

        Try
            Dim status As LinkStatus
            Dim row As DataRow

            row = db.ClaimLink(LinkId, Ip, status)
            ' The status is passed back before the row is read, so the caller gets it even
            ' when no path is returned.
            ls = status

            If Not row Is Nothing Then
                Dim obj As Object
                obj = row.Item("Path")
                ' A DBNull path is not Nothing, so it comes back as an empty string. When
                ' there is no row, the function returns Nothing.
                If obj IsNot Nothing Then
                    Return obj.ToString
                End If
            End If
        Catch ex As Exception
            ' The status is set to Exception before rethrowing, so a caller that catches the
            ' error still sees a status.
            ls = LinkStatus.Exception
            Throw ex
        Finally
            db.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Send a link to the client.
    ''' </summary>
    ''' <param name="path">Physical path to file to send</param>
    ''' <param name="response">Response object to write to. Response.Close is 
    '''  called, no further writes should be performed</param>
    ''' <remarks>Raises IO exceptions if unable to locate or load file.</remarks>
    Public Sub SendTheFile(ByVal path As String, ByVal response As HttpResponse)
        Dim info As FileInfo
        Dim counter As Integer

        info = New FileInfo(path)

        Dim ext As String
        ext = info.Extension.ToLower

        ' Extensions are compared after lowercasing, so MimeMap keys must be lowercase and
        ' include the leading dot. Pages are redirected to rather than streamed: a full path to
        ' a page file in the application's folder by its URL there, a URL as it is.
        Select Case ext
            Case ".htm", ".html", ".asp", ".aspx"
                Dim url As String = path
                If IO.Path.IsPathRooted(path) AndAlso info.Exists Then
                    Dim site As String = HttpRuntime.AppDomainAppPath.Replace("\"c, "/"c)
                    Dim page As String = info.FullName.Replace("\"c, "/"c)
                    If Not page.StartsWith(site, StringComparison.OrdinalIgnoreCase) Then
                        Throw New FileLoadException("Unable to load requested file", info.Name)
                    End If
                    url = VirtualPathUtility.ToAbsolute("~/" & page.Substring(site.Length))
                End If
                response.Redirect(url)
                response.Flush()
                response.Close()
            Case Else
                ' Exit Select leaves both the loop and the Select, so the octet-stream
                ' fallback below is reached only when no MimeMap entry matches.
                For counter = 0 To MimeMap.GetUpperBound(0)
                    If ext = MimeMap(counter, 0) Then
                        response.ContentType = MimeMap(counter, 1)
                        Exit Select
                    End If
                Next
                response.ContentType = "application/octet-stream"
        End Select

        ' The content type is already set here, but a missing file throws before any body is
        ' written.
        If Not info.Exists Then
            Throw New FileLoadException("Unable to load requested file", info.Name)
        End If

        response.WriteFile(path)
        ' Response.End stops the request by raising ThreadAbortException, so code after a call
        ' to this method does not run.
        response.End()

    End Sub

    ''' <summary>
    ''' Get the child links of the given ParentId.  
    ''' </summary>
    ''' <param name="ParentId">The Link Id of a link created with the parentid field set to the given link Id</param>
    ''' <param name="RequestingIP">The IP Address of the requesting computer</param>
    ''' <param name="ls">returned link status</param>
    ''' <returns>Dataset containing the level1 and level2 fields</returns>
    ''' <remarks>The dataset contains
    ''' a table called Links, with two fields, level1 and level2.
    ''' Level I is a displayable string describing the given download while
    ''' level 2 is the corresponding link.
    ''' The LinkID of each link is the GUID assigned by Ralnorix One Time Downloads</remarks>
    Public Function GetChildLinks(ByVal ParentId As String, ByVal RequestingIP As String, ByRef ls As LinkStatus) As DataSet
        'return the child nodes of the given parent node

        Dim db As New LinkStore(con, prov)
        Try
            Dim status As LinkStatus

            ' The parent goes through the same ClaimLink check as a download, so children are
            ' listed only while the parent link is Valid.
            db.ClaimLink(ParentId, RequestingIP, status)
            ls = status

            ' For any status other than Valid this returns Nothing, so callers must check ls
            ' before using the result.
            If ls <> LinkStatus.Valid Then
                GetChildLinks = Nothing
                Exit Function
            End If

            GetChildLinks = db.GetChildLinks(ParentId)

        Catch ex As Exception
            ls = LinkStatus.Exception
            Throw ex
        Finally
            db.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Find all links that have expired or should be deleted and delete them
    ''' </summary>
    ''' <remarks>Does not delete linked file</remarks>
    Public Sub DeleteExpiredLinks()
        Dim db As New LinkStore(con, prov)
        Try
            db.DeleteExpiredLinks()
        Catch ex As Exception
            Throw ex
        Finally
            db.Dispose()
        End Try
    End Sub

End Class
