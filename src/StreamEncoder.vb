Imports Rendatro.Communication.Common
Imports System.Text

''' <summary>
''' Data Encoding transformation (string - byte)
''' </summary>
Partial Public MustInherit Class StreamEncoder
    Implements IStreamEncoder

    ''' <summary>
    ''' Exposes this instance typed as IStreamEncoder, so protected interface members such as
    ''' OnReceivedEvent can be called through it.
    ''' </summary>
    Protected Friend ReadOnly IStreamEncoder As IStreamEncoder = Me

    ''' <summary>
    ''' The data text encoding
    ''' </summary>
    Protected _textEncoding As Encoding = Me.DefaultTextEncoding

    ''' <summary>
    ''' Current Stream provider
    ''' </summary>
    Protected _provider As IStreamProvider

    ''' <summary>
    ''' Initializes a new instance of the StreamEncoder class
    ''' </summary>
    Protected Sub New()
        ' Assigning the WithEvents field hooks _properties_Changed. PropertiesChanged is not
        ' called during construction.
        _properties = New EncoderProperties
    End Sub

    ''' <summary>
    ''' Gets newly created instance of encoder
    ''' </summary>
    Public Overridable Function GetEncoder() As IStreamEncoder
        ' Returns this same instance, not a copy, unless a derived class overrides it.
        Return Me
    End Function

    ''' <summary>
    ''' Occurs when encoder received any data
    ''' </summary>
    Public Event ReceivedEvent As StreamTrafficEventHandler Implements IStreamEncoder.ReceivedEvent
    ''' <summary>
    ''' Occurs when encoder timeout reached
    ''' </summary>
    Public Event RespondTimeoutEvent As RespondTimeoutEventHandler Implements IStreamEncoder.RespondTimeoutEvent

    ''' <summary>
    ''' Internal use only.
    ''' </summary>
    Protected Overridable Sub OnReceivedEvent(ByVal bytes() As Byte) Implements IStreamEncoder.OnReceivedEvent
        RaiseEvent ReceivedEvent(bytes)
    End Sub

    ''' <summary>
    ''' Internal use only.
    ''' </summary>
    Protected Overridable Sub OnRespondTimeoutEvent() Implements IStreamEncoder.OnRespondTimeoutEvent
        RaiseEvent RespondTimeoutEvent()
    End Sub

    ''' <summary>
    ''' Gets or sets the text encoding
    ''' </summary>
    Public Overridable Property TextEncoding() As Encoding Implements IStreamEncoder.TextEncoding
        Get
            Return _textEncoding
        End Get
        Set(ByVal value As Encoding)
            ' Nothing resets to code page 1250, so the base getter never returns Nothing.
            If value Is Nothing Then value = Me.DefaultTextEncoding
            _textEncoding = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the full type name
    ''' </summary>
    Protected ReadOnly Property TypeFullName() As String
        Get
            Return Me.GetType.FullName
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the current stream provider 
    ''' </summary>
    Protected Property Provider() As IStreamProvider Implements IStreamEncoder.Provider
        Get
            Return _provider
        End Get
        Set(ByVal value As IStreamProvider)
            _provider = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the current encoding value (codepage index)
    ''' </summary>
    Protected ReadOnly Property CodepageOfTextEncoding() As Integer
        Get
            ' The -1 covers an overriding TextEncoding that returns Nothing.
            If Me.TextEncoding Is Nothing Then Return -1
            Return Me.TextEncoding.CodePage
        End Get
    End Property

    ''' <summary>
    ''' Encoder properties
    ''' </summary>
    Public Property Properties() As EncoderProperties Implements IStreamEncoder.Properties
        Get
            Return _properties
        End Get
        Set(ByVal value As EncoderProperties)
            ' Assigning the WithEvents field moves the Changed handler to the new set. Edits to
            ' the previous set no longer reach PropertiesChanged.
            If value Is Nothing Then value = New EncoderProperties()
            _properties = value
            PropertiesChanged()
        End Set
    End Property
    Private Sub _properties_Changed() Handles _properties.Changed
        PropertiesChanged()
    End Sub
    Private WithEvents _properties As EncoderProperties


#Region " Static members "
    ''' <summary>
    ''' Empty StreamEncoder (nothing happens)
    ''' </summary>
    Public Shared ReadOnly Property Empty() As StreamEncoder
        Get
            ' Each read creates a new instance.
            Return New EmptyEncoder
        End Get
    End Property

    Public Shared ReadOnly Property DefaultTextEncoding() As Encoding
        Get
            ' This is evaluated on each read. The field default and every Nothing assignment use
            ' this code page.
            Return System.Text.Encoding.GetEncoding(1250)
        End Get
    End Property
#End Region
End Class
