' Defines the removeSongsFromQueue call, which takes a queue ID and a list of queue song IDs to
' remove. Request names the method and, like the other queue calls, returns
' GroovesharkClient.JSQueue as its GrooveFix. Response holds header, fault and a plain Boolean
' result rather than a nested result class.
Namespace Functions
    Public Class removeSongsFromQueue
        Public Class Params
            ''' <summary>
            ''' Defaults to True, so every request marks the removal as user-made unless the caller
            ''' sets it to False.
            ''' </summary>
            Public userRemoved As Boolean = True
            ''' <summary>
            ''' The list starts empty: only the IDs that the caller adds are sent.
            ''' </summary>
            Public songQueueSongIDs As New List(Of Integer)
            ''' <summary>
            ''' Holds the queue ID as a string; it stays Nothing until the caller sets it.
            ''' </summary>
            Public songQueueID As String

        End Class

        Public Class Request
            Inherits CalleTra.Groove.GroovesharkRequestBuilder(Of removeSongsFromQueue.Params, removeSongsFromQueue.Response)

            Public Sub New(ByVal client As GroovesharkClient)
                MyBase.New(client)
            End Sub

            Protected Overrides Function GetMethodName() As String
                Return "removeSongsFromQueue"
            End Function

            Protected Overrides Function GetClientFix() As Groove.GrooveFix
                Return GroovesharkClient.JSQueue
            End Function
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

            ''' <summary>
            ''' The backing field starts as False and keeps that value until the setter runs.
            ''' </summary>
            Private _result As Boolean
            ''' <summary>
            ''' true
            ''' </summary>
            Public Property result() As Boolean
                Get
                    Return _result
                End Get
                Set(ByVal value As Boolean)
                    _result = value
                End Set
            End Property
        End Class
    End Class
End Namespace
