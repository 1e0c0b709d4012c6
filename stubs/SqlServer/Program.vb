' SQL Server stand-in for LizMig, not Microsoft SQL Server: it serves the part of SQL Server's
' TDS protocol that LizMig's System.Data.SqlClient calls send, on a loopback port, and hands every
' statement to SQLite through Mono.Data.Sqlite as it comes.
' Start: mono SqlServer.exe DATABASEFILE PORT
Module Program

    ''' <summary>
    ''' The one SQLite connection; a request holds it alone while its statements run.
    ''' </summary>
    Friend Database As SqliteConnection

    Sub Main(ByVal args As String())
        Database = New SqliteConnection("Data Source=" & args(0))
        Database.Open()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(1) & " with " & args(0))
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Dim thread As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

End Module

''' <summary>
''' One client connection: reads its TDS messages and answers each with one reply.
''' </summary>
Class Session

    Private Const Done As Byte = &HFD, DoneProc As Byte = &HFE, DoneInProc As Byte = &HFF
    Private Const More As Integer = 1, Failed As Integer = 2, Count As Integer = &H10
    ' LCID 1033, case-insensitive, sort order 52 (code page 1252).
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private ReadOnly Reply As New IO.MemoryStream
    Private ReadOnly Out As New IO.BinaryWriter(Reply)
    Private PacketSize As Integer = 4096

    Public Sub New(ByVal client As TcpClient)
        Me.Client = client
        Stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte
            Dim message As Byte() = Receive(type)
            While message IsNot Nothing
                Select Case type
                    Case &H12
                        ' PRELOGIN: VERSION 13.0, ENCRYPTION 2 (not supported, so the client goes on
                        ' in clear), INSTOPT and MARS 0.
                        Out.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 13, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10
                        Login(message)
                    Case 1
                        ' SQL batch: ALL_HEADERS, then the text.
                        Dim headers As Integer = BitConverter.ToInt32(message, 0)
                        Execute(Text.Encoding.Unicode.GetString(message, headers, message.Length - headers), New List(Of KeyValuePair(Of String, Object)), Done)
                    Case 3
                        Rpc(message)
                End Select
                Send()
                message = Receive(type)
            End While
        Catch ex As IO.IOException
        Finally
            Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Answers LOGIN7 for any user and password, then sends in packets of the size it asked for.
    ''' </summary>
    Private Sub Login(ByVal message As Byte())
        Dim size As Integer = BitConverter.ToInt32(message, 8)
        Dim database As String = Text.Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        Token(&HAD, {1, &H74, 0, 0, 4}, BVarChar("SQL Server stand-in"), {13, 0, 0, 0})
        Token(&HE3, {1}, BVarChar(If(database = "", "master", database)), BVarChar("master"))
        Token(&HE3, {7, 5}, Collation, {0})
        Token(&HE3, {4}, BVarChar(size.ToString()), BVarChar(PacketSize.ToString()))
        EndWith(Done, 0, 0, 0)
        Send()
        PacketSize = size
    End Sub

    ''' <summary>
    ''' Runs sp_executesql with its typed parameters; any other procedure is not found.
    ''' </summary>
    Private Sub Rpc(ByVal m As Byte())
        Dim pos As Integer = BitConverter.ToInt32(m, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(m, pos)
        Dim procedure As String
        If nameLength = &HFFFF Then
            Dim id As Integer = BitConverter.ToUInt16(m, pos + 2)
            procedure = If(id = 10, "sp_executesql", "#" & id)
            pos += 4
        Else
            procedure = Text.Encoding.Unicode.GetString(m, pos + 2, nameLength * 2)
            pos += 2 + nameLength * 2
        End If
        pos += 2
        If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ErrorToken(2812, "Could not find stored procedure '" & procedure & "'.")
            EndWith(DoneProc, Failed, 0, 0)
            Return
        End If
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While pos < m.Length
            Dim name As String = Text.Encoding.Unicode.GetString(m, pos + 1, m(pos) * 2)
            pos += 2 + m(pos) * 2
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(m, pos)))
        End While
        ' The statement, the declaration of the parameters, then the parameters.
        Execute(CStr(values(0).Value), values.Skip(2), DoneInProc)
    End Sub

    ''' <summary>
    ''' Reads one parameter value from TYPE_INFO on: int and bigint, bit, datetime, nvarchar (PLP
    ''' when its maximum length is &amp;HFFFF), or NULL of each.
    ''' </summary>
    Private Function ReadValue(ByVal m As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = m(pos)
        If type = &HE7 Then
            Dim plp As Boolean = BitConverter.ToUInt16(m, pos + 1) = &HFFFF
            pos += 8
            If Not plp Then
                Dim length As Integer = BitConverter.ToUInt16(m, pos)
                pos += 2
                If length = &HFFFF Then Return DBNull.Value
                pos += length
                Return Text.Encoding.Unicode.GetString(m, pos - length, length)
            End If
            Dim total As ULong = BitConverter.ToUInt64(m, pos)
            pos += 8
            If total = ULong.MaxValue Then Return DBNull.Value
            Dim chunks As New IO.MemoryStream
            Dim chunk As Integer = BitConverter.ToInt32(m, pos)
            While chunk > 0
                chunks.Write(m, pos + 4, chunk)
                pos += 4 + chunk
                chunk = BitConverter.ToInt32(m, pos)
            End While
            pos += 4
            Return Text.Encoding.Unicode.GetString(chunks.ToArray())
        End If
        Dim size As Integer = m(pos + 2)
        Dim at As Integer = pos + 3
        pos = at + size
        If size = 0 Then Return DBNull.Value
        Select Case type
            Case &H26
                Return If(size = 8, BitConverter.ToInt64(m, at), BitConverter.ToInt32(m, at))
            Case &H68
                Return If(m(at) = 0, 0, 1)
            Case &H6F
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(BitConverter.ToUInt32(m, at + 4) / 0.3).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        End Select
        Throw New NotSupportedException("parameter type " & type)
    End Function

    ''' <summary>
    ''' Runs each statement of text on SQLite with the parameters bound by their @names, and answers
    ''' each with its result set and its own done token (done: DONE in a batch, DONEINPROC in an
    ''' RPC); an error ends the request with an ERROR token.
    ''' </summary>
    Private Sub Execute(ByVal text As String, ByVal parameters As IEnumerable(Of KeyValuePair(Of String, Object)), ByVal statementDone As Byte)
        Dim last As Byte = If(statementDone = DoneInProc, DoneProc, Done)
        Dim statements As List(Of String) = Split(text)
        SyncLock Program.Database
            Try
                For i As Integer = 0 To statements.Count - 1
                    Dim status As Integer = Count Or If(i < statements.Count - 1 OrElse statementDone = DoneInProc, More, 0)
                    Using command As New SqliteCommand(statements(i), Program.Database)
                        For Each p As KeyValuePair(Of String, Object) In parameters
                            command.Parameters.AddWithValue(p.Key, p.Value)
                        Next
                        Using reader As SqliteDataReader = command.ExecuteReader()
                            If reader.FieldCount = 0 Then
                                EndWith(statementDone, status, 0, Math.Max(0, reader.RecordsAffected))
                            Else
                                EndWith(statementDone, status, &HC1, Result(reader))
                            End If
                        End Using
                    End Using
                Next
                If statementDone = DoneInProc OrElse statements.Count = 0 Then EndWith(last, 0, 0, 0)
            Catch ex As Exception
                ErrorToken(50000, ex.Message)
                EndWith(last, Failed, 0, 0)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes COLMETADATA and a ROW for each row; returns the number of rows.
    ''' </summary>
    Private Function Result(ByVal reader As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim types(reader.FieldCount - 1) As String
        Out.Write(CByte(&H81))
        Out.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim column As Integer = i
            types(i) = ColumnType(reader.GetDataTypeName(i), rows.Select(Function(r) r(column)).FirstOrDefault(Function(v) Not TypeOf v Is DBNull))
            Out.Write(0UI)
            Out.Write(CUShort(1))
            Select Case types(i)
                Case "int" : Out.Write(New Byte() {&H26, 4})
                Case "bigint" : Out.Write(New Byte() {&H26, 8})
                Case "bit" : Out.Write(New Byte() {&H68, 1})
                Case "datetime" : Out.Write(New Byte() {&H6F, 8})
                Case "float" : Out.Write(New Byte() {&H6D, 8})
                Case Else : Out.Write(New Byte() {&HE7, &HFF, &HFF}) : Out.Write(Collation)
            End Select
            Out.Write(BVarChar(reader.GetName(i)))
        Next
        For Each values As Object() In rows
            Out.Write(CByte(&HD1))
            For i As Integer = 0 To values.Length - 1
                WriteValue(types(i), values(i))
            Next
        Next
        Return rows.Count
    End Function

    ''' <summary>
    ''' The type of a column from its declared type or, for a computed column, from its value.
    ''' </summary>
    Private Shared Function ColumnType(ByVal declared As String, ByVal value As Object) As String
        declared = declared.ToLowerInvariant()
        If declared = "" Then declared = If(TypeOf value Is Long, "bigint", If(TypeOf value Is Double, "float", "nvarchar"))
        For Each type As String In {"bigint", "int", "bit", "date", "float", "real"}
            If declared.Contains(type) Then Return If(type = "date", "datetime", If(type = "real", "float", type))
        Next
        Return "nvarchar"
    End Function

    Private Sub WriteValue(ByVal type As String, ByVal value As Object)
        If TypeOf value Is DBNull Then
            If type = "nvarchar" Then Out.Write(ULong.MaxValue) Else Out.Write(CByte(0))
            Return
        End If
        Select Case type
            Case "int" : Out.Write(CByte(4)) : Out.Write(Convert.ToInt32(value))
            Case "bigint" : Out.Write(CByte(8)) : Out.Write(Convert.ToInt64(value))
            Case "bit" : Out.Write(CByte(1)) : Out.Write(Convert.ToBoolean(value))
            Case "float" : Out.Write(CByte(8)) : Out.Write(Convert.ToDouble(value))
            Case "datetime"
                ' Days since 1900-01-01 and three hundredths of a second since midnight.
                Dim time As Date = If(TypeOf value Is Date, CDate(value), Date.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture))
                Out.Write(CByte(8))
                Out.Write(CInt((time.Date - New Date(1900, 1, 1)).TotalDays))
                Out.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                ' PLP: the whole length, one chunk, and the terminating chunk of length 0.
                Dim data As Byte() = Text.Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                Out.Write(CULng(data.Length))
                If data.Length > 0 Then Out.Write(data.Length) : Out.Write(data)
                Out.Write(0)
        End Select
    End Sub

    ''' <summary>
    ''' Splits text at the semicolons outside quotes and comments.
    ''' </summary>
    Private Shared Function Split(ByVal text As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim start As Integer = 0
        Dim quoted As Boolean = False
        Dim i As Integer = 0
        While i <= text.Length
            If i = text.Length OrElse (text(i) = ";"c AndAlso Not quoted) Then
                If text.Substring(start, i - start).Trim() <> "" Then statements.Add(text.Substring(start, i - start))
                start = i + 1
            ElseIf text(i) = "'"c Then
                quoted = Not quoted
            ElseIf Not quoted AndAlso String.CompareOrdinal(text, i, "--", 0, 2) = 0 Then
                i = text.IndexOf(ControlChars.Lf, i)
                If i < 0 Then i = text.Length - 1
            End If
            i += 1
        End While
        Return statements
    End Function

    Private Sub ErrorToken(ByVal number As Integer, ByVal message As String)
        Token(&HAA, BitConverter.GetBytes(number), {1, 16}, BitConverter.GetBytes(CUShort(message.Length)), Text.Encoding.Unicode.GetBytes(message), BVarChar("SqlServer"), {0}, BitConverter.GetBytes(1))
    End Sub

    Private Sub EndWith(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal rows As Long)
        Out.Write(token)
        Out.Write(CUShort(status))
        Out.Write(CUShort(command))
        Out.Write(rows)
    End Sub

    Private Sub Token(ByVal type As Byte, ByVal ParamArray parts As Byte()())
        Dim body As New IO.MemoryStream
        For Each part As Byte() In parts
            body.Write(part, 0, part.Length)
        Next
        Out.Write(type)
        Out.Write(CUShort(body.Length))
        Out.Write(body.ToArray())
    End Sub

    Private Shared Function BVarChar(ByVal value As String) As Byte()
        Return {CByte(value.Length)}.Concat(Text.Encoding.Unicode.GetBytes(value)).ToArray()
    End Function

    ''' <summary>
    ''' Reads one message: its packets up to the one marked end of message.
    ''' </summary>
    Private Function Receive(ByRef type As Byte) As Byte()
        Dim message As New IO.MemoryStream
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = ReadExactly(header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n As Integer = Stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends the reply in packets of at most PacketSize bytes, the last marked end of message.
    ''' </summary>
    Private Sub Send()
        Dim data As Byte() = Reply.ToArray()
        If data.Length = 0 Then Return
        Reply.SetLength(0)
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim final As Boolean = offset + size = data.Length
            Stream.Write(New Byte() {4, CByte(If(final, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, CByte(id Mod 256), 0}, 0, 8)
            Stream.Write(data, offset, size)
            offset += size
            id += 1
            If final Then Return
        Loop
    End Sub

End Class
