''' <summary>
''' Stand-in for SQL Server, for trying and testing ScriptRunner where no SQL Server can be had: not
''' SQL Server, but a small TDS listener on 127.0.0.1 that hands each batch to SQLite through
''' Microsoft.Data.Sqlite. Plain TCP only (no encryption), SQL logins only.
''' Start: dotnet run --project stubs -- PORT DATAFOLDER USER PASSWORD
''' </summary>
Module SqlServerStandIn
    Private Const ServerName As String = "SqlServerStandIn"
    ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private m_dataFolder, m_user, m_password As String

    Sub Main(args As String())
        m_dataFolder = args(1)
        m_user = args(2)
        m_password = args(3)
        Directory.CreateDirectory(m_dataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1,{0}", args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thread As New Threading.Thread(Sub() Serve(client))
            thread.IsBackground = True
            thread.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Answers one client's messages in turn: PRELOGIN, LOGIN7, then SQL batches.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Dim packetSize As Integer = 4096
        Dim database As SqliteConnection = Nothing
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim type As Byte
                Do
                    Dim data As Byte() = ReadMessage(stream, type)
                    If data Is Nothing Then Exit Do
                    Dim answer As New MemoryStream()
                    Dim w As New BinaryWriter(answer)
                    Select Case type
                        Case &H12 ' PRELOGIN: version, then encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7
                            packetSize = BitConverter.ToInt32(data, 8)
                            database = Login(data, w)
                        Case &H1 ' SQL batch: the text follows the headers, whose total length comes first
                            Dim skip As Integer = BitConverter.ToInt32(data, 0)
                            RunBatch(database, Text.Encoding.Unicode.GetString(data, skip, data.Length - skip), w)
                        Case Else ' attention: nothing runs on, so it is acknowledged at once
                            WriteDone(w, &H20, 0)
                    End Select
                    WriteMessage(stream, answer.ToArray(), packetSize)
                Loop While database IsNot Nothing OrElse type = &H12
            End Using
        Catch ex As IOException
        Finally
            If database IsNot Nothing Then database.Dispose()
        End Try
    End Sub

    Private Function Login(data As Byte(), w As BinaryWriter) As SqliteConnection
        Dim user As String = LoginString(data, 40)
        Dim password As Byte() = Text.Encoding.Unicode.GetBytes(LoginString(data, 44))
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = password(i) Xor &HA5
            password(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim integrated As Boolean = (data(25) And &H80) <> 0
        If integrated OrElse user <> m_user OrElse Text.Encoding.Unicode.GetString(password) <> m_password Then
            WriteMessageToken(w, &HAA, 18456, 14, String.Format("Login failed for user '{0}'.", user), 1)
            WriteDone(w, 2, 0)
            Return Nothing
        End If

        Dim name As String = LoginString(data, 68)
        If name = String.Empty Then name = "master"
        Dim database As New SqliteConnection("Data Source=" & Path.Combine(m_dataFolder, name & ".db"))
        database.Open()

        ' LOGINACK: TDS 7.4, program name and version 11.0
        Dim program As Byte() = Text.Encoding.Unicode.GetBytes(ServerName)
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + program.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(ServerName.Length)})
        w.Write(program)
        w.Write(New Byte() {11, 0, 0, 0})
        ' ENVCHANGE: database, collation
        Dim newName As Byte() = Text.Encoding.Unicode.GetBytes(name)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + newName.Length))
        w.Write(New Byte() {1, CByte(name.Length)})
        w.Write(newName)
        w.Write(CByte(0))
        w.Write(CByte(&HE3))
        w.Write(CUShort(8))
        w.Write(New Byte() {7, 5})
        w.Write(Collation)
        w.Write(CByte(0))
        WriteDone(w, 0, 0)
        Return database
    End Function

    ''' <summary>
    ''' A B_VARCHAR of LOGIN7, found through its offset and length (in characters) at position.
    ''' </summary>
    Private Function LoginString(data As Byte(), position As Integer) As String
        Return Text.Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, position), 2 * BitConverter.ToUInt16(data, position + 2))
    End Function

    ''' <summary>
    ''' Runs the batch statement by statement; a line "PRINT expression" is evaluated as SELECT
    ''' expression and answered as an informational message. The first error ends the batch.
    ''' </summary>
    Private Sub RunBatch(database As SqliteConnection, sql As String, w As BinaryWriter)
        Dim print As Text.RegularExpressions.Match =
            Text.RegularExpressions.Regex.Match(sql, "^[ \t]*PRINT[ \t]+(.*?)[ \t]*;?[ \t]*\r?$",
                Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Multiline)
        Dim position As Integer = 0
        Do
            Dim segmentEnd As Integer = If(print.Success, print.Index, sql.Length)
            Dim rest As String = sql.Substring(position, segmentEnd - position)
            While rest.Trim() <> String.Empty
                position = segmentEnd - rest.TrimStart().Length
                If Not RunStatement(database, rest.TrimStart(), LineAt(sql, position), False, rest, w) Then Exit Sub
            End While
            If Not print.Success Then Exit Do
            If Not RunStatement(database, "SELECT " & print.Groups(1).Value, LineAt(sql, print.Index), True, Nothing, w) Then Exit Sub
            position = print.Index + print.Length
            print = print.NextMatch()
        Loop
        WriteDone(w, 0, 0)
    End Sub

    ''' <summary>
    ''' Runs the first statement of sql and writes its result set, its row count or, for a PRINT,
    ''' its first value as a message; tail is what follows the statement. An error is written with
    ''' the statement's line, and False ends the batch.
    ''' </summary>
    Private Function RunStatement(database As SqliteConnection, sql As String, line As Integer, isPrint As Boolean,
                                  ByRef tail As String, w As BinaryWriter) As Boolean
        Dim db As sqlite3 = database.Handle
        Dim stmt As sqlite3_stmt = Nothing
        Dim changes As Integer = raw.sqlite3_total_changes(db)
        Dim code As Integer = raw.sqlite3_prepare_v2(db, sql, stmt, tail)
        Using stmt
            Dim columns As Integer = If(code = raw.SQLITE_OK, raw.sqlite3_column_count(stmt), 0)
            Dim rows As New List(Of Object())
            While (code = raw.SQLITE_OK AndAlso Not stmt.IsInvalid) OrElse code = raw.SQLITE_ROW
                code = raw.sqlite3_step(stmt)
                If code = raw.SQLITE_ROW Then
                    Dim row(columns - 1) As Object
                    For i As Integer = 0 To columns - 1
                        Select Case raw.sqlite3_column_type(stmt, i)
                            Case raw.SQLITE_INTEGER : row(i) = raw.sqlite3_column_int64(stmt, i)
                            Case raw.SQLITE_FLOAT : row(i) = raw.sqlite3_column_double(stmt, i)
                            Case raw.SQLITE_NULL : row(i) = Nothing
                            Case Else : row(i) = raw.sqlite3_column_text(stmt, i).utf8_to_string()
                        End Select
                    Next
                    rows.Add(row)
                End If
            End While
            If code <> raw.SQLITE_DONE AndAlso code <> raw.SQLITE_OK Then
                WriteMessageToken(w, &HAA, code, 16, raw.sqlite3_errmsg(db).utf8_to_string(), line)
                WriteDone(w, 2, 0)
                Return False
            End If
            If isPrint Then
                WriteMessageToken(w, &HAB, 0, 0, Convert.ToString(rows(0)(0), Globalization.CultureInfo.InvariantCulture), line)
            ElseIf columns > 0 Then
                WriteResultSet(w, stmt, rows)
                WriteDone(w, 1, 0)
            ElseIf raw.sqlite3_total_changes(db) > changes Then
                WriteDone(w, &H11, raw.sqlite3_total_changes(db) - changes)
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' COLMETADATA and a ROW a row: a column whose values are all integers is a bigint, all numbers
    ''' a float, anything else an nvarchar(4000).
    ''' </summary>
    Private Sub WriteResultSet(w As BinaryWriter, stmt As sqlite3_stmt, rows As List(Of Object()))
        Dim columns As Integer = raw.sqlite3_column_count(stmt)
        Dim types(columns - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(columns))
        For i As Integer = 0 To columns - 1
            types(i) = &H26
            For Each row As Object() In rows
                If TypeOf row(i) Is Double AndAlso types(i) = &H26 Then types(i) = &H6D
                If TypeOf row(i) Is String Then types(i) = &HE7
            Next
            w.Write(0UI)
            w.Write(CUShort(1))
            w.Write(types(i))
            If types(i) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            WriteString(w, raw.sqlite3_column_name(stmt, i).utf8_to_string(), False)
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To columns - 1
                If row(i) Is Nothing Then
                    If types(i) = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                ElseIf types(i) = &H26 Then
                    w.Write(CByte(8))
                    w.Write(CLng(row(i)))
                ElseIf types(i) = &H6D Then
                    w.Write(CByte(8))
                    w.Write(CDbl(row(i)))
                Else
                    Dim value As Byte() = Text.Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                    w.Write(CUShort(value.Length))
                    w.Write(value)
                End If
            Next
        Next
    End Sub

    Private Function LineAt(sql As String, position As Integer) As Integer
        Return sql.Substring(0, position).Split(ControlChars.Lf).Length
    End Function

    ''' <summary>
    ''' ERROR (&amp;HAA) or INFO (&amp;HAB) token.
    ''' </summary>
    Private Sub WriteMessageToken(w As BinaryWriter, token As Byte, number As Integer, severity As Byte, message As String, line As Integer)
        w.Write(token)
        w.Write(CUShort(14 + 2 * (message.Length + ServerName.Length)))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        WriteString(w, message, True)
        WriteString(w, ServerName, False)
        w.Write(CByte(0))
        w.Write(line)
    End Sub

    ''' <summary>
    ''' DONE token; status 1 more results follow, 2 error, &amp;H10 the count is valid.
    ''' </summary>
    Private Sub WriteDone(w As BinaryWriter, status As UShort, count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Sub WriteString(w As BinaryWriter, value As String, longLength As Boolean)
        If longLength Then w.Write(CUShort(value.Length)) Else w.Write(CByte(value.Length))
        w.Write(Text.Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end of message. Nothing at the end of
    ''' the stream.
    ''' </summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            data.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return data.ToArray()
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim count As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result, split into packets of the client's packet size.
    ''' </summary>
    Private Sub WriteMessage(stream As Stream, data As Byte(), packetSize As Integer)
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim count As Integer = Math.Min(packetSize - 8, data.Length - offset)
            Dim last As Boolean = offset + count = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (count + 8) >> 8, (count + 8) And 255, 0, 0, packet And 255, 0}, 0, 8)
            stream.Write(data, offset, count)
            offset += count
            packet += 1
        Loop Until offset = data.Length
    End Sub

End Module
