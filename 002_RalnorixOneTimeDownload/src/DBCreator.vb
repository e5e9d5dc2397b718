' Checks whether the Links table can be queried on a given connection and, if it cannot, creates
' the table with indexes on LinkID and ParentID. Both steps use commands from the caller's
' connection, which stays open, and neither lets a database error escape.
Imports System.Data

'''<summary>
''' Creates a empty databases.
'''</summary>
Public Class DBCreator

    Dim m_Connection As IDbConnection
    Private m_connectionType As DatabaseProvider
    Private m_Cancel As Object

    ''' <summary>
    ''' Any failure of the probe, such as a missing table, lands in the empty Catch, and the
    ''' function then returns its default of False.
    ''' </summary>
    Friend Function VerifyDB() As Boolean
        Dim command As IDbCommand

        Try
            ' Test the Links table.
            command = m_Connection.CreateCommand()
            Dim sql As New Text.StringBuilder
            sql.Append("SELECT Links.ID")
            sql.Append(" FROM Links")
            command.CommandText = sql.ToString()

            command.ExecuteScalar()
            If Not command Is Nothing Then
                command.Dispose()
            End If

            Return True ' database is already present

        Catch ex As Exception

        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try
    End Function

    Friend Sub New(ByVal conn As IDbConnection, ByVal conntype As DatabaseProvider)
        m_Connection = conn
        m_connectionType = conntype
    End Sub

    ''' <summary>
    ''' The three statements run in order on one command; if CREATE TABLE fails, control reaches the
    ''' Catch before either index is attempted.
    ''' </summary>
    Friend Sub CreateSchema()
        Dim command As IDbCommand

        Try

            command = m_Connection.CreateCommand()
            Dim sql As New Text.StringBuilder

            sql.Append("CREATE TABLE Links ( ")
            ' ID is the identity key filled in by the database; LinkID holds the text id that rows
            ' are looked up by, and it must be unique.
            sql.Append("ID int IDENTITY PRIMARY KEY,")
            sql.Append("LinkID varchar(40) UNIQUE NOT NULL,")
            sql.Append("Path varchar(255) NULL,")
            sql.Append("ParentID varchar(40) NULL,")
            sql.Append("Description varchar(255) NULL,")
            sql.Append("ExclusionSet smallint,")
            sql.Append("Excluded bit,")
            sql.Append("ValidUntil datetime,")
            sql.Append("ActiveTime smallint,")
            sql.Append("FirstRequest datetime,")
            ' RequestingIPs holds addresses joined with semicolons, and ValidUntil is replaced
            ' once the first request arrives.
            sql.Append("RequestingIPs text,")
            sql.Append("MaxIPs smallint")
            sql.Append(")")

            command.CommandText = sql.ToString()
            command.ExecuteNonQuery()

            sql = New Text.StringBuilder
            sql.Append("CREATE INDEX linkindex ON Links([LinkID])")
            command.CommandText = sql.ToString()
            command.ExecuteNonQuery()

            sql = New Text.StringBuilder
            sql.Append("CREATE INDEX parentindex ON Links([ParentID])")
            command.CommandText = sql.ToString()
            command.ExecuteNonQuery()

        Catch
            ' Not neccessarily an error. The command could have failed because the database is already present.

        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

End Class
