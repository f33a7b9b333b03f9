Namespace Common
''' <summary>Interface that provides information about device, that is connect. </summary>
''' <example><code>Device.Name</code></example>
Public Interface IDeviceInfo

    ''' <summary> Unique ID of the device. </summary>
    ReadOnly Property ID() As Long

    ''' <summary> Name devicies. When Connection is connected contains the name of connected devie.</summary>
    ReadOnly Property Name() As String

    ''' <summary>Type of connected device.</summary>
    ''' <example> Use wheng creating a new Incomming connection: <code>newSocket.Device(newSocket.Device.ID, requrestResult.PrinterName, requrestResult.Type)</code></example>
    ReadOnly Property Type() As String

    ''' <summary>
    ''' Version is text, not a number; ServiceConnection copies it unchanged from the device
    ''' connection together with ID, Name and Type.
    ''' </summary>
    ReadOnly Property Version() As String

End Interface
End Namespace
