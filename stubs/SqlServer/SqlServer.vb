' Stands in for a Microsoft SQL Server instance, which can't be had on these machines: it answers the
' SQL Server Browser's instance lookup on UDP 127.0.0.1:1434 and speaks just enough TDS on a loopback
' port for dropdb's SqlClient to log in, list the databases and run the Drop batch. Databases are
' names held in memory; no password is checked.
Public Class Server
    Private Class Session
        Public Spid As Integer, Client As TcpClient, Database As String
    End Class

    Private Shared ReadOnly ListSql As New Regex("^select \* from sys\.databases where name like '([^']*)' order by name$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly DropSql As New Regex("kill .*use master;.*drop database ", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Public ReadOnly Databases As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Instance As String
    Private ReadOnly Sessions As New Dictionary(Of Integer, Session)
    Private Listener As TcpListener, Browser As UdpClient, LastSpid As Integer = 50

    Public Sub New(instance As String, ParamArray databases As String())
        Me.Instance = instance
        Me.Databases.UnionWith(databases.Concat({"master"}))
    End Sub

    Public Shared Sub Main(args As String())
        Dim server As New Server(args(0), args.Skip(1).ToArray())
        server.Start()
        Console.WriteLine("SQL Server stand-in: instance " & args(0) & " on 127.0.0.1")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        Listener = New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Browser = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        For Each work In New ThreadStart() {AddressOf Browse, AddressOf Accept}
            Dim t As New Thread(work) With {.IsBackground = True}
            t.Start()
        Next
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
        Browser.Close()
        SyncLock Sessions
            For Each s In Sessions.Values.ToList()
                s.Client.Close()
            Next
        End SyncLock
    End Sub

    ' SQL Server Browser: 0x04 + instance name asks for the TCP port of that instance.
    Private Sub Browse()
        Try
            Do
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim request = Browser.Receive(from)
                If request(0) <> 4 OrElse Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0)) <> Instance Then Continue Do
                Dim text = Encoding.ASCII.GetBytes("ServerName;" & Dns.GetHostName() & ";InstanceName;" & Instance & ";IsClustered;No;Version;15.0.2000.5;tcp;" & CType(Listener.LocalEndpoint, IPEndPoint).Port & ";;")
                Dim answer = New Byte() {5, CByte(text.Length And 255), CByte(text.Length >> 8)}.Concat(text).ToArray()
                Browser.Send(answer, answer.Length, from)
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim s As New Session With {.Client = Listener.AcceptTcpClient(), .Spid = Interlocked.Increment(LastSpid), .Database = "master"}
                Dim t As New Thread(Sub() Serve(s)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        End Try
    End Sub

    Private Sub Serve(s As Session)
        Dim stream = s.Client.GetStream()
        Try
            Do
                Dim type As Byte, m = ReadMessage(stream, type)
                Dim reply As New MemoryStream, w As New BinaryWriter(reply)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION and ENCRYPTION (0x02, not supported), so no TLS follows
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        Dim name = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), 2 * BitConverter.ToUInt16(m, 70))
                        ' The catalog named at login is taken as given, even one not in Databases,
                        ' whereas SQL Server refuses such a login with error 4060.
                        If name <> "" Then s.Database = name
                        SyncLock Sessions
                            Sessions(s.Spid) = s
                        End SyncLock
                        Token(w, &HE3, New Byte() {1}.Concat(BVarchar(s.Database)).Concat(BVarchar("master")).ToArray())
                        Token(w, &HE3, New Byte() {7, 5}.Concat(Collation).Concat({CByte(0)}).ToArray())
                        Token(w, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarchar("SQL Server stand-in")).Concat({15, 0, 0, 0}).ToArray())
                        Done(w, &HFD, 0, 0)
                    Case 1 ' SQL batch: ALL_HEADERS, then the text
                        Dim skip = BitConverter.ToInt32(m, 0)
                        Execute(s, w, Encoding.Unicode.GetString(m, skip, m.Length - skip), Nothing, &HFD)
                    Case 3 ' RPC sp_executesql: ALL_HEADERS, 0xFFFF, proc id, flags, then the parameters
                        Dim pos = BitConverter.ToInt32(m, 0) + 6, values As New List(Of String), names As New List(Of String)
                        While pos < m.Length
                            names.Add(Encoding.Unicode.GetString(m, pos + 1, 2 * m(pos)))
                            pos += 1 + 2 * m(pos) + 1 + 1 + 2 + 5 ' name, status, type 0xE7, max length, collation
                            Dim length = BitConverter.ToUInt16(m, pos)
                            values.Add(Encoding.Unicode.GetString(m, pos + 2, length))
                            pos += 2 + length
                        End While
                        Execute(s, w, values(0), values.ElementAtOrDefault(names.IndexOf("@dbname")), &HFE)
                End Select
                Send(stream, 4, reply.ToArray())
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        Finally
            SyncLock Sessions
                Sessions.Remove(s.Spid)
            End SyncLock
            s.Client.Close()
        End Try
    End Sub

    Private Sub Execute(s As Session, w As BinaryWriter, sql As String, dbname As String, doneToken As Byte)
        Dim list = ListSql.Match(sql.Trim())
        If list.Success Then
            ' Only % and _ become wildcards here, so bracket ranges such as [a-c], which SQL
            ' Server's LIKE reads as sets, are matched literally.
            Dim pattern As New Regex("^" & Regex.Escape(list.Groups(1).Value).Replace("%", ".*").Replace("_", ".") & "$", RegexOptions.IgnoreCase)
            Dim names As List(Of String)
            SyncLock Sessions
                names = Databases.Where(Function(d) pattern.IsMatch(d)).ToList()
            End SyncLock
            w.Write(New Byte() {&H81, 1, 0, 0, 0, 0, 0, 0, 0, &HE7, 0, 1}) ' one column: nvarchar(128)
            w.Write(Collation)
            w.Write(BVarchar("name"))
            For Each name In names
                w.Write(CByte(&HD1))
                w.Write(CUShort(2 * name.Length))
                w.Write(Encoding.Unicode.GetBytes(name))
            Next
            Done(w, doneToken, &H10, names.Count)
        ElseIf DropSql.IsMatch(sql) AndAlso dbname IsNot Nothing Then
            Dim usesIt As Func(Of Session, Boolean) = Function(o) String.Equals(o.Database, dbname, StringComparison.OrdinalIgnoreCase)
            SyncLock Sessions
                ' Every other session on the database is closed, whichever spids the batch's kill
                ' statements name, whereas SQL Server ends just the sessions each KILL names.
                For Each other In Sessions.Values.Where(Function(o) o IsNot s AndAlso usesIt(o)).ToList()
                    Sessions.Remove(other.Spid)
                    other.Client.Close()
                Next
                s.Database = "master"
                If Not Databases.Contains(dbname) Then
                    Fail(w, doneToken, 3701, "Cannot drop the database '" & dbname & "', because it does not exist or you do not have permission.")
                ElseIf Sessions.Values.Any(usesIt) Then
                    Fail(w, doneToken, 3702, "Cannot drop database """ & dbname & """ because it is currently in use.")
                Else
                    Databases.Remove(dbname)
                    Done(w, doneToken, 0, 0)
                End If
            End SyncLock
        Else
            ' Any other statement gets error 102 here, where SQL Server would run it.
            Fail(w, doneToken, 102, "The SQL Server stand-in does not run this statement.")
        End If
    End Sub

    Private Sub Fail(w As BinaryWriter, doneToken As Byte, number As Integer, text As String)
        Dim body As New MemoryStream, b As New BinaryWriter(body)
        b.Write(number)
        b.Write(New Byte() {1, 16})
        b.Write(CUShort(text.Length))
        b.Write(Encoding.Unicode.GetBytes(text))
        b.Write(BVarchar(Instance))
        b.Write(BVarchar(""))
        b.Write(1)
        Token(w, &HAA, body.ToArray())
        Done(w, doneToken, 2, 0)
    End Sub

    Private Shared Sub Token(w As BinaryWriter, type As Byte, body As Byte())
        w.Write(type)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Shared Sub Done(w As BinaryWriter, type As Byte, status As UShort, count As Long)
        w.Write(type)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Shared Function BVarchar(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    ' A TDS message: packets with an 8-byte header (type, status, big-endian length, ...); status bit 0 ends it.
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, last As Boolean
        Do
            Dim header = ReadExactly(stream, 8)
            type = header(0)
            last = (header(1) And 1) = 1
            Dim length = header(2) * 256 + header(3) - 8
            message.Write(ReadExactly(stream, length), 0, length)
        Loop Until last
        Return message.ToArray()
    End Function

    Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte, done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
        Return buffer
    End Function

    Private Shared Sub Send(stream As Stream, type As Byte, data As Byte())
        Const Size = 4096 - 8
        Dim offset = 0
        Do
            Dim n = Math.Min(Size, data.Length - offset), last = offset + n = data.Length
            stream.Write(New Byte() {type, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}, 0, 8)
            stream.Write(data, offset, n)
            offset += n
        Loop Until offset = data.Length
    End Sub
End Class
