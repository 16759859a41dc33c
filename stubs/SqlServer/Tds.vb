' Stand-in for SQL Server: a minimal TDS 7.4 server that hands statements on to PostgreSQL. Not the real product.
' Tds.vb: one TDS client connection (PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql) backed by one Npgsql connection.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

' Builds a TDS token stream (little-endian unless said otherwise).
Public Class TdsWriter
    Public ReadOnly Ms As New MemoryStream()
    ''' <summary>
    ''' Every string column and the login collation change use this one collation here, whereas SQL
    ''' Server reports each column's own.
    ''' </summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' Latin1_General CI_AS, code page 1252

    Public Sub B(v As Long)
        Ms.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Long)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Long)
        For i As Integer = 0 To 3
            B(v >> (8 * i))
        Next
    End Sub
    Public Sub I64(v As Long)
        For i As Integer = 0 To 7
            B(v >> (8 * i))
        Next
    End Sub
    Public Sub Bytes(d As Byte())
        Ms.Write(d, 0, d.Length)
    End Sub
    Public Sub BVarChar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    ' A token whose body starts with a 2-byte length.
    Public Sub Token(tok As Integer, body As TdsWriter)
        B(tok) : U16(body.Ms.Length) : Bytes(body.Ms.ToArray())
    End Sub
    Public Sub Done(tok As Integer, status As Integer, curCmd As Integer, count As Long)
        B(tok) : U16(status) : U16(curCmd) : I64(count)
    End Sub
    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim e As New TdsWriter()
        e.B(type) : e.BVarChar(newValue) : e.BVarChar(oldValue)
        Token(&HE3, e)
    End Sub
    Public Sub ErrorToken(number As Integer, cls As Integer, msg As String)
        Dim e As New TdsWriter()
        e.I32(number) : e.B(1) : e.B(cls) : e.UsVarChar(msg) : e.BVarChar("petc") : e.BVarChar("") : e.I32(1)
        Token(&HAA, e)
    End Sub
    Public Sub Plp(d As Byte())
        If d Is Nothing Then
            I64(-1)
            Return
        End If
        I64(d.Length)
        If d.Length > 0 Then I32(d.Length) : Bytes(d)
        I32(0)
    End Sub
End Class

' Reads values out of a client message.
Public Class TdsReader
    Public Data As Byte()
    Public Pos As Integer
    Public Sub New(d As Byte())
        Data = d
    End Sub
    Public Function B() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(Data, Pos, r, 0, n)
        Pos += n
        Return r
    End Function
    Public Function UniStr(chars As Integer) As String
        Dim s As String = Encoding.Unicode.GetString(Data, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function
    ' ALL_HEADERS (TDS 7.2+) at the start of SQL batch and RPC messages.
    Public Sub SkipAllHeaders()
        If Data.Length < 4 Then Return
        Dim total As Integer = BitConverter.ToInt32(Data, 0)
        If total >= 4 AndAlso total <= Data.Length AndAlso (total = 4 OrElse total >= 22) Then Pos = total
    End Sub
    Public Function Plp() As Byte()
        Dim total As Long = I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n As Integer = I32()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ' One TYPE_INFO followed by its value, as a .NET value (Nothing for NULL).
    Public Function TypedValue() As Object
        Dim t As Integer = B()
        Select Case t
            Case &H1F : Return Nothing
            Case &H30 : Return CByte(B())
            Case &H32 : Return B() <> 0
            Case &H34 : Return BitConverter.ToInt16(Bytes(2), 0)
            Case &H38 : Return I32()
            Case &H7F : Return I64()
            Case &H3B : Return BitConverter.ToSingle(Bytes(4), 0)
            Case &H3E : Return BitConverter.ToDouble(Bytes(8), 0)
            Case &H3D : Return DateTime8()
            Case &H26, &H68, &H6D, &H6F
                B() ' max length
                Dim n As Integer = B()
                If n = 0 Then Return Nothing
                Select Case t
                    Case &H68 : Return B() <> 0
                    Case &H26
                        Select Case n
                            Case 1 : Return CByte(B())
                            Case 2 : Return BitConverter.ToInt16(Bytes(2), 0)
                            Case 4 : Return I32()
                            Case Else : Return I64()
                        End Select
                    Case &H6D
                        If n = 4 Then Return BitConverter.ToSingle(Bytes(4), 0)
                        Return BitConverter.ToDouble(Bytes(8), 0)
                    Case Else
                        Return DateTime8()
                End Select
            Case &H6A, &H6C
                B() : B() ' max length, precision
                Dim scale As Integer = B()
                Dim n As Integer = B()
                If n = 0 Then Return Nothing
                Dim positive As Boolean = B() = 1
                Dim mag() As Byte = Bytes(n - 1)
                Dim digits As String = New BigInteger(mag, True).ToString(CultureInfo.InvariantCulture)
                digits = digits.PadLeft(scale + 1, "0"c)
                Dim txt As String = If(scale > 0, digits.Substring(0, digits.Length - scale) & "." & digits.Substring(digits.Length - scale), digits)
                Return Decimal.Parse(If(positive, "", "-") & txt, CultureInfo.InvariantCulture)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim maxLen As Integer = U16()
                Dim isChar As Boolean = t <> &HA5 AndAlso t <> &HAD
                If isChar Then Bytes(5)
                Dim d As Byte()
                If maxLen = &HFFFF Then
                    d = Plp()
                Else
                    Dim n As Integer = U16()
                    d = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If d Is Nothing Then Return Nothing
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(d)
                ' The client's collation bytes are skipped, so char and varchar parameters are
                ' decoded as Latin-1 whatever their code page, where SQL Server uses the collation
                ' sent.
                If isChar Then Return Encoding.Latin1.GetString(d)
                Return d
        End Select
        ' Types not listed above, such as date, datetime2 or uniqueidentifier, are rejected here,
        ' though SQL Server accepts them as parameters.
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2") & " is not supported")
    End Function

    Private Function DateTime8() As DateTime
        Dim days As Integer = I32()
        Dim ticks As Long = I32() And &HFFFFFFFFL
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks * 10.0 / 3.0))
    End Function
End Class

' One client connection.
Public Class TdsSession
    Private ReadOnly client As TcpClient
    Private stream As NetworkStream
    Private ReadOnly spid As Integer
    Private packetSize As Integer = 4096
    Private pg As NpgsqlConnection

    Public Sub New(c As TcpClient, id As Integer)
        client = c
        spid = id
    End Sub

    Public Sub Run()
        Try
            client.NoDelay = True
            stream = client.GetStream()
            Do
                Dim msgType As Integer = 0
                Dim msg As Byte() = ReadMessage(msgType)
                If msg Is Nothing Then Exit Do
                Select Case msgType
                    Case 18 : Send(Prelogin())
                    Case 16 : Login(msg)
                    Case 1
                        Dim r As New TdsReader(msg)
                        r.SkipAllHeaders()
                        Dim sql As String = Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos)
                        Send(RunSql(sql, Nothing, False))
                    Case 3 : Send(Rpc(msg))
                    ' Attention is read only after the previous response has gone out, so nothing
                    ' is cancelled and it is just acknowledged; SQL Server stops the running
                    ' request.
                    Case 6
                        Dim w As New TdsWriter()
                        w.Done(&HFD, &H20, 0, 0)
                        Send(w.Ms.ToArray())
                    ' Other message types, such as transaction manager requests, get an empty DONE
                    ' and have no effect here, unlike SQL Server.
                    Case Else
                        Dim w As New TdsWriter()
                        w.Done(&HFD, 0, 0, 0)
                        Send(w.Ms.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("connection " & spid & ": " & ex.ToString())
        Finally
            Try
                If pg IsNot Nothing Then pg.Dispose()
            Catch
            End Try
            client.Close()
        End Try
    End Sub

    ' Reads one client message (possibly several packets up to EOM). Nothing at end of stream.
    Private Function ReadMessage(ByRef msgType As Integer) As Byte()
        Dim ms As New MemoryStream()
        Dim hdr(7) As Byte
        Do
            If Not ReadExact(hdr, 8) Then Return Nothing
            msgType = hdr(0)
            Dim len As Integer = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(Math.Max(len - 8, 0) - 1) As Byte
            If body.Length > 0 AndAlso Not ReadExact(body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) = 1 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Function ReadExact(buf As Byte(), n As Integer) As Boolean
        Dim got As Integer = 0
        While got < n
            Dim k As Integer = stream.Read(buf, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ' Sends a response split into packets of the negotiated size; EOM on the last one.
    Private Sub Send(data As Byte())
        Dim room As Integer = packetSize - 8
        Dim off As Integer = 0
        Dim id As Integer = 1
        Dim ms As New MemoryStream()
        Do
            Dim n As Integer = Math.Min(room, data.Length - off)
            Dim last As Boolean = off + n >= data.Length
            ms.WriteByte(4)
            ms.WriteByte(If(last, CByte(1), CByte(0)))
            ms.WriteByte(CByte((n + 8) >> 8)) : ms.WriteByte(CByte((n + 8) And &HFF))
            ms.WriteByte(CByte((spid >> 8) And &HFF)) : ms.WriteByte(CByte(spid And &HFF))
            ms.WriteByte(CByte(id And &HFF)) : ms.WriteByte(0)
            ms.Write(data, off, n)
            off += n
            id += 1
            If last Then Exit Do
        Loop
        Dim all As Byte() = ms.ToArray()
        stream.Write(all, 0, all.Length)
        stream.Flush()
    End Sub

    Private Function Prelogin() As Byte()
        Dim w As New TdsWriter()
        ' option, offset (big-endian), length (big-endian); data starts after 5 options + terminator = 26
        Dim opts As Integer()() = {New Integer() {0, 26, 6}, New Integer() {1, 32, 1}, New Integer() {2, 33, 1},
                                   New Integer() {3, 34, 4}, New Integer() {4, 38, 1}}
        For Each o As Integer() In opts
            w.B(o(0)) : w.B(o(1) >> 8) : w.B(o(1)) : w.B(o(2) >> 8) : w.B(o(2))
        Next
        w.B(&HFF)
        w.Bytes(New Byte() {15, 0, &H7, &HD0, 0, 0})  ' VERSION 15.0.2000
        ' Encryption is always refused and MARS is off, so clients that require TLS or MARS cannot
        ' connect to this stub, unlike SQL Server.
        w.B(2)                                        ' ENCRYPTION: ENCRYPT_NOT_SUP
        w.B(0)                                        ' INSTOPT
        w.I32(spid)                                   ' THREADID
        w.B(0)                                        ' MARS off
        Return w.Ms.ToArray()
    End Function

    Private Sub Login(msg As Byte())
        Dim requested As Integer = If(msg.Length >= 12, BitConverter.ToInt32(msg, 8), 0)
        Dim newSize As Integer = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
        Dim w As New TdsWriter()
        Try
            OpenPg()
        Catch ex As Exception
            ' No user name or password is checked and only the packet size is read from LOGIN7, so
            ' any login succeeds while PostgreSQL is reachable. The database is always petc,
            ' whereas SQL Server authenticates and uses the requested database.
            w.ErrorToken(18456, 14, "Login failed: cannot reach PostgreSQL: " & ex.Message)
            w.Done(&HFD, 2, 0, 0)
            Send(w.Ms.ToArray())
            Return
        End Try
        Dim ack As New TdsWriter()
        ack.B(1)                                        ' interface: SQL
        ack.Bytes(New Byte() {&H74, 0, 0, 4})           ' TDS 7.4
        ack.BVarChar("Microsoft SQL Server")
        ack.Bytes(New Byte() {15, 0, &H7, &HD0})        ' 15.0.2000
        w.EnvChange(1, "petc", "master")
        Dim coll As New TdsWriter()
        coll.B(7) : coll.B(5) : coll.Bytes(TdsWriter.Collation) : coll.B(0)
        w.Token(&HE3, coll)
        w.Token(&HAD, ack)
        w.EnvChange(4, newSize.ToString(CultureInfo.InvariantCulture), packetSize.ToString(CultureInfo.InvariantCulture))
        w.Done(&HFD, 0, 0, 0)
        Send(w.Ms.ToArray())
        packetSize = newSize
    End Sub

    Private Sub OpenPg()
        If pg IsNot Nothing Then pg.Dispose()
        pg = New NpgsqlConnection(Program.PgConnString)
        pg.Open()
        Using c As New NpgsqlCommand("SET DateStyle = 'ISO, MDY'; SET standard_conforming_strings = on", pg)
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Rpc(msg As Byte()) As Byte()
        Dim r As New TdsReader(msg)
        Dim sql As String = Nothing
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            r.SkipAllHeaders()
            Dim nameLen As Integer = r.U16()
            Dim procOk As Boolean
            Dim procName As String
            If nameLen = &HFFFF Then
                Dim procId As Integer = r.U16()
                procOk = procId = 10
                procName = "proc id " & procId
            Else
                procName = r.UniStr(nameLen)
                procOk = procName.ToLowerInvariant().EndsWith("sp_executesql")
            End If
            If Not procOk Then Throw New NotSupportedException("only sp_executesql is supported, not " & procName)
            r.U16() ' option flags
            Dim index As Integer = 0
            While r.Pos < msg.Length
                Dim nb As Integer = r.Data(r.Pos)
                ' Only sp_executesql and only the first RPC of a batch run here, and the parameter
                ' declaration (index 1) is skipped. Output parameters are never returned, unlike
                ' SQL Server.
                If nb = &H80 OrElse nb = &HFF OrElse nb = &HFE Then Exit While ' further RPCs in the batch: not handled
                Dim name As String = r.UniStr(r.B())
                r.B() ' status flags
                Dim v As Object = r.TypedValue()
                If index = 0 Then
                    sql = CStr(v)
                ElseIf index >= 2 Then
                    If Not name.StartsWith("@") Then name = "@" & name
                    params(name.ToLowerInvariant()) = v
                End If
                index += 1
            End While
            If sql Is Nothing Then Throw New NotSupportedException("sp_executesql without statement")
        Catch ex As Exception
            Dim w As New TdsWriter()
            w.ErrorToken(50000, 16, ex.Message)
            w.Done(&HFE, 2, 0, 0)
            Return w.Ms.ToArray()
        End Try
        Return RunSql(sql, params, True)
    End Function

    ' Runs a batch statement by statement and builds the response.
    Private Function RunSql(sql As String, params As Dictionary(Of String, Object), isRpc As Boolean) As Byte()
        Dim w As New TdsWriter()
        Dim doneTok As Integer = If(isRpc, &HFF, &HFD)
        Try
            If pg.State <> Data.ConnectionState.Open Then OpenPg()
            Dim stmts As List(Of String) = Translate.Prepare(sql, params, False)
            For i As Integer = 0 To stmts.Count - 1
                Dim more As Integer = If(isRpc OrElse i < stmts.Count - 1, 1, 0)
                RunOne(w, stmts(i), doneTok, more)
            Next
            If isRpc Then
                w.B(&H79) : w.I32(0)     ' RETURNSTATUS
                w.Done(&HFE, 0, &HE0, 0)
            ElseIf stmts.Count = 0 Then
                w.Done(&HFD, 0, 0, 0)
            End If
        Catch ex As Exception
            Dim msg As String = ex.Message
            If TypeOf ex Is PostgresException Then msg = CType(ex, PostgresException).MessageText
            ' Statement and RPC failures are all reported as error 50000, class 16, so
            ' SqlException.Number never shows SQL Server's own error numbers.
            w.ErrorToken(50000, 16, msg)
            w.Done(If(isRpc, &HFE, &HFD), 2, 0, 0)
        End Try
        Return w.Ms.ToArray()
    End Function

    Private Sub RunOne(w As TdsWriter, stmt As String, doneTok As Integer, more As Integer)
        If Translate.IsIgnorable(stmt, False) Then
            w.Done(doneTok, more, 0, 0)
            Return
        End If
        Using cmd As New NpgsqlCommand(stmt, pg)
            cmd.CommandTimeout = 0
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then
                    Dim n As Integer = rd.FieldCount
                    Dim names(n - 1) As String
                    Dim types(n - 1) As Type
                    For i As Integer = 0 To n - 1
                        names(i) = rd.GetName(i)
                        types(i) = rd.GetFieldType(i)
                    Next
                    Dim rows As New List(Of Object())
                    While rd.Read()
                        Dim vals(n - 1) As Object
                        For i As Integer = 0 To n - 1
                            vals(i) = If(rd.IsDBNull(i), Nothing, rd.GetValue(i))
                        Next
                        rows.Add(vals)
                    End While
                    ResultSet.Write(w, names, types, rows)
                    w.Done(doneTok, more Or &H10, &HC1, rows.Count)
                Else
                    rd.Close()
                    Dim count As Integer = rd.RecordsAffected
                    Dim verb As String = stmt.TrimStart().Split(New Char() {" "c, vbTab, vbCr, vbLf, "("c}, 2)(0).ToLowerInvariant()
                    Dim curCmd As Integer = 0
                    Select Case verb
                        Case "insert" : curCmd = &HC3
                        Case "delete" : curCmd = &HC4
                        Case "update" : curCmd = &HC5
                        Case "merge" : curCmd = &H117
                    End Select
                    If count >= 0 AndAlso curCmd <> 0 Then
                        w.Done(doneTok, more Or &H10, curCmd, count)
                    Else
                        w.Done(doneTok, more, curCmd, 0)
                    End If
                End If
            End Using
        End Using
    End Sub
End Class

' COLMETADATA and ROW tokens for one buffered PostgreSQL result.
Public Module ResultSet
    ''' <summary>
    ''' Columns are reduced to a few types here: integers up to 32 bits go out as int, real and
    ''' float as float, decimals with precision 38, text as nvarchar and bytes as varbinary(max),
    ''' all nullable. SQL Server reports each column's declared type.
    ''' </summary>
    Private Enum Kind : Int4 : Int8 : Flt : Dec : Bit : DateTm : Bin : Str : End Enum

    Public Sub Write(w As TdsWriter, names As String(), types As Type(), rows As List(Of Object()))
        Dim n As Integer = names.Length
        Dim kinds(n - 1) As Kind
        Dim scales(n - 1) As Integer
        Dim maxStr(n - 1) As Integer
        For i As Integer = 0 To n - 1
            Dim t As Type = types(i)
            If t Is GetType(Boolean) Then
                kinds(i) = Kind.Bit
            ElseIf t Is GetType(Int16) OrElse t Is GetType(Int32) OrElse t Is GetType(Byte) OrElse t Is GetType(SByte) Then
                kinds(i) = Kind.Int4
            ElseIf t Is GetType(Int64) Then
                kinds(i) = Kind.Int8
            ElseIf t Is GetType(Single) OrElse t Is GetType(Double) Then
                kinds(i) = Kind.Flt
            ElseIf t Is GetType(Decimal) Then
                kinds(i) = Kind.Dec
            ElseIf t Is GetType(DateTime) Then
                kinds(i) = Kind.DateTm
            ElseIf t Is GetType(Byte()) Then
                kinds(i) = Kind.Bin
            Else
                kinds(i) = Kind.Str
            End If
        Next
        ' Convert strings and find the decimal scale / string length each column needs.
        For Each row As Object() In rows
            For i As Integer = 0 To n - 1
                If row(i) Is Nothing Then Continue For
                If kinds(i) = Kind.Str Then
                    If Not TypeOf row(i) Is String Then row(i) = Convert.ToString(row(i), CultureInfo.InvariantCulture)
                    maxStr(i) = Math.Max(maxStr(i), CStr(row(i)).Length)
                ElseIf kinds(i) = Kind.Dec Then
                    scales(i) = Math.Max(scales(i), (Decimal.GetBits(CDec(row(i)))(3) >> 16) And &HFF)
                End If
            Next
        Next

        w.B(&H81) : w.U16(n)
        For i As Integer = 0 To n - 1
            w.I32(0)       ' user type
            w.U16(1)       ' flags: nullable
            Select Case kinds(i)
                Case Kind.Bit : w.B(&H68) : w.B(1)
                Case Kind.Int4 : w.B(&H26) : w.B(4)
                Case Kind.Int8 : w.B(&H26) : w.B(8)
                Case Kind.Flt : w.B(&H6D) : w.B(8)
                Case Kind.Dec : w.B(&H6A) : w.B(17) : w.B(38) : w.B(scales(i))
                Case Kind.DateTm : w.B(&H6F) : w.B(8)
                Case Kind.Bin : w.B(&HA5) : w.U16(&HFFFF)
                Case Kind.Str
                    w.B(&HE7) : w.U16(If(maxStr(i) <= 4000, 8000, &HFFFF)) : w.Bytes(TdsWriter.Collation)
            End Select
            w.BVarChar(names(i))
        Next

        For Each row As Object() In rows
            w.B(&HD1)
            For i As Integer = 0 To n - 1
                Dim v As Object = row(i)
                Select Case kinds(i)
                    Case Kind.Str
                        ' A text column whose longest value exceeds 4000 characters becomes
                        ' nvarchar(max) for that result, so the column's type depends on the data,
                        ' unlike SQL Server.
                        If maxStr(i) <= 4000 Then
                            If v Is Nothing Then
                                w.U16(&HFFFF)
                            Else
                                Dim d As Byte() = Encoding.Unicode.GetBytes(CStr(v))
                                w.U16(d.Length) : w.Bytes(d)
                            End If
                        Else
                            w.Plp(If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v))))
                        End If
                    Case Kind.Bin
                        w.Plp(If(v Is Nothing, Nothing, CType(v, Byte())))
                    Case Else
                        If v Is Nothing Then
                            w.B(0)
                        Else
                            WriteFixed(w, kinds(i), v, scales(i))
                        End If
                End Select
            Next
        Next
    End Sub

    Private Sub WriteFixed(w As TdsWriter, k As Kind, v As Object, scale As Integer)
        Select Case k
            Case Kind.Bit : w.B(1) : w.B(If(CBool(v), 1, 0))
            Case Kind.Int4 : w.B(4) : w.I32(Convert.ToInt32(v))
            Case Kind.Int8 : w.B(8) : w.I64(CLng(v))
            Case Kind.Flt : w.B(8) : w.I64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v)))
            Case Kind.Dec
                Dim d As Decimal = CDec(v)
                Dim bits As Integer() = Decimal.GetBits(d)
                Dim own As Integer = (bits(3) >> 16) And &HFF
                Dim mag As New BigInteger(CLng(CUInt(bits(0) And &HFFFFFFFFL)) Or (CLng(CUInt(bits(1) And &HFFFFFFFFL)) << 32))
                mag += New BigInteger(CUInt(bits(2) And &HFFFFFFFFL)) << 64
                mag *= BigInteger.Pow(10, scale - own)
                Dim raw As Byte() = mag.ToByteArray(True, False)
                Dim buf(15) As Byte
                Array.Copy(raw, buf, Math.Min(raw.Length, 16))
                w.B(17) : w.B(If(d < 0, 0, 1)) : w.Bytes(buf)
            Case Kind.DateTm
                Dim dt As DateTime = CDate(v)
                ' UTC values are shifted to the server's local time, and every date-time is sent
                ' as datetime rounded to 1/300 s, so finer precision is lost.
                If dt.Kind = DateTimeKind.Utc Then dt = dt.ToLocalTime()
                Dim days As Integer = (dt.Date - New DateTime(1900, 1, 1)).Days
                Dim t300 As Long = CLng(Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If t300 >= 300L * 86400 Then
                    days += 1
                    t300 = 0
                End If
                w.B(8) : w.I32(days) : w.I32(t300)
        End Select
    End Sub
End Module
