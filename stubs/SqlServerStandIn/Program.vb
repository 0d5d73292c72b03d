' Stands in for SQL Server, which is not on these machines. It listens on 127.0.0.1 and speaks only
' the part of TDS 7.4 that System.Data.SqlClient sends for AutoStoreReader's code, and hands each
' statement to SQLite (Microsoft.Data.Sqlite). Each database name is a SQLite file in the data
' folder, made from schemas/<name>.sql. T-SQL that SQLite lacks and the code uses: DELETE alias
' FROM ..., LIKE with [..] classes and ESCAPE, and dbo.A01_XFN_GET_ART_LAM.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Module Program

    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly SchemaLock As New Object

    Public Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: SqlServerStandIn <port> <data folder>")
            Return
        End If
        Dim port = Start(Integer.Parse(args(0)), args(1))
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1,{port}, databases in {Path.GetFullPath(args(1))}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 at the port (0 takes a free one) and serves each connection in the
    ''' background. Returns the port.
    ''' </summary>
    Public Function Start(port As Integer, dataFolder As String) As Integer
        Directory.CreateDirectory(dataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        ' Each connection blocks a thread of its own while the client keeps it (pooled) open.
        Task.Factory.StartNew(Sub()
                                  Do
                                      Dim client = listener.AcceptTcpClient()
                                      Task.Factory.StartNew(Sub() Serve(client, dataFolder), TaskCreationOptions.LongRunning)
                                  Loop
                              End Sub, TaskCreationOptions.LongRunning)
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(client As TcpClient, dataFolder As String)
        Dim db As SqliteConnection = Nothing
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' PRELOGIN: version 0.0.0.0, ENCRYPTION 0x02 (not supported)
                            Send(stream, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 0, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: the database name's offset and length are at 68 and 70
                            db = Open(dataFolder, Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2))
                            Send(stream, LoginReply())
                        Case &H1, &H3 ' SQL batch, RPC
                            Send(stream, Execute(db, message, type = &H3))
                        Case &H6 ' attention
                            Send(stream, Done(&HFD, &H20, 0))
                    End Select
                Loop
            End Using
        Catch ex As IOException
            ' the client closed the connection
        Finally
            db?.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header, 0, 8)
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(payload, 0, payload.Length)
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ''' <summary>Sends a tabular result in packets of at most 4096 bytes.</summary>
    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(4088, payload.Length - offset)
            Dim last = offset + size = payload.Length
            stream.Write({4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packetId, 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Function Open(dataFolder As String, name As String) As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & Path.Combine(dataFolder, name.ToLowerInvariant() & ".db"))
        db.Open()
        db.CreateFunction(Of String, String, Boolean?)("like", Function(pattern, value) [Like](pattern, value, Nothing))
        db.CreateFunction(Of String, String, String, Boolean?)("like", AddressOf [Like])
        db.CreateFunction(Of String, Double, Boolean, String)("A01_XFN_GET_ART_LAM",
            Function(material, thickness, description) SheetArticle(db, material, thickness, description))
        Dim schema = Path.Combine(AppContext.BaseDirectory, "schemas", name.ToLowerInvariant() & ".sql")
        If File.Exists(schema) Then
            SyncLock SchemaLock
                Using command = db.CreateCommand()
                    command.CommandText = File.ReadAllText(schema)
                    command.ExecuteNonQuery()
                End Using
            End SyncLock
        End If
        Return db
    End Function

    Private Function LoginReply() As Byte()
        Dim out As New MemoryStream
        Dim w As New BinaryWriter(out)
        ' ENVCHANGE 7: the collation, without which string parameters break the client
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        ' LOGINACK: T-SQL, TDS 7.4, program name and version
        Dim program = Encoding.Unicode.GetBytes("SqlServerStandIn")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + program.Length)) : w.Write(CByte(1)) : w.Write({&H74, 0, 0, 4})
        w.Write(CByte(program.Length / 2)) : w.Write(program) : w.Write({1, 0, 0, 0})
        w.Write(Done(&HFD, 0, 0))
        Return out.ToArray()
    End Function

    Private Function Done(token As Byte, status As UShort, count As Long) As Byte()
        Dim out As New MemoryStream
        Dim w As New BinaryWriter(out)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
        Return out.ToArray()
    End Function

    ''' <summary>
    ''' Runs a SQL batch, or an RPC of sp_executesql: its statement, its declarations, then the
    ''' parameters. The reply ends with DONE for a batch and DONEPROC for an RPC.
    ''' </summary>
    Private Function Execute(db As SqliteConnection, message As Byte(), rpc As Boolean) As Byte()
        Dim final As Byte = If(rpc, &HFE, &HFD)
        Dim out As New MemoryStream
        Dim w As New BinaryWriter(out)
        Try
            Dim r As New BinaryReader(New MemoryStream(message))
            r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
            Dim sql As String
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If rpc Then
                Dim nameLength = r.ReadUInt16()
                r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2)) ' procedure id 10 or name
                r.ReadUInt16() ' option flags
                Dim position = 0
                sql = Nothing
                Do While r.BaseStream.Position < r.BaseStream.Length
                    Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                    r.ReadByte() ' status
                    Dim value = ReadValue(r)
                    If position = 0 Then sql = value
                    If position >= 2 Then values(name) = value
                    position += 1
                Loop
            Else
                sql = Encoding.Unicode.GetString(r.ReadBytes(CInt(r.BaseStream.Length - r.BaseStream.Position)))
            End If
            Using command = db.CreateCommand()
                command.CommandText = Translate(sql)
                ' SQLite matches parameter names case-sensitively: bind them as the SQL spells them
                For Each name In Regex.Matches(command.CommandText, "@\w+").Select(Function(m) m.Value).Distinct()
                    If values.ContainsKey(name) Then command.Parameters.AddWithValue(name, If(values(name), DBNull.Value))
                Next
                Using reader = command.ExecuteReader()
                    Dim count = If(reader.FieldCount = 0, Math.Max(reader.RecordsAffected, 0), WriteResult(w, reader))
                    w.Write(Done(final, &H10, count))
                End Using
            End Using
        Catch ex As Exception
            out.SetLength(0)
            Dim text = Encoding.Unicode.GetBytes(ex.Message)
            ' ERROR: number 50000, state 1, class 16, message, server, procedure, line
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CUShort(text.Length / 2)) : w.Write(text) : w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(1)
            w.Write(Done(final, 2, 0))
        End Try
        Return out.ToArray()
    End Function

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim bytes = r.ReadBytes(r.ReadByte())
                If bytes.Length = 0 Then Return Nothing
                If type = &H68 Then Return bytes(0) <> 0
                If type = &H6D Then Return If(bytes.Length = 4, BitConverter.ToSingle(bytes, 0), BitConverter.ToDouble(bytes, 0))
                ' days since 1900, then 1/300-second ticks
                If type = &H6F Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddTicks(BitConverter.ToUInt32(bytes, 4) * 100000L \ 3)
                Select Case bytes.Length
                    Case 1 : Return bytes(0)
                    Case 2 : Return BitConverter.ToInt16(bytes, 0)
                    Case 4 : Return BitConverter.ToInt32(bytes, 0)
                    Case Else : Return BitConverter.ToInt64(bytes, 0)
                End Select
            Case &HE7 ' NVARCHAR: maximum length, collation, then the value (PLP for nvarchar(max))
                Dim maximum = r.ReadUInt16()
                r.ReadBytes(5)
                If maximum <> &HFFFF Then
                    Dim length = r.ReadUInt16()
                    Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
                End If
                If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
                Dim text As New MemoryStream
                Do
                    Dim chunk = r.ReadInt32()
                    If chunk = 0 Then Exit Do
                    text.Write(r.ReadBytes(chunk))
                Loop
                Return Encoding.Unicode.GetString(text.ToArray())
            Case &H63 ' NTEXT: maximum length, collation, then the value
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length = r.ReadInt32()
                Return If(length = -1, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
            Case Else
                Throw New NotSupportedException($"TDS type 0x{type:X2} is not supported by the stand-in")
        End Select
    End Function

    ''' <summary>
    ''' COLMETADATA, then a ROW for each row; returns the row count. A column is int or bigint
    ''' when all its values are integers, float when they are numbers, and nvarchar otherwise.
    ''' </summary>
    Private Function WriteResult(w As BinaryWriter, reader As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        Loop
        Dim kinds(reader.FieldCount - 1) As Integer ' 1 int, 2 bigint, 3 float, 4 nvarchar
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For column = 0 To reader.FieldCount - 1
            Dim kind = 0
            For Each row In rows
                Dim value = row(column)
                If TypeOf value Is Long Then
                    kind = Math.Max(kind, If(CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue, 1, 2))
                ElseIf TypeOf value Is Double Then
                    kind = Math.Max(kind, 3)
                ElseIf Not TypeOf value Is DBNull Then
                    kind = 4
                End If
            Next
            kinds(column) = If(kind = 0, 4, kind)
            w.Write(0) : w.Write(CUShort(1)) ' UserType, flags (nullable)
            Select Case kinds(column)
                Case 1, 2 : w.Write(New Byte() {&H26, If(kinds(column) = 1, 4, 8)})
                Case 3 : w.Write(New Byte() {&H6D, 8})
                Case 4 : w.Write(CByte(&HE7)) : w.Write(UShort.MaxValue) : w.Write(Collation) ' nvarchar(max)
            End Select
            Dim name = Encoding.Unicode.GetBytes(reader.GetName(column))
            w.Write(CByte(name.Length / 2)) : w.Write(name)
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For column = 0 To row.Length - 1
                Dim value = row(column)
                Select Case kinds(column)
                    Case 1 : If TypeOf value Is DBNull Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CInt(value))
                    Case 2 : If TypeOf value Is DBNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(value))
                    Case 3 : If TypeOf value Is DBNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CDbl(value))
                    Case 4
                        If TypeOf value Is DBNull Then
                            w.Write(UInt64.MaxValue)
                        Else ' PLP: total length, one chunk, terminator
                            Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                            w.Write(CLng(text.Length))
                            If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                            w.Write(0)
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function

    ''' <summary>
    ''' T-SQL to SQLite: "dbo." goes, and DELETE alias FROM table alias [JOIN ...] WHERE ... deletes
    ''' the table's rows that the same FROM selects.
    ''' </summary>
    Private Function Translate(sql As String) As String
        sql = Regex.Replace(sql, "\bdbo\.", "", RegexOptions.IgnoreCase)
        Dim delete = Regex.Match(sql, "^\s*DELETE\s+(\w+)\s+FROM\s+(\w+)\s+\1\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If delete.Success Then
            Dim tableAlias = delete.Groups(1).Value, table = delete.Groups(2).Value
            sql = $"DELETE FROM {table} WHERE rowid IN (SELECT {tableAlias}.rowid FROM {table} {tableAlias}{delete.Groups(3).Value})"
        End If
        Return sql
    End Function

    ''' <summary>T-SQL's LIKE: % _ [..] [^..] and ESCAPE, case-insensitive.</summary>
    Private Function [Like](pattern As String, value As String, escape As String) As Boolean?
        If pattern Is Nothing OrElse value Is Nothing Then Return Nothing
        Dim expression As New StringBuilder("^")
        Dim i = 0
        Do While i < pattern.Length
            Dim c = pattern(i)
            Dim close = pattern.IndexOf("]"c, i + 1)
            If Not String.IsNullOrEmpty(escape) AndAlso c = escape(0) AndAlso i + 1 < pattern.Length Then
                i += 1
                expression.Append(Regex.Escape(pattern(i)))
            ElseIf c = "%"c Then
                expression.Append(".*")
            ElseIf c = "_"c Then
                expression.Append(".")
            ElseIf c = "["c AndAlso close > i Then
                expression.Append("[" & pattern.Substring(i + 1, close - i - 1).Replace("\", "\\").Replace("[", "\[") & "]")
                i = close
            Else
                expression.Append(Regex.Escape(c))
            End If
            i += 1
        Loop
        Return Regex.IsMatch(value, expression.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    ''' <summary>
    ''' The ERP's function: the code of the sheet article for a material and thickness, made from
    ''' the two (S235 and 2.5 give S235-2.5), or that article's description.
    ''' </summary>
    Private Function SheetArticle(db As SqliteConnection, material As String, thickness As Double, description As Boolean) As String
        Dim code = material & "-" & thickness.ToString(Globalization.CultureInfo.InvariantCulture)
        If Not description Then Return code
        Using command = db.CreateCommand()
            command.CommandText = "SELECT ARDES FROM A01_ART_ICO WHERE CDART = @CDART"
            command.Parameters.AddWithValue("@CDART", code)
            Return TryCast(command.ExecuteScalar(), String)
        End Using
    End Function

End Module
