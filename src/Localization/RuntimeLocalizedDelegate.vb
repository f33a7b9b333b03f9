Namespace Localization

''' <summary>Delegate for delegate sub that will be used for getting localized strings when using components and localization at runtime.</summary>
''' <param name="attr">Attribute instance for which the translation is wanted (can be <see cref="System.ComponentModel.CategoryAttribute">CategoryAttribute</see> / <see cref="System.ComponentModel.DescriptionAttribute">DescriptionAttribute</see>).</param>
''' <param name="value">Original text that needs to be localized (if possible).</param>
Public Delegate Function GetLocalizedStringDelegate(ByVal attr As Attribute, ByVal value As String) As String

End Namespace
