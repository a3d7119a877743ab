' Defines the markSongQueueSongPlayed call, which reports a played song in a song queue. Params
' holds the stream server, stream key and song ID, together with the queue song ID and queue ID.
' Request names the method and returns GroovesharkClient.JSQueue from GetClientFix, and Response
' holds header, fault and a MyResult with a boolean Result.
Namespace Functions
    Public Class markSongQueueSongPlayed
        Public Class Params
            Public streamServerID As String
            Public songID As Integer
            Public streamKey As String
            ''' <summary>
            ''' Starts at 1 rather than 0, so a caller that never sets it still sends 1 as the queue
            ''' song ID.
            ''' </summary>
            Public songQueueSongID As Integer = 1
            ''' <summary>
            ''' Unlike songQueueSongID, this ID is a string; it stays Nothing until the caller sets
            ''' it.
            ''' </summary>
            Public songQueueID As String
        End Class

        Public Class Request
            Inherits CalleTra.Groove.GroovesharkRequestBuilder(Of markSongQueueSongPlayed.Params, markSongQueueSongPlayed.Response)

            Public Sub New(ByVal client As GroovesharkClient)
                MyBase.New(client)
            End Sub

            Protected Overrides Function GetMethodName() As String
                Return "markSongQueueSongPlayed"
            End Function

            Protected Overrides Function GetClientFix() As GrooveFix
                Return GroovesharkClient.JSQueue
            End Function
        End Class

        Public Class MyResult
            Public Result As Boolean
        End Class
        Public Class Response : Implements IJsonResponse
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
