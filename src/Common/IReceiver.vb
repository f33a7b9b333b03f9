Imports Rendatro.Communication.Plugins

Namespace Common
''' <summary>This interface is designed for receiving the connection for the response from the device. </summary>
''' <remarks>The task of the connection is sent to the device, the requested action. It notifies the received data or does not timeout receiving confirmation respond.</remarks>
Public Interface IReceiver
    ''' <summary> This method is only called when the received data from the device. </summary>
    ''' <param name="bytes"> Received bytes. </param>
    Sub Received(ByVal bytes() As Byte)

    ''' <summary> The method of handling a timeout. </summary>
    Sub RespondTimeout()

    ''' <summary>Used to change the connection state on a receiver.</summary>
    ''' <param name="state">State to set.</param>
    Sub SetConnectionState(ByVal state As ConnectionState)

    ''' <summary>Use to changed state or stop listen.</summary>
    Sub OnException(ByVal ex As System.Exception)

End Interface
End Namespace
