''' <summary>
''' Data Encoder properties
''' </summary>
Public Class EncoderProperties
    Inherits Dictionary(Of String, String)

    ''' <summary>
    ''' Changed event
    ''' </summary>
    Public Event Changed()

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copy constructor
    ''' </summary>
    ''' <param name="properties">takes values from this object</param>
    Public Sub New(ByVal properties As EncoderProperties)
        ' Copies the entries only. Handlers of the source's Changed event are not carried over.
        MyBase.New(properties)
    End Sub

    ''' <summary>
    ''' Add property
    ''' </summary>
    ''' <param name="key">KEY</param>
    ''' <param name="value">VALUE</param>
    Public Overloads Sub Add(ByVal key As String, ByVal value As String)
        ' Changed is raised only after a successful add, because a duplicate key throws first.
        ' Calls made through a Dictionary reference skip Changed.
        MyBase.Add(key, value)
        RaiseEvent Changed()
    End Sub
    ''' <summary>
    ''' Clear all properties
    ''' </summary>
    Public Overloads Sub Clear()
        MyBase.Clear()
        RaiseEvent Changed()
    End Sub
    ''' <summary>
    ''' Removes property by key
    ''' </summary>
    ''' <param name="key">key of property</param>
    ''' <returns>Result of remove process</returns>
    Public Overloads Function Remove(ByVal key As String) As Boolean
        Dim removed As Boolean = MyBase.Remove(key)
        If removed Then RaiseEvent Changed()
        Return removed
    End Function

    ''' <summary>
    ''' Indexer
    ''' </summary>
    ''' <param name="key">key</param>
    Public Overloads Default Property Item(ByVal key As String) As String
        Get
            Return MyBase.Item(key)
        End Get
        Set(ByVal Value As String)
            ' Adds or replaces the entry, and raises Changed even when the value is the same.
            MyBase.Item(key) = Value
            RaiseEvent Changed()
        End Set
    End Property

End Class
