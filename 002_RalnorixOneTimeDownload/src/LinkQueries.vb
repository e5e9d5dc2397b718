Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Partial Friend Class LinkQueries

    Friend Shared LinkIdPattern As Regex
    Friend Shared ParentIdPattern As Regex
    Friend Shared DatePattern As Regex
    Friend Shared PathPattern As Regex
    Friend Shared ExclusionPattern As Regex
    Friend Shared AddressPattern As Regex

    ''' <summary>
    ''' The current time goes in as a parameter, so the server reads it whatever the culture.
    ''' </summary>
    Friend Shared Function DeleteExpiredSql(ByVal DateDelimiter As Char) As LinkQuery
        Return New LinkQuery("DELETE * from Links WHERE ( ValidUntil< @Now)", Now)
    End Function

    ''' <summary>
    ''' The link's row whatever its state.
    ''' </summary>
    Friend Shared Function SelectLink(ByVal LinkId As String) As LinkQuery
        Return SelectLink(LinkId, False, "'"c)
    End Function

    ''' <summary>
    ''' The link's row. With SkipExcluded set, a link marked Excluded gives no row.
    ''' </summary>
    Friend Shared Function SelectLink(ByVal LinkId As String, ByVal SkipExcluded As Boolean, ByVal DateDelimiter As Char) As LinkQuery
        Dim sql As String = "SELECT * FROM Links WHERE LinkID = @LinkID"
        If SkipExcluded Then
            sql &= " AND (Excluded = 0 OR Excluded IS NULL)"
        End If
        Return New LinkQuery(sql, LinkId)
    End Function

    ''' <summary>
    ''' LinkID and Description of the parent's child links that are neither excluded nor past
    ''' ValidUntil.
    ''' </summary>
    Friend Shared Function SelectChildLinks(ByVal ParentId As String, ByVal DateDelimiter As Char) As LinkQuery
        Return New LinkQuery("SELECT LinkID, Description FROM Links WHERE ParentID = @ParentID" & _
            " AND (Excluded = 0 OR Excluded IS NULL) AND ValidUntil >= @Now", ParentId, Now)
    End Function

    ''' <summary>
    ''' The parent's other unexpired child links in the same exclusion set.
    ''' </summary>
    Friend Shared Function SelectSiblings(ByVal ParentId As String, ByVal LinkId As String, ByVal ExclusionSet As Integer, ByVal DateDelimiter As Char) As LinkQuery
        Return New LinkQuery("SELECT * FROM Links WHERE ParentID = @ParentID AND LinkID <> @LinkID" & _
            " AND ExclusionSet = @ExclusionSet AND ValidUntil >= @Now", ParentId, LinkId, ExclusionSet, Now)
    End Function

    ''' <summary>
    ''' Numbers are built into the text in quotes and the expiration date goes through a
    ''' parameter. Path, Description and ParentID go through parameters and are included only
    ''' when non-empty, so an empty string leaves that column NULL. Returns True once the row is
    ''' inserted.
    ''' </summary>
    Friend Shared Function InsertLink(ByVal conn As IDbConnection, ByVal LinkId As String, ByVal FilePath As String, ByVal Description As String, _
                ByVal ExpirationDate As DateTime, ByVal ActiveHours As Integer, ByVal MaxIPs As Integer, ByVal ParentID As String, ByVal ExclusionSet As Integer) As Boolean

        Dim command As IDbCommand = conn.CreateCommand()

        Dim sw As New Text.StringBuilder()

        ' Optional columns are appended in the same order as their values below. The two lists
        ' must stay aligned.
        sw.Append("INSERT INTO Links (LinkID, ValidUntil, ActiveTime, ExclusionSet, MaxIPs")
        If FilePath <> "" Then
            sw.Append(", Path")
        End If

        If Description <> "" Then
            sw.Append(", Description")
        End If

        If ParentID <> "" Then
            sw.Append(", ParentID")
        End If

        sw.Append(") ")
        sw.Append("VALUES ('")

        sw.Append(LinkId)
        sw.Append("', ")
        sw.Append(AddTextParameter(command, "ValidUntil", ExpirationDate, DbType.DateTime))

        sw.Append(", '")
        sw.Append(ActiveHours.ToString())

        sw.Append("', '")
        sw.Append(ExclusionSet.ToString())

        sw.Append("', '")
        sw.Append(MaxIPs.ToString())
        sw.Append("'")

        If FilePath <> "" Then
            sw.Append(", ")
            sw.Append(AddTextParameter(command, "Path", FilePath))
        End If

        If Description <> "" Then
            sw.Append(", ")
            sw.Append(AddTextParameter(command, "Description", Description))
        End If

        If ParentID <> "" Then
            sw.Append(", ")
            sw.Append(AddTextParameter(command, "ParentID", ParentID))
        End If

        sw.Append(") ")

        command.CommandText = sw.ToString()
        Try
            command.ExecuteNonQuery()
        Finally
            command.Dispose()
        End Try
        Return True
    End Function

    ' Adds a parameter, text unless another type is given, to the command and returns the
    ' placeholder to use in the SQL text
    Private Shared Function AddTextParameter(ByVal command As IDbCommand, ByVal name As String, ByVal value As Object, _
                Optional ByVal type As DbType = DbType.String) As String
        ' OleDb binds "?" markers by position, so parameters must be added in placeholder
        ' order. SqlClient binds by the "@name" placeholder.
        Dim param As IDbDataParameter = command.CreateParameter()
        param.ParameterName = "@" & name
        param.DbType = type
        param.Value = value
        command.Parameters.Add(param)

        If TypeOf command Is OleDbCommand Then
            Return "?"
        End If
        Return param.ParameterName
    End Function

    ''' <summary>
    ''' Uses current-culture short date and short time, so seconds are dropped. addDays is
    ''' applied only when it is positive. For example, 13 June 2003 15:05:42 in en-US gives
    ''' "6/13/2003 3:05 PM".
    ''' </summary>
    Friend Shared Function FormatDate(ByVal value As DateTime, ByVal addDays As Integer) As String
        Dim result As DateTime = value
        If addDays > 0 Then
            result = result.AddDays(addDays)
        End If
        Return result.ToShortDateString() & " " & result.ToShortTimeString()
    End Function

End Class

''' <summary>
''' A SELECT with "@name" placeholders and their values, in the order the placeholders appear.
''' </summary>
Friend Class LinkQuery
    Friend ReadOnly Sql As String
    Friend ReadOnly Values As Object()

    Friend Sub New(ByVal Sql As String, ByVal ParamArray Values As Object())
        Me.Sql = Sql
        Me.Values = Values
    End Sub

    ''' <summary>
    ''' Adds the values to the command in placeholder order and returns the text to run. OleDb
    ''' binds "?" markers by position, SqlClient binds by the "@name" placeholder.
    ''' </summary>
    Friend Function AddParameters(ByVal command As IDbCommand) As String
        Dim index As Integer = 0
        For Each placeholder As Match In Regex.Matches(Sql, "@\w+")
            Dim param As IDbDataParameter = command.CreateParameter()
            param.ParameterName = placeholder.Value
            param.Value = Values(index)
            command.Parameters.Add(param)
            index += 1
        Next

        If TypeOf command Is OleDbCommand Then
            Return Regex.Replace(Sql, "@\w+", "?")
        End If
        Return Sql
    End Function
End Class
