' Stand-in for SQL Server: one client connection, spoken to in TDS 7.4 as shared/tds-notes.md
' describes, with its own SQLite connection, transaction and last insert id.
Public Class TdsSession

    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared NextDescriptor As Long = 0
    Private ReadOnly Client As TcpClient
    Private ReadOnly DbFile As String
    Private Stream As NetworkStream
    Private Conn As SqliteConnection
    Private Descriptor() As Byte = Nothing

    Public Sub New(ByVal client As TcpClient, ByVal dbFile As String)
        Me.Client = client
        Me.DbFile = dbFile
    End Sub

    Public Sub Run()
        Try
            Stream = Client.GetStream()
            Do
                Dim msgType As Byte, status As Byte
                Dim msg() As Byte = ReadMessage(msgType, status)
                If msg Is Nothing Then Exit Do
                ' A pooled connection's reset: roll back what the last user left open
                If (status And &H8) <> 0 AndAlso Descriptor IsNot Nothing Then ExecuteRaw("ROLLBACK") : Descriptor = Nothing
                Select Case msgType
                    Case &H12 ' PRELOGIN: encryption not supported
                        Send(New Byte() {&H1, &H0, &H6, &H0, &H1, &HFF, &H2})
                    Case &H10 ' LOGIN7
                        ' Any login name and password are accepted without a check, whereas SQL
                        ' Server rejects wrong credentials with a login error.
                        Conn = OpenDatabase(DbFile)
                        Send(LoginReply())
                    Case &H1 ' SQL batch
                        Dim hdr As Integer = BitConverter.ToInt32(msg, 0)
                        Send(Execute(Encoding.Unicode.GetString(msg, hdr, msg.Length - hdr), New List(Of KeyValuePair(Of String, Object)), False))
                    Case &H3 ' RPC to sp_executesql
                        Send(ExecuteRpc(msg))
                    Case &HE ' transaction manager
                        Send(Transaction(msg))
                    Case &H6 ' attention
                        ' Each request runs to its end before the next message is read, so an
                        ' attention cannot stop one as it does on SQL Server; it is only
                        ' acknowledged with the DONE attention bit.
                        Dim w As New BinaryWriter(New MemoryStream())
                        WriteDone(w, &HFD, &H20, 0, 0)
                        Send(DirectCast(w.BaseStream, MemoryStream).ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            If Conn IsNot Nothing Then Conn.Dispose()
            Client.Close()
        End Try
    End Sub

    ' Reads packets up to the one whose status has the end-of-message bit.
    Private Function ReadMessage(ByRef msgType As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim first As Boolean = True
        Do
            Dim header() As Byte = ReadExact(8)
            If header Is Nothing Then Return Nothing
            Dim payload() As Byte = ReadExact(header(2) * 256 + header(3) - 8)
            If payload Is Nothing Then Return Nothing
            If first Then msgType = header(0) : status = header(1) : first = False
            body.Write(payload, 0, payload.Length)
            If (header(1) And &H1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = Stream.Read(buffer, done, count - done)
            If n <= 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ' Sends a reply split into packets of at most 4096 bytes.
    Private Sub Send(ByVal data() As Byte)
        Dim offset As Integer = 0, packetId As Integer = 1
        Do
            ' Packets are always cut at 4096 bytes, whatever packet size the client asked for in
            ' LOGIN7, which SQL Server would honour.
            Dim n As Integer = Math.Min(4096 - 8, data.Length - offset)
            Dim last As Boolean = offset + n >= data.Length
            Dim header() As Byte = {&H4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(packetId And &HFF), 0}
            Stream.Write(header, 0, 8)
            Stream.Write(data, offset, n)
            offset += n : packetId += 1
            If last Then Exit Do
        Loop
        Stream.Flush()
    End Sub

    Private Function LoginReply() As Byte()
        Dim w As New BinaryWriter(New MemoryStream())
        w.Write(New Byte() {&HE3, &H8, &H0, &H7, &H5, &H9, &H4, &HD0, &H0, &H34, &H0}) ' collation
        Dim program As String = "SQL Server stand-in"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + program.Length * 2 + 4))
        w.Write(New Byte() {&H1, &H74, &H0, &H0, &H4})
        WriteBVarchar(w, program)
        w.Write(New Byte() {&HE, &H0, &HF, &HA0})
        WriteDone(w, &HFD, 0, 0, 0)
        Return DirectCast(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' RPC: ALL_HEADERS, procedure (sp_executesql), option flags, then the SQL text, the
    ' declarations and each named parameter.
    Private Function ExecuteRpc(ByVal msg() As Byte) As Byte()
        Dim pos As Integer = BitConverter.ToInt32(msg, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(msg, pos)
        pos += 2
        ' The procedure name or id is skipped unread, so every RPC runs as sp_executesql, while
        ' SQL Server runs the procedure named.
        pos += If(nameLength = &HFFFF, 2, nameLength * 2)
        pos += 2
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While pos < msg.Length
            Dim n As Integer = msg(pos)
            Dim name As String = Encoding.Unicode.GetString(msg, pos + 1, n * 2)
            pos += 1 + n * 2 + 1
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(msg, pos)))
        End While
        Dim sql As String = Convert.ToString(values(0).Value)
        ' The second parameter, the declaration list, is dropped, so values are not converted to
        ' their declared types as SQL Server would convert them.
        Return Execute(sql, values.GetRange(2, values.Count - 2), True)
    End Function

    ' Reads one parameter's TYPE_INFO and value.
    Private Function ReadValue(ByVal m() As Byte, ByRef pos As Integer) As Object
        Dim t As Byte = m(pos)
        pos += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                Dim length As Integer = m(pos + 1)
                pos += 2
                If length = 0 Then Return DBNull.Value
                Dim start As Integer = pos
                pos += length
                Select Case t
                    Case &H68 : Return m(start) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(m, start)), BitConverter.ToDouble(m, start))
                    Case &H6F
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, start)).AddMinutes(BitConverter.ToUInt16(m, start + 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, start)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, start + 4) * 10 / 3.0))
                    Case Else
                        Select Case length
                            Case 1 : Return CInt(m(start))
                            Case 2 : Return CInt(BitConverter.ToInt16(m, start))
                            Case 4 : Return BitConverter.ToInt32(m, start)
                            Case Else : Return BitConverter.ToInt64(m, start)
                        End Select
                End Select
            Case &HE7, &HA7, &HEF, &HAF ' NVARCHAR, VARCHAR, NCHAR, CHAR
                Dim maxLength As Integer = BitConverter.ToUInt16(m, pos)
                pos += 2 + 5
                Dim bytes() As Byte
                If maxLength = &HFFFF Then
                    If BitConverter.ToUInt64(m, pos) = ULong.MaxValue Then pos += 8 : Return DBNull.Value
                    pos += 8
                    Dim chunks As New MemoryStream()
                    Do
                        Dim chunk As Integer = BitConverter.ToInt32(m, pos)
                        pos += 4
                        If chunk = 0 Then Exit Do
                        chunks.Write(m, pos, chunk)
                        pos += chunk
                    Loop
                    bytes = chunks.ToArray()
                Else
                    Dim length As Integer = BitConverter.ToUInt16(m, pos)
                    pos += 2
                    If length = &HFFFF Then Return DBNull.Value
                    bytes = New Byte(length - 1) {}
                    Array.Copy(m, pos, bytes, 0, length)
                    pos += length
                End If
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(bytes), Encoding.Latin1.GetString(bytes))
            Case &H63, &H23 ' NTEXT, TEXT
                pos += 4 + 5
                Dim length As Integer = BitConverter.ToInt32(m, pos)
                pos += 4
                If length < 0 Then Return DBNull.Value
                pos += length
                Return If(t = &H63, Encoding.Unicode.GetString(m, pos - length, length), Encoding.Latin1.GetString(m, pos - length, length))
            Case &H6C, &H6A ' DECIMALN, NUMERICN
                Dim scale As Byte = m(pos + 2)
                Dim length As Integer = m(pos + 3)
                pos += 4
                If length = 0 Then Return DBNull.Value
                Dim magnitude(15) As Byte
                Array.Copy(m, pos + 1, magnitude, 0, length - 1)
                Dim value As New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), m(pos) = 0, scale)
                pos += length
                ' Decimal and numeric parameters become Double, which can lose digits that SQL
                ' Server keeps exact.
                Return CDbl(value)
            Case Else
                ' Types such as varbinary, uniqueidentifier or datetime2, which SQL Server
                ' accepts, are refused here.
                Throw New NotSupportedException("Parameter type 0x" & t.ToString("X2") & " is not supported by the stand-in.")
        End Select
    End Function

    ' Runs the statement(s) on SQLite and answers with every result set and the rows affected.
    Private Function Execute(ByVal sql As String, ByVal values As List(Of KeyValuePair(Of String, Object)), ByVal rpc As Boolean) As Byte()
        Dim w As New BinaryWriter(New MemoryStream())
        Dim doneToken As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Try
            Dim results As New List(Of Byte())
            Dim affected As Integer
            Using cmd As SqliteCommand = Conn.CreateCommand()
                cmd.CommandText = RewriteSql(sql)
                For Each p As KeyValuePair(Of String, Object) In values
                    cmd.Parameters.AddWithValue(p.Key, ToSqlite(p.Value))
                Next
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then results.Add(ReadResult(r))
                    Loop While r.NextResult()
                    affected = r.RecordsAffected
                End Using
            End Using
            ' The DONE command code comes from the first word of the whole batch, not from each
            ' statement as SQL Server reports it.
            Dim verb As String = sql.TrimStart().Split(" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab)(0).ToUpperInvariant()
            Dim curCmd As Integer = If(verb = "DELETE", &HC4, If(verb = "UPDATE", &HC5, &HC3))
            For i As Integer = 0 To results.Count - 1
                w.Write(results(i))
                Dim more As Boolean = i < results.Count - 1 OrElse affected >= 0
                WriteDone(w, doneToken, &H10 Or If(more, 1, 0), &HC1, 0)
            Next
            If affected >= 0 Then
                WriteDone(w, doneToken, &H10, curCmd, affected)
            ElseIf results.Count = 0 Then
                WriteDone(w, doneToken, 0, 0, 0)
            End If
            If rpc Then WriteProcEnd(w, 0)
        Catch ex As Exception
            WriteError(w, ex.Message)
            WriteDone(w, doneToken, &H2, 0, 0)
            If rpc Then WriteProcEnd(w, &H2)
        End Try
        Return DirectCast(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' A result set, read whole: COLMETADATA and one ROW per row.
    Private Function ReadResult(ByVal r As SqliteDataReader) As Byte()
        Dim count As Integer = r.FieldCount
        Dim declared(count - 1) As String
        For i As Integer = 0 To count - 1
            Try
                declared(i) = r.GetDataTypeName(i).ToUpperInvariant()
            Catch
                declared(i) = ""
            End Try
        Next
        Dim rows As New List(Of Object())
        While r.Read()
            Dim row(count - 1) As Object
            r.GetValues(row)
            rows.Add(row)
        End While
        Dim w As New BinaryWriter(New MemoryStream())
        w.Write(CByte(&H81))
        w.Write(CUShort(count))
        Dim kinds(count - 1) As Char
        For i As Integer = 0 To count - 1
            kinds(i) = ColumnKind(declared(i), rows, i)
            w.Write(0UI)
            w.Write(CUShort(&H9))
            Select Case kinds(i)
                Case "I"c : w.Write(New Byte() {&H26, 4})
                Case "L"c : w.Write(New Byte() {&H26, 8})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "B"c : w.Write(New Byte() {&H68, 1})
                Case "D"c : w.Write(New Byte() {&H6F, 8})
                Case "S"c : w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Collation)
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            End Select
            WriteBVarchar(w, r.GetName(i))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To count - 1
                WriteCell(w, kinds(i), row(i))
            Next
        Next
        Return DirectCast(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' The TDS type of a column: from its declared type where its values fit, else text.
    Private Shared Function ColumnKind(ByVal declared As String, ByVal rows As List(Of Object()), ByVal i As Integer) As Char
        Dim kind As Char = "S"c
        If declared.Contains("BIGINT") Then
            kind = "L"c
        ElseIf declared = "BIT" Then
            kind = "B"c
        ElseIf declared.Contains("INT") Then
            kind = "I"c
        ElseIf declared.Contains("DATE") OrElse declared.Contains("TIME") Then
            kind = "D"c
        ElseIf declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB") OrElse declared.Contains("DEC") OrElse declared.Contains("NUM") OrElse declared.Contains("MONEY") Then
            kind = "F"c
        End If
        For Each row As Object() In rows
            Dim v As Object = row(i)
            If IsDBNull(v) Then Continue For
            Dim d As DateTime
            Select Case kind
                Case "I"c : If Not TypeOf v Is Long Then Return "S"c
                    If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then kind = "L"c
                Case "L"c, "B"c : If Not TypeOf v Is Long Then Return "S"c
                Case "F"c : If Not (TypeOf v Is Double OrElse TypeOf v Is Long) Then Return "S"c
                Case "D"c : If Not DateTime.TryParse(Convert.ToString(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return "S"c
                Case Else : If Convert.ToString(v, Globalization.CultureInfo.InvariantCulture).Length > 4000 Then kind = "M"c
            End Select
        Next
        Return kind
    End Function

    Private Shared Sub WriteCell(ByVal w As BinaryWriter, ByVal kind As Char, ByVal v As Object)
        If IsDBNull(v) Then
            Select Case kind
                Case "S"c : w.Write(UShort.MaxValue)
                Case "M"c : w.Write(ULong.MaxValue)
                Case Else : w.Write(CByte(0))
            End Select
            Return
        End If
        Select Case kind
            Case "I"c : w.Write(CByte(4)) : w.Write(CInt(v))
            Case "L"c : w.Write(CByte(8)) : w.Write(CLng(v))
            Case "F"c : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case "B"c : w.Write(CByte(1)) : w.Write(CByte(If(CLng(v) <> 0, 1, 0)))
            Case "D"c
                Dim d As DateTime = DateTime.Parse(Convert.ToString(v), Globalization.CultureInfo.InvariantCulture)
                w.Write(CByte(8))
                w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case "S"c
                Dim bytes() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                w.Write(CUShort(bytes.Length))
                w.Write(bytes)
            Case Else
                Dim bytes() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                w.Write(CULng(bytes.Length))
                w.Write(bytes.Length)
                w.Write(bytes)
                w.Write(0)
        End Select
    End Sub

    ' SQLite keeps dates as sortable text and booleans as 1 / 0.
    Private Shared Function ToSqlite(ByVal v As Object) As Object
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        Return v
    End Function

    ' Transaction manager request: begin, commit or rollback.
    Private Function Transaction(ByVal msg() As Byte) As Byte()
        Dim w As New BinaryWriter(New MemoryStream())
        Dim request As Integer = BitConverter.ToUInt16(msg, BitConverter.ToInt32(msg, 0))
        Try
            ' Only begin, commit and rollback are acted on, and the isolation level in a begin
            ' request is not read; any other request, such as a save point, gets a plain DONE and
            ' does nothing.
            Select Case request
                Case 5
                    ' BEGIN IMMEDIATE takes SQLite's write lock on the whole file, so another
                    ' session's transaction waits up to the busy timeout, where SQL Server would
                    ' lock only what is touched.
                    ExecuteRaw("BEGIN IMMEDIATE")
                    Descriptor = BitConverter.GetBytes(Interlocked.Increment(NextDescriptor))
                    w.Write(New Byte() {&HE3, &HB, &H0, &H8, &H8}) : w.Write(Descriptor) : w.Write(CByte(0))
                Case 7, 8
                    ExecuteRaw(If(request = 7, "COMMIT", "ROLLBACK"))
                    w.Write(New Byte() {&HE3, &HB, &H0, CByte(If(request = 7, &H9, &HA)), &H0, &H8})
                    w.Write(If(Descriptor, New Byte(7) {}))
                    Descriptor = Nothing
            End Select
            WriteDone(w, &HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(w, ex.Message)
            WriteDone(w, &HFD, &H2, 0, 0)
        End Try
        Return DirectCast(w.BaseStream, MemoryStream).ToArray()
    End Function

    Private Sub ExecuteRaw(ByVal sql As String)
        Using cmd As SqliteCommand = Conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub WriteBVarchar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(curCmd))
        w.Write(count)
    End Sub

    ' RETURNSTATUS and DONEPROC (without the count bit) end an RPC reply.
    Private Shared Sub WriteProcEnd(ByVal w As BinaryWriter, ByVal status As Integer)
        w.Write(New Byte() {&H79, 0, 0, 0, 0})
        WriteDone(w, &HFE, status, &HE0, 0)
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal message As String)
        Dim body As New BinaryWriter(New MemoryStream())
        ' Every failure is reported as error 50000, state 1, severity 16, not with SQL Server's
        ' own error number.
        body.Write(50000)
        body.Write(CByte(1))
        body.Write(CByte(16))
        body.Write(CUShort(message.Length))
        body.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarchar(body, "standin")
        WriteBVarchar(body, "")
        body.Write(1)
        Dim bytes() As Byte = DirectCast(body.BaseStream, MemoryStream).ToArray()
        w.Write(CByte(&HAA))
        w.Write(CUShort(bytes.Length))
        w.Write(bytes)
    End Sub

End Class
