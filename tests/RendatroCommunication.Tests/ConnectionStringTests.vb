Imports System.ComponentModel
Imports System.IO.Ports
Imports Rendatro.Communication.Localization
Imports Xunit

''' <summary>Connection strings and property-grid texts.</summary>
Public Class ConnectionStringTests

    ''' <summary>
    ''' Builds one Ethernet and one serial string, then checks that the exact text comes back after
    ''' parsing it or passing it to the constructor.
    ''' </summary>
    <Fact>
    Public Sub BuildersGiveStringsThatParseBack()
        ' The Ethernet form is three semicolon-separated fields: the medium name, the host, and
        ' the port as a decimal number.
        Dim ethernet As ConnectionStringBuilder = ConnectionStringBuilder.Create("10.1.2.3", 502)
        Assert.Equal("Ethernet;10.1.2.3;502", ethernet.ConnectionString)
        Dim serial As ConnectionStringBuilder = ConnectionStringBuilder.Create("COM3", SerialBaudRate.BR_19200, Parity.Even, SerialDataBits.DB_7, StopBits.Two)
        ' The serial form has seven fields. The last one, None, is a value this Create call never
        ' sets, yet it still appears in the string.
        Assert.Equal("Serial;COM3;BR_19200;Even;DB_7;Two;None", serial.ToString)
        Assert.True(serial.IsValid)
        Dim parsed As ConnectionStringBuilder = ConnectionStringBuilder.Parse(serial.ConnectionString)
        Assert.Equal(MediumType.Serial, parsed.MediumType)
        Assert.Equal(Parity.Even, parsed.SerialParity)
        ' Comparing the whole re-serialised string proves that every field survives the round
        ' trip, not only the ones checked above.
        Assert.Equal(serial.ConnectionString, parsed.ConnectionString)
        Assert.Equal(502, New ConnectionStringBuilder(ethernet.ToString).EthernetPort)
    End Sub

    ''' <summary>
    ''' Rejected cases in order: a non-numeric port, a missing port, too few serial fields, DB_9 as
    ''' data bits, a numeric medium, a misspelled medium, and an empty string.
    ''' </summary>
    <Theory>
    <InlineData("Ethernet;host;abc")>
    <InlineData("Ethernet;host")>
    <InlineData("Serial;COM1;BR_9600;None")>
    <InlineData("Serial;COM1;BR_9600;None;DB_9;One;None")>
    <InlineData("5;host;4001")>
    <InlineData("Ethernets;host;4001")>
    <InlineData("")>
    Public Sub InvalidStringsAreNotValid(ByVal connectionString As String)
        ' This is the shared overload that takes a string, not the instance property used on the
        ' serial builder above.
        Assert.False(ConnectionStringBuilder.IsValid(connectionString))
    End Sub

    <Fact>
    Public Sub PropertyGridShowsResourceTextsAndTheApplicationsTranslation()
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(New ConnectionStringBuilder)
        Dim host As PropertyDescriptor = properties("EthernetHost")
        Assert.Equal("Ethernet (TCP/IP)", host.Category)
        Assert.Equal("Host", host.DisplayName)
        Assert.Equal("Host name or IP address of the remote Ethernet device.", host.Description)
        Assert.Equal("Serial port (RS232)", properties("SerialBaudRate").Category)
        ' The port list does not depend on the machine: it always holds exactly 254 names, and the
        ' last one is COM254.
        Dim ports As ICollection = properties("SerialPortName").Converter.GetStandardValues()
        Assert.Equal(254, ports.Count)
        Assert.Contains("COM254", ports.Cast(Of String))
        Try
            ' The hook gets the attribute and its resource text. Here only display names are
            ' bracketed, so the description check below shows that other texts pass through
            ' unchanged.
            RuntimeLocalization.GetLocalizedString = Function(attr, value) If(TypeOf attr Is DisplayNameAttribute, "[" & value & "]", value)
            ' A fresh descriptor is read after the hook is set, so the display name goes through
            ' the translation.
            Dim port As PropertyDescriptor = TypeDescriptor.GetProperties(New ConnectionStringBuilder)("EthernetPort")
            Assert.Equal("[Port]", port.DisplayName)
            Assert.Equal("TCP port of the remote Ethernet device.", port.Description)
        Finally
            ' The hook is shared state, so it is reset in Finally to keep other tests seeing plain
            ' resource texts even if an assertion fails.
            RuntimeLocalization.GetLocalizedString = Nothing
        End Try
    End Sub

End Class
