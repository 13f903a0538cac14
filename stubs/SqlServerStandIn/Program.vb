' Stand-in for SQL Server, for development and tests only (SQL Server can't run here). A small TDS 7.4
' server on loopback that accepts SqlClient's login without encryption, reads a batch of the form
' "Proc @a = 'x', @b = 7" or an RPC call, runs the PostgreSQL function of that name (db/schema.sql)
' through Npgsql with the values as parameters, and returns its rows as one NVARCHAR column, NULL kept.
' Settings: FINWS_TDS_PORT (default 14330) and FINWS_PG_CONNECTION (Npgsql connection string).
Module Program

    Private ReadOnly PgConnection As String = If(Environment.GetEnvironmentVariable("FINWS_PG_CONNECTION"), "Host=localhost;Port=55432;Username=postgres;Database=finws")
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("FINWS_TDS_PORT"), "14330")))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim messageType As Byte
                    Dim message As Byte() = ReadMessage(stream, messageType)
                    If message Is Nothing Then Exit Do
                    Select Case messageType
                        Case &H12 ' PRELOGIN: version, and encryption not supported
                            Send(stream, {&H0, &H0, &HB, &H0, &H6, &H1, &H0, &H11, &H0, &H1, &HFF, &H10, &H0, &H7, &HD0, &H0, &H0, &H2})
                        Case &H10 ' LOGIN7
                            ' The login message is never read, so any user name, password and
                            ' database are acknowledged, where SQL Server would check them and
                            ' refuse a bad login.
                            Send(stream, LoginReply())
                        Case &H1 ' SQL batch
                            Send(stream, RunBatch(message))
                        Case &H3 ' RPC
                            Send(stream, RunRpc(message))
                    End Select
                Loop
            Catch ex As Exception
                Console.WriteLine("Connection ended: " & ex.Message)
            End Try
        End Using
    End Sub

    ' Reads packets until the one marked end of message; Nothing when the client has closed.
    Private Function ReadMessage(ByVal stream As Stream, ByRef messageType As Byte) As Byte()
        Dim body As New MemoryStream()
        Do
            Dim header(7) As Byte
            If Not ReadFully(stream, header) Then Return Nothing
            messageType = header(0)
            Dim part((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, part) Then Return Nothing
            body.Write(part, 0, part.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends a reply message in packets of at most 4096 bytes, the client's default packet size.
    Private Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Function LoginReply() As Byte()
        Dim reply As New MemoryStream()
        Dim w As New BinaryWriter(reply)
        w.Write(New Byte() {&HE3, &H8, &H0, &H7, &H5}) ' ENVCHANGE collation
        w.Write(Collation)
        w.Write(CByte(0))
        Dim name As Byte() = Encoding.Unicode.GetBytes("StandIn")
        w.Write(CByte(&HAD)) ' LOGINACK
        w.Write(CUShort(10 + name.Length))
        w.Write(New Byte() {&H1, &H74, &H0, &H0, &H4, CByte(name.Length \ 2)})
        w.Write(name)
        w.Write(New Byte() {&H10, &H0, &H7, &HD0})
        WriteDone(w, &HFD, 0, 0, 0)
        Return reply.ToArray()
    End Function

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

    ' A batch "Proc @a = 'x', @b = 7": quoted values become text, whole numbers integers.
    Private Function RunBatch(ByVal message As Byte()) As Byte()
        Dim headersLength As Integer = BitConverter.ToInt32(message, 0)
        Dim text As String = Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength)
        ' Only text that names a procedure is understood: anything else, such as a SELECT or
        ' several statements, is taken as a call of a function named by its first word, where SQL
        ' Server would run it as Transact-SQL.
        Dim call1 As Match = Regex.Match(text, "^\s*(?:EXEC(?:UTE)?\s+)?(\w+)(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        ' Only quoted text and whole numbers match, so an argument given as NULL, a decimal or a
        ' variable is silently left out of the call, where SQL Server would pass it.
        For Each arg As Match In Regex.Matches(call1.Groups(2).Value, "@(\w+)\s*=\s*(?:'((?:[^']|'')*)'|(-?\d+))")
            Dim value As Object = If(arg.Groups(2).Success, CObj(arg.Groups(2).Value.Replace("''", "'")), CObj(CInt(arg.Groups(3).Value)))
            parameters.Add(New KeyValuePair(Of String, Object)(arg.Groups(1).Value, value))
        Next
        Return RunFunction(call1.Groups(1).Value, parameters, &HFD, &HC1)
    End Function

    ' An RPC call: procedure name, option flags, then each parameter's name, status, type and value.
    Private Function RunRpc(ByVal message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(BitConverter.ToInt32(message, 0))
        Dim procedure As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
        r.ReadUInt16()
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
            r.ReadByte()
            Dim value As Object
            Select Case r.ReadByte()
                Case &H26 ' INTN
                    r.ReadByte()
                    Select Case r.ReadByte()
                        Case 0 : value = Nothing
                        Case 1 : value = CInt(r.ReadByte())
                        Case 2 : value = CInt(r.ReadInt16())
                        Case 4 : value = r.ReadInt32()
                        Case Else : value = r.ReadInt64()
                    End Select
                Case &HE7 ' NVARCHAR
                    Dim maxLength As UShort = r.ReadUInt16()
                    r.ReadBytes(5)
                    If maxLength = &HFFFF Then
                        value = ReadPlp(r)
                    Else
                        Dim length As UShort = r.ReadUInt16()
                        value = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
                    End If
                Case Else
                    ' This exception is not caught here and ends the whole connection, where SQL
                    ' Server would accept the type or answer with an error message.
                    Throw New NotSupportedException("Parameter type of @" & name)
            End Select
            parameters.Add(New KeyValuePair(Of String, Object)(name, value))
        End While
        Return RunFunction(procedure, parameters, &HFE, &HE0)
    End Function

    Private Function ReadPlp(ByVal r As BinaryReader) As String
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return Encoding.Unicode.GetString(data.ToArray())
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    ' Runs the function with named arguments and writes its rows, or an ERROR token on failure.
    Private Function RunFunction(ByVal procedure As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal doneToken As Byte, ByVal command As UShort) As Byte()
        Dim reply As New MemoryStream()
        Dim w As New BinaryWriter(reply)
        Dim rows As New List(Of String)
        Try
            If Not Regex.IsMatch(procedure, "^\w+$") Then Throw New ArgumentException("Not a procedure name: " & procedure)
            Using con As New NpgsqlConnection(PgConnection)
                con.Open()
                Using cmd As New NpgsqlCommand()
                    cmd.Connection = con
                    Dim args As New List(Of String)
                    For i As Integer = 0 To parameters.Count - 1
                        If Not Regex.IsMatch(parameters(i).Key, "^\w+$") Then Throw New ArgumentException("Not a parameter name: " & parameters(i).Key)
                        args.Add(parameters(i).Key & " => @p" & i)
                        cmd.Parameters.AddWithValue("p" & i, If(parameters(i).Value, CObj(DBNull.Value)))
                    Next
                    cmd.CommandText = "SELECT * FROM " & procedure & "(" & String.Join(", ", args) & ")"
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            ' Only the first column of each row is kept, as text in the invariant
                            ' culture, where SQL Server would return every column with its own
                            ' type.
                            rows.Add(If(reader.IsDBNull(0), Nothing, Convert.ToString(reader.GetValue(0), Globalization.CultureInfo.InvariantCulture)))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine(procedure & ": " & ex.Message)
            Dim text As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            Dim server As Byte() = Encoding.Unicode.GetBytes("StandIn")
            w.Write(CByte(&HAA)) ' ERROR
            w.Write(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
            ' Every failure is reported as error 50000, state 1, severity 16 with the PostgreSQL
            ' message as its text, not the number and severity SQL Server would give for the same
            ' fault.
            w.Write(50000)
            w.Write(CByte(1))
            w.Write(CByte(16))
            w.Write(CUShort(text.Length \ 2))
            w.Write(text)
            w.Write(CByte(server.Length \ 2))
            w.Write(server)
            w.Write(CByte(0))
            w.Write(0)
            WriteDone(w, doneToken, 2, command, 0)
            Return reply.ToArray()
        End Try
        w.Write(New Byte() {&H81, &H1, &H0, &H0, &H0, &H0, &H0, &H1, &H0, &HE7, &H40, &H1F}) ' COLMETADATA
        w.Write(Collation)
        w.Write(CByte(0))
        For Each row As String In rows
            w.Write(CByte(&HD1))
            If row Is Nothing Then
                w.Write(CUShort(&HFFFF))
            Else
                Dim data As Byte() = Encoding.Unicode.GetBytes(row)
                w.Write(CUShort(data.Length))
                w.Write(data)
            End If
        Next
        WriteDone(w, doneToken, &H10, command, rows.Count)
        Return reply.ToArray()
    End Function

End Module
