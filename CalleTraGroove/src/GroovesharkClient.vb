Imports System.IO
Imports System.Net
Imports System.Text
Imports CalleTra.Groove.Functions
Imports TelmeNia

''' <summary>
''' Client for the service's web API. It holds the session state (session id, secret key,
''' communication token, country and user id), which request objects built with Me can read back
''' through the public properties. Each call is wrapped so that a connection is made first. If the
''' main page reports a regional block, the JSQueue and HtmlShark slots are pointed at the
''' MobileShark instance, and later requests run in that mode.
''' </summary>
Public Class GroovesharkClient
    ''' <summary>
    ''' Session id parsed from the PHPSESSID cookie or obtained from the API. When it is non-empty,
    ''' it is sent as a cookie on every request built by GetWebRequestWithHttpHeaders, and it is the
    ''' input to the MD5 secret key.
    ''' </summary>
    Private mySessionId As String
    Private myCowbell As String
    Private myCountry As GroovesharkCountry
    ''' <summary>
    ''' Replaced by a new GUID on each connect, so it never survives a Reconnect.
    ''' </summary>
    Private myUserId As String
    Private myCommunicationToken As String
    ''' <summary>
    ''' MD5 of the session id, computed in Connect and sent as the parameter of the communication
    ''' token request.
    ''' </summary>
    Private mySecretKey As String
    ''' <summary>
    ''' True while one thread is inside Connect; other callers wait on it instead of starting a
    ''' second handshake.
    ''' </summary>
    Private myInConnect As Boolean = False
    ''' <summary>
    ''' Guards only the check-and-set of myInConnect and myIsConnected; the network calls of Connect
    ''' run outside it.
    ''' </summary>
    Private ReadOnly myConnectLock As New Object
    ''' <summary>
    ''' Set only at the end of a successful Connect and cleared by Reconnect; CheckConnect relies on
    ''' it to skip the handshake.
    ''' </summary>
    Private myIsConnected As Boolean = False
    Private myProxy As IWebProxy
    ''' <summary>
    ''' Milliseconds. Used both as the HttpWebRequest timeout and as the cap on how long Connect
    ''' waits for a concurrent connect.
    ''' </summary>
    Private myTimeOut As Integer = 20000
    ''' <summary>
    ''' Zero means not blocked. GetGroovesharkSessionId sets it to -1 when the main page reports a
    ''' regional block, and Reconnect resets it to 0.
    ''' </summary>
    Private myGema As Integer = 0
    Private myDisallowMobileGrooveshark As Boolean = False
    ''' <summary>
    ''' Kept as a string and sent unchanged as songQueueID by GetMusicStream.
    ''' </summary>
    Private myQueueID As String = "11875859331327594260103" ' all zero seem to make no errors
    ''' <summary>
    ''' One GrooveFix per client name. GetGroovesharkSessionId may replace JSQueue and HtmlShark
    ''' with the MobileShark instance, and Reconnect builds all three anew.
    ''' </summary>
    Public HtmlShark As New GrooveFix("htmlshark")
    Public JSQueue As New GrooveFix("jsqueue")
    Public MobileShark As New GrooveFix("mobileshark")
    Public AutoReconnectWithoutMessageBox As Boolean = True
    ''' <summary>
    ''' When True, requests ask for gzip or deflate, and the session readers decompress gzip bodies
    ''' themselves.
    ''' </summary>
    Public UseGZip As Boolean = False

    ''' <summary>
    ''' Receives the assembly returned by GetCallingAssembly when the instance is created, and is
    ''' handed this client at the end of each successful Connect.
    ''' </summary>
    Private myGrooveCheck As New GrooveCheck(Reflection.Assembly.GetCallingAssembly)

    ''' <summary>
    ''' Settable from outside. A new value changes the cookie sent on later requests, but it does
    ''' not recompute SecretKey or CommunicationToken, which Connect derives from the session id.
    ''' </summary>
    Public Property SessionID() As String
        Get
            Return mySessionId
        End Get
        Set(value As String)
            mySessionId = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Cowbell of the last connect
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Cowbell() As String
        Get
            Return myCowbell
        End Get
    End Property
    ''' <summary>
    ''' Returns the Country of the last connect
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Country() As GroovesharkCountry
        Get
            Return myCountry
        End Get
    End Property
    ''' <summary>
    ''' Returns the UserId of the last connect
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UserId() As String
        Get
            Return myUserId
        End Get
    End Property
    ''' <summary>
    ''' Returns the CommunicationToken of the last connect, Tokens are valid for up to 2 hours
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CommunicationToken() As String
        Get
            Return myCommunicationToken
        End Get
    End Property
    ''' <summary>
    ''' Returns the Secret Key of the last connect
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SecretKey() As String
        Get
            Return mySecretKey
        End Get
    End Property
    ''' <summary>
    ''' Returns True if the instance is connected else false
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property isConnected() As Boolean
        Get
            Return myIsConnected
        End Get
    End Property
    ''' <summary>
    ''' Returns the Proxy of the last connect
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Proxy() As IWebProxy
        Get
            Return myProxy
        End Get
    End Property
    ''' <summary>
    ''' Gets or Sets the Maximal Connectiontime
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TimeOut() As Integer
        Set(ByVal value As Integer)
            myTimeOut = value
        End Set
        Get
            Return myTimeOut
        End Get
    End Property
    ''' <summary>
    ''' True if the Connection is GEMA/Germany blocked.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Gema() As Boolean
        Get
            ' Reads the flag set during session lookup; any nonzero value counts as blocked.
            Return myGema <> 0
        End Get
    End Property

    Public ReadOnly Property IsMobileShark() As Boolean
        Get
            ' True when JSQueue and MobileShark report the same client, as after the mobile switch
            ' where both fields hold the same object. The request methods use it to refuse calls
            ' whose request object disallows mobile mode.
            Return MobileShark.GrooveClient = JSQueue.GrooveClient
        End Get
    End Property
    ''' <summary>
    ''' When True, GetGroovesharkSessionId does not switch to mobile mode on a blocked main page,
    ''' and Connect fails instead.
    ''' </summary>
    Public Property DisallowMobileGrooveshark() As Boolean
        Get
            Return myDisallowMobileGrooveshark
        End Get
        Set(value As Boolean)
            myDisallowMobileGrooveshark = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as songQueueID when GetMusicStream adds a song to the server-side queue.
    ''' </summary>
    Public Property QueueID() As String
        Get
            Return myQueueID
        End Get
        Set(value As String)
            myQueueID = value
        End Set
    End Property

    ''' <summary>
    ''' Creates an Instance of the Grooveshark Api
    ''' </summary>
    ''' <param name="Proxy"></param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal ConnectJustInTime As Boolean = False, Optional ByVal Proxy As IWebProxy = Nothing, Optional ByVal DisallowMobileGrooveshark As Boolean = False, Optional ByVal SpecialCertificatePolicy As System.Net.ICertificatePolicy = Nothing)

        ' ServicePointManager.CertificatePolicy is process-wide, so setting it affects every web
        ' request in the application, not only this client.
        If SpecialCertificatePolicy IsNot Nothing Then
            Utilities.log.logInfo("Loading Api", "Setting special certificate policy")
            ServicePointManager.CertificatePolicy = SpecialCertificatePolicy
        End If

        'This would lead to 417 Error on several servers
        ServicePointManager.Expect100Continue = False

        ' A file named nocert in the application folder replaces the certificate policy set just
        ' above, if any.
        If File.Exists(Path.Combine(Utilities.GetAppPath(), "nocert")) Then
            Utilities.log.logWarning("Loading Api", "Ignoring certificates")
            ServicePointManager.CertificatePolicy = New Utilities.IgnoreCertificatePolicy
        End If


        ' Stored before Connect because requests built during the handshake read Proxy, and the
        ' session lookup reads the mobile setting.
        myProxy = Proxy
        myDisallowMobileGrooveshark = DisallowMobileGrooveshark

        ' With the default False, the whole handshake runs inside New and its exceptions surface
        ' from the constructor. With True, the first CheckConnect performs it.
        If Not ConnectJustInTime Then Connect()
    End Sub

    Public Sub EnableDebugLog()
        ' Replaces the shared Utilities.log, so the debug level and the log file apply to all code
        ' that logs through it.
        Utilities.log = New SciLors_Logger.Logger(Path.Combine(Utilities.GetAppPath(), "CalleTra.log"), SciLors_Logger.Logger.LogLevel.Debug)
    End Sub

    ''' <summary>
    ''' This will Connect you to the Groove, you'll need this subroutine for nearly each other call.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Connect()
        ' Counts 100 ms waits. With the default TimeOut of 20000, the check fails on the 201st
        ' pass (201 * 100 > 20000), after about 20 seconds.
        Dim loopCount = 0
        SyncLock myConnectLock
            ' The sleep happens inside SyncLock, so further callers queue on the lock while one
            ' waits here. The connecting thread does not take the lock again, so it can still
            ' finish and clear the flag.
            While myInConnect
                Threading.Thread.Sleep(100)
                loopCount += 1
                If (loopCount * 100) > TimeOut Then Throw New Exception("Connection Problem: Waited to long...")
            End While
            ' A caller that waited for another thread's connect returns here without reconnecting
            ' once that connect succeeded.
            If myIsConnected Then Exit Sub
            myInConnect = True
        End SyncLock
        Utilities.log.logDebug("Api Connect", "Begin")

        ' Order matters: the secret key is the MD5 of the session id, and the token request sends
        ' that key, so neither step can move ahead of the session lookup.
        Try
            ' Format "D" gives 32 hex digits in hyphenated groups of 8-4-4-4-12, 36 characters in
            ' all, here in upper case.
            myUserId = System.Guid.NewGuid().ToString("D").ToUpper
            mySessionId = GetGroovesharkSessionId()
            mySecretKey = HashHelper.GetMD5Hash(mySessionId)
            ' The session lookup may already have filled myCountry from the page or the API. A
            ' default object is created only when it did not, so later requests never see Nothing.
            If myCountry Is Nothing Then myCountry = New GroovesharkCountry

            myCommunicationToken = GetCommunicationToken()
        Catch
            myInConnect = False
            Throw
        End Try


        Try
            ' A successful lookup overwrites whatever country the session step produced; on
            ' failure, the earlier value stays.
            myCountry = GetCountry()
        Catch ex As Exception
            Utilities.log.logWarning("GetCountry() Error", ex.Message)
            'Do not throw exception if we can't get the country id
        End Try


        myIsConnected = True
        myInConnect = False

        ' Runs after the flags are updated, on every successful connect including reconnects.
        myGrooveCheck.Create(Me)
        Utilities.log.logDebug("Api Connect", "Finish")
    End Sub

    Public Sub Reconnect()

        ' New GrooveFix instances undo a switch to MobileShark made during the previous connect,
        ' so the next session lookup starts from separate client objects again.
        HtmlShark = New GrooveFix("htmlshark")
        JSQueue = New GrooveFix("jsqueue")
        MobileShark = New GrooveFix("mobileshark")
        ' Cleared so that Connect does not exit early on its connected check.
        myIsConnected = False
        myGema = 0
        Connect()
    End Sub


    Public Sub CheckConnect()
        ' Entry guard used by nearly every public call. It connects at most once until Reconnect
        ' clears the flag.
        If isConnected = False Then Connect()
    End Sub

#Region "Proof Of Concept Functions"

    ''' <summary>
    ''' This will log you in with your grooveshark account. 
    ''' </summary>
    ''' <param name="username"> Your username or email-address of your account  </param>
    ''' <param name="password"> Your password of your account</param>
    Public Function Login(ByVal username As String, ByVal password As String) As AuthenticateUserEx.authenticateUserExResponse
        ' Each request method follows the same pattern. It connects, then builds the request
        ' object with Me, fills its Parameter, and rejects the call when the request disallows
        ' mobile mode while the client is in mobile mode. Only then does it send the request.
        CheckConnect()
        Utilities.log.logDebug("Api Login", "Begin for " & username)

        Dim req As New AuthenticateUserEx.authenticateUserExRequest(Me)
        req.Parameter = New AuthenticateUserEx.authenticateUserExParams
        req.Parameter.username = username
        req.Parameter.password = password

        ' And does not short-circuit, so IsMobileShark is evaluated even when the request allows
        ' mobile mode; both operands are plain reads.
        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("Login not supported in mobile mode")

        Return req.MakeRequest
    End Function

    Public Function Logout() As LogoutUser.logoutUserResponse
        CheckConnect()
        Utilities.log.logDebug("Api Logout", "Begin")

        Dim req As New LogoutUser.logoutUserRequest(Me)
        req.Parameter = New LogoutUser.logoutUserParams

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("Logout not supported in mobile mode")

        Return req.MakeRequest
    End Function


    Public Function GetPlaylists(ByVal UserID As Integer) As UserGetPlaylists.userGetPlaylistsResponse
        CheckConnect()
        Utilities.log.logDebug("Api GetPlaylists", "Begin for " & UserID)

        Dim req As New UserGetPlaylists.userGetPlaylistsRequest(Me)
        req.Parameter = New UserGetPlaylists.userGetPlaylistsParams
        ' The id is passed through as given; no check is made that it belongs to the logged-in
        ' user.
        req.Parameter.userID = UserID

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("GetPlaylists not supported in mobile mode")

        Return req.MakeRequest
    End Function

    Public Function GetPlaylistSongs(ByVal PlaylistId As Integer) As PlaylistGetSongs.playlistGetSongsResponse
        CheckConnect()
        Utilities.log.logDebug("Api GetPlaylistSongs", "Begin for " & PlaylistId)

        Dim req As New PlaylistGetSongs.playlistGetSongsRequest(Me)
        req.Parameter = New PlaylistGetSongs.playlistGetSongsParams
        req.Parameter.playlistID = PlaylistId

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("GetPlaylistSongs not supported in mobile mode")

        Return req.MakeRequest
    End Function
#End Region


#Region "FindFunction Calls"
    ''' <summary>
    ''' This is an search algorithmus not content of grooveshark, use the findfunctions for good search results!
    ''' </summary>
    ''' <param name="Search"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SearchArtist(ByVal Search As String) As SearchArtist.getSearchArtistResultsResponse
        CheckConnect()
        Utilities.log.logDebug("Api SearchArtist", "Begin for " & Search)

        Dim req As New SearchArtist.getSearchArtistResultsRequest(Me)
        req.Parameter = New SearchArtist.getSearchArtistResultsParams
        req.Parameter.query = Search
        ' Any failure of the primary search falls through to the SearchArtistFix request below
        ' instead of propagating; only the alternative request's errors reach the caller.
        Try
            Return req.MakeRequest
        Catch ex As Exception
            Utilities.log.logWarning("Api SearchArtist", "Response Problem - " & ex.Message)
        End Try


        ' Unlike most calls here, neither search request is checked against mobile mode.
        Dim fixedreq As New SearchArtistFix.getSearchArtistResultsRequest(Me)
        fixedreq.Parameter = New SearchArtistFix.getSearchArtistResultsParams
        fixedreq.Parameter.query = Search

        Dim r = fixedreq.MakeRequest

        ' Converts the alternative response into the primary response type. Fault and header are
        ' copied, and the Songs list becomes result.result, so callers see one return type
        ' whichever request answered.
        Dim res As New SearchArtist.getSearchArtistResultsResponse
        res.fault = r.fault
        res.header = r.header
        res.result = New SearchArtist.MyResult
        res.result.result = r.result.result.Songs

        Return res
    End Function

    ''' <summary>
    ''' Returns the most popular songs of the country
    ''' </summary>
    ''' <param name="Limit">Limit, Popular songs is limited to 100 songs, GroovesharkClient should update this.
    ''' </param>
    ''' <returns>PopularSongs.popularGetSongsResultsResponse</returns>
    ''' <remarks></remarks>
    Public Function PopularSongs(Optional ByVal Limit As Integer = 100) As PopularSongs.popularGetSongsResultsResponse
        CheckConnect()
        Utilities.log.logDebug("Api PopularSongs", "Begin")

        Dim req As New PopularSongs.popularGetSongsResultsRequest(Me)
        ' Sent with default-constructed parameters, and without the mobile-mode check the other
        ' calls make.
        req.Parameter = New PopularSongs.popularGetSongsResultsParams
        Return req.MakeRequest
    End Function

#End Region

#Region "Library/Collection Calls"

    Public Function FavoriteSongs(ByVal UserId As Integer) As getFavorites.getFavoritesResultsResponse
        CheckConnect()
        Utilities.log.logDebug("Api FavoriteSongs", "Begin")

        Dim req As New getFavorites.getFavoritesResultsRequest(Me)
        req.Parameter = New getFavorites.getFavoritesResultsParams
        req.Parameter.userID = UserId

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("FavoriteSongs not supported in mobile mode")

        Return req.MakeRequest
    End Function

    Public Function UserLibarySong(ByVal UserId As Integer, Optional ByVal page As Integer = 0) As userGetSongsInLibrary.userGetSongsInLibraryResultsResponse
        CheckConnect()
        Utilities.log.logDebug("Api FavoriteSongs", "Begin")

        Dim req As New userGetSongsInLibrary.userGetSongsInLibraryResultsRequest(Me)
        req.Parameter = New userGetSongsInLibrary.userGetSongsInLibraryResultsParams
        req.Parameter.userID = UserId
        ' page is passed through as given, 0 by default.
        req.Parameter.page = page

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("UserLibarySong not supported in mobile mode")

        Return req.MakeRequest
    End Function

#End Region
#Region "Get Songs"
    Public Function GetArtistAutoComplete(ByVal Name As String) As List(Of ArtistAutocomplete.ArtistList)
        ' Returns an empty list for an empty name before CheckConnect, so no connection is made
        ' for it.
        If Name.Length <= 0 Then Return New List(Of ArtistAutocomplete.ArtistList)

        CheckConnect()
        Utilities.log.logDebug("Api GetArtistAutoComplete", "Begin for " & Name)

        Dim req As New ArtistAutocomplete.getArtistAutocompleteResultsRequest(Me)
        req.Parameter = New ArtistAutocomplete.getArtistAutocompleteResultsParams
        req.Parameter.query = Name

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("GetArtistAutoComplete not supported in mobile mode")

        ' Only the result list is returned; the fault and header of the response are dropped.
        Return req.MakeRequest.result
    End Function

    Public Function GetSongsByArtist(ByVal Song As SearchArtist.SearchArtistResult) As artistGetSongs.artistGetSongsResponse
        CheckConnect()
        Utilities.log.logDebug("Api GetSongsByArtist", "Begin for " & Song.ArtistID)

        Dim req As New artistGetSongs.artistGetSongsRequest(Me)
        req.Parameter = New artistGetSongs.artistGetSongsParams
        req.Parameter.artistID = Song.ArtistID
        ' Not applies to the whole comparison, so any nonzero IsVerified gives True: 1 gives True,
        ' 0 gives False.
        req.Parameter.isVerified = Not Song.IsVerified = 0

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("GetSongsByArtist not supported in mobile mode")

        Return req.MakeRequest

    End Function

    Public Function GetSongsByAlbum(ByVal Song As SearchArtist.SearchArtistResult) As albumGetSongs.albumGetSongsResponse
        CheckConnect()
        Utilities.log.logDebug("Api GetSongsByAlbum", "Begin for " & Song.AlbumID)

        Dim req As New albumGetSongs.albumGetSongsRequest(Me)
        req.Parameter = New albumGetSongs.albumGetSongsParams
        ' Takes the album id from the same search result type that GetSongsByArtist uses for the
        ' artist id.
        req.Parameter.albumID = Song.AlbumID
        req.Parameter.isVerified = Not Song.IsVerified = 0

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("GetSongsByAlbum not supported in mobile mode")

        Return req.MakeRequest
    End Function

#End Region

#Region " Special Calls "
    ''' <summary>
    ''' Does not call CheckConnect itself; GetMusicStream connects before calling it. It tries
    ''' GetStreamKeyFromSongIDEx first and falls back to GetStreamKeysFromSongIDs when that request
    ''' throws or returns no key.
    ''' </summary>
    Public Function GetStreamKey(ByVal SongId As Integer) As GetStreamKeyFromSongIDEx.GetStreamKeyFromSongIDExResult
        Try
            Utilities.log.logDebug("Api GetMusicStream", "Begin fetching streamkey(With GetStreamKeyFromSongIDEx) for " & SongId)

            Dim req As New GetStreamKeyFromSongIDEx.GetStreamKeyFromSongIDExRequest(Me)
            req.Parameter = New GetStreamKeyFromSongIDEx.GetStreamKeyFromSongIDExParams
            req.Parameter.songID = SongId
            ' Both attempts send the country held by this client, which the connect step fills.
            req.Parameter.country = myCountry

            Dim res = req.MakeRequest

            Dim streamKeyResult = res.result

            'check if we got a valid key
            If streamKeyResult.streamKey Is Nothing Or streamKeyResult.streamKey = "" Then Throw New Exception("Invalid Stream Key")

            'return valid result
            Return streamKeyResult
        Catch ex As Exception
            ' This catch handles both exceptions from the first request and the empty-key case
            ' thrown above. Errors from this second request propagate to the caller.
            Utilities.log.logDebug("Api GetMusicStream", "Begin fetching streamkey(With GetStreamKeysFromSongIDs) for " & SongId)

            Dim req As New GetStreamKeysFromSongIDs.GetStreamKeysFromSongIDsRequest(Me)
            req.Parameter = New GetStreamKeysFromSongIDs.GetStreamKeysFromSongIDsParams

            ' The batch request is sent with a one-element list holding SongId, and the answer is
            ' looked up by that same id.
            req.Parameter.songIDs = New List(Of Integer)
            req.Parameter.songIDs.Add(SongId)
            req.Parameter.country = myCountry

            Dim res = req.MakeRequest()

            'return valueated result, if correct else let the timeout value be thrown
            Return res.result(SongId)

        End Try

    End Function
    ''' <param name="SongId">Obtain by GetSongs Methods</param>
    ''' <param name="ArtistId">Obtain by GetSongs Methods</param>
    ''' <returns></returns>
    ''' <remarks>- SongStreamCalls per Minute
    '''          - SongStreamCalls per Hours
    '''          - SongStreamCalls per Day
    '''          - Interval between two SongStreamCalls
    ''' \throws System.Net.Exception for each invalid return</remarks>
    Public Function GetMusicStream(ByVal SongId As Integer, ByVal ArtistId As Integer) As Music.GroovesharkAudioStream
        ' Three steps run in order: add the song to the server-side queue named by QueueID, fetch
        ' a stream key for it, then open the stream with that key, ip and server id.
        CheckConnect()
        Utilities.log.logDebug("Api GetMusicStream", "Adding Song to Queue")

        Dim req As New addSongsToQueue.Request(Me)
        req.Parameter = New addSongsToQueue.Params

        req.Parameter.songIDsArtistIDs = New List(Of addSongsToQueue.songIdArtistId)

        Dim AddSong As New addSongsToQueue.songIdArtistId
        AddSong.artistID = ArtistId
        AddSong.songID = SongId

        req.Parameter.songIDsArtistIDs.Add(AddSong)
        req.Parameter.songQueueID = myQueueID
        ' Its response is not inspected before the key lookup.
        req.MakeRequest()

        ' Exceptions from the key lookup propagate directly from here.
        Dim res = GetStreamKey(SongId)


        Dim audioStream As Music.GroovesharkAudioStream
        Try
            Utilities.log.logDebug("Api GetMusicStream", "Begin fetching stream for " & res.streamKey & " @" & res.ip)

            Dim realreq As New GetMusicStream(Me)
            realreq.streamKey = res.streamKey
            realreq.ip = res.ip
            realreq.streamServerId = res.streamServerID
            realreq.id = SongId
            Dim response = realreq.MakeRequest


            audioStream = response.result

        Catch ex As Exception
            ' On failure, a stream object without an underlying stream is built only to remove the
            ' queued song using the same key and server. The exception is then thrown again.
            audioStream = New Music.GroovesharkAudioStream(Nothing, Me, res.ip, res.streamServerID, res.streamKey, SongId)
            audioStream.RemoveSongFromQueue()
            Throw ex
        End Try

        Return audioStream
    End Function

    Public Function GetSongBitrate(ByVal SongId As Integer, ByVal ArtistID As Integer, Optional ByVal MaxDownloadBytes As Integer = 256) As Integer
        ' Counts bytes consumed so far, compared with both MaxDownloadBytes and the stream's
        ' reported Length.
        Dim TotalRead As Integer = 0
        ' Reads in 64-byte chunks. With the default MaxDownloadBytes of 256, at most four full
        ' reads are made, or fewer if Length is reached first.
        Dim buffer(63) As Byte
        Dim head As Mp3Header.MP3Header
        Dim audioStream As Music.GroovesharkAudioStream

        audioStream = GetMusicStream(SongId, ArtistID)
        head = New Mp3Header.MP3Header

        Dim MemoryStream As New MemoryStream

        ' Stops at whichever limit comes first. A short read can push TotalRead past
        ' MaxDownloadBytes, e.g. 232 + 64 = 296, which still ends the loop.
        Do Until TotalRead >= MaxDownloadBytes OrElse TotalRead = audioStream.Length
            'Read Stream
            Dim read As Integer
            read = audioStream.Stream.Read(buffer, 0, buffer.Length)
            MemoryStream.Write(buffer, 0, read)
            TotalRead += read
            ' The accumulated bytes, not just the last chunk, are handed to the parser on each
            ' pass, and the first positive bitrate returns at once.
            head.ReadMP3Information(MemoryStream)
            If head.intBitRate > 0 Then
                MemoryStream.Close()
                audioStream.Stream.Close()
                Return head.intBitRate
            End If
        Loop
        ' Reached when neither limit produced a bitrate; both streams are closed before returning
        ' 0.
        MemoryStream.Close()
        audioStream.Stream.Close()

        'Now we couldn't calculate the Bitrate
        Return 0
    End Function

    ''' <summary>
    ''' Opens a full stream through GetMusicStream, including the queue step, only to read its
    ''' Length, then closes it.
    ''' </summary>
    Public Function GetSongFileSize(ByVal SongId As Integer, ByVal ArtistId As Integer) As Integer
        'use GetSongBitrate to be shure that the size maybe shorten, so size don't have to be right
        Dim audioStream As Music.GroovesharkAudioStream
        audioStream = GetMusicStream(SongId, ArtistId)
        Dim Length = audioStream.Length
        audioStream.Stream.Close()
        Return Length
    End Function

#End Region


#Region "Get Song Weblink"

    Public Function GetSongOnGrooveshark(ByVal SongId As Integer) As String
        ' Fixed prefix; the token returned for the song is appended to it.
        Dim ret = "http://grooveshark.com/#/s//"
        CheckConnect()
        Utilities.log.logDebug("Api GetSongOnGrooveshark", "Begin for " & SongId)

        Dim req As New GetTokenForSong.GetTokenForSongRequest(Me)
        req.Parameter = New GetTokenForSong.GetTokenForSongParams
        req.Parameter.songID = SongId
        req.Parameter.country = myCountry

        If req.AllowedMobile = False And IsMobileShark Then Throw New Exception("GetSongOnGrooveshark not supported in mobile mode")

        ' The Token from the GetTokenForSong response is appended unchanged.
        Return ret & req.MakeRequest.result.Token
    End Function

#End Region

#Region "Helpers"
    ''' <summary>
    ''' Every request of this client is built here, so TimeOut, Proxy, the session cookie and the
    ''' optional gzip header apply uniformly. The session lookups pass Post as False to send a GET.
    ''' </summary>
    Public Function GetWebRequestWithHttpHeaders(ByVal Url As String, Optional ByVal Post As Boolean = True) As HttpWebRequest
        Dim Request As HttpWebRequest

        Request = WebRequest.Create(Url)

        Request.Timeout = TimeOut
        Request.Proxy = Proxy

        If Post Then Request.Method = "POST"

        Request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64; rv:5.0) Gecko/20100101 Firefox/5.0"
        ' JSQueue is read at call time, so after a switch to mobile mode the referer carries the
        ' MobileShark revision.
        Request.Referer = "http://grooveshark.com/JSQueue.swf?" & JSQueue.GrooveClientRevision
        ' Before the first session is known, the cookie header is left out, as on the initial page
        ' request.
        If SessionID IsNot Nothing And SessionID <> "" Then Request.Headers.Add("Cookie", "PHPSESSID=" & SessionID)
        Request.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
        Request.ContentType = "application/json"

        Request.Headers("Accept-Language") = "de-de,de;q=0.8,en-us;q=0.5,en;q=0.3"
        Request.Headers("Accept-Charset") = "ISO-8859-1,utf-8;q=0.7,*;q=0.7"

        ' When this header is sent, the server may answer compressed. The session readers check
        ' ContentEncoding for gzip and decompress themselves.
        If UseGZip Then Request.Headers("Accept-Encoding") = "gzip,deflate"

        Return Request
    End Function

    Public Function GetResponse(ByRef wr As HttpWebRequest) As HttpWebResponse
        Try
            ' HttpWebRequest throws WebException for HTTP error statuses as well as network
            ' failures, and those exceptions reach the caller.
            Return wr.GetResponse
        Catch e As System.Net.WebException
            Throw e
        End Try
    End Function
#End Region

#Region "Private Helpers"
    Private Function GetSessionFromUrl(ByVal Url As String) As String
        Dim result As String
        Dim response As HttpWebResponse = Me.GetResponse((GetWebRequestWithHttpHeaders(Url, False)))

        If response Is Nothing Then
            Throw New System.Exception("Could not get a session cookie from grooveshark.com. The server did not respond.")
        End If

        Dim cookieHead As String = response.GetResponseHeader("Set-Cookie")

        If Not cookieHead.StartsWith("PHPSESSID=") OrElse Not cookieHead.Contains(";") Then
            Utilities.log.logWarning("Api GetGroovesharkSessionId", "Could not get a session id from grooveshark.com. Invalid Set-Cookie header.")
            Throw New System.Exception("Could not get a session id from grooveshark.com. Invalid Set-Cookie header.")
        End If

        ' "PHPSESSID=" is 10 characters, so the value runs from index 10 up to the first
        ' semicolon. For that prefix, 32 characters and then ";path=/", IndexOf(";") is 42 and the
        ' length taken is 42 - 10 = 32.
        result = cookieHead.Substring(10, cookieHead.IndexOf(";") - 10)
        Utilities.log.logDebug("Api GetGroovesharkSessionId", "Sessionid received, length: " & result.Length)

        ' Any length other than 32 is rejected with an exception.
        If result.Length <> 32 Then
            Utilities.log.logWarning("Api GetGroovesharkSessionId", "Session id should be 32 bytes.")

            ' lets hope that 32 bytes trick is a bug and will be fixed soon
            Throw New System.Exception("Session id should be 32 bytes.")
        End If
        response.Close()

        Return result
    End Function
    ''' <summary>
    ''' Tries the main page first. A usable PHPSESSID cookie gives the session id, and the page body
    ''' is then checked for a regional block or parsed for the country. Without that cookie, the id
    ''' comes from the API instead. The returned id is what Connect uses to derive the secret key.
    ''' </summary>
    Private Function GetGroovesharkSessionId() As String
        Utilities.log.logDebug("Api GetGroovesharkSessionId", "Begin")
        Dim newSessionId As String

        Dim response As HttpWebResponse = Me.GetResponse((GetWebRequestWithHttpHeaders("http://grooveshark.com", False)))

        If response Is Nothing Then
            Throw New System.Exception("Could not get a session id from grooveshark.com. The server did not respond.")
        End If

        Dim cookieHead As String = response.GetResponseHeader("Set-Cookie")

        ' And does not short-circuit, so all three conditions are evaluated; they are independent
        ' reads of the same string.
        If cookieHead.Length > 0 And cookieHead.StartsWith("PHPSESSID=") And cookieHead.Contains(";") Then
            newSessionId = cookieHead.Substring(10, cookieHead.IndexOf(";") - 10)
            Utilities.log.logDebug("Api GetGroovesharkSessionId", "Sessionid received, length: " & newSessionId.Length)
            If newSessionId.Length <> 32 Then
                Utilities.log.logWarning("Api GetGroovesharkSessionId", "Session id should be 32 bytes.")
                ' lets hope that 32 bytes trick is a bug and will be fixed soon
                Throw New System.Exception("Session id should be 32 bytes.")
            End If
        Else
            ' The response is closed before the API fallback, and that path returns at once
            ' without reading the body, so no country is parsed from the page.
            response.Close()
            Utilities.log.logWarning("Api GetGroovesharkSessionId", "Trying to load session over the api.")
            Try
                ' GetSessionIdFromApi also resets myCountry to its fixed default values.
                newSessionId = GetSessionIdFromApi()
            Catch ex As Exception
                Utilities.log.logWarning("Api GetGroovesharkSessionId", "Problem getting the session from the mobile version")
                Throw New System.Exception("Could not get a session id from grooveshark.com. Invalid Set-Cookie header.")
            End Try
            Return newSessionId
        End If

        Utilities.log.logDebug("Api GetGroovesharkSessionId", "Cookie received")
        Dim responseStream As Stream = response.GetResponseStream()
        Dim hackString As String
        Using responseStream
            ' Decompression is done by hand because AutomaticDecompression is not set on the
            ' request; a gzip body only comes back when UseGZip asked for it.
            If response.ContentEncoding = "gzip" Then
                Using gZipStream As New System.IO.Compression.GZipStream(responseStream, IO.Compression.CompressionMode.Decompress)
                    Using reader As StreamReader = New StreamReader(gZipStream, Encoding.ASCII)
                        hackString = reader.ReadToEnd()
                    End Using
                End Using
            Else
                Using reader As StreamReader = New StreamReader(responseStream, Encoding.ASCII)
                    hackString = reader.ReadToEnd()
                End Using
            End If
        End Using

        If hackString Is Nothing Then
            Throw New System.IO.InvalidDataException("Unexpected cowbell/country response format")
        End If

        Utilities.log.logDebug("Api GetGroovesharkSessionId", "HackString: " & hackString)


        ' And binds tighter than Or, so this reads as (block marker div And block text) Or an
        ' empty page; either one triggers mobile mode.
        If hackString.Contains("<div id=""heartbroken"">") And hackString.Contains("GEMA") Or hackString.Trim = "" Then
            ' country has returned GEMA heartbroken
            Utilities.log.logWarning("Api GetGroovesharkSessionId", "Seems to be in germany, loading workaround 1")
            myGema = -1
            Try
                ' Throwing here lands in the catch below, so with mobile mode disallowed the
                ' caller gets the generic block exception.
                If myDisallowMobileGrooveshark Then
                    Utilities.log.logInfo("Api GetGroovesharkSessionId", "Disallowed Mobile Grooveshark, using tor")
                    Throw New Exception("Disallowed Mobile Grooveshark")
                End If
                ' Both slots now hold the same object as MobileShark, which is what IsMobileShark
                ' detects; the change lasts until Reconnect.
                JSQueue = MobileShark
                HtmlShark = MobileShark
                ' Replaces the id taken from the cookie above with one from the mobile route.
                newSessionId = GetMobileGroovesharkSessionId()
            Catch ex As Exception
                Utilities.log.logWarning("Api GetGroovesharkSessionId", "Workaround 1 failed, try using tor...")
                Throw New System.Exception("GEMA Blocks Grooveshark in Germany...")
            End Try

        Else
            Try
                ' Eleven characters, ending in the opening brace.
                Dim strLookForCountry = """country"":{"
                ' Points at the opening brace: the index of the match plus 11 minus 1. It is
                ' computed before the Contains check, so when the text is missing the value is
                ' meaningless but never used.
                Dim intLookForCountry = hackString.IndexOf(strLookForCountry) + strLookForCountry.Length - 1

                If hackString.Contains(strLookForCountry) Then
                    Dim serializer As New Newtonsoft.Json.JsonSerializer
                    ' Takes everything from the brace through the first closing brace after it.
                    ' For example, text containing "country":{"a":"1"}, yields {"a":"1"}.
                    Dim countryData = hackString.Substring(intLookForCountry, hackString.Substring(intLookForCountry).IndexOf("}") + 1)
                    Utilities.log.logDebug("Api GetGroovesharkSessionId", "countryData: " & countryData)
                    Using strReader As TextReader = New StringReader(countryData)
                        myCountry = serializer.Deserialize(strReader, GetType(GroovesharkCountry))
                    End Using
                Else
                    Utilities.log.logWarning("Api GetGroovesharkSessionId", "Country not found!")
                    Throw New System.Exception("Country not found!")
                End If
            Catch ex As Exception
                Utilities.log.logWarning("Api GetGroovesharkSessionId", "Country not found, json problem!")
            End Try

            response.Close()

            Return newSessionId

        End If

        ' Reached only from the blocked branch, returning the mobile session id.
        Return newSessionId

    End Function
    ''' <summary>
    ''' Loads the HTML5 page and reads its body, then obtains the session id through
    ''' GetSessionIdFromApi; the cookie and body read here do not feed the return value.
    ''' </summary>
    Private Function GetMobileGroovesharkSessionId() As String
        Dim response As HttpWebResponse = Me.GetResponse((GetWebRequestWithHttpHeaders("http://html5.grooveshark.com", False)))

        If response Is Nothing Then
            Throw New System.Exception("Could not get a session id from grooveshark.com. The server did not respond.")
        End If

        Dim cookieHead As String = response.GetResponseHeader("Set-Cookie")

        Dim responseStream As Stream = response.GetResponseStream()
        Dim hackString As String
        Using responseStream
            If response.ContentEncoding = "gzip" Then
                Using gZipStream As New System.IO.Compression.GZipStream(responseStream, IO.Compression.CompressionMode.Decompress)
                    Using reader As StreamReader = New StreamReader(gZipStream, Encoding.ASCII)
                        hackString = reader.ReadToEnd()
                    End Using
                End Using
            Else
                Using reader As StreamReader = New StreamReader(responseStream, Encoding.ASCII)
                    hackString = reader.ReadToEnd()
                End Using
            End If
        End Using


        Return GetSessionIdFromApi()

    End Function
    ''' <summary>
    ''' Get the SessionId offically courtecy of the Grooveshark-Api Team
    ''' http://developers.grooveshark.com/docs/public_api/v3/2012/#A41
    ''' </summary>
    ''' <returns>The Session Id</returns>
    ''' <remarks></remarks>
    Public Function GetSessionIdFromApi() As String
        ' Resets the country to fixed default values before the call, overwriting any country
        ' parsed earlier. Connect later replaces it through GetCountry when that succeeds.
        myCountry = New GroovesharkCountry("0", "0", "0", "1", "0", "0", "1")

        Dim req As New initiateSession.initiateSessionRequest(Me)
        req.Parameter = New initiateSession.initiateSessionParams
        Dim result = req.MakeRequest.result

        ' Same 32-character rule as for cookie-based ids.
        If result.Length <> 32 Then
            Utilities.log.logWarning("Api GetGroovesharkSessionId", "Session id should be 32 bytes.")

            ' lets hope that 32 bytes trick is a bug and will be fixed soon
            Throw New System.Exception("Session id should be 32 bytes.")
        End If

        Return result
    End Function
    ''' <summary>
    ''' Must run after mySecretKey is set, since the key is sent as the request parameter; Connect
    ''' orders the calls that way.
    ''' </summary>
    Private Function GetCommunicationToken() As String
        'This function works only as usable call, done as proof of concept
        Utilities.log.logDebug("Api GetCommunicationToken", "Begin")

        Dim req As New CommunicationToken.GetCommunicationTokenRequest(Me)
        req.Parameter = New CommunicationToken.GetCommunicationTokenParams
        req.Parameter.secretKey = mySecretKey

        Return req.MakeRequest.result
    End Function
    ''' <summary>
    ''' Get the Country Information
    ''' </summary>
    ''' <returns>The avariable Country Object</returns>
    Public Function GetCountry() As GroovesharkCountry
        ' Called by Connect after the token exists; failures there are logged and ignored.
        Utilities.log.logDebug("Api GetCountry", "Begin")

        Dim req As New getCountry.getCountryRequest(Me)
        Return req.MakeRequest.result
    End Function

    ''' <summary>
    ''' Returns True only when a newer file was found and installed. It returns False when the user
    ''' declines or when the version check finds nothing.
    ''' </summary>
    Public Function UpdateGrooveFix(Optional ByVal PathPrefix As String = "") As Boolean
        Dim su As New TelmeNia.TelmeNia

        ' The installed version is taken from JSQueue, which after a switch to mobile mode is the
        ' MobileShark instance.
        Dim result As String = su.checkVersion("groovefix", "BelbeNo's GrooveFix.xml", JSQueue.GrooveFixVersion)
        If su.LastCheckPositive Then
            Utilities.log.logDebug("UpdateGrooveFix()", "Update found, ask.")
            ' Shows a modal message box, so this call needs an interactive session.
            If MsgBox("There seems to be a small GrooveFix.xml update, do you want to install this update?", MsgBoxStyle.YesNo, "GrooveFix.xml Update") = MsgBoxResult.Yes Then
                Utilities.log.logDebug("UpdateGrooveFix()", "Start download")
                ' The file is written to PathPrefix followed by GrooveFix.xml. With the default
                ' empty prefix, that is a relative path resolved against the current directory.
                su.DownloadAndUpdate("https://updates.example/grooveshark/xml/GrooveFix.xml", PathPrefix & "GrooveFix.xml")
                MsgBox("GrooveFix.xml has been updated", MsgBoxStyle.OkOnly, "GrooveFix.xml Update")
                Utilities.log.logDebug("UpdateGrooveFix()", "Download successfully")
            Else
                Return False
            End If
        End If

        ' Reached when no update was found, giving False, or after a download, giving True.
        Return su.LastCheckPositive
    End Function
#End Region

End Class
