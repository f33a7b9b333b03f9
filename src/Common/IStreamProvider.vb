Namespace Common
''' <summary>Interface of an object that carries a stream to the other side, such as a connection.</summary>
Public Interface IStreamProvider

    ''' <summary>Sends bytes to the other side.</summary>
    ''' <param name="bytes">Bytes to send.</param>
    Sub Send(ByVal bytes() As Byte)

End Interface
End Namespace
