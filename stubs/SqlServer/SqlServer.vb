''' <summary>
''' Stand-in for Microsoft SQL Server, which cannot be had on these machines. It listens on a
''' loopback port, speaks the part of TDS that Mono's SqlClient uses for this project's SQL, and
''' hands every statement to SQLite: one file per database name in the data folder. Any user and
''' password are let in.
''' Start: mono SqlServer.exe DATAFOLDER [PORT] [DATABASE=FILE.sql ...]
''' </summary>
Public Module SqlServer
    Private DataFolder As String
    Private ReadOnly DatabaseLock As New Object
    ' Collation Latin1_General_CI_AS, sent in the login reply and with every NVARCHAR column.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 1433)
        Start(args(0), port)
        For Each script In args.Skip(2)
            Dim parts = script.Split({"="c}, 2)
            RunFile(parts(0), parts(1))
        Next
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port & ", data in " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening on the loopback port (0 picks a free one) and returns the port.
    ''' </summary>
    Public Function Start(folder As String, port As Integer) As Integer
        DataFolder = folder
        Directory.CreateDirectory(folder)
        For Each f In {GetType(GetDateFunction), GetType(GetUtcDateFunction), GetType(DateAddFunction), GetType(DateDiffFunction)}
            SqliteFunction.RegisterFunction(f)
        Next
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Threading.Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Dim worker As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
                    worker.Start()
                Loop
            End Sub) With {.IsBackground = True}
        acceptor.Start()
        Return CType(listener.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    ''' <summary>
    ''' Runs a file of SQL into the named database, before or while clients are served.
    ''' </summary>
    Public Sub RunFile(database As String, sqlFile As String)
        SyncLock DatabaseLock
            Using db = OpenDatabase(database), cmd As New SqliteCommand(TSql.ToSqlite(File.ReadAllText(sqlFile)), db)
                cmd.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    Private Function OpenDatabase(name As String) As SqliteConnection
        ' A name with no file yet opens a new, empty SQLite file, where SQL Server would refuse a
        ' login to a database that does not exist; an empty name goes to a file named master.
        Dim db As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, If(name = "", "master", name) & ".sqlite") & ";Version=3")
        db.Open()
        Return db
    End Function

    Private Sub Serve(client As Net.Sockets.TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Using stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 ' PRELOGIN: no encryption, no MARS
                            Send(stream, {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF, &H10, 0, 3, &HE8, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7: the database name is at the offset and length in bytes 68 to 71
                            db = OpenDatabase(Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2))
                            Send(stream, LoginReply())
                        Case &H1 ' SQL batch after ALL_HEADERS
                            Dim headers = BitConverter.ToInt32(message, 0)
                            Send(stream, Execute(db, Encoding.Unicode.GetString(message, headers, message.Length - headers), New Dictionary(Of String, Object), &HFD))
                        Case &H3 ' RPC: sp_executesql with its parameters
                            Dim parameters = ReadRpcParameters(message)
                            Dim statement = CStr(parameters(""))
                            parameters.Remove("")
                            Send(stream, Execute(db, statement, parameters, &HFE))
                    End Select
                Loop
            End Using
        Catch ex As Exception
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim payload = ReadExactly(stream, header(2) * 256 + header(3) - 8)
            If payload Is Nothing Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends a reply as type 4 packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send(stream As Stream, reply As Byte())
        Dim offset = 0, packetId As Byte = 1
        Do
            Dim size = Math.Min(4088, reply.Length - offset)
            Dim last = offset + size = reply.Length
            stream.Write({4, If(last, CByte(1), CByte(0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, packetId, 0}, 0, 8)
            stream.Write(reply, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Function LoginReply() As Byte()
        Dim reply As New MemoryStream, w As New BinaryWriter(reply)
        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
        Dim name = "SQL Server stand-in"
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4}) : WriteBVarChar(w, name) : w.Write(New Byte() {16, 0, 3, &HE8})
        WriteDone(w, &HFD, 0, 0, 0)
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Parameters of an sp_executesql RPC by name; the statement itself is stored under "".
    ''' </summary>
    Private Function ReadRpcParameters(message As Byte()) As Dictionary(Of String, Object)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = BitConverter.ToInt32(message, 0)
        If r.ReadUInt16() = &HFFFF Then r.ReadUInt16() Else Throw New NotSupportedException("RPC by name")
        r.ReadUInt16()
        Dim parameters As New Dictionary(Of String, Object)
        Dim index = 0
        While r.BaseStream.Position < message.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim value As Object = DBNull.Value
            Select Case r.ReadByte()
                Case &H26 ' INTN
                    r.ReadByte()
                    Select Case r.ReadByte()
                        Case 1 : value = CInt(r.ReadByte())
                        Case 2 : value = CInt(r.ReadInt16())
                        Case 4 : value = r.ReadInt32()
                        Case 8 : value = r.ReadInt64()
                    End Select
                Case &HE7 ' NVARCHAR
                    r.ReadBytes(7)
                    Dim length = r.ReadUInt16()
                    If length <> &HFFFF Then value = Encoding.Unicode.GetString(r.ReadBytes(length))
                Case &H6F ' DATETIMN, kept as text as SQLite holds dates
                    r.ReadByte()
                    Select Case r.ReadByte()
                        Case 4 : value = DateText(New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16()))
                        Case 8 : value = DateText(New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() / 0.3))
                    End Select
                Case &H6C, &H6A ' NUMERICN, DECIMALN
                    r.ReadBytes(2)
                    Dim scale = r.ReadByte(), length = r.ReadByte()
                    If length > 0 Then
                        Dim positive = r.ReadByte() = 1
                        Dim magnitude = r.ReadBytes(length - 1).Concat(New Byte(15) {}).ToArray()
                        value = CDbl(New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale))
                    End If
                Case Else
                    Throw New NotSupportedException("parameter type")
            End Select
            ' The first two parameters are the statement and its declarations.
            If index = 0 Then parameters("") = value
            ' The declarations parameter is skipped, so each value keeps the type it was sent
            ' with, whereas sp_executesql in SQL Server converts each value to the type declared
            ' for it.
            If index > 1 Then parameters(name) = value
            index += 1
        End While
        Return parameters
    End Function

    ''' <summary>
    ''' Runs one statement in SQLite and returns its result set or row count, or an ERROR token.
    ''' The done token is DONE for a batch and DONEPROC for an RPC.
    ''' </summary>
    Private Function Execute(db As SqliteConnection, sql As String, parameters As Dictionary(Of String, Object), doneToken As Byte) As Byte()
        Dim reply As New MemoryStream, w As New BinaryWriter(reply)
        Try
            ' One lock serializes every statement of every connection, so sessions never run at
            ' the same time as they can in SQL Server.
            SyncLock DatabaseLock
                Using cmd As New SqliteCommand(TSql.ToSqlite(sql), db)
                    For Each p In parameters
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                    Using reader = cmd.ExecuteReader()
                        If reader.FieldCount = 0 Then
                            WriteDone(w, doneToken, &H10, 0, reader.RecordsAffected)
                        Else
                            ' Only the reader's current result set is written, so a batch of
                            ' several SELECTs gives the client one result where SQL Server would
                            ' send each.
                            WriteDone(w, doneToken, &H10, &HC1, WriteResult(w, reader))
                        End If
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Console.WriteLine("Failed: " & sql & ": " & ex.Message)
            reply.SetLength(0)
            WriteError(w, ex.Message)
            WriteDone(w, doneToken, 2, 0, 0)
        End Try
        Return reply.ToArray()
    End Function

    Private Enum ColumnKind
        None
        Int
        Float
        DateTime
        Text
    End Enum

    ''' <summary>
    ''' Writes COLMETADATA and the rows; each column's type comes from its declared type, or for an
    ''' expression from its values. Returns the row count.
    ''' </summary>
    Private Function WriteResult(w As BinaryWriter, reader As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        Dim kinds(reader.FieldCount - 1) As ColumnKind
        For i = 0 To reader.FieldCount - 1
            If reader.GetDataTypeName(i) <> "" Then
                kinds(i) = KindOfDeclared(reader.GetDataTypeName(i))
            Else
                For Each row In rows
                    kinds(i) = Merge(kinds(i), KindOf(row(i)))
                Next
                If kinds(i) = ColumnKind.None Then kinds(i) = ColumnKind.Text
            End If
            w.Write(0UI) : w.Write(CUShort(9))
            ' Every column goes out as one of four types: an 8-byte INTN, an 8-byte float,
            ' DATETIME or NVARCHAR. SQL Server types such as decimal, bit or smallint therefore
            ' reach the client as float or bigint instead.
            Select Case kinds(i)
                Case ColumnKind.Int : w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case Else : w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Collation)
            End Select
            WriteBVarChar(w, reader.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim value = row(i)
                If kinds(i) = ColumnKind.Text Then
                    If IsDBNull(value) Then
                        w.Write(&HFFFFUS)
                    Else
                        ' Text longer than 4000 characters is cut off here, which SQL Server does
                        ' not do to a value it returns.
                        Dim text = Encoding.Unicode.GetBytes(Left(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), 4000))
                        w.Write(CUShort(text.Length)) : w.Write(text)
                    End If
                ElseIf IsDBNull(value) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    Select Case kinds(i)
                        Case ColumnKind.Int : w.Write(Convert.ToInt64(value))
                        Case ColumnKind.Float : w.Write(Convert.ToDouble(value))
                        Case ColumnKind.DateTime
                            Dim d = ToDate(value)
                            w.Write((d.Date - New DateTime(1900, 1, 1)).Days) : w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    End Select
                End If
            Next
        Next
        Return rows.Count
    End Function

    Private Function KindOf(value As Object) As ColumnKind
        If IsDBNull(value) Then Return ColumnKind.None
        If TypeOf value Is Long OrElse TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Byte OrElse TypeOf value Is Boolean Then Return ColumnKind.Int
        If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then Return ColumnKind.Float
        If TypeOf value Is DateTime Then Return ColumnKind.DateTime
        Return ColumnKind.Text
    End Function

    Private Function Merge(a As ColumnKind, b As ColumnKind) As ColumnKind
        If a = ColumnKind.None OrElse a = b Then Return b
        If b = ColumnKind.None Then Return a
        If {a, b}.All(Function(k) k = ColumnKind.Int OrElse k = ColumnKind.Float) Then Return ColumnKind.Float
        Return ColumnKind.Text
    End Function

    Private Function KindOfDeclared(declared As String) As ColumnKind
        declared = If(declared, "").ToUpperInvariant()
        If declared.Contains("INT") OrElse declared.StartsWith("BIT") Then Return ColumnKind.Int
        If {"REAL", "FLOA", "DOUB", "DEC", "NUM", "MONEY"}.Any(Function(t) declared.Contains(t)) Then Return ColumnKind.Float
        If declared.Contains("DATE") Then Return ColumnKind.DateTime
        Return ColumnKind.Text
    End Function

    Private Sub WriteError(w As BinaryWriter, message As String)
        Dim server = "standin"
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        ' Every failure carries the same error number and severity, whatever SQLite reported,
        ' unlike SQL Server, whose error numbers tell errors apart.
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(w, server) : WriteBVarChar(w, "") : w.Write(0)
    End Sub

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, curCmd As UShort, count As Long)
        w.Write(token) : w.Write(status) : w.Write(curCmd) : w.Write(count)
    End Sub

    Private Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Friend Function DateText(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
