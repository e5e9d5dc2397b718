' Part of the SQL Server stand-in (see Program.vb): runs the statements on SQLite.
Imports System.Globalization
Imports Mono.Data.Sqlite

''' <summary>
''' One column of a result: its name, the declared type of its table column and what the
''' browse-mode metadata tells about it.
''' </summary>
Public Class ResultColumn
    Public Name As String
    Public TypeName As String
    Public Size As Integer
    Public IsKey As Boolean
    Public IsIdentity As Boolean
    Public BaseTable As String
    Public BaseColumn As String
End Class

''' <summary>
''' What one statement gave: its columns and rows when it is a query, the rows it touched, or the
''' error SQLite raised.
''' </summary>
Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public Command As String
    Public Count As Integer = -1
    Public ErrorMessage As String
End Class

''' <summary>
''' Runs SQL Server statements on SQLite, rewriting what SQLite writes otherwise, and keeps the
''' session's SET FMTONLY and SET NO_BROWSETABLE options.
''' </summary>
Public Class SqlEngine

    ''' <summary>
    ''' Dates are stored in this one sortable form, whether they came as literals or parameters.
    ''' </summary>
    Public Const StoredDateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Private m_Database As SqliteConnection
    Public FormatOnly As Boolean
    Public BrowseMode As Boolean

    Public Sub New(ByVal database As SqliteConnection)
        m_Database = database
    End Sub

    ''' <summary>
    ''' Runs each statement of the batch in turn and stops at the first that fails.
    ''' </summary>
    Public Function Execute(ByVal batch As String, ByVal parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        SyncLock m_Database
            For Each statement As String In SplitStatements(batch)
                Dim result As StatementResult = ExecuteStatement(statement, parameters)
                If result Is Nothing Then Continue For
                results.Add(result)
                If result.ErrorMessage IsNot Nothing Then Exit For
            Next
        End SyncLock
        Return results
    End Function

    Private Function ExecuteStatement(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object)) As StatementResult
        Dim verb As String = Regex.Match(statement, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
        If verb = "SET" Then
            For Each optionSetting As Match In Regex.Matches(statement, "(\w+)\s+(ON|OFF)\b", RegexOptions.IgnoreCase)
                Dim isOn As Boolean = optionSetting.Groups(2).Value.ToUpperInvariant() = "ON"
                Select Case optionSetting.Groups(1).Value.ToUpperInvariant()
                    Case "FMTONLY" : FormatOnly = isOn
                    Case "NO_BROWSETABLE" : BrowseMode = isOn
                End Select
            Next
            Return Nothing
        End If
        If FormatOnly AndAlso verb <> "SELECT" Then Return Nothing

        Dim result As New StatementResult()
        result.Command = verb
        Try
            Using command As New SqliteCommand(Translate(statement), m_Database)
                If parameters IsNot Nothing Then
                    For Each pair As KeyValuePair(Of String, Object) In parameters
                        command.Parameters.AddWithValue(pair.Key, StoredValue(pair.Value))
                    Next
                End If
                If verb = "SELECT" Then
                    ReadQuery(command, result)
                Else
                    Dim changed As Integer = command.ExecuteNonQuery()
                    If verb = "INSERT" OrElse verb = "UPDATE" OrElse verb = "DELETE" Then result.Count = changed
                End If
            End Using
        Catch ex As Exception
            result.ErrorMessage = ex.Message
        End Try
        Return result
    End Function

    Private Sub ReadQuery(ByVal command As SqliteCommand, ByVal result As StatementResult)
        Dim behavior As CommandBehavior = If(FormatOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default)
        Using reader As SqliteDataReader = command.ExecuteReader(behavior)
            Dim schema As DataTable = reader.GetSchemaTable()
            result.Columns = New List(Of ResultColumn)
            For index As Integer = 0 To reader.FieldCount - 1
                Dim info As DataRow = schema.Rows(index)
                Dim column As New ResultColumn()
                column.Name = reader.GetName(index)
                Dim declared As Match = Regex.Match(reader.GetDataTypeName(index).ToLowerInvariant(), "^(\w*)\s*(?:\((\d+)\))?")
                column.TypeName = declared.Groups(1).Value
                column.Size = If(declared.Groups(2).Success, Integer.Parse(declared.Groups(2).Value), 8000)
                column.IsKey = True.Equals(info("IsKey"))
                column.IsIdentity = True.Equals(info("IsAutoIncrement"))
                column.BaseTable = TryCast(info("BaseTableName"), String)
                column.BaseColumn = TryCast(info("BaseColumnName"), String)
                result.Columns.Add(column)
            Next
            If FormatOnly Then Return
            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                For index As Integer = 0 To reader.FieldCount - 1
                    values(index) = reader.GetValue(index)
                Next
                result.Rows.Add(values)
            End While
            result.Count = result.Rows.Count
        End Using
    End Sub

    ''' <summary>
    ''' SQLite has no date type: dates go in as sortable text and flags as 0 or 1.
    ''' </summary>
    Private Shared Function StoredValue(ByVal value As Object) As Object
        If TypeOf value Is DateTime Then Return CType(value, DateTime).ToString(StoredDateFormat, CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
        Return value
    End Function

    ''' <summary>
    ''' Splits a batch at the semicolons that stand outside quotes.
    ''' </summary>
    Private Shared Function SplitStatements(ByVal batch As String) As List(Of String)
        Dim statements As New List(Of String)
        For Each part As Match In Regex.Matches(batch, "(?:'[^']*'|[^;'])+")
            If part.Value.Trim() <> "" Then statements.Add(part.Value)
        Next
        Return statements
    End Function

    ''' <summary>
    ''' Rewrites what SQL Server accepts and SQLite reads otherwise: IDENTITY keys, bit columns
    ''' that read 0 until set, "DELETE * FROM", and date literals, read month first as SQL Server's
    ''' default language reads them, whatever the client's culture.
    ''' </summary>
    Private Shared Function Translate(ByVal statement As String) As String
        Dim sql As String = Regex.Replace(statement, "\bint\s+IDENTITY(\s*\(\s*\d+\s*,\s*\d+\s*\))?\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        If Regex.IsMatch(sql, "^\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then
            sql = Regex.Replace(sql, "\bbit\b", "bit DEFAULT 0", RegexOptions.IgnoreCase)
        End If
        sql = Regex.Replace(sql, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "'(\d{1,4}[/.-]\d{1,2}[/.-]\d{1,4}\s+\d{1,2}:\d{2}(?::\d{2})?(?:\s*[AP]M)?)'", AddressOf StoredDate, RegexOptions.IgnoreCase)
    End Function

    Private Shared Function StoredDate(ByVal literal As Match) As String
        Dim value As DateTime
        If DateTime.TryParse(literal.Groups(1).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
            Return "'" & value.ToString(StoredDateFormat, CultureInfo.InvariantCulture) & "'"
        End If
        Return literal.Value
    End Function

End Class
