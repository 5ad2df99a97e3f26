' Stand-in for SQL Server: answers System.Data.SqlClient in TDS 7.4 (MS-TDS) on 127.0.0.1 without encryption,
' and runs each SQL batch on one SQLite database file per catalog.
' Usage: SqlServer PORT USER PASSWORD FOLDER
Module SqlServer
    Private user, password, folder As String

    Sub Main(args As String())
        user = args(1)
        password = args(2)
        ' The folder and the database name come from outside without checks, so any catalog name
        ' opens or creates a SQLite file of that name here, where SQL Server refuses a login to a
        ' database that does not exist.
        folder = Directory.CreateDirectory(args(3)).FullName
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim con As SqliteConnection = Nothing, type As Byte
        Using client
            Dim stream = client.GetStream()
            Do
                Dim message = Receive(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New MemoryStream, w As New BinaryWriter(reply)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION 16.0, ENCRYPTION not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        con = Login(w, message)
                    Case &H1 ' SQL batch: ALL_HEADERS, then the SQL
                        Dim headers = BitConverter.ToInt32(message, 0)
                        Batch(w, con, Encoding.Unicode.GetString(message, headers, message.Length - headers))
                    Case Else
                        ' Only PRELOGIN, LOGIN7 and SQL batch messages are served; an RPC request
                        ' or an attention gets error 50000 here, where SQL Server carries them
                        ' out.
                        [Error](w, 50000, 16, "Message type " & type & " is not supported")
                End Select
                Send(stream, reply.ToArray())
            Loop Until con Is Nothing AndAlso type = &H10
        End Using
        con?.Dispose()
    End Sub

    ' One client message: the data of its packets, up to the one whose status has the last-packet bit.
    Private Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Try
            Do
                stream.ReadExactly(header)
                type = header(0)
                Dim data(header(2) * 256 + header(3) - 9) As Byte
                stream.ReadExactly(data)
                message.Write(data)
            Loop Until (header(1) And 1) = 1
        Catch ex As IOException
            Return Nothing
        End Try
        Return message.ToArray()
    End Function

    ' The reply in packets of type 4 of at most 4096 bytes, the last one marked.
    Private Sub Send(stream As Stream, data As Byte())
        Dim offset = 0, id = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0})
            stream.Write(data, offset, size)
            offset += size
            id += 1
        Loop Until offset = data.Length
    End Sub

    ' LOGIN7: UserName, Password and Database from their offset and length pairs at byte 36 on.
    Private Function Login(w As BinaryWriter, message As Byte()) As SqliteConnection
        Dim field = Function(n As Integer) Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 36 + 4 * n), 2 * BitConverter.ToUInt16(message, 38 + 4 * n))
        For i = BitConverter.ToUInt16(message, 44) To BitConverter.ToUInt16(message, 44) + 2 * BitConverter.ToUInt16(message, 46) - 1
            Dim b = message(i) Xor &HA5
            message(i) = ((b << 4) Or (b >> 4)) And 255
        Next
        If field(1) <> user OrElse field(2) <> password Then
            [Error](w, 18456, 14, "Login failed for user '" & field(1) & "'.")
            Return Nothing
        End If
        Dim database = If(field(8) = "", "master", field(8))
        Token(w, &HE3, Sub(b)
                           b.Write(CByte(1))
                           VarChar(b, database)
                           VarChar(b, "")
                       End Sub)
        Token(w, &HAD, Sub(b)
                           b.Write(New Byte() {1, &H74, 0, 0, 4})
                           VarChar(b, "SQLite stand-in")
                           b.Write(New Byte() {16, 0, 0, 0})
                       End Sub)
        Done(w, 0, 0)
        Dim con As New SqliteConnection("Data Source=" & Path.Combine(folder, database & ".db"))
        con.Open()
        Return con
    End Function

    ' Each statement's rows as a result; then the count of rows changed, or SQLite's error.
    Private Sub Batch(w As BinaryWriter, con As SqliteConnection, sql As String)
        Try
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                Using reader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then Result(w, reader)
                    Loop While reader.NextResult()
                    Done(w, &H10, Math.Max(reader.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            ' Every failure is reported as number 50000 with SQLite's own message text, where SQL
            ' Server sends its own number and wording, such as 208 for an invalid object name.
            [Error](w, 50000, 16, ex.Message)
        End Try
    End Sub

    ' COLMETADATA, a ROW a row, DONE with the count. A column is bigint or float where all its values are
    ' SQLite integers or reals, else nvarchar.
    Private Sub Result(w As BinaryWriter, reader As SqliteDataReader)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim types(reader.FieldCount - 1) As Type
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To types.Length - 1
            Dim column = i
            Dim values = rows.Select(Function(r) r(column)).Where(Function(v) Not IsDBNull(v)).ToList()
            ' Column types come from the values rather than the declared types, so an int column
            ' reads back as Long, where SQL Server would give Integer.
            types(i) = If(values.All(Function(v) TypeOf v Is Long), GetType(Long), If(values.All(Function(v) TypeOf v Is Double), GetType(Double), GetType(String)))
            w.Write(0)
            w.Write(CUShort(1))
            If types(i) Is GetType(Long) Then
                w.Write(New Byte() {&H26, 8})
            ElseIf types(i) Is GetType(Double) Then
                w.Write(New Byte() {&H6D, 8})
            Else
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            VarChar(w, reader.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To types.Length - 1
                If types(i) Is GetType(String) Then
                    Dim text = If(IsDBNull(row(i)), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(row(i))))
                    w.Write(CUShort(If(text Is Nothing, &HFFFF, text.Length)))
                    If text IsNot Nothing Then w.Write(text)
                ElseIf IsDBNull(row(i)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    w.Write(row(i))
                End If
            Next
        Next
        Done(w, &H11, rows.Count)
    End Sub

    Private Sub [Error](w As BinaryWriter, number As Integer, severity As Byte, text As String)
        Token(w, &HAA, Sub(b)
                           b.Write(number)
                           b.Write(New Byte() {1, severity})
                           b.Write(CUShort(text.Length))
                           b.Write(Encoding.Unicode.GetBytes(text))
                           b.Write(New Byte() {0, 0, 0, 0, 0, 0})
                       End Sub)
        Done(w, 2, 0)
    End Sub

    Private Sub Done(w As BinaryWriter, status As UShort, count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    ' A token whose body follows its length.
    Private Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim data As New MemoryStream
        body(New BinaryWriter(data))
        w.Write(type)
        w.Write(CUShort(data.Length))
        w.Write(data.ToArray())
    End Sub

    Private Sub VarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Module
