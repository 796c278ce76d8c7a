' Stand-in for SQL Server, for running and testing the meter report web service on this machine.
' It listens on 127.0.0.1:1433 and speaks the part of TDS 7.4 that SqlClient uses here: PRELOGIN
' (encryption not supported), LOGIN7 (any login is accepted) and RPC calls of sp_executesql. Each
' statement runs on an in-memory SQLite database whose tables are created from the schema file
' named on the command line.
Module Program

    Dim Db As SqliteConnection

    Sub Main(ByVal args As String())
        Db = New SqliteConnection("Data Source=:memory:")
        Db.Open()
        Using cmd As New SqliteCommand(File.ReadAllText(args(0)), Db)
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim type As Byte
            Dim message As Byte() = ReadMessage(stream, type)
            While message IsNot Nothing
                ' Any other packet type, such as a SQL batch or an attention signal, is skipped
                ' here with no reply at all, whereas SQL Server answers every request it receives.
                Select Case type
                    Case &H12
                        ' PRELOGIN: VERSION 12.0.4000, ENCRYPTION = ENCRYPT_NOT_SUP
                        Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, &HF, &HA0, 0, 0, 2})
                    Case &H10
                        Send(stream, LoginAck())
                    Case 3
                        Send(stream, RunRpc(message))
                End Select
                message = ReadMessage(stream, type)
            End While
        End Using
    End Sub

    ' Reads the packets of one message up to the one whose status has END OF MESSAGE set.
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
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

    ' Sends a reply (packet type 4) in packets of at most 4096 bytes.
    Private Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim total As Integer = size + 8
            ' The packet ID byte is always 1 in this stub, while SQL Server numbers the packets of
            ' a message in sequence.
            stream.Write(New Byte() {4, If(last, 1, 0), CByte(total \ 256), CByte(total Mod 256), 0, 0, 1, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

    Private Function LoginAck() As Byte()
        Dim token As New MemoryStream
        Dim w As New BinaryWriter(token)
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(w, "SqlServerStub")
        w.Write(New Byte() {12, 0, &HF, &HA0})
        Dim reply As New MemoryStream
        w = New BinaryWriter(reply)
        w.Write(CByte(&HAD))
        w.Write(CUShort(token.Length))
        w.Write(token.ToArray())
        ' ENVCHANGE of the collation, which SqlClient needs for string parameters
        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        WriteDone(w, 0, 0)
        Return reply.ToArray()
    End Function

    ' Runs an RPC request of sp_executesql: its first parameter is the statement, its second the
    ' declaration of the parameters that follow.
    Private Function RunRpc(ByVal message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        ' The procedure ID is read and thrown away, so any procedure called by number is run as
        ' sp_executesql here, unlike SQL Server, which runs the procedure with that ID.
        If r.ReadUInt16() = &HFFFF Then r.ReadUInt16() Else Throw New NotSupportedException("RPC by name")
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Dim reply As New MemoryStream
        Dim w As New BinaryWriter(reply)
        Try
            SyncLock Db
                Using cmd As New SqliteCommand(CStr(values(0).Value), Db)
                    For Each p In values.Skip(2)
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        WriteRows(w, reader)
                    End Using
                End Using
            End SyncLock
        Catch ex As SqliteException
            ' ERROR token, then DONE with DONE_ERROR
            Dim token As New MemoryStream
            Dim e As New BinaryWriter(token)
            ' Every SQLite error is reported with number 50000, state 1 and class 16, whereas SQL
            ' Server sends the number and severity of the actual error.
            e.Write(50000)
            e.Write(New Byte() {1, 16})
            e.Write(CUShort(ex.Message.Length))
            e.Write(Encoding.Unicode.GetBytes(ex.Message))
            WriteBVarChar(e, "SqlServerStub")
            WriteBVarChar(e, "")
            e.Write(1)
            w.Write(CByte(&HAA))
            w.Write(CUShort(token.Length))
            w.Write(token.ToArray())
            WriteDone(w, 2, 0)
        End Try
        Return reply.ToArray()
    End Function

    ' Reads a parameter's TYPE_INFO and value: NVARCHAR, or INTN, BITN and DATETIMN.
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        If type = &HE7 Then
            r.ReadBytes(7)
            Dim size As UShort = r.ReadUInt16()
            If size = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(size))
        End If
        r.ReadByte()
        If r.ReadByte() = 0 Then Return DBNull.Value
        Select Case type
            Case &H68
                Return r.ReadByte() <> 0
            Case &H26
                Return r.ReadInt32()
            ' Any parameter type other than NVARCHAR, BITN and INTN is read as DATETIMN, and INTN
            ' is always read as four bytes, whereas SQL Server decodes each type and length as
            ' declared.
            Case Else
                Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
        End Select
    End Function

    ' Writes COLMETADATA and a ROW for each row, typed by the columns' declared types, then DONE.
    Private Sub WriteRows(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader)
        Dim count As Long = 0
        If reader.FieldCount > 0 Then
            Dim types(reader.FieldCount - 1) As String
            w.Write(CByte(&H81))
            w.Write(CUShort(reader.FieldCount))
            For i As Integer = 0 To reader.FieldCount - 1
                types(i) = reader.GetDataTypeName(i).ToLowerInvariant()
                w.Write(0)
                w.Write(CUShort(1))
                Select Case types(i)
                    Case "bit" : w.Write(New Byte() {&H68, 1})
                    Case "int" : w.Write(New Byte() {&H26, 4})
                    Case "datetime" : w.Write(New Byte() {&H6F, 8})
                    ' Any declared type other than bit, int and datetime is sent as NVARCHAR text,
                    ' whereas SQL Server reports each column's real type.
                    Case Else : w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                End Select
                WriteBVarChar(w, reader.GetName(i))
            Next
            While reader.Read()
                count += 1
                w.Write(CByte(&HD1))
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim value As Object = reader.GetValue(i)
                    If IsDBNull(value) Then
                        If types(i) = "bit" OrElse types(i) = "int" OrElse types(i) = "datetime" Then w.Write(CByte(0)) Else w.Write(&HFFFFUS)
                        Continue For
                    End If
                    Select Case types(i)
                        Case "bit"
                            w.Write(New Byte() {1, If(Convert.ToBoolean(value), 1, 0)})
                        Case "int"
                            w.Write(CByte(4))
                            w.Write(Convert.ToInt32(value))
                        Case "datetime"
                            Dim time As DateTime = Convert.ToDateTime(value)
                            w.Write(CByte(8))
                            w.Write(CInt((time.Date - New DateTime(1900, 1, 1)).TotalDays))
                            w.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3)))
                        Case Else
                            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value))
                            w.Write(CUShort(text.Length))
                            w.Write(text)
                    End Select
                Next
            End While
        Else
            count = reader.RecordsAffected
        End If
        WriteDone(w, &H10, count)
    End Sub

    Private Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal status As UShort, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

End Module
