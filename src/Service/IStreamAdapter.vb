Namespace Service
''' <summary>Adapter that links the stream of a service connection with the stream of a device connection.</summary>
Public Interface IStreamAdapter

    ''' <summary>Encoder used by the device connection.</summary>
    ReadOnly Property DeviceStreamEncoder() As StreamEncoder

    ''' <summary>Encoder used by the service connection.</summary>
    ReadOnly Property ServiceStreamEncoder() As StreamEncoder

End Interface
End Namespace
