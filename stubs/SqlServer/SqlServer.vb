' Stand-in for SQL Server, which this machine lacks: it answers the part of MS-TDS 7.4 that Form1's
' SqlClient calls use, on the loopback address only, and runs their SQL on SQLite.
' Start: mono SqlServer.exe <port> <user> <password>; a login's database is the file <database>.s3db
' in the working folder.
Public Module SqlServer
    Private LoginName, LoginPassword As String
    ' NVARCHAR(max) with the collation of LCID 1033, sort order 52
    Private ReadOnly NVarCharMax As Byte() = {&HE7, 255, 255, 9, 4, &HD0, 0, &H34}

    Public Sub Main(args As String())
        LoginName = args(1)
        LoginPassword = args(2)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True ' a reply's header and payload go out at once, not a delayed acknowledgement apart
            Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start(client)
        Loop
    End Sub

    Private Sub Serve(client As Object)
        Dim s As Stream = client.GetStream()
        Dim db As SQLiteConnection = Nothing
        Try
            Do
                Dim type As Byte
                Dim message = Receive(s, type)
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply, Encoding.Unicode)
                Select Case type
                    Case 18 ' PRELOGIN: version 15, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 15, 0, 0, 0, 0, 0, 2})
                    Case 16 ' LOGIN7
                        db = Login(message, w)
                    Case 1 ' SQL batch: its text follows ALL_HEADERS
                        Dim start = BitConverter.ToInt32(message, 0)
                        Run(db, New List(Of Object) From {Encoding.Unicode.GetString(message, start, message.Length - start)}, Nothing, w)
                    Case 3 ' RPC
                        Rpc(db, message, w)
                End Select
                Send(s, reply.ToArray())
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' One message: the payloads of its packets, up to the one marked end of message.
    Private Function Receive(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            ReadFully(s, header)
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            ReadFully(s, payload)
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub ReadFully(s As Stream, buffer As Byte())
        Dim done = 0
        While done < buffer.Length
            Dim n = s.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Throw New EndOfStreamException
            done += n
        End While
    End Sub

    ' The reply, as tabular result packets of the client's first packet size, 4096 bytes.
    Private Sub Send(s As Stream, reply As Byte())
        Dim offset = 0, last As Boolean
        Do
            Dim size = Math.Min(4088, reply.Length - offset)
            last = offset + size = reply.Length
            s.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0}, 0, 8)
            s.Write(reply, offset, size)
            offset += size
        Loop Until last
    End Sub

    ' LOGIN7 gives each string's offset and length in characters at a fixed place.
    Private Function Text(m As Byte(), at As Integer, Optional password As Boolean = False) As String
        Dim bytes(BitConverter.ToUInt16(m, at + 2) * 2 - 1) As Byte
        Array.Copy(m, BitConverter.ToUInt16(m, at), bytes, 0, bytes.Length)
        If password Then
            For i = 0 To bytes.Length - 1
                Dim b = bytes(i) Xor &HA5
                bytes(i) = ((b << 4) Or (b >> 4)) And 255
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    Private Function Login(m As Byte(), w As BinaryWriter) As SQLiteConnection
        Dim user = Text(m, 40)
        If user <> LoginName OrElse Text(m, 44, True) <> LoginPassword Then
            Fail(w, 18456, 14, "Login failed for user '" & user & "'.")
            Return Nothing
        End If
        ' Commits go on without waiting for the disk: what a stand-in holds is for tries and tests.
        Dim db As New SQLiteConnection("Synchronous=Off;Data Source=" & Path.GetFullPath(Text(m, 68) & ".s3db"))
        db.Open()
        ' LOGINACK for TDS 7.4 from "SQLite" 15.0, then ENVCHANGE to the collation
        w.Write(New Byte() {&HAD, 22, 0, 1, &H74, 0, 0, 4, 6})
        w.Write("SQLite".ToCharArray())
        w.Write(New Byte() {15, 0, 0, 0, &HE3, 8, 0, 7, 5})
        w.Write(NVarCharMax, 3, 5)
        w.Write(CByte(0))
        Done(w, 0, 0)
        Return db
    End Function

    ' sp_executesql: the statement, the declarations, then the values, bound to SQLite by name.
    Private Sub Rpc(db As SQLiteConnection, m As Byte(), w As BinaryWriter)
        Dim p = BitConverter.ToInt32(m, 0)
        Dim nameLength = BitConverter.ToUInt16(m, p)
        p += If(nameLength = &HFFFF, 6, 4 + nameLength * 2)
        Dim names As New List(Of String), values As New List(Of Object)
        While p < m.Length
            names.Add(Encoding.Unicode.GetString(m, p + 1, m(p) * 2))
            p += m(p) * 2 + 2
            Dim unicode = m(p) = &HE7
            Dim max = BitConverter.ToUInt16(m, p + 1) = &HFFFF
            p += If(unicode, 8, 3)
            Dim value As New MemoryStream
            Dim isNull As Boolean
            If max Then
                isNull = BitConverter.ToInt64(m, p) = -1
                p += 8
                Dim chunk = 1
                Do Until isNull OrElse chunk = 0
                    chunk = BitConverter.ToInt32(m, p)
                    value.Write(m, p + 4, chunk)
                    p += 4 + chunk
                Loop
            Else
                Dim length = BitConverter.ToUInt16(m, p)
                isNull = length = &HFFFF
                If Not isNull Then value.Write(m, p + 2, length) : p += length
                p += 2
            End If
            values.Add(If(isNull, DBNull.Value, If(unicode, Encoding.Unicode.GetString(value.ToArray()), value.ToArray())))
        End While
        Run(db, values, names, w)
    End Sub

    ' Runs values(0) on SQLite with the parameters from values(2) on, and answers each result set and the rows affected.
    Private Sub Run(db As SQLiteConnection, values As List(Of Object), names As List(Of String), w As BinaryWriter)
        Dim sql As String = Regex.Replace(CStr(values(0)), "^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim identityInsert = Regex.Match(sql, "^\s*set\s+identity_insert\s+(\S+)", RegexOptions.IgnoreCase)
        If identityInsert.Success Then
            ' SQLite takes values for its key columns without it; SQL Server refuses it for a table whose
            ' columns have no identity, here one whose declared type names none.
            Using identity As New SQLiteCommand("select count(*) from pragma_table_info(@table) where type like '%identity%'", db)
                identity.Parameters.AddWithValue("@table", identityInsert.Groups(1).Value)
                If CLng(identity.ExecuteScalar()) = 0 Then
                    Fail(w, 8106, 16, "Table '" & identityInsert.Groups(1).Value & "' does not have the identity property. Cannot perform SET operation.")
                    Return
                End If
            End Using
            Done(w, 0, 0)
            Return
        End If
        Try
            Using command As New SQLiteCommand(sql, db)
                For i = 2 To values.Count - 1
                    command.Parameters.AddWithValue(names(i), values(i))
                Next
                Using r = command.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Rows(r, w)
                    Loop While r.NextResult()
                    Done(w, &H10, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            Fail(w, 50000, 16, ex.Message)
        End Try
    End Sub

    ' COLMETADATA with a TDS type for each column's .NET type, then a ROW token a row, then DONE with the count.
    Private Sub Rows(r As SQLiteDataReader, w As BinaryWriter)
        Dim types(r.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case Type.GetTypeCode(r.GetFieldType(i))
                Case TypeCode.DateTime
                    types(i) = &H6F
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    types(i) = &H6D
                Case TypeCode.Boolean, TypeCode.SByte To TypeCode.UInt64
                    types(i) = &H26
                Case Else
                    types(i) = If(r.GetFieldType(i) Is GetType(Byte()), &HA5, &HE7)
            End Select
            If types(i) = &HA5 Then
                w.Write(New Byte() {&HA5, 255, 255})
            ElseIf types(i) = &HE7 Then
                w.Write(NVarCharMax)
            Else
                w.Write(New Byte() {types(i), 8})
            End If
            w.Write(CByte(r.GetName(i).Length))
            w.Write(r.GetName(i).ToCharArray())
        Next
        Dim count = 0
        While r.Read()
            w.Write(CByte(&HD1))
            For i = 0 To r.FieldCount - 1
                Dim v = r.GetValue(i)
                Dim plp = types(i) = &HA5 OrElse types(i) = &HE7
                If IsDBNull(v) Then
                    If plp Then w.Write(-1L) Else w.Write(CByte(0))
                ElseIf plp Then
                    Dim bytes As Byte() = If(TypeOf v Is Byte(), v, Encoding.Unicode.GetBytes(Convert.ToString(v)))
                    w.Write(CLng(bytes.Length))
                    If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                    w.Write(0)
                Else
                    w.Write(CByte(8))
                    If types(i) = &H6F Then
                        Dim d As Date = v
                        w.Write(CInt((d.Date - #1/1/1900#).TotalDays))
                        w.Write(CUInt(d.TimeOfDay.TotalMilliseconds * 0.3))
                    ElseIf types(i) = &H6D Then
                        w.Write(Convert.ToDouble(v))
                    Else
                        w.Write(Convert.ToInt64(v))
                    End If
                End If
            Next
            count += 1
        End While
        Done(w, &H11, count)
    End Sub

    Private Sub Done(w As BinaryWriter, status As UShort, count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    ' ERROR, then DONE with the error bit.
    Private Sub Fail(w As BinaryWriter, number As Integer, severity As Byte, message As String)
        w.Write(CByte(&HAA))
        w.Write(CUShort(14 + message.Length * 2))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        w.Write(CUShort(message.Length))
        w.Write(message.ToCharArray())
        w.Write(New Byte() {0, 0, 1, 0, 0, 0})
        Done(w, 2, 0)
    End Sub
End Module
