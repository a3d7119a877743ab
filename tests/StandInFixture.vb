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

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class
