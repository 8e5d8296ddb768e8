' Stand-in for SQL Server in SendMailX's tests and runs: a small TDS server over SQLite.
' mono SqlServer.exe [port=1433] [database file] [schema script, run when the file is new]

<SqliteFunction(Name:="DT", FuncType:=FunctionType.Collation)>
Class DtCollation
    Inherits SqliteFunction
    ' DATETIME columns: '2026-12-31' equals '2026-12-31 00:00:00'
    Overrides Function Compare(a As String, b As String) As Integer
        Return String.CompareOrdinal(If(a.Length = 10, a & " 00:00:00", a), If(b.Length = 10, b & " 00:00:00", b))
    End Function
End Class

Module TdsServer
    Public Db As String

    Sub Main(a As String())
        Db = If(a.Length > 1, a(1), "SendMailX.db")
        SqliteFunction.RegisterFunction(GetType(DtCollation))
        Dim isNew = Not File.Exists(Db), s As New Session(Nothing)
        If isNew And a.Length > 2 Then
            For Each b In Regex.Split(File.ReadAllText(a(2)), "(?im)^\s*GO\s*$")
                If b.Trim <> "" Then s.Run(b, Nothing)
            Next
        End If
        s.C.Close()
        Dim l As New TcpListener(IPAddress.Loopback, If(a.Length > 0, CInt(a(0)), 1433))
        l.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & ", " & Db)
        Do
            Dim c As New Session(l.AcceptTcpClient()), t As New Threading.Thread(AddressOf c.Serve)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' Short-date literals as VB writes them ('12/14/2026') become ISO text
    Function Tr(s As String) As String
        Dim f = CultureInfo.CurrentCulture.DateTimeFormat
        s = Regex.Replace(s, "'([^']*)'", Function(m As Match)
            Dim d As Date
            If Date.TryParseExact(m.Groups(1).Value, {f.ShortDatePattern, f.ShortDatePattern & " " & f.LongTimePattern}, f, DateTimeStyles.None, d) Then Return d.ToString("\'yyyy-MM-dd HH:mm:ss\'")
            Return m.Value
        End Function)
        If Regex.IsMatch(s, "(?i)^\s*CREATE\s+TABLE") Then s = Regex.Replace(s, "(?i)\bDATETIME\b", "DATETIME COLLATE DT")
        s = Regex.Replace(s, "(?i)\bCURRENT_TIMESTAMP\b|\bGETDATE\(\)", "(datetime('now','localtime'))")
        Dim t = Regex.Match(s, "(?is)^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?(\d+)\)?")
        If t.Success Then s = t.Groups(1).Value & s.Substring(t.Length).Trim.TrimEnd(";"c) & " LIMIT " & t.Groups(2).Value
        Return s
    End Function
End Module

Class Session
    Public C As New SqliteConnection("Data Source=" & Db)
    Dim N As NetworkStream, M As MemoryStream, O As BinaryWriter, LastDone As Long, DoneTok As Byte

    Sub New(t As TcpClient)
        C.Open()
        Cmd("CREATE TABLE IF NOT EXISTS _procs(n TEXT PRIMARY KEY COLLATE NOCASE, p TEXT, b TEXT)").ExecuteNonQuery()
        If t IsNot Nothing Then N = t.GetStream()
        Reset()
    End Sub

    Sub Reset()
        M = New MemoryStream : O = New BinaryWriter(M) : LastDone = -1 : DoneTok = &HFD
    End Sub

    Function Cmd(sql As String, ParamArray kv() As Object) As SqliteCommand
        Cmd = New SqliteCommand(sql, C)
        For i = 0 To kv.Length - 1 Step 2
            Cmd.Parameters.AddWithValue(kv(i), If(kv(i + 1), DBNull.Value))
        Next
    End Function

    Sub B(ParamArray x() As Byte)
        O.Write(x)
    End Sub

    Sub Serve()
        Dim br As New BinaryReader(N)
        Try
            Do
                Dim h() As Byte, q As New MemoryStream
                Do
                    h = br.ReadBytes(8)
                    If h.Length < 8 Then Exit Try
                    Dim p = br.ReadBytes(h(2) * 256 + h(3) - 8)
                    q.Write(p, 0, p.Length)
                Loop Until (h(1) And 1) = 1
                Dim d = q.ToArray()
                Reset()
                Select Case h(0)
                    Case &H12 : B(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2)
                    Case &H10
                        B(&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 28, 0, 1, &H74, 0, 0, 4, 9)
                        O.Write(Encoding.Unicode.GetBytes("SqlServer"))
                        B(15, 0, 0, 0)
                        Done(0, 0, 0)
                    Case 1
                        Dim k = BitConverter.ToInt32(d, 0)
                        Run(Encoding.Unicode.GetString(d, k, d.Length - k), Nothing)
                    Case 3 : Rpc(d)
                    Case Else : Err("Unsupported request " & h(0))
                End Select
                Dim r = M.ToArray(), i = 0, id = 1
                Do
                    Dim l = Math.Min(4088, r.Length - i)
                    Dim hd As Byte() = {4, If(i + l = r.Length, 1, 0), (l + 8) >> 8, (l + 8) And 255, 0, 0, id And 255, 0}
                    N.Write(hd, 0, 8) : N.Write(r, i, l)
                    i += l : id += 1
                Loop While i < r.Length
            Loop
        Catch ex As Exception When Not TypeOf ex Is IOException
            Console.WriteLine(ex)
        End Try
        C.Close() : N.Close()
    End Sub

    ' sp_executesql (or a procedure by name): @stmt, @params, then the parameters
    Sub Rpc(d() As Byte)
        Dim i = BitConverter.ToInt32(d, 0), ln = BitConverter.ToUInt16(d, i), name = ""
        If ln = &HFFFF Then i += 4 Else name = Encoding.Unicode.GetString(d, i + 2, ln * 2) : i += 2 + ln * 2
        i += 2
        Dim ps As New List(Of Object)
        Try
            While i < d.Length
                ps.Add(Encoding.Unicode.GetString(d, i + 1, d(i) * 2))
                i += d(i) * 2 + 2
                Dim t = d(i), v As Object = Nothing, l As Integer
                If t = &HE7 Then
                    l = BitConverter.ToInt16(d, i + 8) : i += 10
                    If l >= 0 Then v = Encoding.Unicode.GetString(d, i, l) Else l = 0
                ElseIf t = &H26 Or t = &H6F Then
                    l = d(i + 2) : i += 3
                    If t = &H6F And l = 8 Then
                        v = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(d, i)).AddMilliseconds(BitConverter.ToUInt32(d, i + 4) * 10 / 3).ToString("yyyy-MM-dd HH:mm:ss")
                    ElseIf l = 4 Then
                        v = BitConverter.ToInt32(d, i)
                    ElseIf l = 8 Then
                        v = BitConverter.ToInt64(d, i)
                    End If
                Else
                    Throw New Exception("Unsupported parameter type 0x" & Hex(t))
                End If
                i += l
                ps.Add(v)
            End While
        Catch ex As Exception
            Err(ex.Message)
            Return
        End Try
        DoneTok = &HFF
        If name = "" Or name.ToLower = "sp_executesql" Then
            Run(ps(1), ps.Skip(4).ToArray())
        Else
            Run(name, ps.ToArray())
        End If
        B(&H79, 0, 0, 0, 0)
        DoneTok = &HFE
        Done(0, 0, 0)
    End Sub

    Sub Done(st As Integer, cm As Integer, n As Long)
        If LastDone >= 0 Then M.GetBuffer()(LastDone + 1) = M.GetBuffer()(LastDone + 1) Or 1
        LastDone = M.Position
        B(DoneTok)
        O.Write(CShort(st)) : O.Write(CShort(cm)) : O.Write(n)
    End Sub

    Sub Err(msg As String)
        Console.WriteLine("Error: " & msg)
        Dim s = Encoding.Unicode.GetBytes(msg)
        B(&HAA) : O.Write(CShort(s.Length + 14)) : O.Write(50000) : B(1, 16)
        O.Write(CShort(msg.Length)) : O.Write(s) : B(0, 0) : O.Write(1)
        Done(2, 0, 0)
    End Sub

    Sub Run(sql As String, ps() As Object)
        Try
            sql = Regex.Replace(sql, "^(\s*--.*)+", "")
            Dim m = Regex.Match(sql, "(?is)^\s*CREATE\s+PROC(?:EDURE)?\s+(?:dbo\.)?(\w+)\s+(@\w+)\s+\w+(?:\(\d+\))?\s+AS\s+(?:BEGIN\b(.*)\bEND\W*|(.*))$")
            If m.Success Then
                Cmd("INSERT INTO _procs VALUES(@n,@p,@b)", "@n", m.Groups(1).Value, "@p", m.Groups(2).Value, "@b", m.Groups(3).Value & m.Groups(4).Value).ExecuteNonQuery()
                Done(0, 0, 0)
                Return
            End If
            m = Regex.Match(sql, "(?is)^\s*(?:EXEC(?:UTE)?\s+)?(\w+)\s*(.*?)[\s;]*$")
            If m.Success Then
                Using r = Cmd("SELECT p, b FROM _procs WHERE n=@n", "@n", m.Groups(1).Value).ExecuteReader()
                    If r.Read Then
                        sql = r.GetString(1)
                        ps = {r.GetString(0), If(m.Groups(2).Value = "", If(ps Is Nothing, Nothing, ps(1)), Cmd("SELECT " & Tr(m.Groups(2).Value)).ExecuteScalar())}
                    End If
                End Using
            End If
            sql = Tr(sql)
            Dim k = Cmd(sql), sets = 0
            For i = 0 To If(ps Is Nothing, -1, ps.Length - 1) Step 2
                k.Parameters.AddWithValue(ps(i), If(ps(i + 1), DBNull.Value))
            Next
            Using r = k.ExecuteReader()
                Do
                    If r.FieldCount > 0 Then Rows(r) : sets += 1
                Loop While r.NextResult()
                If sets > 0 Then
                ElseIf Regex.IsMatch(sql, "(?i)^\s*(INSERT|UPDATE|DELETE)\b") Then
                    Done(&H10, &HC3, r.RecordsAffected)
                Else
                    Done(0, 0, 0)
                End If
            End Using
        Catch ex As Exception
            Err(ex.Message.Trim.Split(ChrW(10)).Last)
        End Try
    End Sub

    ' Columns: INT, BIGINT, FLOAT or NVARCHAR(4000), from the values or else the declared type
    Sub Rows(r As SqliteDataReader)
        Dim n = r.FieldCount, rows As New List(Of Object()), ty(n - 1) As Integer
        While r.Read
            Dim v(n - 1) As Object
            For i = 0 To n - 1
                Try
                    v(i) = r.GetValue(i)
                Catch
                    v(i) = r.GetString(i)
                End Try
                If TypeOf v(i) Is Date Then v(i) = CDate(v(i)).ToString("yyyy-MM-dd HH:mm:ss")
                Dim c = Type.GetTypeCode(v(i).GetType), k = If(c = 2, 0, If(c < 3 Or c > 15, 4, If(c > 12, 3, 1)))
                If k = 1 AndAlso (v(i) > Integer.MaxValue Or v(i) < Integer.MinValue) Then k = 2
                ty(i) = Math.Max(ty(i), k)
            Next
            rows.Add(v)
        End While
        B(&H81) : O.Write(CShort(n))
        For i = 0 To n - 1
            Dim dt = r.GetDataTypeName(i).ToUpper, nm = r.GetName(i)
            If ty(i) = 0 Then ty(i) = If(dt Like "*INT*", 1, If(dt Like "*REAL*" Or dt Like "*FLOA*" Or dt Like "*DOUB*", 3, 4))
            O.Write(0) : B(9, 0)
            Select Case ty(i)
                Case 1 : B(&H26, 4)
                Case 2 : B(&H26, 8)
                Case 3 : B(&H6D, 8)
                Case 4 : B(&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34)
            End Select
            If nm.Length > 128 Then nm = nm.Substring(0, 128)
            B(nm.Length) : O.Write(Encoding.Unicode.GetBytes(nm))
        Next
        For Each v In rows
            B(&HD1)
            For i = 0 To n - 1
                If IsDBNull(v(i)) Then
                    If ty(i) = 4 Then B(&HFF, &HFF) Else B(0)
                    Continue For
                End If
                Select Case ty(i)
                    Case 1 : B(4) : O.Write(Convert.ToInt32(v(i)))
                    Case 2 : B(8) : O.Write(Convert.ToInt64(v(i)))
                    Case 3 : B(8) : O.Write(Convert.ToDouble(v(i)))
                    Case 4
                        Dim s As String = Convert.ToString(v(i), CultureInfo.InvariantCulture)
                        If s.Length > 4000 Then s = s.Substring(0, 4000)
                        O.Write(CShort(s.Length * 2)) : O.Write(Encoding.Unicode.GetBytes(s))
                End Select
            Next
        Next
        Done(&H10, &HC1, rows.Count)
    End Sub
End Class
