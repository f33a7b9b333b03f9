Imports System.IO
Imports System.Text
Imports Rendatro.Communication.Common

Namespace Service.Manager

''' <summary>
''' Manages the virtual connections of a <see cref="Server">Server</see>. It is the Server's encoder:
''' a Server in server mode (the dispatcher) answers a linked client about its ServiceConnections, a
''' Server in client mode is that client. Each message is framed by its length, then its fields.
''' </summary>
Public Class ServerManager
    Inherits StreamEncoder
    Implements IServerManager

#Region " Private vars "
    ''' <summary>
    ''' Each code travels as decimal text in the first field of a frame, for example ConnectionsInfo
    ''' as "4", and HandleMessage parses it back, so both sides must agree on every value.
    ''' </summary>
    Private Enum Message
        WaitForLogin = 1
        Login = 2
        LoginResult = 3
        ConnectionsInfo = 4
        RefreshConnectionsInfo = 5
        SetConnectionState = 6
        RemoteState = 7
    End Enum

    ''' <summary>
    ''' Its Mode decides the role: dispatcher when the Server flag is set, client otherwise.
    ''' </summary>
    Private ReadOnly _server As Server
    ''' <summary>
    ''' Holds received bytes that do not yet form a whole frame; SetConnectionState clears it so a
    ''' new link never starts with leftovers of the old one.
    ''' </summary>
    Private ReadOnly _buffer As New List(Of Byte)
    ''' <summary>
    ''' Dispatcher: the linked client may ask for infos and switch connections.
    ''' </summary>
    Private _isLoggedIn As Boolean
    ''' <summary>
    ''' Client: the infos last sent by the dispatcher, and the local ServiceConnection of each.
    ''' </summary>
    Private _infos() As IConnectionsInfo = {}
    ''' <summary>
    ''' Keyed by the remote service connection ID, so a RemoteState message can reach the local
    ''' ServiceConnection created for that ID.
    ''' </summary>
    Private ReadOnly _localConnections As New Dictionary(Of Integer, ServiceConnection)
#End Region

#Region " Events "
    Public Event ServerWaitForLogin As ServerWaitForLoginEventHandler Implements IServerManager.ServerWaitForLogin
    Public Event LoginResult As LoginResultEventHandler Implements IServerManager.LoginResult
    Public Event ConnectionsInfoReady As ConnectionsInfoReadyEventHandler Implements IServerManager.ConnectionsInfoReady
    Public Event DisposingLocalConnections As DisposingLocalConnectionsEventHandler Implements IServerManager.DisposingLocalConnections
    Public Event NewConnection As ConnectionEventHandler Implements IServerManager.NewConnection
    Public Event RemoteStateChanged As RemoteStateChangedEventHandler Implements IServerManager.RemoteStateChanged
    Public Event ServerReady As ServerReadyEventHandler Implements IServerManager.ServerReady
#End Region

    ''' <summary>Creates the manager of the given server.</summary>
    Public Sub New(ByVal server As Server)
        _server = server
    End Sub

    Private ReadOnly Property IsDispatcher() As Boolean
        Get
            ' Any mode that includes the Server flag counts as dispatcher.
            Return (_server.Mode And ConnectionMode.Server) > 0
        End Get
    End Property

#Region " IServerManager "
    ''' <summary>Sends the client's Login to the dispatcher.</summary>
    Public Sub SetLogin() Implements IServerManager.SetLogin
        ' Sent as two text fields; the dispatcher compares them with its own Login in
        ' HandleMessage.
        SendMessage(Message.Login, _server.Login.Username, _server.Login.Password)
    End Sub

    ''' <summary>Client: asks the dispatcher. Dispatcher: connects or disconnects the device connection of the managed connection.</summary>
    Public Overloads Sub SetConnectionState(ByVal connID As Integer, ByVal connect As Boolean) Implements IServerManager.SetConnectionState
        If Not IsDispatcher Then
            ' The dispatcher acts on this only while the client is logged in.
            SendMessage(Message.SetConnectionState, connID, connect)
            Return
        End If
        Dim conn As ServiceConnection = _server(connID)
        ' When the lookup gives Nothing, the request is ignored.
        If conn Is Nothing Then Return
        If connect Then conn.DeviceConnection.Connect() Else conn.DeviceConnection.Disconnect()
    End Sub

    Public Function ConnectionsInfo() As IConnectionsInfo() Implements IServerManager.ConnectionsInfo
        ' A client gets the snapshot from the last ConnectionsInfo message, an empty array until
        ' one arrives.
        Return If(IsDispatcher, _server.GetServiceConnections, _infos)
    End Function

    ''' <summary>Client: asks the dispatcher for the infos again. Dispatcher: sends them to the logged-in client.</summary>
    Public Sub RefreshConnectionsInfo() Implements IServerManager.RefreshConnectionsInfo
        If Not IsDispatcher Then
            SendMessage(Message.RefreshConnectionsInfo)
        ElseIf _isLoggedIn Then
            SendConnectionsInfo()
        End If
    End Sub

    ''' <summary>Sends the new state of a managed device connection to the logged-in client.</summary>
    Protected Friend Sub OnDeviceStateChanged(ByVal sender As IConnectionManager, ByVal state As ConnectionState)
        ' Connecting is skipped because the state travels as a single Connected flag.
        If Not _isLoggedIn OrElse state = ConnectionState.Connecting Then Return
        For Each conn As ServiceConnection In _server.GetServiceConnections
            ' Every service connection that shares the sender as its device connection gets its
            ' own message.
            If conn.DeviceConnection Is sender Then SendMessage(Message.RemoteState, conn.ConnectionID, state = ConnectionState.Connected)
        Next
    End Sub
#End Region

#Region " StreamEncoder "
    Protected Overrides ReadOnly Property Version() As Short
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Collects the bytes until whole messages are there, then handles each.
    ''' </summary>
    Protected Overrides Sub Received(ByVal bytes() As Byte)
        ' A frame is a 4-byte body length in BitConverter's byte order, then the body; for a
        ' 6-byte body, 10 bytes are needed, so with 7 buffered the loop waits for the rest.
        _buffer.AddRange(bytes)
        Do While _buffer.Count >= 4
            Dim length As Integer = BitConverter.ToInt32(_buffer.ToArray, 0)
            If _buffer.Count < 4 + length Then Exit Do
            Dim reader As New BinaryReader(New MemoryStream(_buffer.GetRange(4, length).ToArray))
            ' The body is copied out before its frame is removed, so a second frame in the same
            ' bytes stays at the buffer's start for the next pass.
            _buffer.RemoveRange(0, 4 + length)
            Dim fields As New Queue(Of String)
            ' Each field is a BinaryWriter string with its own length prefix, read until the body
            ' ends.
            Do While reader.BaseStream.Position < length
                fields.Enqueue(reader.ReadString)
            Loop
            HandleMessage(fields)
        Loop
    End Sub

    Protected Overrides Sub RespondTimeout()
        OnRespondTimeoutEvent()
    End Sub

    Protected Overrides Sub PropertiesChanged()
        'EMPTY
    End Sub

    ''' <summary>
    ''' A linked client is asked to log in, or gets the infos at once when the dispatcher has no
    ''' password; a client's local connections go when its link does.
    ''' </summary>
    Protected Overrides Sub SetConnectionState(ByVal state As ConnectionState)
        _buffer.Clear()
        If Not IsDispatcher Then
            If state = ConnectionState.Disconnected Then DisposeLocalConnections()
            Return
        End If
        ' With no password, the client is logged in as soon as the link connects, without any
        ' username check; every other state clears the login, so a new link must log in again.
        _isLoggedIn = state = ConnectionState.Connected AndAlso String.IsNullOrEmpty(_server.Login.Password)
        If state <> ConnectionState.Connected Then Return
        ' With a password, the client is told to log in and must answer with a Login message.
        If _isLoggedIn Then SendConnectionsInfo() Else SendMessage(Message.WaitForLogin)
    End Sub
#End Region

#Region " Messages "
    Private Sub SendMessage(ByVal msg As Message, ByVal ParamArray fields() As Object)
        Dim body As New MemoryStream
        Dim writer As New BinaryWriter(body)
        writer.Write(CInt(msg).ToString)
        For Each field As Object In fields
            ' Every field becomes text, booleans as "True" or "False" for CBool to read back, and
            ' Nothing as an empty string.
            writer.Write(Convert.ToString(field))
        Next
        ' The prefix counts only the body, matching the length that Received reads.
        Dim frame As New List(Of Byte)(BitConverter.GetBytes(CInt(body.Length)))
        frame.AddRange(body.ToArray)
        Provider.Send(frame.ToArray)
    End Sub

    Private Sub HandleMessage(ByVal fields As Queue(Of String))
        ' The first field is the code; an unknown code matches no case and is dropped.
        Select Case CType(CInt(fields.Dequeue), Message)
            Case Message.WaitForLogin
                RaiseEvent ServerWaitForLogin()
            Case Message.Login
                ' And, not AndAlso, so both fields are always dequeued; the result is answered
                ' whether the login succeeds or fails.
                _isLoggedIn = fields.Dequeue = _server.Login.Username And fields.Dequeue = _server.Login.Password
                SendMessage(Message.LoginResult, _isLoggedIn)
                ' On success, the infos follow at once, so the client needs no separate refresh.
                If _isLoggedIn Then SendConnectionsInfo()
            Case Message.LoginResult
                RaiseEvent LoginResult(CBool(fields.Dequeue))
            Case Message.ConnectionsInfo
                ReadConnectionsInfo(fields)
            Case Message.RefreshConnectionsInfo
                RefreshConnectionsInfo()
            Case Message.SetConnectionState
                If _isLoggedIn Then SetConnectionState(CInt(fields.Dequeue), CBool(fields.Dequeue))
            Case Message.RemoteState
                ' The snapshot's device connection state is updated so that ConnectionsInfo
                ' reflects the change without a refresh.
                Dim remoteState As New ServerObjects.VirtualRemoteStateChanged
                remoteState.SetValues(CInt(fields.Dequeue), CBool(fields.Dequeue))
                For Each info As ServerObjects.VirtualConnectionsInfo In _infos
                    If CType(info.ServiceConnectionInfo, ServerObjects.VirtualConnection).ConnectionID = remoteState.ConnectionID Then
                        CType(info.DeviceConnectionInfo, ServerObjects.VirtualConnection).SetConnectionState(remoteState.Connected)
                    End If
                Next
                RaiseEvent RemoteStateChanged(remoteState)
                Dim local As ServiceConnection = Nothing
                If _localConnections.TryGetValue(remoteState.ConnectionID, local) Then local.OnRemoteStateChanged(remoteState)
        End Select
    End Sub

    Private Sub SendConnectionsInfo()
        Dim fields As New List(Of Object)
        ' Per connection: service connection fields, device connection fields, port and
        ' UseDeviceConnection, in the order that ReadConnectionsInfo reads them.
        For Each conn As ServiceConnection In _server.GetServiceConnections
            AddConnectionFields(fields, conn)
            AddConnectionFields(fields, conn.DeviceConnection)
            fields.Add(conn.Port)
            fields.Add(conn.UseDeviceConnection)
        Next
        SendMessage(Message.ConnectionsInfo, fields.ToArray)
    End Sub

    Private Shared Sub AddConnectionFields(ByVal fields As List(Of Object), ByVal conn As Connection)
        ' Nine connection fields, then four encoder fields and two per property; a service
        ' connection with no properties plus a device connection with two gives 13 + 17 + 2 = 32
        ' fields per entry.
        fields.AddRange({conn.ConnectionID, conn.ConnectionString, conn.Device.ID, conn.Device.Name, conn.Device.Type, conn.Device.Version, CInt(conn.Mode), conn.IsConnected, conn.KeepConnected})
        Dim encoder As StreamEncoder = TryCast(conn.StreamEncoder, StreamEncoder)
        ' A connection without a StreamEncoder sends the values of a new VirtualStreamEncoder.
        Dim info As ServerObjects.VirtualStreamEncoder = If(encoder Is Nothing, New ServerObjects.VirtualStreamEncoder, encoder.GetVirtualEncoder)
        ' No properties gives a count of 0.
        Dim properties As EncoderProperties = If(info.Properties, New EncoderProperties)
        fields.AddRange({info.CodepageOfTextEncoding, info.TypeFullName, info.Version, properties.Count})
        For Each item In properties
            fields.AddRange({item.Key, item.Value})
        Next
    End Sub

    ''' <summary>
    ''' Reads the fields in the order AddConnectionFields writes them; a field that does not parse
    ''' makes its conversion throw.
    ''' </summary>
    Private Shared Function ReadConnection(ByVal fields As Queue(Of String)) As ServerObjects.VirtualConnection
        Dim id As Integer = CInt(fields.Dequeue)
        Dim connectionString As String = fields.Dequeue
        Dim device As New DeviceInfo(CLng(fields.Dequeue), fields.Dequeue, fields.Dequeue, fields.Dequeue)
        Dim mode As ConnectionMode = CType(CInt(fields.Dequeue), ConnectionMode)
        Dim isConnected As Boolean = CBool(fields.Dequeue)
        Dim keepConnected As Boolean = CBool(fields.Dequeue)
        Dim codepage As Integer = CInt(fields.Dequeue)
        Dim typeFullName As String = fields.Dequeue
        Dim version As Short = CShort(fields.Dequeue)
        Dim properties As New EncoderProperties
        ' The count is read once; a count of 0 reads no pairs.
        For i As Integer = 1 To CInt(fields.Dequeue)
            ' The key is dequeued before the value, since the arguments are evaluated left to
            ' right.
            properties.Add(fields.Dequeue, fields.Dequeue)
        Next
        Dim encoder As New ServerObjects.VirtualStreamEncoder
        encoder.SetValues(codepage, typeFullName, version, properties)
        Dim conn As New ServerObjects.VirtualConnection
        conn.SetValues(id, connectionString, device, mode, encoder, isConnected, keepConnected)
        Return conn
    End Function

    ''' <summary>
    ''' Replaces the local connections with one per info, each reaching its service port on the
    ''' dispatcher's host.
    ''' </summary>
    Private Sub ReadConnectionsInfo(ByVal fields As Queue(Of String))
        ' Every ConnectionsInfo message replaces the whole set of local connections.
        DisposeLocalConnections()
        Dim infos As New List(Of IConnectionsInfo)
        ' The entry count is not sent, so entries are read until the fields run out; an empty
        ' message gives no infos.
        Do While fields.Count > 0
            Dim info As New ServerObjects.VirtualConnectionsInfo
            ' Left-to-right evaluation reads the service connection first and the device
            ' connection second, as they were sent.
            info.SetValues(ReadConnection(fields), ReadConnection(fields), CInt(fields.Dequeue), CBool(fields.Dequeue))
            infos.Add(info)
        Loop
        _infos = infos.ToArray
        RaiseEvent ConnectionsInfoReady(_infos)
        ' The service ports listen on the dispatcher's host, so the host comes from this client's
        ' own connection string.
        Dim host As String = ConnectionStringBuilder.Parse(_server.ConnectionString).EthernetHost
        For Each info As ServerObjects.VirtualConnectionsInfo In _infos
            Dim remote As ServerObjects.VirtualConnection = CType(info.ServiceConnectionInfo, ServerObjects.VirtualConnection)
            Dim encoder As StreamEncoder = CreateEncoder(CType(remote.StreamEncoder, ServerObjects.VirtualStreamEncoder))
            Dim local As New ServiceConnection(encoder)
            local.ConnectionString = New ConnectionStringBuilder(host, info.ListenerPort).ConnectionString
            ' A repeated ID replaces the earlier entry.
            _localConnections(remote.ConnectionID) = local
            RaiseEvent NewConnection(local, remote, encoder)
        Next
        ' Receives the number of infos just read.
        RaiseEvent ServerReady(_infos.Length)
    End Sub

    ''' <summary>
    ''' Creates the encoder that the type name names, with its code page and properties; an
    ''' EmptyEncoder when no loaded assembly has such an encoder.
    ''' </summary>
    Private Shared Function CreateEncoder(ByVal remote As ServerObjects.VirtualStreamEncoder) As StreamEncoder
        Dim encoder As StreamEncoder = StreamEncoder.Empty
        For Each loaded In AppDomain.CurrentDomain.GetAssemblies
            ' Each loaded assembly is searched; an empty type name skips the lookup, and the first
            ' StreamEncoder subclass with a parameterless constructor wins.
            Dim type As Type = If(String.IsNullOrEmpty(remote.TypeFullName), Nothing, loaded.GetType(remote.TypeFullName))
            If type IsNot Nothing AndAlso type.IsSubclassOf(GetType(StreamEncoder)) AndAlso type.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                encoder = CType(Activator.CreateInstance(type), StreamEncoder)
                Exit For
            End If
        Next
        ' A code page of 0 or less keeps the encoder's own text encoding.
        If remote.CodepageOfTextEncoding > 0 Then encoder.TextEncoding = Encoding.GetEncoding(remote.CodepageOfTextEncoding)
        encoder.Properties = New EncoderProperties(remote.Properties)
        Return encoder
    End Function

    Private Sub DisposeLocalConnections()
        ' With nothing to dispose, no DisposingLocalConnections event is raised.
        If _localConnections.Count = 0 Then Return
        ' Raised before the disconnects, so handlers still see the connections in place.
        RaiseEvent DisposingLocalConnections()
        For Each conn As ServiceConnection In _localConnections.Values
            conn.Disconnect()
        Next
        _localConnections.Clear()
    End Sub
#End Region

End Class

End Namespace
