' Stand-in for Microsoft SQL Server, which is not to be had here: a small TDS server on 127.0.0.1 that
' takes the program's SqlClient connections (no encryption), hands each statement to PostgreSQL
' through Npgsql and sends the rows back as TDS result sets, and errors as TDS errors.
' Run: mono SqlServerStub.exe PORT "POSTGRESQL CONNECTION STRING"
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql

Module SqlServerStub
    Private strPostgres As String
    Private ReadOnly bytCollation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal args() As String)
        strPostgres = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, Convert.ToInt32(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' One PostgreSQL connection for each client connection, so session settings stay with it.
    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using pg As New NpgsqlConnection(strPostgres), stream As NetworkStream = client.GetStream()
                Dim bytType As Byte
                Do
                    Dim msg() As Byte = ReadMessage(stream, bytType)
                    If msg Is Nothing Then Exit Do
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply)
                    Select Case bytType
                        Case 18 ' PRELOGIN: version, encryption not supported, instance OK, no MARS
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case 16 ' LOGIN7
                            ' The LOGIN7 message is never read, so its user, password and database
                            ' are ignored and every login is accepted. The session works in the
                            ' database named by the PostgreSQL connection string. SQL Server, by
                            ' contrast, checks the credentials and can refuse the login.
                            pg.Open()
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(bytCollation) : w.Write(CByte(0))
                            Dim bytName() As Byte = Encoding.Unicode.GetBytes("AlsaNix stand-in")
                            w.Write(CByte(&HAD)) : w.Write(CUShort(10 + bytName.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(bytName.Length \ 2)}) : w.Write(bytName) : w.Write(New Byte() {15, 0, 0, 0})
                            WriteDone(w, 0, 0)
                        Case 1 ' SQL batch, after its ALL_HEADERS
                            Dim intHeaders As Integer = BitConverter.ToInt32(msg, 0)
                            Run(pg, Encoding.Unicode.GetString(msg, intHeaders, msg.Length - intHeaders), New List(Of NpgsqlParameter), w)
                        Case 3 ' RPC: sp_executesql with its statement, declarations and values
                            RunRpc(pg, msg, w)
                        Case Else ' attention
                            WriteDone(w, &H20, 0)
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection closed: " & ex.Message)
        End Try
    End Sub

    Private Function ReadExact(ByVal stream As Stream, ByVal intCount As Integer) As Byte()
        Dim buffer(intCount - 1) As Byte
        Dim intDone As Integer = 0
        While intDone < intCount
            Dim intRead As Integer = stream.Read(buffer, intDone, intCount - intDone)
            If intRead = 0 Then Return Nothing
            intDone += intRead
        End While
        Return buffer
    End Function

    ' Joins the packets of one message, up to the one whose status has end of message set.
    Private Function ReadMessage(ByVal stream As Stream, ByRef bytType As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header() As Byte = ReadExact(stream, 8)
            If header Is Nothing Then Return Nothing
            bytType = header(0)
            Dim body() As Byte = ReadExact(stream, header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    ' Sends a reply as tabular result packets of at most 4096 bytes.
    Private Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        Dim intOffset As Integer = 0
        Dim bytPacketId As Byte = 1
        Do
            Dim intSize As Integer = Math.Min(4088, data.Length - intOffset)
            Dim blnLast As Boolean = intOffset + intSize = data.Length
            Dim header() As Byte = {4, CByte(If(blnLast, 1, 0)), CByte((intSize + 8) >> 8), CByte((intSize + 8) And &HFF), 0, 0, bytPacketId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, intOffset, intSize)
            intOffset += intSize
            bytPacketId = CByte((bytPacketId + 1) Mod 256)
            If blnLast Then Exit Do
        Loop
    End Sub

    Private Sub RunRpc(ByVal pg As NpgsqlConnection, ByVal msg() As Byte, ByVal w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim intNameLength As Integer = r.ReadUInt16()
        If intNameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(intNameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim names As New List(Of String)
        While r.BaseStream.Position < msg.Length
            names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c))
            r.ReadByte()
            values.Add(ReadValue(r))
        End While
        Dim parameters As New List(Of NpgsqlParameter)
        For i As Integer = 2 To values.Count - 1
            parameters.Add(New NpgsqlParameter(names(i), values(i)))
        Next
        Run(pg, Convert.ToString(values(0)), parameters, w)
    End Sub

    ' Reads one RPC parameter value of the types SqlClient sends for String, Integer, Long and Decimal.
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim bytType As Byte = r.ReadByte()
        Select Case bytType
            Case &H26 ' INTN
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadBytes(2)
                Dim bytScale As Byte = r.ReadByte()
                Dim intLength As Integer = r.ReadByte()
                If intLength = 0 Then Return DBNull.Value
                Dim blnPositive As Boolean = r.ReadByte() = 1
                Dim magnitude(15) As Byte
                r.ReadBytes(intLength - 1).CopyTo(magnitude, 0)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not blnPositive, bytScale)
            Case &HE7 ' NVARCHAR, with (MAX) sent in parts
                Dim intMax As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If intMax <> &HFFFF Then
                    Dim intLength As Integer = r.ReadUInt16()
                    If intLength = &HFFFF Then Return DBNull.Value
                    Return Encoding.Unicode.GetString(r.ReadBytes(intLength))
                End If
                If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim text As New StringBuilder
                Dim intChunk As Integer = r.ReadInt32()
                While intChunk > 0
                    text.Append(Encoding.Unicode.GetString(r.ReadBytes(intChunk)))
                    intChunk = r.ReadInt32()
                End While
                Return text.ToString()
            Case Else
                ' Any other parameter type, such as bit or datetime, throws outside Run's error
                ' handling, so the connection is closed rather than answered. SQL Server accepts
                ' every TDS parameter type.
                Throw New NotSupportedException("TDS parameter type " & bytType.ToString())
        End Select
    End Function

    ' A procedure call, with EXEC or without and with named arguments, becomes a call of the
    ' PostgreSQL function of that name; the table hint WITH (NOLOCK) is dropped.
    Function Translate(ByVal strSql As String) As String
        strSql = Regex.Replace(strSql, "\s+with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        Dim procedureCall As Match = Regex.Match(strSql, "^\s*(?:exec(?:ute)?\s+)?([\w.]+)\s*((?:@\w+\s*=\s*(?:'(?:[^']|'')*'|[^,']*?)\s*(?:,\s*|$))*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not procedureCall.Success OrElse Regex.IsMatch(procedureCall.Groups(1).Value, "^(select|set|begin|commit|rollback)$", RegexOptions.IgnoreCase) Then Return strSql
        Dim strArgs As String = Regex.Replace(procedureCall.Groups(2).Value, "'(?:[^']|'')*'|@(\w+)\s*=", Function(m) If(m.Groups(1).Success, m.Groups(1).Value & " =>", m.Value))
        Return "select * from " & procedureCall.Groups(1).Value & "(" & strArgs.Trim() & ")"
    End Function

    Private Sub Run(ByVal pg As NpgsqlConnection, ByVal strSql As String, ByVal parameters As List(Of NpgsqlParameter), ByVal w As BinaryWriter)
        Try
            Using cmd As New NpgsqlCommand(Translate(strSql), pg)
                cmd.Parameters.AddRange(parameters.ToArray())
                Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                    Dim blnMore As Boolean
                    Do
                        Dim lngRows As Long = rdr.RecordsAffected
                        If rdr.FieldCount > 0 Then
                            lngRows = 0
                            Dim scales(rdr.FieldCount - 1) As Integer
                            Dim types As Type() = WriteColumns(rdr, w, scales)
                            While rdr.Read()
                                w.Write(CByte(&HD1))
                                For i As Integer = 0 To rdr.FieldCount - 1
                                    WriteValue(w, types(i), scales(i), rdr.GetValue(i), rdr.GetDataTypeName(i))
                                Next
                                lngRows += 1
                            End While
                        End If
                        blnMore = rdr.NextResult()
                        WriteDone(w, If(blnMore, &H11, &H10), Math.Max(lngRows, 0))
                    Loop While blnMore
                End Using
            End Using
        Catch ex As Exception
            Dim bytMessage() As Byte = Encoding.Unicode.GetBytes(ex.Message)
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + bytMessage.Length))
            ' Every error goes out as number 50000, state 1 and class 16, carrying PostgreSQL's
            ' message text. SQL Server sends each error's own number, state and severity.
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CUShort(bytMessage.Length \ 2)) : w.Write(bytMessage)
            w.Write(New Byte() {0, 0}) : w.Write(0)
            WriteDone(w, 2, 0)
        End Try
    End Sub

    ' Whole numbers go as INTN, numeric as DECIMALN with the column's scale, dates as DATETIMEN
    ' and everything else as NVARCHAR(MAX) text.
    Private Function WriteColumns(ByVal rdr As NpgsqlDataReader, ByVal w As BinaryWriter, ByVal scales() As Integer) As Type()
        Dim types(rdr.FieldCount - 1) As Type
        Dim schema = rdr.GetColumnSchema()
        w.Write(CByte(&H81)) : w.Write(CUShort(rdr.FieldCount))
        For i As Integer = 0 To rdr.FieldCount - 1
            ' A void PostgreSQL function still returns one row with one column, so one row holding
            ' a null is sent and counted. A SQL Server procedure that selects nothing sends no
            ' rows.
            types(i) = If(rdr.GetDataTypeName(i) = "void", GetType(String), rdr.GetFieldType(i))
            w.Write(0) : w.Write(CUShort(1))
            Select Case types(i)
                Case GetType(Short), GetType(Integer) : w.Write(New Byte() {&H26, 4})
                Case GetType(Long) : w.Write(New Byte() {&H26, 8})
                Case GetType(Decimal)
                    scales(i) = If(schema(i).NumericScale, 6)
                    w.Write(New Byte() {&H6A, 17, 38, CByte(scales(i))})
                Case GetType(DateTime) : w.Write(New Byte() {&H6F, 8})
                Case Else
                    types(i) = GetType(String)
                    w.Write(CByte(&HE7)) : w.Write(UShort.MaxValue) : w.Write(bytCollation)
            End Select
            w.Write(CByte(rdr.GetName(i).Length)) : w.Write(Encoding.Unicode.GetBytes(rdr.GetName(i)))
        Next
        Return types
    End Function

    Private Sub WriteValue(ByVal w As BinaryWriter, ByVal type As Type, ByVal intScale As Integer, ByVal value As Object, ByVal strTypeName As String)
        Dim blnNull As Boolean = value Is DBNull.Value OrElse strTypeName = "void"
        Select Case type
            Case GetType(Short), GetType(Integer)
                If blnNull Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(value))
            Case GetType(Long)
                If blnNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToInt64(value))
            Case GetType(Decimal)
                If blnNull Then w.Write(CByte(0)) : Exit Sub
                Dim decValue As Decimal = CDec(value)
                Dim bits() As Integer = Decimal.GetBits(Decimal.Truncate(Math.Abs(decValue) * CDec(Math.Pow(10, intScale))))
                w.Write(CByte(17)) : w.Write(CByte(If(decValue < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case GetType(DateTime)
                If blnNull Then w.Write(CByte(0)) : Exit Sub
                Dim dtmValue As DateTime = CDate(value)
                w.Write(CByte(8)) : w.Write(CInt((dtmValue.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CInt(Math.Round(dtmValue.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                If blnNull Then w.Write(UInt64.MaxValue) : Exit Sub
                Dim bytText() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                w.Write(CULng(bytText.Length))
                If bytText.Length > 0 Then w.Write(bytText.Length) : w.Write(bytText)
                w.Write(0)
        End Select
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal intStatus As Integer, ByVal lngRows As Long)
        w.Write(CByte(&HFD)) : w.Write(CUShort(intStatus)) : w.Write(CUShort(0)) : w.Write(lngRows)
    End Sub

End Module
