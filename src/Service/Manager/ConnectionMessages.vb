' Declares the callback signatures for the server manager's DisposingLocalConnections,
' NewConnection and RemoteStateChanged events and for ServiceConnection.RemoteStateChanged.
Imports Rendatro.Communication.Common

Namespace Service.Manager
Public Delegate Sub DisposingLocalConnectionsEventHandler()
Public Delegate Sub ConnectionEventHandler(ByVal connection As ServiceConnection, ByVal remoteInfo As IConnection, ByVal serviceEncoder As StreamEncoder)
Public Delegate Sub RemoteStateChangedEventHandler(remoteState As Manager.ServerObjects.VirtualRemoteStateChanged)
End Namespace
