Namespace Service.Manager
''' <summary>Login settings of the server.</summary>
Public Interface ILogin

    ''' <summary>
    ''' Server implements this privately; read and write it through Server.Login.
    ''' </summary>
    Property Username() As String

    Property Password() As String

End Interface
End Namespace
