' Stand-in for Microsoft SQL Server, not SQL Server: it listens on 127.0.0.1, speaks the part of TDS 7.4
' that Mono's SqlClient uses, and hands the SQL to Engine (SQLite). Arguments: [port] [data folder].
Module Program
    Sub Main(args As String())
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Engine.Load(Path.GetFullPath(If(args.Length > 1, args(1), "data")))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Function ReadFull(s As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' One message: the packets up to the one whose status has bit 0x01.
    Private Function ReadMessage(s As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, hdr(7) As Byte
        status = 0
        Do
            If Not ReadFull(s, hdr, 8) Then Return Nothing
            type = hdr(0)
            status = status Or hdr(1)
            Dim body(hdr(2) * 256 + hdr(3) - 9) As Byte
            If Not ReadFull(s, body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (hdr(1) And 1) <> 0
        Return ms.ToArray()
    End Function

    Private Sub Send(s As Stream, data As Byte())
        Const Size = 4096 - 8
        Dim pos = 0, id As Byte = 1
        Do
            Dim n = Math.Min(Size, data.Length - pos)
            Dim last = pos + n >= data.Length
            s.Write({4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0}, 0, 8)
            s.Write(data, pos, n)
            pos += n : id = CByte((id + 1) And 255)
        Loop Until pos >= data.Length
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim sess As New Session
        Try
            Using client
                client.NoDelay = True
                Dim s = client.GetStream()
                Do
                    Dim type, status As Byte
                    Dim msg = ReadMessage(s, type, status)
                    If msg Is Nothing Then Exit Do
                    If (status And 8) <> 0 Then sess.Db = sess.LoginDb
                    Dim w As New Tds
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION = not supported
                            w.Raw({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10
                            Login(msg, sess, w)
                        Case &H1
                            Dim hl = BitConverter.ToInt32(msg, 0)
                            Engine.Run(sess, Encoding.Unicode.GetString(msg, hl, msg.Length - hl), New Dictionary(Of String, Object), w)
                        Case &H3
                            Rpc(msg, sess, w)
                        Case &H6
                            ' An attention is acknowledged without cancelling anything, since each
                            ' request has already been answered before the next message is read.
                            w.Done(&H20, 0, 0)
                    End Select
                    Send(s, w.ToArray())
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection closed: " & ex.Message)
        End Try
    End Sub

    Private Sub Login(b As Byte(), sess As Session, w As Tds)
        ' User name and password are never read, so any login to a listed database succeeds,
        ' unlike SQL Server, which checks the credentials.
        Dim db = Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, 68), BitConverter.ToUInt16(b, 70) * 2)
        If db <> "" AndAlso Not Engine.Exists(db) Then
            w.Err(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
            w.Done(2, 0, 0)
            Return
        End If
        sess.LoginDb = db : sess.Db = db
        Dim name = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.U8(&HAD) : w.U16(10 + name.Length) : w.U8(1) : w.Raw({&H74, 0, 0, 4}) : w.U8(CByte(name.Length \ 2))
        w.Raw(name) : w.Raw({15, 0, 7, &HD0})
        w.U8(&HE3) : w.U16(8) : w.U8(7) : w.U8(5) : w.Raw(Tds.Collation) : w.U8(0)
        w.Done(0, 0, 0)
    End Sub

    ' RPC: sp_executesql with @stmt, @params, then the named values.
    Private Sub Rpc(b As Byte(), sess As Session, w As Tds)
        Dim r As New BinaryReader(New MemoryStream(b), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim procName = r.ReadUInt16()
        If procName = &HFFFF Then r.ReadUInt16() Else r.ReadChars(procName)
        r.ReadUInt16()
        Dim values As New List(Of Object), names As New List(Of String)
        While r.BaseStream.Position < b.Length
            names.Add(New String(r.ReadChars(r.ReadByte())))
            r.ReadByte()
            values.Add(ReadValue(r))
        End While
        Dim prm As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 2 To values.Count - 1
            prm(names(i)) = values(i)
        Next
        ' The procedure name is skipped and the first parameter is run as the SQL text whichever
        ' procedure was called, unlike SQL Server.
        Engine.Run(sess, CStr(values(0)), prm, w)
    End Sub

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF
                Dim max = r.ReadUInt16() : r.ReadBytes(5)
                Dim enc = If(type = &HE7 Or type = &HEF, Encoding.Unicode, Encoding.Latin1)
                If max <> &HFFFF Then
                    Dim n = r.ReadUInt16()
                    Return If(n = &HFFFF, DBNull.Value, enc.GetString(r.ReadBytes(n)))
                End If
                If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                Dim ms As New MemoryStream
                Do
                    Dim n = r.ReadInt32()
                    If n = 0 Then Exit Do
                    ms.Write(r.ReadBytes(n), 0, n)
                Loop
                Return enc.GetString(ms.ToArray())
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim sign = r.ReadByte()
                Dim v = CDbl(New System.Numerics.BigInteger(r.ReadBytes(n - 1).Concat({CByte(0)}).ToArray())) / 10 ^ scale
                Return If(sign = 1, v, -v)
            Case &H26, &H6D, &H68, &H6F
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                If type = &H6D Then Return If(n = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                If type = &H6F Then
                    Dim d = New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
                    Return d.ToString("yyyy-MM-dd HH:mm:ss.fff")
                End If
                Select Case n
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
        End Select
        ' An unsupported parameter type ends the connection through the catch in Serve instead of
        ' returning an error to the client as SQL Server would.
        Throw New NotSupportedException("TDS type " & type)
    End Function
End Module

Class Session
    Public Db As String = ""
    Public LoginDb As String = ""
End Class

' Writes TDS tokens (little-endian) into one response.
Class Tds
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly ms As New MemoryStream
    Private ReadOnly w As New BinaryWriter(ms)

    Sub Raw(b As Byte())
        w.Write(b)
    End Sub

    Sub U8(v As Byte)
        w.Write(v)
    End Sub

    Sub U16(v As Integer)
        w.Write(CUShort(v))
    End Sub

    Sub U32(v As Integer)
        w.Write(v)
    End Sub

    Sub U64(v As Long)
        w.Write(v)
    End Sub

    Sub BVarChar(s As String)
        U8(CByte(s.Length)) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub


    Sub Done(status As Integer, cmd As Integer, count As Long)
        U8(&HFD) : U16(status) : U16(cmd) : U64(count)
    End Sub

    Sub Err(number As Integer, cls As Byte, msg As String)
        U8(&HAA) : U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + 2 * 9 + 1 + 4)
        U32(number) : U8(1) : U8(cls)
        U16(msg.Length) : Raw(Encoding.Unicode.GetBytes(msg))
        BVarChar("SQLSERVER") : U8(0) : U32(1)
    End Sub

    Function ToArray() As Byte()
        w.Flush()
        Return ms.ToArray()
    End Function
End Class
