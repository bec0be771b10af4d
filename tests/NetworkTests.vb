Imports System.Net
Imports System.Net.Sockets
Imports AlviRio.XProtocol

''' <summary>
''' The network license through License and Connect2Server, against servers on 127.0.0.1 only.
''' </summary>
Public Class NetworkTests
    Inherits Host
    Implements IDisposable

    ''' <summary>
    ''' Texts raised by License.networkLicenseChanged, which the tests read while WaitFor polls; the
    ''' handler locks the list while it adds to it.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        ' The event is Shared, so each test instance adds its handler here and removes it in
        ' Dispose, which keeps other tests' texts out of this list.
        AddHandler License.networkLicenseChanged, AddressOf OnNetworkLicenseChanged
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler License.networkLicenseChanged, AddressOf OnNetworkLicenseChanged
    End Sub

    Private Sub OnNetworkLicenseChanged(ByVal msg As String)
        SyncLock messages
            messages.Add(msg)
        End SyncLock
    End Sub

    ''' <summary>Points the server setting at this machine, as the network tab does.</summary>
    Private Function NetworkApp(ByVal code As String, ByVal port As String) As License
        Connect2Server.ServerAddress = "127.0.0.1"
        Connect2Server.PortNumber = port
        ' The Connect2Server settings are shared, so an open messenger from an earlier test is
        ' disconnected before this address and port apply.
        If Connect2Server.mMessenger IsNot Nothing Then Connect2Server.mMessenger.Disconnect()
        Dim lic As License = License.NewLicense(NewApp(code), Password)
        ' With this key, the Licensed calls in these tests go to the server.
        lic.ActivationKey = "Network License"
        Return lic
    End Function

    <Fact>
    Public Sub ServerRefusesTheRequest()
        Dim server As TcpListener = LicenseServer.Listen(56750)
        Try
            Dim lic As License = NetworkApp("NET", "56750")
            ' Licensed returns "True" at once, but the server's refusal comes later, so the status
            ' is polled for up to 5 seconds.
            Assert.Equal("True", lic.Licensed())
            Assert.True(WaitFor(Function() lic.NetworkStatus = License.ServerStatus.NoLicense, 5))
            Assert.Equal("No license found on server.", lic.NetworkStatus2Text())
            ' The event text is the product name, a colon and the status text.
            Assert.Contains("NET App: No license found on server.", messages)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RequestsQueuedWhileTheServerIsDownAreAllSent()
        Dim first As License = NetworkApp("NETA", "56750")
        Dim second As License = NetworkApp("NETB", "56750")
        Connect2Server.Check(first)
        Connect2Server.Check(second)
        ' With nothing on 56750, both requests wait while the messenger drops its TcpClient. After
        ' the server starts, one Check for first also brings the refusal for second.
        Assert.True(WaitFor(Function() Connect2Server.mMessenger.TcpClient Is Nothing, 5))
        Dim server As TcpListener = LicenseServer.Listen(56750)
        Try
            Connect2Server.Check(first)
            Assert.True(WaitFor(Function() second.NetworkStatus = License.ServerStatus.NoLicense, 5))
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub NoServerListening()
        Dim lic As License = NetworkApp("NOSRV", "56749")
        Assert.Equal("True", lic.Licensed())
        ' NoServer is already set when Licensed returns, because nothing listens on 56749.
        Assert.True(Connect2Server.mMessenger.NoServer)
        Assert.Equal("No license. No Server.", lic.NetworkStatus2Text())
    End Sub

    <Fact>
    Public Sub PortSearchFindsTheServer()
        Dim server As TcpListener = LicenseServer.Listen(56750)
        Try
            Dim lic As License = NetworkApp("PORT", "56701")
            Dim found As Boolean
            ' The first request may fail before the connecting splash opens; Send Request again.
            For attempt As Integer = 1 To 3
                lic.Licensed(True, False, True)
                ' The search starts at 56701 and must store 56750, where the server listens.
                found = WaitFor(Function() Connect2Server.PortNumber = "56750", 6)
                If found Then Exit For
            Next
            Assert.True(found)
            Assert.True(WaitFor(Function() lic.NetworkStatus = License.ServerStatus.NoLicense, 5))
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ServerOrdersAReturnOfAllLicensesAndANewPort()
        ' A bare listener lets the test write the server orders itself instead of using the
        ' refusing server.
        Dim server As New TcpListener(IPAddress.Loopback, 56745)
        server.Start()
        Try
            Dim lic As License = NetworkApp("ORDER", "56745")
            ' Starting from NoLicense shows the change to NoOldLicense after the orders.
            lic.Status = License.ServerStatus.NoLicense
            Connect2Server.Check(lic)
            Using client As TcpClient = server.AcceptTcpClient()
                For Each order As String In {"82354SDKIHE09235se340965", "New Port: 50"}
                    ' Encrypting with Nothing sends key 0 and an empty key text.
                    Dim bytes() As Byte = XMessage.Encrypt(order, Nothing).ToByteArray()
                    client.GetStream().Write(bytes, 0, bytes.Length)
                Next
                Assert.True(WaitFor(Function() messages.Count = 2, 5))
                ' Both orders raise the same returned text. After them the port reads 56750, the
                ' status is NoOldLicense, and the messenger disconnects.
                Assert.All(messages, Sub(msg) Assert.Equal("All licenses returned to server.", msg))
                Assert.Equal("56750", Connect2Server.PortNumber)
                Assert.Equal(License.ServerStatus.NoOldLicense, lic.NetworkStatus)
                Assert.True(WaitFor(Function() Connect2Server.mMessenger.Connected = False, 5))
            End Using
        Finally
            server.Stop()
        End Try
    End Sub
End Class
