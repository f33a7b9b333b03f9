Namespace Service.Manager

''' <summary>Delegate for <see cref="IServerManager.ConnectionsInfoReady">ConnectionsInfoReady</see> event.</summary>
''' <param name="infos">Collection with loaded connections info.</param>
Public Delegate Sub ConnectionsInfoReadyEventHandler(ByVal infos() As IConnectionsInfo)


''' <summary>Object with settings for <see cref="IServerManager">ServerManager</see>, as replacement for <see cref="ServiceConnection">ServiceConnection</see> class.</summary>
Public Interface IConnectionsInfo

    ''' <summary>
    ''' True only when the ServiceConnection was built with a non-null device connection; otherwise
    ''' it uses a new default Connection.
    ''' </summary>
    ReadOnly Property UseDeviceConnection As Boolean

End Interface
End Namespace
