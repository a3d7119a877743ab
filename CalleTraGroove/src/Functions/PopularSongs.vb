' Defines the popularGetSongs call: an empty parameter class, a request class that names the
' method for the shared GroovesharkRequestBuilder base, and a response class whose result holds a
' list of SearchArtist.SearchArtistResult songs. The response's result setter fills each song's
' SongName from Name when the result is assigned, so callers can read SongName the same way for
' every song list.
Namespace Functions
    Public Class PopularSongs
        ''' <summary>
        ''' Has no fields; it exists only to fill the parameter slot in the base class's type
        ''' arguments.
        ''' </summary>
        Public Class popularGetSongsResultsParams
            'no params
        End Class

        Public Class popularGetSongsResultsRequest
            Inherits CalleTra.Groove.GroovesharkRequestBuilder(Of PopularSongs.popularGetSongsResultsParams, PopularSongs.popularGetSongsResultsResponse)

            Public Sub New(ByVal client As GroovesharkClient)
                MyBase.New(client)
            End Sub

            ''' <summary>
            ''' The returned string is the remote method name handed to the base class; each request
            ''' class in this namespace follows the same pattern with its own name.
            ''' </summary>
            Protected Overrides Function GetMethodName() As String
                Return "popularGetSongs"
            End Function

            'No idea why this works, but it does
            Public Overrides Function AllowedMobile() As Boolean
                Return True
            End Function
        End Class

        ''' <summary>
        ''' Carries the song list of a popular songs reply; Songs may be Nothing, and the result
        ''' setter below allows for that.
        ''' </summary>
        Public Class MyResult
            Public Songs As List(Of SearchArtist.SearchArtistResult)
        End Class
        Public Class popularGetSongsResultsResponse : Implements IJsonResponse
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

                    Dim Song As SearchArtist.SearchArtistResult

                    ' Copies Name into SongName for every song. A result without Songs is stored as it is.
                    If _result Is Nothing OrElse _result.Songs Is Nothing Then Exit Property
                    For Each Song In _result.Songs
                        Song.SongName = Song.Name
                    Next
                End Set
            End Property
        End Class
    End Class
End Namespace
