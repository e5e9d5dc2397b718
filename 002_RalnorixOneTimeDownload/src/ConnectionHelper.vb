' Creates SqlClient or OleDb connections, and wraps an already open connection to hand out
' commands and data adapters for LinkQuery selects. Each adapter is kept in a field, along with
' its command builder when writes are wanted, so that DisposeAdapters or Dispose can release it
' later. A later CreateDataAdapter call replaces the earlier field values. The wrapped connection
' is never closed or disposed here; whoever created it keeps ownership.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Friend Class ConnectionHelper
    Implements IDisposable


    Private m_ConnectionType As DatabaseProvider
    Private m_dbConnection As IDbConnection
    Private m_OleAdapter As OleDbDataAdapter
    Private m_OleBuilder As OleDbCommandBuilder
    Private m_SqlAdapter As SqlDataAdapter
    Private m_SqlBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Any provider value other than the two handled falls out of the Select and returns Nothing.
    ''' </summary>
    Public Shared Function CreateConnection(ByVal ConnectionString As String, ByVal ConnectionType As DatabaseProvider) As IDbConnection
        Select Case ConnectionType
            Case DatabaseProvider.SqlClient
                Return New SqlConnection(ConnectionString)
            Case DatabaseProvider.OleDb
                Return New OleDbConnection(ConnectionString)
        End Select
    End Function

    ''' <summary>
    ''' ConnectionType must match the concrete connection, because CreateDataAdapter casts each
    ''' command it creates to SqlCommand or OleDbCommand.
    ''' </summary>
    Public Sub New(ByVal Connection As IDbConnection, ByVal ConnectionType As DatabaseProvider)
        m_dbConnection = Connection
        m_ConnectionType = ConnectionType
    End Sub

    ''' <summary>
    ''' The select runs on the helper's connection with the query's values as parameters. Unless
    ''' ReadOnlyQuery is set, a command builder is attached, so Update writes changed rows back.
    ''' </summary>
    Public Function CreateDataAdapter(ByVal Query As LinkQuery, ByVal ReadOnlyQuery As Boolean) As IDataAdapter
        Dim command As IDbCommand = CreateCommand()
        ' AddParameters binds the values and returns the text for this provider, with "?" in place
        ' of each "@name" under OleDb.
        command.CommandText = Query.AddParameters(command)

        Select Case m_ConnectionType
            Case DatabaseProvider.SqlClient
                m_SqlAdapter = New SqlDataAdapter(CType(command, SqlCommand))
                If Not ReadOnlyQuery Then
                    ' The builder derives the update, insert and delete commands from the select,
                    ' so the select must return a key or unique column of Links.
                    m_SqlBuilder = New SqlCommandBuilder(m_SqlAdapter)
                End If
                Return m_SqlAdapter
            Case DatabaseProvider.OleDb
                m_OleAdapter = New OleDbDataAdapter(CType(command, OleDbCommand))
                If Not ReadOnlyQuery Then
                    m_OleBuilder = New OleDbCommandBuilder(m_OleAdapter)
                End If
                Return m_OleAdapter
        End Select
    End Function

    Public Function CreateCommand() As IDbCommand
        Return m_dbConnection.CreateCommand()
    End Function

    ''' <summary>
    ''' Each field is set to Nothing after disposal, so calling this again, or calling Dispose after
    ''' it, does nothing more.
    ''' </summary>
    Public Sub DisposeAdapters()
        If Not m_OleAdapter Is Nothing Then
            m_OleAdapter.Dispose()
            m_OleAdapter = Nothing
        End If
        If Not m_OleBuilder Is Nothing Then
            m_OleBuilder.Dispose()
            m_OleBuilder = Nothing
        End If

        If Not m_SqlBuilder Is Nothing Then
            m_SqlBuilder.Dispose()
            m_SqlBuilder = Nothing
        End If
        If Not m_SqlAdapter Is Nothing Then
            m_SqlAdapter.Dispose()
            m_SqlAdapter = Nothing
        End If

    End Sub

#Region "IDisposable Support"


    Public Sub Dispose() Implements System.IDisposable.Dispose
        DisposeAdapters()
    End Sub

#End Region
End Class
