' Stand-in for SQL Server: a small TDS server for Mono's SqlClient on 127.0.0.1.
' Usage: mono SqlServer.exe <port> <user> <password>. Only that login is accepted (others get error 18456);
' each SQL batch runs on the SQLite file <database>.db in the working folder, through Mono.Data.Sqlite.
Module Program
    Dim user, password As String

    Sub Main(ByVal args As String())
        user = args(1)
        password = args(2)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.Start()
        Loop
    End Sub

    Sub Serve(ByVal client As Net.Sockets.TcpClient)
        Dim stream As IO.Stream = client.GetStream()
        Dim database As String = Nothing
        Try
            Do
                Dim type As Byte
                Dim msg As Byte() = ReadMessage(stream, type)
                Dim reply As New IO.MemoryStream
                Dim w As New IO.BinaryWriter(reply)
                If type = &H12 Then
                    ' The prelogin answer is fixed whatever the client sends, unlike SQL Server,
                    ' which replies with its own options.
                    w.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
                ElseIf type = &H10 Then
                    database = Login(msg, w)
                ElseIf type = &H1 Then
                    Dim headers As Integer = BitConverter.ToInt32(msg, 0)
                    RunBatch(database, Text.Encoding.Unicode.GetString(msg, headers, msg.Length - headers), w)
                End If
                ' Other message types, such as RPC requests, get an empty reply and run nothing,
                ' unlike SQL Server.
                Send(stream, reply.ToArray())
            Loop
        Catch ex As IO.IOException
        End Try
        client.Close()
    End Sub

    ' A client message, put together from its packets
    Function ReadMessage(ByVal stream As IO.Stream, ByRef type As Byte) As Byte()
        Dim msg As New IO.MemoryStream
        Dim header As Byte()
        Do
            header = ReadBytes(stream, 8)
            type = header(0)
            Dim body As Byte() = ReadBytes(stream, CInt(header(2)) * 256 + header(3) - 8)
            msg.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return msg.ToArray()
    End Function

    Function ReadBytes(ByVal stream As IO.Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Throw New IO.EndOfStreamException()
            done += n
        End While
        Return buffer
    End Function

    Sub Send(ByVal stream As IO.Stream, ByVal data As Byte())
        Dim offset As Integer = 0, id As Integer = 1
        Dim last As Boolean
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            id += 1
        Loop Until last
    End Sub

    ' A LOGIN7 string: offset and character count at position at; a password's bytes are XORed with A5 and their nibbles swapped
    Function Field(ByVal msg As Byte(), ByVal at As Integer, Optional ByVal isPassword As Boolean = False) As String
        Dim offset As Integer = BitConverter.ToUInt16(msg, at)
        Dim bytes(BitConverter.ToUInt16(msg, at + 2) * 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            Dim b As Integer = msg(offset + i)
            If isPassword Then b = b Xor &HA5 : b = ((b << 4) Or (b >> 4)) And 255
            bytes(i) = b
        Next
        Return Text.Encoding.Unicode.GetString(bytes)
    End Function

    Function Login(ByVal msg As Byte(), ByVal w As IO.BinaryWriter) As String
        If Field(msg, 40) = user And Field(msg, 44, True) = password Then
            ' ENVCHANGE collation, LOGINACK for TDS 7.4 from "SQL", DONE
            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 16, 0, 1, &H74, 0, 0, 4, 3})
            w.Write(Text.Encoding.Unicode.GetBytes("SQL"))
            w.Write(New Byte() {1, 0, 0, 0})
            Done(w, 0, 0)
        Else
            Fail(w, 18456, 14, "Login failed for user '" & Field(msg, 40) & "'.")
        End If
        ' The database name is kept even after a failed login, and the connection stays open; SQL
        ' Server closes it.
        Return Field(msg, 68)
    End Function

    Sub Fail(ByVal w As IO.BinaryWriter, ByVal number As Integer, ByVal level As Byte, ByVal message As String)
        Dim bytes As Byte() = Text.Encoding.Unicode.GetBytes(message)
        w.Write(CByte(&HAA))
        w.Write(CUShort(bytes.Length + 16))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(level)
        w.Write(CUShort(message.Length))
        w.Write(bytes)
        w.Write(New Byte() {0, 0, 0, 0, 0, 0})
        Done(w, 2, 0)
    End Sub

    Sub Done(ByVal w As IO.BinaryWriter, ByVal status As Short, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CShort(0))
        w.Write(count)
    End Sub

    ' 4 or 8 for an integer column (INTN), 0 for any other, sent as NVARCHAR
    Function IntSize(ByVal type As Type) As Integer
        If type Is GetType(Integer) Then Return 4
        If type Is GetType(Long) Then Return 8
        Return 0
    End Function

    Sub RunBatch(ByVal database As String, ByVal sql As String, ByVal w As IO.BinaryWriter)
        Try
            ' Batches run as SQLite SQL, so T-SQL that SQLite rejects fails here, though SQL
            ' Server runs it.
            Using con As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & database & ".db")
                con.Open()
                Using r As Mono.Data.Sqlite.SqliteDataReader = New Mono.Data.Sqlite.SqliteCommand(sql, con).ExecuteReader()
                    Dim rows As Long = Math.Max(r.RecordsAffected, 0)
                    Dim sizes(r.FieldCount - 1) As Integer
                    If r.FieldCount > 0 Then
                        w.Write(CByte(&H81))
                        w.Write(CShort(r.FieldCount))
                        For i As Integer = 0 To r.FieldCount - 1
                            w.Write(0)
                            w.Write(CShort(9))
                            sizes(i) = IntSize(r.GetFieldType(i))
                            If sizes(i) = 0 Then
                                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                            Else
                                w.Write(New Byte() {&H26, sizes(i)})
                            End If
                            w.Write(CByte(r.GetName(i).Length))
                            w.Write(Text.Encoding.Unicode.GetBytes(r.GetName(i)))
                        Next
                        While r.Read()
                            w.Write(CByte(&HD1))
                            For i As Integer = 0 To r.FieldCount - 1
                                Dim size As Integer = sizes(i)
                                If r.IsDBNull(i) Then
                                    w.Write(If(size = 0, New Byte() {&HFF, &HFF}, New Byte() {0}))
                                ElseIf size = 0 Then
                                    ' Non-integer values are sent as text, not as SQL Server's
                                    ' typed values.
                                    Dim bytes As Byte() = Text.Encoding.Unicode.GetBytes(Convert.ToString(r.GetValue(i)))
                                    w.Write(CUShort(bytes.Length))
                                    w.Write(bytes)
                                ElseIf size = 4 Then
                                    w.Write(CByte(4))
                                    w.Write(Convert.ToInt32(r.GetValue(i)))
                                Else
                                    w.Write(CByte(8))
                                    w.Write(Convert.ToInt64(r.GetValue(i)))
                                End If
                            Next
                            rows += 1
                        End While
                    End If
                    Done(w, &H10, rows)
                End Using
            End Using
        Catch ex As Exception
            w.BaseStream.SetLength(0)
            ' Every failure becomes error 50000 at severity 16 with SQLite's message, not SQL
            ' Server's own error number.
            Fail(w, 50000, 16, ex.Message)
        End Try
    End Sub
End Module
