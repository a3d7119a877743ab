' Defines the markSongDownloadedEx call, which reports a downloaded song by its stream server ID,
' stream key and song ID. The request class names the method and, unlike the plain lookup calls,
' also overrides GetClientFix to return GroovesharkClient.JSQueue. The response carries header,
' fault and a MyResult whose Result flag holds the boolean answer from the reply.
Namespace Functions
    ''' <summary>
    ''' markSongDownloadedExParams is the request parameter type and markSongDownloadedExResponse the reply type.
    ''' </summary>
    Public Class markSongDownloadedEx
        Public Class markSongDownloadedExParams
            ''' <summary>
            ''' The stream server ID and key are strings and songID is an integer; they stay Nothing
            ''' or 0 until the caller sets them.
            ''' </summary>
            Public streamServerID As String
            Public streamKey As String
            Public songID As Integer
        End Class

        Public Class markSongDownloadedExRequest
            Inherits CalleTra.Groove.GroovesharkRequestBuilder(Of markSongDownloadedEx.markSongDownloadedExParams, markSongDownloadedEx.markSongDownloadedExResponse)

            Public Sub New(ByVal client As GroovesharkClient)
                MyBase.New(client)
            End Sub

            Protected Overrides Function GetMethodName() As String
                Return "markSongDownloadedEx"
            End Function
            
            ''' <summary>
            ''' Supplies the shared GroovesharkClient.JSQueue value as this request's GrooveFix; the
            ''' queue-related calls in this namespace return the same value, so a change to JSQueue
            ''' affects all of them together.
            ''' </summary>
            Protected Overrides Function GetClientFix() As GrooveFix
                Return GroovesharkClient.JSQueue
            End Function
        End Class

        Public Class MyResult
            Public Result As Boolean
        End Class
        Public Class markSongDownloadedExResponse : Implements IJsonResponse
            Private _header As JsonResponseHeader
            Public Property header As JsonResponseHeader Implements IJsonResponse.header
                Get
                    Return _header
                End Get
                Set(ByVal value As JsonResponseHeader)
                    _header = value
                End Set
            End Property

            Private _fault As JsonResponseFault
            Public Property fault As JsonResponseFault Implements IJsonResponse.fault
                Get
                    Return _fault
                End Get
                Set(ByVal value As JsonResponseFault)
                    _fault = value
                End Set
            End Property

            Private _result As MyResult
            Public Property result() As MyResult
                Get
                    Return _result
                End Get
                Set(ByVal value As MyResult)
                    _result = value
                End Set
            End Property
        End Class
    End Class
End Namespace
