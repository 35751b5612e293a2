' Stand-in for SQL Server, which can't be had here: it listens on 127.0.0.1, speaks enough TDS 7.4
' for System.Data.SqlClient (prelogin without TLS, login, SQL batches, RPC calls of procedures and of
' sp_executesql) and hands every statement and procedure call on to MariaDB through MySqlConnector.
' Usage: SqlServer <port> <MariaDB connection string>
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports MySqlConnector

Module SqlServer

    ' SQL_Latin1_General_CP1_CI_AS: SqlClient needs a collation to send string parameters.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private mariaDb As String

    Sub Main(ByVal args() As String)
        mariaDb = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub()
                                                   Try
                                                       Serve(client)
                                                   Catch ex As Exception ' ends this connection only
                                                       Console.Error.WriteLine(ex.Message)
                                                   End Try
                                               End Sub)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>One client connection, with a MariaDB connection of its own opened at login.</summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using stream As NetworkStream = client.GetStream(), db As New MySqlConnection(mariaDb)
            Dim type As Byte, payload As Byte() = Nothing
            While ReadMessage(stream, type, payload)
                Dim answer As New MemoryStream()
                Dim w As New BinaryWriter(answer, Encoding.Unicode)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
                        w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                            16, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                    Case &H10 ' LOGIN7
                        ' Nothing in the LOGIN7 payload is read, so any user name, password and
                        ' database that the client names are accepted, unlike SQL Server, which
                        ' checks the login. Only a failure to open the MariaDB connection stops
                        ' the login, and that ends the connection with no login error token.
                        db.Open()
                        WriteToken(w, &HE3, Sub(t)
                                                t.Write(CByte(7)) : t.Write(CByte(5)) : t.Write(Collation) : t.Write(CByte(0))
                                            End Sub)
                        WriteToken(w, &HE3, Sub(t)
                                                t.Write(CByte(1)) : WriteBVarChar(t, db.Database) : WriteBVarChar(t, "")
                                            End Sub)
                        WriteToken(w, &HAD, Sub(t)
                                                t.Write(New Byte() {1, &H74, 0, 0, 4}) : WriteBVarChar(t, "SqlServer stand-in")
                                                t.Write(New Byte() {16, 0, 0, 0})
                                            End Sub)
                        WriteDone(w, &HFD, 0, 0)
                    Case &H1 ' SQL batch
                        Dim r As BinaryReader = SkipAllHeaders(payload)
                        Dim sql As String = Encoding.Unicode.GetString(r.ReadBytes(payload.Length))
                        ' The batch text reaches MariaDB unchanged, so T-SQL that MariaDB does not
                        ' share fails there and comes back as an error, where SQL Server would run
                        ' it.
                        Execute(w, Function() New MySqlCommand(sql, db), &HFD)
                    Case &H3 ' RPC
                        Execute(w, Function() ReadRpc(payload, db), &HFF)
                End Select
                Send(stream, answer.ToArray())
            End While
        End Using
    End Sub

    ''' <summary>Reads the packets of one message; False when the client has gone.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte, ByRef payload As Byte()) As Boolean
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return False
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, body) Then Return False
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        type = header(0)
        payload = message.ToArray()
        Return True
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result (type 4) in packets of at most 4096 bytes.</summary>
    Private Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0, packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function SkipAllHeaders(ByVal payload As Byte()) As BinaryReader
        Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        Return r
    End Function

    ''' <summary>
    ''' An RPC names a procedure, which MariaDB calls with the named parameters, or is sp_executesql
    ''' (id 10): its statement, its parameter list (MariaDB needs none), then the named values.
    ''' </summary>
    Private Function ReadRpc(ByVal payload As Byte(), ByVal db As MySqlConnection) As MySqlCommand
        Dim r As BinaryReader = SkipAllHeaders(payload)
        Dim command As New MySqlCommand() With {.Connection = db}
        Dim nameLength As Integer = r.ReadUInt16()
        If nameLength = &HFFFF Then
            r.ReadUInt16() ' the procedure id: sp_executesql is the only one SqlClient sends here
        Else
            command.CommandText = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
            command.CommandType = CommandType.StoredProcedure
        End If
        r.ReadUInt16() ' option flags
        Dim position As Integer = 0
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status flags
            Dim value As Object = ReadValue(r)
            If command.CommandText = "" Then
                command.CommandText = CStr(value)
            ElseIf command.CommandType = CommandType.StoredProcedure OrElse position > 1 Then
                command.Parameters.AddWithValue(name, value)
            End If
            position += 1
        End While
        Return command
    End Function

    ''' <summary>Reads a parameter's TYPE_INFO and value, for the types that the site sends.</summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6E, &H6F ' INTN, BITN, MONEYN, DATETIMN
                r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                If type = &H68 Then Return r.ReadByte() <> 0
                If type = &H6E Then Return (CLng(r.ReadInt32()) << 32 Or r.ReadUInt32()) / 10000D
                If type = &H6F Then Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10 / 3)
                Return r.ReadInt32()
            Case &H6C ' NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim bits(15) As Byte
                r.Read(bits, 0, length - 1)
                Return New Decimal(BitConverter.ToInt32(bits, 0), BitConverter.ToInt32(bits, 4), BitConverter.ToInt32(bits, 8), Not positive, scale)
            Case &HE7 ' NVARCHAR
                r.ReadUInt16() : r.ReadBytes(5)
                Dim length As Integer = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            Case &H63 ' NTEXT
                r.ReadInt32() : r.ReadBytes(5)
                Dim length As Integer = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
        End Select
        ' Only the types above are read. Any other parameter type raises this, and Execute turns
        ' it into an error for the client, while SQL Server takes every TDS type.
        Throw New NotSupportedException("TDS type 0x" & type.ToString("X2"))
    End Function

    ''' <summary>
    ''' Runs the command in MariaDB and writes each result set, its count, and the closing DONE (a
    ''' batch) or RETURNSTATUS and DONEPROC (an RPC, whose inner counts are DONEINPROC). An error, in
    ''' MariaDB or in reading the request, becomes an ERROR token, which SqlClient raises as a
    ''' SqlException.
    ''' </summary>
    Private Sub Execute(ByVal w As BinaryWriter, ByVal read As Func(Of MySqlCommand), ByVal doneToken As Byte)
        Dim count As Long = 0, status As Integer = 0
        Try
            Using command As MySqlCommand = read(), reader As MySqlDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        count = WriteResultSet(w, reader)
                        WriteDone(w, doneToken, &H11, count)
                    End If
                Loop While reader.NextResult()
                count = reader.RecordsAffected
            End Using
        Catch ex As Exception
            WriteToken(w, &HAA, Sub(t)
                                    ' The number is MariaDB's own error number, or 50000 for any
                                    ' other exception, with state 1 and class 16 every time, so it
                                    ' does not match what SQL Server would give for the same
                                    ' fault.
                                    t.Write(If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000)) : t.Write(CByte(1)) : t.Write(CByte(16))
                                    t.Write(CUShort(ex.Message.Length)) : t.Write(ex.Message.ToCharArray())
                                    WriteBVarChar(t, "SqlServer stand-in") : WriteBVarChar(t, "") : t.Write(1)
                                End Sub)
            status = 2
        End Try
        If doneToken = &HFD Then
            WriteDone(w, &HFD, status Or If(count >= 0, &H10, 0), Math.Max(count, 0))
        Else
            ' The return status written here is always 0, whatever the procedure does, whereas SQL
            ' Server sends the value that the procedure returns.
            w.Write(CByte(&H79)) : w.Write(0)
            WriteDone(w, &HFE, status, 0)
        End If
    End Sub

    ''' <summary>COLMETADATA and one ROW a record; returns the number of rows.</summary>
    Private Function WriteResultSet(ByVal w As BinaryWriter, ByVal reader As MySqlDataReader) As Long
        Dim schema = reader.GetColumnSchema()
        Dim types(reader.FieldCount - 1)() As Byte
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Select Case Type.GetTypeCode(reader.GetFieldType(i))
                Case TypeCode.Boolean : types(i) = New Byte() {&H68, 1}
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : types(i) = New Byte() {&H26, 4}
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : types(i) = New Byte() {&H26, 8}
                Case TypeCode.Decimal : types(i) = New Byte() {&H6A, 17, 38, CByte(schema(i).NumericScale.GetValueOrDefault())}
                Case TypeCode.Single, TypeCode.Double : types(i) = New Byte() {&H6D, 8}
                Case TypeCode.DateTime : types(i) = New Byte() {&H6F, 8}
                ' Every other field type, such as a GUID or a byte array, is sent as text made by
                ' Convert.ToString, so SqlClient hands it back as a string where SQL Server would
                ' keep the column's own type.
                Case Else : types(i) = New Byte() {&HE7, &H40, &H1F}.Concat(Collation).ToArray() ' NVARCHAR(4000)
            End Select
            w.Write(0) : w.Write(CUShort(1)) ' user type, flags: nullable
            w.Write(types(i))
            WriteBVarChar(w, reader.GetName(i))
        Next
        Dim rows As Long = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(i)
                If value Is DBNull.Value Then
                    If types(i)(0) = &HE7 Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case types(i)(0)
                    Case &H68 : w.Write(CByte(1)) : w.Write(CBool(value))
                    Case &H26
                        w.Write(types(i)(1))
                        If types(i)(1) = 4 Then w.Write(Convert.ToInt32(value)) Else w.Write(Convert.ToInt64(value))
                    Case &H6A
                        Dim number As Decimal = CDec(value)
                        Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(number) * CDec(Math.Pow(10, types(i)(3)))))
                        w.Write(CByte(17)) : w.Write(CByte(If(number < 0, 0, 1)))
                        w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                    Case &H6D : w.Write(CByte(8)) : w.Write(Convert.ToDouble(value))
                    Case &H6F
                        Dim moment As DateTime = CDate(value)
                        w.Write(CByte(8)) : w.Write((moment.Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim text As String = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                        w.Write(CUShort(text.Length * 2)) : w.Write(text.ToCharArray())
                End Select
            Next
            rows += 1
        End While
        Return rows
    End Function

    ''' <summary>A token whose body starts with its length (ENVCHANGE, LOGINACK, ERROR).</summary>
    Private Sub WriteToken(ByVal w As BinaryWriter, ByVal token As Byte, ByVal body As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream()
        body(New BinaryWriter(buffer, Encoding.Unicode))
        w.Write(token) : w.Write(CUShort(buffer.Length)) : w.Write(buffer.ToArray())
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

    Private Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length)) : w.Write(text.ToCharArray())
    End Sub

End Module
