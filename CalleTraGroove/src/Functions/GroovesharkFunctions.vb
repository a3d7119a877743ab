' Defines typed request and response pairs for calls to a Grooveshark JSON API, with one outer
' class per remote method. Each Request class inherits GroovesharkRequestBuilder with its own
' params and response types and returns the remote method name from GetMethodName. Some also
' return the JSQueue client fix, allow mobile, or set isHttps. The params objects carry the call's
' arguments, and each response follows IJsonResponse's header/fault/result layout. Song lists
' deserialize into SearchArtistResult, and several response setters copy one name field into the
' other. GetMusicStream differs: it posts a stream key to a stream server's stream.php and wraps
' the raw HTTP response in a GroovesharkAudioStream.
Imports CalleTra.Groove.Music
Imports CalleTra.Groove.Functions.SearchArtist
Imports CalleTra.Groove.Functions.AuthenticateUserEx
Imports System.IO
Imports System.Net

Namespace Functions
''' <summary>
''' Queues songs with addSongsToQueue: the params carry the target queue ID and one entry per song,
''' and the response result is a single Boolean for the whole batch.
''' </summary>
Public Class addSongsToQueue
    Public Class Params
        Public songIDsArtistIDs As List(Of songIdArtistId)
        Public songQueueID As String
    End Class
    ''' <summary>
    ''' Each entry starts with source "user" and songQueueSongID 1. Unless the caller sets
    ''' songQueueSongID, every entry in one call carries the same value 1.
    ''' </summary>
    Public Class songIdArtistId
        Public source As String = "user"
        Public songQueueSongID As Integer = 1
        Public artistID As Integer
        Public songID As Integer
    End Class
    Public Class Request
        Inherits GroovesharkRequestBuilder(Of Params, Response)
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub
        Protected Overrides Function GetMethodName() As String
            Return "addSongsToQueue"
        End Function
        ''' <summary>
        ''' Returns the shared GroovesharkClient.JSQueue fix instead of whatever the base supplies.
        ''' getCountry, GetStreamKeyFromSongIDEx and GetStreamKeysFromSongIDs make the same
        ''' override; every other request here keeps the base's choice.
        ''' </summary>
        Protected Overrides Function GetClientFix() As GrooveFix
            Return GroovesharkClient.JSQueue
        End Function
    End Class
    Public Class Response
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As Boolean
    End Class

End Class

''' <summary>
''' Fetches an album's songs with albumGetSongs; the songs come back as SearchArtistResult, the
''' record also used by artist, favorites and search calls.
''' </summary>
Public Class albumGetSongs
    Public Class albumGetSongsParams
        Public isVerified As Boolean
        Public albumID As Integer
        ''' <summary>
        ''' offset defaults to 0 when the caller leaves it unset.
        ''' </summary>
        Public offset As Integer = 0
    End Class
    ''' <summary>
    ''' Overrides only the method name, so the client fix, the mobile flag and isHttps stay at the
    ''' base class's values.
    ''' </summary>
    Public Class albumGetSongsRequest
        Inherits GroovesharkRequestBuilder(Of albumGetSongsParams, albumGetSongsResponse)

        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "albumGetSongs"
        End Function

    End Class
    Public Class MyResult
        Public songs As List(Of SearchArtistResult)
        ''' <summary>
        ''' hasMore is passed through from the server as it stands; nothing in this class reads it.
        ''' </summary>
        Public hasMore As Boolean
    End Class
    Public Class albumGetSongsResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As MyResult
            Get
                Return m_result
            End Get
            Set(value As MyResult)
                m_result = value
                ' This runs whenever the property is assigned, including by Json.NET during
                ' deserialization, so every song comes back with SongName copied from Name. A
                ' result without a songs list is stored as it is.
                If m_result Is Nothing OrElse m_result.songs Is Nothing Then Exit Property
                ' The loop reads the list back through the getter, which returns the m_result just
                ' stored, so it edits the same song objects the caller will see.
                For Each song In result.songs
                    song.SongName = song.Name
                Next
            End Set
        End Property
        Dim m_result As MyResult
    End Class

End Class

''' <summary>
''' Fetches an artist's songs with artistGetSongs; params and result have the same shape as
''' albumGetSongs, with artistID in place of albumID.
''' </summary>
Public Class artistGetSongs
    Public Class artistGetSongsParams
        Public isVerified As Boolean
        Public offset As Integer = 0
        Public artistID As Integer
    End Class
    Public Class artistGetSongsRequest
        Inherits GroovesharkRequestBuilder(Of artistGetSongsParams, artistGetSongsResponse)

        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "artistGetSongs"
        End Function

    End Class
    Public Class MyResult
        Public songs As List(Of SearchArtistResult)
        Public hasMore As Boolean
    End Class
    Public Class artistGetSongsResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        ''' <summary>
        ''' Same rule as albumGetSongs: on assignment every song's SongName is overwritten with
        ''' Name. Example: a song with Name "Intro" and SongName Nothing ends with both set to
        ''' "Intro". A Nothing result or a Nothing songs list is stored without running the loop.
        ''' </summary>
        Public Property result As MyResult
            Get
                Return m_result
            End Get
            Set(value As MyResult)
                m_result = value
                If m_result Is Nothing OrElse m_result.songs Is Nothing Then Exit Property
                For Each song In result.songs
                    song.SongName = song.Name
                Next
            End Set
        End Property
        Dim m_result As MyResult

    End Class

End Class

''' <summary>
''' Logs a user in; the remote method is authenticateUser, and the result gives back the user's ID,
''' username and authRealm.
''' </summary>
Public Class AuthenticateUserEx
    Public Class authenticateUserExParams
        Public password As String
        Public username As String
        Public authToken As String = ""
    End Class
    Public Class authenticateUserExRequest
        Inherits GroovesharkRequestBuilder(Of authenticateUserExParams, authenticateUserExResponse)

        ''' <summary>
        ''' This and GetCommunicationTokenRequest are the only two request classes in this file
        ''' whose constructors set isHttps to True; all others keep the base value.
        ''' </summary>
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
            MyBase.isHttps = True
        End Sub


        Protected Overrides Function GetMethodName() As String
            Return "authenticateUser"
        End Function
    End Class
    Public Class MyResult

        Public userID As Integer
        Public username As String
        Public authRealm As Integer

    End Class
    Public Class authenticateUserExResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As MyResult
    End Class

End Class

''' <summary>
''' Reads a user's favorites with getFavorites. ofWhat defaults to "Albums", and userID is sent as a
''' String rather than the Integer that AuthenticateUserEx returns.
''' </summary>
Public Class getFavorites

    Public Class getFavoritesResultsParams
        Public userID As String
        Public ofWhat As String = "Albums"
    End Class

    Public Class getFavoritesResultsRequest
        Inherits GroovesharkRequestBuilder(Of getFavoritesResultsParams, getFavoritesResultsResponse)
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getFavorites"
        End Function

    End Class
    Public Class MyResult
        Public Songs As List(Of SearchArtistResult)
    End Class
    Public Class getFavoritesResultsResponse
        Implements IJsonResponse
        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        ''' <summary>
        ''' Unlike the album and artist calls, result is the song list itself with no wrapper
        ''' object. On assignment, each entry's SongName is copied from Name, and a Nothing list
        ''' skips the loop.
        ''' </summary>
        Public Property result As List(Of SearchArtistResult)
            Get
                Return m_result
            End Get
            Set(value As List(Of SearchArtistResult))
                m_result = value
                If m_result Is Nothing Then Exit Property
                For Each song In result
                    song.SongName = song.Name
                Next
            End Set
        End Property
        Dim m_result As List(Of SearchArtistResult)

    End Class

End Class

''' <summary>
''' Opens an audio stream by posting a stream key straight to a stream server instead of calling a
''' named API method. The request builder's MakeRequest is replaced, so no JSON body is parsed: the
''' HTTP response itself goes into a GroovesharkAudioStream.
''' </summary>
Public Class GetMusicStream
    Inherits GroovesharkRequestBuilder(Of GetMusicStream.GetMusicStreamParams, GetMusicStream.GetMusicStreamResponse)
    Public Class GetMusicStreamParams

    End Class
    Public Class GetMusicStreamResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As GroovesharkAudioStream

    End Class
    ''' <summary>
    ''' Callers set these before MakeRequest. ip forms the URL, streamKey forms the POST body, and
    ''' all four are passed on to GroovesharkAudioStream.
    ''' </summary>
    Public Property ip() As String
    Public Property streamServerId() As String
    Public Property streamKey() As String
    Public Property id() As Integer

    Sub New(ByVal client As GroovesharkClient)
        MyBase.New(client)
        ' If streamKey is never set, String.Format renders Nothing as empty and the body becomes
        ' just "streamKey=".
        streamKey = Nothing
    End Sub

    ''' <summary>
    ''' Returns an empty name because the target comes from GetRequestUrl rather than from a method
    ''' name.
    ''' </summary>
    Protected Overrides Function GetMethodName() As String
        Return ""
    End Function
    Protected Overrides Function GetRequestUrl() As String
        Return "http://" & ip & "/stream.php"
    End Function

    ''' <summary>
    ''' The order matters. Headers go on before WriteRequestContent opens the request stream,
    ''' because HttpWebRequest refuses header changes once the body stream has been obtained.
    ''' GetResponse comes only after that stream is closed.
    ''' </summary>
    Private Function CreateAudioStream() As GroovesharkAudioStream
        SetHttpHeaders()
        WriteRequestContent()
        Utilities.log.logDebug("GetMusicStream", "ip" & ip)
        Utilities.log.logDebug("GetMusicStream", "streamServerId" & streamServerId)
        Utilities.log.logDebug("GetMusicStream", "streamKey" & streamKey)
        Utilities.log.logDebug("GetMusicStream", "id" & id)

        ' The HttpWebResponse is passed on unread and undisposed, together with the client and the
        ' four stream values, so GroovesharkAudioStream takes over reading the body.
        Return New GroovesharkAudioStream(CreateResponse(myWebRequest.GetResponse), GroovesharkClient, ip, streamServerId, streamKey, id)
    End Function
    ''' <summary>
    ''' header and fault stay Nothing on this response. A failing HTTP status surfaces as a
    ''' WebException from GetResponse instead of filling fault.
    ''' </summary>
    Public Overrides Function MakeRequest() As GetMusicStream.GetMusicStreamResponse
        Dim response As New GetMusicStreamResponse
        response.result = CreateAudioStream()
        Return response
    End Function

    ''' <summary>
    ''' The base headers are applied first and these two settings are added on top.
    ''' AllowWriteStreamBuffering keeps the posted body in memory.
    ''' </summary>
    Protected Overrides Sub SetHttpHeaders()
        MyBase.SetHttpHeaders()
        myWebRequest.AllowWriteStreamBuffering = True
        myWebRequest.Accept = "*/*"
    End Sub
    Private Sub WriteRequestContent()
        ' Example: streamKey "abc" gives "streamKey=abc", 13 characters, so ContentLength is 13.
        ' For ASCII text that equals the byte count, since the ASCII encoder writes one byte per
        ' character.
        Dim postData As String = String.Format("streamKey={0}", streamKey)
        myWebRequest.ContentLength = postData.Length
        myWebRequest.ContentType = "application/x-www-form-urlencoded"
        ' Disposing the writer flushes it and closes the request stream, which completes the body
        ' before GetResponse is called.
        Using newStream As Stream = myWebRequest.GetRequestStream()
            Using writer As New StreamWriter(newStream, System.Text.Encoding.ASCII)
                writer.Write(postData)
            End Using
        End Using
    End Sub
    Private Function CreateResponse(ByVal httpWebResponse As HttpWebResponse) As HttpWebResponse
        Return httpWebResponse
    End Function

End Class

''' <summary>
''' Requests artist name suggestions with getAutocomplete. type defaults to "artist", and each
''' suggestion deserializes into an ArtistList that holds only Name.
''' </summary>
Public Class ArtistAutocomplete

    Public Class getArtistAutocompleteResultsParams
        Public query As String
        Public type As String = "artist"
    End Class
    Public Class getArtistAutocompleteResultsRequest
        Inherits GroovesharkRequestBuilder(Of getArtistAutocompleteResultsParams, getArtistAutocompleteResultsResponse)
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getAutocomplete"
        End Function

    End Class
    Public Class ArtistList
        Public Name As String
    End Class
    Public Class getArtistAutocompleteResultsResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As List(Of ArtistList)


    End Class

End Class

''' <summary>
''' Obtains a communication token with getCommunicationToken from a secretKey; the token comes back
''' as a plain string in result.
''' </summary>
Public Class CommunicationToken
    Public Class GetCommunicationTokenParams
        Public secretKey As String
    End Class
    Public Class GetCommunicationTokenRequest
        Inherits GroovesharkRequestBuilder(Of GetCommunicationTokenParams, GetCommunicationTokenResponse)
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
            MyBase.isHttps = True
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getCommunicationToken"
        End Function

        ''' <summary>
        ''' Returns True here. SearchArtistFix, SearchArtist, GetStreamKeyFromSongIDEx,
        ''' GetStreamKeysFromSongIDs and initiateSession do the same; all other requests keep the
        ''' base answer.
        ''' </summary>
        Public Overrides Function AllowedMobile() As Boolean
            Return True
        End Function

    End Class
    Public Class GetCommunicationTokenResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property result As String
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault

    End Class

End Class

''' <summary>
''' Asks getCountry for the country record. It takes no parameters and returns a GroovesharkCountry,
''' the same type the stream-key and token params carry in their country field.
''' </summary>
Public Class getCountry
    Public Class getCountryParams

    End Class
    Public Class getCountryRequest
        Inherits GroovesharkRequestBuilder(Of getCountryParams, getCountryResponse)

        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getCountry"
        End Function
        Protected Overrides Function GetClientFix() As GrooveFix
            Return GroovesharkClient.JSQueue
        End Function
    End Class
    Public Class getCountryResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As GroovesharkCountry

    End Class

End Class

''' <summary>
''' Calls getResultsFromSearch with the same params and defaults as SearchArtist, but expects the
''' songs nested one level deeper, at result.result.Songs.
''' </summary>
Public Class SearchArtistFix

    Public Class getSearchArtistResultsParams
        Public query As String
        Public type As String = "Songs"
        Public guts As String = "0"
        Public ppOverride As String = ""
    End Class
    Public Class getSearchArtistResultsRequest
        Inherits GroovesharkRequestBuilder(Of getSearchArtistResultsParams, getSearchArtistResultsResponse)
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getResultsFromSearch"
        End Function
        Public Overrides Function AllowedMobile() As Boolean
            Return True
        End Function
    End Class
    Public Class MyResult
        Public result As MyResult2
    End Class
    Public Class MyResult2
        Public Songs As List(Of SearchArtistResult)
    End Class
    Public Class getSearchArtistResultsResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        ''' <summary>
        ''' On assignment, every song's Name is overwritten with SongName, the reverse of the album,
        ''' artist and favorites calls. A Nothing at result, result.result or Songs stores the value
        ''' and skips the loop.
        ''' </summary>
        Public Property result As MyResult
            Get
                Return m_result
            End Get
            Set(value As MyResult)
                m_result = value
                If m_result Is Nothing OrElse m_result.result Is Nothing OrElse m_result.result.Songs Is Nothing Then Exit Property
                For Each song In result.result.Songs
                    song.Name = song.SongName
                Next
            End Set
        End Property
        Dim m_result As MyResult

    End Class
End Class

''' <summary>
''' Searches with getResultsFromSearch and declares SearchArtistResult, the song record shared by
''' every song-listing call in this file.
''' </summary>
Public Class SearchArtist

    Public Class getSearchArtistResultsParams
        Public query As String
        Public type As String = "Songs"
        Public guts As String = "0"
        Public ppOverride As String = ""

    End Class
    Public Class getSearchArtistResultsRequest
        Inherits GroovesharkRequestBuilder(Of getSearchArtistResultsParams, getSearchArtistResultsResponse)

        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getResultsFromSearch"
        End Function

        Public Overrides Function AllowedMobile() As Boolean
            Return True
        End Function
    End Class
    ''' <summary>
    ''' Scores, play and click counts and durations are typed numerically here. Flags, TrackNum,
    ''' Year and Popularity stay strings.
    ''' </summary>
    Public Class SearchArtistResult
        Public SongID As Integer
        Public ArtistID As Integer
        Public Flags As String
        Public AlbumID As Integer
        Public TrackNum As String
        Public Score As Double
        Public Name As String
        Public SongName As String
        Public ArtistName As String
        Public AlbumName As String
        Public CoverArtFilename As String
        Public AvgRating As String
        Public Year As String
        Public IsVerified As Byte
        Public SongVerified As Byte
        Public ArtistVerified As Byte
        Public AlbumVerified As Byte
        Public AvgDuration As Double
        Public EstimateDuration As Double
        Public IsLowBitrateAvailable As Byte
        Public QuerySongClicks As Integer
        Public QueryAlbumClicks As Integer
        Public QueryArtistClicks As Integer
        Public SongPlays As Integer
        Public ArtistPlays As Integer
        Public SongClicks As Integer
        Public AlbumCliks As Integer
        Public ArtistClicks As Integer
        Public Popularity As String
        Public TSAdded As String
        Public SphinxWeight As Long
        Public DSName As String
        Public DALName As String
        Public DANName As String
        Public TSAddedInt As Long
        Public Rank As String
        ''' <summary>
        ''' BitRate starts at -1, so a record whose JSON never fills it keeps -1, which stays
        ''' distinct from a real 0.
        ''' </summary>
        Public BitRate As Integer = -1
        Public StreamKeyInfo As GetStreamKeyFromSongIDEx.GetStreamKeyFromSongIDExResult
    End Class
    ''' <summary>
    ''' Has the same members as SearchArtistResult, but every field is a String except BitRate and
    ''' StreamKeyInfo.
    ''' </summary>
    Public Class SearchArtistResultX
        Public SongID As String
        Public ArtistID As String
        Public Flags As String
        Public AlbumID As String
        Public TrackNum As String
        Public Score As String
        Public Name As String
        Public SongName As String
        Public ArtistName As String
        Public AlbumName As String
        Public CoverArtFilename As String
        Public AvgRating As String
        Public Year As String
        Public IsVerified As String
        Public SongVerified As String
        Public ArtistVerified As String
        Public AlbumVerified As String
        Public AvgDuration As String
        Public EstimateDuration As String
        Public IsLowBitrateAvailable As String
        Public QuerySongClicks As String
        Public QueryAlbumClicks As String
        Public QueryArtistClicks As String
        Public SongPlays As String
        Public ArtistPlays As String
        Public SongClicks As String
        Public AlbumCliks As String
        Public ArtistClicks As String
        Public Popularity As String
        Public TSAdded As String
        Public SphinxWeight As String
        Public DSName As String
        Public DALName As String
        Public DANName As String
        Public TSAddedInt As String
        Public Rank As String
        Public BitRate As Integer = -1
        Public StreamKeyInfo As GetStreamKeyFromSongIDEx.GetStreamKeyFromSongIDExResult
    End Class
    Public Class MyResult
        Public result As List(Of SearchArtistResult)
    End Class
    Public Class getSearchArtistResultsResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        ''' <summary>
        ''' Here result.result is a flat list. On assignment, every song's Name takes whatever
        ''' SongName holds, and each of the two Nothing checks stores the value without looping.
        ''' </summary>
        Public Property result As MyResult
            Get
                Return m_result
            End Get
            Set(value As MyResult)
                m_result = value
                If m_result Is Nothing Then Exit Property
                If m_result.result Is Nothing Then Exit Property
                For Each song In result.result
                    song.Name = song.SongName
                Next
            End Set
        End Property
        Dim m_result As MyResult

    End Class

End Class

''' <summary>
''' Gets the stream key and server details for one song. The result's ip and streamKey are the
''' values GetMusicStream and DirectUrl build their stream.php address from.
''' </summary>
Public Class GetStreamKeyFromSongIDEx
    Public Class GetStreamKeyFromSongIDExParams
        Public mobile As Boolean = False
        Public prefetch As Boolean = False
        Public type As Integer = 0
        Public songID As Integer
        ''' <summary>
        ''' country is not initialized and stays Nothing unless the caller sets it, unlike
        ''' GetTokenForSongParams, which creates one.
        ''' </summary>
        Public country As GroovesharkCountry
    End Class
    Public Class GetStreamKeyFromSongIDExRequest
        Inherits GroovesharkRequestBuilder(Of GetStreamKeyFromSongIDExParams, GetStreamKeyFromSongIDExResponse)

        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getStreamKeyFromSongIDEx"
        End Function
        Protected Overrides Function GetClientFix() As GrooveFix
            Return GroovesharkClient.JSQueue
        End Function

        Public Overrides Function AllowedMobile() As Boolean
            Return True
        End Function

    End Class
    Public Class GetStreamKeyFromSongIDExResult

        Public uSecs As String
        Public FileToken As String
        Public FileID As String
        Public ts As String
        Public streamKey As String
        Public streamServerID As String

        Public ip As String
        Public Function DirectUrl() As String
            Return "http://" & ip & "/stream.php?streamKey=" & streamKey
        End Function
    End Class

    Public Class GetStreamKeyFromSongIDExResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As GetStreamKeyFromSongIDExResult

    End Class

End Class

''' <summary>
''' Gets stream keys for several songs in one call. The params match GetStreamKeyFromSongIDEx except
''' that they take a list of song IDs.
''' </summary>
Public Class GetStreamKeysFromSongIDs
    Public Class GetStreamKeysFromSongIDsParams
        Public prefetch As Boolean = False
        Public mobile As Boolean = False
        Public type As Integer = 0
        Public country As GroovesharkCountry
        Public songIDs As List(Of Integer)
    End Class
    Public Class GetStreamKeysFromSongIDsRequest
        Inherits GroovesharkRequestBuilder(Of GetStreamKeysFromSongIDsParams, GetStreamKeysFromSongIDsResponse)

        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "GetStreamKeysFromSongIDs"
        End Function

        Protected Overrides Function GetClientFix() As GrooveFix
            Return GroovesharkClient.JSQueue
        End Function

        Public Overrides Function AllowedMobile() As Boolean
            Return True
        End Function

    End Class
    Public Class GetStreamKeysFromSongIDsResponse
        Implements IJsonResponse
        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        ''' <summary>
        ''' result is keyed by Integer. Each value is the same GetStreamKeyFromSongIDExResult that
        ''' the single-song call returns.
        ''' </summary>
        Public Property result As Dictionary(Of Integer, GetStreamKeyFromSongIDEx.GetStreamKeyFromSongIDExResult)

    End Class

End Class

''' <summary>
''' Gets a token for a song with getTokenForSong. songID is sent as a String, and the token comes
''' back in MyResult.Token.
''' </summary>
Public Class GetTokenForSong
    Public Class GetTokenForSongParams
        Public songID As String
        ''' <summary>
        ''' country starts as a new GroovesharkCountry, so it is never Nothing unless the caller
        ''' replaces it.
        ''' </summary>
        Public country As New GroovesharkCountry
    End Class
    Public Class GetTokenForSongRequest
        Inherits GroovesharkRequestBuilder(Of GetTokenForSongParams, GetTokenForSongResponse)
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "getTokenForSong"
        End Function

    End Class
    Public Class MyResult

        Public Token As String

    End Class
    Public Class GetTokenForSongResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property result As MyResult
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault

    End Class

End Class

''' <summary>
''' Starts a session with initiateSession. It takes no parameters, and the response's result is a
''' single string.
''' </summary>
Public Class initiateSession

    Public Class initiateSessionParams

    End Class
    Public Class initiateSessionRequest
        Inherits GroovesharkRequestBuilder(Of initiateSessionParams, initiateSessionResponse)

        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "initiateSession"
        End Function

        Public Overrides Function AllowedMobile() As Boolean
            Return True
        End Function
    End Class
    Public Class initiateSessionResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As String


    End Class

End Class

''' <summary>
''' Logs out with logoutUser. It takes no parameters, and the response result is a String, so the
''' empty MyResult class is not what gets deserialized.
''' </summary>
Public Class LogoutUser
    Public Class logoutUserParams

    End Class
    Public Class logoutUserRequest
        Inherits GroovesharkRequestBuilder(Of logoutUserParams, logoutUserResponse)
        Public Sub New(ByVal client As GroovesharkClient)
            MyBase.New(client)
        End Sub

        Protected Overrides Function GetMethodName() As String
            Return "logoutUser"
        End Function
    End Class
    Public Class MyResult

    End Class
    Public Class logoutUserResponse
        Implements IJsonResponse

        Public Property header As JsonResponseHeader Implements IJsonResponse.header
        Public Property fault As JsonResponseFault Implements IJsonResponse.fault
        Public Property result As String

    End Class
End Class

End Namespace
