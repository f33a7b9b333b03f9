Namespace Common
''' <summary> Interface providing common operations for a connection. </summary>
Public Interface IConnection

#Region "Event"

    ''' <summary> Event occurs when you change the state of connecting to a device.</summary>
    Event StateChanged As ConnectionStateEventHandler

    ''' <summary>Occurs when an exception during the event receiving data.</summary>
    ''' <remarks>Occurs in the listener thread.</remarks>
    Event Exception As ExceptionEventHandler

#End Region

#Region "Public Properties"

    ''' <summary>ConnectionString is used to identify properties about the conneciton in Local network or through serial port (COMx.xxxxx.x.  COM4.9600.8.None.One.None).</summary>
    ''' <remarks>Will be used only furing start connecting - assigning connection string will not change current connection</remarks>
    Property ConnectionString() As String

    ''' <summary> There are two connection ID, one of the listenerManager the other one for the ListeningConnection. </summary>
    ReadOnly Property ConnectionID() As Integer

    ''' <summary>Sets or gets the encode property.</summary>
    Property StreamEncoder() As IStreamEncoder

    ''' <summary> Connection mode. Can have server mode (wait for connection), client mode (connect to server), both modes (no available by default). </summary>
    ReadOnly Property Mode() As ConnectionMode

    ''' <summary>
    ''' VirtualConnection stores this flag and lets it be changed. Mode is a Flags value, so test a
    ''' mode with And, as Server does, not with equality.
    ''' </summary>
    Property KeepConnected() As Boolean


#End Region

End Interface
End Namespace
