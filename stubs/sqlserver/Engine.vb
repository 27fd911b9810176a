' Stands in for SQL Server for this project's runs and tests: SQLite storage and the small T-SQL subset the schema uses.
Option Strict Off
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class SqlErr
    Inherits Exception
    Public Num As Integer
    Sub New(n As Integer, m As String)
        MyBase.New(m) : Num = n
    End Sub
End Class

Public Class Param
    Public Name As String, TypeName As String, IsOutput As Boolean, Value As Object, Ordinal As Integer, Src As String, DefExpr As String
End Class

Public Class Ctx
    Public T As TokW
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public NoCount As Boolean, InProc As Boolean, Returned As Boolean
    Public RowCount As Long, Ret As Integer
    Public Decls As New List(Of Param)()
End Class

Public Class Engine
    Public Db As SqliteConnection
    Public ReadOnly Lk As New Object()
    Const RO As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Const NameRx As String = "((?:\[[^\]]+\]|[\w#]+)(?:\s*\.\s*(?:\[[^\]]+\]|[\w#]+))*)"

    Sub New(file As String, schema As String)
        Dim isNew = Not IO.File.Exists(file) OrElse New FileInfo(file).Length = 0
        Db = New SqliteConnection("Data Source=" & file)
        Db.Open()
        Db.CreateFunction(Of String)("getdate", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), False)
        NonQ("CREATE TABLE IF NOT EXISTS __procs(name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)")
        If isNew Then
            RunScript(IO.File.ReadAllText(schema), New Ctx With {.T = New TokW()})
        End If
    End Sub

    Public Sub NonQ(sql As String)
        Using cmd = Db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---------- entry points ----------
    Public Sub RunBatch(sql As String, tw As TokW)
        SyncLock Lk
            Try
                RunScript(sql, New Ctx With {.T = tw})
                tw.Done(&HFD, 0, 0, 0)
            Catch ex As Exception
                WriteErr(tw, ex, "")
                tw.Done(&HFD, 2, 0, 0)
            End Try
        End SyncLock
    End Sub

    Public Sub RunRpc(name As String, ps As List(Of Param), tw As TokW)
        SyncLock Lk
            Try
                Dim c As New Ctx With {.T = tw, .InProc = True}
                If Regex.IsMatch(name, "(^|\.)\[?sp_executesql\]?$", RegexOptions.IgnoreCase) Then
                    Dim stmt = If(ps.Count > 0, CStr(ps(0).Value), "")
                    Dim decls = ParseDecls(If(ps.Count > 1, CStr(ps(1).Value), ""))
                    For Each dc In decls
                        c.Vars(dc.Name) = Nothing
                    Next
                    For i = 2 To ps.Count - 1
                        If ps(i).Name = "" AndAlso i - 2 < decls.Count Then ps(i).Name = decls(i - 2).Name
                        c.Vars(ps(i).Name) = ps(i).Value
                    Next
                    RunScript(stmt, c)
                    tw.W.Write(CByte(&H79)) : tw.W.Write(0)
                    For i = 2 To ps.Count - 1
                        Dim pn = ps(i).Name
                        If ps(i).IsOutput Then
                            Dim dc = decls.FirstOrDefault(Function(x) String.Equals(x.Name, pn, StringComparison.OrdinalIgnoreCase))
                            Dim k = If(KindOf(If(dc IsNot Nothing, dc.TypeName, ps(i).TypeName)), "NV")
                            tw.RetValue(i, ps(i).Name, k, c.Vars(ps(i).Name))
                        End If
                    Next
                Else
                    Dim pc = CallProc(c, name, ps)
                    tw.W.Write(CByte(&H79)) : tw.W.Write(pc.Ret)
                    For Each p0 In ps
                        Dim p = p0
                        If p.IsOutput Then
                            Dim dc = pc.Decls.FirstOrDefault(Function(x) String.Equals(x.Name, p.Name, StringComparison.OrdinalIgnoreCase))
                            If dc Is Nothing AndAlso p.Name = "" AndAlso p.Ordinal < pc.Decls.Count Then dc = pc.Decls(p.Ordinal)
                            Dim k = If(KindOf(If(dc IsNot Nothing, dc.TypeName, p.TypeName)), "NV")
                            Dim v As Object = Nothing
                            If dc IsNot Nothing Then pc.Vars.TryGetValue(dc.Name, v)
                            tw.RetValue(p.Ordinal, p.Name, k, v)
                        End If
                    Next
                End If
                tw.Done(&HFE, 0, 0, 0)
            Catch ex As Exception
                WriteErr(tw, ex, name)
                tw.Done(&HFE, 2, 0, 0)
            End Try
        End SyncLock
    End Sub

    Public Shared Sub WriteErr(tw As TokW, ex As Exception, proc As String)
        ' Severity is always 16, and any failure that is neither a SqlErr nor a recognised missing
        ' table or column is reported as 50000 with the exception text, where SQL Server would
        ' send its own number.
        Dim num = 50000, msg = ex.Message
        If TypeOf ex Is SqlErr Then
            num = CType(ex, SqlErr).Num
        ElseIf TypeOf ex Is SqliteException Then
            msg = CType(ex, SqliteException).Message
            Dim m = Regex.Match(msg, "no such table: ([\w.\[\]]+)")
            If m.Success Then num = 208 : msg = "Invalid object name '" & m.Groups(1).Value & "'."
            m = Regex.Match(msg, "no such column: ([\w.\[\]]+)")
            If m.Success Then num = 207 : msg = "Invalid column name '" & m.Groups(1).Value & "'."
        End If
        tw.Err(num, 16, msg, proc)
    End Sub

    ' ---------- scripts and statements ----------
    Sub RunScript(text As String, c As Ctx)
        ' Batches split only at GO lines and top-level semicolons, so two statements on separate
        ' lines without a semicolon reach SQLite as one text, which SQL Server would run as two.
        For Each chunk In Regex.Split(StripComments(text), "^\s*GO\s*;?\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim s = chunk.Trim()
            If s = "" Then Continue For
            If Regex.IsMatch(s, "^(CREATE|ALTER)\s+PROC", RO) Then StoreProc(s) : Continue For
            For Each st In SplitTop(s, ";"c)
                ExecStmt(c, st)
                If c.Returned Then Return
            Next
        Next
    End Sub

    Sub ExecStmt(c As Ctx, st As String)
        Dim s = st.Trim()
        If s = "" Then Return
        Dim m As Match
        m = Regex.Match(s, "^(SET\s+[^@][^\r\n]*)\r?\n(.*)$", RO)
        If m.Success Then ExecStmt(c, m.Groups(1).Value) : ExecStmt(c, m.Groups(2).Value) : Return
        m = Regex.Match(s, "^SET\s+NOCOUNT\s+(ON|OFF)", RO)
        If m.Success Then c.NoCount = m.Groups(1).Value.ToUpper() = "ON" : Return
        m = Regex.Match(s, "^SET\s+(@\w+)\s*=\s*(.*)$", RO)
        ' Leaves RowCount unchanged, whereas SQL Server sets @@ROWCOUNT to 1 after a variable
        ' assignment.
        If m.Success Then c.Vars(m.Groups(1).Value) = Scalar(c, "SELECT " & m.Groups(2).Value) : Return
        ' PRINT and every SET option but NOCOUNT are dropped with no effect, whereas SQL Server
        ' sends PRINT text as a message and applies the option.
        If Regex.IsMatch(s, "^(SET|PRINT|USE|CREATE\s+SCHEMA)\b", RO) Then Return
        m = Regex.Match(s, "^DECLARE\s+(.*)$", RO)
        If m.Success Then
            For Each dc In ParseDecls(m.Groups(1).Value)
                c.Vars(dc.Name) = If(dc.DefExpr Is Nothing, Nothing, Scalar(c, "SELECT " & dc.DefExpr))
            Next
            Return
        End If
        m = Regex.Match(s, "^RETURN\b\s*(.*)$", RO)
        If m.Success Then
            c.Ret = If(m.Groups(1).Value.Trim() = "", 0, CInt(ToLong(If(Scalar(c, "SELECT " & m.Groups(1).Value), 0L))))
            c.Returned = True : Return
        End If
        m = Regex.Match(s, "^EXEC(?:UTE)?\s+(.*)$", RO)
        If m.Success Then ExecText(c, m.Groups(1).Value) : Return
        If Regex.IsMatch(s, "^(CREATE|ALTER)\s+PROC", RO) Then StoreProc(s) : Return
        ' Becomes a plain SQLite BEGIN, which fails inside an open transaction, whereas SQL Server
        ' allows nesting and counts it in @@TRANCOUNT.
        If Regex.IsMatch(s, "^BEGIN\s+TRAN", RO) Then NonQ("BEGIN") : Return
        If Regex.IsMatch(s, "^COMMIT\b", RO) Then NonQ("COMMIT") : Return
        If Regex.IsMatch(s, "^ROLLBACK\b", RO) Then NonQ("ROLLBACK") : Return
        If Regex.IsMatch(s, "^CREATE\s+TABLE", RO) Then
            ' Only INT IDENTITY(seed, step) PRIMARY KEY keeps automatic numbering, always from 1
            ' by 1 whatever seed and step say; IDENTITY written any other way is removed and the
            ' column is not numbered.
            s = Regex.Replace(s, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RO)
            s = Regex.Replace(s, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)|\b(NON)?CLUSTERED\b", "", RO)
            s = Regex.Replace(s, "\(\s*MAX\s*\)", "", RO)
            NonQ(Translate(s)) : Return
        End If
        If Regex.IsMatch(s, "^SELECT\s+(TOP\s*\(?\s*\d+\s*\)?\s+)?@\w+\s*=", RO) Then AssignSelect(c, s) : Return
        Dim tok = If(c.InProc, &HFF, &HFD)
        If Regex.IsMatch(s, "^(SELECT|WITH)\b", RO) Then
            Dim n = Query(c, s)
            c.RowCount = n
            c.T.Done(tok, 1 Or If(c.NoCount, 0, &H10), &HC1, n)
            Return
        End If
        ' IF, WHILE, TRY and BEGIN…END blocks match no case above and reach SQLite as they stand,
        ' where SQL Server would run them.
        Dim cnt As Long
        Using cmd = Prep(c, s)
            cnt = cmd.ExecuteNonQuery()
        End Using
        Dim w = s.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, 2)(0).ToUpperInvariant()
        Dim cur = If(w = "INSERT", &HC3, If(w = "DELETE", &HC4, If(w = "UPDATE", &HC5, 0)))
        If cur = 0 Then cnt = 0
        c.RowCount = cnt
        c.T.Done(tok, 1 Or If(c.NoCount OrElse cur = 0, 0, &H10), cur, cnt)
    End Sub

    Function Query(c As Ctx, s As String) As Long
        Using cmd = Prep(c, s)
            Using r = cmd.ExecuteReader()
                Dim n = r.FieldCount
                Dim names(n - 1) As String, kinds(n - 1) As String, tn(n - 1) As String
                For i = 0 To n - 1
                    names(i) = r.GetName(i)
                    If Regex.IsMatch(names(i), "[()*'+]|^[\d.\-]+$") Then names(i) = ""
                    Try
                        tn(i) = KindOf(r.GetDataTypeName(i))
                    Catch
                    End Try
                Next
                Dim rows As New List(Of Object())()
                While r.Read()
                    Dim v(n - 1) As Object
                    For i = 0 To n - 1
                        v(i) = r.GetValue(i)
                        If tn(i) Is Nothing AndAlso Not TypeOf v(i) Is DBNull Then tn(i) = KindOf(r.GetDataTypeName(i))
                    Next
                    rows.Add(v)
                End While
                For i = 0 To n - 1
                    Dim k = If(tn(i), "NV")
                    For Each v In rows
                        Dim x = v(i)
                        If TypeOf x Is DBNull Then Continue For
                        If k.StartsWith("I") OrElse k = "BIT" OrElse k = "FLT" Then
                            If TypeOf x Is String Then k = "NV" : Exit For
                        End If
                        If k.StartsWith("I") AndAlso TypeOf x Is Double Then k = "FLT"
                        If k.StartsWith("I") AndAlso TypeOf x Is Long Then
                            Dim l = CLng(x)
                            If k = "I1" AndAlso (l < 0 OrElse l > 255) Then k = "I2"
                            If k = "I2" AndAlso (l < Short.MinValue OrElse l > Short.MaxValue) Then k = "I4"
                            If k = "I4" AndAlso (l < Integer.MinValue OrElse l > Integer.MaxValue) Then k = "I8"
                        End If
                    Next
                    kinds(i) = k
                Next
                c.T.ColMeta(names, kinds)
                For Each v In rows
                    c.T.Row(kinds, v)
                Next
                Return rows.Count
            End Using
        End Using
    End Function

    Sub AssignSelect(c As Ctx, s As String)
        Dim m = Regex.Match(s, "^SELECT\s+(TOP\s*\(?\s*\d+\s*\)?\s+)?(.*)$", RO)
        Dim top = m.Groups(1).Value, body = m.Groups(2).Value
        Dim fromIdx = TopLevelIndex(body, "FROM")
        Dim list = If(fromIdx < 0, body, body.Substring(0, fromIdx))
        Dim rest = If(fromIdx < 0, "", body.Substring(fromIdx))
        Dim vars As New List(Of String)(), exprs As New List(Of String)()
        For Each it In SplitTop(list, ","c)
            Dim a = Regex.Match(it.Trim(), "^(@\w+)\s*=\s*(.*)$", RO)
            If Not a.Success Then Throw New SqlErr(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            vars.Add(a.Groups(1).Value) : exprs.Add(a.Groups(2).Value)
        Next
        Dim cnt = 0
        Using cmd = Prep(c, "SELECT " & top & String.Join(", ", exprs) & " " & rest)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    For i = 0 To vars.Count - 1
                        Dim v = r.GetValue(i)
                        c.Vars(vars(i)) = If(TypeOf v Is DBNull, Nothing, v)
                    Next
                    cnt += 1
                End While
            End Using
        End Using
        c.RowCount = cnt
    End Sub

    Function Scalar(c As Ctx, sql As String) As Object
        Using cmd = Prep(c, sql)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, v)
        End Using
    End Function

    Function Prep(c As Ctx, sql As String) As SqliteCommand
        Dim q = Regex.Replace(Translate(sql), "@@ROWCOUNT\b", c.RowCount.ToString(), RegexOptions.IgnoreCase)
        Dim cmd = Db.CreateCommand()
        cmd.CommandText = q
        Dim seen As New HashSet(Of String)()
        For Each pm As Match In Regex.Matches(Regex.Replace(q, "'(?:[^']|'')*'", "''"), "(?<![@\w])@\w+")
            Dim nm = pm.Value
            If Not seen.Add(nm) Then Continue For
            Dim v As Object = Nothing
            If Not c.Vars.TryGetValue(nm, v) Then
                cmd.Dispose()
                Throw New SqlErr(137, "Must declare the scalar variable """ & nm & """.")
            End If
            cmd.Parameters.AddWithValue(nm, ToDb(v))
        Next
        Return cmd
    End Function

    Shared Function ToDb(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        Return v
    End Function

    Shared Function Translate(sql As String) As String
        ' The dbo and cabinetrack prefixes are removed anywhere in the text, even inside string
        ' literals, which SQL Server never does.
        Dim q = Regex.Replace(sql, "\[?\b(dbo|cabinetrack)\b\]?\s*\.\s*", "", RegexOptions.IgnoreCase)
        q = Regex.Replace(q, "\bN('(?:[^']|'')*')|('(?:[^']|'')*')", "$1$2")
        q = Regex.Replace(q, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        q = Regex.Replace(q, "\bGETDATE\s*\(\s*\)", "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))", RegexOptions.IgnoreCase)
        q = Regex.Replace(q, "\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", "last_insert_rowid()", RegexOptions.IgnoreCase)
        ' SQLite LENGTH counts trailing spaces, which SQL Server's LEN leaves out.
        q = Regex.Replace(q, "\bLEN\s*\(", "LENGTH(", RegexOptions.IgnoreCase)
        q = Regex.Replace(q, "\bWITH\s*\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
        ' Only the first TOP is rewritten, and its LIMIT is appended to the whole statement, so a
        ' TOP inside a subquery limits the outer result here, unlike SQL Server.
        Dim m = Regex.Match(q, "\bSELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?\s*", RegexOptions.IgnoreCase)
        If m.Success Then
            q = q.Substring(0, m.Index) & "SELECT " & m.Groups(1).Value & q.Substring(m.Index + m.Length)
            q = q.TrimEnd() & " LIMIT " & m.Groups(2).Value
        End If
        Return q
    End Function

    ' ---------- procedures ----------
    Sub StoreProc(s As String)
        Dim m = Regex.Match(s, "^(?:CREATE|ALTER)\s+PROC(?:EDURE)?\s+" & NameRx & "\s*(.*?)\s*\bAS\s+BEGIN\b(.*)\bEND\s*;?\s*$", RO)
        If Not m.Success Then m = Regex.Match(s, "^(?:CREATE|ALTER)\s+PROC(?:EDURE)?\s+" & NameRx & "\s*(.*?)\s*\bAS\b(.*)$", RO)
        If Not m.Success Then Throw New SqlErr(102, "Cannot parse procedure definition.")
        Dim ps = m.Groups(2).Value.Trim()
        If ps.StartsWith("(") AndAlso ps.EndsWith(")") Then ps = ps.Substring(1, ps.Length - 2)
        Using cmd = Db.CreateCommand()
            cmd.CommandText = "INSERT OR REPLACE INTO __procs(name, params, body) VALUES (@n, @p, @b)"
            cmd.Parameters.AddWithValue("@n", NormName(m.Groups(1).Value))
            cmd.Parameters.AddWithValue("@p", ps)
            cmd.Parameters.AddWithValue("@b", m.Groups(3).Value)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Shared Function NormName(raw As String) As String
        Dim parts = SplitTop(raw.Trim(), "."c)
        Return parts(parts.Count - 1).Trim().Trim("["c, "]"c)
    End Function

    Function CallProc(c As Ctx, rawName As String, args As List(Of Param)) As Ctx
        Dim found As String() = Nothing
        For Each cand In {NormName(rawName), Regex.Replace(rawName.Replace("[", "").Replace("]", ""), "^(dbo|cabinetrack)\.", "", RegexOptions.IgnoreCase)}
            Using cmd = Db.CreateCommand()
                cmd.CommandText = "SELECT name, params, body FROM __procs WHERE name = @n"
                cmd.Parameters.AddWithValue("@n", cand)
                Using r = cmd.ExecuteReader()
                    If r.Read() Then found = {r.GetString(0), r.GetString(1), r.GetString(2)}
                End Using
            End Using
            If found IsNot Nothing Then Exit For
        Next
        If found Is Nothing Then Throw New SqlErr(2812, "Could not find stored procedure '" & rawName & "'.")
        Dim pc As New Ctx With {.T = c.T, .InProc = True}
        pc.Decls = ParseDecls(found(1))
        For i = 0 To pc.Decls.Count - 1
            Dim dc = pc.Decls(i)
            Dim a = args.FirstOrDefault(Function(x) String.Equals(x.Name, dc.Name, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing AndAlso i < args.Count AndAlso String.IsNullOrEmpty(args(i).Name) Then a = args(i) : a.Name = dc.Name
            If a IsNot Nothing Then
                pc.Vars(dc.Name) = a.Value
            ElseIf dc.DefExpr IsNot Nothing Then
                pc.Vars(dc.Name) = Scalar(pc, "SELECT " & dc.DefExpr)
            Else
                Throw New SqlErr(201, "Procedure or function '" & found(0) & "' expects parameter '" & dc.Name & "', which was not supplied.")
            End If
        Next
        For Each st In SplitTop(StripComments(found(2)), ";"c)
            ExecStmt(pc, st)
            If pc.Returned Then Exit For
        Next
        c.RowCount = pc.RowCount
        Return pc
    End Function

    Sub ExecText(c As Ctx, rest As String)
        Dim m = Regex.Match(rest.Trim(), "^(?:(@\w+)\s*=\s*)?" & NameRx & "\s*(.*)$", RO)
        If Not m.Success Then Throw New SqlErr(102, "Incorrect syntax near 'EXEC'.")
        Dim args As New List(Of Param)()
        For Each part In SplitTop(m.Groups(3).Value, ","c)
            Dim t = part.Trim()
            If t = "" Then Continue For
            Dim p As New Param()
            Dim o = Regex.Match(t, "^(.*?)\s+OUT(PUT)?$", RO)
            If o.Success Then p.IsOutput = True : t = o.Groups(1).Value.Trim()
            Dim a = Regex.Match(t, "^(@\w+)\s*=\s*(.*)$", RO)
            If a.Success Then p.Name = a.Groups(1).Value : t = a.Groups(2).Value.Trim() Else p.Name = ""
            p.Src = t
            If Regex.IsMatch(t, "^@\w+$") Then
                If Not c.Vars.TryGetValue(t, p.Value) Then Throw New SqlErr(137, "Must declare the scalar variable """ & t & """.")
            Else
                p.Value = Scalar(c, "SELECT " & t)
            End If
            args.Add(p)
        Next
        Dim pc = CallProc(c, m.Groups(2).Value, args)
        For Each p In args
            If p.IsOutput AndAlso Regex.IsMatch(p.Src, "^@\w+$") AndAlso pc.Vars.ContainsKey(p.Name) Then c.Vars(p.Src) = pc.Vars(p.Name)
        Next
        If m.Groups(1).Success Then c.Vars(m.Groups(1).Value) = CLng(pc.Ret)
    End Sub

    Shared Function ParseDecls(text As String) As List(Of Param)
        Dim res As New List(Of Param)()
        For Each part In SplitTop(If(text, ""), ","c)
            Dim t = part.Trim()
            If t = "" Then Continue For
            Dim m = Regex.Match(t, "^(@\w+)\s+(?:AS\s+)?(\w+(?:\s*\([^)]*\))?)\s*(?:=\s*(.*?))?\s*(\bOUT(?:PUT)?\b)?\s*(READONLY)?$", RO)
            If Not m.Success Then Throw New SqlErr(102, "Cannot parse parameter declaration '" & t & "'.")
            res.Add(New Param With {.Name = m.Groups(1).Value, .TypeName = m.Groups(2).Value, .IsOutput = m.Groups(4).Success,
                                    .DefExpr = If(m.Groups(3).Success AndAlso m.Groups(3).Value <> "", m.Groups(3).Value, Nothing)})
        Next
        Return res
    End Function

    ' ---------- text helpers (quote, bracket and parenthesis aware) ----------
    Shared Function SplitTop(s As String, sep As Char) As List(Of String)
        Dim res As New List(Of String)(), sb As New StringBuilder(), depth = 0, q As Char = Nothing
        For Each ch In s
            If q <> Nothing Then
                sb.Append(ch)
                If ch = q Then q = Nothing
                Continue For
            End If
            If ch = "'"c Then
                q = "'"c
            ElseIf ch = "["c Then
                q = "]"c
            ElseIf ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
            ElseIf ch = sep AndAlso depth = 0 Then
                res.Add(sb.ToString()) : sb.Clear() : Continue For
            End If
            sb.Append(ch)
        Next
        res.Add(sb.ToString())
        Return res
    End Function

    Shared Function TopLevelIndex(s As String, word As String) As Integer
        Dim depth = 0, q As Char = Nothing
        For i = 0 To s.Length - 1
            Dim ch = s(i)
            If q <> Nothing Then
                If ch = q Then q = Nothing
                Continue For
            End If
            If ch = "'"c Then
                q = "'"c
            ElseIf ch = "["c Then
                q = "]"c
            ElseIf ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
            ElseIf depth = 0 AndAlso String.Compare(s, i, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) = 0 _
                AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(s(i - 1))) AndAlso (i + word.Length >= s.Length OrElse Not Char.IsLetterOrDigit(s(i + word.Length))) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Shared Function StripComments(s As String) As String
        Dim sb As New StringBuilder(), i = 0
        While i < s.Length
            Dim ch = s(i)
            If ch = "'"c Then
                Dim j = s.IndexOf("'"c, i + 1)
                If j < 0 Then j = s.Length - 1
                sb.Append(s, i, j - i + 1) : i = j + 1 : Continue While
            End If
            If ch = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                Dim j = s.IndexOf(ControlChars.Lf, i)
                i = If(j < 0, s.Length, j) : Continue While
            End If
            If ch = "/"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "*"c Then
                Dim j = s.IndexOf("*/", i + 2)
                i = If(j < 0, s.Length, j + 2) : Continue While
            End If
            sb.Append(ch) : i += 1
        End While
        Return sb.ToString()
    End Function
End Class
