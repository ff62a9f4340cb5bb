' Stand-in for SQL Server: one client connection, spoken to in TDS 7.4 (the public MS-TDS spec).

''' <summary>
''' Answers PRELOGIN (encryption not supported), LOGIN7 with the one login it is given, SQL batches, sp_executesql RPCs and
''' attention, one request at a time. Results go back as COLMETADATA, ROW and DONE tokens; a
''' failing statement as an ERROR token and a DONE with the error flag.
''' </summary>
Public Class TdsSession

    Private Const PacketSqlBatch As Byte = &H1
    Private Const PacketRpc As Byte = &H3
    Private Const PacketReply As Byte = &H4
    Private Const PacketAttention As Byte = &H6
    Private Const PacketLogin7 As Byte = &H10
    Private Const PacketPreLogin As Byte = &H12

    Private Const TokenDone As Byte = &HFD
    Private Const TokenDoneProc As Byte = &HFE
    Private Const TokenDoneInProc As Byte = &HFF
    Private Const DoneMore As Integer = &H1
    Private Const DoneError As Integer = &H2
    Private Const DoneCount As Integer = &H10
    Private Const DoneAttention As Integer = &H20
    Private Const CurCmdSelect As Integer = &HC1

    Private Const IntN As Byte = &H26
    Private Const FltN As Byte = &H6D
    Private Const DateTimeN As Byte = &H6F
    Private Const NVarChar As Byte = &HE7

    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly _stream As Stream
    Private ReadOnly _db As SqliteConnection
    Private ReadOnly _login As String
    Private ReadOnly _password As String
    Private _packetSize As Integer = 4096
    Private _packetId As Integer = 1
    Private _out As New TokenWriter

    Public Sub New(ByVal stream As Stream, ByVal db As SqliteConnection, ByVal login As String, ByVal password As String)
        _stream = stream
        _db = db
        _login = login
        _password = password
    End Sub

    Public Sub Run()
        Dim type As Byte
        Dim message As Byte() = ReadMessage(type)
        Do While message IsNot Nothing
            Select Case type
                Case PacketPreLogin
                    ' VERSION at offset 11 (6 bytes), then ENCRYPTION at 17 (1 byte): not supported
                    _out.Bytes(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                Case PacketLogin7
                    Login(message)
                Case PacketSqlBatch
                    Dim start As Integer = BitConverter.ToInt32(message, 0) ' past ALL_HEADERS
                    Execute(Encoding.Unicode.GetString(message, start, message.Length - start), _
                            New List(Of KeyValuePair(Of String, String)), False)
                Case PacketRpc
                    Rpc(message)
                Case PacketAttention
                    ' Here attention only earns a DONE with the attention flag, since each request
                    ' is answered whole before the next is read; SQL Server also stops the request
                    ' still running.
                    Done(TokenDone, DoneAttention, 0, 0)
            End Select
            Send()
            message = ReadMessage(type)
        Loop
    End Sub

    ''' <summary>Reads one request, which may span several packets; Nothing once the client closes.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim count As Integer = _stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        Loop
        Return True
    End Function

    ''' <summary>Sends the reply in packets of the negotiated size, the last one marked end of message.</summary>
    Private Sub Send()
        Dim data As Byte() = _out.ToArray()
        Dim offset As Integer = 0
        Dim last As Boolean
        _out = New TokenWriter
        Do
            Dim size As Integer = Math.Min(_packetSize - 8, data.Length - offset)
            last = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = PacketReply
            packet(1) = If(last, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And &HFF
            packet(6) = _packetId
            _packetId = (_packetId + 1) Mod 256
            Array.Copy(data, offset, packet, 8, size)
            _stream.Write(packet, 0, packet.Length)
            offset += size
        Loop Until last
    End Sub

    Private Sub Login(ByVal message As Byte())
        _packetSize = BitConverter.ToInt32(message, 8)
        ' The database named at login is echoed back in the ENVCHANGE without any check; SQL
        ' Server refuses a login to a database that is missing or not open to that login.
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), _
                                                            BitConverter.ToUInt16(message, 70) * 2)
        Dim login As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 40), _
                                                         BitConverter.ToUInt16(message, 42) * 2)
        ' the password's bytes come XORed with 0xA5 after their nibbles were swapped
        Dim password(BitConverter.ToUInt16(message, 46) * 2 - 1) As Byte
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = message(BitConverter.ToUInt16(message, 44) + i) Xor &HA5
            password(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        If login <> _login OrElse Encoding.Unicode.GetString(password) <> _password Then
            Fail("Login failed for user '" & login & "'.", False)
            Return
        End If
        Dim body As New TokenWriter
        body.WriteByte(1)
        body.BVarChar(database)
        body.BVarChar("")
        _out.Token(&HE3, body)

        body = New TokenWriter
        body.WriteByte(4)
        body.BVarChar(_packetSize.ToString)
        body.BVarChar(_packetSize.ToString)
        _out.Token(&HE3, body)

        body = New TokenWriter
        body.WriteByte(7)
        body.WriteByte(CByte(Collation.Length))
        body.Bytes(Collation)
        body.WriteByte(0)
        _out.Token(&HE3, body)

        body = New TokenWriter
        body.WriteByte(1)
        body.Bytes(New Byte() {&H74, 0, 0, 4})
        body.BVarChar("SQL Server stand-in")
        body.Bytes(New Byte() {11, 0, 0, 0})
        _out.Token(&HAD, body)

        Done(TokenDone, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, its declaration, then the nvarchar values by name. A value
    ''' whose maximum length is 0xFFFF comes as PLP chunks.
    ''' </summary>
    Private Sub Rpc(ByVal message As Byte())
        Dim pos As Integer = BitConverter.ToInt32(message, 0) ' past ALL_HEADERS
        Dim nameLength As Integer = BitConverter.ToUInt16(message, pos)
        Dim procedure As String
        If nameLength = &HFFFF Then
            procedure = If(BitConverter.ToUInt16(message, pos + 2) = 10, "sp_executesql", "")
            pos += 4
        Else
            procedure = Encoding.Unicode.GetString(message, pos + 2, nameLength * 2)
            pos += 2 + nameLength * 2
        End If
        pos += 2 ' option flags
        If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Fail("Only sp_executesql is served.", True)
            Return
        End If

        Dim parameters As New List(Of KeyValuePair(Of String, String))
        Do While pos < message.Length
            Dim name As String = Encoding.Unicode.GetString(message, pos + 1, message(pos) * 2)
            pos += 1 + message(pos) * 2 + 1 ' name, status flags
            ' Only nvarchar parameters are read here; SQL Server's sp_executesql takes parameters
            ' of any type.
            If message(pos) <> NVarChar Then
                Fail("Parameter type 0x" & message(pos).ToString("X2") & " is not supported.", True)
                Return
            End If
            Dim maxLength As Integer = BitConverter.ToUInt16(message, pos + 1)
            pos += 8 ' type, max length, collation
            Dim value As String = Nothing
            If maxLength = &HFFFF Then
                Dim isNull As Boolean = BitConverter.ToUInt64(message, pos) = ULong.MaxValue
                pos += 8 ' total length
                If Not isNull Then
                    Dim text As New MemoryStream
                    Dim chunk As Integer = BitConverter.ToInt32(message, pos)
                    Do While chunk > 0
                        text.Write(message, pos + 4, chunk)
                        pos += 4 + chunk
                        chunk = BitConverter.ToInt32(message, pos)
                    Loop
                    value = Encoding.Unicode.GetString(text.ToArray())
                    pos += 4
                End If
            Else
                Dim length As Integer = BitConverter.ToUInt16(message, pos)
                If length <> &HFFFF Then
                    value = Encoding.Unicode.GetString(message, pos + 2, length)
                    pos += length
                End If
                pos += 2
            End If
            parameters.Add(New KeyValuePair(Of String, String)(name, value))
        Loop
        Execute(parameters(0).Value, parameters.Skip(2).ToList(), True)
    End Sub

    ''' <summary>
    ''' Runs the SQL through SQLite. An if exists batch runs its condition first, then the branch
    ''' that the condition picks.
    ''' </summary>
    Private Sub Execute(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, String)), _
                        ByVal rpc As Boolean)
        Dim doneToken As Byte = If(rpc, TokenDoneInProc, TokenDone)
        Try
            SyncLock DbLock
                Dim condition As String = Nothing, whenTrue As String = Nothing, whenFalse As String = Nothing
                If SqlTranslator.SplitIfExists(sql, condition, whenTrue, whenFalse) Then
                    Using cmd As SqliteCommand = Command(condition, parameters), reader As SqliteDataReader = cmd.ExecuteReader()
                        sql = If(reader.Read(), whenTrue, whenFalse)
                    End Using
                End If
                Using cmd As SqliteCommand = Command(sql, parameters), reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim selected As Boolean = False
                    Do
                        If reader.FieldCount > 0 Then
                            Done(doneToken, DoneMore Or DoneCount, CurCmdSelect, WriteResultSet(reader))
                            selected = True
                        End If
                    Loop While reader.NextResult()
                    If Not selected Then
                        Done(doneToken, DoneMore Or DoneCount, 0, reader.RecordsAffected)
                    End If
                End Using
            End SyncLock
            Done(If(rpc, TokenDoneProc, TokenDone), 0, 0, 0)
        Catch ex As Exception
            Fail(ex.Message, rpc)
        End Try
    End Sub

    Private Function Command(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, String))) As SqliteCommand
        Dim cmd As New SqliteCommand(SqlTranslator.ToSqlite(sql), _db)
        For Each parameter As KeyValuePair(Of String, String) In parameters
            cmd.Parameters.AddWithValue(parameter.Key, If(CObj(parameter.Value), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>Writes COLMETADATA and a ROW for each row; returns the row count.</summary>
    Private Function WriteResultSet(ByVal reader As SqliteDataReader) As Long
        Dim declared(reader.FieldCount - 1) As String
        For i As Integer = 0 To reader.FieldCount - 1
            declared(i) = reader.GetDataTypeName(i)
        Next
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        Loop

        Dim types(reader.FieldCount - 1) As Byte
        _out.WriteByte(&H81)
        _out.UInt16(reader.FieldCount)
        For i As Integer = 0 To reader.FieldCount - 1
            ' Column types are guessed from SQLite type names and values, giving only int, float,
            ' datetime or nvarchar; SQL Server describes each column by its real type.
            types(i) = ColumnType(declared(i), rows, i)
            _out.Int32(0)  ' user type
            _out.UInt16(1) ' nullable
            _out.WriteByte(types(i))
            If types(i) = NVarChar Then
                ' Every text column is described with a maximum of 8000 bytes whatever its
                ' declared size, where SQL Server reports each column's own length.
                _out.UInt16(8000)
                _out.Bytes(Collation)
            Else
                _out.WriteByte(If(types(i) = IntN, 4, 8))
            End If
            _out.BVarChar(reader.GetName(i))
        Next
        For Each row As Object() In rows
            _out.WriteByte(&HD1)
            For i As Integer = 0 To row.Length - 1
                WriteValue(types(i), row(i))
            Next
        Next
        Return rows.Count
    End Function

    ''' <summary>The type from the column's declared type, else from its first value that is not NULL.</summary>
    Private Shared Function ColumnType(ByVal declared As String, ByVal rows As List(Of Object()), ByVal column As Integer) As Byte
        Dim name As String = If(declared, "")
        If name = "" Then
            Dim value As Object = rows.Select(Function(r) r(column)).FirstOrDefault(Function(v) Not IsDBNull(v))
            If value IsNot Nothing Then name = value.GetType().Name
        End If
        name = name.ToLowerInvariant()
        If name.Contains("int") Then Return IntN
        If name.Contains("float") OrElse name.Contains("real") OrElse name.Contains("double") Then Return FltN
        If name.Contains("date") OrElse name.Contains("time") Then Return DateTimeN
        Return NVarChar
    End Function

    Private Sub WriteValue(ByVal type As Byte, ByVal value As Object)
        If IsDBNull(value) Then
            If type = NVarChar Then _out.UInt16(&HFFFF) Else _out.WriteByte(0)
            Return
        End If
        Select Case type
            Case IntN
                _out.WriteByte(4)
                _out.Int32(Convert.ToInt32(value))
            Case FltN
                _out.WriteByte(8)
                _out.Bytes(BitConverter.GetBytes(Convert.ToDouble(value)))
            Case DateTimeN
                ' days since 1900-01-01, then the time of day in 300ths of a second
                Dim d As Date = Convert.ToDateTime(value)
                _out.WriteByte(8)
                _out.Int32((d.Date - New Date(1900, 1, 1)).Days)
                _out.Int32(CInt(d.TimeOfDay.Ticks * 3 / 100000))
            Case Else
                Dim text As Byte() = Encoding.Unicode.GetBytes(value.ToString())
                _out.UInt16(text.Length)
                _out.Bytes(text)
        End Select
    End Sub

    Private Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        _out.WriteByte(token)
        _out.UInt16(status)
        _out.UInt16(curCmd)
        _out.Bytes(BitConverter.GetBytes(count))
    End Sub

    ''' <summary>Replaces what the request wrote so far with an ERROR token and a DONE with the error flag.</summary>
    Private Sub Fail(ByVal message As String, ByVal rpc As Boolean)
        _out = New TokenWriter
        Dim body As New TokenWriter
        ' Every failure here is error 50000, state 1, class 16, even a failed login; SQL Server
        ' sends each error's own number and class, 18456 for a failed login.
        body.Int32(50000) ' number
        body.WriteByte(1)  ' state
        body.WriteByte(16) ' class: an error
        body.UsVarChar(message)
        body.BVarChar("stand-in")
        body.BVarChar("")
        body.Int32(1)      ' line
        _out.Token(&HAA, body)
        Done(If(rpc, TokenDoneProc, TokenDone), DoneError, 0, 0)
    End Sub

End Class

''' <summary>Little-endian TDS values written into a buffer.</summary>
Public Class TokenWriter
    Inherits MemoryStream

    Public Sub Bytes(ByVal values As Byte())
        Write(values, 0, values.Length)
    End Sub

    Public Sub UInt16(ByVal value As Integer)
        Bytes(BitConverter.GetBytes(CUShort(value)))
    End Sub

    Public Sub Int32(ByVal value As Integer)
        Bytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub BVarChar(ByVal text As String)
        WriteByte(CByte(text.Length))
        Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub UsVarChar(ByVal text As String)
        UInt16(text.Length)
        Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>A token whose body is preceded by its length.</summary>
    Public Sub Token(ByVal type As Byte, ByVal body As TokenWriter)
        WriteByte(type)
        UInt16(CInt(body.Length))
        Bytes(body.ToArray())
    End Sub

End Class
