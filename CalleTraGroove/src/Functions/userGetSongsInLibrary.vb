' Defines the userGetSongsInLibrary call, which fetches a user's library one page at a time.
' Params hold the user ID, typed as a string here, and the page number. The response result holds
' a list of SearchArtist.SearchArtistResult songs and a hasMore flag, and, as in PopularSongs, its
' setter copies each song's Name into SongName when the result is assigned.
Namespace Functions
    Public Class userGetSongsInLibrary
        Public Class userGetSongsInLibraryResultsParams
            Public userID As String
            ''' <summary>
            ''' Page number to fetch; it is 0 when not set. A caller reads hasMore from the reply to
            ''' decide whether to request the next page.
            ''' </summary>
            Public page As Integer
        End Class

        Public Class userGetSongsInLibraryResultsRequest
            Inherits CalleTra.Groove.GroovesharkRequestBuilder(Of userGetSongsInLibrary.userGetSongsInLibraryResultsParams, userGetSongsInLibrary.userGetSongsInLibraryResultsResponse)

            Public Sub New(ByVal client As GroovesharkClient)
                MyBase.New(client)
            End Sub

            Protected Overrides Function GetMethodName() As String
                Return "userGetSongsInLibrary"
            End Function


        End Class

        Public Class MyResult
            Public Songs As List(Of SearchArtist.SearchArtistResult)
            ''' <summary>
            ''' True when the reply says more pages follow; requesting page after page until it is
            ''' False collects the whole library.
            ''' </summary>
            Public hasMore As Boolean
        End Class
        Public Class userGetSongsInLibraryResultsResponse : Implements IJsonResponse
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
