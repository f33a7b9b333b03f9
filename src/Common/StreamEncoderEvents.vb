Imports Rendatro.Communication.Plugins

Namespace Common
''' <summary>Represents the method that will handle events with byte array parameter. Use for traffick binary data.</summary>
''' <param name="bytes">Byte array for handling traffic.</param>
Public Delegate Sub StreamTrafficEventHandler(ByVal bytes() As Byte)

''' <summary>Represents the method that will handle event when communication is timeout.</summary>
Public Delegate Sub RespondTimeoutEventHandler()

End Namespace
