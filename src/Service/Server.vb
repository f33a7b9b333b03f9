Imports Rendatro.Communication.Common

Namespace Service
''' <summary>The class that acts as a dispatcher service. Represents the device that is connected. Can contain more than one ServiceConnection.</summary>
Public Class Server
    Inherits Connection
    Implements Rendatro.Communication.Service.Manager.ILogin

    ''' <summary>
    ''' Built in every constructor and also assigned as this connection's StreamEncoder.
    ''' </summary>
    Protected _manager As Manager.ServerManager
    ''' <summary>
    ''' Keyed by the ID given to AddConnection; a duplicate ID makes Dictionary.Add throw
    ''' ArgumentException.
    ''' </summary>
    Protected _connections As New Dictionary(Of Integer, ServiceConnection)
    Private _password, _username As String
    ''' <summary> Object storing most important default settings for server Virtual manager.</summary>
    ''' <remarks>Example used: <code>Dim login = Com.Server.Login</code></remarks>
    Public ReadOnly Login As Manager.ILogin
    ''' <summary>Initialize with a specified port number on which the connection.</summary>
    ''' <param name="listeningPort">Port number.</param>
    Public Sub New(ByVal listeningPort As Integer)
        MyBase.New(listeningPort)
        ' Login must point at this instance because the ILogin members are private and reachable
        ' only through this field or an interface cast.
        Login = Me
        _manager = New Manager.ServerManager(Me)
        ' The manager becomes this connection's encoder, so traffic on the listening connection
        ' passes through it.
        StreamEncoder = _manager
    End Sub
    ''' <summary>Initialize with a specified port number on which the connection.</summary>
    ''' <param name="listeningPort">Port number.</param>
    Public Sub New(ByVal listeningPort As Integer, ByVal username As String, ByVal password As String)
        Me.New(listeningPort)
        ' Credentials are assigned after Me.New, so they are still Nothing while the manager is
        ' being constructed.
        _username = username
        _password = password
    End Sub
    ''' <summary>Initialize with the <see cref="ConnectionString">connection string</see>.</summary>
    ''' <param name="connectionString">The connection string for the Server.</param>
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
        Login = Me
        _manager = New Manager.ServerManager(Me)
        StreamEncoder = _manager
    End Sub
    ''' <summary>Initialize with the <see cref="ConnectionString">connection string</see>.</summary>
    ''' <param name="connectionString">The connection string for the Server.</param>
    Public Sub New(ByVal connectionString As String, ByVal username As String, ByVal password As String)
        Me.New(connectionString)
        _manager = New Manager.ServerManager(Me)
        StreamEncoder = _manager
        _username = username
        _password = password
    End Sub
    ''' <summary>Initialize with a specified port number on which the connection and array of ServiceConnection.</summary>
    ''' <param name="listeningPort">Port number.</param>
    ''' <param name="connections">Array of ServiceConnection.</param>
    Public Sub New(ByVal listeningPort As Integer, ByVal connections() As ServiceConnection)
        MyBase.New(listeningPort)
        Login = Me
        _manager = New Manager.ServerManager(Me)
        StreamEncoder = _manager
        ' A Nothing or empty array simply leaves the server without managed connections.
        If connections IsNot Nothing AndAlso connections.Length > 0 Then
            For Each conn In connections
                ' Nothing entries are skipped (AddConnection returns 0); a repeated ConnectionID
                ' throws and stops the constructor.
                AddConnection(conn)
            Next
        End If
    End Sub
    ''' <summary>Initialize with a specified port number on which the connection and array of ServiceConnection.</summary>
    ''' <param name="listeningPort">Port number.</param>
    ''' <param name="connections">Array of ServiceConnection.</param>
    Public Sub New(ByVal listeningPort As Integer, ByVal connections() As ServiceConnection, ByVal username As String, ByVal password As String)
        Me.New(listeningPort, connections)
        _username = username
        _password = password
    End Sub
    ''' <summary>Enable the ListeningConnection if the Server mode is Server. Otherwise return nothing.</summary>
    ''' <returns>In the event that the connection is initialized, the method will return the server that manages the connection.</returns>
    Public Function Connect() As Manager.IServerManager
        ' The manager is returned only when the base Connect succeeds; otherwise the caller gets
        ' Nothing.
        Return If(MyBase.Connect, _manager, Nothing)
    End Function
    ''' <summary>Returns manager for Server. Same as <see cref="ManagedConnections">ManagedConnections</see> property.</summary>
    Public ReadOnly Property Manager() As Manager.IServerManager
        Get
            Return _manager
        End Get
    End Property
    ''' <summary>Disconnect managed connections and disable listening</summary>
    Public Overrides Sub Disconnect()
        ' When not connected, the managed connections are left untouched, including their
        ' listeners.
        If Not IsConnected Then Exit Sub
        MyBase.Disconnect()
        ' The server side is closed first, then each managed connection is disconnected and its
        ' listening stopped.
        DisconnectManagedConnections(True)
    End Sub
    ''' <summary> Disconnect all managed connections.</summary>
    Protected Friend Overridable Sub DisconnectManagedConnections(Optional ByVal stopListen As Boolean = False)
        If _connections.Count > 0 Then
            For Each conn In _connections.Values
                conn.Disconnect()
                ' Listening is stopped only when requested, so a plain call keeps managed
                ' connections able to accept clients.
                If stopListen Then conn.Listening.Stop()
            Next
        End If
    End Sub
    ''' <summary> Stop listen all managed connections.</summary>
    Protected Friend Overridable Sub StopListeningManagedConnections()
        If _connections.Count > 0 Then
            For Each conn In _connections.Values
                conn.Listening.Stop()
            Next
        End If
    End Sub
    ''' <summary>Returns collection of managed connections. Each connection can be "runned" as single server connection.</summary>
    ''' <remarks>Same as <see cref="Manager">Manager</see> property.</remarks>
    Public ReadOnly Property ManagedConnections() As Dictionary(Of Integer, ServiceConnection)
        Get
            Return _connections
        End Get
    End Property
    ''' <summary>Add pre-create connection.</summary>
    ''' <param name="connection">Created connection to add into server.</param>
    ''' <remarks>Can be added only before <see cref="Connect">Connect</see> call or after <see cref="Disconnect">Disconnect</see> call.</remarks>
    Public Function AddConnection(ByVal connection As ServiceConnection) As Integer
        ' The connection's own ConnectionID becomes its key; Nothing returns 0 and adds nothing.
        Return If(connection Is Nothing, 0, AddConnection(connection.ConnectionID, connection))
    End Function
    ''' <summary> Adds the connection under the given ID.</summary>
    ''' <param name="connectionID">ID of connection</param>
    ''' <param name="connection"> Connection to add.</param>
    ''' <returns>ConnectionID of added connection</returns>
    Protected Friend Function AddConnection(ByVal connectionID As Integer, ByVal connection As ServiceConnection) As Integer
        If connection Is Nothing Then Return 0
        ' The state handler is attached after the insert, so a failing Add leaves it unsubscribed.
        _connections.Add(connectionID, connection)
        AddHandler connection.DeviceConnection.StateChanged, AddressOf ManagedConnection_DeviceStateChanged
        Return connectionID
    End Function
    ''' <summary> Gets the first connection with this ID of the device. </summary>
    ''' <param name="deviceID">Device ID.</param>
    ''' <returns>Connection if exist. Otherwise return null.</returns>
    Public Function GetConnectionByDeviceID(ByVal deviceID As Integer) As ServiceConnection
        For Each conn In _connections.Values
            ' Returns the first match in dictionary enumeration order; the Integer argument is
            ' compared with the Long device ID.
            If deviceID = conn.Device.ID Then Return conn
        Next
        Return Nothing
    End Function
    ''' <summary> Gets connection based on Device connection ID.</summary>
    ''' <param name="deviceConnectionID">ID of <see cref="IConnection.ConnectionID">device connection</see>.</param>
    ''' <returns>Returns null if connection id is not known.</returns>
    Public Function GetConnectionByID(ByVal deviceConnectionID As Integer) As ServiceConnection
        For Each conn In _connections.Values
            ' Matches on the device connection's ID, not on the dictionary key.
            If deviceConnectionID = conn.DeviceConnection.ConnectionID Then Return conn
        Next
        Return Nothing
    End Function
    ''' <summary> Removes the manager handler from all managed connections. </summary>
    Protected Friend Sub ManagedConnection_RemoveHandler()
        If _connections.Count > 0 Then
            For Each conn In _connections.Values
                ' Detaches only the handler added by AddConnection; the connections stay in the
                ' collection.
                RemoveHandler conn.DeviceConnection.StateChanged, AddressOf ManagedConnection_DeviceStateChanged
            Next
        End If
    End Sub

    Private Sub ManagedConnection_DeviceStateChanged(ByVal sender As IConnectionManager, ByVal state As ConnectionState)
        ' Mode is a Flags value, so the Server bit is tested with And; device state changes are
        ' dropped unless that bit is set and the server is connected.
        If (Mode And ConnectionMode.Server) > 0 AndAlso IsConnected Then _manager.OnDeviceStateChanged(sender, state)
    End Sub
    ''' <summary>Returns Server for <see cref="ManagedConnections">Managed connections</see>, as virtual connection for client.</summary>
    Default Public ReadOnly Property Connections(ByVal ID As Integer) As ServiceConnection
        Get
            ' An unknown ID returns Nothing instead of throwing KeyNotFoundException.
            Return If(_connections.ContainsKey(ID), _connections.Item(ID), Nothing)
        End Get
    End Property


    ''' <summary>Collection of <see cref="ServiceConnection">ServiceConnections(s)</see> that are part of what is configured in this Server.</summary>
    ''' <remarks>Use <see cref="Manager">Manager</see> for managing connections.</remarks>
    Protected Friend ReadOnly Property GetServiceConnections() As Rendatro.Communication.Service.Manager.IConnectionsInfo()
        Get
            ' Builds a new array on every read, so connections added later do not appear in an
            ' array already returned.
            Dim list As New List(Of ServiceConnection)
            For Each item In _connections.Values
                list.Add(item)
            Next
            Return list.ToArray
        End Get
    End Property

    ''' <summary>
    ''' Writes go straight to the fields read by the server; nothing re-checks the login here.
    ''' </summary>
    Private Property ILogin_Password As String Implements Manager.ILogin.Password
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Private Property ILogin_Username As String Implements Manager.ILogin.Username
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property
End Class
End Namespace
