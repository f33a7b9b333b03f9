Namespace Plugins

''' <summary>Delegate for async call of assembly examining.</summary>
''' <param name="count">Count of plugins found in examined assembly.</param>
Public Delegate Sub AsyncFindResult(ByVal count As Integer)

''' <summary>Enumeration of types of plugins availible to search assemblies for.</summary>
Public Enum ExamineType
    ''' <summary>Search for classes.</summary>
    [Class] = 0
    ''' <summary>Search for classes that has specyfic interface.</summary>
    HasInterface = 1
    ''' <summary>Search for classes that inherits from specyfic class.</summary>
    HasBaseClass = 2
End Enum

''' <summary>Structure that holds information about plugin type and location.</summary>
Public Structure PluginFound
    ''' <summary>File path of the assembly (max 200 characters).</summary>
    Public AssemblyPath As String
    ''' <summary>Name of the plugin class (max 100 characters).</summary>
    Public ClassName As String
End Structure

End Namespace
