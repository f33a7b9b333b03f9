Namespace Common

''' <summary>Indicates if the communication channel is open or closed.</summary>
''' <remarks>Inform client applications about the current state of connection.</remarks>
Public Enum ConnectionState
    ''' <summary>Communication channel is open.</summary>
    Connected = -1
    '''<summary>Communication channel is closed. If the connection string is null, check the serial or Ethernet connections parameters</summary>
    Disconnected = Not Connected
    ''' <summary> Try to connect. </summary>
    Connecting = 1
End Enum
''' <summary> Represents the method that will handle events for state changes. If client connect success will be called with ConnectionState.Connected value. Otherwise with ConnectionState.Disconnected value, then client also try to closing the communication channel.</summary>
''' <param name="state">Connection state.</param>
''' <remarks>Inform client applications about the current state of connection.</remarks>
Public Delegate Sub ConnectionStateEventHandler(ByVal sender As IConnectionManager, ByVal state As ConnectionState)

''' <summary>Represents the method that will handle an exception of a connection.</summary>
''' <param name="ex">Exception that occurred.</param>
Public Delegate Sub ExceptionEventHandler(ByVal sender As IConnectionManager, ByVal ex As System.Exception)

End Namespace
