' Part of the SQL Server stand-in (see Program.vb): one client connection. It reads TDS messages
' (PRELOGIN, LOGIN7, SQL batch, RPC), runs what they ask on the SQLite file of the database the
' login named, and writes the answer back as TDS tokens.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class Session

    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch As New DateTime(1900, 1, 1)

    Private ReadOnly m_Client As TcpClient
    Private m_Stream As NetworkStream
    Private m_Db As SqliteConnection
    Private m_Out As New BinaryWriter(New MemoryStream())

    Public Sub New(client As TcpClient)
        m_Client = client
    End Sub

    Public Sub Run()
        m_Stream = m_Client.GetStream()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                ' Other message types, such as the transaction manager requests sent by
                ' SqlConnection.BeginTransaction, are not carried out and get an empty reply,
                ' unlike SQL Server.
                Select Case type
                    Case &H12
                        Prelogin()
                    Case &H10
                        ' Only the database name is read from the login. The user name and
                        ' password are ignored, and any login succeeds when the database file
                        ' exists, whereas SQL Server authenticates the login first.
                        Login(message)
                    Case &H1
                        Dim headers As Integer = BitConverter.ToInt32(message, 0)
                        Try
                            RunScript(Encoding.Unicode.GetString(message, headers, message.Length - headers))
                            WriteDone(&HFD, 0, 0, 0)
                        Catch ex As Exception
                            ' Every failure comes back as error number 50000 with SQLite's
                            ' message, so SqlException.Number never shows the number SQL Server
                            ' would give for the same error.
                            WriteError(50000, 16, ex.Message)
                            WriteDone(&HFD, 2, 0, 0)
                        End Try
                    Case &H3
                        Rpc(message)
                    Case &H6
                        ' An attention is acknowledged at once. Requests run to completion before
                        ' the next message is read, so nothing is cancelled, unlike SQL Server,
                        ' which stops the running batch.
                        WriteDone(&HFD, &H20, 0, 0)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Finally
            CloseDatabase()
            m_Client.Close()
        End Try
    End Sub

    ' ---- TDS packets and tokens ----

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header(7) As Byte
            m_Stream.ReadExactly(header, 0, 8)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            m_Stream.ReadExactly(body, 0, body.Length)
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Sub Send()
        Dim data As Byte() = CType(m_Out.BaseStream, MemoryStream).ToArray()
        m_Out = New BinaryWriter(New MemoryStream())
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(id And 255), 0}
            m_Stream.Write(header, 0, 8)
            m_Stream.Write(data, offset, size)
            offset += size
            id += 1
        Loop Until offset >= data.Length
    End Sub

    Private Shared Sub WriteBVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub WriteToken(token As Byte, body As Action(Of BinaryWriter))
        Dim ms As New MemoryStream
        body(New BinaryWriter(ms))
        m_Out.Write(token)
        m_Out.Write(CUShort(ms.Length))
        m_Out.Write(ms.ToArray())
    End Sub

    Private Sub WriteDone(token As Byte, status As Integer, command As Integer, count As Long)
        m_Out.Write(token)
        m_Out.Write(CUShort(status))
        m_Out.Write(CUShort(command))
        m_Out.Write(count)
    End Sub

    Private Sub WriteError(number As Integer, severity As Byte, message As String)
        WriteToken(&HAA, Sub(w)
                             w.Write(number)
                             w.Write(CByte(1))
                             w.Write(severity)
                             w.Write(CUShort(message.Length))
                             w.Write(Encoding.Unicode.GetBytes(message))
                             WriteBVarChar(w, "SqlServerStandIn")
                             WriteBVarChar(w, "")
                             w.Write(1)
                         End Sub)
    End Sub

    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off)
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            m_Out.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And 255), 0, CByte(lengths(i))})
            offset += lengths(i)
        Next
        m_Out.Write(CByte(&HFF))
        m_Out.Write(New Byte() {15, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    Private Sub Login(message As Byte())
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        Try
            OpenDatabase(database, False)
        Catch ex As Exception
            WriteError(4060, 14, "Cannot open database """ & database & """ requested by the login. The login failed.")
            WriteDone(&HFD, 2, 0, 0)
            Return
        End Try
        WriteToken(&HE3, Sub(w)
                             w.Write(CByte(1))
                             WriteBVarChar(w, database)
                             WriteBVarChar(w, "master")
                         End Sub)
        WriteToken(&HE3, Sub(w)
                             w.Write(New Byte() {7, 5})
                             w.Write(Collation)
                             w.Write(CByte(0))
                         End Sub)
        WriteToken(&HAD, Sub(w)
                             w.Write(New Byte() {1, &H74, 0, 0, 4})
                             WriteBVarChar(w, "SqlServerStandIn")
                             w.Write(New Byte() {15, 0, 0, 0})
                         End Sub)
        WriteDone(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(BitConverter.ToInt32(message, 0))
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procName As String = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16()
        Dim names As New List(Of String)
        Dim values As New List(Of Object)
        While r.BaseStream.Position < r.BaseStream.Length
            names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
            r.ReadByte()
            values.Add(ReadValue(r))
        End While
        Try
            If procName = "sp_executesql" Then
                Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 2 To names.Count - 1
                    vars(names(i)) = values(i)
                Next
                RunStatements(CStr(values(0)), vars, &HFF)
            Else
                CallProcedure(procName, names, values)
            End If
            ' The return status is always 0, and no output parameter values are sent back, since
            ' each parameter's status byte is skipped when it is read. SQL Server returns the
            ' procedure's RETURN value and its OUTPUT parameters.
            m_Out.Write(CByte(&H79))
            m_Out.Write(0)
            WriteDone(&HFE, 0, 0, 0)
        Catch ex As Exception
            WriteError(50000, 16, ex.Message)
            WriteDone(&HFE, 2, 0, 0)
        End Try
    End Sub

    ''' <summary>A parameter value as SQLite stores it.</summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26
                        Return If(length = 8, r.ReadInt64(), If(length = 4, r.ReadInt32(), If(length = 2, r.ReadInt16(), CLng(r.ReadByte()))))
                    Case &H68
                        Return CLng(r.ReadByte())
                    Case &H6D
                        Return If(length = 8, r.ReadDouble(), r.ReadSingle())
                    Case Else
                        Dim days As Integer = r.ReadInt32()
                        Return DateText(Epoch.AddDays(days).AddMilliseconds(r.ReadUInt32() / 0.3))
                End Select
            Case &HE7, &HA5, &HAD ' NVARCHAR, BIGVARBINARY, BIGBINARY
                Dim max As Integer = r.ReadUInt16()
                If type = &HE7 Then r.ReadBytes(5)
                Dim data As Byte() = Nothing
                If max = &HFFFF Then
                    If r.ReadUInt64() <> ULong.MaxValue Then
                        Dim ms As New MemoryStream
                        Dim chunk As Integer = r.ReadInt32()
                        While chunk > 0
                            ms.Write(r.ReadBytes(chunk))
                            chunk = r.ReadInt32()
                        End While
                        data = ms.ToArray()
                    End If
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length <> &HFFFF Then data = r.ReadBytes(length)
                End If
                If data Is Nothing Then Return DBNull.Value
                Return If(type = &HE7, CObj(Encoding.Unicode.GetString(data)), data)
        End Select
        ' Parameters of any other type, such as decimal, money, uniqueidentifier or datetime2, are
        ' rejected here, whereas SQL Server accepts them.
        Throw New NotSupportedException("TDS parameter type " & type)
    End Function

    Private Shared Function DateText(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ' ---- T-SQL on SQLite ----

    Public Sub OpenDatabase(name As String, create As Boolean)
        Dim file As String = Path.Combine(DataFolder, name & ".sqlite")
        If Not create AndAlso Not IO.File.Exists(file) Then Throw New FileNotFoundException(name)
        m_Db = New SqliteConnection("Data Source=" & file & ";Pooling=False;Default Timeout=30")
        m_Db.Open()
        m_Db.CreateFunction("rowversion", Function(n As Long)
                                              Dim bytes As Byte() = BitConverter.GetBytes(n)
                                              Array.Reverse(bytes)
                                              Return bytes
                                          End Function)
        m_Db.CreateFunction("getdate", Function() DateText(DateTime.Now))
        Execute("CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)")
        For Each other As String In Directory.GetFiles(DataFolder, "*.sqlite")
            If other <> file Then Execute("ATTACH DATABASE '" & other.Replace("'", "''") & "' AS [" & Path.GetFileNameWithoutExtension(other) & "]")
        Next
    End Sub

    Public Sub CloseDatabase()
        If m_Db IsNot Nothing Then m_Db.Close()
    End Sub

    Private Sub Execute(sql As String)
        Using cmd As SqliteCommand = m_Db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs batches split on GO lines; a batch that is CREATE PROCEDURE stores the procedure.</summary>
    Public Sub RunScript(text As String)
        text = Regex.Replace(text, "^\s*--.*$", "", RegexOptions.Multiline)
        For Each batch As String In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            ' The procedure is stored as text, and its body is first parsed when it is called,
            ' whereas SQL Server rejects a procedure with a syntax error when it is created.
            Dim proc As Match = Regex.Match(batch, "^\s*CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", Opts)
            If proc.Success Then
                Using reader As SqliteDataReader = Query("INSERT OR REPLACE INTO __procedures VALUES (@n, @p, @b)", New Dictionary(Of String, Object) From {
                    {"@n", proc.Groups(1).Value}, {"@p", proc.Groups(2).Value}, {"@b", proc.Groups(3).Value}})
                End Using
            Else
                RunStatements(batch, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), &HFD)
            End If
        Next
    End Sub

    Private Sub CallProcedure(name As String, names As List(Of String), values As List(Of Object))
        name = Regex.Replace(name, "^\[?dbo\]?\.|\[|\]", "", RegexOptions.IgnoreCase)
        Dim params As String = Nothing
        Dim body As String = Nothing
        Using reader As SqliteDataReader = Query("SELECT params, body FROM __procedures WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
            If Not reader.Read() Then Throw New Exception("Could not find stored procedure '" & name & "'.")
            params = reader.GetString(0)
            body = reader.GetString(1)
        End Using
        Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Defaults in the parameter list are ignored: a parameter declared "@x int = 5" that is
        ' not passed is NULL here, where SQL Server would use 5.
        For Each param As Match In Regex.Matches(params, "@\w+")
            vars(param.Value) = DBNull.Value
        Next
        For i As Integer = 0 To names.Count - 1
            vars(names(i)) = values(i)
        Next
        Dim block As Match = Regex.Match(body, "^\s*BEGIN\b(.*)\bEND\s*;?\s*$", Opts)
        RunStatements(If(block.Success, block.Groups(1).Value, body), vars, &HFF)
    End Sub

    ''' <summary>
    ''' Runs statements separated by semicolons: DECLARE, SET @var, SELECT @var = ...,
    ''' EXEC sp_executesql, CREATE TABLE and whatever SQLite runs after Translate.
    ''' </summary>
    Private Sub RunStatements(text As String, vars As Dictionary(Of String, Object), doneToken As Byte)
        ' Statements are split only at semicolons. T-SQL also allows statements to follow one
        ' another without them, and such statements reach SQLite as one text.
        For Each statement As String In SplitTopLevel(text, ";"c).Select(Function(s) s.Trim()).Where(Function(s) s <> "")
            Dim m As Match = Regex.Match(statement, "^DECLARE\s+(@\w+)\s+[^=]+?(?:=\s*(.+))?$", Opts)
            If m.Success Then
                vars(m.Groups(1).Value) = If(m.Groups(2).Success, Evaluate(m.Groups(2).Value, vars), DBNull.Value)
                Continue For
            End If
            m = Regex.Match(statement, "^SET\s+(@\w+)\s*=\s*(.+)$", Opts)
            If m.Success Then
                vars(m.Groups(1).Value) = Evaluate(m.Groups(2).Value, vars)
                Continue For
            End If
            If Regex.IsMatch(statement, "^SELECT\s+@\w+\s*=", Opts) Then
                AssignFromSelect(statement, vars)
                Continue For
            End If
            m = Regex.Match(statement, "^EXEC(?:UTE)?\s+sp_executesql\s+(.+)$", Opts)
            If m.Success Then
                Dim args As List(Of String) = SplitTopLevel(m.Groups(1).Value, ","c)
                Dim declared As MatchCollection = Regex.Matches(CStr(Evaluate(args(1), vars)), "@\w+")
                Dim inner As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 2 To args.Count - 1
                    Dim named As Match = Regex.Match(args(i), "^\s*(@\w+)\s*=\s*(.+)$", Opts)
                    If named.Success Then
                        inner(named.Groups(1).Value) = Evaluate(named.Groups(2).Value, vars)
                    Else
                        inner(declared(i - 2).Value) = Evaluate(args(i), vars)
                    End If
                Next
                RunStatements(CStr(Evaluate(args(0), vars)), inner, doneToken)
                Continue For
            End If
            Using reader As SqliteDataReader = Query(statement, vars)
                If reader.FieldCount > 0 Then
                    SendResult(reader, doneToken)
                Else
                    WriteDone(doneToken, If(reader.RecordsAffected >= 0, &H11, 1), &HC3, Math.Max(0, reader.RecordsAffected))
                End If
            End Using
            m = Regex.Match(statement, "^CREATE\s+TABLE\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?.*?[\[\s,(](\w+)\]?\s+(?:timestamp|rowversion)\b", Opts)
            If m.Success Then AddRowVersion(m.Groups(1).Value, m.Groups(2).Value)
        Next
    End Sub

    ''' <summary>
    ''' A timestamp column gets a new 8-byte big-endian value from the database's one counter on
    ''' every insert and update of its row.
    ''' </summary>
    Private Sub AddRowVersion(table As String, column As String)
        Dim setVersion As String = " BEGIN UPDATE __rowversion SET v = v + 1; UPDATE [" & table & "] SET [" & column &
            "] = rowversion((SELECT v FROM __rowversion)) WHERE rowid = NEW.rowid; END"
        Execute("CREATE TABLE IF NOT EXISTS __rowversion (v INTEGER NOT NULL); " &
                "INSERT INTO __rowversion SELECT 0 WHERE NOT EXISTS (SELECT * FROM __rowversion); " &
                "CREATE TRIGGER [" & table & "_insert_rowversion] AFTER INSERT ON [" & table & "]" & setVersion & "; " &
                "CREATE TRIGGER [" & table & "_update_rowversion] AFTER UPDATE ON [" & table & "] WHEN NEW.[" & column & "] IS OLD.[" & column & "]" & setVersion)
    End Sub

    Private Sub AssignFromSelect(statement As String, vars As Dictionary(Of String, Object))
        Dim items As List(Of String) = SplitTopLevel(statement.Trim().Substring(6), ","c)
        Dim rest As String = ""
        Dim last As Match = Regex.Match(items(items.Count - 1), "^(.*?)\s(FROM\s.*)$", Opts)
        If last.Success Then
            items(items.Count - 1) = last.Groups(1).Value
            rest = last.Groups(2).Value
        End If
        Dim assignments As List(Of Match) = items.Select(Function(i) Regex.Match(i, "^\s*(@\w+)\s*=\s*(.*)$", Opts)).ToList()
        Using reader As SqliteDataReader = Query("SELECT " & String.Join(", ", assignments.Select(Function(a) a.Groups(2).Value)) & " " & rest, vars)
            While reader.Read()
                For i As Integer = 0 To assignments.Count - 1
                    vars(assignments(i).Groups(1).Value) = reader.GetValue(i)
                Next
            End While
        End Using
    End Sub

    Private Function Evaluate(expression As String, vars As Dictionary(Of String, Object)) As Object
        Using reader As SqliteDataReader = Query("SELECT " & expression, vars)
            Return If(reader.Read(), reader.GetValue(0), DBNull.Value)
        End Using
    End Function

    Private Function Query(sql As String, vars As Dictionary(Of String, Object)) As SqliteDataReader
        Dim cmd As SqliteCommand = m_Db.CreateCommand()
        cmd.CommandText = Translate(sql)
        For Each var As KeyValuePair(Of String, Object) In vars
            If Regex.IsMatch(cmd.CommandText, Regex.Escape(var.Key) & "\b", RegexOptions.IgnoreCase) Then cmd.Parameters.AddWithValue(var.Key, var.Value)
        Next
        Return cmd.ExecuteReader()
    End Function

    ''' <summary>The T-SQL that SQLite writes otherwise.</summary>
    Private Shared Function Translate(sql As String) As String
        sql = Regex.Replace(sql, "\[?\bdbo\]?\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "(?<![\w'])N'", "'")
        ' The seed and increment are dropped. The column numbers itself only when it is also
        ' declared PRIMARY KEY, and then from 1 upwards, so IDENTITY(100, 5) starts at 1 rather
        ' than 100.
        sql = Regex.Replace(sql, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
        ' Only a TOP that opens the statement is rewritten; a TOP in a subquery, UPDATE or DELETE
        ' reaches SQLite unchanged.
        Return Regex.Replace(sql, "^\s*SELECT\s+TOP\s*\(?\s*(\d+|@\w+)\s*\)?(.*)$", "SELECT$2 LIMIT $1", Opts)
    End Function

    ''' <summary>Splits at separators outside quotes and parentheses.</summary>
    Private Shared Function SplitTopLevel(text As String, separator As Char) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth As Integer = 0
        Dim quoted As Boolean = False
        Dim start As Integer = 0
        For i As Integer = 0 To text.Length - 1
            Dim c As Char = text(i)
            If c = "'"c Then
                quoted = Not quoted
            ElseIf Not quoted AndAlso c = "("c Then
                depth += 1
            ElseIf Not quoted AndAlso c = ")"c Then
                depth -= 1
            ElseIf Not quoted AndAlso depth = 0 AndAlso c = separator Then
                parts.Add(text.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(text.Substring(start))
        Return parts
    End Function

    ' ---- Result sets ----

    ''' <summary>
    ''' Sends the rows typed as SQL Server would: by the column's declared type, or for a computed
    ''' column by its values.
    ''' </summary>
    Private Sub SendResult(reader As SqliteDataReader, doneToken As Byte)
        Dim count As Integer = reader.FieldCount
        Dim declared(count - 1) As String
        For i As Integer = 0 To count - 1
            Try
                declared(i) = reader.GetDataTypeName(i).ToUpperInvariant()
            Catch ex As Exception
                declared(i) = ""
            End Try
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(count - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim kinds(count - 1) As String
        m_Out.Write(CByte(&H81))
        m_Out.Write(CUShort(count))
        For i As Integer = 0 To count - 1
            Dim column As Integer = i
            kinds(i) = Kind(declared(i), rows.Select(Function(row) row(column)).Where(Function(v) Not IsDBNull(v)).ToList())
            m_Out.Write(If(kinds(i) = "TIMESTAMP", 80, 0))
            m_Out.Write(CUShort(1))
            Select Case kinds(i)
                Case "INT" : m_Out.Write(New Byte() {&H26, 4})
                Case "BIGINT" : m_Out.Write(New Byte() {&H26, 8})
                Case "BIT" : m_Out.Write(New Byte() {&H68, 1})
                Case "FLOAT" : m_Out.Write(New Byte() {&H6D, 8})
                Case "DATETIME" : m_Out.Write(New Byte() {&H6F, 8})
                Case "TIMESTAMP" : m_Out.Write(New Byte() {&HAD, 8, 0})
                Case "BINARY" : m_Out.Write(New Byte() {&HA5, &H40, &H1F})
                Case Else
                    m_Out.Write(New Byte() {&HE7, &HFF, &HFF})
                    m_Out.Write(Collation)
            End Select
            WriteBVarChar(m_Out, reader.GetName(i))
        Next
        For Each row As Object() In rows
            m_Out.Write(CByte(&HD1))
            For i As Integer = 0 To count - 1
                WriteValue(kinds(i), row(i))
            Next
        Next
        WriteDone(doneToken, &H11, &HC1, rows.Count)
    End Sub

    ''' <summary>
    ''' Column types follow the values, not a fixed declaration. A computed column with no non-NULL
    ''' value is sent as nvarchar, and a declared INT column holding a value beyond Int32 is sent as
    ''' bigint, so its .NET type can change from one query to the next, unlike SQL Server.
    ''' </summary>
    Private Shared Function Kind(declared As String, values As List(Of Object)) As String
        If declared = "" OrElse {"INTEGER", "REAL", "TEXT", "BLOB"}.Contains(declared) Then
            Dim first As Object = values.FirstOrDefault()
            declared = If(TypeOf first Is Long, "INT", If(TypeOf first Is Double, "FLOAT", If(TypeOf first Is Byte(), "BINARY", "NVARCHAR")))
        End If
        If declared.Contains("TIMESTAMP") OrElse declared.Contains("ROWVERSION") Then Return "TIMESTAMP"
        If declared.Contains("BIGINT") Then Return "BIGINT"
        If declared.StartsWith("BIT") Then Return "BIT"
        If declared.Contains("INT") Then
            Return If(values.All(Function(v) Convert.ToInt64(v) >= Integer.MinValue AndAlso Convert.ToInt64(v) <= Integer.MaxValue), "INT", "BIGINT")
        End If
        If declared.Contains("FLOAT") OrElse declared.Contains("REAL") OrElse declared.Contains("DOUBLE") Then Return "FLOAT"
        If declared.Contains("DATE") Then Return "DATETIME"
        If declared.Contains("BINARY") OrElse declared.Contains("BLOB") Then Return "BINARY"
        ' Declared types not matched above, such as DECIMAL, NUMERIC or MONEY, are sent as
        ' nvarchar, so the client reads a string where SQL Server would give a Decimal.
        Return "NVARCHAR"
    End Function

    Private Sub WriteValue(kind As String, value As Object)
        Dim isNull As Boolean = IsDBNull(value)
        Select Case kind
            Case "INT", "BIGINT", "BIT", "FLOAT", "DATETIME"
                If isNull Then
                    m_Out.Write(CByte(0))
                    Return
                End If
                Select Case kind
                    Case "INT"
                        m_Out.Write(CByte(4))
                        m_Out.Write(CInt(Convert.ToInt64(value)))
                    Case "BIGINT"
                        m_Out.Write(CByte(8))
                        m_Out.Write(Convert.ToInt64(value))
                    Case "BIT"
                        m_Out.Write(New Byte() {1, CByte(If(Convert.ToInt64(value) <> 0, 1, 0))})
                    Case "FLOAT"
                        m_Out.Write(CByte(8))
                        m_Out.Write(Convert.ToDouble(value))
                    Case Else
                        Dim d As DateTime = DateTime.Parse(CStr(value), CultureInfo.InvariantCulture)
                        m_Out.Write(CByte(8))
                        m_Out.Write((d.Date - Epoch).Days)
                        m_Out.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End Select
            Case "TIMESTAMP", "BINARY"
                If isNull Then
                    m_Out.Write(CUShort(&HFFFF))
                Else
                    Dim bytes As Byte() = CType(value, Byte())
                    m_Out.Write(CUShort(bytes.Length))
                    m_Out.Write(bytes)
                End If
            Case Else
                If isNull Then
                    m_Out.Write(ULong.MaxValue)
                Else
                    Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                    m_Out.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then
                        m_Out.Write(bytes.Length)
                        m_Out.Write(bytes)
                    End If
                    m_Out.Write(0)
                End If
        End Select
    End Sub

End Class
