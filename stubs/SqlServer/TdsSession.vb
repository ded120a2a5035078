' Stand-in for SQL Server: one client connection, spoken to in TDS 7.4 (MS-TDS) with no encryption.
' Requests are answered from the SQLite database that the login names.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>
''' Unlike SQL Server, every statement is run by SQLite exactly as written, so only SQL that SQLite
''' understands works, and requests on one connection are handled strictly one after another.
''' </summary>
Friend Class TdsSession

    ' Packet types
    Private Const SQL_BATCH As Byte = 1
    Private Const RPC As Byte = 3
    Private Const ATTENTION As Byte = 6
    Private Const TRANSACTION_MANAGER As Byte = 14
    Private Const LOGIN7 As Byte = 16
    Private Const PRELOGIN As Byte = 18

    ' Tokens
    Private Const DONE_TOKEN As Byte = &HFD
    Private Const DONEPROC_TOKEN As Byte = &HFE
    Private Const DONEINPROC_TOKEN As Byte = &HFF

    ' DONE status and command
    Private Const DONE_MORE As Integer = &H1
    Private Const DONE_ERROR As Integer = &H2
    Private Const DONE_COUNT As Integer = &H10
    Private Const DONE_ATTN As Integer = &H20
    Private Const CMD_SELECT As Integer = &HC1

    ' Japanese_CI_AS: LCID 0x411, ignore case; varchar data is in code page 932.
    Private Shared ReadOnly Collation As Byte() = {&H11, &H4, &H10, &H0, &H0}
    Private Shared ReadOnly AnsiEncoding As Encoding = Encoding.GetEncoding(932)
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private Const PacketSize As Integer = 4096

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private db As SqliteConnection
    Private inTransaction As Boolean
    Private transactionId As Long
    Private response As MemoryStream
    Private w As BinaryWriter

    Public Sub New(ByVal client As TcpClient)
        Me.client = client
        Me.stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim payload As Byte() = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                response = New MemoryStream()
                w = New BinaryWriter(response, Encoding.Unicode)
                ' RESETCONNECTION: a pooled connection taken again starts clean.
                If (status And &H8) <> 0 AndAlso db IsNot Nothing Then ResetConnection()
                Dim keepOpen As Boolean = True
                Select Case type
                    Case PRELOGIN
                        PreLoginResponse()
                    Case LOGIN7
                        keepOpen = Login(payload)
                    Case SQL_BATCH
                        Dim start As Integer = BitConverter.ToInt32(payload, 0)
                        Execute(Encoding.Unicode.GetString(payload, start, payload.Length - start), New List(Of SqliteParameter), False)
                    Case RPC
                        RemoteProcedureCall(payload)
                    Case TRANSACTION_MANAGER
                        TransactionRequest(payload)
                    Case ATTENTION
                        ' SQL Server cancels the running request on an attention, but here each
                        ' request has already been answered before the next message is read, so
                        ' this only acknowledges it.
                        WriteDone(DONE_TOKEN, DONE_ATTN, 0, 0)
                    Case Else
                        WriteError(50000, "Packet type " & type & " is not supported.")
                        WriteDone(DONE_TOKEN, DONE_ERROR, 0, 0)
                End Select
                Send()
                If Not keepOpen Then Exit Do
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

#Region "Packets"
    ''' <summary>Reads one message, all its packets up to end-of-message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim first As Boolean = True
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            Dim body As Byte() = ReadExactly((CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And &H1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends the response written so far as tabular-result packets.</summary>
    Private Sub Send()
        Dim data As Byte() = response.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub
#End Region

#Region "Login"
    ''' <summary>
    ''' Unlike SQL Server, which can negotiate encryption, the ENCRYPTION option always answers not
    ''' supported, so a client that requires encryption cannot connect.
    ''' </summary>
    Private Sub PreLoginResponse()
        ' Option table: VERSION, ENCRYPTION, INSTOPT, MARS, then the terminator; their data follows it.
        Dim options As Byte()() = {New Byte() {0, 11, 0, 0, 0, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {4, 0}}
        Dim offset As Integer = options.Length * 5 + 1
        For Each opt As Byte() In options
            w.Write(opt(0))
            w.Write(New Byte() {CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(opt.Length - 1)})
            offset += opt.Length - 1
        Next
        w.Write(CByte(&HFF))
        For Each opt As Byte() In options
            w.Write(opt, 1, opt.Length - 1)
        Next
    End Sub

    ''' <summary>Checks the login and opens its database; False when the connection is to be closed.</summary>
    Private Function Login(ByVal payload As Byte()) As Boolean
        Dim user As String = LoginField(payload, 40, False)
        Dim password As String = LoginField(payload, 44, True)
        Dim database As String = LoginField(payload, 68, False)
        ' Only the single login given on the command line is accepted, and it is accepted for
        ' every database; SQL Server checks its own logins and database users.
        If user <> Program.LoginName OrElse password <> Program.LoginPassword Then
            WriteError(18456, "Login failed for user '" & user & "'.", 14)
            WriteDone(DONE_TOKEN, DONE_ERROR, 0, 0)
            Return False
        End If
        If database = "" OrElse Not File.Exists(Program.DatabaseFile(database)) Then
            WriteError(4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11)
            WriteDone(DONE_TOKEN, DONE_ERROR, 0, 0)
            Return False
        End If
        db = Program.OpenDatabase(database)

        Dim progName As String = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + progName.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(progName)
        w.Write(New Byte() {11, 0, 0, 0})
        WriteEnvChange(1, database, "master")
        WriteEnvChangeBytes(7, Collation, New Byte() {})
        WriteDone(DONE_TOKEN, 0, 0, 0)
        Return True
    End Function

    ''' <summary>Reads a LOGIN7 string given by its offset and length at pos; a password is unscrambled.</summary>
    Private Shared Function LoginField(ByVal payload As Byte(), ByVal pos As Integer, ByVal scrambled As Boolean) As String
        Dim offset As Integer = BitConverter.ToUInt16(payload, pos)
        Dim bytes(BitConverter.ToUInt16(payload, pos + 2) * 2 - 1) As Byte
        Array.Copy(payload, offset, bytes, 0, bytes.Length)
        If scrambled Then
            For i As Integer = 0 To bytes.Length - 1
                Dim b As Integer = bytes(i) Xor &HA5
                bytes(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function
#End Region

#Region "Requests"
    Private Sub RemoteProcedureCall(ByVal payload As Byte())
        Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        Dim proc As String
        If nameLength = &HFFFF Then
            proc = If(r.ReadUInt16() = 10, "sp_executesql", "")
        Else
            proc = New String(r.ReadChars(nameLength))
        End If
        r.ReadUInt16()
        ' Unlike SQL Server, which runs any stored procedure, only sp_executesql can be called
        ' here, by name or by its procedure id; any other procedure gets error 2812.
        If proc.ToLowerInvariant() <> "sp_executesql" Then
            WriteError(2812, "Could not find stored procedure '" & proc & "'.")
            WriteDone(DONEPROC_TOKEN, DONE_ERROR, 0, 0)
            Return
        End If

        Dim sql As String = Nothing
        Dim parameters As New List(Of SqliteParameter)
        Dim index As Integer = 0
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            Dim value As Object = ReadValue(r)
            ' The statement comes first and the parameters' declarations second; the values follow by name.
            If index = 0 Then
                sql = CStr(value)
            ElseIf index > 1 Then
                parameters.Add(New SqliteParameter(name, value))
            End If
            index += 1
        End While
        ' The return status is always 0 and output parameter values are never sent back, whereas
        ' SQL Server returns them to the caller.
        If Execute(sql, parameters, True) Then
            w.Write(CByte(&H79))
            w.Write(0)
            WriteDone(DONEPROC_TOKEN, 0, 0, 0)
        Else
            WriteDone(DONEPROC_TOKEN, DONE_ERROR, 0, 0)
        End If
    End Sub

    Private Sub TransactionRequest(ByVal payload As Byte())
        Dim request As Integer = BitConverter.ToUInt16(payload, BitConverter.ToInt32(payload, 0))
        Dim current As Byte() = BitConverter.GetBytes(transactionId)
        Try
            Select Case request
                ' Only begin, commit and rollback are handled, and the isolation level sent with a
                ' begin is ignored; SQL Server also supports save points and distributed
                ' transactions, which get error 50000 here.
                Case 5
                    Run("BEGIN")
                    inTransaction = True
                    transactionId += 1
                    WriteEnvChangeBytes(8, BitConverter.GetBytes(transactionId), New Byte() {})
                Case 7
                    Run("COMMIT")
                    inTransaction = False
                    WriteEnvChangeBytes(9, New Byte() {}, current)
                Case 8
                    Run("ROLLBACK")
                    inTransaction = False
                    WriteEnvChangeBytes(10, New Byte() {}, current)
                Case Else
                    Throw New NotSupportedException("Transaction request " & request & " is not supported.")
            End Select
            WriteDone(DONE_TOKEN, 0, 0, 0)
        Catch ex As Exception
            WriteError(50000, ex.Message)
            WriteDone(DONE_TOKEN, DONE_ERROR, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' This reset only rolls back an open transaction, while SQL Server also clears the rest of the
    ''' session's state.
    ''' </summary>
    Private Sub ResetConnection()
        If inTransaction Then
            Run("ROLLBACK")
            inTransaction = False
        End If
        WriteEnvChangeBytes(18, New Byte() {}, New Byte() {})
    End Sub

    Private Sub Run(ByVal sql As String)
        Using cmd As New SqliteCommand(sql, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs the statements on SQLite and writes their results. In an RPC the DONE tokens are DONEINPROC and
    ''' the caller ends the response; False when SQLite reported an error, which has been written.
    ''' </summary>
    Private Function Execute(ByVal sql As String, ByVal parameters As List(Of SqliteParameter), ByVal inProc As Boolean) As Boolean
        Dim doneToken As Byte = If(inProc, DONEINPROC_TOKEN, DONE_TOKEN)
        Dim more As Integer = If(inProc, DONE_MORE, 0)
        Try
            ' A result set's DONE is written once it is known whether another statement's DONE follows it.
            Dim pendingRows As Integer = -1
            Dim affected As Integer
            Using cmd As New SqliteCommand(sql, db)
                cmd.Parameters.AddRange(parameters.ToArray())
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then
                            If pendingRows >= 0 Then WriteDone(doneToken, DONE_MORE Or DONE_COUNT, CMD_SELECT, pendingRows)
                            pendingRows = WriteResultSet(rd)
                        End If
                    Loop While rd.NextResult()
                    affected = rd.RecordsAffected
                End Using
            End Using
            ' The command and count are taken for the whole batch from its first word, whereas SQL
            ' Server sends a separate DONE for each statement with that statement's own count.
            Dim keyword As String = sql.TrimStart().Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf})(0).ToUpperInvariant()
            Dim command As Integer = Array.IndexOf(New String() {"INSERT", "DELETE", "UPDATE"}, keyword)
            If command >= 0 Then
                If pendingRows >= 0 Then WriteDone(doneToken, DONE_MORE Or DONE_COUNT, CMD_SELECT, pendingRows)
                WriteDone(doneToken, more Or DONE_COUNT, &HC3 + command, affected)
            ElseIf pendingRows >= 0 Then
                WriteDone(doneToken, more Or DONE_COUNT, CMD_SELECT, pendingRows)
            Else
                WriteDone(doneToken, more, 0, 0)
            End If
            Return True
        Catch ex As Exception
            ' Every SQLite failure is reported as number 50000 at severity 16 with SQLite's own
            ' message, not the number SQL Server would give, such as 208 for an unknown table.
            WriteError(50000, ex.Message)
            If Not inProc Then WriteDone(DONE_TOKEN, DONE_ERROR, 0, 0)
            Return False
        End Try
    End Function
#End Region

#Region "Values"
    ''' <summary>Reads a parameter's TYPE_INFO and value.</summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H68
                        Return r.ReadByte() <> 0
                    Case &H6D
                        Return If(length = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                    Case &H6F
                        If length = 4 Then Return BaseDate.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                        Return BaseDate.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0))
                    Case Else
                        Select Case length
                            Case 1 : Return CLng(r.ReadByte())
                            Case 2 : Return CLng(r.ReadInt16())
                            Case 4 : Return CLng(r.ReadInt32())
                            Case Else : Return r.ReadInt64()
                        End Select
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte()
                r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude(15) As Byte
                r.Read(magnitude, 0, length - 1)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR, BIGVARBINARY, BIGBINARY
                Dim maxLength As Integer = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    bytes = ReadPlp(r)
                Else
                    Dim length As Integer = r.ReadUInt16()
                    bytes = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                Return Decode(type, bytes)
            Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE
                r.ReadInt32()
                If type <> &H22 Then r.ReadBytes(5)
                Dim length As Integer = r.ReadInt32()
                Return Decode(type, If(length = -1, Nothing, r.ReadBytes(length)))
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
    End Function

    Private Shared Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    Private Shared Function Decode(ByVal type As Byte, ByVal bytes As Byte()) As Object
        If bytes Is Nothing Then Return DBNull.Value
        Select Case type
            Case &HE7, &HEF, &H63
                Return Encoding.Unicode.GetString(bytes)
            Case &HA7, &HAF, &H23
                ' varchar and text parameters are always decoded as code page 932, whatever
                ' collation the client sent with them, while SQL Server uses the collation that
                ' was sent.
                Return AnsiEncoding.GetString(bytes)
            Case Else
                Return bytes
        End Select
    End Function

    ''' <summary>Writes COLMETADATA and a ROW a row, each column typed from its values; returns the row count.</summary>
    Private Function WriteResultSet(ByVal rd As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim values(rd.FieldCount - 1) As Object
            rd.GetValues(values)
            rows.Add(values)
        End While
        Dim types(rd.FieldCount - 1) As Type
        Dim scales(rd.FieldCount - 1) As Integer
        For Each values As Object() In rows
            For i As Integer = 0 To values.Length - 1
                If values(i) Is DBNull.Value OrElse values(i) Is Nothing Then Continue For
                ' Column types come from the first non-null value, not from a declared type, so
                ' every integer column goes out as bigint and SqlClient reads Int64 where SQL
                ' Server would send int.
                If types(i) Is Nothing Then types(i) = ColumnType(values(i))
                If TypeOf values(i) Is Decimal Then scales(i) = Math.Max(scales(i), Decimal.GetBits(CDec(values(i)))(3) >> 16 And &HFF)
            Next
        Next

        w.Write(CByte(&H81))
        w.Write(CUShort(rd.FieldCount))
        For i As Integer = 0 To rd.FieldCount - 1
            ' A column with no non-null value in any row is sent as nvarchar(max).
            If types(i) Is Nothing Then types(i) = GetType(String)
            w.Write(0)
            w.Write(CUShort(1))
            Select Case types(i)
                Case GetType(Long) : w.Write(New Byte() {&H26, 8})
                Case GetType(Double) : w.Write(New Byte() {&H6D, 8})
                ' Decimals are always declared with precision 38 and the largest scale seen in the
                ' column, not with the column's declared precision and scale as SQL Server would
                ' send them.
                Case GetType(Decimal) : w.Write(New Byte() {&H6A, 17, 38, CByte(scales(i))})
                Case GetType(DateTime) : w.Write(New Byte() {&H6F, 8})
                Case GetType(Boolean) : w.Write(New Byte() {&H68, 1})
                Case GetType(Byte()) : w.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else
                    w.Write(New Byte() {&HE7, &HFF, &HFF})
                    w.Write(Collation)
            End Select
            WriteBVarChar(rd.GetName(i))
        Next

        For Each values As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To values.Length - 1
                WriteColumnValue(types(i), scales(i), values(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Function ColumnType(ByVal value As Object) As Type
        If TypeOf value Is Double OrElse TypeOf value Is Single Then Return GetType(Double)
        If TypeOf value Is Long OrElse TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then Return GetType(Long)
        If TypeOf value Is Decimal OrElse TypeOf value Is DateTime OrElse TypeOf value Is Boolean OrElse TypeOf value Is Byte() Then Return value.GetType()
        Return GetType(String)
    End Function

    Private Sub WriteColumnValue(ByVal type As Type, ByVal scale As Integer, ByVal value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse value Is DBNull.Value
        If type Is GetType(String) OrElse type Is GetType(Byte()) Then
            If isNull Then
                w.Write(&HFFFFFFFFFFFFFFFFUL)
                Return
            End If
            Dim bytes As Byte() = If(type Is GetType(String), Encoding.Unicode.GetBytes(Convert.ToString(value)), CType(value, Byte()))
            w.Write(CULng(bytes.Length))
            If bytes.Length > 0 Then
                w.Write(bytes.Length)
                w.Write(bytes)
            End If
            w.Write(0)
        ElseIf isNull Then
            w.Write(CByte(0))
        ElseIf type Is GetType(Long) Then
            w.Write(CByte(8))
            w.Write(Convert.ToInt64(value))
        ElseIf type Is GetType(Double) Then
            w.Write(CByte(8))
            w.Write(Convert.ToDouble(value))
        ElseIf type Is GetType(Boolean) Then
            w.Write(CByte(1))
            w.Write(Convert.ToBoolean(value))
        ElseIf type Is GetType(DateTime) Then
            Dim d As DateTime = Convert.ToDateTime(value)
            w.Write(CByte(8))
            w.Write((d.Date - BaseDate).Days)
            w.Write(CUInt(Math.Round((d - d.Date).TotalMilliseconds * 3 / 10)))
        Else
            Dim d As Decimal = Convert.ToDecimal(value)
            Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, scale))))
            w.Write(CByte(17))
            w.Write(CByte(If(d < 0, 0, 1)))
            w.Write(bits(0))
            w.Write(bits(1))
            w.Write(bits(2))
            w.Write(0)
        End If
    End Sub
#End Region

#Region "Tokens"
    Private Sub WriteBVarChar(ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub WriteEnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
        w.Write(type)
        WriteBVarChar(newValue)
        WriteBVarChar(oldValue)
    End Sub

    Private Sub WriteEnvChangeBytes(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(CByte(newValue.Length))
        w.Write(newValue)
        w.Write(CByte(oldValue.Length))
        w.Write(oldValue)
    End Sub

    Private Sub WriteDone(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Private Sub WriteError(ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        Dim server As String = "SqlServerStub"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(server)
        w.Write(CByte(0))
        w.Write(1)
    End Sub
#End Region

End Class
