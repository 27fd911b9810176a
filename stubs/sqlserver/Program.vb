' Stands in for SQL Server for this project's runs and tests: a small TDS 7.4 server (this file: network and wire format).
Option Strict Off
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Threading

Module Program
    Public Eng As Engine
    Public User As String, Pass As String
    Public TxCounter As Long = 0

    Sub Main(args As String())
        If args.Length < 5 Then
            Console.Error.WriteLine("usage: <port> <user> <password> <sqlite-file> <schema.sql>")
            Environment.Exit(2)
        End If
        Dim port = Integer.Parse(args(0))
        User = args(1) : Pass = args(2)
        Eng = New Engine(args(3), args(4))
        ' Listens only on the loopback address, whereas SQL Server can accept connections on any
        ' configured interface.
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim c = l.AcceptTcpClient()
            Dim h As New Conn(c)
            Dim t As New Thread(AddressOf h.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module

' Token stream writer (little-endian as TDS wants).
Public Class TokW
    Public Ms As New MemoryStream()
    Public W As BinaryWriter
    Public Shared ReadOnly Coll As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Sub New()
        W = New BinaryWriter(Ms)
    End Sub
    Sub B(x As Integer)
        W.Write(CByte(x And &HFF))
    End Sub
    Sub U16(x As Integer)
        W.Write(CUShort(x And &HFFFF))
    End Sub
    Sub BStr(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        B(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub UsStr(s As String)
        s = If(s, "")
        U16(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub Done(tok As Integer, status As Integer, curcmd As Integer, count As Long)
        B(tok) : U16(status) : U16(curcmd) : W.Write(count)
    End Sub
    Sub EnvStr(type As Integer, nv As String, ov As String)
        B(&HE3) : U16(3 + 2 * nv.Length + 2 * ov.Length) : B(type) : BStr(nv) : BStr(ov)
    End Sub
    Sub EnvBytes(type As Integer, nb As Byte(), ob As Byte())
        B(&HE3) : U16(3 + nb.Length + ob.Length) : B(type)
        B(nb.Length) : W.Write(nb) : B(ob.Length) : W.Write(ob)
    End Sub
    Sub Err(num As Integer, cls As Integer, msg As String, proc As String)
        Dim srv = "STUBSQL"
        proc = If(proc, "")
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        B(&HAA) : U16(4 + 1 + 1 + 2 + 2 * msg.Length + 1 + 2 * srv.Length + 1 + 2 * proc.Length + 4)
        ' The line number is always written as 1, whereas SQL Server reports the line of the batch
        ' or procedure that raised the error.
        W.Write(num) : B(1) : B(cls) : UsStr(msg) : BStr(srv) : BStr(proc) : W.Write(1)
    End Sub
    Sub LoginAck()
        Dim prog = "Microsoft SQL Server"
        B(&HAD) : U16(1 + 4 + 1 + 2 * prog.Length + 4) : B(1)
        B(&H74) : B(0) : B(0) : B(4)
        BStr(prog) : B(16) : B(0) : B(&H7) : B(&HD0)
    End Sub
    Sub TypeInfo(k As String)
        Select Case k
            Case "I1" : B(&H26) : B(1)
            Case "I2" : B(&H26) : B(2)
            Case "I4" : B(&H26) : B(4)
            Case "I8" : B(&H26) : B(8)
            Case "BIT" : B(&H68) : B(1)
            Case "FLT" : B(&H6D) : B(8)
            Case "DT" : B(&H6F) : B(8)
            ' Every type not listed is described as NVARCHAR(4000) with one fixed collation,
            ' whatever the declared type or length. SQL Server describes each column with its own
            ' type, length and collation.
            Case Else : B(&HE7) : U16(8000) : W.Write(Coll)
        End Select
    End Sub
    Sub Value(k As String, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case k
            Case "I1", "I2", "I4", "I8"
                If isNull Then B(0) : Return
                Dim x = Conv.ToLong(v)
                Select Case k
                    Case "I1" : B(1) : B(CInt(x And 255))
                    Case "I2" : B(2) : W.Write(CShort(x))
                    Case "I4" : B(4) : W.Write(CInt(x))
                    Case Else : B(8) : W.Write(x)
                End Select
            Case "BIT"
                If isNull Then B(0) : Return
                B(1) : B(If(Conv.ToLong(v) <> 0, 1, 0))
            Case "FLT"
                If isNull Then B(0) : Return
                B(8) : W.Write(Conv.ToDbl(v))
            Case "DT"
                Dim d As DateTime
                If isNull OrElse Not Conv.ToDate(v, d) Then B(0) : Return
                Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000L Then ticks = 25919999L
                B(8) : W.Write(days) : W.Write(CUInt(ticks))
            Case Else
                If isNull Then U16(&HFFFF) : Return
                Dim s = Conv.ToStr(v)
                ' Longer strings are cut to 4000 characters without any error. SQL Server would
                ' return the whole value.
                If s.Length > 4000 Then s = s.Substring(0, 4000)
                U16(s.Length * 2) : W.Write(Encoding.Unicode.GetBytes(s))
        End Select
    End Sub
    Sub ColMeta(names As String(), kinds As String())
        B(&H81) : U16(names.Length)
        For i = 0 To names.Length - 1
            W.Write(0) : U16(1) : TypeInfo(kinds(i)) : BStr(names(i))
        Next
    End Sub
    Sub Row(kinds As String(), vals As Object())
        B(&HD1)
        For i = 0 To kinds.Length - 1
            Value(kinds(i), vals(i))
        Next
    End Sub
    Sub RetValue(ord As Integer, name As String, k As String, v As Object)
        B(&HAC) : U16(ord) : BStr(name) : B(1) : W.Write(0) : U16(1) : TypeInfo(k) : Value(k, v)
    End Sub
    Function Bytes() As Byte()
        W.Flush() : Return Ms.ToArray()
    End Function
End Class

Public Module Conv
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Function ToLong(v As Object) As Long
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is String Then
            Dim l As Long, d As Double
            If Long.TryParse(CStr(v), NumberStyles.Any, Inv, l) Then Return l
            If Double.TryParse(CStr(v), NumberStyles.Any, Inv, d) Then Return CLng(d)
            If String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase) Then Return 1
            Return 0
        End If
        If TypeOf v Is DateTime Then Return CDate(v).Ticks
        Return Convert.ToInt64(v, Inv)
    End Function
    Function ToDbl(v As Object) As Double
        If TypeOf v Is String Then
            Dim d As Double
            Double.TryParse(CStr(v), NumberStyles.Any, Inv, d) : Return d
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
        Return Convert.ToDouble(v, Inv)
    End Function
    Function ToDate(v As Object, ByRef d As DateTime) As Boolean
        If TypeOf v Is DateTime Then d = CDate(v) : Return True
        If TypeOf v Is String Then Return DateTime.TryParse(CStr(v), Inv, DateTimeStyles.None, d)
        Return False
    End Function
    Function ToStr(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
        If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        Return Convert.ToString(v, Inv)
    End Function
    Function KindOf(t As String) As String
        If t Is Nothing Then Return Nothing
        t = t.ToUpperInvariant().Trim()
        Dim i = t.IndexOf("(")
        If i >= 0 Then t = t.Substring(0, i).Trim()
        Select Case t
            Case "INT", "INTEGER" : Return "I4"
            Case "BIGINT" : Return "I8"
            Case "SMALLINT" : Return "I2"
            Case "TINYINT" : Return "I1"
            Case "BIT" : Return "BIT"
            Case "FLOAT", "REAL", "DOUBLE", "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return "FLT"
            Case "DATETIME", "SMALLDATETIME", "DATETIME2", "DATE" : Return "DT"
            Case "NVARCHAR", "VARCHAR", "TEXT", "NTEXT", "NCHAR", "CHAR", "UNIQUEIDENTIFIER" : Return "NV"
        End Select
        Return Nothing
    End Function
End Module

' One client connection: packets, login, request dispatch.
Public Class Conn
    Private c As TcpClient, s As NetworkStream
    Private pktSize As Integer = 4096
    Private inTx As Boolean, txDesc As Byte() = New Byte(7) {}

    Sub New(c As TcpClient)
        Me.c = c : s = c.GetStream()
    End Sub

    Function ReadFull(n As Integer) As Byte()
        Dim b(n - 1) As Byte, p = 0
        While p < n
            Dim r = s.Read(b, p, n - p)
            If r <= 0 Then Return Nothing
            p += r
        End While
        Return b
    End Function

    Function ReadMsg(ByRef type As Integer) As Byte()
        Dim ms As New MemoryStream(), first = True
        Do
            Dim h = ReadFull(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            ' Either reset flag only rolls back an open transaction. SQL Server also resets
            ' session state, and under the reset-but-keep-transaction flag it keeps the
            ' transaction, which this stub rolls back.
            If first AndAlso (h(1) And &H18) <> 0 AndAlso inTx Then
                inTx = False
                SyncLock Eng.Lk
                    Try
                        Eng.NonQ("ROLLBACK")
                    Catch
                    End Try
                End SyncLock
            End If
            first = False
            Dim len = h(2) * 256 + h(3)
            If len > 8 Then
                Dim d = ReadFull(len - 8)
                If d Is Nothing Then Return Nothing
                ms.Write(d, 0, d.Length)
            End If
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Sub Send(data As Byte())
        Dim max = pktSize - 8, pos = 0, id = 1
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, CByte(id), 0}
            s.Write(h, 0, 8) : s.Write(data, pos, n)
            pos += n : id = (id + 1) Mod 256
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Sub Run()
        Try
            Do
                Dim t As Integer
                Dim d = ReadMsg(t)
                If d Is Nothing Then Exit Do
                Select Case t
                    ' The prelogin reply is the same fixed byte sequence for every client and does
                    ' not depend on the options in the client's prelogin message, unlike SQL
                    ' Server, which answers each request's options.
                    Case &H12 : Send(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                                 16, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10 : If Not Login(d) Then Exit Do
                    Case 1
                        Dim off = SkipHeaders(d)
                        Dim tw As New TokW()
                        Eng.RunBatch(Encoding.Unicode.GetString(d, off, d.Length - off), tw)
                        Send(tw.Bytes())
                    Case 3 : Rpc(d)
                    Case 14 : Tm(d)
                    Case 6
                        Dim tw As New TokW() : tw.Done(&HFD, &H20, 0, 0) : Send(tw.Bytes())
                    Case Else
                        Dim tw As New TokW() : tw.Err(50000, 16, "Unsupported packet type " & t, "") : tw.Done(&HFD, 2, 0, 0) : Send(tw.Bytes())
                End Select
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("connection: " & ex.Message)
        Finally
            If inTx Then
                SyncLock Eng.Lk
                    Try
                        Eng.NonQ("ROLLBACK")
                    Catch
                    End Try
                End SyncLock
            End If
            c.Close()
        End Try
    End Sub

    Function Login(d As Byte()) As Boolean
        Dim req = BitConverter.ToInt32(d, 8)
        Dim str = Function(o As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, o), BitConverter.ToUInt16(d, o + 2) * 2)
        Dim u = str(40)
        Dim po = BitConverter.ToUInt16(d, 44), pl = BitConverter.ToUInt16(d, 46)
        Dim pb(pl * 2 - 1) As Byte
        For i = 0 To pb.Length - 1
            Dim x = d(po + i) Xor &HA5
            pb(i) = CByte(((x << 4) Or (x >> 4)) And &HFF)
        Next
        Dim pw = Encoding.Unicode.GetString(pb)
        Dim db = str(68)
        Dim tw As New TokW()
        If Not String.Equals(u, User, StringComparison.OrdinalIgnoreCase) OrElse pw <> Pass Then
            tw.Err(18456, 14, "Login failed for user '" & u & "'.", "")
            tw.Done(&HFD, 2, 0, 0)
            Send(tw.Bytes())
            Return False
        End If
        Dim newSize = If(req >= 512 AndAlso req <= 32767, req, 4096)
        ' With no database in the login packet, the stub switches to one fixed database name. SQL
        ' Server would use the login's default database.
        tw.EnvStr(1, If(db = "", "Evvero_RFID", db), "master")
        tw.EnvStr(4, newSize.ToString(), "4096")
        tw.EnvBytes(7, TokW.Coll, New Byte() {})
        ' Reports a fixed TDS version and server version whatever the client asked for. SQL Server
        ' negotiates the TDS version with the client.
        tw.LoginAck()
        tw.Done(&HFD, 0, 0, 0)
        Send(tw.Bytes())
        pktSize = newSize
        Return True
    End Function

    Shared Function SkipHeaders(d As Byte()) As Integer
        If d.Length >= 4 Then
            Dim tl = BitConverter.ToUInt32(d, 0)
            If tl >= 4 AndAlso tl <= d.Length AndAlso (tl = 4 OrElse (tl >= 10 AndAlso BitConverter.ToUInt32(d, 4) <= tl - 4)) Then Return CInt(tl)
        End If
        Return 0
    End Function

    Sub Tm(d As Byte())
        Dim off = SkipHeaders(d)
        Dim rt = BitConverter.ToUInt16(d, off)
        Dim tw As New TokW()
        SyncLock Eng.Lk
            Try
                Select Case rt
                    ' Only begin, commit and rollback requests do anything. Every other
                    ' transaction manager request, such as a savepoint, gets a success DONE and
                    ' has no effect.
                    Case 5
                        ' A second begin request while a transaction is open fails here. SQL
                        ' Server instead nests the transaction and raises the transaction count.
                        If inTx Then Throw New SqlErr(50000, "Transaction already open")
                        Eng.NonQ("BEGIN")
                        inTx = True
                        txDesc = BitConverter.GetBytes(Interlocked.Increment(TxCounter))
                        tw.EnvBytes(8, txDesc, New Byte() {})
                    Case 7, 8
                        If inTx Then
                            inTx = False
                            Eng.NonQ(If(rt = 7, "COMMIT", "ROLLBACK"))
                        End If
                        tw.EnvBytes(If(rt = 7, 9, 10), New Byte() {}, txDesc)
                End Select
                tw.Done(&HFD, 0, 0, 0)
            Catch ex As Exception
                Engine.WriteErr(tw, ex, "")
                tw.Done(&HFD, 2, 0, 0)
            End Try
        End SyncLock
        Send(tw.Bytes())
    End Sub

    Sub Rpc(d As Byte())
        Dim off = SkipHeaders(d)
        Dim nl = BitConverter.ToUInt16(d, off) : off += 2
        Dim name As String
        If nl = &HFFFF Then
            Dim id = BitConverter.ToUInt16(d, off) : off += 2
            name = If(id = 10, "sp_executesql", "sp_procid" & id)
        Else
            name = Encoding.Unicode.GetString(d, off, nl * 2) : off += nl * 2
        End If
        off += 2
        Dim ps As New List(Of Param)()
        Dim tw As New TokW()
        Try
            While off < d.Length
                ' Parsing stops at the first batch separator, so only the first RPC in a request
                ' runs. SQL Server executes every RPC in the batch.
                If d(off) = &H80 OrElse d(off) = &HFF Then Exit While
                Dim p = ReadParam(d, off)
                p.Ordinal = ps.Count
                ps.Add(p)
            End While
        Catch ex As Exception
            tw.Err(50000, 16, "Cannot decode RPC parameters: " & ex.Message, "")
            tw.Done(&HFE, 2, 0, 0)
            Send(tw.Bytes())
            Return
        End Try
        Eng.RunRpc(name, ps, tw)
        Send(tw.Bytes())
    End Sub

    Shared Function ReadParam(d As Byte(), ByRef off As Integer) As Param
        Dim p As New Param()
        Dim nl = d(off) : off += 1
        p.Name = Encoding.Unicode.GetString(d, off, nl * 2) : off += nl * 2
        p.IsOutput = (d(off) And 1) <> 0 : off += 1
        Dim t = d(off) : off += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim ml = d(off) : off += 1
                Dim l = d(off) : off += 1
                Select Case t
                    Case &H26 : p.TypeName = If(ml = 1, "TINYINT", If(ml = 2, "SMALLINT", If(ml = 8, "BIGINT", "INT")))
                    Case &H68 : p.TypeName = "BIT"
                    Case &H6D : p.TypeName = "FLOAT"
                    Case &H6E : p.TypeName = "MONEY"
                    Case &H6F : p.TypeName = "DATETIME"
                    Case Else : p.TypeName = "UNIQUEIDENTIFIER"
                End Select
                If l > 0 Then p.Value = Fixed(t, l, d, off)
                off += l
            Case &H30, &H34, &H38, &H7F, &H32, &H3E, &H3D, &H3B
                Dim l = If(t = &H30 OrElse t = &H32, 1, If(t = &H34, 2, If(t = &H38 OrElse t = &H3B, 4, 8)))
                Dim tt = If(t = &H32, &H68, If(t = &H3E OrElse t = &H3B, &H6D, If(t = &H3D, &H6F, &H26)))
                p.TypeName = If(t = &H32, "BIT", If(t = &H3E OrElse t = &H3B, "FLOAT", If(t = &H3D, "DATETIME", If(l = 8, "BIGINT", "INT"))))
                p.Value = Fixed(tt, l, d, off) : off += l
            Case &H28, &H29, &H2A, &H2B
                Dim sc = 7
                If t <> &H28 Then sc = d(off) : off += 1
                Dim l = d(off) : off += 1
                p.TypeName = "DATETIME"
                If l > 0 Then
                    Dim tl = If(t = &H28, 0, If(t = &H29, l, If(t = &H2A, l - 3, l - 5)))
                    Dim tv As Long = 0
                    For i = tl - 1 To 0 Step -1
                        tv = tv * 256 + d(off + i)
                    Next
                    For i = sc To 6
                        tv *= 10
                    Next
                    Dim days = 0
                    If t <> &H29 Then days = d(off + tl) Or (CInt(d(off + tl + 1)) << 8) Or (CInt(d(off + tl + 2)) << 16)
                    p.Value = New DateTime(days * TimeSpan.TicksPerDay + tv)
                End If
                off += l
            Case &H6A, &H6C
                off += 1
                Dim sc = d(off + 1) : off += 2
                Dim l = d(off) : off += 1
                p.TypeName = "DECIMAL"
                If l > 0 Then
                    Dim mag(l - 1) As Byte
                    Array.Copy(d, off + 1, mag, 0, l - 1)
                    Dim bi As New BigInteger(mag)
                    Dim v = CDec(bi) / CDec(Math.Pow(10, sc))
                    p.Value = If(d(off) = 1, v, -v)
                End If
                off += l
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim ml = BitConverter.ToUInt16(d, off) : off += 2
                Dim isChar = t <> &HA5 AndAlso t <> &HAD
                If isChar Then off += 5
                p.TypeName = If(t = &HE7, "NVARCHAR", If(t = &HEF, "NCHAR", If(t = &HA7, "VARCHAR", If(t = &HAF, "CHAR", "VARBINARY"))))
                Dim raw As Byte() = Nothing
                If ml = &HFFFF Then
                    If BitConverter.ToInt64(d, off) = -1 Then
                        off += 8
                    Else
                        off += 8
                        Dim ms As New MemoryStream()
                        Do
                            Dim cl = BitConverter.ToInt32(d, off) : off += 4
                            If cl = 0 Then Exit Do
                            ms.Write(d, off, cl) : off += cl
                        Loop
                        raw = ms.ToArray()
                    End If
                Else
                    Dim l = BitConverter.ToUInt16(d, off) : off += 2
                    If l <> &HFFFF Then
                        raw = New Byte(l - 1) {}
                        Array.Copy(d, off, raw, 0, l) : off += l
                    End If
                End If
                If raw IsNot Nothing Then
                    If t = &HE7 OrElse t = &HEF Then
                        p.Value = Encoding.Unicode.GetString(raw)
                    ElseIf isChar Then
                        ' VARCHAR and CHAR values are decoded as Latin-1, and the collation bytes
                        ' skipped above are ignored. SQL Server decodes them with the code page of
                        ' the sent collation.
                        p.Value = Encoding.Latin1.GetString(raw)
                    Else
                        p.Value = raw
                    End If
                End If
            Case Else
                ' Types such as XML, table-valued and sql_variant parameters are rejected here,
                ' although SQL Server accepts them.
                Throw New Exception("unsupported parameter type 0x" & t.ToString("X2"))
        End Select
        Return p
    End Function

    Shared Function Fixed(t As Integer, l As Integer, d As Byte(), off As Integer) As Object
        Select Case t
            Case &H26
                Select Case l
                    Case 1 : Return CLng(d(off))
                    Case 2 : Return CLng(BitConverter.ToInt16(d, off))
                    Case 4 : Return CLng(BitConverter.ToInt32(d, off))
                    Case Else : Return BitConverter.ToInt64(d, off)
                End Select
            Case &H68 : Return d(off) <> 0
            Case &H6D : Return If(l = 4, CDbl(BitConverter.ToSingle(d, off)), BitConverter.ToDouble(d, off))
            Case &H6E
                If l = 4 Then Return CDec(BitConverter.ToInt32(d, off)) / 10000D
                Return CDec((CLng(BitConverter.ToInt32(d, off)) << 32) Or CLng(BitConverter.ToUInt32(d, off + 4))) / 10000D
            Case &H6F
                If l = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, off)).AddMinutes(BitConverter.ToUInt16(d, off + 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, off)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, off + 4) / 0.3))
            Case Else
                Dim g(15) As Byte
                Array.Copy(d, off, g, 0, 16)
                Return New Guid(g).ToString()
        End Select
    End Function
End Class
