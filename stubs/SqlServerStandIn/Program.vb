' A stand-in for SQL Server, for tries and tests only. It listens on 127.0.0.1 and speaks as much
' TDS as System.Data.SqlClient sends for ExportPlanetdata's managers: pre-login (no encryption),
' login (the catalog is taken from it), SQL batches and sp_executesql calls with NVARCHAR, INT and
' DATETIME parameters. Each statement goes to an in-memory SQLite database, one per catalog;
' results come back as INT, BIGINT, FLOAT, DATETIME and NVARCHAR columns, failures as ERROR tokens.
' Arguments: the port (default 4133), then .sql files, each run into the catalog its name names.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Module Program
    ReadOnly catalogs As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Epoch As New Date(1900, 1, 1)

    Sub Main(args As String())
        For Each file In args.Skip(1)
            Using cmd = Catalog(Path.GetFileNameWithoutExtension(file)).CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(file)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim port = If(args.Length > 0, CInt(args(0)), 4133)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Function Catalog(name As String) As SqliteConnection
        SyncLock catalogs
            If Not catalogs.ContainsKey(name) Then
                ' Each catalog lives only in this process's memory and is created empty on first
                ' use, so logging in to a database that does not exist succeeds in this stub,
                ' where SQL Server refuses the login.
                catalogs(name) = New SqliteConnection("Data Source=:memory:")
                catalogs(name).Open()
            End If
            Return catalogs(name)
        End SyncLock
    End Function

    Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim db As SqliteConnection = Nothing
            Try
                Do
                    Dim type As Byte
                    Dim m = ReadMessage(stream, type)
                    If m Is Nothing Then Return
                    Dim w As New BinaryWriter(New MemoryStream)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION = not supported, INSTOPT, MARS = off
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7: the database name's offset and length stand at 68 and 70
                            ' Only the database name is read from the login; user name and
                            ' password are ignored, so any credentials are accepted, unlike SQL
                            ' Server, which rejects ones it does not know.
                            Dim name = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), 2 * BitConverter.ToUInt16(m, 70))
                            db = Catalog(name)
                            Token(w, &HE3, Join({1}, BVarChar(name), {0}))
                            Token(w, &HE3, {7, 5, 9, 4, &HD0, 0, &H34, 0}) ' collation Latin1_General_CI_AS
                            Token(w, &HAD, Join({1, &H74, 0, 0, 4}, BVarChar("SQL Server stand-in"), {15, 0, 0, 0}))
                            Done(w, 0, 0)
                        Case 1 ' SQL batch: ALL_HEADERS, then the text
                            Dim skip = BitConverter.ToInt32(m, 0)
                            Execute(w, db, Encoding.Unicode.GetString(m, skip, m.Length - skip), New List(Of Object()))
                        Case 3 ' RPC: sp_executesql (by name or id) with @stmt, @params, then the values
                            Dim p = BitConverter.ToInt32(m, 0)
                            p += If(BitConverter.ToUInt16(m, p) = &HFFFF, 4, 2 + 2 * BitConverter.ToUInt16(m, p)) + 2
                            Dim values As New List(Of Object())
                            While p < m.Length
                                Dim name = Encoding.Unicode.GetString(m, p + 1, 2 * m(p))
                                p += 2 + 2 * m(p)
                                values.Add({name, ReadValue(m, p)})
                            End While
                            Execute(w, db, values(0)(1), values.Skip(2).ToList())
                        Case Else
                            Done(w, 0, 0)
                    End Select
                    Send(stream, CType(w.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As Exception ' the client went away, or sent what this stand-in does not speak
            End Try
        End Using
    End Sub

    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New List(Of Byte)
        Do
            Dim head = ReadExact(stream, 8)
            If head Is Nothing Then Return Nothing
            type = head(0)
            message.AddRange(ReadExact(stream, head(2) * 256 + head(3) - 8))
            If (head(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Function ReadExact(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = stream.Read(buffer, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

    ' Replies go out in packets of at most 4096 bytes, the size every client accepts.
    Sub Send(stream As Stream, data As Byte())
        Dim offset = 0, packet As Byte = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write({4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packet, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packet = CByte((packet + 1) And 255)
            If last Then Return
        Loop
    End Sub

    Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim type = m(p)
        If type = &HE7 Then ' NVARCHAR: max length, collation, length, text
            Dim length = BitConverter.ToUInt16(m, p + 8)
            p += 10 + If(length = &HFFFF, 0, length)
            Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(m, p - length, length))
        End If
        If type <> &H26 AndAlso type <> &H6F Then Throw New NotSupportedException("parameter type " & type)
        Dim size = m(p + 2) ' INTN, DATETIMN: max length, length, value
        p += 3 + size
        If size = 0 Then Return Nothing
        If type = &H6F Then Return Epoch.AddDays(BitConverter.ToInt32(m, p - 8)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, p - 4) / 0.3))
        Return If(size = 8, BitConverter.ToInt64(m, p - 8), If(size = 4, BitConverter.ToInt32(m, p - 4), CLng(m(p - 1))))
    End Function

    Sub Execute(w As BinaryWriter, db As SqliteConnection, sql As String, parameters As List(Of Object()))
        Try
            SyncLock db
                Using cmd = db.CreateCommand()
                    ' The text runs as SQLite's dialect rather than T-SQL, so some statements SQL
                    ' Server accepts fail here and the other way round.
                    cmd.CommandText = sql
                    For Each parameter In parameters
                        cmd.Parameters.AddWithValue(parameter(0), If(parameter(1), DBNull.Value))
                    Next
                    Using reader = cmd.ExecuteReader()
                        Do
                            If reader.FieldCount = 0 Then Done(w, &H10, reader.RecordsAffected) Else WriteRows(w, reader)
                        Loop While reader.NextResult()
                    End Using
                End Using
            End SyncLock
            Done(w, 0, 0)
        Catch ex As Exception
            w.BaseStream.SetLength(0)
            ' Every failure is reported as error 50000, state 1, class 16, whereas SQL Server
            ' sends the number and severity of the actual error.
            Token(w, &HAA, Join(BitConverter.GetBytes(50000), {1, 16}, BitConverter.GetBytes(CUShort(ex.Message.Length)),
                                Encoding.Unicode.GetBytes(ex.Message), BVarChar("stand-in"), BVarChar(""), BitConverter.GetBytes(1)))
            Done(w, 2, 0)
        End Try
    End Sub

    ' COLMETADATA from the columns' declared types, then a ROW token a row, then DONE with the count.
    Sub WriteRows(w As BinaryWriter, reader As SqliteDataReader)
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim declared = reader.GetDataTypeName(i).ToUpperInvariant()
            ' Declared DECIMAL and NUMERIC columns go out as FLOAT here, unlike SQL Server, which
            ' returns them as DECIMAL with their precision and scale.
            types(i) = If(declared.StartsWith("BIGINT"), 8, If(declared.Contains("INT"), 4, If(declared.StartsWith("DATE"), &H6F,
                       If(declared.StartsWith("DEC") OrElse declared.StartsWith("NUM") OrElse declared.StartsWith("FLOAT") OrElse declared = "REAL", &H6D, &HE7))))
            w.Write(0) : w.Write(CUShort(1))
            If types(i) = &HE7 Then w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) Else w.Write(New Byte() {If(types(i) <= 8, &H26, types(i)), If(types(i) <= 8, types(i), 8)})
            w.Write(BVarChar(reader.GetName(i)))
        Next
        Dim rows = 0L
        While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                Dim value = reader.GetValue(i)
                If value Is DBNull.Value Then
                    If types(i) = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case types(i)
                    Case 8 : w.Write(CByte(8)) : w.Write(CLng(value))
                    Case 4 : w.Write(CByte(4)) : w.Write(CInt(value))
                    Case &H6D : w.Write(CByte(8)) : w.Write(Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))
                    Case &H6F
                        Dim d = Date.Parse(value.ToString(), Globalization.CultureInfo.InvariantCulture)
                        w.Write(CByte(8)) : w.Write((d.Date - Epoch).Days) : w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        w.Write(CUShort(bytes.Length)) : w.Write(bytes)
                End Select
            Next
            rows += 1
        End While
        Done(w, &H11, rows)
    End Sub

    Sub Done(w As BinaryWriter, status As UShort, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub

    Sub Token(w As BinaryWriter, type As Byte, body As Byte())
        w.Write(type) : w.Write(CUShort(body.Length)) : w.Write(body)
    End Sub

    Function BVarChar(text As String) As Byte()
        Return Join({CByte(text.Length)}, Encoding.Unicode.GetBytes(text))
    End Function

    Function Join(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(part) part).ToArray()
    End Function
End Module
