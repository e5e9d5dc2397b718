' Stores and claims download links in a Links table through either SqlClient or OleDb. The
' constructor opens one connection, which each method shares through a short-lived
' ConnectionHelper and which Dispose closes; the table must exist, and EnsureSchema makes sure of
' that. CreateLink validates and inserts a row and returns its new GUID id. ClaimLink reads a row,
' checks exclusion, expiry and the address limit, writes the updated row back and may exclude
' sibling links.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Friend Class LinkStore
    Implements IDisposable

    'All public methods abstract the database so that the internals can be easily adjusted to
    'different backends

    Dim m_connection As IDbConnection
    Dim m_ConnectionType As DatabaseProvider
    Dim DateDelimiter As Char

    ''' <summary>
    ''' Shared across instances and keyed by connection string, so the probe in the constructor runs
    ''' once per distinct string until the cache is reset.
    ''' </summary>
    Dim Shared DateDelimList As Hashtable = Hashtable.Synchronized(New Hashtable)
    ''' <summary>
    ''' Each semicolon-separated item becomes a separate capture of the "ip" group.
    ''' </summary>
    Const ExtractIpData = "((?<ip>[^;]+);?)+"
    Shared IpRegex As Regex = New Regex(ExtractIpData)

    Public Sub New(ByVal ConnectionString As String, ByVal ConnectionType As DatabaseProvider)
        m_ConnectionType = ConnectionType

        m_connection = ConnectionHelper.CreateConnection(ConnectionString, ConnectionType)
        ' The connection is opened before the cache lookup, so every instance holds an open
        ' connection even when the probe is skipped.
        m_connection.Open()

        Dim cmd As IDbCommand
        Dim helper As ConnectionHelper

        Dim DelimValue As Object = DateDelimList(ConnectionString)
        If Not DelimValue Is Nothing Then
            DateDelimiter = DelimValue
            Exit Sub
        End If

        ' Once more than 50 strings are cached, the whole table is replaced by an empty one rather
        ' than trimmed.
        If DateDelimList.Count > 50 Then
            DateDelimList = Hashtable.Synchronized(New Hashtable)
        End If

        helper = New ConnectionHelper(m_connection, ConnectionType)
        cmd = helper.CreateCommand()
        Try
            cmd.CommandText = _
                  "SELECT IsDate(#6/13/2003#) AS Expr1"
            Dim datereturn As Object = cmd.ExecuteScalar()

            ' A true result from IsDate on the #-delimited literal selects "#"; a false result, or
            ' any error such as a server rejecting the syntax, selects the single quote.
            If CType(datereturn, Boolean) Then
                DateDelimiter = "#"c
            Else
                DateDelimiter = "'"c
            End If
            DateDelimList(ConnectionString) = DateDelimiter

        Catch ex As Exception
            DateDelimiter = "'"c
            ' The cache holds a String here but a Char above; both convert back to a single Char
            ' when read.
            DateDelimList(ConnectionString) = "'"

        Finally
            helper.Dispose()
        End Try
    End Sub

    Public Sub EnsureSchema()
        Dim verify As New DBCreator(m_connection, m_ConnectionType)

        If Not verify.VerifyDB() Then
            verify.CreateSchema()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order: the expiry date is not already past, ExclusionSet is at least -1,
    ''' ActiveHours and MaxIPs are at least 1, then the parent rules apply. The first failing check
    ''' throws and nothing is inserted.
    ''' </summary>
    Friend Function CreateLink(ByVal FilePath As String, ByVal Description As String, ByVal ExpirationDate As DateTime, _
                ByVal ActiveHours As Integer, ByVal MaxIPs As Integer, ByVal ParentID As String, ByVal ExclusionSet As Integer) As String

        Dim NewLinkGuid As Guid = Guid.NewGuid()

        If ExpirationDate < Now Then
            Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.InvalidActiveDate)
        End If

        If ExclusionSet < -1 Then
            Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.BadExclusionSet)
        End If

        If ActiveHours < 1 Then
            Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.BadActiveHours)
        End If

        If MaxIPs < 1 Then
            Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.BadMaxIPs)
        End If

        ' A parent must exist, be unexpired and not excluded, and must not itself have a parent,
        ' so links nest only one level deep. FindLinks reads the row without filtering on
        ' Excluded, which lets a missing parent be told apart from an excluded one.
        If ParentID <> "" Then
            Dim parentrow As DataRow
            Dim parentdata As DataSet = FindLinks(ParentID)

            If parentdata.Tables(0).Rows.Count = 0 Then
                Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.ParentMissing)
            End If

            parentrow = parentdata.Tables(0).Rows(0)

            If Not IsLinkValidFromDate(parentrow) Then
                Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.ParentExpired)
            End If

            If IsLinkExcludedFromData(parentrow) Then
                Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.ParentExcluded)
            End If

            If Not (TypeOf parentrow.Item("ParentID") Is DBNull) AndAlso parentrow.Item("ParentID").ToString() <> "" Then
                Throw OneTimeDownloadException.CreateException(OneTimeDownloadException.OneTimeDownloadExceptionTypes.NestedParents)
            End If

            parentdata.Clear()
        End If

        ' The GUID's string form becomes LinkID, and the same string is returned as the link's id.
        LinkQueries.InsertLink(m_connection, NewLinkGuid.ToString(), FilePath, Description, ExpirationDate, ActiveHours, MaxIPs, ParentID, ExclusionSet)

        Return NewLinkGuid.ToString()
    End Function

    ''' <summary>
    ''' When the query fails, the exception is passed on to the caller.
    ''' </summary>
    Friend Function GetChildLinks(ByVal ParentId As String) As DataSet
        Dim helper As ConnectionHelper
        Dim oResult As New DataSet()

        Try
            helper = New ConnectionHelper(m_connection, m_ConnectionType)

            Dim da As IDataAdapter = helper.CreateDataAdapter(LinkQueries.SelectChildLinks(ParentId, DateDelimiter), False)
            da.Fill(oResult)
            Return oResult

        Catch ex As Exception
            Throw ex
        Finally
            helper.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' A NULL ValidUntil counts as never expiring; a value equal to the current time still counts
    ''' as valid.
    ''' </summary>
    Private Function IsLinkValidFromDate(ByVal LinkData As DataRow) As Boolean
        Dim expiration As Object = LinkData.Item("ValidUntil")

        If Not expiration Is Nothing AndAlso Not (TypeOf expiration Is DBNull) Then
            Dim expirationdate As DateTime = CDate(expiration)

            If expirationdate < Now Then
                Return False
            End If
        End If

        Return True

    End Function

    Private Function IsLinkExcludedFromData(ByVal LinkData As DataRow) As Boolean

        Return LinkData.Item("Excluded")
    End Function

    ''' <summary>
    ''' Checks whether the requesting address may download the link.
    ''' </summary>
    Private Function IP_Allowed(ByVal LinkData As DataRow, ByVal NewIP As String) As IpCheckResult
        ' Example: with RequestingIPs "a;b" and MaxIPs 2, address a gives AlreadyListed, while a
        ' third address c gives Invalid because the count of 2 already reaches the limit.
        Dim maxips As Integer = LinkData.Item("MaxIPs")
        Dim historyobj As Object = LinkData.Item("RequestingIPs")

        ' A NULL history means no one has requested yet, so the first address is accepted whatever
        ' MaxIPs holds.
        If historyobj Is Nothing OrElse TypeOf historyobj Is DBNull Then
            Return IpCheckResult.NewRequester
        End If

        Dim usedIps As Collections.Specialized.StringCollection = ConvertIpAddresses(historyobj.ToString())

        If usedIps.Contains(NewIP) Then
            Return IpCheckResult.AlreadyListed
        End If

        If usedIps.Count >= maxips Then
            Return IpCheckResult.Invalid
        End If

        Return IpCheckResult.NewRequester

    End Function

    Private Function ConvertIpAddresses(ByVal ipdata As String) As Collections.Specialized.StringCollection
        Dim address As Match

        ' Input with no semicolon yields one capture holding the whole string; an empty string
        ' gives no match and an empty collection.
        SyncLock IpRegex
            address = IpRegex.Match(ipdata)
        End SyncLock

        Dim result As New Collections.Specialized.StringCollection

        Dim ipGroup As Group = address.Groups.Item("ip")
        For Each cap As Capture In ipGroup.Captures
            result.Add(cap.Value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Status is set only on the three refusal paths, each of which returns Nothing; on success the
    ''' updated row is returned and Status keeps the caller's value.
    ''' </summary>
    Friend Function ClaimLink(ByVal LinkId As String, ByVal IP As String, ByRef Status As LinkStatus) As DataRow
        Dim helper As ConnectionHelper
        Dim linkrow As DataRow
        Dim oResult As New DataSet()

        Try
            helper = New ConnectionHelper(m_connection, m_ConnectionType)
            ' SkipExcluded is on, so an excluded link yields no row and is reported as Invalid;
            ' the adapter is writable so that Update below can save the row.
            Dim da As IDataAdapter = helper.CreateDataAdapter(LinkQueries.SelectLink(LinkId, True, DateDelimiter), False)

            da.Fill(oResult)

            If oResult.Tables(0).Rows.Count <> 1 Then
                Status = LinkStatus.Invalid
                Return Nothing
            End If

            linkrow = oResult.Tables(0).Rows.Item(0)

            If Not IsLinkValidFromDate(linkrow) Then
                Status = LinkStatus.Expired
                Return Nothing
            End If

            Select Case IP_Allowed(linkrow, IP)
                Case IpCheckResult.Invalid
                    Status = LinkStatus.IpLimited
                    Return Nothing

                ' An address already in the list changes nothing, so repeat downloads from it do
                ' not use up MaxIPs.
                Case IpCheckResult.AlreadyListed

                Case IpCheckResult.NewRequester
                    Dim iplist As Object = linkrow.Item("RequestingIPs")
                    If iplist Is Nothing OrElse TypeOf iplist Is DBNull Then
                        linkrow.Item("RequestingIPs") = IP
                    Else
                        linkrow.Item("RequestingIPs") = iplist.ToString() & ";" & IP
                    End If
            End Select

            Dim firstrequest As Object = linkrow.Item("FirstRequest")
            ' The expiry window starts at the first claim. With ActiveTime 24 and a first claim at
            ' 10:00, ValidUntil becomes 10:00 the next day, overwriting the value set at creation;
            ' both values are written as short date and time strings in the current culture.
            If firstrequest Is Nothing OrElse TypeOf firstrequest Is DBNull Then
                'there was no previous request, so mark this down as the first and set the
                'max valid date.
                Dim req As DateTime = Now
                linkrow.Item("FirstRequest") = LinkQueries.FormatDate(Now, 0)

                Dim activeHours As Integer = linkrow.Item("ActiveTime")

                linkrow.Item("ValidUntil") = LinkQueries.FormatDate(req.AddHours(activeHours), 0)

            End If

            ' The command builder attached above writes the changed columns back before any
            ' sibling is touched.
            da.Update(oResult)

            Dim parent As Object = linkrow.Item("ParentID")
            Dim exclude As Integer = linkrow.Item("ExclusionSet")

            ' Exclusion sets 0 and -1 never exclude siblings; only a positive set on a link that
            ' has a parent does.
            If Not parent Is Nothing AndAlso Not (TypeOf parent Is DBNull) AndAlso exclude > 0 Then
                ApplyExcludeSet(helper, parent.ToString(), LinkId, exclude)
            End If

            Return linkrow

        Catch ex As Exception
            Throw ex
        Finally
            helper.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks the other links of the same parent and exclusion set as excluded.
    ''' </summary>
    Private Sub ApplyExcludeSet(ByVal helper As ConnectionHelper, ByVal ParentId As String, ByVal LinkId As String, ByVal ExclusionSet As Integer)
        ' This reuses the caller's helper, so this adapter replaces the one ClaimLink stored in
        ' the helper's fields. Siblings already past ValidUntil are not selected and are left as
        ' they are.
        Dim da As IDataAdapter = helper.CreateDataAdapter(LinkQueries.SelectSiblings(ParentId, LinkId, ExclusionSet, DateDelimiter), False)
        Dim ds As New DataSet()

        da.Fill(ds)
        If ds.Tables(0).Rows.Count > 0 Then
            Dim dr As DataRow
            For Each dr In ds.Tables(0).Rows
                dr.Item("Excluded") = True
            Next dr

            da.Update(ds)
        End If
    End Sub

    Friend Function FindLinks(ByVal LinkID As String) As DataSet
        Dim helper As ConnectionHelper
        Dim oResult As New DataSet()

        Try
            helper = New ConnectionHelper(m_connection, m_ConnectionType)

            Dim da As IDataAdapter = helper.CreateDataAdapter(LinkQueries.SelectLink(LinkID), False)
            da.Fill(oResult)
            Return oResult

        Catch ex As Exception
            Throw ex
        Finally
            helper.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes every row whose ValidUntil is earlier than the current time, which is bound as a
    ''' parameter.
    ''' </summary>
    Friend Sub DeleteExpiredLinks()
        Dim cmd As IDbCommand
        Dim helper As ConnectionHelper

        Try
            helper = New ConnectionHelper(m_connection, m_ConnectionType)
            cmd = helper.CreateCommand()
            cmd.CommandText = LinkQueries.DeleteExpiredSql(DateDelimiter).AddParameters(cmd)
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            helper.Dispose()
        End Try
    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' Closes the connection opened in the constructor; any error during disposal is swallowed.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Try
            m_connection.Dispose()
        Catch
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' The three outcomes of IP_Allowed, which ClaimLink maps to refusing, changing nothing or
    ''' appending the address.
    ''' </summary>
    Private Enum IpCheckResult As Integer
        AlreadyListed = 0
        Invalid = 1
        NewRequester = 2
    End Enum

End Class
