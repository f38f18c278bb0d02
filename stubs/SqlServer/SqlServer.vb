' The project's stand-in for SQL Server, which can't be had here. It speaks the part of the TDS
' protocol (MS-TDS, version 7.4) that System.Data.SqlClient uses for this project's calls, and
' hands every statement, unchanged, to SQLite: each catalog named in a login is one SQLite file,
' <data-folder>/<catalog>.db. Nothing is encrypted and the login's password is not checked.
'
' Start: dotnet run --project stubs/SqlServer -- <port> <data-folder>
' It listens on 127.0.0.1 at that port and serves each connection on a thread of its own.
Module SqlServer

    Private DataFolder As String

    ' SQL_Latin1_General_CP1_CI_AS, sent with every string column.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ' 15.0.2000, as major, minor and a big-endian build number.
    Private ReadOnly ServerVersion As Byte() = {15, 0, &H7, &HD0}

    Private Const DoneMore As UShort = &H1
    Private Const DoneError As UShort = &H2
    Private Const DoneCount As UShort = &H10

    Sub Main(args As String())
        DataFolder = args(1)
        Directory.CreateDirectory(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0) & ", data in " & Path.GetFullPath(DataFolder))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ' Answers one connection's messages until the client closes it.
    Private Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Dim packetSize = 4096
        Try
            Dim stream = client.GetStream()
            Do
                Dim type As Byte
                Dim message = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply)
                Dim nextPacketSize = packetSize
                Try
                    Select Case type
                        Case &H12 ' PRELOGIN
                            PreLogin(w)
                        Case &H10 ' LOGIN7
                            nextPacketSize = BitConverter.ToInt32(message, 8)
                            Dim catalog = LoginString(message, 68)
                            ' An empty catalog falls back to master here. SQL Server would use the
                            ' login's default database instead.
                            If catalog = "" Then catalog = "master"
                            ' SqliteConnection creates a missing file when it opens, so a login
                            ' that names any catalog gets an empty database. SQL Server instead
                            ' refuses a login whose requested database does not exist.
                            db = New SqliteConnection("Data Source=" & Path.Combine(DataFolder, catalog & ".db"))
                            db.Open()
                            LoginAck(w, catalog, nextPacketSize, packetSize)
                        Case &H1 ' SQL batch, behind its ALL_HEADERS
                            Dim headers = BitConverter.ToInt32(message, 0)
                            Execute(db, Encoding.Unicode.GetString(message, headers, message.Length - headers), New List(Of KeyValuePair(Of String, Object)), w, False)
                        Case &H3 ' RPC: sp_executesql
                            Dim parameters = ReadRpc(message)
                            ' The second sp_executesql parameter, the declaration list, is
                            ' skipped. Values are bound by name with whatever type they arrived
                            ' in, and nothing checks them against the declared types as SQL Server
                            ' does.
                            Execute(db, parameters(0).Value, parameters.Skip(2).ToList(), w, True)
                        Case &H6 ' attention
                            Done(w, &HFD, &H20, 0, 0)
                        Case Else
                            Done(w, &HFD, 0, 0, 0)
                    End Select
                Catch ex As Exception
                    reply.SetLength(0)
                    reply.Position = 0
                    ErrorToken(w, ex.Message)
                    Done(w, &HFD, DoneError, 0, 0)
                End Try
                w.Flush()
                Send(stream, reply.ToArray(), packetSize)
                packetSize = nextPacketSize
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads the packets of one message and returns their data, or Nothing once the client has gone.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends a reply as tabular-result packets of at most packetSize bytes, the last marked end-of-message.
    Private Sub Send(stream As Stream, data As Byte(), packetSize As Integer)
        Dim offset = 0
        Dim id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + n = data.Length
            Dim header As Byte() = {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, n)
            offset += n
            id += 1
        Loop Until offset = data.Length
    End Sub

    ' Options VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID and MARS (off).
    Private Sub PreLogin(w As BinaryWriter)
        Dim options As Byte()() = {ServerVersion.Concat(New Byte() {0, 0}).ToArray(), New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            w.Write(New Byte() {i, offset >> 8, offset And 255, 0, options(i).Length})
            offset += options(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            w.Write(o)
        Next
    End Sub

    ' A LOGIN7 string: its offset and length in characters stand at position.
    Private Function LoginString(login As Byte(), position As Integer) As String
        Return Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, position), BitConverter.ToUInt16(login, position + 2) * 2)
    End Function

    Private Sub LoginAck(w As BinaryWriter, catalog As String, newPacketSize As Integer, oldPacketSize As Integer)
        LengthToken(w, &HE3, Sub(b)
                                 b.Write(CByte(1))
                                 BVarChar(b, catalog)
                                 BVarChar(b, "master")
                             End Sub)
        LengthToken(w, &HE3, Sub(b)
                                 b.Write(New Byte() {7, Collation.Length})
                                 b.Write(Collation)
                                 b.Write(CByte(0))
                             End Sub)
        LengthToken(w, &HE3, Sub(b)
                                 b.Write(CByte(4))
                                 BVarChar(b, newPacketSize.ToString())
                                 BVarChar(b, oldPacketSize.ToString())
                             End Sub)
        LengthToken(w, &HAD, Sub(b)
                                 b.Write(New Byte() {1, &H74, 0, 0, 4})
                                 BVarChar(b, "Microsoft SQL Server")
                                 b.Write(ServerVersion)
                             End Sub)
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ' Reads an sp_executesql call: its statement, its parameter list, then its parameters.
    Private Function ReadRpc(message As Byte()) As List(Of KeyValuePair(Of String, Object))
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength = r.ReadUInt16()
        If nameLength = &HFFFF Then
            If r.ReadUInt16() <> 10 Then Throw New NotSupportedException("only sp_executesql is served")
        Else
            r.ReadBytes(nameLength * 2)
        End If
        r.ReadUInt16()
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            parameters.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Return parameters
    End Function

    ' An NVARCHAR or VARBINARY parameter value, short or PLP.
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        If type <> &HE7 And type <> &HA5 Then Throw New NotSupportedException("parameter type 0x" & type.ToString("X2") & " is not served")
        Dim maxLength = r.ReadUInt16()
        If type = &HE7 Then r.ReadBytes(5)
        Dim data As Byte()
        If maxLength = &HFFFF Then
            If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
            Dim chunks As New MemoryStream
            Do
                Dim n = r.ReadUInt32()
                If n = 0 Then Exit Do
                chunks.Write(r.ReadBytes(n), 0, n)
            Loop
            data = chunks.ToArray()
        Else
            Dim n = r.ReadUInt16()
            If n = &HFFFF Then Return DBNull.Value
            data = r.ReadBytes(n)
        End If
        If type = &HE7 Then Return Encoding.Unicode.GetString(data)
        Return data
    End Function

    ' Runs the statement on SQLite and writes its results: COLMETADATA and ROWs for each result
    ' set, each closed by DONE (DONEINPROC inside an RPC), then the statement's row count.
    Private Sub Execute(db As SqliteConnection, sql As String, parameters As List(Of KeyValuePair(Of String, Object)), w As BinaryWriter, rpc As Boolean)
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        Using command = db.CreateCommand()
            command.CommandText = sql
            For Each p In parameters
                command.Parameters.AddWithValue(p.Key, p.Value)
            Next
            Using reader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        ' Read before any row is: where a column has no declared type, SQLite's
                        ' type of its first value stands in.
                        Dim types(reader.FieldCount - 1) As Char
                        For i = 0 To reader.FieldCount - 1
                            types(i) = ColumnType(reader.GetDataTypeName(i))
                        Next
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            rows.Add(values)
                        End While
                        w.Write(CByte(&H81))
                        w.Write(CUShort(reader.FieldCount))
                        For i = 0 To reader.FieldCount - 1
                            ColumnMetadata(w, types(i), reader.GetName(i))
                        Next
                        For Each values In rows
                            w.Write(CByte(&HD1))
                            For i = 0 To values.Length - 1
                                WriteValue(w, types(i), values(i))
                            Next
                        Next
                        Done(w, doneToken, DoneMore Or DoneCount, &HC1, rows.Count)
                    End If
                Loop While reader.NextResult()
                If reader.RecordsAffected >= 0 Then
                    Done(w, doneToken, If(rpc, DoneMore Or DoneCount, DoneCount), 0, reader.RecordsAffected)
                ElseIf Not rpc Then
                    Done(w, doneToken, 0, 0, 0)
                End If
            End Using
        End Using
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            Done(w, &HFE, 0, 0, 0)
        End If
    End Sub

    ' The TDS type of a column, from its declared type or, where it has none, from SQLite's type
    ' of its value: N nvarchar, I int, D datetime, F float, B varbinary.
    Private Function ColumnType(declared As String) As Char
        Dim name = declared.ToUpperInvariant()
        If name.Contains("CHAR") OrElse name.Contains("TEXT") Then Return "N"c
        If name.Contains("INT") Then Return "I"c
        If name.Contains("DATE") OrElse name.Contains("TIME") Then Return "D"c
        If {"DEC", "NUMERIC", "FLOAT", "REAL", "MONEY", "DOUBLE"}.Any(Function(t) name.Contains(t)) Then Return "F"c
        If {"BINARY", "IMAGE", "BLOB"}.Any(Function(t) name.Contains(t)) Then Return "B"c
        Return "N"c
    End Function

    Private Sub ColumnMetadata(w As BinaryWriter, type As Char, name As String)
        w.Write(0)
        w.Write(CUShort(1))
        ' Only five column types are ever sent. Text and binary go out as nvarchar(max) and
        ' varbinary(max) whatever their declared length, and decimal or money columns go out as
        ' float, so a client reads a Double where SQL Server would give a Decimal.
        Select Case type
            Case "N"c
                w.Write(CByte(&HE7))
                w.Write(UShort.MaxValue)
                w.Write(Collation)
            Case "B"c
                w.Write(CByte(&HA5))
                w.Write(UShort.MaxValue)
            Case "I"c
                w.Write(New Byte() {&H26, 4})
            Case "D"c
                w.Write(New Byte() {&H6F, 8})
            Case "F"c
                w.Write(New Byte() {&H6D, 8})
        End Select
        BVarChar(w, name)
    End Sub

    Private Sub WriteValue(w As BinaryWriter, type As Char, value As Object)
        Dim isNull = IsDBNull(value)
        Select Case type
            Case "N"c, "B"c
                If isNull Then
                    w.Write(ULong.MaxValue)
                    Return
                End If
                Dim data As Byte()
                If TypeOf value Is Byte() Then
                    data = value
                ElseIf type = "N"c Then
                    data = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                Else
                    data = Encoding.UTF8.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                End If
                w.Write(CULng(data.Length))
                If data.Length > 0 Then
                    w.Write(data.Length)
                    w.Write(data)
                End If
                w.Write(0)
            Case Else
                If isNull Then
                    w.Write(CByte(0))
                ElseIf type = "I"c Then
                    w.Write(CByte(4))
                    w.Write(Convert.ToInt32(value, CultureInfo.InvariantCulture))
                ElseIf type = "F"c Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture))
                Else
                    ' Days since 1900-01-01, then three-hundredths of a second since midnight.
                    Dim d = DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                    w.Write(CByte(8))
                    w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                    w.Write(CUInt(Math.Floor(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End If
        End Select
    End Sub

    Private Sub ErrorToken(w As BinaryWriter, text As String)
        LengthToken(w, &HAA, Sub(b)
                                 ' Every failure is reported as error number 50000, severity 16,
                                 ' state 1, carrying SQLite's message. SqlException.Number is
                                 ' therefore always 50000 here, while SQL Server reports each
                                 ' error under its own number.
                                 b.Write(50000)
                                 b.Write(New Byte() {1, 16})
                                 b.Write(CUShort(text.Length))
                                 b.Write(Encoding.Unicode.GetBytes(text))
                                 BVarChar(b, "")
                                 BVarChar(b, "")
                                 b.Write(1)
                             End Sub)
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, status As UShort, command As UShort, rowCount As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(rowCount)
    End Sub

    ' Writes a token whose body follows its USHORT length.
    Private Sub LengthToken(w As BinaryWriter, token As Byte, fill As Action(Of BinaryWriter))
        Dim body As New MemoryStream
        Dim b As New BinaryWriter(body)
        fill(b)
        b.Flush()
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    Private Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Module
