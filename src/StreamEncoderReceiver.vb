Imports Rendatro.Communication.Common
Imports System.Text

''' <summary>
''' The members every encoder implements; the connection reaches them through IReceiver.
''' </summary>
Partial Public MustInherit Class StreamEncoder
    Implements IReceiver

    ''' <summary>
    ''' Registers the code-page encodings once, so DefaultTextEncoding can give code page 1250.
    ''' </summary>
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Version of the encoder's own framing; 0 when it adds none.
    ''' </summary>
    Protected MustOverride ReadOnly Property Version() As Short

    ''' <summary>
    ''' Handles bytes received by the connection.
    ''' </summary>
    Protected MustOverride Sub Received(ByVal bytes() As Byte) Implements IReceiver.Received

    ''' <summary>
    ''' Handles a respond timeout of the connection.
    ''' </summary>
    Protected MustOverride Sub RespondTimeout() Implements IReceiver.RespondTimeout

    ''' <summary>
    ''' Called whenever Properties change.
    ''' </summary>
    Protected MustOverride Sub PropertiesChanged()

    ''' <summary>
    ''' Describes this encoder (code page, type name, version, properties) for remote management.
    ''' </summary>
    Protected Friend Function GetVirtualEncoder() As Service.Manager.ServerObjects.VirtualStreamEncoder
        Dim encoder As New Service.Manager.ServerObjects.VirtualStreamEncoder
        encoder.SetValues(CodepageOfTextEncoding, TypeFullName, Version, Properties)
        Return encoder
    End Function

    ''' <summary>
    ''' Called when the state of the connection changes; nothing happens by default.
    ''' </summary>
    Protected Overridable Sub SetConnectionState(ByVal state As ConnectionState) Implements IReceiver.SetConnectionState
        'EMPTY
    End Sub

    ''' <summary>
    ''' Called on an exception of the connection; nothing happens by default.
    ''' </summary>
    Protected Overridable Sub OnException(ByVal ex As System.Exception) Implements IReceiver.OnException
        'EMPTY
    End Sub

End Class
