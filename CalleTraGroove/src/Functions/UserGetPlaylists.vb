' Defines the userGetPlaylists call. userGetPlaylistsParams carries the user ID to send, and
' userGetPlaylistsRequest names the method for the GroovesharkRequestBuilder base.
' userGetPlaylistsResponse exposes header, fault and a result whose Playlists list holds one
' MyResult per playlist, with its ID, name and about text. Unlike the song replies, the result is
' stored unchanged, with no per-item fixing in the setter.
Namespace Functions
    Public Class UserGetPlaylists
        Public Class userGetPlaylistsParams
            ''' <summary>
            ''' Integer ID of the user whose playlists are requested; a caller that leaves it unset
            ''' sends 0.
            ''' </summary>
            Public userID As Integer
        End Class

        Public Class userGetPlaylistsRequest
            Inherits CalleTra.Groove.GroovesharkRequestBuilder(Of UserGetPlaylists.userGetPlaylistsParams, UserGetPlaylists.userGetPlaylistsResponse)

            Public Sub New(ByVal client As GroovesharkClient)
                MyBase.New(client)
            End Sub

            Protected Overrides Function GetMethodName() As String
                Return "userGetPlaylists"
            End Function
        End Class

        Public Class MyResult
            Public playlistID As Integer
            Public name As String
            Public about As String
        End Class
        ''' <summary>
        ''' Playlists starts as Nothing until a value is assigned, so check it before looping over
        ''' the playlists.
        ''' </summary>
        Public Class userGetPlaylistsResult
            Public Playlists As List(Of UserGetPlaylists.MyResult)
        End Class
        Public Class userGetPlaylistsResponse : Implements IJsonResponse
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

            Private _result As userGetPlaylistsResult
            Public Property result() As userGetPlaylistsResult
                Get
                    Return _result
                End Get
                Set(ByVal value As userGetPlaylistsResult)
                    _result = value
                End Set
            End Property
        End Class
    End Class
End Namespace
