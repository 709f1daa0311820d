' STAND-IN: a small replacement for SQL Server, its msdb database and SQL Server Agent, for running
' and testing SQLServerJobs where no SQL Server can be had. It speaks TDS 7.4 to the real
' System.Data.SqlClient, signs Windows logins in through the NTLM exchange that gss-ntlmssp makes
' (the user name is taken from the AUTHENTICATE message; no password is checked), and does the
' statements that the program sends on the state read from a data file (see Msdb.vb).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class SqlError
    Inherits Exception
    Public Number As Integer, [Class] As Byte, State As Byte
    Public Sub New(Number As Integer, ErrorClass As Byte, Message As String, Optional State As Byte = 1)
        MyBase.New(Message)
        Me.Number = Number : Me.Class = ErrorClass : Me.State = State
    End Sub
End Class

''' <summary>Builds a TDS token stream.</summary>
Public Class TokenWriter
    Public ReadOnly Data As New MemoryStream
    Private ReadOnly w As New BinaryWriter(Data, Encoding.Unicode)

    Public Sub BVarChar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub Token(type As Byte, body As Action(Of BinaryWriter))
        Dim ms As New MemoryStream, bw As New BinaryWriter(ms)
        body(bw)
        w.Write(type) : w.Write(CShort(ms.Length)) : w.Write(ms.ToArray())
    End Sub

    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Token(&HE3, Sub(b)
                        b.Write(type)
                        For Each s In {newValue, oldValue}
                            b.Write(CByte(s.Length)) : b.Write(Encoding.Unicode.GetBytes(s))
                        Next
                    End Sub)
    End Sub
    Public Sub CollationChange()
        Token(&HE3, Sub(b)
                        b.Write(CByte(7)) : b.Write(CByte(5)) : b.Write(Collation) : b.Write(CByte(0))
                    End Sub)
    End Sub
    Public Sub LoginAck(version As String)
        Dim v = version.Split("."c).Select(Function(p) CInt(p)).ToArray()
        Token(&HAD, Sub(b)
                        ' The reply always claims TDS 7.4, whatever version the client's LOGIN7
                        ' asked for. SQL Server answers with the version it settles on with the
                        ' client.
                        b.Write(CByte(1)) : b.Write(New Byte() {&H74, 0, 0, 4})
                        Dim name = "SQL Server stand-in"
                        b.Write(CByte(name.Length)) : b.Write(Encoding.Unicode.GetBytes(name))
                        b.Write(CByte(v(0))) : b.Write(CByte(v(1))) : b.Write(CByte(v(2) >> 8)) : b.Write(CByte(v(2) And 255))
                    End Sub)
    End Sub
    Public Sub Message(number As Integer, state As Byte, errorClass As Byte, text As String)
        Token(If(errorClass > 10, &HAA, &HAB), Sub(b)
                                                    b.Write(number) : b.Write(state) : b.Write(errorClass)
                                                    b.Write(CShort(text.Length)) : b.Write(Encoding.Unicode.GetBytes(text))
                                                    b.Write(CByte(0)) : b.Write(CByte(0)) : b.Write(1)
                                                End Sub)
    End Sub
    Public Sub Sspi(token As Byte())
        w.Write(CByte(&HED)) : w.Write(CShort(token.Length)) : w.Write(token)
    End Sub
    Public Sub Done(status As Short, rowCount As Integer)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CShort(&HC1)) : w.Write(CLng(rowCount))
    End Sub

    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ''' <summary>Columns are (name, type) with type int, tinyint, bit, datetime, uniqueidentifier or nvarchar.</summary>
    Public Sub ResultSet(columns As String(,), rows As IEnumerable(Of Object()))
        Dim n = columns.GetLength(0), count = 0
        w.Write(CByte(&H81)) : w.Write(CShort(n))
        For c = 0 To n - 1
            w.Write(0) : w.Write(CShort(1))
            Select Case columns(c, 1)
                Case "int" : w.Write(CByte(&H26)) : w.Write(CByte(4))
                Case "tinyint" : w.Write(CByte(&H26)) : w.Write(CByte(1))
                Case "bit" : w.Write(CByte(&H68)) : w.Write(CByte(1))
                Case "datetime" : w.Write(CByte(&H6F)) : w.Write(CByte(8))
                Case "uniqueidentifier" : w.Write(CByte(&H24)) : w.Write(CByte(16))
                Case Else : w.Write(CByte(&HE7)) : w.Write(CShort(8000)) : w.Write(Collation)
            End Select
            BVarChar(columns(c, 0))
        Next
        For Each row In rows
            count += 1
            w.Write(CByte(&HD1))
            For c = 0 To n - 1
                Dim v = row(c)
                If v Is Nothing OrElse TypeOf v Is DBNull Then
                    If columns(c, 1) = "nvarchar" Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case columns(c, 1)
                    Case "int" : w.Write(CByte(4)) : w.Write(CInt(v))
                    Case "tinyint" : w.Write(CByte(1)) : w.Write(CByte(v))
                    Case "bit" : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
                    Case "datetime"
                        Dim d = CDate(v)
                        w.Write(CByte(8)) : w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                        w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case "uniqueidentifier" : w.Write(CByte(16)) : w.Write(CType(v, Guid).ToByteArray())
                    Case Else
                        Dim b = Encoding.Unicode.GetBytes(v.ToString())
                        w.Write(CShort(b.Length)) : w.Write(b)
                End Select
            Next
        Next
        Done(&H11, count)
    End Sub
End Class

''' <summary>One client connection: TDS packets in, token streams out.</summary>
Public Class Session
    Public Login As String
    Public Database As String = "master"
    Private ReadOnly stream As NetworkStream
    Private ReadOnly msdb As Msdb

    Public Sub New(client As TcpClient, msdb As Msdb)
        stream = client.GetStream() : Me.msdb = msdb
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream, header(7) As Byte
        Do
            If Not Fill(header) Then Return Nothing
            type = header(0)
            Dim payload(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not Fill(payload) Then Return Nothing
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function
    Private Function Fill(buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function
    Private Sub Send(tokens As Byte(), Optional type As Byte = 4)
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, tokens.Length - offset), last = offset + size >= tokens.Length
            Dim packet(size + 7) As Byte
            packet(0) = type : packet(1) = If(last, CByte(1), CByte(0))
            ' The packet id is always 1, where SQL Server counts packets up modulo 256. Clients
            ' are not known to check it.
            packet(2) = CByte((size + 8) >> 8) : packet(3) = CByte((size + 8) And 255) : packet(6) = 1
            Array.Copy(tokens, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
        Loop While offset < tokens.Length
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte, message As Byte()
            message = ReadMessage(type)
            If message Is Nothing OrElse type <> &H12 Then Return
            ' PRELOGIN: version, encryption not supported, instance, thread id, MARS off.
            Send(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                             11, 0, 0, 0, 0, 0, 2, 0, 0})
            message = ReadMessage(type)
            If message Is Nothing OrElse type <> &H10 Then Return
            Database = LoginField(message, 68)
            If Database = "" Then Database = "master"
            Dim sspiLength = BitConverter.ToUInt16(message, 80)
            If sspiLength > 0 Then
                Dim t As New TokenWriter
                t.Sspi(Ntlm.Challenge(message.Skip(BitConverter.ToUInt16(message, 78)).Take(sspiLength).ToArray()))
                Send(t.Data.ToArray())
                message = ReadMessage(type)
                If message Is Nothing Then Return
                Login = Ntlm.UserOf(message)
            Else
                Login = LoginField(message, 40)
            End If
            Dim ack As New TokenWriter
            If Not msdb.CanLogin(Login) Then
                ack.Message(18456, 1, 14, "Login failed for user '" & Login & "'.")
                ack.Done(2, 0)
                Send(ack.Data.ToArray())
                Return
            End If
            ack.EnvChange(1, Database, "master")
            ack.CollationChange()
            ack.Message(5701, 2, 0, "Changed database context to '" & Database & "'.")
            ack.LoginAck(msdb.Version)
            ack.EnvChange(4, "4096", "4096")
            ack.Done(0, 0)
            Send(ack.Data.ToArray())
            Do
                message = ReadMessage(type)
                If message Is Nothing Then Return
                Dim result As New TokenWriter
                Try
                    Select Case type
                        Case 1 : msdb.Execute(Me, Encoding.Unicode.GetString(SkipHeaders(message)), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), result)
                        Case 3 : ExecuteRpc(SkipHeaders(message), result)
                        ' An attention is acknowledged with DONE_ATTN, but nothing is cancelled.
                        ' Each batch has already run to the end inside Execute before the next
                        ' packet is read.
                        Case 6 : result.Done(&H20, 0)
                        Case Else : Throw New SqlError(50000, 16, "The stand-in does not take TDS packets of type " & type & ".")
                    End Select
                    If type <> 6 Then result.Done(0, 0)
                Catch ex As SqlError
                    result.Message(ex.Number, ex.State, ex.Class, ex.Message)
                    result.Done(2, 0)
                End Try
                Send(result.Data.ToArray())
            Loop
        Catch ex As IOException
        Finally
            stream.Close()
        End Try
    End Sub

    Private Shared Function LoginField(message As Byte(), at As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, at), 2 * BitConverter.ToUInt16(message, at + 2))
    End Function

    ''' <summary>TDS 7.2 clients put ALL_HEADERS in front of a batch or RPC; 7.1 clients do not.</summary>
    Private Shared Function SkipHeaders(message As Byte()) As Byte()
        If message.Length > 8 Then
            Dim total = BitConverter.ToInt32(message, 0)
            If total >= 4 AndAlso total < message.Length AndAlso BitConverter.ToInt32(message, 4) <= total Then Return message.Skip(total).ToArray()
        End If
        Return message
    End Function

    ''' <summary>An RPC call to sp_executesql: the statement, the parameter list, then the typed values.</summary>
    Private Sub ExecuteRpc(message As Byte(), result As TokenWriter)
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        Dim nameLength = r.ReadUInt16()
        Dim procedure = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), New String(r.ReadChars(nameLength)))
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        ' Only sp_executesql, by name or by its id 10, is accepted. A stored procedure called
        ' directly over RPC fails here with 2812, where SQL Server would run it.
        If Not (procedure = "sp_executesql" OrElse procedure = "#10") Then Throw New SqlError(2812, 16, "Could not find stored procedure '" & procedure & "'.", 62)
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The second value, the parameter declaration string, is skipped unread. Its types are not
        ' checked against the values sent, as SQL Server would check them.
        For Each p In values.Skip(2)
            parameters(p.Key.TrimStart("@"c)) = p.Value
        Next
        msdb.Execute(Me, values(0).Value.ToString(), parameters, result)
    End Sub

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H24, &H26, &H68, &H6F, &H6E ' nullable fixed types: max length, then length and value
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim b = r.ReadBytes(length)
                Select Case type
                    Case &H24 : Return New Guid(b)
                    Case &H68 : Return b(0) <> 0
                    Case Else : Return If(length = 1, CInt(b(0)), If(length = 2, CInt(BitConverter.ToInt16(b, 0)), If(length = 4, BitConverter.ToInt32(b, 0), CObj(BitConverter.ToInt64(b, 0)))))
                End Select
            Case &H38 : Return r.ReadInt32()
            Case &HE7, &HEF, &HA7, &HAF ' (n)varchar and (n)char: max length, collation, length, bytes
                Dim max = r.ReadUInt16() : r.ReadBytes(5)
                Dim b As Byte()
                If max = &HFFFF Then ' PLP: total length, then chunks up to a zero-length one
                    If r.ReadInt64() = -1 Then Return Nothing
                    Dim chunks As New MemoryStream, size = r.ReadInt32()
                    While size > 0
                        chunks.Write(r.ReadBytes(size), 0, size) : size = r.ReadInt32()
                    End While
                    b = chunks.ToArray()
                Else
                    Dim length = r.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    b = r.ReadBytes(length)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(b), Encoding.ASCII.GetString(b))
            Case &H63, &H23 ' ntext and text: max length, collation, length, bytes
                r.ReadInt32() : r.ReadBytes(5)
                Dim length = r.ReadInt32()
                If length = -1 Then Return Nothing
                Dim b = r.ReadBytes(length)
                Return If(type = &H63, Encoding.Unicode.GetString(b), Encoding.ASCII.GetString(b))
        End Select
        Throw New SqlError(50000, 16, "The stand-in does not read parameters of TDS type " & type & ".")
    End Function
End Class

''' <summary>The NTLM messages inside SPNEGO that Windows sign-in exchanges.</summary>
Public Module Ntlm
    Private Function Der(tag As Byte, content As Byte()) As Byte()
        Dim length = If(content.Length < 128, {CByte(content.Length)}, If(content.Length < 256, {CByte(&H81), CByte(content.Length)}, {CByte(&H82), CByte(content.Length >> 8), CByte(content.Length And 255)}))
        Return {tag}.Concat(length).Concat(content).ToArray()
    End Function

    Private Function Find(token As Byte()) As Integer
        Dim signature = Encoding.ASCII.GetBytes("NTLMSSP" & vbNullChar)
        For i = 0 To token.Length - signature.Length
            If token.Skip(i).Take(signature.Length).SequenceEqual(signature) Then Return i
        Next
        Throw New SqlError(18452, 14, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.")
    End Function

    ''' <summary>Answers a NegTokenInit holding an NTLM NEGOTIATE with a NegTokenResp holding a CHALLENGE.</summary>
    Public Function Challenge(negotiateToken As Byte()) As Byte()
        Dim at = Find(negotiateToken)
        Dim flags = (BitConverter.ToUInt32(negotiateToken, at + 12) Or &H810000UI) And Not 2UI
        Dim domain = Encoding.Unicode.GetBytes("STANDIN"), host = Encoding.Unicode.GetBytes(Environment.MachineName.ToUpperInvariant())
        Dim info As New MemoryStream, iw As New BinaryWriter(info)
        For Each pair In {Tuple.Create(2S, domain), Tuple.Create(1S, host), Tuple.Create(4S, domain), Tuple.Create(3S, host), Tuple.Create(7S, BitConverter.GetBytes(Date.UtcNow.ToFileTimeUtc())), Tuple.Create(0S, New Byte() {})}
            iw.Write(pair.Item1) : iw.Write(CShort(pair.Item2.Length)) : iw.Write(pair.Item2)
        Next
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        w.Write(Encoding.ASCII.GetBytes("NTLMSSP" & vbNullChar)) : w.Write(2)
        w.Write(CShort(domain.Length)) : w.Write(CShort(domain.Length)) : w.Write(56)
        w.Write(flags)
        Dim nonce(7) As Byte
        Call New Random().NextBytes(nonce)
        w.Write(nonce) : w.Write(0L)
        w.Write(CShort(info.Length)) : w.Write(CShort(info.Length)) : w.Write(56 + domain.Length)
        w.Write(New Byte() {6, 1, 0, 0, 0, 0, 0, 15})
        w.Write(domain) : w.Write(info.ToArray())
        Dim mech = {CByte(6), CByte(10), CByte(&H2B), CByte(6), CByte(1), CByte(4), CByte(1), CByte(&H82), CByte(&H37), CByte(2), CByte(2), CByte(10)}
        Dim body = Der(&HA0, {CByte(10), CByte(1), CByte(1)}).Concat(Der(&HA1, mech)).Concat(Der(&HA2, Der(4, m.ToArray()))).ToArray()
        Return Der(&HA1, Der(&H30, body))
    End Function

    ''' <summary>DOMAIN\USER from the NTLM AUTHENTICATE message.</summary>
    Public Function UserOf(authenticateToken As Byte()) As String
        Dim at = Find(authenticateToken)
        Dim field = Function(offset As Integer) Encoding.Unicode.GetString(authenticateToken, at + BitConverter.ToInt32(authenticateToken, at + offset + 4), BitConverter.ToUInt16(authenticateToken, at + offset))
        Return field(28) & "\" & field(36)
    End Function
End Module

Public Module Program
    ''' <summary>SqlServerStandIn.exe [data file] [--port N] [--version X.Y.Z.W]</summary>
    Public Function Main(args As String()) As Integer
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "msdb.xml"), port = 1433, version As String = Nothing
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--version" : i += 1 : version = args(i)
                Case Else : file = args(i)
            End Select
        Next
        Dim msdb = New Msdb(XDocument.Load(file))
        If version IsNot Nothing Then msdb.Version = version
        Dim listener = Listen(msdb, port)
        Console.WriteLine("SQL Server stand-in listening on port " & CType(listener.LocalEndpoint, IPEndPoint).Port & " with " & file)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>Serves msdb on a loopback port (0 picks a free one); tests call this to host the stand-in.</summary>
    Public Function Listen(msdb As Msdb, port As Integer) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(Sub()
                                     Try
                                         Do
                                             Dim client = listener.AcceptTcpClient()
                                             Dim t As New Thread(AddressOf New Session(client, msdb).Run) With {.IsBackground = True}
                                             t.Start()
                                         Loop
                                     Catch ex As SocketException
                                     End Try
                                 End Sub) With {.IsBackground = True}
        accept.Start()
        Return listener
    End Function
End Module
