Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports Rendatro.Communication.Common
Imports Xunit

''' <summary>Ethernet client, serial client, listening and keep connected.</summary>
Public Class ConnectionTests

    <Fact>
    Public Sub EthernetClientSendsAndGetsTheAnswerThroughTheEncoder()
        ' The device is a loopback listener that echoes every byte back, so whatever is sent
        ' should come back as received data.
        Dim conn As New Connection(StartEchoDevice())
        conn.RegisterEncoder(StreamEncoder.Empty)
        Dim states As New List(Of ConnectionState)
        Dim sent As String = "", received As String = ""
        AddHandler conn.StateChanged, Sub(s, state) states.Add(state)
        AddHandler conn.SendEvent, Sub(b) sent &= Text(b)
        AddHandler conn.ReceivedEvent, Sub(b) received &= Text(b)
        Assert.True(conn.Connect())
        Assert.True(conn.IsConnected)
        conn.Send(Bytes("ping"))
        ' This is checked without waiting, so SendEvent has already fired by the time Send
        ' returns. Received data arrives later, which is why it is polled.
        Assert.Equal("ping", sent)
        Assert.True(WaitFor(Function() received = "ping"))
        conn.Disconnect()
        ' A full connect-and-disconnect cycle raises exactly these three states in this order,
        ' with nothing in between.
        Assert.Equal({ConnectionState.Connecting, ConnectionState.Connected, ConnectionState.Disconnected}, states)
    End Sub

    <Fact>
    Public Sub ConnectFailsOnARefusedPortAndAnInvalidString()
        ' Starting and then stopping a listener gives a loopback port that is known to refuse
        ' connections.
        Dim listener As TcpListener = NewListener()
        Dim port As Integer = PortOf(listener)
        listener.Stop()
        ' The two cases are a refused port and a port field that is not a number. Each must raise
        ' Exception once and end up Disconnected.
        For Each connectionString In {"Ethernet;127.0.0.1;" & port, "Ethernet;127.0.0.1;x"}
            Dim conn As New Connection(connectionString)
            Dim errors As New List(Of Exception)
            ' Starting from Connected means that passing the check below proves a Disconnected
            ' state change was actually raised.
            Dim last As ConnectionState = ConnectionState.Connected
            AddHandler conn.Exception, Sub(s, ex) errors.Add(ex)
            AddHandler conn.StateChanged, Sub(s, state) last = state
            Assert.False(conn.Connect())
            Assert.Single(errors)
            Assert.Equal(ConnectionState.Disconnected, last)
            Assert.False(conn.IsConnected)
        Next
    End Sub

    <Fact>
    Public Sub SerialClientTalksOverAPseudoTerminal()
        Dim device As String = Path.Combine(Path.GetTempPath(), "rendatro-tty-" & Guid.NewGuid.ToString("N"))
        ' The stub script is found by climbing five directories up from the test output folder.
        Dim stub As String = Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/echo-device.sh")
        Using socat As Process = Process.Start("bash", stub & " serial " & device)
            Try
                ' The script creates the pseudo-terminal at the given path, and the test waits for
                ' it before opening it as a serial port.
                Assert.True(WaitFor(Function() File.Exists(device)))
                Dim conn As New Connection("Serial;" & device & ";BR_9600;None;DB_8;One;None")
                Dim received As String = ""
                AddHandler conn.ReceivedEvent, Sub(b) received &= Text(b)
                Assert.True(conn.Connect())
                conn.Send(Bytes("serial"))
                Assert.True(WaitFor(Function() received = "serial"))
                conn.Disconnect()
                Assert.False(conn.IsConnected)
            Finally
                ' Killed in Finally so the stub process never outlives the test, even when an
                ' assertion fails.
                socat.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ListeningRefusesOrTakesClientsAndGoesOnListening()
        ' The integer constructor makes a listening connection. Port 0 lets the system pick a free
        ' port, and Port then reports the real one.
        Dim conn As New Connection(0)
        Dim listening As New List(Of Boolean)
        Dim refuse As Boolean = True
        Dim received As String = ""
        AddHandler conn.ListeningState, Sub(s, active, port) listening.Add(active)
        ' Setting the ByRef flag to True makes the connection drop the socket it just accepted.
        ' The closure reads refuse when each client arrives.
        AddHandler conn.ListeningConnection, Sub(s As IConnectionManager, socket As Socket, ByRef disconnect As Boolean) disconnect = refuse
        AddHandler conn.ReceivedEvent, Sub(b) received &= Text(b)
        Assert.True(conn.Connect())
        Using refused As New TcpClient("127.0.0.1", conn.Port)
            refused.GetStream.ReadTimeout = 10000
            ' A read returning 0 bytes means the refused socket was closed from the connection's
            ' side.
            Assert.Equal(0, refused.GetStream.Read(New Byte(0) {}, 0, 1))
        End Using
        Assert.False(conn.IsConnected)
        refuse = False
        Using client As New TcpClient("127.0.0.1", conn.Port)
            Assert.True(WaitFor(Function() conn.IsConnected))
            Assert.True(conn.IsCreatedByListener)
            client.GetStream.Write(Bytes("up"))
            Assert.True(WaitFor(Function() received = "up"))
            conn.Send(Bytes("down"))
            Assert.Equal("down", Text(ReadBytes(client, 4)))
        End Using
        ' When the accepted client leaves, the connection drops to disconnected but keeps
        ' listening, as the next client shows.
        Assert.True(WaitFor(Function() Not conn.IsConnected))
        Using client As New TcpClient("127.0.0.1", conn.Port)
            Assert.True(WaitFor(Function() conn.IsConnected))
        End Using
        conn.Stop()
        ' ListeningState fires only when listening starts and stops, not when clients come and go.
        Assert.Equal({True, False}, listening)
        ' A connection built from an Ethernet client string cannot start listening.
        Assert.False(New Connection("Ethernet;127.0.0.1;1").Start(0))
    End Sub

    <Fact>
    Public Sub KeepConnectedConnectsAgainUntilDisconnect()
        Dim listener As TcpListener = NewListener()
        Dim conn As New Connection("Ethernet;127.0.0.1;" & PortOf(listener))
        conn.KeepConnected = True
        Assert.True(conn.Connect())
        ' The first accepted socket is closed at once, so KeepConnected must dial in again for the
        ' second accept to succeed.
        listener.AcceptTcpClient().Close()
        Dim again As Task(Of TcpClient) = listener.AcceptTcpClientAsync()
        Assert.True(again.Wait(10000))
        Assert.True(WaitFor(Function() conn.IsConnected))
        conn.Disconnect()
        ' The pause gives any reconnect attempt time to show up. No pending connection afterwards
        ' means Disconnect ended the retrying.
        Threading.Thread.Sleep(1500)
        Assert.False(listener.Pending)
        Assert.False(conn.IsConnected)
        listener.Stop()
    End Sub

End Class
