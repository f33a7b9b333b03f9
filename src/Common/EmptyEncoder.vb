Namespace Common
''' <summary>
''' Implementation of StramEncoder, without additional handling of stream. Return data in the same order they come to the ReceivedEvent event.
''' </summary>
''' <remarks>Class used internally by RedirectAdapter.</remarks>
Public NotInheritable Class EmptyEncoder
    Inherits StreamEncoder

    ''' <summary>
    ''' Always 0 for this encoder, since it adds no framing of its own.
    ''' </summary>
    Protected Overrides ReadOnly Property Version() As Short
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Bytes are passed on unchanged and in arrival order; RedirectAdapter depends on this to relay
    ''' raw traffic.
    ''' </summary>
    Protected Overrides Sub Received(ByVal bytes() As Byte)
        OnReceivedEvent(bytes)
    End Sub

    Protected Overrides Sub RespondTimeout()
        OnRespondTimeoutEvent()
    End Sub

    ''' <summary>
    ''' There is no state that depends on Properties, so nothing is recomputed here.
    ''' </summary>
    Protected Overrides Sub PropertiesChanged()
        'EMPTY
    End Sub

End Class
End Namespace
