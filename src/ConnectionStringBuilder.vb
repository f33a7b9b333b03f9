Imports System
Imports System.ComponentModel
Imports Rendatro.Communication.Localization
Imports System.ComponentModel.Design.Serialization
Imports System.CodeDom
Imports System.IO.Ports
Imports System.Collections

''' <summary>
''' Connection string builder
''' </summary>
<Serializable()>
<DefaultProperty("ConnectionString")>
Public Class ConnectionStringBuilder

#Region " Private constants "
    ''' <summary>
    ''' These are resource key prefixes for the localized attributes. For example, N &amp;
    ''' "EthernetHost" gives "Attr.DisplayName.EthernetHost".
    ''' </summary>
    Private Const C_MAIN As String = "Attr.Category.Settings"
    Private Const C_RS As String = "Attr.Category.RS232"
    Private Const C_TCP As String = "Attr.Category.TCP"
    Private Const N As String = "Attr.DisplayName."
    Private Const D As String = "Attr.Description."
#End Region

#Region " Private vars "
    Private _MediumType As MediumType = MediumType.None
    ''' <summary>
    ''' The default host is this machine's loopback address, as the DefaultValue of EthernetHost.
    ''' </summary>
    Private _EthernetHost As String = "127.0.0.1"
    Private _EthernetPort As Int32 = 4001
    Private _SerialPortName As String = "COM1"
    Private _SerialBaudRate As SerialBaudRate = SerialBaudRate.BR_9600
    Private _SerialParity As Parity = Parity.None
    Private _SerialDataBits As SerialDataBits = SerialDataBits.DB_8
    Private _SerialStopBits As StopBits = StopBits.One
    Private _SerialHandshake As Handshake = Handshake.None
#End Region

#Region " Init "
    ''' <summary>
    ''' Creates a new ConnectionStringBuilder instance
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new ConnectionStringBuilder instance
    ''' </summary>
    ''' <param name="connectionString">a valid connection string as source</param>
    Public Sub New(ByVal connectionString As String)
        ' The result is ignored. On a bad string the instance keeps its defaults plus whatever
        ' fields were parsed before the failure.
        Me.TryCastString(connectionString)
    End Sub
    ''' <summary>
    ''' Creates a new ConnectionStringBuilder instance for ETHERNET
    ''' </summary>
    ''' <param name="host">the host name / ip address</param>
    ''' <param name="port">the tcp/ip port </param>
    Public Sub New(ByVal host As String, ByVal port As Int32)
        Me.MediumType = MediumType.Ethernet
        Me.EthernetHost = host
        Me.EthernetPort = port
    End Sub
    ''' <summary>
    ''' Creates a new ConnectionStringBuilder instance for SERIAL COMMUNICATION
    ''' </summary>
    ''' <param name="portName">name of System.IO.Ports.SerialPort.PortName property of the SerialPort to use.</param>
    ''' <param name="baudRate">baud rate of System.IO.Ports.SerialPort for use</param>
    ''' <param name="parity">parity bit configuration</param>
    ''' <param name="dataBits">number of databits in a data word</param>
    ''' <param name="stopBits">number of stop bit used to indicate end of frame.</param>
    Public Sub New(ByVal portName As String, ByVal baudRate As SerialBaudRate, ByVal parity As Parity, ByVal dataBits As SerialDataBits, ByVal stopBits As StopBits)
        Me.MediumType = MediumType.Serial
        Me.SerialBaudRate = baudRate
        Me.SerialDataBits = dataBits
        ' Nothing for an enum is its zero value, Handshake.None. Handshake is not a parameter
        ' here.
        Me.SerialHandshake = Nothing
        Me.SerialParity = parity
        Me.SerialPortName = portName
        Me.SerialStopBits = stopBits
    End Sub
#End Region

#Region " Factory MEthods "
    ''' <summary>
    ''' Creates a new ConnectionStringBuilder instance for ETHERNET
    ''' </summary>
    ''' <param name="host">the host name / ip address</param>
    ''' <param name="port">the tcp/ip port </param>
    Public Shared Function Create(ByVal host As String, ByVal port As Int32) As ConnectionStringBuilder
        Return New ConnectionStringBuilder(host, port)
    End Function
    ''' <summary>
    ''' Creates a new ConnectionStringBuilder instance for SERIAL COMMUNICATION
    ''' </summary>
    ''' <param name="portName">name of System.IO.Ports.SerialPort.PortName property of the SerialPort to use.</param>
    ''' <param name="baudRate">baud rate of System.IO.Ports.SerialPort for use</param>
    ''' <param name="parity">parity bit configuration</param>
    ''' <param name="dataBits">number of databits in a data word</param>
    ''' <param name="stopBits">number of stop bit used to indicate end of frame.</param>
    Public Shared Function Create(ByVal portName As String, ByVal baudRate As SerialBaudRate, ByVal parity As Parity, ByVal dataBits As SerialDataBits, ByVal stopBits As StopBits) As ConnectionStringBuilder
        Return New ConnectionStringBuilder(portName, baudRate, parity, dataBits, stopBits)
    End Function

    ''' <summary>
    ''' Parse input string to connection string builder
    ''' </summary>
    <DebuggerHidden()>
    Public Shared Function Parse(ByVal connectionString As String) As ConnectionStringBuilder
        Dim b As New ConnectionStringBuilder
        ' As with the string constructor, failure is not reported, so use IsValid to check first.
        b.TryCastString(connectionString)
        Return b
    End Function
    ''' <summary>
    ''' Check connection string
    ''' </summary>
    <DebuggerHidden()>
    Public Shared Function IsValid(ByVal connectionString As String) As Boolean
        Dim b As New ConnectionStringBuilder
        Return b.TryCastString(connectionString)
    End Function
    ''' <summary>
    ''' Check connection string
    ''' </summary>
    <DebuggerHidden()>
    Public Overridable Function IsValid() As Boolean
        ' This is a round trip: it formats the current fields and parses them in a fresh builder.
        ' A host of "a;b" gives "Ethernet;a;b;4001", so the port field reads "b" and the check
        ' fails.
        Return ConnectionStringBuilder.IsValid(Me.GetConnectionString)
    End Function

#End Region

#Region " Cast string "
    ''' <summary>
    ''' Cast string information to this instance
    ''' </summary>
    ''' <param name="connectionString">input string</param>
    ''' <returns>Result</returns>
    <DebuggerHidden()>
    Protected Friend Overridable Function TryCastString(ByVal connectionString As String) As Boolean
        SyncLock Me
            ' Nothing or an empty string returns False and leaves all fields unchanged.
            If String.IsNullOrEmpty(connectionString) Then Return False
            ' Fields are read by position. "Serial;COM1;BR_9600;None;DB_8;One;None" has 7 parts
            ' and "Ethernet;host;4001" has 3. Any parts beyond those are ignored.
            Dim info() As String = connectionString.Split(New Char() {";"c})
            Try
                ' Enum.Parse here is case-sensitive. It also accepts numeric text such as "5",
                ' whether or not MediumType defines that value.
                _MediumType = CType([Enum].Parse(GetType(MediumType), info(0)), MediumType)
            Catch ex As Exception
                _MediumType = MediumType.None
                Return False
            End Try

            Try
                Select Case _MediumType
                    Case MediumType.None
                        Return True
                    Case MediumType.Serial
                        ' Only a minimum count is checked. Fields are assigned in order, so an
                        ' exception part way through leaves _MediumType and the earlier fields
                        ' updated while False is returned.
                        If info.Length < 7 Then Return False
                        _SerialPortName = info(1)
                        ' The text must be member names such as BR_9600 or DB_8, the same form
                        ' GetConnectionString writes with ToString.
                        _SerialBaudRate = CType([Enum].Parse(GetType(SerialBaudRate), info(2)), SerialBaudRate)
                        _SerialParity = CType([Enum].Parse(GetType(System.IO.Ports.Parity), info(3)), System.IO.Ports.Parity)
                        _SerialDataBits = CType([Enum].Parse(GetType(SerialDataBits), info(4)), SerialDataBits)
                        _SerialStopBits = CType([Enum].Parse(GetType(StopBits), info(5)), System.IO.Ports.StopBits)
                        _SerialHandshake = CType([Enum].Parse(GetType(Handshake), info(6)), System.IO.Ports.Handshake)
                        Return True
                    Case MediumType.Ethernet
                        If info.Length < 3 Then Return False
                        _EthernetHost = info(1)
                        ' Non-numeric or out-of-range text throws and becomes False below. Any
                        ' Int32, including a negative one, is stored as given.
                        _EthernetPort = Int32.Parse(info(2))
                        Return True
                    Case Else
                        ' This is reached for a numeric medium that MediumType does not define.
                        Return False
                End Select
            Catch ex As Exception
                Return False
            End Try
        End SyncLock
    End Function
#End Region

#Region " Get Connectionstring "
    ''' <summary>
    ''' Create output string
    ''' </summary>
    ''' <returns>Result</returns>
    <DebuggerHidden()>
    Protected Overridable Function GetConnectionString() As String
        SyncLock Me
            Select Case _MediumType
                Case MediumType.None
                    ' This gives just "None", matching the DefaultValue of ConnectionString.
                    Return String.Format("{0}", Rendatro.Communication.MediumType.None.ToString)
                Case MediumType.Serial
                    ' The field order must match the indexes read in TryCastString, so output and
                    ' parsing stay in step. Example: "Serial;COM1;BR_9600;None;DB_8;One;None".
                    Return String.Format("{0};{1};{2};{3};{4};{5};{6}",
                                         Rendatro.Communication.MediumType.Serial.ToString,
                                         _SerialPortName,
                                         _SerialBaudRate.ToString,
                                         _SerialParity.ToString,
                                         _SerialDataBits.ToString,
                                         _SerialStopBits.ToString,
                                         _SerialHandshake.ToString)
                Case MediumType.Ethernet
                    Return String.Format("{0};{1};{2}",
                                         Rendatro.Communication.MediumType.Ethernet.ToString,
                                         _EthernetHost,
                                         _EthernetPort.ToString)
                Case Else
                    ' An undefined medium gives an empty string, which TryCastString rejects, so
                    ' IsValid returns False.
                    Return String.Empty
            End Select
        End SyncLock
    End Function

    ''' <summary>
    ''' Connection string
    ''' </summary>
    <CategoryEx(C_MAIN), DisplayNameEx(N & "ConnectionString"), DescriptionEx(D & "ConnectionString")>
    <Browsable(True), Bindable(True)>
    <DefaultValue("None")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public ReadOnly Property ConnectionString() As String
        <DebuggerHidden()>
        Get
            ' The string is rebuilt on each read. There is no setter, so load a string through the
            ' constructor or Parse.
            Return Me.GetConnectionString
        End Get
    End Property

#End Region

#Region " Medium "
    ''' <summary>
    ''' How follow properties will be used.
    ''' </summary>
    <CategoryEx(C_MAIN), DisplayNameEx(N & "MediumType"), DescriptionEx(D & "MediumType")>
    <Bindable(True)>
    <DefaultValue(GetType(MediumType), "None")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Overridable Property MediumType() As MediumType
        Get
            Return _MediumType
        End Get
        Set(ByVal value As MediumType)
            ' Switching medium keeps the other medium's fields. Only the selected medium's fields
            ' appear in ConnectionString.
            _MediumType = value
        End Set
    End Property

#End Region

#Region " EthernetHost "
    ''' <summary>
    ''' The host name of remote Ethernet device
    ''' </summary>
    <CategoryEx(C_TCP), DisplayNameEx(N & "EthernetHost"), DescriptionEx(D & "EthernetHost")>
    <Bindable(True)>
    <DefaultValue("127.0.0.1")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Property EthernetHost() As String
        Get
            Return _EthernetHost
        End Get
        Set(ByVal value As String)
            ' The host is stored as given. A ';' in it shifts the fields when the string is parsed
            ' back.
            _EthernetHost = value
        End Set
    End Property

    ''' <summary>
    ''' Tcp port of remote Ethernet device
    ''' </summary>
    <CategoryEx(C_TCP), DisplayNameEx(N & "EthernetPort"), DescriptionEx(D & "EthernetPort")>
    <Bindable(True)>
    <DefaultValue(4001)>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Property EthernetPort() As Int32
        Get
            Return _EthernetPort
        End Get
        Set(ByVal value As Int32)
            _EthernetPort = value
        End Set
    End Property

#End Region

#Region " Serial Port "

    ''' <summary>
    ''' Serial port name
    ''' </summary>
    <CategoryEx(C_RS), DisplayNameEx(N & "SerialPortName"), DescriptionEx(D & "SerialPortName")>
    <Bindable(True)>
    <DefaultValue("COM1")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    <TypeConverter(GetType(ConnectionStringBuilder.PortNameConverter))>
    Public Property SerialPortName() As String
        Get
            Return _SerialPortName
        End Get
        Set(ByVal value As String)
            ' The same rule as for the host applies: a ';' in the name breaks parsing of the
            ' serial fields.
            _SerialPortName = value
        End Set
    End Property

    ''' <summary>
    ''' Serial port baud rate
    ''' </summary>
    <CategoryEx(C_RS), DisplayNameEx(N & "SerialBaudRate"), DescriptionEx(D & "SerialBaudRate")>
    <Bindable(True)>
    <DefaultValue(GetType(SerialBaudRate), "BR_9600")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Property SerialBaudRate() As SerialBaudRate
        Get
            Return _SerialBaudRate
        End Get
        Set(ByVal value As SerialBaudRate)
            _SerialBaudRate = value
        End Set
    End Property
    ''' <summary>
    ''' Serial port parity
    ''' </summary>
    <CategoryEx(C_RS), DisplayNameEx(N & "SerialParity"), DescriptionEx(D & "SerialParity")>
    <Bindable(True)>
    <DefaultValue(GetType(Parity), "None")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Property SerialParity() As Parity
        Get
            Return _SerialParity
        End Get
        Set(ByVal value As Parity)
            _SerialParity = value
        End Set
    End Property

    ''' <summary>
    ''' Serial port data bits
    ''' </summary>
    <CategoryEx(C_RS), DisplayNameEx(N & "SerialDataBits"), DescriptionEx(D & "SerialDataBits")>
    <Bindable(True)>
    <DefaultValue(GetType(SerialDataBits), "DB_8")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Property SerialDataBits() As SerialDataBits
        Get
            Return _SerialDataBits
        End Get
        Set(ByVal value As SerialDataBits)
            _SerialDataBits = value
        End Set
    End Property
    ''' <summary>
    ''' Serial port stop bits
    ''' </summary>
    <CategoryEx(C_RS), DisplayNameEx(N & "SerialStopBits"), DescriptionEx(D & "SerialStopBits")>
    <Bindable(True)>
    <DefaultValue(GetType(StopBits), "One")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Property SerialStopBits() As StopBits
        Get
            Return _SerialStopBits
        End Get
        Set(ByVal value As StopBits)
            _SerialStopBits = value
        End Set
    End Property
    ''' <summary>
    ''' Serial port handshake
    ''' </summary>
    <CategoryEx(C_RS), DisplayNameEx(N & "SerialHandshake"), DescriptionEx(D & "SerialHandshake")>
    <Bindable(True)>
    <DefaultValue(GetType(Handshake), "None")>
    <RefreshProperties(RefreshProperties.All)>
    <NotifyParentProperty(True)>
    Public Overridable Property SerialHandshake() As Handshake
        Get
            Return _SerialHandshake
        End Get
        Set(ByVal value As Handshake)
            _SerialHandshake = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns a System.String that represents the current System.Object (connection string).
    ''' </summary>
    ''' <returns>A System.String that represents the current System.Object (connection string).</returns>
    Public Overrides Function ToString() As String
        ' Returns the connection string, so ToString output can be passed back to Parse.
        Return ConnectionString
    End Function

#Region " PortNameConverter "
    ''' <summary>
    ''' Returns a list of COM port names
    ''' </summary>
    Protected Friend NotInheritable Class PortNameConverter
        Inherits StringConverter

        ''' <summary>
        ''' Specifies that this stringconverter supports a dropdown-list.
        ''' </summary>
        ''' <param name="context">[in] An instance of a TypeDescriptor object.</param>
        ''' <returns>True, if the class should find a list of items, otherwise false.</returns>
        ''' <remarks>Override GetStandardValuesSupported to specify that you support a dropdown list.</remarks>
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            ' Enables the drop-down list in the property grid.
            Return True
        End Function

        ''' <summary>
        ''' Returns a list COM-Ports
        ''' </summary>
        ''' <param name="context">[in] An instance of an ITypeDescriptorContext object to search information.</param>
        ''' <returns>A list with all COM-Ports.</returns>
        ''' <remarks>Override GetStandardValues if you would like to provide a list of ports for a property.</remarks>
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection

            Dim ArPorts As New ArrayList  ' List which stores the port names

            ' This is a fixed list from COM1 to COM254. It does not reflect the ports present on
            ' the machine.
            For Counter As Integer = 1 To 254
                ArPorts.Add(String.Format("COM{0}", Counter.ToString))
            Next Counter

            ' Returns the ports
            Return New TypeConverter.StandardValuesCollection(ArPorts)
        End Function

        ''' <summary>
        ''' Specifies that only the values from the list are allowed.
        ''' </summary>
        ''' <param name="context">[in] An instance of an ITypeDescriptorContext object to search information.</param>
        ''' <returns><b>true</b> if the standard-values are exclusive, otherwise <b>false</b>.</returns>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            ' The property grid accepts only names from the list. Code that assigns SerialPortName
            ' directly is not limited by it.
            Return True
        End Function

    End Class
#End Region

End Class
