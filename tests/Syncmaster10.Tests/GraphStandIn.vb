Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the Graph stand-in once for the whole run, with mailboxes that tests take one by one.
''' </summary>
<SetUpFixture>
Public Class GraphStandIn
    Public Shared BaseUrl As String
    Private Shared used As Integer

    <OneTimeSetUp>
    Public Sub StartServer()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        GraphServer.GraphServer.Start(port, Enumerable.Range(1, 100).Select(Function(i) $"user{i}@example.com"))
        BaseUrl = $"http://127.0.0.1:{port}/v1.0"
    End Sub

    ''' <summary>A mailbox that no other test has used.</summary>
    Public Shared Function NewMailbox() As String
        used += 1
        Return $"user{used}@example.com"
    End Function
End Class
