''' <summary>
''' One client connection of the SQL Server stand-in: reads TDS requests (PRELOGIN, LOGIN7, SQL
''' batch, RPC to sp_executesql, transaction manager) and answers them with TDS tokens.
''' </summary>
Friend Class Session

    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private ReadOnly ms As New MemoryStream
    Private ReadOnly w As New BinaryWriter(ms)
    Private cn As SqliteConnection
    Private database As String
    ' The open transaction's descriptor, 0 when none is open.
    Private transaction As Long
    Private lastTransaction As Long

    Public Sub New(ByVal client As TcpClient)
        Me.client = client
        net = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type, status As Byte
                Dim msg = Receive(type, status)
                If msg Is Nothing Then Exit Do
                ' A pooled connection's reuse: drop what its last user left open.
                If (status And 8) <> 0 AndAlso transaction <> 0 Then Transact("ROLLBACK", 0)
                Dim r As New BinaryReader(New MemoryStream(msg))
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION 13.0, ENCRYPTION not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 13, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        Login(msg)
                    Case &H1 ' SQL batch
                        SkipHeaders(r)
                        Execute(Encoding.Unicode.GetString(msg, CInt(r.BaseStream.Position), msg.Length - CInt(r.BaseStream.Position)), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False, New List(Of String))
                    Case &H3
                        Rpc(r)
                    Case &HE
                        TransactionRequest(r)
                    Case &H6 ' attention
                        ' Each request runs to completion before the next is read, so nothing is
                        ' cancelled and only the acknowledgement goes back. SQL Server stops the
                        ' running batch.
                        Done(&HFD, &H20, 0, 0)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            If cn IsNot Nothing Then cn.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function Receive(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim header = ReadExact(8)
            If header Is Nothing Then Return Nothing
            If body.Length = 0 Then
                type = header(0)
                status = header(1)
            End If
            Dim data = ReadExact(header(2) * 256 + header(3) - 8)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = net.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends what was written as a reply message, in packets of at most 4096 bytes.</summary>
    Private Sub Send()
        Dim data = ms.ToArray()
        Dim offset = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - offset)
            Dim last = offset + n = data.Length
            ' Packets stay at 4096 bytes whatever size the login asked for, and no packet-size
            ' change is announced. SQL Server answers in the negotiated size.
            net.Write(New Byte() {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}, 0, 8)
            net.Write(data, offset, n)
            offset += n
            id += 1
        Loop Until offset = data.Length
        ms.SetLength(0)
    End Sub

    Private Sub Login(ByVal msg() As Byte)
        ' Only the database name is read from LOGIN7. User name and password are never checked,
        ' unlike SQL Server, so any login succeeds.
        database = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        cn = Server.Open(database)
        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' ENVCHANGE: SQL collation
        Const Name = "SQL Server stand-in"
        w.Write(CByte(&HAD))
        w.Write(CShort(1 + 4 + 1 + Name.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarChar(Name)
        w.Write(New Byte() {13, 0, 0, 0})
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(ByVal r As BinaryReader)
        SkipHeaders(r)
        Dim nameLength = r.ReadUInt16()
        ' Only sp_executesql (procedure id 10) comes here.
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2))
        r.ReadUInt16()
        Dim sql As String = Nothing
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim outputs As New List(Of String)
        Dim index = 0
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim status = r.ReadByte()
            Dim value = ReadValue(r)
            ' The parameter at index 1, the declaration list, is skipped, so types come only from
            ' how values were sent. The procedure name goes unchecked too, whereas SQL Server runs
            ' the procedure the RPC names.
            If index = 0 Then
                sql = value
            ElseIf index > 1 Then
                args(name) = value
                If (status And 1) <> 0 Then outputs.Add(name)
            End If
            index += 1
        End While
        Execute(sql, args, True, outputs)
    End Sub

    ''' <summary>A parameter value as SQLite stores it.</summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type = r.ReadByte()
        If type = &HE7 Then
            Dim max = r.ReadUInt16()
            r.ReadBytes(5)
            If max <> &HFFFF Then
                Dim n = r.ReadUInt16()
                Return If(n = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(n)))
            End If
            If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
            Dim text As New MemoryStream
            Do
                Dim chunk = r.ReadInt32()
                If chunk = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
                text.Write(r.ReadBytes(chunk), 0, chunk)
            Loop
        End If
        r.ReadByte()
        Dim b = r.ReadBytes(r.ReadByte())
        If b.Length = 0 Then Return DBNull.Value
        Select Case type
            Case &H26 ' INTN
                Select Case b.Length
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H6D ' FLTN
                Return If(b.Length = 8, BitConverter.ToDouble(b, 0), BitConverter.ToSingle(b, 0))
            Case &H68 ' BITN
                Return If(b(0) <> 0, 1L, 0L)
            Case &H24 ' GUIDN
                Return New Guid(b).ToString().ToUpperInvariant()
            Case &H6F ' DATETIMN: days since 1900-01-01, 1/300 s since midnight
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3)).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Select
        Throw New NotSupportedException("parameter type " & type)
    End Function

    ''' <summary>
    ''' Runs a batch (DONE for each statement) or an RPC (DONEINPROC for each statement, then
    ''' RETURNSTATUS, RETURNVALUE for each output parameter, and DONEPROC). An error becomes an ERROR
    ''' token and a final DONE or DONEPROC with the error bit.
    ''' </summary>
    Private Sub Execute(ByVal sql As String, ByVal args As Dictionary(Of String, Object), ByVal rpc As Boolean, ByVal outputs As List(Of String))
        Dim results As List(Of Server.Result)
        Try
            SyncLock Server.Gate
                results = Server.Run(cn, database, sql, args)
            End SyncLock
        Catch ex As Exception
            Dim message = ex.Message.Replace(vbCr, " ").Replace(vbLf, " ")
            w.Write(CByte(&HAA))
            w.Write(CShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 0 + 1 + 4))
            ' Every failure goes out with the fixed number 50000 and the .NET exception's message.
            ' SQL Server sends the number of the particular error.
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CShort(message.Length))
            w.Write(Encoding.Unicode.GetBytes(message))
            w.Write(New Byte() {0, 0})
            w.Write(1)
            Done(If(rpc, &HFE, &HFD), 2, 0, 0)
            Return
        End Try
        For i = 0 To results.Count - 1
            Dim res = results(i)
            If res.Columns IsNot Nothing Then WriteResult(res)
            Done(If(rpc, &HFF, &HFD), If(res.Command <> 0, &H10, 0) Or If(rpc OrElse i < results.Count - 1, 1, 0), res.Command, res.Count)
        Next
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            For i = 0 To outputs.Count - 1 ' the procedure's return value: 0
                ' Each output parameter comes back as an int 0, whatever its type or what the
                ' statements set it to. SQL Server returns its final value.
                w.Write(CByte(&HAC))
                w.Write(CShort(i))
                BVarChar(outputs(i))
                w.Write(New Byte() {1, 0, 0, 0, 0, 1, 0, &H26, 4, 4})
                w.Write(0)
            Next
            Done(&HFE, 0, 0, 0)
        ElseIf results.Count = 0 Then
            Done(&HFD, 0, 0, 0)
        End If
    End Sub

    Private Sub WriteResult(ByVal res As Server.Result)
        w.Write(CByte(&H81))
        w.Write(CShort(res.Columns.Count))
        For Each c In res.Columns
            w.Write(New Byte() {0, 0, 0, 0, 1, 0})
            Select Case c.Kind
                Case "I"c : w.Write(New Byte() {&H26, 4})
                Case "L"c : w.Write(New Byte() {&H26, 8})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "B"c : w.Write(New Byte() {&H68, 1})
                Case "G"c : w.Write(New Byte() {&H24, 16})
                Case "D"c : w.Write(New Byte() {&H6F, 8})
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34}) ' nvarchar(max)
            End Select
            BVarChar(c.Name)
        Next
        For Each row In res.Rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                WriteValue(res.Columns(i).Kind, row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(ByVal kind As Char, ByVal v As Object)
        If IsDBNull(v) OrElse v Is Nothing Then
            If kind = "S"c Then w.Write(-1L) Else w.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case "I"c : w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
            Case "L"c : w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
            Case "F"c : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
            Case "B"c : w.Write(CByte(1)) : w.Write(Convert.ToBoolean(v))
            Case "G"c : w.Write(CByte(16)) : w.Write(If(TypeOf v Is Guid, CType(v, Guid), New Guid(v.ToString())).ToByteArray())
            Case "D"c
                Dim d As DateTime = If(TypeOf v Is DateTime, v, DateTime.Parse(v.ToString(), CultureInfo.InvariantCulture))
                w.Write(CByte(8))
                w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else ' PLP: total length, one chunk, terminator
                Dim b = Encoding.Unicode.GetBytes(v.ToString())
                w.Write(CLng(b.Length))
                If b.Length > 0 Then
                    w.Write(b.Length)
                    w.Write(b)
                End If
                w.Write(0)
        End Select
    End Sub

    Private Sub TransactionRequest(ByVal r As BinaryReader)
        SkipHeaders(r)
        ' Only the request type is read. The isolation level in a begin request is ignored, which
        ' SQL Server would apply.
        Select Case r.ReadUInt16()
            Case 5 ' begin
                lastTransaction += 1
                Transact("BEGIN", lastTransaction)
                w.Write(New Byte() {&HE3, 11, 0, 8, 8})
                w.Write(transaction)
                w.Write(CByte(0))
            Case 7 ' commit
                w.Write(New Byte() {&HE3, 11, 0, 9, 0, 8})
                w.Write(transaction)
                Transact("COMMIT", 0)
            Case 8 ' rollback
                w.Write(New Byte() {&HE3, 11, 0, 10, 0, 8})
                w.Write(transaction)
                Transact("ROLLBACK", 0)
        End Select
        Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>Runs BEGIN, COMMIT or ROLLBACK; descriptor is the open transaction's afterwards, 0 for none.</summary>
    Private Sub Transact(ByVal sql As String, ByVal descriptor As Long)
        transaction = descriptor
        SyncLock Server.Gate
            Using cmd As New SqliteCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    Private Shared Sub SkipHeaders(ByVal r As BinaryReader)
        Dim length = r.ReadInt32()
        r.BaseStream.Position += length - 4
    End Sub

    Private Sub Done(ByVal token As Byte, ByVal status As Short, ByVal command As Short, ByVal count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

    Private Sub BVarChar(ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

End Class
