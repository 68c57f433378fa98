' Part of the SQL Server stand-in: one client connection, from PRELOGIN to its last request.
Imports System.Net.Security
Imports System.Net.Sockets

Friend Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly engine As Engine
    Private packetSize As Integer = 4096
    Private auth As NegotiateAuthentication
    Private loginDatabase As String = "master"

    Public Sub New(client As TcpClient, store As DataStore)
        Me.client = client
        stream = client.GetStream()
        engine = New Engine(store)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim status As Integer
                Dim type As Integer
                Dim body = ReadMessage(type, status)
                If body Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(4, PreLoginAnswer())
                    Case &H10 : Login7(body)
                    Case &H11 : Sspi(body)
                    Case &H1 : Send(4, Batch(Encoding.Unicode.GetString(body, SkipHeaders(body), body.Length - SkipHeaders(body)), Nothing, False))
                    Case &H3 : Send(4, Rpc(body))
                    Case Else ' attention, transaction manager: nothing to do
                        ' Transaction manager requests also get only a DONE here, where SQL Server
                        ' would begin, commit or roll back a transaction.
                        Dim w As New TokenWriter()
                        w.Done(&HFD, If(type = 6, &H20, 0), 0, 0)
                        Send(4, w.ToArray())
                End Select
            Loop
        Catch ex As Exception
            ' the connection ends; the stand-in goes on serving the others
            If Not TypeOf ex Is IOException AndAlso Not TypeOf ex Is ObjectDisposedException Then Console.Error.WriteLine(ex)
        Finally
            engine.Dispose()
            client.Close()
        End Try
    End Sub

    '--- packets -------------------------------------------------------------

    ' A message is one or more packets; the last one has status bit 0x01 (end of message)
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim body As New MemoryStream()
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            status = header(1)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim data = ReadExactly(length - 8)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, data.Length)
            If (status And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    Private Sub Send(type As Integer, data As Byte())
        Dim chunk = packetSize - 8
        Dim offset = 0
        Dim packetId = 1
        Do
            Dim size = Math.Min(chunk, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim header As Byte() = {CByte(type), CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, CByte(packetId And &HFF), 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    ' ALL_HEADERS of batches and RPCs: its total length comes first
    Private Shared Function SkipHeaders(body As Byte()) As Integer
        Return If(body.Length >= 4, BitConverter.ToInt32(body, 0), 0)
    End Function

    '--- login ---------------------------------------------------------------

    ' VERSION 16.0.1000, ENCRYPTION not supported, INSTOPT 0, THREADID, MARS off
    Private Shared Function PreLoginAnswer() As Byte()
        Dim options = {(0, 6), (1, 1), (2, 1), (3, 0), (4, 1)}
        Dim w As New TokenWriter()
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.B(o.Item1) : w.B(offset >> 8) : w.B(offset) : w.B(o.Item2 >> 8) : w.B(o.Item2)
            offset += o.Item2
        Next
        w.B(&HFF)
        w.Bytes({16, 0, &H3, &HE8, 0, 0}) : w.B(2) : w.B(0) : w.B(0)
        Return w.ToArray()
    End Function

    Private Sub Login7(body As Byte())
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(body, 8)))
        Dim optionFlags2 = body(25)
        Dim field = Function(offset As Integer) As String
                        Dim start = BitConverter.ToUInt16(body, offset)
                        Dim length = BitConverter.ToUInt16(body, offset + 2)
                        Return Encoding.Unicode.GetString(body, start, length * 2)
                    End Function
        Dim database = field(68)
        loginDatabase = If(database = "", "master", database)

        ' SQL Server accepts SQL Server logins when mixed mode is on; this stub refuses every
        ' login without the integrated security flag, with error 18456.
        If (optionFlags2 And &H80) = 0 Then
            ' Windows authentication only, as set up by the program's own installer arguments
            LoginFailed(New SqlError(18456, $"Login failed for user '{field(40)}'.", 14))
            Return
        End If
        auth = New NegotiateAuthentication(New NegotiateAuthenticationServerOptions())
        Dim sspiStart = BitConverter.ToUInt16(body, 78)
        Dim sspiLength = BitConverter.ToUInt16(body, 80)
        Authenticate(body.Skip(sspiStart).Take(sspiLength).ToArray())
    End Sub

    Private Sub Sspi(body As Byte())
        If auth Is Nothing Then Return
        Authenticate(body)
    End Sub

    ' Each client blob is answered with an SSPI token until the exchange completes
    Private Sub Authenticate(blob As Byte())
        Dim status As NegotiateAuthenticationStatusCode
        Dim answer = auth.GetOutgoingBlob(Convert.ToBase64String(blob), status)
        If status = NegotiateAuthenticationStatusCode.ContinueNeeded Then
            Dim data = Convert.FromBase64String(answer)
            Dim w As New TokenWriter()
            w.B(&HED) : w.U16(data.Length) : w.Bytes(data)
            Send(4, w.ToArray())
        ElseIf status = NegotiateAuthenticationStatusCode.Completed Then
            Dim user = auth.RemoteIdentity.Name
            auth = Nothing
            Try
                engine.Use(loginDatabase)
            Catch ex As SqlError
                LoginFailed(ex, New SqlError(18456, $"Login failed for user '{user}'.", 14))
                Return
            End Try
            Dim w As New TokenWriter()
            w.EnvChange(1, loginDatabase, "master")
            w.WithLength(&HE3, Sub(e)
                                   e.B(7) : e.B(5) : e.Bytes(TokenWriter.Collation) : e.B(0)
                               End Sub)
            w.EnvChange(4, packetSize.ToString(), "4096")
            w.WithLength(&HAD, Sub(e)
                                   e.B(1) : e.Bytes({&H74, 0, 0, 4})
                                   e.BVarChar("Microsoft SQL Server") : e.Bytes({16, 0, &H3, &HE8})
                               End Sub)
            w.Done(&HFD, 0, 0, 0)
            Send(4, w.ToArray())
        Else
            auth = Nothing
            LoginFailed(New SqlError(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.", 14))
        End If
    End Sub

    Private Sub LoginFailed(ParamArray errors As SqlError())
        Dim w As New TokenWriter()
        For Each e In errors
            w.ErrorToken(e)
        Next
        w.Done(&HFD, 2, 0, 0)
        Send(4, w.ToArray())
        client.Close()
    End Sub

    '--- requests ------------------------------------------------------------

    ' sp_executesql: statement, parameter declarations, then the named parameters
    Private Function Rpc(body As Byte()) As Byte()
        Dim r As New TokenReader(body, SkipHeaders(body))
        Dim nameLength = r.U16()
        Dim procName = If(nameLength = &HFFFF, "sp_executesql", Encoding.Unicode.GetString(r.Take(nameLength * 2)))
        If nameLength = &HFFFF AndAlso r.U16() <> 10 Then procName = "?"
        r.U16()
        Dim statement As String = Nothing
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            ' Only sp_executesql runs here. Any other procedure name, or a procedure ID other than
            ' 10, ends in error 2812, where SQL Server would run the procedure.
            If Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlError(2812, $"Could not find stored procedure '{procName}'.")
            End If
            Dim index = 0
            While Not r.AtEnd
                Dim name = r.BVarChar()
                r.B()
                Dim value = r.TypedValue()
                ' The second parameter, the declaration list, is read and dropped, so parameter
                ' types come from the values themselves, not from the declarations as in SQL
                ' Server.
                If index = 0 Then
                    statement = CStr(value)
                ElseIf index > 1 Then
                    parameters(name) = value
                End If
                index += 1
            End While
        Catch ex As SqlError
            Dim w As New TokenWriter()
            w.ErrorToken(ex)
            w.Done(&HFE, 2, 0, 0)
            Return w.ToArray()
        End Try
        Return Batch(statement, parameters, True)
    End Function

    ' Runs the statements and writes their results; an error ends the batch
    Private Function Batch(sql As String, parameters As Dictionary(Of String, Object), inProc As Boolean) As Byte()
        Dim w As New TokenWriter()
        Dim doneToken = If(inProc, &HFF, &HFD)
        Dim failed = False
        Dim results As New List(Of StatementResult)
        Try
            engine.Execute(sql, parameters, results)
        Catch ex As SqlError
            failed = True
            results.Add(New StatementResult With {.Failure = ex})
        Catch ex As InvalidOperationException When ex.Message.StartsWith("Must add values")
            failed = True
            results.Add(New StatementResult With {.Failure = New SqlError(137, $"Must declare the scalar variable ""{ex.Message.Split(":"c).Last().Trim()}"".", 15)})
        End Try
        For i = 0 To results.Count - 1
            Dim res = results(i)
            Dim more = If(inProc OrElse i < results.Count - 1, 1, 0)
            If res.Failure IsNot Nothing Then
                w.ErrorToken(res.Failure)
                w.Done(doneToken, more Or 2, 0, 0)
                Continue For
            End If
            If res.Columns IsNot Nothing Then
                w.ColMetadata(res.Columns)
                For Each row In res.Rows
                    w.Row(res.Columns, row)
                Next
            End If
            w.Done(doneToken, more Or &H10, res.Command, res.Count)
        Next
        If inProc Then
            w.B(&H79) : w.I32(If(failed, -6, 0))
            w.Done(&HFE, If(failed, 2, 0), &HE0, 0)
        ElseIf results.Count = 0 Then
            w.Done(&HFD, 0, 0, 0)
        End If
        Return w.ToArray()
    End Function

End Class
