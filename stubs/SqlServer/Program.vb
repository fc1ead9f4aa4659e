' Stand-in for SQL Server, for the tests and the example only: it is not SQL Server. It speaks
' the part of TDS 7.4 that System.Data.SqlClient sends to CKRMOT (PRELOGIN, LOGIN7 and SQL
' batches), rewrites the T-SQL into PostgreSQL's dialect and runs it on PostgreSQL. Each client
' connection is one PostgreSQL session, and each SQL Server database is a PostgreSQL schema of the
' same name. Arguments: the port to listen on at 127.0.0.1, the Npgsql connection string.
Module Program
    Private PgConnectionString As String

    Sub Main(args As String())
        PgConnectionString = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using stream = client.GetStream(), pg As New NpgsqlConnection(PgConnectionString)
            Try
                Do
                    Dim type, status As Byte
                    Dim message = ReadMessage(stream, type, status)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12
                            Send(stream, PreloginReply())
                        Case &H10
                            pg.Open()
                            ' The login's database is the schema that unqualified names find.
                            Using cmd As New NpgsqlCommand("SELECT set_config('search_path', @db, false)", pg)
                                cmd.Parameters.AddWithValue("db", Encoding.Unicode.GetString(message, ReadUShort(message, 68), ReadUShort(message, 70) * 2))
                                cmd.ExecuteNonQuery()
                            End Using
                            Send(stream, LoginReply())
                        Case &H1
                            ' RESETCONNECTION: the pool hands the connection on, as a new session.
                            If (status And &H8) <> 0 Then
                                Using cmd As New NpgsqlCommand("DISCARD TEMP", pg)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If
                            Send(stream, RunBatch(pg, message))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the packets of one message until the one with the EOM bit. Nothing at end of stream.
    ''' </summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim payload((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(stream, payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And &H1) <> 0
        Return message.ToArray()
    End Function

    Private Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    Private Function ReadUShort(data As Byte(), offset As Integer) As Integer
        Return data(offset) + data(offset + 1) * 256
    End Function

    ''' <summary>
    ''' Sends a reply as packets of at most 4096 bytes, type 0x04, the last one with EOM.
    ''' </summary>
    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(payload.Length - offset, 4096 - 8)
            Dim last = offset + size = payload.Length
            Dim length = size + 8
            Dim header() As Byte = {&H4, If(last, CByte(1), CByte(0)), CByte(length \ 256), CByte(length Mod 256), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreloginReply() As Byte()
        ' Options VERSION, ENCRYPTION, INSTOPT, THREADID and MARS, then their data from offset 26.
        ' ENCRYPTION 0x02: not supported, so the client sends everything without TLS.
        Return {
            &H0, 0, 26, 0, 6, &H1, 0, 32, 0, 1, &H2, 0, 33, 0, 1, &H3, 0, 34, 0, 4, &H4, 0, 38, 0, 1, &HFF,
            15, 0, 0, 0, 0, 0, &H2, &H0, 0, 0, 0, 0, &H0}
    End Function

    Private Function LoginReply() As Byte()
        Dim name = "SqlServer stand-in"
        Dim data As New MemoryStream
        Dim w As New BinaryWriter(data)
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, &H4})
        w.Write(CByte(name.Length))
        w.Write(Encoding.Unicode.GetBytes(name))
        w.Write(New Byte() {15, 0, 0, 0})
        w.Write(DoneToken(0, 0))
        Return data.ToArray()
    End Function

    Private Function DoneToken(status As UShort, rows As Long) As Byte()
        Dim data As New MemoryStream
        Dim w As New BinaryWriter(data)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(rows)
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' Runs a SQL batch on the client's PostgreSQL session: DONE with PostgreSQL's row count, or
    ''' ERROR with PostgreSQL's message and DONE with the error bit.
    ''' </summary>
    Private Function RunBatch(pg As NpgsqlConnection, message As Byte()) As Byte()
        Dim headers = BitConverter.ToInt32(message, 0)
        Dim sql = Rewrite(Encoding.Unicode.GetString(message, headers, message.Length - headers))
        Try
            Dim batch As New NpgsqlBatch(pg)
            Dim command As New NpgsqlBatchCommand(sql)
            batch.BatchCommands.Add(command)
            batch.ExecuteNonQuery()
            Return DoneToken(&H10, CLng(command.Rows))
        Catch ex As PostgresException
            Dim text = ex.MessageText
            Dim server = "localhost"
            Dim data As New MemoryStream
            Dim w As New BinaryWriter(data)
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4))
            w.Write(50000)
            w.Write(CByte(1))
            w.Write(CByte(16))
            w.Write(CUShort(text.Length))
            w.Write(Encoding.Unicode.GetBytes(text))
            w.Write(CByte(server.Length))
            w.Write(Encoding.Unicode.GetBytes(server))
            w.Write(CByte(0))
            w.Write(1)
            w.Write(DoneToken(&H2, 0))
            Return data.ToArray()
        End Try
    End Function

    ''' <summary>
    ''' T-SQL to PostgreSQL: database.dbo.table becomes schema.table, SELECT INTO #T makes a
    ''' temporary table, #T is quoted so it keeps its # and its case, and a number written against
    ''' the next word (WHEN 1THEN) is parted from it.
    ''' </summary>
    Private Function Rewrite(sql As String) As String
        sql = Regex.Replace(sql, "(\w+)\.dbo\.", "$1.", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bINTO\s+#(\w+)", "INTO TEMP ""#$1""", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "(?<!"")#(\w+)", """#$1""")
        Return Regex.Replace(sql, "\b(\d+)(?=\p{L})", "$1 ")
    End Function
End Module
