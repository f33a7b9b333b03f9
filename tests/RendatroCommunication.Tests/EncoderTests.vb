Imports Rendatro.Communication.Common
Imports Xunit

''' <summary>Stream encoders.</summary>
Public Class EncoderTests

    ''' <summary>Counts PropertiesChanged calls.</summary>
    Private Class CountingEncoder
        Inherits StreamEncoder
        ''' <summary>
        ''' Incremented by each PropertiesChanged call.
        ''' </summary>
        Public Changes As Integer
        ''' <summary>
        ''' The base members are overridden trivially, so that only the change notifications are
        ''' observed.
        ''' </summary>
        Protected Overrides ReadOnly Property Version As Short
            Get
                Return 0
            End Get
        End Property
        Protected Overrides Sub Received(ByVal bytes() As Byte)
        End Sub
        Protected Overrides Sub RespondTimeout()
        End Sub
        Protected Overrides Sub PropertiesChanged()
            Changes += 1
        End Sub
    End Class

    <Fact>
    Public Sub EmptyEncoderPassesBytesAndTimeoutsThroughTheConnection()
        Dim encoder As StreamEncoder = StreamEncoder.Empty
        Dim received As Byte() = Nothing
        Dim timeouts As Integer = 0
        AddHandler encoder.ReceivedEvent, Sub(b) received = b
        AddHandler encoder.RespondTimeoutEvent, Sub() timeouts += 1
        Dim conn As New Connection("Ethernet;127.0.0.1;1")
        conn.RegisterEncoder(encoder)
        ' Connection.Received and RespondTimeout are called directly. The registered encoder
        ' forwards them to its own events, and the bytes, including 250, arrive unchanged.
        conn.Received({1, 2, 250})
        conn.RespondTimeout()
        Assert.Equal(New Byte() {1, 2, 250}, received)
        Assert.Equal(1, timeouts)
        ' Empty gives an EmptyEncoder instance.
        Assert.IsType(Of EmptyEncoder)(encoder)
    End Sub

    <Fact>
    Public Sub TextEncodingIsCodePage1250ByDefaultAndForNothing()
        Dim encoder As StreamEncoder = StreamEncoder.Empty
        Assert.Equal(1250, encoder.TextEncoding.CodePage)
        encoder.TextEncoding = System.Text.Encoding.UTF8
        ' Setting Nothing restores the code page 1250 default instead of leaving no encoding.
        encoder.TextEncoding = Nothing
        Assert.Equal(1250, encoder.TextEncoding.CodePage)
    End Sub

    <Fact>
    Public Sub EditingPropertiesReachesPropertiesChanged()
        Dim encoder As New CountingEncoder
        encoder.Properties.Add("Delimiter", "CR")
        encoder.Properties("Delimiter") = "LF"
        ' Both Add and setting an item through the indexer count as changes: 1 and then 2.
        Assert.Equal(2, encoder.Changes)
        Assert.True(encoder.Properties.Remove("Delimiter"))
        Assert.Equal(3, encoder.Changes)
        Dim old As EncoderProperties = encoder.Properties
        encoder.Properties = Nothing
        ' Replacing the collection with Nothing counts as one change and leaves an empty
        ' collection, not Nothing.
        Assert.Equal(4, encoder.Changes)
        old.Clear()
        ' Once replaced, the old collection no longer reports to the encoder, so clearing it adds
        ' nothing.
        Assert.Equal(4, encoder.Changes)
        Assert.Empty(encoder.Properties)
    End Sub

End Class
