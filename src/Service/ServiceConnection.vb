Imports Rendatro.Communication.Common
Imports Rendatro.Communication.Service
Imports Rendatro.Communication.Service.Manager

Namespace Service

''' <summary> Service connection, which links a server connection with a device connection.</summary>
Public Class ServiceConnection
    Inherits Connection
    Implements IConnectionsInfo

#Region " Connections (clients) "

    ''' <summary>Event raised whenever the remote connection state of this connection changes.</summary>
    Public Event RemoteStateChanged As RemoteStateChangedEventHandler
    ' -----------------------------------------------------------------------------------------------------
    Protected Friend Overridable Sub OnRemoteStateChanged(ByVal remoteState As ServerObjects.VirtualRemoteStateChanged)
        ' The event is raised synchronously on the caller's thread.
        RaiseEvent RemoteStateChanged(remoteState)
    End Sub
    ' _____________________________________________________________________________________________________

#End Region


#Region " Connections (server) "
    ' _____________________________________________________________________________________________________
    Protected WithEvents _deviceConnection As Connection
    ''' <summary>
    ''' Stays Nothing when the encoder-based constructors are used, because they never call
    ''' RegisterAdapter.
    ''' </summary>
    Protected _streamAdapter As IStreamAdapter
    ''' <summary>
    ''' True only when a device connection was passed to a constructor.
    ''' </summary>
    Protected _useDeviceConnection As Boolean

    ''' <summary>Initialize service connection with empty devices connection.</summary>
    Public Sub New()
        ' Calls the three-argument constructor with all Nothing, so no encoder or adapter is
        ' registered.
        Me.New(Nothing, Nothing, Nothing)
    End Sub
    ''' <summary>Initialize service connection with empty devices connection and custome service encoder.</summary>
    ''' <param name="serviceEncoder">Custom service encoder.</param>
    Public Sub New(ByVal serviceEncoder As StreamEncoder)
        ' Only the service encoder is registered; the device side gets a new default Connection
        ' with no encoder.
        Me.New(Nothing, serviceEncoder, Nothing)
    End Sub
    ''' <summary>Initialize device connection and then link it to Adapter. Use the 'New(StreamEncoder, StreamEncoder)' constructor for custom encoders.</summary>
    ''' <param name="deviceConnection">Device connection that to link with adapter. If null, will be used default (empty) connection, without serial/ethernet connection.</param>
    ''' <param name="adapter">Adapter that link a service and device connection. If null, will be used <see cref="RedirectAdapter">RedirectAdapter</see>.</param>
    ''' <remarks> When you create Device connection, the Device information is copy into this <seealso cref="ServiceConnection"/>.</remarks>
    Public Sub New(ByVal deviceConnection As Connection, ByVal adapter As IStreamAdapter)
        _useDeviceConnection = False
        If deviceConnection Is Nothing Then
            deviceConnection = New Connection
        Else
            ' Device information is copied only from a supplied connection; with Nothing, this
            ' connection's Device is left as it was.
            Device.SetDevice(deviceConnection.Device.ID, deviceConnection.Device.Name, deviceConnection.Device.Type, deviceConnection.Device.Version)
            _useDeviceConnection = True
        End If
        _deviceConnection = deviceConnection
        ' A Nothing adapter is replaced by a RedirectAdapter, so this constructor always leaves an
        ' adapter in place.
        RegisterAdapter(adapter)
    End Sub
    ''' <summary>Initialize device connection and register the given encoders. Use the 'New(Connection, IStreamAdapter)' constructor with RedirectAdapter.</summary>
    ''' <param name="deviceConnection">Device connection that to link with adapter. If null, will be used default (empty) connection, without serial/ethernet connection.</param>
    ''' <param name="serviceEncoder">Service encoder, use to comunication between server and service.</param>
    ''' <param name="deviceEncoder">Device encoder, use to comunication between service and devie.</param>
    Public Sub New(ByVal deviceConnection As Connection, ByVal serviceEncoder As StreamEncoder, ByVal deviceEncoder As StreamEncoder)
        ' Unlike the adapter constructor, this one does not copy device information from the
        ' device connection.
        _useDeviceConnection = False
        If deviceConnection Is Nothing Then
            deviceConnection = New Connection
        Else
            _useDeviceConnection = True
        End If
        _deviceConnection = deviceConnection
        ' Nothing encoders are skipped, leaving that side with whatever encoder the connection
        ' already had.
        If deviceEncoder IsNot Nothing Then _deviceConnection.RegisterEncoder(deviceEncoder)
        If serviceEncoder IsNot Nothing Then RegisterEncoder(serviceEncoder)
    End Sub

    ''' <summary>Service adapter set and get. When you set an adapter, its encoders are registered on this connection and on the device connection.</summary>
    ''' <remarks>Use RedirectAdapter if you want bi-derect traffic without additional encoding.</remarks>
    Public Overridable Property StreamAdapter() As IStreamAdapter
        Get
            Return _streamAdapter
        End Get
        Set(ByVal adapter As IStreamAdapter)
            RegisterAdapter(adapter)
        End Set
    End Property
    ''' <summary>Register your adapter. Adapter associates a stream between the ServerConnection and Device Connection.</summary>
    ''' <param name="adapter">Adapter that will be registered.</param>
    ''' <returns>true if successful.</returns>
    Public Overridable Function RegisterAdapter(ByVal adapter As IStreamAdapter) As Boolean
        ' Nothing falls back to RedirectAdapter, so this method always succeeds and always returns
        ' True.
        If adapter Is Nothing Then
            adapter = New RedirectAdapter
        End If
        RegisterEncoder(adapter.ServiceStreamEncoder)
        ' The service encoder goes on this connection and the device encoder on the device
        ' connection; both are registered before the adapter is stored.
        _deviceConnection.RegisterEncoder(adapter.DeviceStreamEncoder)
        _streamAdapter = adapter
        Return True
    End Function
    ''' <summary>Instance of device connection.</summary>
    Public Overridable ReadOnly Property DeviceConnection() As Connection
        Get
            Return _deviceConnection
        End Get
    End Property

    Protected ReadOnly Property DeviceConnectionInfo As IConnection
        Get
            Return _deviceConnection
        End Get
    End Property

    Protected ReadOnly Property ServiceConnectionInfo As IConnection
        Get
            ' This connection serves as its own service connection.
            Return Me
        End Get
    End Property

    Public ReadOnly Property UseDeviceConnection As Boolean Implements IConnectionsInfo.UseDeviceConnection
        Get
            Return _useDeviceConnection
        End Get
    End Property

    Protected ReadOnly Property ListenerPort As Integer
        Get
            ' Returns the inherited Port value.
            Return Port
        End Get
    End Property



#End Region

End Class

End Namespace
