' Part of the SQL Server stand-in (hands everything on to PostgreSQL): one client connection. It answers the
' pre-login and login, runs SQL batches, RPC calls (sp_executesql and stored procedures) and transaction
' requests on its own PostgreSQL connection (backups with PostgreSQL's pg_dump and pg_restore), and sends back
' results with SQL Server column types and PostgreSQL's errors as SQL Server error numbers.
Imports System.Data.SqlTypes
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Friend Class TdsSession
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _pgBase As String
    Private _pg As NpgsqlConnection
    Private _packetSize As Integer = 4096
    Private _inTx As Boolean
    Private _txId As Long

    Private Enum Kind
        Int2
        Int4
        Int8
        Bit
        Real
        Float
        Dec
        Uuid
        Stamp
        DateOnly
        Bin
        Text
    End Enum

    Public Sub New(client As TcpClient, pgBase As String)
        _client = client
        _stream = client.GetStream()
        _pgBase = pgBase
    End Sub

    Public Shared Function PgConnectionString(pgBase As String, db As String) As String
        Return New NpgsqlConnectionStringBuilder(pgBase) With {.Database = db, .Pooling = False, .CommandTimeout = 0, .SearchPath = "public,sys"}.ToString()
    End Function

    ''' <summary>SQL Server's master is PostgreSQL's postgres; other names are folded to lower case like every quoted name.</summary>
    Private Shared Function PgDatabase(db As String) As String
        Return If(String.IsNullOrEmpty(db) OrElse db.ToLowerInvariant() = "master", "postgres", db.ToLowerInvariant())
    End Function

    Public Sub Run()
        Try
            Do
                Dim type, status As Integer
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                ' On a reset of the connection this stub only rolls back an open transaction.
                ' Everything else in the PostgreSQL session stays, unlike SQL Server, whose reset
                ' also drops temporary tables and restores session settings.
                If (status And &H8) <> 0 AndAlso _inTx Then Pg("ROLLBACK") : _inTx = False ' reset of a pooled connection
                Dim w As New TdsWriter
                Select Case type
                    Case 18 : PreLogin(w)
                    Case 16 : If Not Login(msg, w) Then w.Send(_stream, _packetSize) : Exit Do
                    Case 1 : Batch(msg, w)
                    Case 3 : Rpc(msg, w)
                    Case 14 : TransactionRequest(msg, w)
                    Case 6 : w.Done(&HFD, &H20, 0, 0)
                    Case Else
                        w.Error(50000, 16, "Unsupported TDS message " & type)
                        w.Done(&HFD, 2, 0, 0)
                End Select
                w.Send(_stream, _packetSize)
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If _pg IsNot Nothing Then _pg.Dispose()
            _client.Close()
        End Try
    End Sub

    ''' <summary>The payload of one message (all its packets), or Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream
        Dim head(7) As Byte
        Do
            If Not ReadFully(head) Then Return Nothing
            type = head(0)
            status = head(1)
            Dim body((CInt(head(2)) << 8 Or head(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (head(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Private Function ReadFully(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim r = _stream.Read(b, n, b.Length - n)
            If r <= 0 Then Return False
            n += r
        End While
        Return True
    End Function

    Private Sub PreLogin(w As TdsWriter)
        ' Options: version, encryption (2 = not supported, so SqlClient logs in unencrypted), instance, thread id, MARS.
        Dim opts = {New Byte() {0, 12, 0, 7, &HD0, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3, 0, 0, 0, 0}, New Byte() {4, 0}}
        Dim offset = opts.Length * 5 + 1
        For Each o In opts
            w.Byte(o(0)) : w.Byte(offset >> 8) : w.Byte(offset) : w.Byte(0) : w.Byte(o.Length - 1)
            offset += o.Length - 1
        Next
        w.Byte(&HFF)
        For Each o In opts
            w.Bytes(o.Skip(1).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' Only the packet size and the database are read from the login. The user name and password
    ''' are never checked, unlike SQL Server, which refuses a login whose credentials it cannot
    ''' authenticate.
    ''' </summary>
    Private Function Login(msg As Byte(), w As TdsWriter) As Boolean
        Dim size = BitConverter.ToInt32(msg, 8)
        _packetSize = If(size >= 512 AndAlso size <= 32767, size, 4096)
        Dim db = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Try
            Connect(db)
        Catch ex As Exception
            w.Error(4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed. ({1})", db, ex.Message))
            w.Done(&HFD, 2, 0, 0)
            Return False
        End Try
        w.EnvChange(1, If(db = "", "master", db), "master")
        w.EnvChangeBinary(7, TdsWriter.Collation, {})
        w.EnvChange(4, _packetSize.ToString(), "4096")
        ' The login acknowledgement always reports TDS 7.4 and one fixed server version, whatever
        ' PostgreSQL runs behind it, unlike SQL Server, which reports its own version.
        Dim ack As New TdsWriter
        ack.Byte(1)
        ack.Bytes({&H74, 0, 0, 4})
        ack.BVarChar("Microsoft SQL Server")
        ack.Bytes({12, 0, 7, &HD0})
        w.LengthToken(&HAD, ack)
        w.Done(&HFD, 0, 0, 0)
        Return True
    End Function

    Private Sub Connect(db As String)
        Dim cn As New NpgsqlConnection(PgConnectionString(_pgBase, PgDatabase(db)))
        cn.Open()
        If _pg IsNot Nothing Then _pg.Dispose()
        _pg = cn
    End Sub

    Private Sub Pg(sql As String)
        Using cmd As New NpgsqlCommand(sql, _pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Batch(msg As Byte(), w As TdsWriter)
        Dim skip = BitConverter.ToInt32(msg, 0)
        Dim sql = Encoding.Unicode.GetString(msg, skip, msg.Length - skip)
        Dim dml As Long
        If Execute(w, sql, New List(Of NpgsqlParameter), &HFD, dml) Then
            w.Done(&HFD, If(dml >= 0, &H10, 0), If(dml >= 0, &HC3, 0), Math.Max(dml, 0))
        Else
            w.Done(&HFD, 2, 0, 0)
        End If
    End Sub

    Private Sub Rpc(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg) With {.Pos = BitConverter.ToInt32(msg, 0)}
        Do While Not r.AtEnd
            Dim nameLength = r.UShort()
            Dim proc = If(nameLength = &HFFFF, If(r.UShort() = 10, "sp_executesql", "?"), r.Unicode(nameLength))
            r.UShort() ' option flags
            Dim prms As New List(Of NpgsqlParameter)
            Do While Not r.AtEnd AndAlso r.Data(r.Pos) < &HFE AndAlso r.Data(r.Pos) <> &H80
                prms.Add(ReadParam(r))
            Loop
            Dim more = Not r.AtEnd
            If more Then r.Pos += 1
            Dim sql As String
            If proc.ToLowerInvariant().EndsWith("sp_executesql") Then
                sql = CStr(prms(0).Value)
                prms = prms.Skip(2).ToList()
            Else
                For i = 0 To prms.Count - 1
                    If prms(i).ParameterName = "" Then prms(i).ParameterName = "__arg" & i
                Next
                sql = "EXEC " & proc & " " & String.Join(", ", prms.Select(Function(p) If(p.ParameterName.StartsWith("__arg"), "@" & p.ParameterName, "@" & p.ParameterName & "=@" & p.ParameterName)))
            End If
            Dim dml As Long
            Dim ok = Execute(w, sql, prms, &HFF, dml)
            If ok AndAlso dml >= 0 Then w.Done(&HFF, &H11, &HC3, dml)
            ' The return status is 0 on success and 1 on failure, never a value set by the
            ' procedure's RETURN statement, unlike SQL Server, which sends that value here.
            w.Byte(&H79) : w.Int(If(ok, 0, 1)) ' return status
            w.Done(&HFE, If(more, 1, 0) Or If(ok, 0, 2), &HE0, 0)
        Loop
    End Sub

    Private Sub TransactionRequest(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg) With {.Pos = BitConverter.ToInt32(msg, 0)}
        Dim request = r.UShort()
        Try
            Select Case request
                Case 5 ' begin
                    BeginTransaction(w, r.Byte())
                Case 7, 8 ' commit, rollback
                    Dim name = r.Unicode(r.Byte())
                    Dim flags = If(r.AtEnd, 0, r.Byte())
                    If request = 8 AndAlso name <> "" Then
                        Pg("ROLLBACK TO SAVEPOINT """ & name & """")
                    Else
                        Pg(If(request = 7, "COMMIT", "ROLLBACK"))
                        _inTx = False
                        w.EnvChangeBinary(If(request = 7, 9, 10), {}, BitConverter.GetBytes(_txId))
                        If (flags And 1) <> 0 Then BeginTransaction(w, r.Byte())
                    End If
                Case 9 ' save
                    Pg("SAVEPOINT """ & r.Unicode(r.Byte()) & """")
                Case Else
                    Throw New NotSupportedException("Distributed transactions are not supported by the SQL Server stand-in.")
            End Select
            w.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(w, ex)
            w.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Sub BeginTransaction(w As TdsWriter, isolation As Integer)
        Pg("BEGIN ISOLATION LEVEL " & If(isolation = 4, "SERIALIZABLE", If(isolation = 3 OrElse isolation = 5, "REPEATABLE READ", "READ COMMITTED")))
        _inTx = True
        _txId += 1
        w.EnvChangeBinary(8, BitConverter.GetBytes(_txId), {})
    End Sub

    ''' <summary>
    ''' Runs one statement text on PostgreSQL and writes its result sets; dml is the count of rows that its
    ''' INSERT, UPDATE and DELETE statements touched (-1 when it had none). On failure it writes the error.
    ''' Inside a transaction a failing statement is undone alone, as SQL Server does, through a savepoint.
    ''' </summary>
    Private Function Execute(w As TdsWriter, sql As String, prms As List(Of NpgsqlParameter), doneToken As Integer, ByRef dml As Long) As Boolean
        dml = -1
        Dim use = Regex.Match(sql, "^\s*USE\s+\[?([^\]\s;]+)\]?\s*;?\s*$", RegexOptions.IgnoreCase)
        If use.Success Then
            Try
                Connect(use.Groups(1).Value)
                ' The old value of this database change is sent empty, unlike SQL Server, which
                ' names the database being left.
                w.EnvChange(1, use.Groups(1).Value, "")
                Return True
            Catch ex As Exception
                WriteError(w, ex)
                Return False
            End Try
        End If
        Dim dynamicSql = TSql.EvaluateDynamic(sql, prms.ToDictionary(Function(p) "@" & p.ParameterName, Function(p) p.Value))
        If dynamicSql IsNot Nothing Then
            sql = dynamicSql
            prms = New List(Of NpgsqlParameter)
        End If
        ' BACKUP DATABASE [db] TO DISK = 'file' ... and RESTORE DATABASE [db] FROM DISK = 'file'.
        Dim backup = Regex.Match(sql, "^\s*(BACKUP|RESTORE)\s+DATABASE\s+\[?([^\]\s]+)\]?\s+(?:TO|FROM)\s+DISK\s*=\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
        If backup.Success Then
            Try
                BackupOrRestore(backup.Groups(1).Value.ToUpperInvariant() = "RESTORE", PgDatabase(backup.Groups(2).Value), backup.Groups(3).Value.Replace("''", "'"))
                Return True
            Catch ex As Exception
                WriteError(w, ex)
                Return False
            End Try
        End If
        ' A batch with variables: its statements run in turn, the variables handed on as parameters. DECLARE and SET
        ' give a variable its value, and EXEC proc ..., @v OUTPUT the first column of the procedure's result.
        Dim statements = TSql.DeclareBatch(sql)
        If statements IsNot Nothing Then
            Dim vars = prms.Select(Function(p) p.Clone()).ToList()
            For Each s In statements
                Dim assign = Regex.Match(s, "^\s*(?:DECLARE|SET)\s+@(\w+)[^=]*(?:=(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim output = Regex.Match(s, "@(\w+)\s+OUT(?:PUT)?\b", RegexOptions.IgnoreCase)
                If assign.Success OrElse output.Success Then
                    Dim value As Object = DBNull.Value
                    If Not assign.Success OrElse assign.Groups(2).Success Then
                        Try
                            Using cmd As New NpgsqlCommand(TSql.Rewrite(If(assign.Success, "SELECT " & assign.Groups(2).Value, s)), _pg)
                                For Each p In vars
                                    cmd.Parameters.Add(p.Clone())
                                Next
                                value = If(cmd.ExecuteScalar(), DBNull.Value)
                            End Using
                        Catch ex As Exception
                            WriteError(w, ex)
                            Return False
                        End Try
                    End If
                    Dim name = If(assign.Success, assign, output).Groups(1).Value.ToLowerInvariant()
                    vars.RemoveAll(Function(p) p.ParameterName = name)
                    vars.Add(New NpgsqlParameter(name, value))
                ElseIf Not Execute(w, s, vars, doneToken, dml) Then
                    Return False
                End If
            Next
            Return True
        End If
        ' IF ... ELSE: the first branch whose condition holds runs.
        Dim branches = TSql.IfBranches(sql)
        If branches IsNot Nothing Then
            For Each b In branches
                If b.Key IsNot Nothing Then
                    Dim holds As Boolean
                    Try
                        Using cmd As New NpgsqlCommand("SELECT CASE WHEN " & TSql.Rewrite(b.Key) & " THEN 1 ELSE 0 END", _pg)
                            For Each p In prms
                                cmd.Parameters.Add(p.Clone())
                            Next
                            holds = CInt(cmd.ExecuteScalar()) = 1
                        End Using
                    Catch ex As Exception
                        WriteError(w, ex)
                        Return False
                    End Try
                    If Not holds Then Continue For
                End If
                Return Execute(w, b.Value, prms, doneToken, dml)
            Next
            Return True
        End If
        ' PostgreSQL has no compatibility levels.
        If Regex.IsMatch(sql, "^\s*ALTER\s+DATABASE\s+\S+\s+SET\s+COMPATIBILITY_LEVEL\b", RegexOptions.IgnoreCase) Then Return True
        Dim pgSql = TSql.Rewrite(sql)
        pgSql = Regex.Replace(pgSql, "^(\s*DROP\s+DATABASE\s+\S+?)\s*;?\s*$", "$1 WITH (FORCE)", RegexOptions.IgnoreCase)
        Dim guard = _inTx AndAlso Not Regex.IsMatch(pgSql, "^\s*(CREATE|DROP|ALTER)\s+DATABASE\b", RegexOptions.IgnoreCase)
        If guard Then pgSql = "SAVEPOINT tds_statement;" & pgSql & vbLf & ";RELEASE SAVEPOINT tds_statement"
        For attempt = 1 To 2
            Try
                Dim results As New TdsWriter
                Using cmd As New NpgsqlCommand(pgSql, _pg)
                    For Each p In prms
                        cmd.Parameters.Add(p.Clone())
                    Next
                    Using reader = cmd.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then WriteResult(results, reader, doneToken)
                        Loop While reader.NextResult()
                    End Using
                    For Each st In cmd.Statements
                        If st.StatementType = StatementType.Insert OrElse st.StatementType = StatementType.Update OrElse st.StatementType = StatementType.Delete Then
                            dml = Math.Max(dml, 0) + CLng(st.Rows)
                        End If
                    Next
                End Using
                w.Append(results)
                Return True
            Catch ex As Exception
                If guard AndAlso _pg.FullState = Data.ConnectionState.Open Then Pg("ROLLBACK TO SAVEPOINT tds_statement; RELEASE SAVEPOINT tds_statement")
                ' A parameter sent as a string whose type PostgreSQL cannot infer from its place is taken as text.
                If attempt = 1 AndAlso TypeOf ex Is PostgresException AndAlso CType(ex, PostgresException).SqlState = "42P18" Then
                    For Each p In prms.Where(Function(x) x.NpgsqlDbType = NpgsqlDbType.Unknown)
                        p.NpgsqlDbType = NpgsqlDbType.Text
                    Next
                    Continue For
                End If
                WriteError(w, ex)
                Return False
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' BACKUP DATABASE writes a copy of the database into the file with PostgreSQL's pg_dump; RESTORE DATABASE makes
    ''' the database anew from the file with pg_restore. SQL Server's path may take backslashes.
    ''' </summary>
    Private Sub BackupOrRestore(restore As Boolean, db As String, file As String)
        file = file.Replace("\"c, "/"c)
        Dim cs As New NpgsqlConnectionStringBuilder(_pgBase)
        Dim target = String.Format("-h {0} -p {1} -U {2} -d ""{3}"" ", cs.Host, cs.Port, cs.Username, db)
        If Not restore Then
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            Tool("pg_dump", target & "-Fc -f """ & file & """")
            Return
        End If
        ' As SQL Server, this fails while others use the database. The new database has the objects of Compat.sql,
        ' which the file holds too: they go first.
        Pg("DROP DATABASE """ & db & """")
        Pg("CREATE DATABASE """ & db & """")
        Tool("pg_restore", target & "--clean --if-exists --exit-on-error """ & file & """")
    End Sub

    Private Shared Sub Tool(name As String, args As String)
        Using p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardError = True})
            Dim errors = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(name & ": " & errors.Trim())
        End Using
    End Sub

    ''' <summary>PostgreSQL's error as the SQL Server error that the program's DatabaseException maps.</summary>
    Private Sub WriteError(w As TdsWriter, ex As Exception)
        ' Every error goes out with severity 16, even numbers such as 1205 that SQL Server raises
        ' at a different severity. Its text is a short SQL Server message followed by PostgreSQL's
        ' own message rather than SQL Server's full wording. Any state not listed keeps number
        ' 50000.
        Dim pe = TryCast(ex, PostgresException)
        If pe Is Nothing Then
            w.Error(50000, 16, ex.Message)
            Return
        End If
        Dim number As Integer
        Dim text As String
        Select Case pe.SqlState
            Case "23505"
                number = 2627
                text = String.Format("Violation of UNIQUE KEY constraint '{0}'. Cannot insert duplicate key in object 'dbo.{1}'.", pe.ConstraintName, pe.TableName)
            Case "23503", "23514"
                number = 547
                text = String.Format("The statement conflicted with the constraint ""{0}"". The conflict occurred in table ""dbo.{1}"".", pe.ConstraintName, pe.TableName)
            Case "23502"
                number = 515
                text = String.Format("Cannot insert the value NULL into column '{0}', table '{1}'; column does not allow nulls.", pe.ColumnName, pe.TableName)
            Case "40P01", "40001"
                number = 1205
                text = "Transaction was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction."
            Case "3D000"
                number = 911
                text = "Database does not exist."
            Case "42P01"
                number = 208
                text = "Invalid object name."
            Case "42703"
                number = 207
                text = "Invalid column name."
            Case "42883"
                number = If(pe.MessageText.StartsWith("function"), 2812, 402)
                text = If(number = 2812, "Could not find stored procedure.", "The data types are incompatible.")
            Case "42P07", "42710", "42723"
                number = 2714
                text = "There is already an object with that name in the database."
            Case "42701"
                number = 2705
                text = "Column names in each table must be unique."
            Case "42P04"
                number = 1801
                text = "Database already exists."
            Case "22012"
                number = 8134
                text = "Divide by zero error encountered."
            Case "42601"
                number = 102
                text = "Incorrect syntax."
            Case Else
                number = 50000
                text = ""
        End Select
        w.Error(number, 16, (text & " (PostgreSQL " & pe.SqlState & ": " & pe.MessageText & ")").Trim())
    End Sub

    Private Shared Function KindOf(r As NpgsqlDataReader, i As Integer) As Kind
        If r.GetDataTypeName(i) = "date" Then Return Kind.DateOnly
        Dim t As Type = Nothing
        Try
            t = r.GetFieldType(i)
        Catch
        End Try
        If t Is GetType(Short) Then Return Kind.Int2
        If t Is GetType(Integer) Then Return Kind.Int4
        If t Is GetType(Long) Then Return Kind.Int8
        If t Is GetType(Boolean) Then Return Kind.Bit
        If t Is GetType(Single) Then Return Kind.Real
        If t Is GetType(Double) Then Return Kind.Float
        If t Is GetType(Decimal) Then Return Kind.Dec
        If t Is GetType(Guid) Then Return Kind.Uuid
        If t Is GetType(Date) Then Return Kind.Stamp
        If t Is GetType(Byte()) Then Return Kind.Bin
        Return Kind.Text
    End Function

    Private Shared Sub WriteResult(w As TdsWriter, r As NpgsqlDataReader, doneToken As Integer)
        Dim n = r.FieldCount
        ' A function that returns nothing (a procedure's stand-in) gives a void column: no result set.
        If Enumerable.Range(0, n).All(Function(i) r.GetDataTypeName(i) = "void") Then
            While r.Read() : End While
            Return
        End If
        Dim kinds = Enumerable.Range(0, n).Select(Function(i) KindOf(r, i)).ToArray()
        Dim rows As New List(Of Object())
        While r.Read()
            Dim values(n - 1) As Object
            For i = 0 To n - 1
                If r.IsDBNull(i) Then Continue For
                Dim v = r.GetValue(i)
                values(i) = If(kinds(i) = Kind.Text AndAlso Not TypeOf v Is String, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), v)
            Next
            rows.Add(values)
        End While
        ' A numeric column gets the largest scale among its values.
        Dim scales = Enumerable.Range(0, n).Select(Function(i) If(kinds(i) <> Kind.Dec, 0, rows.Select(Function(row) If(row(i) Is Nothing, 0, (Decimal.GetBits(CDec(row(i)))(3) >> 16) And &HFF)).DefaultIfEmpty(0).Max())).ToArray()

        w.Byte(&H81)
        w.UShort(n)
        For i = 0 To n - 1
            ' Every column is described with user type 0 and as nullable, whatever its definition,
            ' unlike SQL Server, which reports the column's declared nullability.
            w.Int(0)
            w.UShort(1) ' nullable
            Select Case kinds(i)
                Case Kind.Int2 : w.Byte(&H26) : w.Byte(2)
                Case Kind.Int4 : w.Byte(&H26) : w.Byte(4)
                Case Kind.Int8 : w.Byte(&H26) : w.Byte(8)
                Case Kind.Bit : w.Byte(&H68) : w.Byte(1)
                Case Kind.Real : w.Byte(&H6D) : w.Byte(4)
                Case Kind.Float : w.Byte(&H6D) : w.Byte(8)
                ' Precision is always 38, unlike SQL Server, which reports the declared precision
                ' and scale of the column.
                Case Kind.Dec : w.Byte(&H6A) : w.Byte(17) : w.Byte(38) : w.Byte(scales(i))
                Case Kind.Uuid : w.Byte(&H24) : w.Byte(16)
                Case Kind.Stamp : w.Byte(&H2A) : w.Byte(7) ' datetime2(7): the value comes back exactly as stored
                Case Kind.DateOnly : w.Byte(&H28)
                Case Kind.Bin : w.Byte(&HA5) : w.UShort(&HFFFF)
                ' Character columns are always sent as nvarchar(max) with the one collation, and
                ' binary columns as varbinary(max), whatever their declared type and length. SQL
                ' Server reports the declared length instead.
                Case Kind.Text : w.Byte(&HE7) : w.UShort(&HFFFF) : w.Bytes(TdsWriter.Collation)
            End Select
            w.BVarChar(r.GetName(i))
        Next
        For Each row In rows
            w.Byte(&HD1)
            For i = 0 To n - 1
                WriteValue(w, kinds(i), row(i), scales(i))
            Next
        Next
        w.Done(doneToken, &H11, &HC1, rows.Count)
    End Sub

    Private Shared Sub WriteValue(w As TdsWriter, k As Kind, v As Object, scale As Integer)
        If v Is Nothing Then
            If k = Kind.Bin OrElse k = Kind.Text Then w.Plp(Nothing) Else w.Byte(0)
            Return
        End If
        Select Case k
            Case Kind.Int2 : w.Byte(2) : w.Bytes(BitConverter.GetBytes(CShort(v)))
            Case Kind.Int4 : w.Byte(4) : w.Int(CInt(v))
            Case Kind.Int8 : w.Byte(8) : w.Long(CLng(v))
            Case Kind.Bit : w.Byte(1) : w.Byte(If(CBool(v), 1, 0))
            Case Kind.Real : w.Byte(4) : w.Bytes(BitConverter.GetBytes(CSng(v)))
            Case Kind.Float : w.Byte(8) : w.Bytes(BitConverter.GetBytes(CDbl(v)))
            Case Kind.Dec
                Dim d As New SqlDecimal(CDec(v))
                w.Byte(17) : w.Bytes(TdsWriter.DecimalBytes(SqlDecimal.AdjustScale(d, scale - d.Scale, False)))
            Case Kind.Uuid : w.Byte(16) : w.Bytes(CType(v, Guid).ToByteArray())
            Case Kind.Stamp
                Dim d = CDate(v)
                w.Byte(8)
                w.Bytes(BitConverter.GetBytes(d.TimeOfDay.Ticks).Take(5).ToArray())
                w.Bytes(BitConverter.GetBytes(CInt((d.Date - Date.MinValue).TotalDays)).Take(3).ToArray())
            Case Kind.DateOnly
                w.Byte(3) : w.Bytes(BitConverter.GetBytes(CInt((CDate(v).Date - Date.MinValue).TotalDays)).Take(3).ToArray())
            Case Kind.Bin : w.Plp(CType(v, Byte()))
            Case Kind.Text : w.Plp(Encoding.Unicode.GetBytes(CStr(v)))
        End Select
    End Sub

    ''' <summary>One RPC parameter: its name, status, TYPE_INFO and value, as a PostgreSQL parameter of the same type.</summary>
    Private Shared Function ReadParam(r As TdsReader) As NpgsqlParameter
        Dim name = r.Unicode(r.Byte())
        r.Byte() ' status (output parameters are not returned)
        Dim p As New NpgsqlParameter With {.ParameterName = name.TrimStart("@"c).ToLowerInvariant()}
        Dim type = r.Byte()
        Dim v As Object = Nothing
        Dim db As NpgsqlDbType
        Select Case type
            Case &H30, &H32, &H34, &H38, &H7F, &H3B, &H3E, &H3D, &H3A, &H3C, &H7A, &H1F ' fixed length
                Dim size = If(type = &H1F, 0, If(type = &H30 OrElse type = &H32, 1, If(type = &H34, 2, If(type = &H38 OrElse type = &H3B OrElse type = &H3A OrElse type = &H7A, 4, 8))))
                Dim mapped = If(type = &H32, &H68, If(type = &H3B OrElse type = &H3E, &H6D, If(type = &H3D OrElse type = &H3A, &H6F, If(type = &H3C OrElse type = &H7A, &H6E, &H26))))
                v = FixedValue(r, mapped, size, db)
                If type = &H1F Then v = Nothing : db = NpgsqlDbType.Unknown
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim max = r.Byte()
                Dim size = r.Byte()
                ' A NULL (size 0) carries no value bytes.
                v = FixedValue(r, type, size, db)
            Case &H6A, &H6C
                r.Byte()
                Dim precision = r.Byte(), scale = r.Byte()
                Dim size = r.Byte()
                db = NpgsqlDbType.Numeric
                If size > 0 Then
                    Dim positive = r.Byte() = 1
                    Dim mag(15) As Byte
                    Array.Copy(r.Bytes(size - 1), mag, size - 1)
                    v = New SqlDecimal(precision, scale, positive, Enumerable.Range(0, 4).Select(Function(i) BitConverter.ToInt32(mag, i * 4)).ToArray()).Value
                End If
            Case &H28, &H29, &H2A, &H2B ' date, time, datetime2, datetimeoffset
                Dim scale = If(type = &H28, 0, r.Byte())
                Dim size = r.Byte()
                db = If(type = &H28, NpgsqlDbType.Date, If(type = &H29, NpgsqlDbType.Time, If(type = &H2B, NpgsqlDbType.TimestampTz, NpgsqlDbType.Timestamp)))
                If size > 0 Then
                    Dim timeSize = If(type = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                    Dim time = TimeSpan.FromTicks(r.UIntN(timeSize) * CLng(10 ^ (7 - scale)))
                    If type = &H29 Then
                        v = time
                    Else
                        Dim d = Date.MinValue.AddDays(r.UIntN(3)).Add(time)
                        If type = &H2B Then
                            r.UShort()
                            v = New DateTimeOffset(d, TimeSpan.Zero)
                        Else
                            v = d
                        End If
                    End If
                End If
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' (n)varchar, (n)char, varbinary, binary
                Dim max = r.UShort()
                Dim binary = type = &HA5 OrElse type = &HAD
                If Not binary Then r.Bytes(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    b = r.Plp()
                Else
                    Dim size = r.UShort()
                    b = If(size = &HFFFF, Nothing, r.Bytes(size))
                End If
                db = If(binary, NpgsqlDbType.Bytea, NpgsqlDbType.Unknown)
                If b IsNot Nothing Then v = If(binary, CObj(b), If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(b), Encoding.GetEncoding(1252).GetString(b)))
            Case &H63, &H23, &H22 ' ntext, text, image
                r.Int()
                If type <> &H22 Then r.Bytes(5)
                Dim size = r.Int()
                db = If(type = &H22, NpgsqlDbType.Bytea, NpgsqlDbType.Unknown)
                If size >= 0 Then
                    Dim b = r.Bytes(size)
                    v = If(type = &H22, CObj(b), If(type = &H63, Encoding.Unicode.GetString(b), Encoding.GetEncoding(1252).GetString(b)))
                End If
            Case &HF1 ' xml
                If r.Byte() = 1 Then
                    r.Unicode(r.Byte()) : r.Unicode(r.Byte()) : r.Unicode(r.UShort())
                End If
                Dim b = r.Plp()
                db = NpgsqlDbType.Unknown
                If b IsNot Nothing Then v = Encoding.Unicode.GetString(b).TrimStart(ChrW(&HFEFF))
            Case Else
                Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type " & type)
        End Select
        p.NpgsqlDbType = db
        p.Value = If(v, DBNull.Value)
        Return p
    End Function

    ''' <summary>A value of a fixed-size type (as its nullable TDS type) of the given size.</summary>
    Private Shared Function FixedValue(r As TdsReader, type As Integer, size As Integer, ByRef db As NpgsqlDbType) As Object
        Select Case type
            Case &H26
                db = If(size <= 2, NpgsqlDbType.Smallint, If(size = 4, NpgsqlDbType.Integer, NpgsqlDbType.Bigint))
                If size = 0 Then Return Nothing
                Return If(size = 1, CObj(CShort(r.Byte())), If(size = 2, CObj(BitConverter.ToInt16(r.Bytes(2), 0)), If(size = 4, CObj(r.Int()), CObj(r.Long()))))
            Case &H68
                db = NpgsqlDbType.Boolean
                Return If(size = 0, Nothing, CObj(r.Byte() <> 0))
            Case &H6D
                db = If(size = 4, NpgsqlDbType.Real, NpgsqlDbType.Double)
                Return If(size = 0, Nothing, If(size = 4, CObj(BitConverter.ToSingle(r.Bytes(4), 0)), CObj(BitConverter.ToDouble(r.Bytes(8), 0))))
            Case &H6E
                db = NpgsqlDbType.Numeric
                If size = 0 Then Return Nothing
                If size = 4 Then Return r.Int() / 10000D
                Dim hi = CLng(r.Int()), lo = CLng(CUInt(r.UIntN(4)))
                Return ((hi << 32) Or lo) / 10000D
            Case &H6F
                db = NpgsqlDbType.Timestamp
                If size = 0 Then Return Nothing
                If size = 4 Then Return #1/1/1900#.AddDays(r.UShort()).AddMinutes(r.UShort())
                Dim days = r.Int()
                Return #1/1/1900#.AddDays(days).AddMilliseconds(Math.Round(r.UIntN(4) / 0.3))
            Case Else ' &H24
                db = NpgsqlDbType.Uuid
                Return If(size = 0, Nothing, CObj(New Guid(r.Bytes(16))))
        End Select
    End Function

End Class
