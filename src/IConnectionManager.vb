''' <summary>Provides interface defining methods, properties and events that every Connection had to implements.</summary>
Public Interface IConnectionManager
    Inherits Common.IConnector
    Inherits Common.IReceiver
    Inherits Common.IListening
    Inherits Common.IConnection

    ''' <summary>Event raised whenever received (from other side) data. The data must be passed through <see cref="IStreamEncoder">encoding layer</see> (raised by target encoder).</summary>
    Shadows Event ReceivedEvent As Common.StreamTrafficEventHandler
    ''' <summary>Event raised whenever sending data to other side.</summary>
    Event SendEvent As Common.StreamTrafficEventHandler

End Interface
