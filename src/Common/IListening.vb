Imports Rendatro.Communication.Common

Namespace Common

''' <summary>Represents the method that will handle an incoming connection attempt.</summary>
Public Delegate Sub ListeningConnectionEventHandler(ByVal sender As IConnectionManager, ByVal newSocket As System.Net.Sockets.Socket, ByRef disconnect As Boolean)

''' <summary>Represents the method that will handle a change of the listening state.</summary>
Public Delegate Sub ListeningStateEventHandler(ByVal sender As IConnectionManager, ByVal active As Boolean, ByVal port As Integer)

''' <summary>Provides interface defining methods and events that provides listening capabilities.</summary>
Public Interface IListening


    ''' <summary>The event is raised whenever the connection tries to connect to this connection.</summary>
    Event ListeningConnection As ListeningConnectionEventHandler

    ''' <summary>Event raised whenever listen state changed.</summary>
    Event ListeningState As ListeningStateEventHandler

    ''' <summary>Enable the ListeningConnection if the Server mode is Server. Otherwise return nothing.</summary>
    ''' <returns>True if the server starts and listens for incoming connections successfully. False when error.</returns>
    Function Start() As Boolean

    ''' <summary>Enable the ListeningConnection if the Server mode is Server. Otherwise return nothing. Change the port number, disconnect and enable to listen new connection.</summary>
    ''' <param name="port">Port number.</param>
    ''' <returns>True if the server starts and listens for incoming connections successfully. False when error.</returns>
    Function Start(ByVal port As Integer) As Boolean

    ''' <summary>Disable the listening mode server, if it was running and sets the default port number.</summary>
    Sub [Stop]()

End Interface
End Namespace
