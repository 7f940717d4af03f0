' SQL Server stand-in for running Estado caja on this machine, where no SQL Server can be had.
' It answers the real Microsoft.Data.SqlClient over TDS on 127.0.0.1:1433 (instance lookups on
' UDP 1434, PRELOGIN with TLS when asked, LOGIN7, SQL batches and sp_executesql) and hands each
' statement, rewritten by a few text rules into PostgreSQL's dialect, to PostgreSQL through
' Npgsql, logged in with the client's own user, password and database.
' "load <file> <connection string>" runs a T-SQL file through it with the real client.
Module StandIn
    Friend ReadOnly Certificate As X509Certificate2 = New CertificateRequest("CN=localhost", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1).CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1))

    Sub Main(args As String())
        If args.Length = 3 AndAlso args(0) = "load" Then
            Using connection As New Microsoft.Data.SqlClient.SqlConnection(args(2))
                connection.Open()
                Using command As New Microsoft.Data.SqlClient.SqlCommand(File.ReadAllText(args(1)), connection)
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return
        End If
        Dim lookups As New Threading.Thread(AddressOf AnswerInstanceLookups) With {.IsBackground = True}
        lookups.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    ''' <summary>SQL Server Browser: any instance name is on this TCP port.</summary>
    Sub AnswerInstanceLookups()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
            Do
                Dim sender As IPEndPoint = Nothing
                Dim request As Byte() = udp.Receive(sender)
                ' The first byte, the request type, is never checked: every datagram is taken as
                ' an instance lookup and gets this one fixed reply, whereas SQL Server Browser
                ' answers only for instances it has.
                Dim instance As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
                Dim text As Byte() = Encoding.ASCII.GetBytes("ServerName;localhost;InstanceName;" & instance & ";IsClustered;No;Version;16.0.1000.6;tcp;1433;;")
                Dim answer(text.Length + 2) As Byte
                answer(0) = 5
                answer(1) = CByte(text.Length And 255)
                answer(2) = CByte(text.Length >> 8)
                text.CopyTo(answer, 3)
                udp.Send(answer, answer.Length, sender)
            Loop
        End Using
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Dim session As New TdsSession(client.GetStream())
            Try
                session.Run()
            Catch ex As Exception When Not TypeOf ex Is IOException AndAlso Not TypeOf ex Is EndOfStreamException
                Console.WriteLine("Connection dropped: " & ex.Message)
            Finally
                session.Dispose()
            End Try
        End Using
    End Sub

    ''' <summary>The rewrites that the program's T-SQL and the central schema need.</summary>
    Function Translate(sql As String) As String
        ' The rules match raw text, not parsed SQL, so words inside string literals are rewritten
        ' too: a literal 'LIKE' becomes 'ILIKE' and bracketed text is lowercased, whereas SQL
        ' Server runs the text as sent.
        sql = Regex.Replace(sql, "\[\w+\]\.\[dbo\]\.", "dbo.")
        sql = Regex.Replace(sql, "\[([^\]]+)\]", Function(m) """" & m.Groups(1).Value.ToLowerInvariant() & """")
        Dim conversion As Match = Regex.Match(sql, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
        While conversion.Success
            Dim start As Integer = conversion.Index + conversion.Length, depth As Integer = 0, comma As Integer = -1, i As Integer = start
            Do
                Select Case sql(i)
                    Case "("c : depth += 1
                    Case ")"c : If depth = 0 Then Exit Do Else depth -= 1
                    Case ","c : If depth = 0 AndAlso comma < 0 Then comma = i
                End Select
                i += 1
            Loop
            sql = sql.Substring(0, conversion.Index) & "CAST(" & sql.Substring(comma + 1, i - comma - 1).Trim() & " AS " & sql.Substring(start, comma - start).Trim() & ")" & sql.Substring(i + 1)
            conversion = Regex.Match(sql, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
        End While
        sql = Regex.Replace(sql, "\b(YEAR|MONTH)\s*\(", "EXTRACT($1 FROM ", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "LOCALTIMESTAMP", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "COALESCE(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bLIKE\b", "ILIKE", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bdatetime\b", "timestamp", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\s*\+\s*(?=')|(?<=')\s*\+\s*", " || ")
        Dim top As Match = Regex.Match(sql, "\bTOP\s*\(\s*(\d+)\s*\)\s*", RegexOptions.IgnoreCase)
        If top.Success Then
            Dim depth As Integer = 0, i As Integer = top.Index
            While i < sql.Length AndAlso Not (depth = 0 AndAlso sql(i) = ";"c)
                If sql(i) = "("c Then depth += 1
                If sql(i) = ")"c Then depth -= 1
                If depth < 0 Then Exit While
                i += 1
            End While
            sql = sql.Substring(0, top.Index) & sql.Substring(top.Index + top.Length, i - top.Index - top.Length) & " LIMIT " & top.Groups(1).Value & sql.Substring(i)
        End If
        sql = Regex.Replace(sql, "^\s*MERGE\s+(?!INTO\b)", "MERGE INTO ", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "WHEN\s+NOT\s+MATCHED\s+BY\s+TARGET", "WHEN NOT MATCHED", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "UPDATE\s+SET\s.*?(?=\bWHEN\b)", Function(m) Regex.Replace(m.Value, "\bTarget\.", ""), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function
End Module

''' <summary>Carries the TLS handshake inside PRELOGIN packets, as TDS 7 does, then passes through.</summary>
Class PreloginFraming
    Inherits Stream
    Private ReadOnly Inner As Stream
    Private Left As Integer
    Public Handshaking As Boolean = True

    Sub New(inner As Stream)
        Me.Inner = inner
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        If Not Handshaking Then Return Inner.Read(buffer, offset, count)
        If Left = 0 Then
            Dim header(7) As Byte
            Inner.ReadExactly(header, 0, 8)
            Left = (CInt(header(2)) << 8 Or header(3)) - 8
        End If
        Dim n As Integer = Inner.Read(buffer, offset, Math.Min(count, Left))
        Left -= n
        Return n
    End Function

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        If Handshaking Then Inner.Write({&H12, 1, CByte((count + 8) >> 8), CByte((count + 8) And 255), 0, 0, 0, 0}, 0, 8)
        Inner.Write(buffer, offset, count)
    End Sub

    Public Overrides Sub Flush()
        Inner.Flush()
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean = True
    Public Overrides ReadOnly Property CanWrite As Boolean = True
    Public Overrides ReadOnly Property CanSeek As Boolean = False
    Public Overrides ReadOnly Property Length As Long
        Get
            Throw New NotSupportedException()
        End Get
    End Property
    Public Overrides Property Position As Long
        Get
            Throw New NotSupportedException()
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub
End Class

''' <summary>One client connection and the PostgreSQL connection behind it.</summary>
Class TdsSession
    Implements IDisposable
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private Io As Stream
    Private PacketSize As Integer = 4096
    Private Db As NpgsqlConnection
    Private ReadOnly Output As New MemoryStream()
    Private ReadOnly W As New BinaryWriter(Output)

    Sub New(network As Stream)
        Io = network
    End Sub

    Sub Run()
        Do
            Dim type As Byte
            Dim message As Byte() = ReadMessage(type)
            If message Is Nothing Then Return
            ' Only PRELOGIN, LOGIN7, SQL batch and RPC messages are handled here. An attention or
            ' transaction manager request is read and gets no reply, whereas SQL Server answers
            ' both.
            Select Case type
                Case &H12 : Prelogin(message)
                Case &H10 : If Not Login(message) Then Return
                Case &H1 : Execute(Encoding.Unicode.GetString(message, BitConverter.ToInt32(message, 0), message.Length - BitConverter.ToInt32(message, 0)), Nothing, False)
                Case &H3 : Rpc(message)
            End Select
        Loop
    End Sub

    Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Io.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim payload((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            Io.ReadExactly(payload, 0, payload.Length)
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ''' <summary>Sends what the tokens wrote, in packets of the agreed size.</summary>
    Sub Send()
        Dim data As Byte() = Output.ToArray()
        Output.SetLength(0)
        Dim offset As Integer = 0, id As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            ' Bytes 4 and 5 put SPID 51 on every packet of every connection, whereas SQL Server
            ' sends each session's own id.
            Io.Write({4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 51, id, 0}, 0, 8)
            Io.Write(data, offset, size)
            offset += size
            id = CByte((id + 1) And 255)
        Loop Until offset = data.Length
        Io.Flush()
    End Sub

    Sub Prelogin(message As Byte())
        Dim asked As Byte = 2
        Dim i As Integer = 0
        While message(i) <> &HFF
            If message(i) = 1 Then asked = message(CInt(message(i + 1)) << 8 Or message(i + 2))
            i += 5
        End While
        ' ON when the client wants encryption, else NOT_SUP: no TLS at all.
        Dim encrypt As Byte = If(asked = 1 OrElse asked = 3, CByte(1), CByte(2))
        W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 3, &HE8, 0, 0, encrypt, 0, 0})
        Send()
        ' A client that asks for no encryption gets NOT_SUP and sends its login in the clear,
        ' whereas SQL Server, answering OFF, still carries the LOGIN7 packet over TLS.
        If encrypt = 1 Then
            Dim framing As New PreloginFraming(Io)
            Dim tls As New SslStream(framing)
            tls.AuthenticateAsServer(Certificate, False, SslProtocols.Tls12, False)
            framing.Handshaking = False
            Io = tls
        End If
    End Sub

    Function Login(m As Byte()) As Boolean
        PacketSize = BitConverter.ToInt32(m, 8)
        Dim password As Byte() = m.Skip(BitConverter.ToUInt16(m, 44)).Take(BitConverter.ToUInt16(m, 46) * 2).Select(Function(b) CByte(((b Xor &HA5) And 15) << 4 Or (b Xor &HA5) >> 4)).ToArray()
        Dim user As String = Field(m, 40), database As String = Field(m, 68)
        Try
            Db = New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {.Host = "127.0.0.1", .Username = user, .Password = Encoding.Unicode.GetString(password), .Database = database.ToLowerInvariant(), .SearchPath = "dbo,public"}.ConnectionString)
            Db.Open()
        Catch ex As Exception
            ' PostgreSQL's reason is appended to the login-failed text, which SQL Server leaves
            ' out of the message it sends the client.
            ErrorToken(18456, 14, "Login failed for user '" & user & "'. " & ex.Message)
            Done(&HFD, 2, 0)
            Send()
            Return False
        End Try
        EnvChange(1, BVarChar(database), BVarChar("master"))
        EnvChange(7, New Byte() {5}.Concat(Collation).ToArray(), {0})
        EnvChange(4, BVarChar(PacketSize.ToString()), BVarChar("4096"))
        Dim ack As Byte() = New Byte() {1, &H74, 0, 0, 4}.Concat(BVarChar("Microsoft SQL Server")).Concat(New Byte() {16, 0, 3, &HE8}).ToArray()
        W.Write(CByte(&HAD))
        W.Write(CUShort(ack.Length))
        W.Write(ack)
        Done(&HFD, 0, 0)
        Send()
        Return True
    End Function

    Shared Function Field(m As Byte(), at As Integer) As String
        Return Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2)
    End Function

    Shared Function BVarChar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + newValue.Length + oldValue.Length))
        W.Write(type)
        W.Write(newValue)
        W.Write(oldValue)
    End Sub

    Sub Done(token As Byte, status As UShort, count As Long)
        W.Write(token)
        W.Write(status)
        W.Write(CUShort(0))
        W.Write(count)
    End Sub

    Sub ErrorToken(number As Integer, severity As Byte, text As String)
        Dim body As New MemoryStream()
        Dim b As New BinaryWriter(body)
        b.Write(number)
        b.Write(CByte(1))
        b.Write(severity)
        b.Write(CUShort(text.Length))
        b.Write(Encoding.Unicode.GetBytes(text))
        b.Write(BVarChar("localhost"))
        b.Write(CByte(0))
        b.Write(0)
        W.Write(CByte(&HAA))
        W.Write(CUShort(body.Length))
        W.Write(body.ToArray())
    End Sub

    ''' <summary>sp_executesql: the statement, the declarations, then the parameters.</summary>
    Sub Rpc(m As Byte())
        Dim p As Integer = BitConverter.ToInt32(m, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(m, p)
        ' The procedure's name or id is skipped unread, so every RPC runs as sp_executesql: the
        ' first parameter is the statement and the second, the declarations, is dropped, whereas
        ' SQL Server runs the procedure named.
        p += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2
        Dim values As New List(Of NpgsqlParameter)
        While p < m.Length
            Dim name As String = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
            p += 2 + m(p) * 2
            values.Add(New NpgsqlParameter(name.TrimStart("@"c), ReadValue(m, p)))
        End While
        Execute(CStr(values(0).Value), values.Skip(2).ToList(), True)
    End Sub

    ''' <summary>The parameter types that SqlClient sends for this program's values.</summary>
    Shared Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim type As Byte = m(p)
        If type = &HE7 Then ' NVARCHAR up to 4000 characters: the longest statement here is shorter
            Dim size As Integer = BitConverter.ToUInt16(m, p + 8)
            p += 10
            If size = &HFFFF Then Return DBNull.Value
            p += size
            Return Encoding.Unicode.GetString(m, p - size, size)
        End If
        Dim length As Integer = m(p + 2)
        p += 3 + length
        Dim at As Integer = p - length
        If length = 0 Then Return DBNull.Value
        Select Case type
            Case &H26 ' INTN
                Return BitConverter.ToInt32(m, at)
            Case &H6D ' FLTN
                Return BitConverter.ToDouble(m, at)
            Case &H6F ' DATETIMN
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddTicks(BitConverter.ToUInt32(m, at + 4) * 100000L \ 3)
        End Select
        ' Any other value type ends the whole connection, as this exception reaches Serve, whereas
        ' SQL Server accepts it.
        Throw New NotSupportedException("TDS type " & type)
    End Function

    Sub Execute(sql As String, parameters As List(Of NpgsqlParameter), inProc As Boolean)
        Try
            Using command As New NpgsqlCommand(Translate(sql), Db)
                If parameters IsNot Nothing Then command.Parameters.AddRange(parameters.ToArray())
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    Dim results As Boolean = False
                    Do
                        If reader.FieldCount > 0 Then
                            results = True
                            Dim rows As Long = WriteResult(reader)
                            Done(If(inProc, CByte(&HFF), CByte(&HFD)), &H11, rows)
                        End If
                    Loop While reader.NextResult()
                    Done(If(inProc, CByte(&HFE), CByte(&HFD)), If(results, 0US, &H10US), Math.Max(reader.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            ' Any failure throws away the rows already written for this request and sends error
            ' 50000 at severity 16 with PostgreSQL's message, whereas SQL Server keeps earlier
            ' results and sends its own error numbers.
            Output.SetLength(0)
            ErrorToken(50000, 16, ex.Message)
            Done(If(inProc, CByte(&HFE), CByte(&HFD)), 2, 0)
        End Try
        Send()
    End Sub

    ''' <summary>Column metadata and rows, each PostgreSQL type as its nearest TDS type.</summary>
    Function WriteResult(reader As NpgsqlDataReader) As Long
        Dim kinds(reader.FieldCount - 1) As Byte
        W.Write(CByte(&H81))
        W.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            W.Write(0)
            W.Write(1US)
            ' numeric goes out as an 8-byte float, so decimal columns reach the client as Double
            ' rather than the decimal SQL Server would send; unlisted types become NVARCHAR text
            ' from ToString.
            Select Case reader.GetDataTypeName(i).Split("("c)(0)
                Case "smallint", "integer" : kinds(i) = 4 : W.Write({&H26, 4})
                Case "bigint" : kinds(i) = 8 : W.Write({&H26, 8})
                Case "numeric", "double precision", "real" : kinds(i) = &H6D : W.Write({&H6D, 8})
                Case "date" : kinds(i) = &H28 : W.Write(CByte(&H28))
                Case "timestamp without time zone", "timestamp with time zone" : kinds(i) = &H6F : W.Write({&H6F, 8})
                Case Else
                    kinds(i) = &HE7
                    W.Write(CByte(&HE7))
                    W.Write(8000US)
                    W.Write(Collation)
            End Select
            W.Write(BVarChar(reader.GetName(i)))
        Next
        Dim rows As Long = 0
        While reader.Read()
            W.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                If reader.IsDBNull(i) Then
                    If kinds(i) = &HE7 Then W.Write(&HFFFFUS) Else W.Write(CByte(0))
                    Continue For
                End If
                Dim value As Object = If(kinds(i) = &H28, reader.GetFieldValue(Of DateTime)(i), reader.GetValue(i))
                Select Case kinds(i)
                    Case 4 : W.Write(CByte(4)) : W.Write(Convert.ToInt32(value))
                    Case 8 : W.Write(CByte(8)) : W.Write(Convert.ToInt64(value))
                    Case &H6D : W.Write(CByte(8)) : W.Write(Convert.ToDouble(value))
                    Case &H28
                        Dim days As Integer = CDate(value).Subtract(DateTime.MinValue).Days
                        W.Write({3, CByte(days And 255), CByte((days >> 8) And 255), CByte(days >> 16)})
                    Case &H6F
                        Dim moment As DateTime = CDate(value)
                        W.Write(CByte(8))
                        W.Write(moment.Subtract(New DateTime(1900, 1, 1)).Days)
                        W.Write(CUInt(moment.TimeOfDay.Ticks * 3 \ 100000L))
                    Case Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(value.ToString())
                        W.Write(CUShort(text.Length))
                        W.Write(text)
                End Select
            Next
            rows += 1
        End While
        Return rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Db?.Dispose()
    End Sub
End Class
