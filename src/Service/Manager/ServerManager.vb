Imports Rendatro.Communication.Service

Namespace Service.Manager

''' <summary>
''' Takes no arguments; handlers learn only that a login is awaited, then set the credentials
''' through ILogin and call SetLogin.
''' </summary>
Public Delegate Sub ServerWaitForLoginEventHandler()
''' <summary>
''' isLoggedIn is the outcome checked after SetLogin; False means the login was not accepted.
''' </summary>
Public Delegate Sub LoginResultEventHandler(ByVal isLoggedIn As Boolean)
''' <summary>
''' count is the number of configured connection infos, as described for the ServerReady event.
''' </summary>
Public Delegate Sub ServerReadyEventHandler(ByVal count As Integer)

''' <summary>Interface define methods and events for managing virtual connections.</summary>
Public Interface IServerManager

#Region "                                             Login"

    ''' <summary>Raised whenever server was started with 'Password' enabled and is waiting to login.</summary>
    Event ServerWaitForLogin As ServerWaitForLoginEventHandler
    ''' <summary>Raised after <see cref="ILogin.Password">Login.Password</see> has been changed with new value.</summary>
    Sub SetLogin()


#End Region

    ''' <summary>Set virtual connection state.</summary>
    ''' <param name="connID">Virtual <see cref="Common.IConnection.ConnectionID">connection ID</see>.</param>
    ''' <param name="connect">Virtual connection state.</param>
    Sub SetConnectionState(ByVal connID As Integer, ByVal connect As Boolean)

    ''' <summary>Result of <see cref="ILogin.Password">Login.Password</see> after <see cref="SetLogin">SetLogin</see> call.</summary>
    Event LoginResult As LoginResultEventHandler

    ''' <summary>Returns <see cref="IConnectionsInfo">information's</see> about all configured service connections.</summary>
    Function ConnectionsInfo() As IConnectionsInfo()
    ''' <summary>Refresh information for all virtual connections.</summary>
    Sub RefreshConnectionsInfo()

    ''' <summary>Raised whenever all virtual connectios has been configured or after <see cref="RefreshConnectionsInfo">RefreshConnectionsInfo</see> call.</summary>
    Event ConnectionsInfoReady As ConnectionsInfoReadyEventHandler
    ''' <summary>Raised whenever working virtual connection has be to dispose (before restarting, disposing of <see cref="Server">Server</see> class).</summary>
    Event DisposingLocalConnections As DisposingLocalConnectionsEventHandler


    ''' <summary>Raised whenever new virtual connection has been initaliazed and waiting for connect to <see cref="Server">Server</see> class.</summary>
    ''' <remarks>Return <see cref="ServerObjects.VirtualConnection">object</see> as replacement for <see cref="ServiceConnection">ServiceConnection</see> and <see cref="Common.IConnection">IConnection</see> classes.</remarks>
    Event NewConnection As ConnectionEventHandler


    ''' <summary>Raised after change state of connection (now) between <see cref="Server">Server</see> and virtual connection.</summary>
    ''' <remarks>Return <see cref="ServerObjects.VirtualRemoteStateChanged">object</see> as replacement for <see cref="Server">Server</see> class.</remarks>
    Event RemoteStateChanged As RemoteStateChangedEventHandler

    ''' <summary>Raised after <see cref="Server">Server</see> starting.</summary>
    ''' <remarks>Return count of configured connections informations.</remarks>
    Event ServerReady As ServerReadyEventHandler

End Interface

End Namespace
