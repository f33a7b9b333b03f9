Namespace Common
''' <summary>Enumeration of possible modes of connection; server mode and client mode.</summary>
<Flags>
Public Enum ConnectionMode
    ''' <summary>Not dinied connection mode.</summary>
    None = 0
    ''' <summary>Specifies the Server connection mode. This is "passive" mode - waiting for connection.</summary>
    Server = 1
    ''' <summary>Specifies the Client connection mode. In this mode connection will try to connect to the server.</summary>
    Client = 2
End Enum

End Namespace
