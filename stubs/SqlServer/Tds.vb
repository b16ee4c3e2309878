' A stand-in for SQL Server for this project's own code: the TDS side. It listens on
' 127.0.0.1:1433 and speaks TDS 7.4 to Mono's System.Data.SqlClient (PRELOGIN without encryption,
' LOGIN7 with a SQL login or a Windows/SSPI one, SQL batches, RPC sp_executesql, and the
' transaction-manager requests of BeginTransaction). Each statement is rewritten by TSql and run
' on PostgreSQL; results go back with SQL Server's types and column names, errors as SQL errors.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Sub Main()
        Catalog.Bootstrap()
        Dim l As New TcpListener(IPAddress.Loopback, 1433)
        l.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Do
            Dim s As New Session(l.AcceptTcpClient())
            Dim th As New Thread(AddressOf s.Run)
            th.IsBackground = True
            th.Start()
        Loop
    End Sub
End Module

''' <summary>A TDS token stream under construction (little-endian).</summary>
Class Tokens
    Public ReadOnly M As New MemoryStream
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub B(ByVal v As Integer)
        M.WriteByte(CByte(v And &HFF))
    End Sub
    Sub U16(ByVal v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Sub I32(ByVal v As Integer)
        M.Write(BitConverter.GetBytes(v))
    End Sub
    Sub I64(ByVal v As Long)
        M.Write(BitConverter.GetBytes(v))
    End Sub
    Sub Bytes(ByVal v As Byte())
        M.Write(v)
    End Sub
    Sub BVar(ByVal s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub USVar(ByVal s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub Done(ByVal Status As Integer, ByVal Count As Long)
        B(&HFD) : U16(Status) : U16(0) : I64(Count)
    End Sub
    Sub Env(ByVal Type As Integer, ByVal NewValue As String, ByVal OldValue As String)
        B(&HE3) : U16(3 + 2 * (NewValue.Length + OldValue.Length)) : B(Type) : BVar(NewValue) : BVar(OldValue)
    End Sub
    Sub EnvBytes(ByVal Type As Integer, ByVal NewValue As Byte(), ByVal OldValue As Byte())
        B(&HE3) : U16(3 + NewValue.Length + OldValue.Length) : B(Type)
        B(NewValue.Length) : Bytes(NewValue) : B(OldValue.Length) : Bytes(OldValue)
    End Sub
    Sub [Error](ByVal Number As Integer, ByVal Message As String, Optional ByVal Severity As Integer = 16)
        If Message.Length > 4000 Then Message = Message.Substring(0, 4000)
        Dim server As String = "VALDENOR"
        B(&HAA) : U16(4 + 1 + 1 + 2 + 2 * Message.Length + 1 + 2 * server.Length + 1 + 4)
        I32(Number) : B(1) : B(Severity) : USVar(Message) : BVar(server) : BVar("") : I32(1)
    End Sub
End Class

''' <summary>One client connection, with its PostgreSQL connection.</summary>
Class Session
    ReadOnly Client As TcpClient
    ReadOnly Net As NetworkStream
    Dim PacketSize As Integer = 4096
    Dim Pg As NpgsqlConnection
    Dim User As String
    Dim Password As String
    Dim LoginDb As String = "master"
    Dim Db As String = "master"
    Dim InTran As Boolean
    Dim TranId As Long

    Sub New(ByVal c As TcpClient)
        Client = c
        Net = c.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Integer, status As Integer
                Dim data As Byte() = Read(type, status)
                If data Is Nothing Then Exit Do
                If (status And &H18) <> 0 AndAlso Pg IsNot Nothing Then ResetConnection()
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(data)
                    Case &H1
                        Dim h As Integer = BitConverter.ToInt32(data, 0)
                        Batch(Encoding.Unicode.GetString(data, h, data.Length - h), Nothing)
                    Case &H3 : Rpc(data)
                    Case &HE : TransactionManager(data)
                    Case &H6
                        Dim w As New Tokens
                        w.Done(&H20, 0)
                        Send(w)
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            If Pg IsNot Nothing Then Pg.Dispose()
            Client.Close()
        End Try
    End Sub

    ' ------------------------------------------------------------ packets

    Function Read(ByRef Type As Integer, ByRef Status As Integer) As Byte()
        Dim m As New MemoryStream
        Dim first As Boolean = True
        Do
            Dim h As Byte() = ReadExact(8)
            If h Is Nothing Then Return Nothing
            Dim body As Byte() = ReadExact((CInt(h(2)) << 8 Or h(3)) - 8)
            If body Is Nothing Then Return Nothing
            m.Write(body)
            If first Then Type = h(0) : Status = h(1) : first = False
            If (h(1) And 1) <> 0 Then Return m.ToArray()
        Loop
    End Function

    Function ReadExact(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim k As Integer = Net.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Sub Send(ByVal w As Tokens)
        Dim data As Byte() = w.M.ToArray()
        Dim off As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, data.Length - off)
            Dim last As Boolean = off + n >= data.Length
            Net.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0})
            Net.Write(data, off, n)
            off += n : id += 1
            If last Then Exit Do
        Loop
        Net.Flush()
    End Sub

    ' ------------------------------------------------------------ login

    Sub PreLogin()
        ' VERSION 15.0.2000, ENCRYPTION NOT_SUP, INSTOPT, THREADID, MARS off
        Dim w As New Tokens
        Dim lens As Integer() = {6, 1, 1, 4, 1}
        Dim off As Integer = lens.Length * 5 + 1
        For i As Integer = 0 To lens.Length - 1
            w.B(i) : w.B(off >> 8) : w.B(off) : w.B(lens(i) >> 8) : w.B(lens(i))
            off += lens(i)
        Next
        w.B(&HFF)
        w.Bytes(New Byte() {15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
        Send(w)
    End Sub

    Sub Login(ByVal d As Byte())
        Dim str As Func(Of Integer, String) = Function(o) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, o), 2 * BitConverter.ToUInt16(d, o + 2))
        PacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(d, 8)))
        Dim integrated As Boolean = (d(25) And &H80) <> 0
        Dim w As New Tokens
        If integrated Then
            Dim len As Integer = BitConverter.ToUInt16(d, 80)
            If len = &HFFFF Then len = BitConverter.ToInt32(d, 90)
            User = Sspi.Accept(d.Skip(BitConverter.ToUInt16(d, 78)).Take(len).ToArray())
            Password = Nothing
            If User Is Nothing Then
                w.Error(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.", 14)
                w.Done(2, 0)
                Send(w)
                Return
            End If
        Else
            User = str(40)
            Dim pw As Byte() = New Byte(2 * BitConverter.ToUInt16(d, 46) - 1) {}
            Array.Copy(d, BitConverter.ToUInt16(d, 44), pw, 0, pw.Length)
            For i As Integer = 0 To pw.Length - 1
                Dim x As Integer = pw(i) Xor &HA5
                pw(i) = CByte(((x << 4) Or (x >> 4)) And &HFF)
            Next
            Password = Encoding.Unicode.GetString(pw)
        End If
        Dim dbName As String = str(68)
        If dbName <> "" Then LoginDb = dbName
        Try
            Pg = Open(LoginDb)
        Catch ex As PostgresException
            If ex.SqlState = "3D000" Then
                w.Error(4060, "Cannot open database """ & LoginDb & """ requested by the login. The login failed.", 11)
            Else
                w.Error(18456, "Login failed for user '" & User & "'. " & ex.MessageText, 14)
            End If
            w.Done(2, 0)
            Send(w)
            Return
        End Try
        Db = LoginDb
        w.Env(1, Db, "master")
        w.EnvBytes(7, Tokens.Collation, New Byte() {})
        w.Env(2, "us_english", "")
        w.Env(4, PacketSize.ToString(), "4096")
        Dim prog As String = "Microsoft SQL Server"
        w.B(&HAD) : w.U16(1 + 4 + 1 + 2 * prog.Length + 4) : w.B(1)
        w.Bytes(New Byte() {&H74, 0, 0, 4}) : w.BVar(prog) : w.Bytes(New Byte() {15, 0, 7, &HD0})
        w.Done(0, 0)
        Send(w)
    End Sub

    Function Open(ByVal Name As String) As NpgsqlConnection
        Dim c As New NpgsqlConnection(Catalog.ConnString(Catalog.PgName(Name), User, Password))
        c.Open()
        Return c
    End Function

    Sub ResetConnection()
        If InTran Then
            Catalog.Run(Pg, "ROLLBACK")
            InTran = False
        End If
        If Db <> LoginDb Then
            Pg.Dispose()
            Pg = Open(LoginDb)
            Db = LoginDb
        End If
    End Sub

    ' ------------------------------------------------------------ requests

    Sub Batch(ByVal Sql As String, ByVal Params As Dictionary(Of String, Object))
        Dim w As New Tokens
        Dim stmts As List(Of List(Of Tok)) = TSql.Split(TSql.Lex(Sql))
        For i As Integer = 0 To stmts.Count - 1
            Statement(stmts(i), Params, w, If(i < stmts.Count - 1, 1, 0))
        Next
        If stmts.Count = 0 Then w.Done(0, 0)
        Send(w)
    End Sub

    Sub Rpc(ByVal d As Byte())
        Dim p As Integer = BitConverter.ToInt32(d, 0)
        Dim nameLen As Integer = BitConverter.ToUInt16(d, p) : p += 2
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = If(BitConverter.ToUInt16(d, p) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(d, p)) : p += 2
        Else
            proc = Encoding.Unicode.GetString(d, p, 2 * nameLen) : p += 2 * nameLen
        End If
        p += 2
        Dim names As New List(Of String)
        Dim values As New List(Of Object)
        While p < d.Length AndAlso d(p) <> &H80 AndAlso d(p) <> &HFF
            Dim n As Integer = d(p)
            names.Add(Encoding.Unicode.GetString(d, p + 1, 2 * n)) : p += 1 + 2 * n + 1
            values.Add(Value(d, p))
        End While
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            Dim w As New Tokens
            w.Error(2812, "Could not find stored procedure '" & proc & "'.")
            w.Done(2, 0)
            Send(w)
            Return
        End If
        Dim prms As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 2 To values.Count - 1
            prms(names(i).TrimStart("@"c)) = values(i)
        Next
        Batch(CStr(values(0)), prms)
    End Sub

    ''' <summary>Reads one RPC parameter value (TYPE_INFO then the value) at d(p).</summary>
    Function Value(ByVal d As Byte(), ByRef p As Integer) As Object
        Dim type As Integer = d(p) : p += 1
        Select Case type
            Case &H26, &H68, &H6D, &H6F   ' INTN, BITN, FLTN, DATETIMN
                p += 1
                Dim n As Integer = d(p) : p += 1
                p += n
                If n = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26 : Return If(n = 1, CLng(d(p - 1)), If(n = 2, CLng(BitConverter.ToInt16(d, p - 2)), If(n = 4, CLng(BitConverter.ToInt32(d, p - 4)), BitConverter.ToInt64(d, p - 8))))
                    Case &H68 : Return d(p - 1) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(d, p - 4)), BitConverter.ToDouble(d, p - 8))
                    Case Else
                        If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, p - 4)).AddMinutes(BitConverter.ToUInt16(d, p - 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, p - 8)).AddMilliseconds(BitConverter.ToUInt32(d, p - 4) / 0.3)
                End Select
            Case &HE7, &HA7, &HEF, &HAF   ' NVARCHAR, VARCHAR, NCHAR, CHAR
                Dim max As Integer = BitConverter.ToUInt16(d, p) : p += 2 + 5
                Dim enc As Encoding = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1)
                If max = &HFFFF Then
                    Dim total As ULong = BitConverter.ToUInt64(d, p) : p += 8
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Dim m As New MemoryStream
                    Do
                        Dim chunk As Integer = BitConverter.ToInt32(d, p) : p += 4
                        If chunk = 0 Then Exit Do
                        m.Write(d, p, chunk) : p += chunk
                    Loop
                    Return enc.GetString(m.ToArray())
                End If
                Dim len As Integer = BitConverter.ToUInt16(d, p) : p += 2
                If len = &HFFFF Then Return DBNull.Value
                p += len
                Return enc.GetString(d, p - len, len)
            Case Else
                Throw New NotSupportedException("parameter type 0x" & type.ToString("X2"))
        End Select
    End Function

    Sub TransactionManager(ByVal d As Byte())
        Dim p As Integer = BitConverter.ToInt32(d, 0)
        Dim req As Integer = BitConverter.ToUInt16(d, p)
        Dim w As New Tokens
        Dim desc As Byte() = BitConverter.GetBytes(TranId)
        Try
            Select Case req
                Case 5
                    Catalog.Run(Pg, "BEGIN")
                    InTran = True : TranId += 1
                    w.EnvBytes(8, BitConverter.GetBytes(TranId), New Byte() {})
                Case 7, 8
                    Catalog.Run(Pg, If(req = 7, "COMMIT", "ROLLBACK"))
                    InTran = False
                    w.EnvBytes(If(req = 7, 9, 10), New Byte() {}, desc)
            End Select
            w.Done(0, 0)
        Catch ex As PostgresException
            w.Error(3902, ex.MessageText)
            w.Done(2, 0)
        End Try
        Send(w)
    End Sub

    ' ------------------------------------------------------------ statements

    Sub Statement(ByVal t As List(Of Tok), ByVal Params As Dictionary(Of String, Object), ByVal w As Tokens, ByVal More As Integer)
        Try
            If t(0).IsW("USE") AndAlso t.Count > 1 Then
                Dim c As NpgsqlConnection
                Try
                    c = Open(t(1).Text)
                Catch ex As PostgresException When ex.SqlState = "3D000"
                    Throw New SqlError(911, "Database '" & t(1).Text & "' does not exist. Make sure that the name is entered correctly.")
                End Try
                If InTran Then Catalog.Run(Pg, "ROLLBACK") : InTran = False
                Pg.Dispose()
                Pg = c
                w.Env(1, t(1).Text, Db)
                Db = t(1).Text
                w.Done(More, 0)
            ElseIf t(0).IsW("EXEC", "EXECUTE") AndAlso t.Count > 1 Then
                Exec(t, w, More)
            ElseIf t(0).IsW("CREATE", "DROP") AndAlso t.Count > 2 AndAlso t(1).IsW("DATABASE") Then
                ' Databases come from the template; a drop does not wait for this server's own
                ' sessions that are still closing.
                Dim name As String = Catalog.PgName(t(2).Text)
                Using cmd As New NpgsqlCommand("SELECT format(@f, @n)", Pg)
                    cmd.Parameters.AddWithValue("f", If(t(0).IsW("CREATE"), "CREATE DATABASE %I TEMPLATE " & Catalog.Template, "DROP DATABASE %I WITH (FORCE)"))
                    cmd.Parameters.AddWithValue("n", name)
                    Catalog.Run(Pg, CStr(cmd.ExecuteScalar()))
                End Using
                Catalog.Forget(name)
                w.Done(More, 0)
            Else
                Dim pgDb As String = Catalog.PgName(Db)
                Dim s As DbSchema = Catalog.Schema(pgDb)
                Dim rw As Rewritten = TSql.Rewrite(t, s.ColTypes)
                If rw.Sql = "" Then w.Done(More, 0) : Return
                Execute(rw, Params, w, More)
                If t(0).IsW("CREATE", "ALTER", "DROP") Then
                    Dim names As New List(Of String)
                    For Each x As Tok In t
                        If x.Q Then names.Add(x.Text)
                    Next
                    If t(1).IsW("TABLE") AndAlso t(0).IsW("CREATE") AndAlso names.Count > 0 Then Catalog.RecordNames(pgDb, names) Else Catalog.Forget(pgDb)
                End If
            End If
        Catch ex As PostgresException When ex.DataTypeName = "tsql_datetime"
            w.Error(242, "The conversion of a varchar data type to a datetime data type resulted in an out-of-range value.")
            w.Done(More Or 2, 0)
        Catch ex As PostgresException
            w.Error(ErrorNumber(ex.SqlState), ex.MessageText)
            w.Done(More Or 2, 0)
        Catch ex As SqlError
            w.Error(ex.Number, ex.Message)
            w.Done(More Or 2, 0)
        Catch ex As Exception When Not TypeOf ex Is IOException AndAlso Pg IsNot Nothing AndAlso Pg.State = Data.ConnectionState.Open
            w.Error(50000, ex.Message)
            w.Done(More Or 2, 0)
        End Try
    End Sub

    Shared Function ErrorNumber(ByVal State As String) As Integer
        Select Case State
            Case "23505" : Return 2627
            Case "23503", "23514" : Return 547
            Case "23502" : Return 515
            Case "42P01" : Return 208
            Case "42703" : Return 207
            Case "42601" : Return 102
            Case "42P04" : Return 1801
            Case "42P07", "42710" : Return 2714
            Case "3D000" : Return 911
            Case "42501" : Return 229
            Case "22001" : Return 8152
            Case "22P02", "22007", "22008" : Return 241
            Case "22012" : Return 8134
            Case Else : Return 50000
        End Select
    End Function

    ''' <summary>The procedures the project calls: the wizard's login grants and sp_tables.</summary>
    Sub Exec(ByVal t As List(Of Tok), ByVal w As Tokens, ByVal More As Integer)
        Dim i As Integer = 1
        While i + 2 < t.Count AndAlso t(i + 1).IsOp(".") : i += 2 : End While
        Dim proc As String = t(i).Text.ToLowerInvariant()
        Dim args As New List(Of Object)
        Dim j As Integer = i + 1
        While j < t.Count
            If t(j).Kind = K.Param AndAlso j + 1 < t.Count AndAlso t(j + 1).IsOp("=") Then j += 2
            If j < t.Count Then args.Add(If(t(j).IsW("NULL"), CObj(DBNull.Value), t(j).Text))
            j += 1
            If j < t.Count AndAlso t(j).IsOp(",") Then j += 1
        End While
        Dim fn As String = Nothing
        Select Case proc
            Case "sp_grantlogin" : fn = "tsql_grantlogin(@p0)"
            Case "sp_grantdbaccess" : fn = "tsql_grantdbaccess(@p0)"
            Case "sp_addrolemember" : fn = "tsql_addrolemember(@p0, @p1)"
            Case "sp_tables"
                Dim rw As Rewritten = TSql.Rewrite(TSql.Lex(Catalog.SpTables), Nothing)
                Dim p As New Dictionary(Of String, Object) From {{"name", If(args.Count > 0, args(0), "%")}}
                Execute(rw, p, w, More)
                Return
            Case Else
                Throw New SqlError(2812, "Could not find stored procedure '" & t(i).Text & "'.")
        End Select
        If args.Count < If(fn.Contains("@p1"), 2, 1) Then Throw New SqlError(201, "Procedure '" & proc & "' expects parameters that were not supplied.")
        Catalog.Run(Pg, "SELECT " & fn, args.ToArray())
        w.Done(More, 0)
    End Sub

    ''' <summary>Runs one rewritten statement and writes its result: COLMETADATA and rows for a
    ''' query, then DONE with the row count.</summary>
    Sub Execute(ByVal rw As Rewritten, ByVal Params As Dictionary(Of String, Object), ByVal w As Tokens, ByVal More As Integer)
        If InTran Then Catalog.Run(Pg, "SAVEPOINT tsql_statement")
        Try
            Using cmd As New NpgsqlCommand(rw.Sql, Pg)
                If Params IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, Object) In Params
                        Dim p As New NpgsqlParameter(kv.Key, kv.Value)
                        If TypeOf kv.Value Is String Then p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
                        cmd.Parameters.Add(p)
                    Next
                End If
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        Dim result As New Tokens    ' whole, so a failure half-way leaves no half token
                        Dim n As Long = Results(r, rw, result)
                        w.Bytes(result.M.ToArray())
                        w.Done(More Or &H10, n)
                    Else
                        r.Close()
                        w.Done(More Or If(r.RecordsAffected >= 0, &H10, 0), Math.Max(0, r.RecordsAffected))
                    End If
                End Using
            End Using
            If InTran Then Catalog.Run(Pg, "RELEASE SAVEPOINT tsql_statement")
        Catch ex As PostgresException
            If InTran Then Catalog.Run(Pg, "ROLLBACK TO SAVEPOINT tsql_statement")
            Throw
        End Try
    End Sub

    ' TDS types the results use
    Const TBit As Integer = 1, TByte As Integer = 2, TShort As Integer = 3, TInt As Integer = 4
    Const TFloat As Integer = 5, TDate As Integer = 6, TText As Integer = 7

    Function Results(ByVal r As NpgsqlDataReader, ByVal rw As Rewritten, ByVal w As Tokens) As Long
        Dim pgDb As String = Catalog.PgName(Db)
        Dim cols As System.Collections.ObjectModel.ReadOnlyCollection(Of Npgsql.Schema.NpgsqlDbColumn) = r.GetColumnSchema()
        Dim s As DbSchema = Catalog.Schema(pgDb)
        For Each c As Npgsql.Schema.NpgsqlDbColumn In cols
            If c.TableOID <> 0 AndAlso Not s.Tables.Contains(c.TableOID) Then s = Catalog.Schema(pgDb, True) : Exit For
        Next
        Dim n As Integer = cols.Count
        Dim types(n - 1) As Integer
        w.B(&H81) : w.U16(n)
        For i As Integer = 0 To n - 1
            Dim c As Npgsql.Schema.NpgsqlDbColumn = cols(i)
            Dim dom As String = Nothing
            If c.TableOID <> 0 Then s.Domains.TryGetValue((CLng(c.TableOID) << 16) Or CLng(c.ColumnAttributeNumber.GetValueOrDefault()), dom)
            Select Case c.TypeOID
                Case 16 : types(i) = TBit
                Case 21 : types(i) = If(dom = "tsql_bit", TBit, If(dom = "tinyint", TByte, TShort))
                Case 20, 23, 26 : types(i) = TInt
                Case 700, 701, 1700 : types(i) = TFloat
                Case 1082, 1114, 1184 : types(i) = TDate
                Case Else : types(i) = TText
            End Select
            w.I32(0) : w.U16(1)
            Select Case types(i)
                Case TBit : w.B(&H68) : w.B(1)
                Case TByte : w.B(&H26) : w.B(1)
                Case TShort : w.B(&H26) : w.B(2)
                Case TInt : w.B(&H26) : w.B(4)
                Case TFloat : w.B(&H6D) : w.B(8)
                Case TDate : w.B(&H6F) : w.B(8)
                Case Else : w.B(&HE7) : w.U16(&HFFFF) : w.Bytes(Tokens.Collation)
            End Select
            w.BVar(ColumnName(rw, i, n, c.ColumnName, s))
        Next
        Dim rows As Long = 0
        While r.Read()
            rows += 1
            w.B(&HD1)
            For i As Integer = 0 To n - 1
                Dim v As Object = r.GetValue(i)
                Dim isNull As Boolean = TypeOf v Is DBNull
                Select Case types(i)
                    Case TBit : If isNull Then w.B(0) Else w.B(1) : w.B(If(Convert.ToBoolean(v), 1, 0))
                    Case TByte : If isNull Then w.B(0) Else w.B(1) : w.B(Convert.ToByte(v))
                    Case TShort : If isNull Then w.B(0) Else w.B(2) : w.U16(Convert.ToInt16(v))
                    Case TInt : If isNull Then w.B(0) Else w.B(4) : w.I32(Convert.ToInt32(v))
                    Case TFloat : If isNull Then w.B(0) Else w.B(8) : w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                    Case TDate
                        If isNull Then
                            w.B(0)
                        Else
                            Dim dt As DateTime = Convert.ToDateTime(v)
                            Dim ticks As Long = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                            Dim days As Integer = CInt((dt.Date - New DateTime(1900, 1, 1)).TotalDays)
                            If ticks >= 25920000 Then ticks -= 25920000 : days += 1
                            w.B(8) : w.I32(days) : w.I32(CInt(ticks))
                        End If
                    Case Else
                        If isNull Then
                            w.I64(-1)
                        Else
                            Dim b As Byte() = Encoding.Unicode.GetBytes(If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                            w.I64(b.Length)
                            If b.Length > 0 Then w.I32(b.Length) : w.Bytes(b)
                            w.I32(0)
                        End If
                End Select
            Next
        End While
        Return rows
    End Function

    ''' <summary>The name SQL Server gives result column i: the alias as written, a column's name
    ''' as its DDL wrote it, or none for an expression.</summary>
    Shared Function ColumnName(ByVal rw As Rewritten, ByVal i As Integer, ByVal n As Integer, ByVal pgName As String, ByVal s As DbSchema) As String
        Dim found As String = Nothing
        If rw.Names IsNot Nothing AndAlso rw.Names.Count = n Then
            If rw.Names(i) IsNot Nothing Then Return rw.Names(i)
            If s.Names.TryGetValue(rw.ColRefs(i), found) Then Return found
            Return rw.ColRefs(i)
        End If
        If rw.Aliases.TryGetValue(pgName, found) Then Return found
        If s.Names.TryGetValue(pgName, found) Then Return found
        If rw.Words.TryGetValue(pgName, found) Then Return found
        Return pgName
    End Function
End Class

''' <summary>An error the stand-in raises itself, with SQL Server's number.</summary>
Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Sub New(ByVal Number As Integer, ByVal Message As String)
        MyBase.New(Message)
        Me.Number = Number
    End Sub
End Class
