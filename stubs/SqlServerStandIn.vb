' SQL Server stand-in: serves the database CalralorWeigher to SqlClient over TDS on a loopback
' port. SQLite (Microsoft.Data.Sqlite) holds the data; the T-SQL forms that the schema and
' Logger.vb use are translated to SQLite: batches of statements without semicolons, declare and
' select @v=..., top N, getdate(), @@identity, exec of the schema's procedures, delete t from ... join.
' Datetime columns hold one text form, 'yyyy-MM-dd HH:mm:ss.fff' in steps of 1/300 s.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Serves every TDS client from one shared SQLite connection. Serve reads each whole message and
''' answers the login steps itself. It passes a batch or an RPC to Answer, which runs it through
''' SplitStatements and RunStatement under Gate. So unlike SQL Server, which runs sessions side by
''' side, only one batch from any client runs at a time.
''' </summary>
Module SqlServerStandIn
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly Gate As New Object
    Private db As SqliteConnection
    ''' <summary>Procedure name -> (parameter names and types, body).</summary>
    Private ReadOnly Procs As New Dictionary(Of String, Tuple(Of List(Of String()), String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>What one statement gives back: rows with column names and types, or a count.</summary>
    Private Class Outcome
        Public Names As String(), Types As String(), Rows As List(Of Object()), Count As Integer
    End Class

    Sub Run(port As Integer, schemaFile As String, dbFile As String)
        Dim fresh As Boolean = dbFile Is Nothing OrElse Not File.Exists(dbFile)
        If dbFile Is Nothing Then
            dbFile = Path.Combine(Path.GetTempPath(), "CalralorWeigher-" & Environment.ProcessId & ".db")
            File.Delete(dbFile)
        End If
        db = New SqliteConnection("Data Source=" & dbFile)
        db.Open()
        db.CreateFunction("getdate", Function() DtNorm(DateTime.Now))
        db.CreateFunction("dtnorm", Function(v As Object) DtNorm(v))
        LoadSchema(File.ReadAllText(schemaFile), fresh)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & port & ", database " & dbFile)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ''' <summary>Creates the schema's tables (fresh database only) and keeps its procedures.</summary>
    Private Sub LoadSchema(text As String, fresh As Boolean)
        For Each batch As String In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            batch = Regex.Replace(batch, "--[^\n]*", "")
            Dim proc As Match = Regex.Match(batch, "^\s*create\s+procedure\s+(\w+)(.*?)\bas\b(.*)$", Opts)
            Dim table As Match = Regex.Match(batch, "^\s*create\s+table\s+(\w+)\s*\((.*)\)\s*$", Opts)
            If proc.Success Then
                Dim params As New List(Of String())
                ' Only the name and type of each parameter are kept. A default value or OUTPUT
                ' written after the type is dropped, so unlike SQL Server every parameter must be
                ' supplied and no value is passed back.
                For Each p As Match In Regex.Matches(proc.Groups(2).Value, "@(\w+)\s+(\w+(?:\(\d+(?:,\d+)?\))?)")
                    params.Add({p.Groups(1).Value, p.Groups(2).Value.ToLowerInvariant()})
                Next
                Procs(proc.Groups(1).Value) = Tuple.Create(params, proc.Groups(3).Value)
            ElseIf table.Success And fresh Then
                Dim name As String = table.Groups(1).Value
                ' SQLite keeps the declared type as written, so decimal(18,3) is kept as decimal_18_3
                ' to carry its scale to the result columns.
                Dim body As String = Regex.Replace(table.Groups(2).Value, "\bint\s+identity\s*\(\s*\d+\s*,\s*\d+\s*\)\s+primary\s+key", "integer primary key autoincrement", Opts)
                body = Regex.Replace(body, "\bdecimal\s*\((\d+)\s*,\s*(\d+)\)", "decimal_$1_$2", Opts)
                Exec("create table " & name & " (" & body & ")")
                Dim sets As String = String.Join(",", From c As Match In Regex.Matches(body, "(\w+)\s+datetime\b", Opts)
                                                      Select c.Groups(1).Value & "=dtnorm(" & c.Groups(1).Value & ")")
                If sets <> "" Then
                    For Each evt As String In {"insert", "update"}
                        Exec("create trigger " & name & "_" & evt & "_datetime after " & evt & " on " & name &
                             " begin update " & name & " set " & sets & " where rowid=new.rowid; end")
                    Next
                End If
            End If
        Next
    End Sub

    Private Sub Exec(sql As String)
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A datetime in the one stored form, rounded to SQL Server's 1/300 s.</summary>
    Function DtNorm(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim d As DateTime
        If TypeOf v Is DateTime Then
            d = v
        ElseIf Not DateTime.TryParse(CStr(v), Inv, DateTimeStyles.AllowWhiteSpaces, d) Then
            Throw New FormatException("Conversion failed when converting date and/or time from character string.")
        End If
        Dim steps As Double = Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)
        Return d.Date.AddTicks(CLng(steps * 100000 / 3)).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    ' ---- T-SQL ----

    ''' <summary>Splits a batch where a statement keyword stands outside parentheses and strings;
    ''' the first select after an insert belongs to it.</summary>
    Private Function SplitStatements(sql As String) As List(Of String)
        Dim list As New List(Of String)
        Dim start As Integer = 0, depth As Integer = 0, kind As String = "", insertSelect As Boolean = False
        Dim i As Integer = 0
        Do While i < sql.Length
            Dim c As Char = sql(i)
            If c = "'"c Then
                Do
                    i = sql.IndexOf("'"c, i + 1)
                    If i < 0 Then i = sql.Length - 1 : Exit Do
                    If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then i += 1 Else Exit Do
                Loop
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf Char.IsLetter(c) AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse "_@#".Contains(sql(i - 1)))) Then
                Dim word As String = Regex.Match(sql.Substring(i), "^\w+").Value.ToLowerInvariant()
                Dim split As Boolean = False
                If depth = 0 Then
                    Select Case word
                        Case "select"
                            If kind = "insert" AndAlso Not insertSelect Then insertSelect = True Else split = True
                        Case "insert", "update", "delete", "declare", "exec", "execute"
                            split = True
                    End Select
                End If
                If split Then
                    If sql.Substring(start, i - start).Trim() <> "" Then list.Add(sql.Substring(start, i - start))
                    start = i
                    kind = word
                    insertSelect = False
                End If
                i += word.Length - 1
            End If
            i += 1
        Loop
        If sql.Substring(start).Trim() <> "" Then list.Add(sql.Substring(start))
        Return list
    End Function

    Private Sub RunBatch(sql As String, vars As Dictionary(Of String, Object), outcomes As List(Of Outcome))
        For Each stmt As String In SplitStatements(sql)
            RunStatement(stmt, vars, outcomes)
        Next
    End Sub

    Private Sub RunStatement(stmt As String, vars As Dictionary(Of String, Object), outcomes As List(Of Outcome))
        Dim m As Match = Regex.Match(stmt, "^\s*declare\s+@(\w+)", Opts)
        If m.Success Then
            ' An initial value, as in declare @x int = 5, is ignored and the variable starts as
            ' NULL, where SQL Server assigns it. In declare @a int, @b int only @a is declared.
            vars(m.Groups(1).Value) = DBNull.Value
            Return
        End If
        m = Regex.Match(stmt, "^\s*exec(?:ute)?\s+(\w+)\s*(.*?)\s*$", Opts)
        If m.Success Then
            RunProcedure(m.Groups(1).Value, m.Groups(2).Value, vars, outcomes)
            Return
        End If
        m = Regex.Match(stmt, "^\s*delete\s+\w+\s+from\s+(\w+)\s+(.*)$", Opts)
        If m.Success Then
            Dim aliasName As String = Regex.Match(m.Groups(2).Value, "^\w+").Value
            If aliasName = "" OrElse Regex.IsMatch(aliasName, "^(left|right|inner|cross|join|where)$", Opts) Then aliasName = m.Groups(1).Value
            stmt = "delete from " & m.Groups(1).Value & " where rowid in (select " & aliasName & ".rowid from " & m.Groups(1).Value & " " & m.Groups(2).Value & ")"
        End If
        ' Only top followed by a bare number is rewritten. Top (N) reaches SQLite unchanged,
        ' although SQL Server accepts it.
        m = Regex.Match(stmt, "^\s*select\s+top\s+(\d+)\s+(.*)$", Opts)
        If m.Success Then stmt = "select " & m.Groups(2).Value & " limit " & m.Groups(1).Value
        ' Only the first variable is assigned. In select @a=x, @b=y the rest stays in the select
        ' list as a comparison, so @b is not set, unlike SQL Server.
        Dim assign As Match = Regex.Match(stmt, "^\s*select\s+@(\w+)\s*=\s*(.*)$", Opts)
        If assign.Success Then stmt = "select " & assign.Groups(2).Value
        stmt = Regex.Replace(stmt, "@@identity\b", "last_insert_rowid()", Opts)

        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = stmt
            For Each name As String In (From p As Match In Regex.Matches(stmt, "@(\w+)") Select p.Groups(1).Value).Distinct(StringComparer.OrdinalIgnoreCase)
                If Not vars.ContainsKey(name) Then Throw New ArgumentException("Must declare the scalar variable ""@" & name & """.")
                cmd.Parameters.AddWithValue("@" & name, vars(name))
            Next
            Using r As SqliteDataReader = cmd.ExecuteReader()
                Dim o As New Outcome
                If r.FieldCount = 0 Then
                    o.Count = r.RecordsAffected
                    outcomes.Add(o)
                    Return
                End If
                o.Names = New String(r.FieldCount - 1) {}
                o.Types = New String(r.FieldCount - 1) {}
                o.Rows = New List(Of Object())
                Dim declared As New List(Of String)
                For i As Integer = 0 To r.FieldCount - 1
                    o.Names(i) = r.GetName(i)
                Next
                Do While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    If o.Rows.Count = 0 Then
                        For i As Integer = 0 To r.FieldCount - 1
                            declared.Add(r.GetDataTypeName(i))
                        Next
                    End If
                    o.Rows.Add(row)
                Loop
                For i As Integer = 0 To r.FieldCount - 1
                    o.Types(i) = ColumnType(If(declared.Count > 0, declared(i), r.GetDataTypeName(i)))
                Next
                o.Count = o.Rows.Count
                If assign.Success Then
                    If o.Rows.Count > 0 Then vars(assign.Groups(1).Value) = o.Rows(o.Rows.Count - 1)(0)
                    o.Rows = Nothing
                End If
                outcomes.Add(o)
            End Using
        End Using
    End Sub

    ''' <summary>The TDS type a result column is sent as: the schema's type, or for an expression
    ''' the kind of value SQLite gives.</summary>
    Private Function ColumnType(declared As String) As String
        declared = declared.ToLowerInvariant()
        If declared = "int" OrElse declared = "datetime" OrElse declared.StartsWith("decimal") Then Return declared
        If declared.Contains("int") Then Return "bigint"
        If declared = "real" OrElse declared = "float" Then Return "float"
        Return "nvarchar"
    End Function

    ''' <summary>exec NAME arg, ...: positional arguments converted to the declared types.</summary>
    Private Sub RunProcedure(name As String, argText As String, vars As Dictionary(Of String, Object), outcomes As List(Of Outcome))
        If Not Procs.ContainsKey(name) Then Throw New ArgumentException("Could not find stored procedure '" & name & "'.")
        Dim params As List(Of String()) = Procs(name).Item1
        ' Arguments match parameters by position only. A named argument such as @p=1 is looked up
        ' as a variable called p=1 and fails as undeclared, where SQL Server binds it by name.
        Dim args As String() = If(argText = "", New String() {}, Regex.Split(argText, ",(?=(?:[^']*'[^']*')*[^']*$)"))
        If args.Length > params.Count Then Throw New ArgumentException("Procedure or function " & name & " has too many arguments specified.")
        Dim locals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To params.Count - 1
            If i >= args.Length Then Throw New ArgumentException("Procedure or function '" & name & "' expects parameter '@" & params(i)(0) & "', which was not supplied.")
            Dim arg As String = args(i).Trim()
            Dim value As Object
            If arg.StartsWith("@") Then
                If Not vars.ContainsKey(arg.Substring(1)) Then Throw New ArgumentException("Must declare the scalar variable """ & arg & """.")
                value = vars(arg.Substring(1))
            ElseIf arg.StartsWith("'") Then
                value = arg.Substring(1, arg.Length - 2).Replace("''", "'")
            ElseIf arg.ToLowerInvariant() = "null" Then
                value = DBNull.Value
            Else
                value = arg
            End If
            locals(params(i)(0)) = ConvertTo(value, params(i)(1))
        Next
        RunBatch(Procs(name).Item2, locals, outcomes)
    End Sub

    Private Function ConvertTo(value As Object, type As String) As Object
        If TypeOf value Is DBNull Then Return value
        Dim text As String = Convert.ToString(value, Inv).Trim()
        Dim number As Decimal
        If type = "datetime" Then Return DtNorm(value)
        If type.Contains("int") OrElse type.StartsWith("decimal") OrElse type = "float" Then
            If Not Decimal.TryParse(text, NumberStyles.Float, Inv, number) OrElse (type.Contains("int") AndAlso number <> Decimal.Truncate(number)) Then
                Throw New FormatException("Error converting data type nvarchar to " & type & ".")
            End If
            If type.Contains("int") Then Return CLng(number)
            Return CDbl(number)
        End If
        Return text
    End Function

    ' ---- TDS ----

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 : WritePrelogin(w)
                        Case &H10 : WriteLoginAck(w)
                        Case &H1
                            Dim headers As Integer = BitConverter.ToInt32(message, 0)
                            Answer(w, Encoding.Unicode.GetString(message, headers, message.Length - headers),
                                   New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
                        Case &H3 : AnswerRpc(w, message)
                        Case Else : WriteDone(w, &HFD, 0, 0)
                    End Select
                    SendMessage(stream, reply.ToArray())
                Loop
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>One whole message (its packets joined), or Nothing when the client has gone.</summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = ReadExactly(stream, (header(2) * 256 + header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        Loop
        Return buffer
    End Function

    Private Sub SendMessage(stream As Stream, payload As Byte())
        Dim offset As Integer = 0, packet As Byte = 1
        Do
            Dim size As Integer = Math.Min(4096 - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            stream.Write({4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packet, 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packet = CByte((packet + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub WritePrelogin(w As BinaryWriter)
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; offsets after 5 entries and 0xFF.
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.Write({CByte(i), CByte(offset >> 8), CByte(offset And 255), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o As Byte() In options
            w.Write(o)
        Next
    End Sub

    Private Sub WriteLoginAck(w As BinaryWriter)
        ' Every login succeeds with database CalralorWeigher. The user, password and database in
        ' the login message are never read, unlike SQL Server.
        WriteEnvChange(w, 1, BVarchar("CalralorWeigher"), BVarchar("master"))
        WriteEnvChange(w, 7, New Byte() {5, 9, 4, 208, 0, 52}, New Byte() {0})
        WriteEnvChange(w, 4, BVarchar("4096"), BVarchar("4096"))
        Dim program As Byte() = BVarchar("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + program.Length + 4))
        w.Write({1, &H74, 0, 0, 4})
        w.Write(program)
        w.Write({15, 0, 7, 208})
        WriteDone(w, &HFD, 0, 0)
    End Sub

    Private Sub WriteEnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Function BVarchar(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    ''' <summary>sp_executesql: statement, declarations, then the named values.</summary>
    Private Sub AnswerRpc(w As BinaryWriter, message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength As UShort = r.ReadUInt16()
        ' The procedure name or id is skipped, so every RPC runs as sp_executesql with its first
        ' value as the text. SQL Server would run the procedure named, as for a command of type
        ' StoredProcedure.
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
            r.ReadByte()
            Dim value As Object = ReadValue(r)
            If values.Count >= 2 Then vars(name) = value
            values.Add(value)
        Loop
        Answer(w, CStr(values(0)), vars, True)
    End Sub

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7 ' NVARCHAR
                Dim max As UShort = r.ReadUInt16()
                r.ReadBytes(5)
                If max = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim text As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        text.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    Return Encoding.Unicode.GetString(text.ToArray())
                End If
                Dim length As UShort = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            Case &H63 ' NTEXT
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length As Integer = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
        End Select
        r.ReadByte()
        Dim scale As Byte = 0
        If type = &H6A OrElse type = &H6C Then
            r.ReadByte()
            scale = r.ReadByte()
        End If
        Dim size As Byte = r.ReadByte()
        If size = 0 Then Return DBNull.Value
        Select Case type
            Case &H26 ' INTN
                Select Case size
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6F ' DATETIMN
                Dim days As Integer = r.ReadInt32()
                Dim ticks As UInteger = r.ReadUInt32()
                Return DtNorm(New DateTime(1900, 1, 1).AddDays(days).AddTicks(CLng(ticks) * 100000 \ 3))
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As Byte() = r.ReadBytes(size - 1).Concat(New Byte(11) {}).ToArray()
                Return CDbl(New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale))
        End Select
        ' A parameter of another type, such as bit or varbinary, throws here outside Answer's
        ' error handling. Serve's catch then closes the connection, where SQL Server accepts such
        ' parameters.
        Throw New NotSupportedException("TDS type " & type)
    End Function

    ''' <summary>Runs a batch, one database call at a time, and writes its result sets and DONE
    ''' tokens, or the error that stopped it.</summary>
    Private Sub Answer(w As BinaryWriter, sql As String, vars As Dictionary(Of String, Object), rpc As Boolean)
        Dim outcomes As New List(Of Outcome)
        Dim failure As String = Nothing
        SyncLock Gate
            Try
                RunBatch(sql, vars, outcomes)
            Catch ex As Exception
                failure = ex.Message
            End Try
        End SyncLock
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        For i As Integer = 0 To outcomes.Count - 1
            Dim o As Outcome = outcomes(i)
            If o.Rows IsNot Nothing Then WriteRows(w, o)
            Dim more As Boolean = rpc OrElse failure IsNot Nothing OrElse i < outcomes.Count - 1
            WriteDone(w, doneToken, &H10 Or If(more, 1, 0), o.Count)
        Next
        If failure IsNot Nothing Then
            Dim body As New MemoryStream
            Dim b As New BinaryWriter(body)
            ' Every failure goes out as number 50000, state 1, class 16. SqlException.Number is
            ' therefore 50000 whatever failed, not SQL Server's own number for that error.
            b.Write(50000)
            b.Write(CByte(1))
            b.Write(CByte(16))
            b.Write(CUShort(failure.Length))
            b.Write(Encoding.Unicode.GetBytes(failure))
            b.Write(BVarchar("SQL Server stand-in"))
            b.Write(CByte(0))
            b.Write(1)
            w.Write(CByte(&HAA))
            w.Write(CUShort(body.Length))
            w.Write(body.ToArray())
        End If
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            WriteDone(w, &HFE, If(failure Is Nothing, 0, 2), 0)
        ElseIf failure IsNot Nothing OrElse outcomes.Count = 0 Then
            WriteDone(w, &HFD, If(failure Is Nothing, 0, 2), 0)
        End If
    End Sub

    Private Sub WriteRows(w As BinaryWriter, o As Outcome)
        w.Write(CByte(&H81))
        w.Write(CUShort(o.Names.Length))
        For i As Integer = 0 To o.Names.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case o.Types(i)
                Case "int" : w.Write({&H26, 4})
                Case "bigint" : w.Write({&H26, 8})
                Case "float" : w.Write({&H6D, 8})
                Case "datetime" : w.Write({&H6F, 8})
                Case "nvarchar"
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write({9, 4, 208, 0, 52})
                Case Else ' decimal_p_s
                    Dim ps As String() = o.Types(i).Split("_"c)
                    w.Write({&H6A, 17, CByte(ps(1)), CByte(ps(2))})
            End Select
            w.Write(BVarchar(o.Names(i)))
        Next
        For Each row As Object() In o.Rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                WriteValue(w, o.Types(i), row(i))
            Next
        Next
    End Sub

    ''' <summary>One value in its column's form; a value that does not fit the column goes as NULL.</summary>
    Private Sub WriteValue(w As BinaryWriter, type As String, value As Object)
        Dim bytes As Byte() = Nothing
        Try
            If Not TypeOf value Is DBNull Then
                Select Case type
                    Case "int" : bytes = BitConverter.GetBytes(Convert.ToInt32(value, Inv))
                    Case "bigint" : bytes = BitConverter.GetBytes(Convert.ToInt64(value, Inv))
                    Case "float" : bytes = BitConverter.GetBytes(Convert.ToDouble(value, Inv))
                    Case "datetime"
                        Dim d As DateTime = DateTime.Parse(CStr(DtNorm(value)), Inv)
                        bytes = BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)).
                            Concat(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))).ToArray()
                    Case "nvarchar" : bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Inv))
                    Case Else
                        Dim number As Decimal = Math.Round(Convert.ToDecimal(value, Inv), CInt(type.Split("_"c)(2)))
                        Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(number * CDec(Math.Pow(10, CInt(type.Split("_"c)(2))))))
                        bytes = New Byte() {If(number < 0, 0, 1)}.Concat(bits.Take(3).SelectMany(Function(b) BitConverter.GetBytes(b))).Concat(New Byte(3) {}).ToArray()
                End Select
            End If
        Catch ex As Exception
            bytes = Nothing
        End Try
        If type = "nvarchar" Then
            w.Write(CUShort(If(bytes Is Nothing, &HFFFF, bytes.Length)))
        Else
            w.Write(CByte(If(bytes Is Nothing, 0, bytes.Length)))
        End If
        If bytes IsNot Nothing Then w.Write(bytes)
    End Sub
End Module
