Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>Waiting, text and loopback peers shared by the tests.</summary>
Module TestHelpers

    ''' <summary>Waits up to ten seconds for the condition.</summary>
    Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew
        Do Until condition()
            If watch.Elapsed.TotalSeconds > 10 Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    Function Bytes(ByVal text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text)
    End Function

    Function Text(ByVal data() As Byte) As String
        Return Encoding.ASCII.GetString(data)
    End Function

    ''' <summary>Reads the given count of bytes from a test client, or fails.</summary>
    Function ReadBytes(ByVal client As TcpClient, ByVal length As Integer) As Byte()
        Dim buffer(length - 1) As Byte
        client.GetStream.ReadTimeout = 10000
        client.GetStream.ReadExactly(buffer, 0, length)
        Return buffer
    End Function

    ''' <summary>A listener on a free loopback port.</summary>
    Function NewListener() As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Return listener
    End Function

    Function PortOf(ByVal listener As TcpListener) As Integer
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>An echoing device on a loopback port; returns its connection string.</summary>
    Function StartEchoDevice() As String
        Dim listener As TcpListener = NewListener()
        Dim running As Task = Echo(listener)
        Return "Ethernet;127.0.0.1;" & PortOf(listener)
    End Function

    Private Async Function Echo(ByVal listener As TcpListener) As Task
        Do
            Dim client As TcpClient = Await listener.AcceptTcpClientAsync()
            Dim copying As Task = client.GetStream.CopyToAsync(client.GetStream)
        Loop
    End Function

End Module
