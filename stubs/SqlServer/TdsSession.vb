' Part of the SQL Server stand-in (see Program.vb): the TDS side of one client connection.
Imports System.Globalization
Imports System.Net.Sockets

''' <summary>
''' One client connection: reads TDS messages, answers PRELOGIN and LOGIN7, and runs SQL batches
''' and sp_executesql calls through the session's SqlEngine.
''' </summary>
Public Class TdsSession

    Private Const PacketPreLogin As Byte = &H12
    Private Const PacketLogin As Byte = &H10
    Private Const PacketBatch As Byte = &H1
    Private Const PacketRpc As Byte = &H3
    Private Const PacketAttention As Byte = &H6
    Private Const PacketReply As Byte = &H4

    Private Const DoneMore As Short = &H1
    Private Const DoneError As Short = &H2
    Private Const DoneCount As Short = &H10
    Private Const DoneAttention As Short = &H20

    ''' <summary>
    ''' Latin1_General, case-insensitive: the collation of every character column and parameter.
    ''' </summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly SingleByte As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly FirstDay As New DateTime(1900, 1, 1)

    Private m_Client As TcpClient
    Private m_Stream As NetworkStream
    Private m_Engine As SqlEngine
    Private m_PacketSize As Integer = 4096

    Public Sub New(ByVal client As TcpClient, ByVal engine As SqlEngine)
        m_Client = client
        m_Stream = client.GetStream()
        m_Engine = engine
    End Sub

    Public Sub Run()
        Try
            Do
                Dim packetType As Byte
                Dim message As Byte() = ReadMessage(packetType)
                If message Is Nothing Then Exit Do
                Try
                    Select Case packetType
                        Case PacketPreLogin : Send(PreLoginReply())
                        Case PacketLogin : Send(LoginReply(message))
                        Case PacketBatch : Send(BatchReply(message))
                        Case PacketRpc : Send(RpcReply(message))
                        Case PacketAttention : Send(Done(&HFD, DoneAttention, 0, 0))
                        Case Else : Send(Done(&HFD, 0, 0, 0))
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    ' A request this stand-in cannot read is answered with an error, not silence.
                    Dim reply As New BinaryWriter(New MemoryStream())
                    WriteError(reply, ex.Message)
                    reply.Write(Done(&HFD, DoneError, 0, 0))
                    Send(ToBytes(reply))
                End Try
            Loop
        Catch ex As IOException
        Finally
            m_Client.Close()
        End Try
    End Sub

#Region "Packets"

    ''' <summary>
    ''' Joins the packets of one message; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef packetType As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            packetType = header(0)
            ' A connection handed on by SqlClient's pool asks for a reset: its SET options end.
            If (header(1) And &H8) <> 0 Then
                m_Engine.FormatOnly = False
                m_Engine.BrowseMode = False
            End If
            Dim length As Integer = header(2) * 256 + header(3)
            Dim body As Byte() = ReadExactly(length - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And &H1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim read As Integer = m_Stream.Read(buffer, done, count - done)
            If read = 0 Then Return Nothing
            done += read
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends a reply in packets no larger than the size agreed at login.
    ''' </summary>
    Private Sub Send(ByVal reply As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim chunk As Integer = Math.Min(m_PacketSize - 8, reply.Length - offset)
            Dim last As Boolean = offset + chunk >= reply.Length
            Dim packet(chunk + 7) As Byte
            packet(0) = PacketReply
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((chunk + 8) >> 8)
            packet(3) = CByte((chunk + 8) And &HFF)
            ' The header's session id bytes stay zero, where SQL Server puts the session's id.
            packet(6) = packetId
            Array.Copy(reply, offset, packet, 8, chunk)
            m_Stream.Write(packet, 0, packet.Length)
            offset += chunk
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

#End Region

#Region "Login"

    ''' <summary>
    ''' Version, no encryption (the client then sends everything in clear), the default
    ''' instance, and no MARS.
    ''' </summary>
    Private Function PreLoginReply() As Byte()
        Dim options As Byte()() = {New Byte() {11, 0, &HC, &H38, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim reply As New BinaryWriter(New MemoryStream())
        Dim offset As Integer = options.Length * 5 + 1
        For token As Integer = 0 To options.Length - 1
            reply.Write(CByte(token))
            WriteBigEndian(reply, offset)
            WriteBigEndian(reply, options(token).Length)
            offset += options(token).Length
        Next
        reply.Write(CByte(&HFF))
        For Each data As Byte() In options
            reply.Write(data)
        Next
        Return ToBytes(reply)
    End Function

    Private Function LoginReply(ByVal login As Byte()) As Byte()
        ' Any user name and password are accepted without a check, unlike SQL Server, which
        ' authenticates the login.
        m_PacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(login, 8)))
        Dim reply As New BinaryWriter(New MemoryStream())
        ' The database the login asks for is ignored and the reply always names master, where SQL
        ' Server switches to the requested database.
        WriteEnvChange(reply, 1, "master")
        WriteEnvChange(reply, 2, "us_english")
        WriteEnvChange(reply, 4, m_PacketSize.ToString(CultureInfo.InvariantCulture))
        ' The collation change carries bytes, not text.
        reply.Write(CByte(&HE3))
        reply.Write(CShort(3 + Collation.Length))
        reply.Write(CByte(7))
        reply.Write(CByte(Collation.Length))
        reply.Write(Collation)
        reply.Write(CByte(0))

        Dim program As New BinaryWriter(New MemoryStream())
        program.Write(CByte(1))
        program.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(program, "SQL Server stand-in")
        program.Write(New Byte() {11, 0, &HC, &H38})
        Dim body As Byte() = ToBytes(program)
        reply.Write(CByte(&HAD))
        reply.Write(CShort(body.Length))
        reply.Write(body)
        reply.Write(Done(&HFD, 0, 0, 0))
        Return ToBytes(reply)
    End Function

    Private Shared Sub WriteEnvChange(ByVal writer As BinaryWriter, ByVal type As Byte, ByVal value As String)
        writer.Write(CByte(&HE3))
        writer.Write(CShort(3 + value.Length * 2))
        writer.Write(type)
        WriteBVarChar(writer, value)
        writer.Write(CByte(0))
    End Sub

#End Region

#Region "Requests"

    Private Function BatchReply(ByVal message As Byte()) As Byte()
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, headers, message.Length - headers)
        Dim reply As New BinaryWriter(New MemoryStream())
        Dim failed As Boolean = WriteResults(reply, m_Engine.Execute(sql, Nothing), &HFD)
        reply.Write(Done(&HFD, If(failed, DoneError, 0S), 0, 0))
        Return ToBytes(reply)
    End Function

    ''' <summary>
    ''' Serves sp_executesql (procedure 10, or by name): its first parameter is the statement, its
    ''' second the declaration of the rest.
    ''' </summary>
    Private Function RpcReply(ByVal message As Byte()) As Byte()
        Dim request As New BinaryReader(New MemoryStream(message))
        request.BaseStream.Position = request.ReadInt32()
        ' The procedure name or number is skipped and never checked, so every RPC runs as
        ' sp_executesql, unlike SQL Server, which runs the procedure it names.
        Dim nameLength As Integer = request.ReadUInt16()
        If nameLength = &HFFFF Then
            request.ReadUInt16()
        Else
            request.ReadBytes(nameLength * 2)
        End If
        request.ReadUInt16()

        Dim values As New List(Of KeyValuePair(Of String, Object))
        While request.BaseStream.Position < request.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(request.ReadBytes(request.ReadByte() * 2))
            request.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(request)))
        End While

        Dim parameters As New Dictionary(Of String, Object)
        For index As Integer = 2 To values.Count - 1
            parameters(values(index).Key) = values(index).Value
        Next
        ' As in a stored procedure, SET options changed inside the call end with it.
        Dim formatOnly As Boolean = m_Engine.FormatOnly
        Dim browseMode As Boolean = m_Engine.BrowseMode
        Dim reply As New BinaryWriter(New MemoryStream())
        Dim failed As Boolean = WriteResults(reply, m_Engine.Execute(CStr(values(0).Value), parameters), &HFF)
        m_Engine.FormatOnly = formatOnly
        m_Engine.BrowseMode = browseMode
        reply.Write(CByte(&H79))
        reply.Write(0)
        reply.Write(Done(&HFE, If(failed, DoneError, 0S), 0, 0))
        Return ToBytes(reply)
    End Function

    ''' <summary>
    ''' Reads one parameter's TYPE_INFO and value.
    ''' </summary>
    Private Shared Function ReadValue(ByVal request As BinaryReader) As Object
        Dim type As Byte = request.ReadByte()
        Select Case type
            Case &H30 : Return CInt(request.ReadByte())
            Case &H32 : Return request.ReadByte() <> 0
            Case &H34 : Return CInt(request.ReadInt16())
            Case &H38 : Return request.ReadInt32()
            Case &H7F : Return request.ReadInt64()
            Case &H3D : Return ReadDate(request, 8)
            Case &H3E : Return request.ReadDouble()
            Case &H26, &H68, &H6F, &H6D
                request.ReadByte()
                Dim length As Integer = request.ReadByte()
                If length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H68 : Return request.ReadByte() <> 0
                    Case &H6F : Return ReadDate(request, length)
                    Case &H6D : Return If(length = 4, CDbl(request.ReadSingle()), request.ReadDouble())
                End Select
                Select Case length
                    Case 1 : Return CInt(request.ReadByte())
                    Case 2 : Return CInt(request.ReadInt16())
                    Case 4 : Return request.ReadInt32()
                    Case Else : Return request.ReadInt64()
                End Select
            Case &HE7, &HA7, &HEF, &HAF
                Dim maxLength As Integer = request.ReadUInt16()
                request.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPartlyLengthPrefixed(request)
                Else
                    Dim length As Integer = request.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, request.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), SingleByte.GetString(data))
            Case &H63, &H23
                request.ReadInt32()
                request.ReadBytes(5)
                Dim length As Integer = request.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Dim data As Byte() = request.ReadBytes(length)
                Return If(type = &H63, Encoding.Unicode.GetString(data), SingleByte.GetString(data))
        End Select
        ' Any type not listed here, such as decimal, uniqueidentifier or varbinary, fails the
        ' request, where SQL Server accepts it.
        Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not served.")
    End Function

    Private Shared Function ReadPartlyLengthPrefixed(ByVal request As BinaryReader) As Byte()
        If request.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = request.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(request.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    Private Shared Function ReadDate(ByVal request As BinaryReader, ByVal length As Integer) As DateTime
        If length = 4 Then
            Dim days As Integer = request.ReadUInt16()
            Return FirstDay.AddDays(days).AddMinutes(request.ReadUInt16())
        End If
        Dim day As Integer = request.ReadInt32()
        Dim ticks As UInteger = request.ReadUInt32()
        Return FirstDay.AddDays(day).AddMilliseconds(Math.Round(ticks * 10.0 / 3.0))
    End Function

#End Region

#Region "Results"

    ''' <summary>
    ''' Writes each statement's tokens, ending each with doneToken (DONE in a batch, DONEINPROC in
    ''' a procedure call). Returns True when a statement failed.
    ''' </summary>
    Private Function WriteResults(ByVal reply As BinaryWriter, ByVal results As List(Of StatementResult), ByVal doneToken As Byte) As Boolean
        For Each result As StatementResult In results
            If result.ErrorMessage IsNot Nothing Then
                WriteError(reply, result.ErrorMessage)
                Return True
            End If
            If result.Columns IsNot Nothing Then
                WriteColumns(reply, result)
                For Each row As Object() In result.Rows
                    reply.Write(CByte(&HD1))
                    For index As Integer = 0 To row.Length - 1
                        WriteCell(reply, result.Columns(index), row(index))
                    Next
                Next
            End If
            Dim status As Short = DoneMore
            If result.Count >= 0 Then status = status Or DoneCount
            reply.Write(Done(doneToken, status, CommandCode(result.Command), Math.Max(0, result.Count)))
        Next
        Return False
    End Function

    Private Shared Function CommandCode(ByVal verb As String) As Short
        Select Case verb
            Case "SELECT" : Return &HC1
            Case "INSERT" : Return &HC3
            Case "DELETE" : Return &HC4
            Case "UPDATE" : Return &HC5
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' COLMETADATA, and in browse mode TABNAME and COLINFO, which tell the key columns and each
    ''' column's base table.
    ''' </summary>
    Private Sub WriteColumns(ByVal reply As BinaryWriter, ByVal result As StatementResult)
        reply.Write(CByte(&H81))
        reply.Write(CShort(result.Columns.Count))
        For Each column As ResultColumn In result.Columns
            reply.Write(0)
            ' Every column is sent as nullable, so its values always carry their length, and all but
            ' the identity as updatable (usUpdateable 2), which the client reads as not read-only.
            reply.Write(CShort(1 Or If(column.IsIdentity, &H10, &H8)))
            Select Case ColumnKind(column)
                Case "int"
                    reply.Write(CByte(&H26))
                    reply.Write(CByte(IntegerSize(column)))
                Case "bit"
                    reply.Write(CByte(&H68))
                    reply.Write(CByte(1))
                Case "datetime"
                    reply.Write(CByte(&H6F))
                    reply.Write(CByte(8))
                Case "float"
                    reply.Write(CByte(&H6D))
                    reply.Write(CByte(8))
                Case "text"
                    reply.Write(CByte(&H23))
                    reply.Write(Integer.MaxValue)
                    reply.Write(Collation)
                    reply.Write(CByte(1))
                    WriteUsVarChar(reply, If(column.BaseTable, ""))
                Case Else
                    ' Every other declared type, nvarchar included, goes out as single-byte
                    ' varchar in code page 1252. Characters outside that code page are lost,
                    ' unlike SQL Server, which sends nvarchar columns as Unicode.
                    reply.Write(CByte(&HA7))
                    reply.Write(CShort(Math.Min(8000, column.Size)))
                    reply.Write(Collation)
            End Select
            WriteBVarChar(reply, column.Name)
        Next
        If Not m_Engine.BrowseMode Then Return

        Dim tables As New List(Of String)
        For Each column As ResultColumn In result.Columns
            If column.BaseTable IsNot Nothing AndAlso Not tables.Contains(column.BaseTable) Then tables.Add(column.BaseTable)
        Next
        Dim names As New BinaryWriter(New MemoryStream())
        For Each table As String In tables
            names.Write(CByte(1))
            WriteUsVarChar(names, table)
        Next
        WriteWithLength(reply, &HA4, ToBytes(names))

        Dim info As New BinaryWriter(New MemoryStream())
        For index As Integer = 0 To result.Columns.Count - 1
            Dim column As ResultColumn = result.Columns(index)
            info.Write(CByte(index + 1))
            If column.BaseTable Is Nothing Then
                info.Write(CByte(0))
                info.Write(CByte(&H4))
            Else
                info.Write(CByte(tables.IndexOf(column.BaseTable) + 1))
                Dim differentName As Boolean = column.BaseColumn <> column.Name
                info.Write(CByte(If(column.IsKey, &H8, 0) Or If(differentName, &H20, 0)))
                If differentName Then WriteBVarChar(info, column.BaseColumn)
            End If
        Next
        WriteWithLength(reply, &HA5, ToBytes(info))
    End Sub

    ''' <summary>
    ''' The column's type from its table's declared type. For "integer", the auto-numbered key,
    ''' that is int.
    ''' </summary>
    Private Shared Function ColumnKind(ByVal column As ResultColumn) As String
        Select Case column.TypeName
            Case "int", "integer", "smallint", "bigint" : Return "int"
            Case "bit", "datetime", "text" : Return column.TypeName
            Case "real", "float", "double" : Return "float"
        End Select
        Return "varchar"
    End Function

    Private Shared Function IntegerSize(ByVal column As ResultColumn) As Integer
        Select Case column.TypeName
            Case "smallint" : Return 2
            Case "bigint" : Return 8
        End Select
        Return 4
    End Function

    Private Shared Sub WriteCell(ByVal reply As BinaryWriter, ByVal column As ResultColumn, ByVal value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case ColumnKind(column)
            Case "int"
                Dim size As Integer = IntegerSize(column)
                reply.Write(CByte(If(isNull, 0, size)))
                If isNull Then Return
                Select Case size
                    Case 2 : reply.Write(Convert.ToInt16(value))
                    Case 4 : reply.Write(Convert.ToInt32(value))
                    Case Else : reply.Write(Convert.ToInt64(value))
                End Select
            Case "bit"
                reply.Write(CByte(If(isNull, 0, 1)))
                If Not isNull Then reply.Write(CByte(If(Convert.ToBoolean(value), 1, 0)))
            Case "float"
                reply.Write(CByte(If(isNull, 0, 8)))
                If Not isNull Then reply.Write(Convert.ToDouble(value))
            Case "datetime"
                reply.Write(CByte(If(isNull, 0, 8)))
                If isNull Then Return
                Dim moment As DateTime = If(TypeOf value Is DateTime, CType(value, DateTime), DateTime.Parse(value.ToString(), CultureInfo.InvariantCulture))
                Dim ticks As Long = CLng(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3))
                reply.Write(CInt((moment.Date - FirstDay).TotalDays))
                reply.Write(CUInt(ticks))
            Case "text"
                If isNull Then
                    reply.Write(CByte(0))
                    Return
                End If
                Dim data As Byte() = SingleByte.GetBytes(value.ToString())
                reply.Write(CByte(16))
                ' The text pointer and timestamp are all zeros, unlike SQL Server, which sends
                ' real ones.
                reply.Write(New Byte(15) {})
                reply.Write(New Byte(7) {})
                reply.Write(data.Length)
                reply.Write(data)
            Case Else
                If isNull Then
                    reply.Write(CShort(-1))
                    Return
                End If
                Dim data As Byte() = SingleByte.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                reply.Write(CShort(data.Length))
                reply.Write(data)
        End Select
    End Sub

    Private Shared Sub WriteError(ByVal reply As BinaryWriter, ByVal message As String)
        Dim body As New BinaryWriter(New MemoryStream())
        body.Write(50000)
        body.Write(CByte(1))
        body.Write(CByte(16))
        WriteUsVarChar(body, message)
        WriteBVarChar(body, "SQL Server stand-in")
        WriteBVarChar(body, "")
        body.Write(1)
        WriteWithLength(reply, &HAA, ToBytes(body))
    End Sub

    Private Shared Function Done(ByVal token As Byte, ByVal status As Short, ByVal command As Short, ByVal count As Long) As Byte()
        Dim writer As New BinaryWriter(New MemoryStream())
        writer.Write(token)
        writer.Write(status)
        writer.Write(command)
        writer.Write(count)
        Return ToBytes(writer)
    End Function

#End Region

#Region "Encoding"

    Private Shared Sub WriteBVarChar(ByVal writer As BinaryWriter, ByVal value As String)
        writer.Write(CByte(value.Length))
        writer.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Private Shared Sub WriteUsVarChar(ByVal writer As BinaryWriter, ByVal value As String)
        writer.Write(CShort(value.Length))
        writer.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Private Shared Sub WriteWithLength(ByVal writer As BinaryWriter, ByVal token As Byte, ByVal body As Byte())
        writer.Write(token)
        writer.Write(CShort(body.Length))
        writer.Write(body)
    End Sub

    Private Shared Sub WriteBigEndian(ByVal writer As BinaryWriter, ByVal value As Integer)
        writer.Write(CByte((value >> 8) And &HFF))
        writer.Write(CByte(value And &HFF))
    End Sub

    Private Shared Function ToBytes(ByVal writer As BinaryWriter) As Byte()
        writer.Flush()
        Return CType(writer.BaseStream, MemoryStream).ToArray()
    End Function

#End Region

End Class
