Imports System.Net.Sockets
Imports Rendatro.Communication.Common
Imports Rendatro.Communication.Service
Imports Rendatro.Communication.Service.Manager
Imports Xunit

''' <summary>Service relay, dispatcher and remote management.</summary>
Public Class ServiceTests

    <Fact>
    Public Sub ServiceConnectionRelaysANetworkClientToTheDevice()
        Dim device As New Connection(StartEchoDevice())
        ' The service takes ID 7, name Arm and version 1.0 from here. The third argument is not
        ' checked.
        device.Device.SetDevice(7, "Arm", "Robot", "1.0")
        ' Nothing is passed as the encoder. The relay still works, and later the remote reports
        ' EmptyEncoder for such a service.
        Dim service As New ServiceConnection(device, Nothing)
        Assert.Equal("Arm", service.Device.Name)
        Assert.Equal("1.0", service.Device.Version)
        Assert.True(device.Connect())
        ' Start(0) listens on a free port, which Port then reports.
        Assert.True(service.Start(0))
        Using client As New TcpClient("127.0.0.1", service.Port)
            ' The bytes go from the client through the service to the echo device and back. Values
            ' 0 and 255 show binary data passes unchanged.
            client.GetStream.Write({0, 59, 200, 255})
            Assert.Equal(New Byte() {0, 59, 200, 255}, ReadBytes(client, 4))
        End Using
    End Sub

    <Fact>
    Public Sub CustomEncodersGetTheirSidesBytes()
        Dim serviceEncoder As StreamEncoder = StreamEncoder.Empty, deviceEncoder As StreamEncoder = StreamEncoder.Empty
        Dim fromService As String = "", fromDevice As String = ""
        AddHandler serviceEncoder.ReceivedEvent, Sub(b) fromService &= Text(b)
        AddHandler deviceEncoder.ReceivedEvent, Sub(b) fromDevice &= Text(b)
        ' The first encoder sees bytes from the network client side, and the second sees bytes
        ' from the device side.
        Dim service As New ServiceConnection(New Connection(StartEchoDevice()), serviceEncoder, deviceEncoder)
        Assert.True(service.DeviceConnection.Connect())
        ' The echo device returns "dev", and those bytes reach only the device-side encoder.
        service.DeviceConnection.Send(Bytes("dev"))
        Assert.True(WaitFor(Function() fromDevice = "dev"))
        Assert.True(service.Start(0))
        Using client As New TcpClient("127.0.0.1", service.Port)
            client.GetStream.Write(Bytes("svc"))
            Assert.True(WaitFor(Function() fromService = "svc"))
        End Using
    End Sub

    <Fact>
    Public Sub DispatcherFindsAndDisconnectsItsConnections()
        Dim device As New Connection("Ethernet;127.0.0.1;1")
        device.Device.SetDevice(7, "Arm", "Robot", "1.0")
        Dim first As New ServiceConnection(device, Nothing), second As New ServiceConnection
        ' A dispatcher on a free port with one service connection and a required username and
        ' password.
        Dim server As New Server(0, {first}, "admin", "secret")
        ' A successful Connect returns the Manager. A second server on the same port gets Nothing
        ' because the port is taken.
        Assert.Same(server.Manager, server.Connect())
        Assert.Null(New Server(server.Port).Connect())
        ' AddConnection returns the service's ConnectionID, which is also the key for the indexer.
        ' An unknown ID such as -1 gives Nothing.
        Assert.Equal(second.ConnectionID, server.AddConnection(second))
        Assert.Same(second, server(second.ConnectionID))
        Assert.Null(server(-1))
        ' The device lookup matches Device.ID, set to 7 above. GetConnectionByID matches the
        ' device connection's own ID, not the service's.
        Assert.Same(first, server.GetConnectionByDeviceID(7))
        Assert.Null(server.GetConnectionByDeviceID(8))
        Assert.Same(second, server.GetConnectionByID(second.DeviceConnection.ConnectionID))
        Assert.Null(server.GetConnectionByID(-1))
        Dim listening As Boolean = False
        AddHandler first.ListeningState, Sub(s, active, port) listening = active
        Assert.True(first.Start(0))
        Using serviceClient As New TcpClient("127.0.0.1", first.Port), managerClient As New TcpClient("127.0.0.1", server.Port)
            Assert.True(WaitFor(Function() first.IsConnected AndAlso server.IsConnected))
            ' Disconnecting the dispatcher also disconnects its services and stops their
            ' listeners, as well as its own.
            server.Disconnect()
            Assert.False(first.IsConnected)
            Assert.False(listening)
            Assert.False(server.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub RemoteClientLogsInAndSwitchesTheDevice()
        Dim device As New Connection(StartEchoDevice())
        device.Device.SetDevice(7, "Arm", "Robot", "1.0")
        Dim service As New ServiceConnection(device, Nothing)
        Assert.True(service.Start(0))
        Dim dispatcher As New Server(0, {service}, "admin", "secret")
        Assert.NotNull(dispatcher.Connect())

        ' A Server built from a connection string acts as a remote client of the dispatcher, and
        ' its Manager raises the events logged below.
        Dim client As New Server("Ethernet;127.0.0.1;" & dispatcher.Port)
        Dim manager As IServerManager = client.Manager
        Dim log As New List(Of String)
        Dim infos() As IConnectionsInfo = Nothing
        Dim local As ServiceConnection = Nothing, remote As IConnection = Nothing
        AddHandler manager.ServerWaitForLogin, Sub() log.Add("wait")
        AddHandler manager.LoginResult, Sub(ok) log.Add("login " & ok)
        AddHandler manager.ConnectionsInfoReady, Sub(i)
                                                     infos = i
                                                     log.Add("infos " & i.Length)
                                                 End Sub
        AddHandler manager.NewConnection, Sub(c, r, e)
                                              local = c
                                              remote = r
                                          End Sub
        AddHandler manager.ServerReady, Sub(count) log.Add("ready " & count)
        AddHandler manager.RemoteStateChanged, Sub(r) log.Add("remote " & r.ConnectionID & " " & r.Connected)
        AddHandler manager.DisposingLocalConnections, Sub() log.Add("disposing")
        Assert.Same(manager, client.Connect())
        Assert.True(WaitFor(Function() log.Contains("wait")))
        ' These calls come before login, and nothing changes: the device stays disconnected and
        ' the log shows infos only after the correct login.
        manager.SetConnectionState(service.ConnectionID, True)
        manager.RefreshConnectionsInfo()
        client.Login.Username = "admin"
        client.Login.Password = "wrong"
        manager.SetLogin()
        ' A wrong password raises LoginResult with False and leaves the device untouched.
        Assert.True(WaitFor(Function() log.Contains("login False")))
        Assert.False(device.IsConnected)
        client.Login.Password = "secret"
        manager.SetLogin()
        Assert.True(WaitFor(Function() log.Contains("ready 1")))
        ' After a good login the order is: the result, then the infos with one entry, then
        ' ServerReady with the same count.
        Assert.Equal({"wait", "login False", "login True", "infos 1", "ready 1"}, log)

        ' Each info describes one service: its device, its listener port, and whether it uses the
        ' device connection.
        Dim info As ServerObjects.VirtualConnectionsInfo = infos(0)
        Dim remoteDevice As ServerObjects.VirtualConnection = info.DeviceConnectionInfo
        Assert.Equal(7, remoteDevice.Device.ID)
        Assert.Equal("Arm", remoteDevice.Device.Name)
        Assert.Equal(service.Port, info.ListenerPort)
        Assert.True(info.UseDeviceConnection)
        Assert.Equal(service.ConnectionID, remote.ConnectionID)
        ' The remote side knows the encoder only by its type's full name.
        Assert.Equal(GetType(EmptyEncoder).FullName, CType(remote.StreamEncoder, ServerObjects.VirtualStreamEncoder).TypeFullName)
        ' The manager keeps the same array it passed to ConnectionsInfoReady.
        Assert.Same(infos, manager.ConnectionsInfo)

        Dim localRemote As New List(Of Boolean)
        AddHandler local.RemoteStateChanged, Sub(r) localRemote.Add(r.Connected)
        ' Switching the remote state on connects the real device on the dispatcher's side, and the
        ' change comes back as RemoteStateChanged.
        manager.SetConnectionState(remote.ConnectionID, True)
        Assert.True(WaitFor(Function() log.Contains("remote " & remote.ConnectionID & " True")))
        Assert.True(device.IsConnected)
        Assert.True(remoteDevice.IsConnected)
        Dim received As String = ""
        AddHandler local.ReceivedEvent, Sub(b) received &= Text(b)
        ' local is the client-side connection that NewConnection handed out. Data sent on it
        ' reaches the echo device through the dispatcher and comes back.
        Assert.True(local.Connect())
        local.Send(Bytes("hello"))
        Assert.True(WaitFor(Function() received = "hello"))
        manager.SetConnectionState(remote.ConnectionID, False)
        Assert.True(WaitFor(Function() log.Contains("remote " & remote.ConnectionID & " False")))
        Assert.False(device.IsConnected)
        ' The local connection also saw the remote state go on and then off.
        Assert.Equal({True, False}, localRemote)

        log.Clear()
        manager.RefreshConnectionsInfo()
        Assert.True(WaitFor(Function() log.Contains("ready 1")))
        ' Refreshing first disposes the local connections and then reports the new infos. That is
        ' why local is no longer connected.
        Assert.Equal({"disposing", "infos 1", "ready 1"}, log)
        Assert.False(local.IsConnected)
        client.Disconnect()
        ' Skipping the first entry, which is the refresh's "disposing", proves that Disconnect
        ' raises DisposingLocalConnections again.
        Assert.Contains("disposing", log.Skip(1))
    End Sub

    <Fact>
    Public Sub MessagesSurviveBeingSplitOrJoined()
        Dim client As New Server("Ethernet;127.0.0.1;1")
        Dim log As New List(Of String)
        AddHandler client.Manager.ServerWaitForLogin, Sub() log.Add("wait")
        AddHandler client.Manager.LoginResult, Sub(ok) log.Add("login " & ok)
        Dim stream As New IO.MemoryStream
        ' Two messages are built, each body made of BinaryWriter strings. A message with "1" leads
        ' to ServerWaitForLogin, and one with "3" and "True" leads to a successful LoginResult.
        For Each fields In {({"1"}), ({"3", "True"})}
            Dim body As New IO.MemoryStream
            Dim writer As New IO.BinaryWriter(body)
            For Each field In fields
                writer.Write(field)
            Next
            ' Each body is framed by its length as a 4-byte Int32.
            stream.Write(BitConverter.GetBytes(CInt(body.Length)))
            stream.Write(body.ToArray)
        Next
        ' The first chunk holds only 2 of the first message's 4 length bytes. The second chunk
        ' carries the rest, joined with the whole second message, and both must still be decoded
        ' in order.
        client.Received(stream.ToArray.Take(2).ToArray)
        client.Received(stream.ToArray.Skip(2).ToArray)
        Assert.Equal({"wait", "login True"}, log)
    End Sub

    <Fact>
    Public Sub DispatcherWithoutPasswordSendsItsInfosAtOnce()
        Dim dispatcher As New Server(0, {New ServiceConnection})
        dispatcher.Connect()
        ' Nothing is given as the client's password. Because the dispatcher has no credentials, it
        ' skips the login wait and sends its infos straight away.
        Dim client As New Server("Ethernet;127.0.0.1;" & dispatcher.Port, "anyone", Nothing)
        Dim log As New List(Of String)
        AddHandler client.Manager.ServerWaitForLogin, Sub() log.Add("wait")
        AddHandler client.Manager.ServerReady, Sub(count) log.Add("ready " & count)
        client.Connect()
        Assert.True(WaitFor(Function() log.Contains("ready 1")))
        ' No "wait" entry means ServerWaitForLogin never fired.
        Assert.Equal({"ready 1"}, log)
    End Sub

End Class
