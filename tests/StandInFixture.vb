Imports System.Net
Imports StandIn

''' <summary>
''' The stand-in, started in-process on a free port for a test class, and the proxy that points
''' the libraries at it.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public ReadOnly Server As StandInServer = StandInServer.Start()
    Public ReadOnly Proxy As New WebProxy("http://127.0.0.1:" & Server.Port)

    ''' <summary>
    ''' A proxy on a port that nothing listens on, so every request through it fails to connect.
    ''' </summary>
    Public Shared Function ClosedProxy() As WebProxy
        Dim closed As New Sockets.TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        Return New WebProxy("http://127.0.0.1:" & port)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class
