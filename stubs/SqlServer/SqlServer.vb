' Stand-in for Microsoft SQL Server, which can't run here: it listens on 127.0.0.1, speaks the part
' of TDS that System.Data.SqlClient sends, and hands every batch and stored procedure call to
' PostgreSQL, turning its rows into TDS rows and its errors into TDS errors.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Module SqlServer
    Private pgConnectionString As String
    Private cp1252 As Encoding
    ' Latin1 CI AS, code page 1252
    Private ReadOnly collation As Byte() = {9, 4, &HD0, 0, &H34}

    ' Arguments: the port (1433 if none) and the PostgreSQL connection string.
    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        cp1252 = Encoding.GetEncoding(1252)
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        pgConnectionString = If(args.Length > 1, args(1), "Host=127.0.0.1;Username=dok;Password=dok;Database=dokberechtigung")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using stream = client.GetStream(), pg As New NpgsqlConnection(pgConnectionString)
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Dim w As New BinaryWriter(New MemoryStream)
                    Try
                        Select Case type
                            Case &H12 ' PRELOGIN: encryption not supported
                                w.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
                            ' The login is accepted whatever user name and password it carries in
                            ' this stub, unlike SQL Server, which checks them and refuses a bad
                            ' login.
                            Case &H10 ' LOGIN7
                                w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(collation) : w.Write(CByte(0))
                                Dim name = "SqlServer"
                                w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length * 2))
                                w.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(w, name) : w.Write(New Byte() {1, 0, 0, 0})
                                Done(w, 0, 0)
                            Case 1 ' SQL batch
                                Dim start = BitConverter.ToInt32(message, 0)
                                Execute(w, pg, Encoding.Unicode.GetString(message, start, message.Length - start), New List(Of Object))
                            Case 3 ' RPC
                                Rpc(w, pg, message)
                            Case 6 ' attention
                                Done(w, &H20, 0)
                        End Select
                    Catch ex As Exception When Not TypeOf ex Is IOException
                        w = New BinaryWriter(New MemoryStream)
                        ErrorToken(w, If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
                    End Try
                    Send(stream, DirectCast(w.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
                ' the client has gone
            End Try
        End Using
    End Sub

    ' Joins the packets of one message; the header's length is big-endian.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(data)
            body.Write(data)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, payload.Length - offset)
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(offset + size = payload.Length, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And 255
            packet(6) = 1
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet)
            offset += size
        Loop Until offset = payload.Length
    End Sub

    ' Calls the PostgreSQL function of that name with the parameters by name, their values passed
    ' as parameters of unknown type, so that PostgreSQL takes the function's own types.
    Private Sub Rpc(w As BinaryWriter, pg As NpgsqlConnection, message As Byte())
        Dim p = BitConverter.ToInt32(message, 0)
        Dim nameLength = BitConverter.ToUInt16(message, p)
        ' A call by procedure id is refused in this stub, whereas SQL Server accepts one.
        If nameLength = &HFFFF Then Throw New NotSupportedException("Prozedur-IDs werden nicht unterstützt")
        Dim proc = Encoding.Unicode.GetString(message, p + 2, nameLength * 2)
        p += 2 + nameLength * 2 + 2
        Dim args As New List(Of String), values As New List(Of Object)
        While p < message.Length
            Dim n = message(p)
            args.Add(Identifier(Encoding.Unicode.GetString(message, p + 1, n * 2).TrimStart("@"c)) & " => $" & (args.Count + 1))
            Dim type = message(p + n * 2 + 2)
            ' Only varchar and nvarchar parameters are taken here; SQL Server accepts the other
            ' TDS parameter types too.
            If type <> &HA7 AndAlso type <> &HE7 Then Throw New NotSupportedException("Parametertyp " & type)
            p += n * 2 + 10
            Dim length = BitConverter.ToUInt16(message, p)
            p += 2
            If length = &HFFFF Then
                values.Add(DBNull.Value)
            Else
                values.Add(If(type = &HE7, Encoding.Unicode, cp1252).GetString(message, p, length))
                p += length
            End If
        End While
        ' No return status or output parameter values follow the call here, unlike SQL Server,
        ' which sends a return status after each procedure call.
        Execute(w, pg, "SELECT * FROM " & Identifier(proc) & "(" & String.Join(", ", args) & ")", values)
    End Sub

    Private Function Identifier(name As String) As String
        Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    Private Sub Execute(w As BinaryWriter, pg As NpgsqlConnection, sql As String, values As List(Of Object))
        If pg.State = Data.ConnectionState.Closed Then pg.Open()
        Using cmd As New NpgsqlCommand(sql, pg)
            For Each value In values
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = value, .NpgsqlDbType = NpgsqlDbType.Unknown})
            Next
            Using reader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount > 0 AndAlso reader.GetDataTypeName(0) <> "void" Then WriteRows(w, reader)
                Loop While reader.NextResult()
                Done(w, &H10, Math.Max(reader.RecordsAffected, 0))
            End Using
        End Using
    End Sub

    Private Sub WriteRows(w As BinaryWriter, reader As NpgsqlDataReader)
        Dim types(reader.FieldCount - 1) As Type
        w.Write(CByte(&H81)) : w.Write(CUShort(types.Length))
        For i = 0 To types.Length - 1
            types(i) = reader.GetFieldType(i)
            w.Write(0) : w.Write(CUShort(9))
            Select Case types(i)
                Case GetType(Short), GetType(Integer) : w.Write(New Byte() {&H26, 4})
                Case GetType(Long) : w.Write(New Byte() {&H26, 8})
                Case GetType(Boolean) : w.Write(New Byte() {&H68, 1})
                Case GetType(DateTime) : w.Write(New Byte() {&H6F, 8})
                ' Any other column type, decimals and GUIDs among them, goes out as nvarchar text
                ' in this stub, where SQL Server sends the column in its own type.
                Case Else
                    types(i) = GetType(String)
                    w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(collation)
            End Select
            BVarChar(w, reader.GetName(i))
        Next
        Dim count = 0L
        While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To types.Length - 1
                Dim value = reader.GetValue(i)
                If value Is DBNull.Value Then
                    If types(i) Is GetType(String) Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case types(i)
                    Case GetType(Short), GetType(Integer) : w.Write(CByte(4)) : w.Write(Convert.ToInt32(value))
                    Case GetType(Long) : w.Write(CByte(8)) : w.Write(CLng(value))
                    Case GetType(Boolean) : w.Write(CByte(1)) : w.Write(CBool(value))
                    Case GetType(DateTime)
                        Dim d = CDate(value)
                        w.Write(CByte(8)) : w.Write((d.Date - #1/1/1900#).Days) : w.Write(CUInt(d.TimeOfDay.Ticks * 3 \ 100000))
                    Case Else
                        Dim text = Convert.ToString(value, CultureInfo.InvariantCulture)
                        w.Write(CUShort(text.Length * 2)) : w.Write(Encoding.Unicode.GetBytes(text))
                End Select
            Next
            count += 1
        End While
        Done(w, &H11, count)
    End Sub

    Private Sub Done(w As BinaryWriter, status As UShort, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

    Private Sub ErrorToken(w As BinaryWriter, message As String)
        w.Write(CByte(&HAA)) : w.Write(CUShort(32 + message.Length * 2))
        ' Every error is number 50000 with class 16 in this stub, whereas SQL Server reports each
        ' error's own number and severity.
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        BVarChar(w, "SqlServer") : BVarChar(w, "") : w.Write(1)
        Done(w, 2, 0)
    End Sub

    Private Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Module
