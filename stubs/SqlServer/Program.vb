' SQL Server stand-in: a small TDS 7.4 server on loopback that lets Mono's System.Data.SqlClient work against
' PostgreSQL. It takes any SQL login, opens the PostgreSQL database named by Initial Catalog through Npgsql,
' translates the few T-SQL forms the program sends, hands each statement to PostgreSQL and returns the
' results, row counts and errors as TDS tokens. PostgreSQL stores and queries; this only carries and translates.
' Settings: port = 1st argument or SQLSTANDIN_PORT (1433); PostgreSQL connection string = 2nd argument or
' SQLSTANDIN_PG (Host=/var/run/postgresql;Username=<OS user>); the database always comes from the login.
Module Program
    ReadOnly Uni As Encoding = Encoding.Unicode
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ReadOnly SetupLock As New Object
    Dim PgBase As String

    ' Made in a database when a login finds them missing: they carry getdate(), SCOPE_IDENTITY(), format(date, '...'),
    ' text + text, getdate() - n (n days back) and sys.databases (as sys_databases), plus SQL Server's dbo schema.
    Const Setup = "CREATE SCHEMA IF NOT EXISTS dbo;
CREATE OR REPLACE FUNCTION public.getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp(3)';
CREATE OR REPLACE FUNCTION public.scope_identity() RETURNS bigint LANGUAGE plpgsql AS 'BEGIN RETURN lastval(); EXCEPTION WHEN others THEN RETURN NULL; END';
CREATE OR REPLACE FUNCTION public.format(timestamp, text) RETURNS text LANGUAGE sql STABLE AS 'SELECT to_char($1, replace(replace($2, ''mm'', ''MI''), ''HH'', ''HH24''))';
CREATE OR REPLACE FUNCTION public.days_back(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OR REPLACE VIEW public.sys_databases AS SELECT datname::varchar AS name, oid::int AS database_id FROM pg_database WHERE NOT datistemplate AND datname <> 'postgres';
DO 'BEGIN CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); EXCEPTION WHEN duplicate_function THEN END';
DO 'BEGIN CREATE OPERATOR public.- (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = public.days_back); EXCEPTION WHEN duplicate_function THEN END'"

    Sub Main(args As String())
        Dim port = If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "1433"))
        PgBase = If(args.Length > 1, args(1), If(Environment.GetEnvironmentVariable("SQLSTANDIN_PG"), "Host=/var/run/postgresql;Username=" & Environment.UserName))
        Dim l As New TcpListener(IPAddress.Loopback, CInt(port))
        l.Start()
        Console.WriteLine("SQL Server stand-in listening on localhost:" & port)
        Do
            Dim c = l.AcceptTcpClient()
            Call New Threading.Thread(Sub() Call New Session(c).Run()) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Class Session
        ReadOnly c As TcpClient, s As NetworkStream
        Dim pg As NpgsqlConnection, pid As Byte

        Sub New(cl As TcpClient)
            c = cl : s = cl.GetStream()
        End Sub

        Sub Run()
            Try
                Do
                    Dim h(7) As Byte, m As New MemoryStream
                    Do ' a message may span several packets; status bit 1 marks the last
                        s.ReadExactly(h, 0, 8)
                        Dim b(h(2) * 256 + h(3) - 9) As Byte
                        s.ReadExactly(b, 0, b.Length) : m.Write(b)
                    Loop Until (h(1) And 1) = 1
                    Dim d = m.ToArray(), o As New MemoryStream, w As New BinaryWriter(o)
                    Select Case h(0)
                        Case &H12 ' PRELOGIN: version 15.0.2000, encryption not supported, no instance, no MARS
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 255, 15, 0, 7, 208, 0, 0, 2, 0, 0})
                        Case &H10 : Login(d, w)
                        Case 1 : Exec(Uni.GetString(d, BitConverter.ToInt32(d, 0), d.Length - BitConverter.ToInt32(d, 0)), Nothing, w, False)
                        Case 3 : Rpc(d, w)
                        Case 6 : Done(w, &HFD, &H20, 0) ' attention: the statement already ran to its end
                        Case Else : Fail(w, "TDS message type " & h(0) & " is not supported", False)
                    End Select
                    Send(o.ToArray())
                Loop
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            Finally
                c.Close()
                If pg IsNot Nothing Then pg.Dispose()
            End Try
        End Sub

        ' The reply as 4096-byte packets (status 1 on the last), written in one go.
        Sub Send(d As Byte())
            Dim o As New MemoryStream, off = 0
            Do
                ' Packets here are always 4096 bytes, 8 of header and up to 4088 of data, whatever
                ' packet size the login asked for; SQL Server splits its replies at the negotiated
                ' size.
                Dim n = Math.Min(4088, d.Length - off)
                o.Write(New Byte() {4, If(off + n = d.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, pid, 0})
                o.Write(d, off, n) : off += n : pid = CByte((pid + 1) And 255)
            Loop While off < d.Length
            s.Write(o.ToArray())
        End Sub

        Sub Login(d As Byte(), w As BinaryWriter)
            Dim db = Uni.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
            Try
                Dim cs As New NpgsqlConnectionStringBuilder(PgBase) With {.SearchPath = "dbo,public,cdn"}
                If db <> "" Then cs.Database = db
                pg = New NpgsqlConnection(cs.ToString())
                pg.Open()
                SyncLock SetupLock
                    If New NpgsqlCommand("SELECT to_regclass('public.sys_databases') IS NULL", pg).ExecuteScalar() Then Call New NpgsqlCommand(Setup, pg).ExecuteNonQuery()
                End SyncLock
            Catch ex As Exception
                Fail(w, "Cannot open database """ & db & """ requested by the login. " & ErrText(ex), False)
                Return
            End Try
            ' Only the database and collation changes are sent at login; SQL Server also announces
            ' the language and the packet size.
            Env(w, 1, Uni.GetBytes(pg.Database), pg.Database.Length)
            Env(w, 7, Collation, 5)
            Dim pn = "Microsoft SQL Server"
            w.Write(CByte(&HAD)) : w.Write(CUShort(10 + pn.Length * 2)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
            BVar(w, pn) : w.Write(New Byte() {15, 0, 7, 208})
            Done(w, &HFD, 0, 0)
        End Sub

        ' RPC: only sp_executesql (procedure id 10): statement, declarations, then the named parameter values.
        Sub Rpc(d As Byte(), w As BinaryWriter)
            Dim p = BitConverter.ToInt32(d, 0), nl = BitConverter.ToUInt16(d, p), proc As String
            If nl = &HFFFF Then proc = If(BitConverter.ToUInt16(d, p + 2) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(d, p + 2)) : p += 4 Else proc = Uni.GetString(d, p + 2, nl * 2) : p += 2 + nl * 2
            p += 2
            Dim vals As New List(Of NpgsqlParameter)
            Try
                While p < d.Length AndAlso d(p) <> &HFF AndAlso d(p) <> &H80
                    Dim name = Uni.GetString(d, p + 1, d(p) * 2)
                    p += 2 + d(p) * 2
                    Dim v = ReadValue(d, p), np As New NpgsqlParameter(name, v)
                    ' Strings and bits go untyped, so PostgreSQL converts them to the column's type as SQL Server would.
                    If TypeOf v Is String OrElse TypeOf v Is Boolean OrElse v Is DBNull.Value Then np.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown : If TypeOf v Is Boolean Then np.Value = If(v, "1", "0")
                    vals.Add(np)
                End While
                If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Procedure " & proc & " is not supported")
            Catch ex As Exception
                Fail(w, ex.Message, True) : Return
            End Try
            Exec(CStr(vals(0).Value), vals.Skip(2).ToList(), w, True)
        End Sub

        Function ReadValue(d As Byte(), ByRef p As Integer) As Object
            ' Only these parameter types are read; others that SQL Server accepts, such as
            ' VARCHAR, VARBINARY, uniqueidentifier, DATE or TIME, end in the error below.
            Dim ty = d(p), n As Integer
            Select Case ty
                Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                    n = d(p + 2) : p += 3 + n
                    If n = 0 Then Return DBNull.Value
                    Dim q = p - n
                    If ty = &H68 Then Return d(q) <> 0
                    If ty = &H6D Then Return If(n = 4, CObj(BitConverter.ToSingle(d, q)), BitConverter.ToDouble(d, q))
                    If ty = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, q)).AddTicks(BitConverter.ToUInt32(d, q + 4) * 100000L \ 3)
                    Return If(n = 1, CInt(d(q)), If(n = 2, BitConverter.ToInt16(d, q), If(n = 4, BitConverter.ToInt32(d, q), CObj(BitConverter.ToInt64(d, q)))))
                Case &H6A, &H6C ' DECIMALN, NUMERICN: sign byte, then the magnitude little-endian
                    Dim sc = d(p + 3)
                    n = d(p + 4) : p += 5 + n
                    If n = 0 Then Return DBNull.Value
                    Dim b(15) As Byte
                    Array.Copy(d, p - n + 1, b, 0, n - 1)
                    Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), d(p - n) = 0, sc)
                Case &HE7 ' NVARCHAR, also (max) sent as PLP chunks
                    Dim ml = BitConverter.ToUInt16(d, p + 1)
                    p += 8
                    If ml < &HFFFF Then
                        n = BitConverter.ToUInt16(d, p) : p += 2
                        If n = &HFFFF Then Return DBNull.Value
                        p += n : Return Uni.GetString(d, p - n, n)
                    End If
                    p += 8
                    If BitConverter.ToUInt64(d, p - 8) = ULong.MaxValue Then Return DBNull.Value
                    Dim m As New MemoryStream
                    Do
                        n = BitConverter.ToInt32(d, p) : m.Write(d, p + 4, n) : p += 4 + n
                    Loop While n > 0
                    Return Uni.GetString(m.ToArray())
            End Select
            Throw New NotSupportedException("Parameter type 0x" & ty.ToString("X2") & " is not supported")
        End Function

        ' Runs a batch statement by statement; inside sp_executesql the statement ends are DONEINPROC.
        Sub Exec(sql As String, prms As List(Of NpgsqlParameter), w As BinaryWriter, rpc As Boolean)
            Dim tok As Byte = If(rpc, &HFF, &HFD), mark = w.BaseStream.Length
            Try
                For Each st In Statements(sql)
                    mark = w.BaseStream.Length
                    Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each t In st
                        ' PostgreSQL folds unquoted names to lower case, while SQL Server returns
                        ' a column name as it is written; each name-like token of the statement is
                        ' kept, keyed without case, so a returned name that matches one reaches
                        ' the client in the statement's spelling.
                        If Regex.IsMatch(t, "^(?!N')\[?[^\W\d]") Then names.TryAdd(t.Trim("["c, "]"c), t.Trim("["c, "]"c))
                    Next
                    Dim text = Translate(st)
                    If text.Trim() = "" Then Continue For
                    Using cmd As New NpgsqlCommand(text, pg)
                        If prms IsNot Nothing Then cmd.Parameters.AddRange(prms.Select(Function(x) x.Clone()).ToArray())
                        Using r = cmd.ExecuteReader()
                            If r.FieldCount > 0 Then
                                Done(w, tok, &H11, Result(r, names, w), &HC1)
                            Else
                                r.Close() : Done(w, tok, If(r.RecordsAffected >= 0, &H11, 1), Math.Max(r.RecordsAffected, 0))
                            End If
                        End Using
                    End Using
                Next
                Finish(w, rpc, 0)
            Catch ex As Exception
                w.BaseStream.SetLength(mark) ' drop a half-written result
                Fail(w, ErrText(ex), rpc)
            End Try
        End Sub

        Function Result(r As NpgsqlDataReader, names As Dictionary(Of String, String), w As BinaryWriter) As Integer
            Dim n = r.FieldCount, rows As New List(Of Object()), codes(n - 1) As TypeCode, sc(n - 1) As Integer
            While r.Read()
                Dim v(n - 1) As Object
                r.GetValues(v) : rows.Add(v)
            End While
            w.Write(CByte(&H81)) : w.Write(CUShort(n))
            For i = 0 To n - 1
                codes(i) = Type.GetTypeCode(r.GetFieldType(i))
                ' Every column is declared nullable, where SQL Server reports each column's own
                ' nullability.
                w.Write(0) : w.Write(CUShort(1)) ' user type, nullable
                Select Case codes(i)
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean, TypeCode.Single, TypeCode.Double
                        w.Write(New Byte() {If(codes(i) = TypeCode.Boolean, &H68, If(codes(i) >= TypeCode.Single, &H6D, &H26)), BitConverter.GetBytes(CTypeDynamic(0, r.GetFieldType(i))).Length})
                    Case TypeCode.Decimal ' DECIMAL(38, widest scale among the values)
                        ' SQL Server sends the column's declared precision and scale; here
                        ' precision is always 38 and scale is the widest among the rows read, so
                        ' an empty result or one of whole values gets scale 0.
                        For Each v In rows
                            If TypeOf v(i) Is Decimal Then sc(i) = Math.Max(sc(i), CDec(v(i)).Scale)
                        Next
                        w.Write(New Byte() {&H6A, 17, 38, sc(i)})
                    ' A timestamp column goes out as DATETIME2(7) even when the statement declared
                    ' it DATETIME, which SQL Server would send as DATETIME.
                    Case TypeCode.DateTime : w.Write(New Byte() {&H2A, 7}) ' DATETIME2(7)
                    ' Any type not matched above goes out as NVARCHAR(MAX) text, where SQL Server
                    ' would send the column's declared type and length.
                    Case Else ' NVARCHAR(MAX)
                        codes(i) = TypeCode.String : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
                End Select
                Dim nm = r.GetName(i), sp As String = Nothing
                BVar(w, If(names.TryGetValue(nm, sp), sp, nm))
            Next
            For Each row In rows
                w.Write(CByte(&HD1))
                For i = 0 To n - 1
                    Dim v = If(row(i), DBNull.Value)
                    If codes(i) = TypeCode.String Then
                        If v Is DBNull.Value Then w.Write(ULong.MaxValue) : Continue For
                        Dim b = Uni.GetBytes(v.ToString())
                        w.Write(CULng(b.Length))
                        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                        w.Write(0)
                    ElseIf v Is DBNull.Value Then
                        w.Write(CByte(0))
                    ElseIf codes(i) = TypeCode.Decimal Then
                        Dim b(15) As Byte, x = BigInteger.Parse(Math.Abs(CDec(v)).ToString(Globalization.CultureInfo.InvariantCulture).Replace(".", "")) * BigInteger.Pow(10, sc(i) - CDec(v).Scale)
                        x.ToByteArray().CopyTo(b, 0)
                        w.Write(CByte(17)) : w.Write(CByte(If(v < 0, 0, 1))) : w.Write(b)
                    ElseIf codes(i) = TypeCode.DateTime Then
                        w.Write(CByte(8)) : w.Write(BitConverter.GetBytes(CDate(v).TimeOfDay.Ticks), 0, 5) : w.Write(BitConverter.GetBytes(CDate(v).Ticks \ TimeSpan.TicksPerDay), 0, 3)
                    Else
                        Dim b As Byte() = BitConverter.GetBytes(v)
                        w.Write(CByte(b.Length)) : w.Write(b)
                    End If
                Next
            Next
            Return rows.Count
        End Function
    End Class

    Sub Done(w As BinaryWriter, tok As Byte, status As Integer, count As Long, Optional cmd As Integer = 0)
        w.Write(tok) : w.Write(CUShort(status)) : w.Write(CUShort(cmd)) : w.Write(count)
    End Sub

    Sub Finish(w As BinaryWriter, rpc As Boolean, status As Integer)
        If rpc Then w.Write(CByte(&H79)) : w.Write(0) ' return status 0
        Done(w, If(rpc, &HFE, &HFD), status, 0)
    End Sub

    ' ERROR token (number 50000, severity 16) and the closing DONE with its error bit.
    Sub Fail(w As BinaryWriter, msg As String, rpc As Boolean)
        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + msg.Length * 2)) : w.Write(50000) : w.Write(New Byte() {1, 16})
        w.Write(CUShort(msg.Length)) : w.Write(Uni.GetBytes(msg)) : w.Write(New Byte() {0, 0}) : w.Write(1)
        Finish(w, rpc, 2)
    End Sub

    Function ErrText(ex As Exception) As String
        Return If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
    End Function

    Sub BVar(w As BinaryWriter, t As String)
        w.Write(CByte(t.Length)) : w.Write(Uni.GetBytes(t))
    End Sub

    Sub Env(w As BinaryWriter, ty As Byte, v As Byte(), len As Integer)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + v.Length)) : w.Write(ty) : w.Write(CByte(len)) : w.Write(v) : w.Write(CByte(0))
    End Sub

    ' Tokens: string literal (N'' too), [name], "name", comments, words, white space, any other character.
    Function Statements(sql As String) As List(Of List(Of String))
        Dim all As New List(Of List(Of String)) From {New List(Of String)}
        For Each m As Match In Regex.Matches(sql, "N?'(?:[^']|'')*'|\[[^\]]*\]|""[^""]*""|--[^\n]*|/\*[\s\S]*?\*/|\w+|\s+|.")
            ' Statements are split only at semicolons, so two statements written one after another
            ' without one reach PostgreSQL as a single text, where SQL Server takes them as
            ' separate statements.
            If m.Value = ";" Then all.Add(New List(Of String)) Else all.Last().Add(m.Value)
        Next
        Return all
    End Function

    ' Index of the next (step 1) or previous (step -1) token that is not space or comment.
    Function Sig(t As List(Of String), i As Integer, Optional stp As Integer = 1) As Integer
        Do : i += stp : Loop While i >= 0 AndAlso i < t.Count AndAlso (t(i).Trim() = "" OrElse t(i).StartsWith("--") OrElse t(i).StartsWith("/*"))
        Return i
    End Function

    Function Tok(t As List(Of String), i As Integer) As String
        Return If(i >= 0 AndAlso i < t.Count, t(i).ToUpperInvariant(), "")
    End Function

    ' T-SQL to PostgreSQL, outside string literals: [names], N'', nvarchar, datetime, IDENTITY(s,i), ISNULL,
    ' TOP n (a LIMIT at the end of its select's parentheses), sys.databases; then two
    ' ALTER TABLE forms.
    Function Translate(t As List(Of String)) As String
        Dim depth = 0, tops As New Stack(Of (Integer, String))
        For i = 0 To t.Count - 1
            If t(i).StartsWith("[") Then t(i) = If(Regex.IsMatch(t(i), "^\[\w+]$"), t(i).Trim("["c, "]"c), """" & t(i).Substring(1, t(i).Length - 2) & """")
            If t(i).StartsWith("N'") Then t(i) = t(i).Substring(1)
            Dim j = Sig(t, i)
            Select Case Tok(t, i)
                Case "NVARCHAR" : t(i) = "varchar"
                Case "DATETIME" : t(i) = "timestamp"
                Case "ISNULL" : t(i) = "coalesce"
                Case "IDENTITY"
                    If Tok(t, j) = "(" Then
                        Dim a = Sig(t, j), b = Sig(t, Sig(t, a)), e = Sig(t, b)
                        t(i) = "GENERATED BY DEFAULT AS IDENTITY (START WITH " & t(a) & " INCREMENT BY " & t(b) & ")"
                        For k = i + 1 To e : t(k) = "" : Next
                    End If
                Case "TOP"
                    If {"SELECT", "DISTINCT"}.Contains(Tok(t, Sig(t, i, -1))) Then
                        Dim e = If(Tok(t, j) = "(", Sig(t, Sig(t, j)), j) ' TOP (n) or TOP n
                        tops.Push((depth, t(If(e = j, j, Sig(t, j)))))
                        For k = i To e : t(k) = "" : Next
                    End If
                Case "SYS"
                    If Tok(t, j) = "." AndAlso Tok(t, Sig(t, j)) = "DATABASES" Then t(i) = "sys_databases" : t(j) = "" : t(Sig(t, j)) = ""
                Case "(" : depth += 1
                Case ")"
                    If tops.Count > 0 AndAlso tops.Peek().Item1 = depth Then t(i) = " LIMIT " & tops.Pop().Item2 & ")"
                    depth -= 1
            End Select
        Next
        Dim s = String.Concat(t)
        While tops.Count > 0 : s &= " LIMIT " & tops.Pop().Item2 : End While
        ' ALTER TABLE x ALTER COLUMN c type [NOT] NULL
        Dim m = Regex.Match(s, "^\s*ALTER\s+TABLE\s+(\S+)\s+ALTER\s+COLUMN\s+(\S+)\s+(.+?)(\s+NOT)?(\s+NULL)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            Dim c = " ALTER COLUMN " & m.Groups(2).Value
            s = "ALTER TABLE " & m.Groups(1).Value & c & " TYPE " & m.Groups(3).Value & " USING " & m.Groups(2).Value & "::" & m.Groups(3).Value &
                If(m.Groups(5).Success, "," & c & If(m.Groups(4).Success, " SET", " DROP") & " NOT NULL", "")
        End If
        ' SQL Server converts a column default only when it is used: a '' default on a non-text column is dropped.
        If Regex.IsMatch(s, "^\s*ALTER\s+TABLE\s+\S+\s+ADD\s+\S+\s+(?!var|char|text)", RegexOptions.IgnoreCase) Then s = Regex.Replace(s, "DEFAULT\s*\(\s*''\s*\)", "", RegexOptions.IgnoreCase)
        Return s
    End Function
End Module
