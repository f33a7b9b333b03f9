Imports Rendatro.Communication.Common

Namespace Service
''' <summary>You can use this class for bi-direction traffic without additional encoding.</summary>
''' <remarks>Both service and device connections will be empty (<seecref="StreamEncoder.Empty"/>.</remarks>
Public NotInheritable Class RedirectAdapter
    Implements IStreamAdapter

    Private WithEvents _device As EmptyEncoder
    Private WithEvents _service As EmptyEncoder

    ''' <summary>Create new instance of RedirectAdapter.</summary>
    Public Sub New()
        ' Each direction has its own encoder; ReceivedEvent on one side is handled by sending
        ' through the other side's provider.
        _service = StreamEncoder.Empty
        _device = StreamEncoder.Empty
    End Sub

    ''' <summary> See <see cref="IStreamAdapter.DeviceStreamEncoder"/> </summary>
    Public ReadOnly Property DeviceStreamEncoder() As StreamEncoder Implements IStreamAdapter.DeviceStreamEncoder
        Get
            Return _device
        End Get
    End Property
    ''' <summary> See <see cref="IStreamAdapter.ServiceStreamEncoder"/> </summary>
    Public ReadOnly Property ServiceStreamEncoder() As StreamEncoder Implements IStreamAdapter.ServiceStreamEncoder
        Get
            Return _service
        End Get
    End Property
    ''' <summary> Received from Service and send to device. </summary>
    ''' <param name="bytes"> Received bytes to sending. </param>
    Private Sub service_Received(ByVal bytes() As Byte) Handles _service.ReceivedEvent
        Try
            ' Service bytes go out through the device encoder's provider. Any exception, including
            ' a missing provider, is discarded and those bytes are lost without notice.
            _device.IStreamEncoder.Provider.Send(bytes)
        Catch ex As Exception
            'EMPTY
        End Try
    End Sub
    ''' <summary> Received from device and send to the service. </summary>
    ''' <param name="bytes"> Received bytes to sending. </param>
    Private Sub device_Received(ByVal bytes() As Byte) Handles _device.ReceivedEvent
        Try
            ' Mirrors service_Received; a failure here likewise drops the device bytes without
            ' notice.
            _service.IStreamEncoder.Provider.Send(bytes)
        Catch ex As Exception
            'EMPTY
        End Try
    End Sub
End Class
End Namespace
