Imports Rendatro.Communication
Imports Rendatro.Communication.Service

''' <summary>Relays a TCP port to a device until Enter is pressed: RelayExample PORT DEVICE-CONNECTION-STRING</summary>
Module Program

    ''' <summary>
    ''' args(0) is the port to listen on and args(1) the device connection string; the
    ''' ServiceConnection is built around a client-mode Connection to the device.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim service As New ServiceConnection(New Connection(args(1)), Nothing)
        AddHandler service.DeviceConnection.Exception, Sub(sender, ex) Console.WriteLine("Device: " & ex.Message)
        ' OrElse skips listening when the device link fails, so the port opens only once the
        ' device is connected.
        If Not service.DeviceConnection.Connect() OrElse Not service.Start(CInt(args(0))) Then Return
        Console.WriteLine("Relaying port {0} to {1}; press Enter to stop.", service.Port, args(1))
        Console.ReadLine()
        ' Shutdown runs in reverse order: listener, client link, then device link.
        service.Stop()
        service.Disconnect()
        service.DeviceConnection.Disconnect()
    End Sub

End Module
