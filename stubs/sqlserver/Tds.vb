' SQL Server stand-in (not SQL Server): the TDS side. Reads the requests that Mono's
' System.Data.SqlClient sends (TDS 7.4) and writes the answers; the SQL itself goes to Session.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>A column or parameter type as read from a TYPE_INFO.</summary>
Public Class TdsType
    Public Code As Integer
    ''' <summary>Byte length (fixed types), max length (others); &HFFFF = a MAX type.</summary>
    Public Size As Integer
    Public Scale As Integer
    Public Kind As String ' "fixed", "byte", "short", "long"
End Class

''' <summary>One client connection: a loop over its requests.</summary>
Public Class TdsConnection
    ' Packet types
    Const PktBatch = &H1, PktRpc = &H3, PktReply = &H4, PktAttention = &H6, PktBulk = &H7
    Const PktLogin = &H10, PktPrelogin = &H12
    ' DONE status bits
    Const DoneMore = &H1, DoneError = &H2, DoneCount = &H10, DoneAttn = &H20
    Const TokDone = &HFD, TokDoneProc = &HFE, TokDoneInProc = &HFF

    ' SQL_Latin1_General_CP1_CI_AS
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Shared nextSpid As Integer = 50

    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private ReadOnly dataFolder As String
    Private ReadOnly schemaFile As String
    Private session As Session
    Private packetSize As Integer = 4096
    Private ReadOnly spid As Integer

    Public Sub New(client As TcpClient, dataFolder As String, schemaFile As String)
        Me.client = client
        Me.net = client.GetStream()
        Me.dataFolder = dataFolder
        Me.schemaFile = schemaFile
        spid = Threading.Interlocked.Increment(nextSpid)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer, status As Integer
                Dim body = ReadMessage(type, status)
                If body Is Nothing Then Exit Do
                ' reset-connection (0x08) or reset keeping the transaction (0x10)
                If (status And &H18) <> 0 AndAlso session IsNot Nothing Then session.Reset()
                Select Case type
                    Case PktPrelogin : Prelogin()
                    Case PktLogin : If Not Login(body) Then Exit Do
                    Case PktBatch : Batch(body)
                    Case PktRpc : Rpc(body)
                    Case PktBulk : BulkLoad(body)
                    Case PktAttention
                        Dim w = NewWriter()
                        WriteDone(w, TokDone, DoneAttn, 0, 0)
                        Send(w)
                    Case Else
                        Console.Error.WriteLine("sqlserver: packet type " & type & " not handled")
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("sqlserver: connection " & spid & ": " & ex.ToString())
        Finally
            Try
                If session IsNot Nothing Then session.Close()
            Catch
            End Try
            client.Close()
        End Try
    End Sub

    ' ---- packets ----

    ''' <summary>Reads packets up to the one marked last; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim body As New MemoryStream()
        Dim first = True
        Do
            Dim head = ReadExact(8)
            If head Is Nothing Then Return Nothing
            Dim length = head(2) * 256 + head(3)
            If length < 8 Then Throw New IOException("bad packet length")
            Dim data = ReadExact(length - 8)
            If data Is Nothing Then Return Nothing
            If first Then type = head(0) : status = head(1) : first = False
            body.Write(data, 0, data.Length)
            If (head(1) And &H1) <> 0 Then
                ' "ignore this message" (0x02): the client gave up on it; wait for the next one
                If (head(1) And &H2) <> 0 Then body.SetLength(0) : first = True : Continue Do
                Return body.ToArray()
            End If
        Loop
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim k = net.Read(buf, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return buf
    End Function

    ''' <summary>Sends the writer's bytes as reply packets of the agreed size.</summary>
    Private Sub Send(w As BinaryWriter)
        w.Flush()
        Dim data = CType(w.BaseStream, MemoryStream).ToArray()
        Dim room = packetSize - 8
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(room, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = PktReply
            pkt(1) = If(last, 1, 0)
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = CByte((spid >> 8) And &HFF) : pkt(5) = CByte(spid And &HFF)
            pkt(6) = CByte(id And &HFF) : pkt(7) = 0
            Array.Copy(data, pos, pkt, 8, n)
            net.Write(pkt, 0, pkt.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        net.Flush()
    End Sub

    Private Shared Function NewWriter() As BinaryWriter
        Return New BinaryWriter(New MemoryStream(), Encoding.Unicode)
    End Function

    ' ---- PRELOGIN and LOGIN7 ----

    Private Sub Prelogin()
        ' options: token, offset (BE), length (BE); then 0xFF; then the data
        Dim opts = New List(Of Byte()) From {
            New Byte() {15, 0, &H7, &HD0, 0, 0},            ' VERSION 15.0.2000.0
            New Byte() {2},                                  ' ENCRYPTION: not supported
            New Byte() {0},                                  ' INSTOPT: instance accepted
            BitConverter.GetBytes(spid),                     ' THREADID
            New Byte() {0}}                                  ' MARS off
        Dim w = NewWriter()
        Dim offset = opts.Count * 5 + 1
        For i = 0 To opts.Count - 1
            w.Write(CByte(i))
            WriteBE16(w, offset) : WriteBE16(w, opts(i).Length)
            offset += opts(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In opts
            w.Write(o)
        Next
        Send(w)
    End Sub

    Private Shared Sub WriteBE16(w As BinaryWriter, v As Integer)
        w.Write(CByte((v >> 8) And &HFF)) : w.Write(CByte(v And &HFF))
    End Sub

    ''' <summary>LOGIN7: opens the session on the database the login names.</summary>
    Private Function Login(body As Byte()) As Boolean
        ' Only the packet size and database name are read from LOGIN7. The user name and password
        ' are never checked, so any login succeeds once the database opens, whereas SQL Server
        ' authenticates the login first.
        Dim wanted = BitConverter.ToInt32(body, 8)
        Dim dbOffset = BitConverter.ToUInt16(body, 68), dbLength = BitConverter.ToUInt16(body, 70)
        Dim db = Encoding.Unicode.GetString(body, dbOffset, dbLength * 2)
        ' With no database named in the login, this stub always uses master, while SQL Server uses
        ' the login's default database.
        If db = "" Then db = "master"
        Dim w = NewWriter()
        Try
            session = New Session(dataFolder, schemaFile, db)
        Catch ex As Exception
            Dim number = 4060
            Dim text = "Cannot open database """ & db & """ requested by the login. The login failed. " & ex.Message
            If TypeOf ex Is SqlServerError Then number = CType(ex, SqlServerError).Number : text = ex.Message
            WriteError(w, number, 11, text)
            WriteDone(w, TokDone, DoneError, 0, 0)
            Send(w)
            Return False
        End Try
        WriteEnvChange(w, 1, session.Database, "master")
        ' collation: B_VARBYTE new, B_VARBYTE old (empty)
        Dim c = NewWriter()
        c.Write(CByte(7)) : c.Write(CByte(Collation.Length)) : c.Write(Collation) : c.Write(CByte(0))
        WriteToken(w, &HE3, c)
        ' LOGINACK: interface SQL_TSQL, TDS 7.4, program name, version 15.0.2000
        Dim a = NewWriter()
        a.Write(CByte(1))
        a.Write(New Byte() {&H74, 0, 0, &H4})
        WriteBVarChar(a, "Microsoft SQL Server")
        a.Write(New Byte() {15, 0, &H7, &HD0})
        WriteToken(w, &HAD, a)
        If wanted < 512 OrElse wanted > 32767 Then wanted = 4096
        WriteEnvChange(w, 4, wanted.ToString(), packetSize.ToString())
        WriteDone(w, TokDone, 0, 0, 0)
        Send(w)
        packetSize = wanted
        Return True
    End Function

    ' ---- SQL batch and RPC ----

    Private Shared Function SkipAllHeaders(body As Byte()) As Integer
        If body.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(body, 0)
        If total < 4 OrElse total > body.Length Then Return 0
        Return total
    End Function

    Private Sub Batch(body As Byte())
        Dim start = SkipAllHeaders(body)
        Dim sql = Encoding.Unicode.GetString(body, start, body.Length - start)
        Run(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
    End Sub

    Private Sub Rpc(body As Byte())
        Dim ms As New MemoryStream(body)
        Dim r As New BinaryReader(ms, Encoding.Unicode)
        ms.Position = SkipAllHeaders(body)
        Dim nameLength = r.ReadUInt16()
        Dim procName As String
        If nameLength = &HFFFF Then
            Dim procId = r.ReadUInt16()
            ' Only procedure ID 10 is mapped. Other well-known IDs, such as sp_prepare or
            ' sp_execute, become a "#n" name that cannot run, while SQL Server supports them.
            procName = If(procId = 10, "sp_executesql", "#" & procId)
        Else
            procName = ReadChars(r, nameLength)
        End If
        r.ReadUInt16() ' option flags
        Dim names As New List(Of String), values As New List(Of Object)
        While ms.Position < ms.Length
            Dim b = body(CInt(ms.Position))
            If b = &H80 OrElse b = &HFF OrElse b = &HFE Then Exit While ' next RPC in the batch: not used
            Dim name = ReadChars(r, r.ReadByte())
            ' The status byte is skipped, so output parameters are never sent back as RETURNVALUE
            ' tokens, unlike SQL Server.
            r.ReadByte() ' status flags
            Dim t = ReadTypeInfo(r)
            names.Add(name)
            values.Add(ReadValue(r, t))
        End While
        Dim pars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim sql As String
        Dim first = 0
        ' The @params declaration in the second value is skipped without parsing, so the types it
        ' declares are not applied to the values as SQL Server would apply them.
        If procName.Trim("[]".ToCharArray()).ToLowerInvariant().EndsWith("sp_executesql") Then
            ' @stmt and @params come first (often without names); the rest are named
            sql = If(values.Count > 0, Convert.ToString(values(0)), "")
            first = 2
        Else
            ' any other procedure: call it with the parameters by name
            Dim args As New List(Of String)
            For i = 0 To names.Count - 1
                Dim n = If(names(i).StartsWith("@"), names(i), "@" & names(i))
                args.Add(n & "=" & n)
            Next
            sql = "exec " & procName & " " & String.Join(", ", args)
        End If
        For i = first To names.Count - 1
            Dim n = If(names(i).StartsWith("@"), names(i), "@" & names(i))
            pars(n) = values(i)
        Next
        Run(sql, pars, True)
    End Sub

    ''' <summary>Runs SQL on the session and sends its results; inProc for an RPC.</summary>
    Private Sub Run(sql As String, pars As Dictionary(Of String, Object), inProc As Boolean)
        Dim oldDb = session.Database
        Dim results As List(Of StatementResult) = Nothing
        Dim failure As Exception = Nothing
        Try
            results = session.Execute(sql, pars)
        Catch ex As SqlServerError
            failure = ex
            results = ex.Completed
        Catch ex As Exception
            failure = ex
            results = New List(Of StatementResult)
        End Try
        If results Is Nothing Then results = New List(Of StatementResult)
        Dim w = NewWriter()
        Try
            If session.Database <> oldDb Then WriteEnvChange(w, 1, session.Database, oldDb)
            WriteResults(w, results, inProc, failure Is Nothing)
        Catch ex As Exception
            ' a value that would not encode: report it instead
            w = NewWriter()
            failure = ex
        End Try
        Dim finalToken = If(inProc, TokDoneProc, TokDone)
        If failure IsNot Nothing Then
            Dim number = 50000
            If TypeOf failure Is SqlServerError Then number = CType(failure, SqlServerError).Number
            WriteError(w, number, 16, failure.Message)
            ' The return status is fixed: 1 on error and 0 otherwise. SQL Server returns the
            ' procedure's own RETURN value.
            If inProc Then WriteReturnStatus(w, 1)
            WriteDone(w, finalToken, DoneError, 0, 0)
        ElseIf inProc Then
            WriteReturnStatus(w, 0)
            WriteDone(w, finalToken, 0, 0, 0)
        ElseIf results.Count = 0 Then
            WriteDone(w, TokDone, 0, 0, 0)
        End If
        Send(w)
    End Sub

    ''' <summary>Per statement a result set (if any) and a DONE; the last DONE of a batch
    ''' that succeeded ends the reply.</summary>
    Private Shared Sub WriteResults(w As BinaryWriter, results As List(Of StatementResult), inProc As Boolean, ok As Boolean)
        For i = 0 To results.Count - 1
            Dim res = results(i)
            If res.Columns IsNot Nothing Then WriteResultSet(w, res)
            Dim status = If(res.Count >= 0, DoneCount, 0)
            If inProc OrElse Not ok OrElse i < results.Count - 1 Then status = status Or DoneMore
            Dim curCmd = If(res.Columns IsNot Nothing, &HC1, 0)
            WriteDone(w, If(inProc, TokDoneInProc, TokDone), status, curCmd, Math.Max(res.Count, 0))
        Next
    End Sub

    ' ---- BULK LOAD ----

    Private Sub BulkLoad(body As Byte())
        Dim w = NewWriter()
        Try
            Dim ms As New MemoryStream(body)
            Dim r As New BinaryReader(ms, Encoding.Unicode)
            If r.ReadByte() <> &H81 Then Throw New SqlServerError(4804, "BULK LOAD: COLMETADATA expected.")
            Dim count = r.ReadUInt16()
            Dim names As New List(Of String), types As New List(Of TdsType)
            For i = 1 To count
                r.ReadUInt32() ' user type
                r.ReadUInt16() ' flags
                Dim t = ReadTypeInfo(r)
                If t.Kind = "long" Then ' text types carry a table name
                    Dim parts = r.ReadByte()
                    For p = 1 To parts
                        ReadChars(r, r.ReadUInt16())
                    Next
                End If
                types.Add(t)
                names.Add(ReadChars(r, r.ReadByte()))
            Next
            Dim rows As New List(Of Object())
            While ms.Position < ms.Length
                Dim token = r.ReadByte()
                If token = &HD1 Then
                    Dim row(count - 1) As Object
                    For i = 0 To count - 1
                        row(i) = ReadValue(r, types(i))
                    Next
                    rows.Add(row)
                ElseIf token = TokDone Then
                    Exit While
                Else
                    Throw New SqlServerError(4804, "BULK LOAD: token " & token & " not handled.")
                End If
            End While
            Dim n = session.BulkInsert(names, rows)
            WriteDone(w, TokDone, DoneCount, 0, n)
        Catch ex As Exception
            w = NewWriter()
            Dim number = If(TypeOf ex Is SqlServerError, CType(ex, SqlServerError).Number, 4804)
            WriteError(w, number, 16, ex.Message)
            WriteDone(w, TokDone, DoneError, 0, 0)
        End Try
        Send(w)
    End Sub

    ' ---- reading types and values ----

    Private Shared Function ReadChars(r As BinaryReader, n As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(n * 2))
    End Function

    Private Shared Function ReadTypeInfo(r As BinaryReader) As TdsType
        Dim t As New TdsType With {.Code = r.ReadByte()}
        Select Case t.Code
            Case &H30, &H32 : t.Kind = "fixed" : t.Size = 1          ' tinyint, bit
            Case &H34 : t.Kind = "fixed" : t.Size = 2                ' smallint
            Case &H38, &H3B, &H3A, &H7A : t.Kind = "fixed" : t.Size = 4 ' int, real, smalldatetime, smallmoney
            Case &H7F, &H3E, &H3D, &H3C : t.Kind = "fixed" : t.Size = 8 ' bigint, float, datetime, money
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24                  ' INTN BITN FLTN DATETIMN MONEYN GUID
                t.Kind = "byte" : t.Size = r.ReadByte()
            Case &H6A, &H6C                                          ' DECIMALN NUMERICN
                t.Kind = "byte" : t.Size = r.ReadByte()
                r.ReadByte() ' precision
                t.Scale = r.ReadByte()
            Case &HE7, &HEF, &HA7, &HAF                              ' nvarchar nchar varchar char
                t.Kind = "short" : t.Size = r.ReadUInt16()
                r.ReadBytes(5) ' collation
            Case &HA5, &HAD                                          ' varbinary binary
                t.Kind = "short" : t.Size = r.ReadUInt16()
            Case &H63, &H23                                          ' ntext text
                t.Kind = "long" : t.Size = r.ReadInt32()
                r.ReadBytes(5)
            Case &H22                                                ' image
                t.Kind = "long" : t.Size = r.ReadInt32()
            ' date, time, datetime2, datetimeoffset, xml, sql_variant and the remaining types are
            ' refused here with error 8016, while SQL Server accepts them as parameters and bulk
            ' columns.
            Case Else
                Throw New SqlServerError(8016, "The incoming tabular data stream (TDS) has type 0x" & t.Code.ToString("X2") & ", which this stand-in does not handle.")
        End Select
        Return t
    End Function

    ''' <summary>Reads one value: DBNull, Boolean, Long, Double, DateTime, String or Byte().</summary>
    Private Shared Function ReadValue(r As BinaryReader, t As TdsType) As Object
        Dim data As Byte()
        Select Case t.Kind
            Case "fixed"
                data = r.ReadBytes(t.Size)
            Case "byte"
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                data = r.ReadBytes(n)
            Case "short"
                If t.Size = &HFFFF Then
                    data = ReadPlp(r)
                    If data Is Nothing Then Return DBNull.Value
                Else
                    Dim n = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    data = r.ReadBytes(n)
                End If
            Case Else
                Dim n = r.ReadInt32()
                If n = -1 Then Return DBNull.Value
                data = r.ReadBytes(n)
        End Select
        Return Decode(t, data)
    End Function

    ''' <summary>A PLP value (MAX types): total length, chunks, a zero chunk.</summary>
    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = r.ReadUInt32()
            If n = 0 Then Exit Do
            Dim chunk = r.ReadBytes(CInt(n))
            ms.Write(chunk, 0, chunk.Length)
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function Decode(t As TdsType, d As Byte()) As Object
        Select Case t.Code
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case d.Length
                    Case 1 : Return CLng(d(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(d, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(d, 0))
                    Case Else : Return BitConverter.ToInt64(d, 0)
                End Select
            Case &H32, &H68
                Return d(0) <> 0
            Case &H3B, &H3E, &H6D
                If d.Length = 4 Then Return CDbl(BitConverter.ToSingle(d, 0))
                Return BitConverter.ToDouble(d, 0)
            Case &H3C, &H7A, &H6E ' money: 1/10000 units, the 8-byte form high half first
                If d.Length = 4 Then Return BitConverter.ToInt32(d, 0) / 10000.0
                Dim v = (CLng(BitConverter.ToInt32(d, 0)) << 32) Or CLng(BitConverter.ToUInt32(d, 4))
                Return v / 10000.0
            Case &H3D, &H3A, &H6F
                Return DecodeDateTime(d)
            Case &H6A, &H6C ' sign byte, then the integer, little-endian
                Dim v As Double = 0
                For i = d.Length - 1 To 1 Step -1
                    v = v * 256 + d(i)
                Next
                v /= Math.Pow(10, t.Scale)
                ' decimal and numeric values become Double, so digits beyond Double precision are
                ' lost, where SQL Server keeps the exact value.
                Return If(d(0) = 0, -v, v)
            Case &H24
                Return New Guid(d).ToString().ToUpperInvariant()
            Case &HE7, &HEF, &H63
                Return Encoding.Unicode.GetString(d)
            Case &HA7, &HAF, &H23
                ' Single-byte text is always decoded as Latin-1, ignoring the collation bytes that
                ' ReadTypeInfo skipped. SQL Server uses the code page of that collation.
                Return Encoding.Latin1.GetString(d)
            Case Else
                Return d
        End Select
    End Function

    Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)

    Private Shared Function DecodeDateTime(d As Byte()) As DateTime
        If d.Length = 4 Then ' smalldatetime: days, minutes
            Return BaseDate.AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
        End If
        ' datetime: days since 1900-01-01, then 1/300 seconds since midnight
        Dim days = BitConverter.ToInt32(d, 0)
        Dim ticks = BitConverter.ToUInt32(d, 4)
        Return BaseDate.AddDays(days).AddTicks(CLng(Math.Round(ticks * 10000000.0 / 300)))
    End Function

    ' ---- writing tokens ----

    Private Shared Sub WriteBVarChar(w As BinaryWriter, s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub WriteUsVarChar(w As BinaryWriter, s As String)
        If s Is Nothing Then s = ""
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        w.Write(CUShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token with a 2-byte length before its content.</summary>
    Private Shared Sub WriteToken(w As BinaryWriter, token As Integer, content As BinaryWriter)
        content.Flush()
        Dim bytes = CType(content.BaseStream, MemoryStream).ToArray()
        w.Write(CByte(token)) : w.Write(CUShort(bytes.Length)) : w.Write(bytes)
    End Sub

    Private Shared Sub WriteEnvChange(w As BinaryWriter, type As Integer, newValue As String, oldValue As String)
        Dim c = NewWriter()
        c.Write(CByte(type)) : WriteBVarChar(c, newValue) : WriteBVarChar(c, oldValue)
        WriteToken(w, &HE3, c)
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, token As Integer, status As Integer, curCmd As Integer, count As Long)
        w.Write(CByte(token)) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Shared Sub WriteReturnStatus(w As BinaryWriter, value As Integer)
        w.Write(CByte(&H79)) : w.Write(value)
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, number As Integer, severity As Integer, text As String)
        Dim c = NewWriter()
        c.Write(number) : c.Write(CByte(1)) : c.Write(CByte(severity))
        WriteUsVarChar(c, text)
        WriteBVarChar(c, Environment.MachineName)
        WriteBVarChar(c, "")
        c.Write(1) ' line
        WriteToken(w, &HAA, c)
    End Sub

    ''' <summary>COLMETADATA and a ROW token per row, in the types of the result's columns.</summary>
    Private Shared Sub WriteResultSet(w As BinaryWriter, res As StatementResult)
        Dim cols = res.Columns
        ' a character or binary column with a value over 8000 bytes goes as a MAX type
        Dim isMax(cols.Count - 1) As Boolean
        For i = 0 To cols.Count - 1
            Dim ty = ColumnType(cols(i))
            If ty = "nvarchar" OrElse ty = "varbinary" Then
                For Each row In res.Rows
                    If Not IsDBNull(row(i)) AndAlso ToBytes(ty, row(i)).Length > 8000 Then isMax(i) = True : Exit For
                Next
            End If
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(cols.Count))
        For i = 0 To cols.Count - 1
            w.Write(0) ' user type
            ' Every column is declared nullable, and ColumnType tells apart only five types,
            ' sending all others as nvarchar. SQL Server sends each column's own type and
            ' nullability.
            w.Write(CUShort(&H9)) ' nullable, updatability unknown
            Select Case ColumnType(cols(i))
                Case "bit" : w.Write(CByte(&H68)) : w.Write(CByte(1))
                ' int columns always go as 8-byte INTN, so the client reads Int64. SQL Server
                ' sends an int column as 4 bytes, which the client reads as Int32.
                Case "int" : w.Write(CByte(&H26)) : w.Write(CByte(8))
                Case "float" : w.Write(CByte(&H6D)) : w.Write(CByte(8))
                Case "datetime" : w.Write(CByte(&H6F)) : w.Write(CByte(8))
                Case "varbinary" : w.Write(CByte(&HA5)) : w.Write(CUShort(If(isMax(i), &HFFFF, 8000)))
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(If(isMax(i), &HFFFF, 8000))) : w.Write(Collation)
            End Select
            WriteBVarChar(w, cols(i).Name)
        Next
        For Each row In res.Rows
            w.Write(CByte(&HD1))
            For i = 0 To cols.Count - 1
                WriteValue(w, ColumnType(cols(i)), row(i), isMax(i))
            Next
        Next
    End Sub

    Private Shared Function ColumnType(c As ResultColumn) As String
        Dim t = If(c.Type, "").ToLowerInvariant()
        If t = "bit" OrElse t = "int" OrElse t = "float" OrElse t = "datetime" OrElse t = "varbinary" Then Return t
        Return "nvarchar"
    End Function

    Private Shared Function ToBytes(type As String, v As Object) As Byte()
        If TypeOf v Is Byte() Then
            If type = "varbinary" Then Return CType(v, Byte())
            Return Encoding.Unicode.GetBytes(Encoding.UTF8.GetString(CType(v, Byte())))
        End If
        Dim s As String
        If TypeOf v Is DateTime Then
            s = CType(v, DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        ElseIf TypeOf v Is Boolean Then
            s = If(CBool(v), "1", "0")
        Else
            s = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End If
        Return If(type = "varbinary", Encoding.UTF8.GetBytes(s), Encoding.Unicode.GetBytes(s))
    End Function

    Private Shared Sub WriteValue(w As BinaryWriter, type As String, v As Object, isMax As Boolean)
        Dim isNull = v Is Nothing OrElse IsDBNull(v)
        Select Case type
            Case "bit"
                If isNull Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(ToBool(v), 1, 0)))
            Case "int"
                If isNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(ToLong(v))
            Case "float"
                If isNull Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture))
            Case "datetime"
                If isNull Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8)) : WriteDateTime(w, ToDate(v))
                End If
            Case Else
                If isMax Then
                    If isNull Then w.Write(&HFFFFFFFFFFFFFFFFUL) : Return
                    Dim b = ToBytes(type, v)
                    w.Write(CULng(b.Length))
                    If b.Length > 0 Then w.Write(CUInt(b.Length)) : w.Write(b)
                    w.Write(CUInt(0))
                ElseIf isNull Then
                    w.Write(CUShort(&HFFFF))
                Else
                    Dim b = ToBytes(type, v)
                    w.Write(CUShort(b.Length)) : w.Write(b)
                End If
        End Select
    End Sub

    Private Shared Function ToBool(v As Object) As Boolean
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            Return Not (s = "" OrElse s = "0" OrElse s.Equals("false", StringComparison.OrdinalIgnoreCase))
        End If
        Return Convert.ToDouble(v) <> 0
    End Function

    Private Shared Function ToLong(v As Object) As Long
        If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
        If TypeOf v Is String Then Return CLng(Math.Truncate(Double.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)))
        Return Convert.ToInt64(v)
    End Function

    Private Shared Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CType(v, DateTime)
        If TypeOf v Is String Then Return DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
        Return Convert.ToDateTime(v)
    End Function

    Private Shared Sub WriteDateTime(w As BinaryWriter, d As DateTime)
        Dim days = CInt(Math.Floor((d.Date - BaseDate).TotalDays))
        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000))
        If ticks >= 300L * 86400 Then days += 1 : ticks = 0
        w.Write(days) : w.Write(CUInt(ticks))
    End Sub
End Class
