' STAND-IN for the Windows service manager (System.ServiceProcess), which does not exist on Linux:
' Mono's ServiceController.GetServices() and .Status throw NotImplementedException there.
' It knows only the SQL Server services. It asks the SQL Server Browser on UDP 1434 of this machine
' (the SQL Server stand-in in stubs/SqlServer answers there) for the instances it serves; each one
' is a Running service named MSSQLSERVER (default instance) or MSSQL$<INSTANCE>. With no answer
' there are no services.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController

        ' Sunucu tarayıcısının adresi; yalnızca bu makine sorulur
        Private Const BrowserPort As Integer = 1434

        Public ReadOnly Property ServiceName As String

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        ''' <summary>Running while the browser lists the instance; a service it does not list does not exist.</summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Not SqlServiceNames().Contains(ServiceName, StringComparer.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException($"Service {ServiceName} was not found on computer '.'.")
                End If
                Return ServiceControllerStatus.Running
            End Get
        End Property

        Public Shared Function GetServices() As ServiceController()
            Return SqlServiceNames().Select(Function(n) New ServiceController(n)).ToArray()
        End Function

        ' CLNT_UCAST_EX (0x03) asks for every instance; the answer is 0x05, a 16-bit length and
        ' "ServerName;H;InstanceName;I;IsClustered;No;Version;V;tcp;P;;" once per instance.
        Private Shared Function SqlServiceNames() As List(Of String)
            Dim names As New List(Of String)
            Try
                Using udp As New UdpClient(AddressFamily.InterNetwork)
                    udp.Client.ReceiveTimeout = 1000
                    udp.Send({3}, 1, New IPEndPoint(IPAddress.Loopback, BrowserPort))
                    Dim from As New IPEndPoint(IPAddress.Any, 0)
                    Dim answer = udp.Receive(from)
                    If answer.Length < 3 OrElse answer(0) <> 5 Then Return names
                    Dim parts = Encoding.ASCII.GetString(answer, 3, answer.Length - 3).Split(";"c)
                    For i = 0 To parts.Length - 2
                        If parts(i).Equals("InstanceName", StringComparison.OrdinalIgnoreCase) Then
                            Dim instance = parts(i + 1)
                            names.Add(If(instance.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase), "MSSQLSERVER", "MSSQL$" & instance))
                        End If
                    Next
                End Using
            Catch ex As SocketException
                ' Tarayıcı yanıt vermedi: servis yok
            End Try
            Return names
        End Function

    End Class

End Namespace
