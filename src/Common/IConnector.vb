Namespace Common
''' <summary>Interface defines information about a connection to the device, or to a server.</summary>
Public Interface IConnector
    Inherits IStreamProvider


    ''' <summary>
    ''' Inherits IStreamProvider, so every connector also offers Send.
    ''' </summary>
    ReadOnly Property IsCreatedByListener() As Boolean

End Interface
End Namespace
