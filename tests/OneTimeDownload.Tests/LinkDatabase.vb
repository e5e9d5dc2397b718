Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in once, on a fresh database, and hands out LinkManagers that
''' begin behind the license check.
''' </summary>
Friend Module LinkDatabase

    Friend Const Port As Integer = 14333
    Friend ReadOnly ConnectionString As String = "Data Source=127.0.0.1," & Port & ";User ID=sa;Password=sa"
    Private m_Started As Boolean

    ''' <summary>
    ''' The constructor sets the connection fields and MimeMap, then the license check throws.
    ''' </summary>
    Friend Function CreateManager() As LinkManager
        StartServer()
        Dim manager As LinkManager = CType(FormatterServices.GetUninitializedObject(GetType(LinkManager)), LinkManager)
        Dim constructor As ConstructorInfo = GetType(LinkManager).GetConstructor(New Type() {GetType(String), GetType(DatabaseProvider)})
        Try
            constructor.Invoke(manager, New Object() {ConnectionString, DatabaseProvider.SqlClient})
        Catch ex As TargetInvocationException
        End Try
        manager.VerifyDB()
        Return manager
    End Function

    Private Sub StartServer()
        SyncLock GetType(LinkDatabase)
            If m_Started Then Return
            Dim databaseFile As String = Path.Combine(Path.GetTempPath(), "otd-tests-" & Guid.NewGuid().ToString() & ".db")
            Dim server As New Thread(Sub() SqlServerStandIn.Program.Main(New String() {Port.ToString(), databaseFile}))
            server.IsBackground = True
            server.Start()
            Thread.Sleep(500)
            m_Started = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a statement of the test's own on the database.
    ''' </summary>
    Friend Function Execute(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Dim command As SqlCommand = connection.CreateCommand()
            command.CommandText = sql
            For index As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & index, values(index))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

End Module
