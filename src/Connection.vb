Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Rendatro.Communication.Common

''' <summary>
''' Connection to a device or a client over a serial port or Ethernet, in client mode (connects to
''' the other side) or server mode (listens for the other side).
''' </summary>
Public Class Connection
    Implements IConnectionManager

#Region " Private vars "
    Private Shared _lastConnectionID As Integer
    Private ReadOnly _connectionID As Integer = Interlocked.Increment(_lastConnectionID)
    Private ReadOnly _device As New DeviceInfo
    Private ReadOnly _lock As New Object
    Private _mode As ConnectionMode = ConnectionMode.None
    Private _port As Integer
    Private _connectionString As String
    Private _keepConnected As Boolean
    ''' <summary>
    ''' False after Disconnect, so a dropped client link is not connected again.
    ''' </summary>
    Private _linkWanted As Boolean
    Private _state As ConnectionState = ConnectionState.Disconnected
    ''' <summary>
    ''' The open link (TcpClient, accepted Socket or SerialPort) and the stream read from it.
    ''' </summary>
    Private _link As IDisposable
    Private _stream As IO.Stream
    Private _isCreatedByListener As Boolean
    Private _listener As TcpListener
    Private WithEvents _encoder As StreamEncoder
#End Region

#Region " Events "
    Public Event StateChanged As ConnectionStateEventHandler Implements IConnection.StateChanged
    Public Event Exception As ExceptionEventHandler Implements IConnection.Exception
    Public Event ListeningConnection As ListeningConnectionEventHandler Implements IListening.ListeningConnection
    Public Event ListeningState As ListeningStateEventHandler Implements IListening.ListeningState
    Public Event ReceivedEvent As StreamTrafficEventHandler Implements IConnectionManager.ReceivedEvent
    Public Event SendEvent As StreamTrafficEventHandler Implements IConnectionManager.SendEvent
#End Region

#Region " Init "
    ''' <summary>
    ''' Creates a connection with no transport; Start(port) makes it listen.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a connection in server mode, listening on the given port (0 picks a free one).
    ''' </summary>
    ''' <param name="listeningPort">Port number.</param>
    Public Sub New(ByVal listeningPort As Integer)
        _mode = ConnectionMode.Server
        _port = listeningPort
    End Sub
    ''' <summary>
    ''' Creates a connection in client mode.
    ''' </summary>
    ''' <param name="connectionString">Connection string, see <see cref="ConnectionStringBuilder"/>.</param>
    Public Sub New(ByVal connectionString As String)
        _mode = ConnectionMode.Client
        _connectionString = connectionString
    End Sub
#End Region

#Region " Properties "
    Public Property ConnectionString() As String Implements IConnection.ConnectionString
        Get
            Return _connectionString
        End Get
        Set(ByVal value As String)
            _connectionString = value
        End Set
    End Property

    Public ReadOnly Property ConnectionID() As Integer Implements IConnection.ConnectionID
        Get
            Return _connectionID
        End Get
    End Property

    ''' <summary>
    ''' The registered encoder; setting it registers the value as with RegisterEncoder.
    ''' </summary>
    Public Property StreamEncoder() As IStreamEncoder Implements IConnection.StreamEncoder
        Get
            Return _encoder
        End Get
        Set(ByVal value As IStreamEncoder)
            RegisterEncoder(TryCast(value, StreamEncoder))
        End Set
    End Property

    Public ReadOnly Property Mode() As ConnectionMode Implements IConnection.Mode
        Get
            Return _mode
        End Get
    End Property

    Public Property KeepConnected() As Boolean Implements IConnection.KeepConnected
        Get
            Return _keepConnected
        End Get
        Set(ByVal value As Boolean)
            _keepConnected = value
        End Set
    End Property

    Public ReadOnly Property IsCreatedByListener() As Boolean Implements IConnector.IsCreatedByListener
        Get
            Return _isCreatedByListener
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return _state = ConnectionState.Connected
        End Get
    End Property

    ''' <summary>
    ''' Listening port.
    ''' </summary>
    Public ReadOnly Property Port() As Integer
        Get
            Return _port
        End Get
    End Property

    Public ReadOnly Property Listening() As IListening
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Information about the connected device.
    ''' </summary>
    Public ReadOnly Property Device() As DeviceInfo
        Get
            Return _device
        End Get
    End Property
#End Region

#Region " Connect "
    ''' <summary>
    ''' Starts listening in server mode; otherwise opens the link that ConnectionString describes.
    ''' </summary>
    ''' <returns>True when listening or connected.</returns>
    Public Function Connect() As Boolean
        If (_mode And ConnectionMode.Server) > 0 Then Return Start()
        If IsConnected Then Return True
        _linkWanted = True
        Return Open()
    End Function

    ''' <summary>
    ''' Closes the link; a listening connection goes on listening.
    ''' </summary>
    Public Overridable Sub Disconnect()
        _linkWanted = False
        CloseLink(_stream)
    End Sub

    Private Function Open() As Boolean
        SetConnectionState(ConnectionState.Connecting)
        Try
            Dim builder As New ConnectionStringBuilder
            If Not builder.TryCastString(_connectionString) Then Throw New ArgumentException("Invalid connection string: " & _connectionString)
            Select Case builder.MediumType
                Case MediumType.Ethernet
                    Dim client As New TcpClient(builder.EthernetHost, builder.EthernetPort)
                    SetLink(client, client.GetStream, False)
                Case MediumType.Serial
                    Dim serial As New SerialPort(builder.SerialPortName, builder.SerialBaudRate, builder.SerialParity, builder.SerialDataBits, builder.SerialStopBits)
                    serial.Handshake = builder.SerialHandshake
                    serial.Open()
                    SetLink(serial, serial.BaseStream, False)
                Case Else
                    Throw New ArgumentException("No medium in connection string: " & _connectionString)
            End Select
            Return True
        Catch ex As System.Exception
            RaiseEvent Exception(Me, ex)
            SetConnectionState(ConnectionState.Disconnected)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the link current, raises Connected and starts reading it.
    ''' </summary>
    Private Sub SetLink(ByVal link As IDisposable, ByVal stream As IO.Stream, ByVal isCreatedByListener As Boolean)
        CloseLink(_stream)
        SyncLock _lock
            _link = link
            _stream = stream
            _isCreatedByListener = isCreatedByListener
        End SyncLock
        SetConnectionState(ConnectionState.Connected)
        Dim reader As New Thread(Sub() ReadLink(stream))
        reader.IsBackground = True
        reader.Start()
    End Sub

    ''' <summary>
    ''' Closes the link if the stream is still the current one.
    ''' </summary>
    Private Sub CloseLink(ByVal stream As IO.Stream)
        Dim link As IDisposable
        SyncLock _lock
            If stream Is Nothing OrElse stream IsNot _stream Then Return
            link = _link
            _link = Nothing
            _stream = Nothing
        End SyncLock
        link.Dispose()
        SetConnectionState(ConnectionState.Disconnected)
    End Sub

    Private Sub ReadLink(ByVal stream As IO.Stream)
        Dim buffer(4095) As Byte
        Try
            Do
                Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                Dim bytes(count - 1) As Byte
                Array.Copy(buffer, bytes, count)
                Received(bytes)
            Loop
            If stream IsNot _stream Then Return
            CloseLink(stream)
        Catch ex As System.Exception
            If stream IsNot _stream Then Return
            OnException(ex)
        End Try
        ' The other side dropped a client link: connect again while it is wanted.
        Do While _keepConnected AndAlso _linkWanted AndAlso (_mode And ConnectionMode.Client) > 0
            If Open() Then Exit Do
            Thread.Sleep(500)
        Loop
    End Sub
#End Region

#Region " Listening "
    ''' <summary>
    ''' Starts listening on Port in server mode.
    ''' </summary>
    Public Function Start() As Boolean Implements IListening.Start
        If (_mode And ConnectionMode.Server) = 0 Then Return False
        Dim listener As TcpListener
        SyncLock _lock
            If _listener IsNot Nothing Then Return True
            Try
                listener = TcpListener.Create(_port)
                listener.Start()
            Catch ex As System.Exception
                RaiseEvent Exception(Me, ex)
                Return False
            End Try
            _listener = listener
            _port = CType(listener.LocalEndpoint, IPEndPoint).Port
        End SyncLock
        RaiseEvent ListeningState(Me, True, _port)
        Dim acceptor As New Thread(Sub() Listen(listener))
        acceptor.IsBackground = True
        acceptor.Start()
        Return True
    End Function

    ''' <summary>
    ''' Listens on the given port, in place of a listening already running.
    ''' </summary>
    Public Function Start(ByVal port As Integer) As Boolean Implements IListening.Start
        If (_mode And ConnectionMode.Client) > 0 Then Return False
        [Stop]()
        _mode = ConnectionMode.Server
        _port = port
        Return Start()
    End Function

    Public Sub [Stop]() Implements IListening.Stop
        Dim listener As TcpListener = Interlocked.Exchange(_listener, Nothing)
        If listener Is Nothing Then Return
        listener.Stop()
        RaiseEvent ListeningState(Me, False, _port)
    End Sub

    ''' <summary>
    ''' Accepts clients until Stop; an error here raises Exception and stops the listening.
    ''' </summary>
    Private Sub Listen(ByVal listener As TcpListener)
        Do
            Try
                Dim socket As Socket = listener.AcceptSocket()
                Dim disconnect As Boolean = False
                RaiseEvent ListeningConnection(Me, socket, disconnect)
                If disconnect Then
                    socket.Close()
                Else
                    SetLink(socket, New NetworkStream(socket), True)
                End If
            Catch ex As System.Exception
                If listener Is _listener Then
                    RaiseEvent Exception(Me, ex)
                    [Stop]()
                End If
                Return
            End Try
        Loop
    End Sub
#End Region

#Region " Traffic "
    ''' <summary>
    ''' Registers the encoder that handles received bytes; the encoder it replaces is released.
    ''' </summary>
    Public Sub RegisterEncoder(ByVal encoder As StreamEncoder)
        If _encoder IsNot Nothing Then _encoder.IStreamEncoder.Provider = Nothing
        _encoder = encoder
        If encoder IsNot Nothing Then encoder.IStreamEncoder.Provider = Me
    End Sub

    Private Sub _encoder_ReceivedEvent(ByVal bytes() As Byte) Handles _encoder.ReceivedEvent
        RaiseEvent ReceivedEvent(bytes)
    End Sub

    ''' <summary>
    ''' Sends bytes over the link.
    ''' </summary>
    Public Sub Send(ByVal bytes() As Byte) Implements IStreamProvider.Send
        Dim stream As IO.Stream = _stream
        If stream Is Nothing Then Throw New InvalidOperationException("Not connected.")
        SyncLock stream
            stream.Write(bytes, 0, bytes.Length)
        End SyncLock
        RaiseEvent SendEvent(bytes)
    End Sub

    ''' <summary>
    ''' Hands received bytes to the encoder, or raises them when there is none.
    ''' </summary>
    Public Sub Received(ByVal bytes() As Byte) Implements IReceiver.Received
        Dim encoder As IReceiver = _encoder
        If encoder Is Nothing Then
            RaiseEvent ReceivedEvent(bytes)
        Else
            encoder.Received(bytes)
        End If
    End Sub

    Public Sub RespondTimeout() Implements IReceiver.RespondTimeout
        Dim encoder As IReceiver = _encoder
        If encoder IsNot Nothing Then encoder.RespondTimeout()
    End Sub

    Public Sub SetConnectionState(ByVal state As ConnectionState) Implements IReceiver.SetConnectionState
        _state = state
        RaiseEvent StateChanged(Me, state)
        Dim encoder As IReceiver = _encoder
        If encoder IsNot Nothing Then encoder.SetConnectionState(state)
    End Sub

    ''' <summary>
    ''' Raises Exception, then closes the link, or stops listening when there is no link.
    ''' </summary>
    Public Sub OnException(ByVal ex As System.Exception) Implements IReceiver.OnException
        RaiseEvent Exception(Me, ex)
        If _stream IsNot Nothing Then CloseLink(_stream) Else [Stop]()
    End Sub
#End Region

End Class
