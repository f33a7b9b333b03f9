#Region " DeviceInfo "
''' <summary>
''' Device information class
''' </summary>
''' <seealso cref="T:Rendatro.Communication.Common.IDeviceInfo">for more details</seealso>
Public Class DeviceInfo
    Implements Common.IDeviceInfo
    ''' <summary>
    ''' Exposes this instance typed as IDeviceInfo, so derived and friend code can reach members
    ''' through the interface.
    ''' </summary>
    Protected Friend ReadOnly IDeviceInfo As Common.IDeviceInfo = Me
    Private _id As Long
    Private _name As String
    Private _type As String
    Private _version As String

#Region " Constructor "
    ''' <summary>
    ''' Create empty device information
    ''' </summary>
    Public Sub New()
        ' An empty device has ID 0 and empty strings rather than Nothing.
        Me.New(0L, String.Empty, String.Empty, String.Empty)
    End Sub
    ''' <summary>
    ''' Create device information
    ''' </summary>
    ''' <param name="id">device ID</param>
    ''' <param name="name">device name</param>
    ''' <param name="type">device type</param>
    ''' <param name="version">device version</param>
    Public Sub New(ByVal id As Long, ByVal name As String, ByVal type As String, ByVal version As String)
        ' All fields are set through SetDevice, so construction and later updates follow one path.
        SetDevice(id, name, type, version)
    End Sub
#End Region

#Region " DeviceInfo "
    ''' <summary>
    ''' Set values of device information
    ''' </summary>
    ''' <param name="id">device ID</param>
    ''' <param name="name">device name</param>
    ''' <param name="type">device type</param>
    ''' <param name="version">device version</param>
    Public Sub SetDevice(ByVal id As Long, ByVal name As String, ByVal type As String, ByVal version As String)
        ' Values are stored as given, and Nothing is not replaced. SetDevice is public, so the
        ' read-only properties can still change after construction, and holders of GetInfo see
        ' those changes.
        _id = id
        _name = name
        _type = type
        _version = version
    End Sub
    ''' <summary>
    ''' Get device information
    ''' </summary>
    ''' <returns>device information class</returns>
    Public Function GetInfo() As Common.IDeviceInfo
        ' Returns only IDeviceInfo
        Return Me
    End Function
#End Region

#Region " DeviceInfo properties "
    ''' <summary>
    ''' Device ID
    ''' </summary>
    Public ReadOnly Property ID() As Long Implements Common.IDeviceInfo.ID
        Get
            Return _id
        End Get
    End Property
    ''' <summary>
    ''' Device name
    ''' </summary>
    Public ReadOnly Property Name() As String Implements Common.IDeviceInfo.Name
        Get
            Return _name
        End Get
    End Property
    ''' <summary>
    ''' Device type
    ''' </summary>
    Public ReadOnly Property Type() As String Implements Common.IDeviceInfo.Type
        Get
            Return _type
        End Get
    End Property
    ''' <summary>
    ''' Device version
    ''' </summary>
    Public ReadOnly Property Version() As String Implements Common.IDeviceInfo.Version
        Get
            Return _version
        End Get
    End Property
#End Region

End Class
#End Region
