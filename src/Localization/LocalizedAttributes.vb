Imports System.ComponentModel
Imports System.Resources

Namespace Localization

''' <summary>Gives the texts of the localized attributes from the library's resources.</summary>
Public NotInheritable Class RuntimeLocalization

    Private Shared ReadOnly _resources As New ResourceManager("Rendatro.Communication.AttributeTexts", GetType(RuntimeLocalization).Assembly)

    ''' <summary>Set by an application to translate the attribute texts at runtime; called with the attribute and the library's text.</summary>
    Public Shared GetLocalizedString As GetLocalizedStringDelegate

    Private Sub New()
    End Sub

    ''' <summary>Returns the text for a resource key (the key itself when there is none), passed through GetLocalizedString when it is set.</summary>
    Friend Shared Function GetText(ByVal attr As Attribute, ByVal key As String) As String
        Dim text As String = If(_resources.GetString(key), key)
        Dim localize As GetLocalizedStringDelegate = GetLocalizedString
        Return If(localize Is Nothing, text, localize(attr, text))
    End Function

End Class

''' <summary>Category attribute whose text comes from the library's resources.</summary>
<AttributeUsage(AttributeTargets.All)>
Public Class CategoryExAttribute
    Inherits CategoryAttribute

    Public Sub New(ByVal key As String)
        MyBase.New(key)
    End Sub

    Protected Overrides Function GetLocalizedString(ByVal value As String) As String
        Return RuntimeLocalization.GetText(Me, value)
    End Function

End Class

''' <summary>Display name attribute whose text comes from the library's resources.</summary>
<AttributeUsage(AttributeTargets.All)>
Public Class DisplayNameExAttribute
    Inherits DisplayNameAttribute

    Public Sub New(ByVal key As String)
        MyBase.New(key)
    End Sub

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return RuntimeLocalization.GetText(Me, DisplayNameValue)
        End Get
    End Property

End Class

''' <summary>Description attribute whose text comes from the library's resources.</summary>
<AttributeUsage(AttributeTargets.All)>
Public Class DescriptionExAttribute
    Inherits DescriptionAttribute

    Public Sub New(ByVal key As String)
        MyBase.New(key)
    End Sub

    Public Overrides ReadOnly Property Description() As String
        Get
            Return RuntimeLocalization.GetText(Me, DescriptionValue)
        End Get
    End Property

End Class

End Namespace
