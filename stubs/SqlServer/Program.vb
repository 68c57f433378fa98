' STAND-IN for SQL Server Express (instance SQLEXPRESS), which cannot be had on Linux.
' It serves what ValtaTra's System.Data.SqlClient sends, and no more:
'  - the SQL Server Browser on UDP 1434 (instance lookup and instance list);
'  - TDS on TCP: PRELOGIN without encryption, LOGIN7 with Windows authentication only
'    (NTLM through SPNEGO, checked by the GSSAPI of this machine against NTLM_USER_FILE),
'    SQL batches and sp_executesql calls (Session.vb);
'  - the T-SQL statements the program writes, run on one SQLite file per database (Engine.vb).
' Arguments: --port 1433 --instance SQLEXPRESS --data <folder for the database files>.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim port = 1433
        Dim instance = "SQLEXPRESS"
        Dim dataFolder = Path.Combine(Environment.CurrentDirectory, "sqldata")
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = Integer.Parse(args(i + 1))
                Case "--instance" : instance = args(i + 1)
                Case "--data" : dataFolder = Path.GetFullPath(args(i + 1))
            End Select
        Next

        Dim store As New DataStore(dataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim browser As New Thread(Sub() RunBrowser(instance, port)) With {.IsBackground = True}
        browser.Start()
        Console.WriteLine($"SQL Server stand-in: {instance} on 127.0.0.1:{port}, data in {dataFolder}")

        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Call New Session(client, store).Run()) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ' SQL Server Resolution Protocol: 0x04 + instance name asks for one instance,
    ' 0x02 / 0x03 ask for all of them; the answer is 0x05, a 16-bit length and the text.
    Private Sub RunBrowser(instance As String, port As Integer)
        Dim text = $"ServerName;{Environment.MachineName};InstanceName;{instance};IsClustered;No;Version;16.0.1000.6;tcp;{port};;"
        Dim body = Encoding.ASCII.GetBytes(text)
        Dim answer = New Byte() {5, CByte(body.Length And &HFF), CByte(body.Length >> 8)}.Concat(body).ToArray()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
            Do
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim request As Byte()
                Try
                    request = udp.Receive(from)
                Catch ex As SocketException
                    Continue Do
                End Try
                If request.Length = 0 Then Continue Do
                Dim asked = If(request(0) = 4, Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0)), Nothing)
                If request(0) = 2 OrElse request(0) = 3 OrElse
                   (asked IsNot Nothing AndAlso asked.Equals(instance, StringComparison.OrdinalIgnoreCase)) Then
                    udp.Send(answer, answer.Length, from)
                End If
            Loop
        End Using
    End Sub

End Module
