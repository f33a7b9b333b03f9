''' <summary>Interface define basic event and methods, which it then serialize original stream.</summary>
Public Interface IStreamEncoder

    ''' <summary>Event that occurs when receives encoded data. These data are unencoded.</summary>
    Event ReceivedEvent As Common.StreamTrafficEventHandler
    ''' <summary>Event raises when receiving data timeout occurs.</summary>
    Event RespondTimeoutEvent As Common.RespondTimeoutEventHandler

    ''' <summary>
    ''' These let outside code raise ReceivedEvent and RespondTimeoutEvent; EmptyEncoder forwards
    ''' through them, while VirtualStreamEncoder does nothing.
    ''' </summary>
    Sub OnReceivedEvent(ByVal bytes() As Byte)
    Sub OnRespondTimeoutEvent()

    ''' <summary>Sets or gets property of text encoding.</summary>
    Property TextEncoding() As System.Text.Encoding

    ''' <summary>Each StreamEncoder must implement this property. In Properties must add a copy method for copying itself.</summary>
    Property Properties() As EncoderProperties

    ''' <summary>Sets or gets the stream provider that sends the encoder's data.</summary>
    Property Provider() As Common.IStreamProvider

End Interface
