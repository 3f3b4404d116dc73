' Stand-in for SQL Server (the real product can't be had here): one client connection speaking TDS.

Public Class TdsConnection
    ''' <summary>
    ''' Error tokens always carry this fixed server name, where SQL Server reports the name of its
    ''' own instance.
    ''' </summary>
    Private Const ServerName As String = "localhost"

    Private Class TdsMessage
        Public Type As Byte
        Public Status As Byte
        Public Data As Byte()
    End Class

    Private Class RpcCall
        Public Name As String
        Public Values As New List(Of QueryParameter)
    End Class

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _engine As Engine
    Private ReadOnly _spid As Integer
    Private ReadOnly _queue As New Concurrent.BlockingCollection(Of TdsMessage)()
    Private ReadOnly _sync As New Object()
    Private _session As Session
    Private _packetSize As Integer = 4096
    Private _transactionCount As Integer
    Private _transactionId As Byte() = {}
    Private _busy As Boolean
    Private _attention As Boolean

    Public Sub New(client As TcpClient, engine As Engine, spid As Integer)
        _client = client
        _client.NoDelay = True
        _stream = client.GetStream()
        _engine = engine
        _spid = spid
    End Sub

    ' Reads packets on the calling thread; a worker thread answers the requests in order.
    Public Sub Run()
        Dim worker As New Thread(AddressOf Work) With {.IsBackground = True}
        worker.Start()
        Try
            ReadLoop()
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidDataException
        Finally
            _queue.CompleteAdding()
            SyncLock _sync
                If _busy Then TryCancel()
            End SyncLock
            worker.Join()
            Try
                _session?.Dispose()
            Catch ex As Exception
                Console.Error.WriteLine("Session close: " & ex.Message)
            End Try
            _client.Close()
        End Try
    End Sub

    Private Sub ReadLoop()
        Dim header(7) As Byte
        Dim message As MemoryStream = Nothing
        Dim messageType As Byte = 0, messageStatus As Byte = 0
        Do
            If Not ReadExact(header, 8, True) Then Return
            Dim length = header(2) * 256 + header(3)
            If length < 8 Then Throw New InvalidDataException("Bad TDS packet length.")
            Dim payload(length - 9) As Byte
            ReadExact(payload, length - 8, False)
            If header(0) = 6 Then
                message = Nothing
                SyncLock _sync
                    _attention = True
                    If _busy Then TryCancel()
                End SyncLock
                _queue.Add(New TdsMessage With {.Type = 6, .Data = {}})
                Continue Do
            End If
            If message Is Nothing Then
                message = New MemoryStream()
                messageType = header(0)
                messageStatus = header(1)
            End If
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then
                ' Status 0x02: the client dropped the message it was sending.
                If (header(1) And 2) = 0 Then _queue.Add(New TdsMessage With {.Type = messageType, .Status = messageStatus, .Data = message.ToArray()})
                message = Nothing
            End If
        Loop
    End Sub

    Private Function ReadExact(buffer As Byte(), count As Integer, allowEnd As Boolean) As Boolean
        Dim done = 0
        While done < count
            Dim n = _stream.Read(buffer, done, count - done)
            If n = 0 Then
                If allowEnd AndAlso done = 0 Then Return False
                Throw New IOException("Connection closed.")
            End If
            done += n
        End While
        Return True
    End Function

    Private Sub TryCancel()
        Try
            _session?.Cancel()
        Catch ex As Exception
            Console.Error.WriteLine("Cancel: " & ex.Message)
        End Try
    End Sub

    Private Sub Work()
        Try
            For Each msg In _queue.GetConsumingEnumerable()
                Select Case msg.Type
                    Case 18 : Send(PreLoginReply())
                    Case 16 : Send(Login(msg.Data))
                    Case 6
                        Dim w As New TdsWriter()
                        w.Done(&HFD, &H20, 0, 0)
                        SyncLock _sync
                            _attention = False
                        End SyncLock
                        Send(w)
                    Case Else
                        ' A request not yet started when an attention came is dropped; a running one is cancelled and answered.
                        SyncLock _sync
                            If _attention Then Continue For
                            _busy = True
                        End SyncLock
                        Dim reply As TdsWriter
                        Try
                            reply = Handle(msg)
                        Finally
                            SyncLock _sync
                                _busy = False
                            End SyncLock
                        End Try
                        Send(reply)
                End Select
            Next
        Catch ex As Exception
            If Not (TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException) Then Console.Error.WriteLine("Connection: " & ex.ToString())
            _client.Close()
        End Try
    End Sub

    ' Answers one request; any failure becomes an ERROR token.
    Private Function Handle(msg As TdsMessage) As TdsWriter
        Dim w As New TdsWriter()
        Dim wasReset = False
        Try
            If _session Is Nothing Then Throw New EngineException("Not logged in.", 18456)
            If (msg.Status And &H18) <> 0 Then
                _session.Reset()
                wasReset = True
                w.EnvChangeBinary(18, {}, {})
            End If
            Dim r As New TdsReader(msg.Data)
            Select Case msg.Type
                Case 1
                    r.SkipAllHeaders()
                    Dim text = r.ReadUnicode(r.Remaining \ 2)
                    WriteResults(w, _session.ExecuteBatch(text, New List(Of QueryParameter)()), &HFD, True)
                Case 3 : RunRpc(w, r)
                Case 14 : RunTransactionRequest(w, r)
                ' Only SQL batch, RPC and transaction manager requests are answered here. Other
                ' client message types, such as bulk load, which SQL Server accepts, come back as
                ' an error.
                Case Else : Throw New EngineException($"TDS message type {msg.Type} is not supported.")
            End Select
        Catch ex As Exception
            w = New TdsWriter()
            If wasReset Then w.EnvChangeBinary(18, {}, {})
            WriteError(w, ex)
            w.Done(&HFD, 2, 0, 0)
        End Try
        Return w
    End Function

    Private Sub WriteError(w As TdsWriter, ex As Exception)
        Dim ee = TryCast(ex, EngineException)
        If ee Is Nothing Then Console.Error.WriteLine("Request failed: " & ex.ToString())
        w.ErrorToken(If(ee Is Nothing, 50000, ee.Number), ex.Message, ServerName)
    End Sub

    ' Each result: COLMETADATA, ROWs and a DONE with the count; the last DONE of a batch ends the answer.
    Private Sub WriteResults(w As TdsWriter, results As List(Of StatementResult), token As Integer, final As Boolean)
        Dim count = If(results Is Nothing, 0, results.Count)
        Dim ended = False
        For i = 0 To count - 1
            Dim res = results(i)
            Dim more = If(final AndAlso i = count - 1, 0, 1)
            If res.Columns IsNot Nothing AndAlso res.Columns.Count > 0 Then
                w.ColMetadata(res.Columns)
                For Each row In res.Rows
                    w.Row(res.Columns, row)
                Next
                w.Done(token, more Or &H10, &HC1, res.Rows.Count)
                ended = more = 0
            ElseIf res.RowCount >= 0 Then
                w.Done(token, more Or &H10, &HC3, res.RowCount)
                ended = more = 0
            End If
        Next
        If final AndAlso Not ended Then w.Done(token, 0, 0, 0)
    End Sub

    Private Sub RunRpc(w As TdsWriter, r As TdsReader)
        r.SkipAllHeaders()
        Dim calls As New List(Of RpcCall)
        While r.Remaining > 0
            Dim c As New RpcCall()
            Dim nameLength = r.ReadUInt16()
            If nameLength = &HFFFF Then
                Dim procId = r.ReadUInt16()
                ' Only procedure id 10 is mapped to a name. SQL Server also runs the other
                ' numbered system procedures, such as sp_prepare and sp_execute, which here end in
                ' an error from Execute.
                c.Name = If(procId = 10, "sp_executesql", "#" & procId)
            Else
                c.Name = r.ReadUnicode(nameLength)
            End If
            r.ReadUInt16()
            While r.Remaining > 0 AndAlso r.PeekByte() <> &H80 AndAlso r.PeekByte() < &HFE
                Dim p As New QueryParameter With {.Name = r.ReadBVarChar()}
                r.ReadByte()
                p.Value = r.ReadTypedValue(p.TypeName)
                c.Values.Add(p)
            End While
            If r.Remaining > 0 Then r.ReadByte()
            calls.Add(c)
        End While
        For i = 0 To calls.Count - 1
            Dim more = If(i = calls.Count - 1, 0, 1)
            Try
                WriteResults(w, Execute(calls(i)), &HFF, False)
                w.ReturnStatus(0)
                w.Done(&HFE, more, 0, 0)
            Catch ex As Exception
                WriteError(w, ex)
                w.Done(&HFE, more Or 2, 0, 0)
            End Try
        Next
    End Sub

    Private Function Execute(c As RpcCall) As List(Of StatementResult)
        If c.Name.StartsWith("#") Then Throw New EngineException($"RPC procedure id {c.Name.Substring(1)} is not supported.")
        Dim bare = c.Name.Split("."c).Last().Trim("["c, "]"c)
        If Not bare.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Return _session.ExecuteProcedure(c.Name, c.Values)
        If c.Values.Count = 0 Then Throw New EngineException("sp_executesql expects parameter '@statement'.", 214)
        Dim statement = Convert.ToString(c.Values(0).Value)
        Dim declared = ParseDeclarations(If(c.Values.Count > 1, Convert.ToString(c.Values(1).Value), ""))
        Dim values = c.Values.Skip(2).ToList()
        For Each p In values
            Dim typeName As String = Nothing
            If p.Name IsNot Nothing AndAlso declared.TryGetValue(p.Name, typeName) Then p.TypeName = typeName
        Next
        Return _session.ExecuteBatch(statement, values)
    End Function

    ' "@a nvarchar(10),@b decimal(18,4) output" -> name -> declared type.
    Private Shared Function ParseDeclarations(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0
        For i = 0 To text.Length - 1
            If text(i) = "("c Then depth += 1
            If text(i) = ")"c Then depth -= 1
            If text(i) = ","c AndAlso depth = 0 Then
                parts.Add(text.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(text.Substring(start))
        For Each part In parts
            Dim words = part.Trim().Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, 2, StringSplitOptions.RemoveEmptyEntries)
            If words.Length < 2 Then Continue For
            Dim typeName = words(1).Trim()
            For Each suffix In {" output", " out", " readonly"}
                If typeName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then typeName = typeName.Substring(0, typeName.Length - suffix.Length).TrimEnd()
            Next
            result(words(0)) = typeName
        Next
        Return result
    End Function

    Private Sub RunTransactionRequest(w As TdsWriter, r As TdsReader)
        r.SkipAllHeaders()
        Dim kind = r.ReadUInt16()
        Dim name = ""
        Select Case kind
            Case 5
                If r.Remaining > 0 Then r.ReadByte()
                If r.Remaining > 0 Then name = r.ReadBVarChar()
                Begin(w)
            Case 7, 8
                If r.Remaining > 0 Then name = r.ReadBVarChar()
                Dim flags = If(r.Remaining > 0, r.ReadByte(), CByte(0))
                If kind = 8 AndAlso name <> "" Then
                    _session.ExecuteBatch("ROLLBACK TRANSACTION " & QuoteName(name), New List(Of QueryParameter)())
                Else
                    If kind = 7 Then _session.CommitTransaction() Else _session.RollbackTransaction()
                    w.EnvChangeBinary(If(kind = 7, 9, 10), {}, _transactionId)
                    _transactionId = {}
                    If (flags And 1) <> 0 Then Begin(w)
                End If
            Case 9
                If r.Remaining > 0 Then name = r.ReadBVarChar()
                _session.ExecuteBatch("SAVE TRANSACTION " & QuoteName(name), New List(Of QueryParameter)())
            ' Only begin, commit, rollback and save requests are handled. SQL Server also accepts
            ' the distributed-transaction requests of this message type, such as getting the DTC
            ' address or propagating a transaction.
            Case Else
                Throw New EngineException($"Transaction manager request {kind} is not supported.")
        End Select
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Begin(w As TdsWriter)
        _session.BeginTransaction()
        _transactionCount += 1
        _transactionId = BitConverter.GetBytes(CLng(_spid) << 32 Or _transactionCount)
        w.EnvChangeBinary(8, _transactionId, {})
    End Sub

    Private Shared Function QuoteName(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    Private Function PreLoginReply() As TdsWriter
        ' VERSION, ENCRYPTION = not supported, INSTOPT, THREADID (empty), MARS off.
        Dim values = {New Byte() {12, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim w As New TdsWriter()
        Dim offset = values.Length * 5 + 1
        For i = 0 To values.Length - 1
            w.WriteByte(i)
            w.WriteByte(offset >> 8)
            w.WriteByte(offset)
            w.WriteByte(0)
            w.WriteByte(values(i).Length)
            offset += values(i).Length
        Next
        w.WriteByte(&HFF)
        For Each v In values
            w.WriteBytes(v)
        Next
        Return w
    End Function

    Private Function Login(data As Byte()) As TdsWriter
        Dim w As New TdsWriter()
        Try
            Dim version = BitConverter.ToUInt32(data, 4)
            Dim ackVersion = If(version >= &H74000004UI OrElse version < &H72000000UI, &H74000004UI, version)
            Dim requested = BitConverter.ToInt32(data, 8)
            Dim database = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2)
            ' The requested database is reported back without checking that it exists, where SQL
            ' Server fails the login for a database it cannot open.
            If database = "" Then database = "master"
            ' A session is opened without checking the user name or password in the login record,
            ' where SQL Server rejects a bad login with error 18456.
            _session = New Session(_engine)
            Dim size = If(requested <= 0, 4096, Math.Min(Math.Max(requested, 512), 32767))
            w.EnvChange(1, database, "master")
            w.EnvChangeBinary(7, TdsTypes.Collation, {})
            w.EnvChange(2, "us_english", "")
            w.LoginAck(BitConverter.GetBytes(ackVersion).Reverse().ToArray(), "SqlServer stand-in")
            w.EnvChange(4, size.ToString(CultureInfo.InvariantCulture), "4096")
            w.Done(&HFD, 0, 0, 0)
            Send(w)
            _packetSize = size
            Return Nothing
        Catch ex As Exception
            w = New TdsWriter()
            WriteError(w, ex)
            w.Done(&HFD, 2, 0, 0)
            Return w
        End Try
    End Function

    ' Splits a token stream into packets of the negotiated size; the last one carries end-of-message.
    Private Sub Send(w As TdsWriter)
        If w Is Nothing Then Return
        Dim data = w.Stream.GetBuffer()
        Dim total = CInt(w.Stream.Length)
        Dim chunk = _packetSize - 8
        Dim offset = 0
        Dim packetId = 1
        Dim packet(_packetSize - 1) As Byte
        Do
            Dim n = Math.Min(chunk, total - offset)
            Dim last = offset + n >= total
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(4) = CByte((_spid >> 8) And &HFF)
            packet(5) = CByte(_spid And &HFF)
            packet(6) = CByte(packetId And &HFF)
            packet(7) = 0
            Buffer.BlockCopy(data, offset, packet, 8, n)
            _stream.Write(packet, 0, n + 8)
            offset += n
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub
End Class
