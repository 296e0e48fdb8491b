' Stand-in for SQL Server with the report database, which can't be had here. It answers Mono's
' System.Data.SqlClient over TDS on loopback: prelogin (no encryption), login7, and RPC calls of the
' report procedures (SP_SITE_ExpRpt_*). Each procedure answers from its own sample rows in
' Procedures.json: the rows are filtered by each parameter that names one of their columns (an
' empty value, 0 or null filters nothing; a comma list matches any of its items), then paged by
' @PageIndex (1-based), and sent as three result sets: the totals, an empty one, and the page's rows.
' Usage: SqlServer PORT DATAFILE
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

Module Program
    Const PageSize As Integer = 3
    ' SQL_Latin1_General_CP1_CI_AS
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Class Procedure
        Public ReportFileName As String
        Public Columns As New List(Of String)
        Public Rows As New List(Of Object())
    End Class

    Dim Procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        Using doc = JsonDocument.Parse(File.ReadAllText(args(1)))
            For Each proc In doc.RootElement.EnumerateObject()
                Dim p As New Procedure With {.ReportFileName = proc.Value.GetProperty("ReportFileName").GetString()}
                For Each c In proc.Value.GetProperty("Columns").EnumerateArray()
                    p.Columns.Add(c.GetString())
                Next
                For Each r In proc.Value.GetProperty("Rows").EnumerateArray()
                    p.Rows.Add(r.EnumerateArray().Select(Function(v) JsonValue(v)).ToArray())
                Next
                Procedures(proc.Name) = p
            Next
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Threading.Tasks.Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Function JsonValue(v As JsonElement) As Object
        Select Case v.ValueKind
            Case JsonValueKind.Number
                Dim l As Long
                If v.TryGetInt64(l) Then Return l
                Return v.GetDouble()
            Case JsonValueKind.String
                Return v.GetString()
            Case JsonValueKind.True, JsonValueKind.False
                Return v.GetBoolean()
            Case Else
                Return Nothing
        End Select
    End Function

    Sub Serve(client As TcpClient)
        Dim packetSize As Integer = 4096
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim payload = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Dim reply As New MemoryStream()
                    Dim w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 ' prelogin
                            PreloginReply(w)
                        Case &H10 ' login7
                            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(payload, 8)))
                            LoginReply(w, payload, packetSize)
                        Case &H3 ' RPC
                            RpcReply(w, payload)
                        Case &H6 ' attention
                            Done(w, &HFD, &H20, 0, 0)
                        Case Else
                            ' Any other message, including a SQL batch, gets only a DONE token,
                            ' whereas a real SQL Server runs the batch text and returns its
                            ' results.
                            Done(w, &HFD, 0, 0, 0)
                    End Select
                    WriteMessage(stream, reply.ToArray(), packetSize)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ' A message is one or more packets; the last has status bit 1 (end of message).
    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream()
        Do
            Dim header = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = header(2) * 256 + header(3)
            Dim body = ReadExactly(stream, length - 8)
            If body Is Nothing Then Return Nothing
            payload.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return payload.ToArray()
        Loop
    End Function

    Sub WriteMessage(stream As Stream, data As Byte(), packetSize As Integer)
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim chunk = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + chunk >= data.Length
            Dim length = chunk + 8
            Dim header As Byte() = {&H4, If(last, CByte(1), CByte(0)), CByte(length >> 8), CByte(length And &HFF), 0, 51, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, chunk)
            offset += chunk
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    Sub PreloginReply(w As BinaryWriter)
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS (off), then their data.
        Dim data As Byte() = {16, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        Dim offset = lengths.Length * 5 + 1
        For i = 0 To lengths.Length - 1
            w.Write(CByte(i))
            w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And &HFF))
            w.Write(CByte(0)) : w.Write(CByte(lengths(i)))
            offset += lengths(i)
        Next
        w.Write(CByte(&HFF))
        w.Write(data)
    End Sub

    Sub BVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub UsVarChar(w As BinaryWriter, s As String)
        w.Write(CUShort(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type)
        BVarChar(w, newValue)
        BVarChar(w, oldValue)
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As Integer, command As Integer, rows As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(rows)
    End Sub

    ''' <summary>
    ''' Any login is accepted because user name and password are never read, whereas a real SQL
    ''' Server checks them and answers a failed login with an error.
    ''' </summary>
    Sub LoginReply(w As BinaryWriter, login As Byte(), packetSize As Integer)
        Dim ibDatabase = BitConverter.ToUInt16(login, 68)
        Dim cchDatabase = BitConverter.ToUInt16(login, 70)
        ' The requested database is echoed back without checking that it exists, whereas a real
        ' server rejects an unknown database.
        Dim database = If(cchDatabase > 0, Encoding.Unicode.GetString(login, ibDatabase, cchDatabase * 2), "master")
        EnvChange(w, 1, database, "master")
        ' Collation: a B_VARBYTE of the five collation bytes, and an empty old value.
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + Collation.Length + 1))
        w.Write(CByte(7))
        w.Write(CByte(Collation.Length))
        w.Write(Collation)
        w.Write(CByte(0))
        EnvChange(w, 4, packetSize.ToString(), "4096")
        Dim progName = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + 2 * progName.Length + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(w, progName)
        w.Write(New Byte() {16, 0, 0, 0})
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ' Reads one RPC parameter value of the type that its TYPE_INFO gives.
    Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H30 : Return CLng(r.ReadByte())
            Case &H32 : Return r.ReadByte() <> 0
            Case &H34 : Return CLng(r.ReadInt16())
            Case &H38 : Return CLng(r.ReadInt32())
            Case &H7F : Return r.ReadInt64()
            Case &H3E : Return r.ReadDouble()
            Case &H3B : Return CDbl(r.ReadSingle())
            Case &H3D : Return ReadDateTime(r)
            Case &H26, &H68, &H6D, &H6F, &H24, &H6E ' INTN, BITN, FLTN, DATETIMN, GUID, MONEYN
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return CLng(r.ReadByte())
                            Case 2 : Return CLng(r.ReadInt16())
                            Case 4 : Return CLng(r.ReadInt32())
                            Case Else : Return r.ReadInt64()
                        End Select
                    Case &H68 : Return r.ReadByte() <> 0
                    Case &H6D : Return If(length = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                    Case &H6F
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                        Return ReadDateTime(r)
                    ' GUID and MONEY values stay hex text here instead of being decoded into
                    ' values as a real server does.
                    Case Else : Return BitConverter.ToString(r.ReadBytes(length))
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte()
                r.ReadByte()
                Dim scale = r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim positive = r.ReadByte() = 1
                Dim bytes = r.ReadBytes(length - 1)
                Dim value As Decimal = 0
                For i = bytes.Length - 1 To 0 Step -1
                    value = value * 256 + bytes(i)
                Next
                value /= CDec(Math.Pow(10, scale))
                Return If(positive, value, -value)
            Case &H28, &H29, &H2A, &H2B ' DATEN, TIMEN, DATETIME2N, DATETIMEOFFSETN
                If type <> &H28 Then r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim bytes = r.ReadBytes(length)
                If type = &H28 Then Return New DateTime(1, 1, 1).AddDays(bytes(0) + bytes(1) * 256 + bytes(2) * 65536)
                ' TIME, DATETIME2 and DATETIMEOFFSET values stay hex text here instead of being
                ' decoded into times as a real server does.
                Return BitConverter.ToString(bytes)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' character and binary types with a USHORT length
                Dim maxLength = r.ReadUInt16()
                Dim isUnicode = type = &HE7 OrElse type = &HEF
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    Dim total = r.ReadUInt64()
                    If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
                    Dim all As New MemoryStream()
                    Do
                        Dim chunk = r.ReadUInt32()
                        If chunk = 0 Then Exit Do
                        all.Write(r.ReadBytes(CInt(chunk)), 0, CInt(chunk))
                    Loop
                    bytes = all.ToArray()
                Else
                    Dim length = r.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    bytes = r.ReadBytes(length)
                End If
                If type = &HA5 OrElse type = &HAD Then Return BitConverter.ToString(bytes)
                ' Non-Unicode text is decoded as Latin-1 whatever its collation, whereas SQL
                ' Server uses the code page of the value's collation.
                Return If(isUnicode, Encoding.Unicode.GetString(bytes), Encoding.Latin1.GetString(bytes))
            Case Else
                ' A type not listed here throws, so Serve logs it and closes the connection,
                ' whereas a real SQL Server would accept the parameter.
                Throw New NotSupportedException("TDS type 0x" & type.ToString("X2"))
        End Select
    End Function

    Function ReadDateTime(r As BinaryReader) As DateTime
        Dim days = r.ReadInt32()
        Dim ticks = r.ReadUInt32()
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(ticks * 10.0 / 3)
    End Function

    Sub RpcReply(w As BinaryWriter, payload As Byte())
        Dim r As New BinaryReader(New MemoryStream(payload))
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim nameLength = r.ReadUInt16()
        ' A call by procedure id becomes a name such as "#n" that Procedures never holds, so
        ' system procedures such as sp_executesql get error 2812 here instead of running.
        Dim procName = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16() ' option flags
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim paramName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The output flag is ignored, so no output parameter values are sent back, unlike on a
            ' real server.
            r.ReadByte() ' status flags
            parameters(paramName.TrimStart("@"c)) = ReadValue(r)
        End While
        Dim shortName = procName.Substring(procName.LastIndexOf("."c) + 1).Trim("["c, "]"c)
        Console.WriteLine("RPC " & procName & " " & String.Join(", ", parameters.Select(Function(p) "@" & p.Key & "=" & Convert.ToString(p.Value))))

        Dim proc As Procedure = Nothing
        If Not Procedures.TryGetValue(shortName, proc) Then
            Dim message = "Could not find stored procedure '" & procName & "'."
            Dim serverName = "HIGHRISE-SQL"
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * serverName.Length + 1 + 4))
            w.Write(2812)
            w.Write(CByte(62))
            w.Write(CByte(16))
            UsVarChar(w, message)
            BVarChar(w, serverName)
            BVarChar(w, "")
            w.Write(1)
            Done(w, &HFE, &H2, &HE0, 0)
            Return
        End If

        Dim rows = proc.Rows.Where(Function(row) Matches(proc, row, parameters)).ToList()
        Dim pageIndex = 1
        If parameters.ContainsKey("PageIndex") AndAlso parameters("PageIndex") IsNot Nothing Then pageIndex = CInt(parameters("PageIndex"))
        Dim totalPages = CInt(Math.Ceiling(rows.Count / PageSize))
        Dim page = rows.Skip((pageIndex - 1) * PageSize).Take(PageSize).ToList()

        ResultSet(w, {"Total_Pages", "TotalRows", "LogoFilePath", "ReportFileName"}, New List(Of Object()) From {New Object() {CLng(totalPages), CLng(rows.Count), "", proc.ReportFileName}})
        ResultSet(w, {"Filter"}, New List(Of Object()))
        ResultSet(w, proc.Columns.ToArray(), page)
        ' The return status is always 0, whatever the rows or parameters, whereas a real procedure
        ' returns its own status.
        w.Write(CByte(&H79))
        w.Write(0)
        Done(w, &HFE, 0, &HE0, 0)
    End Sub

    ' A parameter filters the rows when it names one of their columns and holds a value other than
    ' empty, 0 or null; a comma list matches any of its items.
    Function Matches(proc As Procedure, row As Object(), parameters As Dictionary(Of String, Object)) As Boolean
        For Each p In parameters
            Dim column = proc.Columns.FindIndex(Function(c) String.Equals(c, p.Key, StringComparison.OrdinalIgnoreCase))
            If column < 0 OrElse p.Value Is Nothing Then Continue For
            Dim text = Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture).Trim()
            If TypeOf p.Value Is Boolean Then text = If(CBool(p.Value), "1", "0")
            If text = "" OrElse text = "0" Then Continue For
            Dim cell = Convert.ToString(row(column), Globalization.CultureInfo.InvariantCulture)
            If TypeOf row(column) Is Boolean Then cell = If(CBool(row(column)), "1", "0")
            If Not text.Split(","c).Any(Function(item) String.Equals(item.Trim(), cell, StringComparison.OrdinalIgnoreCase)) Then Return False
        Next
        Return True
    End Function

    ' Each column takes the type of its first value: whole numbers INT/BIGINT, other numbers FLOAT,
    ' the rest NVARCHAR.
    Sub ResultSet(w As BinaryWriter, columns As String(), rows As List(Of Object()))
        Dim types(columns.Length - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(columns.Length))
        For i = 0 To columns.Length - 1
            Dim sample = rows.Select(Function(row) row(i)).FirstOrDefault(Function(v) v IsNot Nothing)
            types(i) = If(TypeOf sample Is Long, CByte(&H26), If(TypeOf sample Is Double, CByte(&H6D), CByte(&HE7)))
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            w.Write(types(i))
            If types(i) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            BVarChar(w, columns(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To columns.Length - 1
                Dim value = row(i)
                If types(i) = &HE7 Then
                    If value Is Nothing Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        w.Write(CUShort(bytes.Length))
                        w.Write(bytes)
                    End If
                ElseIf value Is Nothing Then
                    w.Write(CByte(0))
                ElseIf types(i) = &H26 Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToInt64(value))
                Else
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(value))
                End If
            Next
        Next
        Done(w, &HFF, &H11, &HC1, rows.Count)
    End Sub
End Module
