' Defines plain data holders that stand in for live login, connection, encoder and remote-state
' objects on the server manager side. Each holder except VirtualLogin is built in two steps. The
' Protected Friend constructor leaves every field at its default (Nothing, 0 or False), then
' SetValues fills all fields at once, and the properties hand the values back unchanged. Interface
' members that a live object would act on do nothing here: most setters discard the value, the
' event methods are empty, and the interface events are private and nothing in this file raises
' them.
Imports Rendatro.Communication.Common

Namespace Service.Manager
''' <summary>Namespace for classes with settings used by <see cref="IServerManager">ServerManager</see> instead of original objects.</summary>
Public Class ServerObjects

    ''' <summary>
    ''' Holds the username and password as plain auto-properties with no checks, so any value,
    ''' including Nothing, is stored as given.
    ''' </summary>
    Public Class VirtualLogin
        Implements ILogin
        Public Property Password As String Implements ILogin.Password

        Public Property Username As String Implements ILogin.Username

    End Class
    ''' <summary>Object with settings for <see cref="IServerManager">ServerManager</see>, as replacement for <see cref="IConnectionsInfo">original</see> class.</summary>
    Public Class VirtualConnectionsInfo
        Implements IConnectionsInfo
        ''' <summary>
        ''' These fields change only through SetValues, because every property of this class is
        ''' read-only.
        ''' </summary>
        Private _serviceConnectionInfo As IConnection
        Private _deviceConnectionInfo As IConnection
        Private _listenerPort As Integer
        Private _useDeviceConnection As Boolean

        Protected Friend Sub New()
            'EMPTY
        End Sub

        ''' <summary>
        ''' Overwrites all four fields in one call with no null or range checks. Because New is
        ''' Protected Friend, only code in this assembly or a subclass can create and fill an
        ''' instance.
        ''' </summary>
        Protected Friend Sub SetValues(ByVal serviceConnectionInfo As IConnection, _
                                       ByVal deviceConnectionInfo As IConnection, _
                                       ByVal listenerPort As Integer, _
                                       ByVal useDeviceConnection As Boolean)
            _serviceConnectionInfo = serviceConnectionInfo
            _deviceConnectionInfo = deviceConnectionInfo
            _listenerPort = listenerPort
            _useDeviceConnection = useDeviceConnection
        End Sub

        ''' <summary>
        ''' This property and the next two are not part of IConnectionsInfo, so a caller holding the
        ''' interface must cast to VirtualConnectionsInfo to read them; they mirror
        ''' ServiceConnection's protected properties of the same names.
        ''' </summary>
        Public ReadOnly Property ServiceConnectionInfo() As IConnection
            Get
                Return _serviceConnectionInfo
            End Get
        End Property

        Public ReadOnly Property DeviceConnectionInfo() As IConnection
            Get
                Return _deviceConnectionInfo
            End Get
        End Property

        Public ReadOnly Property ListenerPort() As Integer
            Get
                Return _listenerPort
            End Get
        End Property

        ''' <summary>
        ''' UseDeviceConnection is the only member that IConnectionsInfo requires.
        ''' </summary>
        Public ReadOnly Property UseDeviceConnection As Boolean Implements IConnectionsInfo.UseDeviceConnection
            Get
                Return _useDeviceConnection
            End Get
        End Property

    End Class
    ''' <summary>Object with settings for <see cref="IServerManager">ServerManager</see>, as replacement for <see cref="IConnection">original</see> class.</summary>
    Public Class VirtualConnection
        Implements IConnection
        Private _connectionID As Integer
        Private _connectionString As String
        Private _device As IDeviceInfo
        Private _mode As ConnectionMode
        Private _streamEncoder As IStreamEncoder
        ''' <summary>
        ''' The connected flag is not part of IConnection; it is read through IsConnected and
        ''' written by SetValues or SetConnectionState.
        ''' </summary>
        Private _isConnected As Boolean
        Private _keepConnected As Boolean


        Protected Friend Sub New()
            'EMPTY
        End Sub

        Protected Friend Sub SetValues(ByVal connectionID As Integer, _
                                       ByVal connectionString As String, _
                                       ByVal device As IDeviceInfo, _
                                       ByVal mode As ConnectionMode, _
                                       ByVal streamEncoder As IStreamEncoder, _
                                       ByVal isConnected As Boolean, _
                                       ByVal keepConnected As Boolean)
            _connectionID = connectionID
            _connectionString = connectionString
            _device = device
            _mode = mode
            _streamEncoder = streamEncoder
            _isConnected = isConnected
            _keepConnected = keepConnected
        End Sub

        Public ReadOnly Property ConnectionID() As Integer Implements IConnection.ConnectionID
            Get
                Return _connectionID
            End Get
        End Property

        ''' <summary>
        ''' The setter only stores the new string; nothing else in this class reads it.
        ''' </summary>
        Public Property ConnectionString() As String Implements IConnection.ConnectionString
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        Public ReadOnly Property Device() As IDeviceInfo
            Get
                Return _device
            End Get
        End Property

        Public ReadOnly Property Mode() As ConnectionMode Implements IConnection.Mode
            Get
                Return _mode
            End Get
        End Property

        ''' <summary>
        ''' The setter ignores the assigned encoder, so the getter keeps returning the one passed to
        ''' SetValues.
        ''' </summary>
        Public Property StreamEncoder() As IStreamEncoder Implements IConnection.StreamEncoder
            Get
                Return _streamEncoder
            End Get
            Set(ByVal value As IStreamEncoder)
                'EMPTY
            End Set
        End Property

        ''' <summary>
        ''' Changes only the flag read by IsConnected; no StateChanged event is raised.
        ''' </summary>
        Public Sub SetConnectionState(ByVal connected As Boolean)
            _isConnected = connected
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _isConnected
            End Get
        End Property

        ''' <summary>
        ''' The stored flag is just returned by the getter; no reconnect logic is attached to it.
        ''' </summary>
        Public Property KeepConnected() As Boolean Implements IConnection.KeepConnected
            Get
                Return _keepConnected
            End Get
            Set(ByVal value As Boolean)
                _keepConnected = value
            End Set
        End Property

        ''' <summary>
        ''' The events are private only to satisfy IConnection; handlers attached through the
        ''' interface are never called, because nothing in the class raises them.
        ''' </summary>
        Private Event StateChanged As ConnectionStateEventHandler Implements IConnection.StateChanged
        Private Event Exception As ExceptionEventHandler Implements IConnection.Exception


    End Class
    ''' <summary>Object with settings for <see cref="IServerManager">ServerManager</see>, as replacement for <see cref="IStreamEncoder">original</see> class.</summary>
    Public Class VirtualStreamEncoder
        Implements IStreamEncoder

        ''' <summary>
        ''' The text encoding is kept only as this codepage number, because the TextEncoding
        ''' property below always returns Nothing.
        ''' </summary>
        Private _codepageOfTextEncoding As Integer
        ''' <summary>
        ''' The encoder type is kept as a name string; no type is loaded or instantiated from it
        ''' here.
        ''' </summary>
        Private _typeFullName As String
        Private _version As Short
        Private _properties As EncoderProperties

        Protected Friend Sub New()
            'EMPTY
        End Sub

        Protected Friend Sub SetValues(ByVal codepageOfTextEncoding As Integer, _
                                       ByVal typeFullName As String, _
                                       ByVal version As Short, _
                                       ByVal properties As EncoderProperties)
            _codepageOfTextEncoding = codepageOfTextEncoding
            _typeFullName = typeFullName
            _version = version
            _properties = properties
        End Sub

        Public ReadOnly Property CodepageOfTextEncoding() As Integer
            Get
                Return _codepageOfTextEncoding
            End Get
        End Property

        Public ReadOnly Property TypeFullName() As String
            Get
                Return _typeFullName
            End Get
        End Property

        Public ReadOnly Property Version() As Short
            Get
                Return _version
            End Get
        End Property

        ''' <summary>
        ''' Unlike EmptyEncoder, which forwards received bytes to its ReceivedEvent, this method and
        ''' the next drop their input and raise nothing.
        ''' </summary>
        Public Sub OnReceivedEvent(ByVal bytes() As Byte) Implements IStreamEncoder.OnReceivedEvent
            'EMPTY
        End Sub
        Public Sub OnRespondTimeoutEvent() Implements IStreamEncoder.OnRespondTimeoutEvent
            'EMPTY
        End Sub

        ''' <summary>
        ''' The getter always returns Nothing and the setter drops the value, so this object can
        ''' never send data.
        ''' </summary>
        Public Property Provider As IStreamProvider Implements IStreamEncoder.Provider
            Get
                Return Nothing
            End Get
            Set(ByVal value As IStreamProvider)
                'EMPTY
            End Set
        End Property
        ''' <summary>
        ''' Received, RespondTimeout and PropertiesChanged are public no-ops outside IStreamEncoder;
        ''' they have the same names as the StreamEncoder overrides in EmptyEncoder.
        ''' </summary>
        Public Sub Received(ByVal bytes() As Byte)
            ' EMPTY
        End Sub 'Received
        Public Sub RespondTimeout()
            ' EMPTY
        End Sub 'RespondTimeout
        Public Sub PropertiesChanged()
            'EMPTY
        End Sub 'PropertiesChanged
        Public Property TextEncoding As System.Text.Encoding Implements IStreamEncoder.TextEncoding
            Get
                Return Nothing
            End Get
            Set(ByVal value As System.Text.Encoding)
                'EMPTY
            End Set
        End Property

        Private Event ReceivedEvent As StreamTrafficEventHandler Implements IStreamEncoder.ReceivedEvent
        Private Event RespondTimeoutEvent As RespondTimeoutEventHandler Implements IStreamEncoder.RespondTimeoutEvent

        ''' <summary>
        ''' The setter replaces Nothing with a new EncoderProperties, so after any assignment the
        ''' getter never returns Nothing. SetValues writes _properties directly, bypassing both that
        ''' substitution and the PropertiesChanged call, so Nothing from SetValues is returned as
        ''' is.
        ''' </summary>
        Public Property Properties As EncoderProperties Implements IStreamEncoder.Properties
            Get
                Return _properties
            End Get
            Set(ByVal value As EncoderProperties)
                If value Is Nothing Then value = New EncoderProperties
                _properties = value
                PropertiesChanged()
            End Set
        End Property
    End Class
    ''' <summary>Object with the remote state of a virtual connection, used by <see cref="IServerManager">ServerManager</see>.</summary>
    Public Class VirtualRemoteStateChanged

        Private _id As Integer
        Private _connected As Boolean

        ''' <summary>
        ''' The class has no explicit constructor, so it gets a public parameterless one. This
        ''' setter is Protected Friend, so an instance created outside the assembly keeps
        ''' ConnectionID 0 and Connected False.
        ''' </summary>
        Protected Friend Sub SetValues(ByVal ID As Integer, connected As Boolean)
            _id = ID
            _connected = connected
        End Sub

        Public ReadOnly Property ConnectionID As Integer
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Connected carries the remote state that ServiceConnection.OnRemoteStateChanged passes on
        ''' to its RemoteStateChanged handlers.
        ''' </summary>
        Public ReadOnly Property Connected As Boolean
            Get
                Return _connected
            End Get
        End Property

    End Class

End Class
End Namespace
