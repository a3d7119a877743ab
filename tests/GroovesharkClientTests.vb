Imports System.IO
Imports System.Net
Imports CalleTra.Groove
Imports CalleTra.Groove.Functions
Imports StandIn

Public Class GroovesharkClientTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly standIn As StandInFixture
    Private ReadOnly client As GroovesharkClient

    Public Sub New(ByVal standIn As StandInFixture)
        Me.standIn = standIn
        ' This client is built without ConnectJustInTime, and the first test asserts isConnected
        ' straight away, so the tests expect the connect to happen in this constructor.
        client = New GroovesharkClient(Proxy:=standIn.Proxy)
    End Sub

    ''' <summary>
    ''' Keeps the order of the songs, because the assertions compare ordered sequences and not sets.
    ''' </summary>
    Private Shared Function Ids(ByVal songs As IEnumerable(Of SearchArtist.SearchArtistResult)) As Integer()
        Return songs.Select(Function(s) s.SongID).ToArray()
    End Function

    ''' <summary>
    ''' Fills only the four fields the by-artist and by-album lookups are tested with; verified is 0
    ''' or 1 in these tests.
    ''' </summary>
    Private Shared Function Song(ByVal songID As Integer, ByVal artistID As Integer, ByVal albumID As Integer, ByVal verified As Byte) As SearchArtist.SearchArtistResult
        Return New SearchArtist.SearchArtistResult With {.SongID = songID, .ArtistID = artistID, .AlbumID = albumID, .IsVerified = verified}
    End Function

    ''' <summary>
    ''' Reads the audio to its end and closes it; the count of bytes read.
    ''' </summary>
    Private Shared Function ReadToEnd(ByVal audio As Music.GroovesharkAudioStream) As Long
        Using bytes As New MemoryStream
            ' The copy drains the audio to its end, so the returned count can be checked against
            ' audio.Length or GetSongFileSize.
            audio.Stream.CopyTo(bytes)
            audio.Stream.Close()
            Return bytes.Length
        End Using
    End Function

    ''' <summary>
    ''' Fetches a new stream key for the song and marks it played in the client's queue. The tests
    ''' read True as the song still being in that queue and False as it having been removed, so the
    ''' song must first be queued by GetMusicStream on the same client.
    ''' </summary>
    Private Function QueuedAndPlayed(ByVal songID As Integer) As Boolean
        Dim key = client.GetStreamKey(songID)
        Dim req As New markSongQueueSongPlayed.Request(client)
        req.Parameter = New markSongQueueSongPlayed.Params With {.songID = songID, .streamKey = key.streamKey, .streamServerID = key.streamServerID, .songQueueID = client.QueueID}
        Return req.MakeRequest().result.Result
    End Function

    <Fact>
    Public Sub ConnectGetsSessionKeyTokenAndCountryAndReconnectANewSession()
        Assert.True(client.isConnected)
        ' The secret key must be the lowercase MD5 hex of the 32-character session ID. Country 55
        ' comes from the country JSON that the server embeds in its session page.
        Assert.Equal(32, client.SessionID.Length)
        Assert.Equal(HashHelper.GetMD5Hash(client.SessionID), client.SecretKey)
        Assert.Equal(13, client.CommunicationToken.Length)
        Assert.Equal("55", client.Country.ID)
        Assert.False(client.Gema)
        Assert.False(client.IsMobileShark)

        Dim firstSession = client.SessionID
        ' The server makes a new session on every GET of its root page, so a reconnect must yield
        ' a different session ID.
        client.Reconnect()
        Assert.True(client.isConnected)
        Assert.NotEqual(firstSession, client.SessionID)
        Assert.Equal("55", client.GetCountry().ID)
    End Sub

    <Fact>
    Public Sub AFailedConnectLetsTheNextConnectThrough()
        ' ClosedProxy names a port that was just freed, so this first CheckConnect fails to
        ' connect.
        Dim proxy = StandInFixture.ClosedProxy()
        Dim later As New GroovesharkClient(ConnectJustInTime:=True, Proxy:=proxy)
        Assert.Throws(Of WebException)(Sub() later.CheckConnect())

        ' The test relies on the client still using this same WebProxy object: moving its address
        ' to the live server must let the second CheckConnect through instead of keeping the
        ' failed state.
        proxy.Address = standIn.Proxy.Address
        later.CheckConnect()
        Assert.True(later.isConnected)
    End Sub

    <Fact>
    Public Sub GzipAnswersAreUnpacked()
        ' The server gzips text answers whenever Accept-Encoding contains gzip, so with UseGZip
        ' set both the session page and the JSON arrive packed.
        Dim gzip As New GroovesharkClient(ConnectJustInTime:=True, Proxy:=standIn.Proxy) With {.UseGZip = True}
        gzip.CheckConnect()
        Assert.Equal("55", gzip.Country.ID)
        Assert.Equal({101, 103, 100, 102, 104}, Ids(gzip.PopularSongs().result.Songs))
    End Sub

    <Fact>
    Public Sub BlockedStartFallsBackToMobileUnlessDisallowed()
        ' A separate server on its own free port, whose session page is the blocked page instead
        ' of the config with the country.
        Dim blocked = StandInServer.Start(blocked:=True)
        Try
            Dim proxy As New WebProxy("http://127.0.0.1:" & blocked.Port)
            Dim mobile As New GroovesharkClient(Proxy:=proxy)
            ' Against the blocked page the client is expected to set Gema and switch to mobile
            ' mode. A session and popular songs still work there, but playlists throw.
            Assert.True(mobile.Gema)
            Assert.True(mobile.IsMobileShark)
            Assert.Equal(32, mobile.SessionID.Length)
            Assert.Equal(5, mobile.PopularSongs().result.Songs.Count)
            Assert.Contains("not supported in mobile mode", Assert.Throws(Of Exception)(Sub() mobile.GetPlaylists(42)).Message)

            Dim ex = Assert.Throws(Of Exception)(Function() New GroovesharkClient(Proxy:=proxy, DisallowMobileGrooveshark:=True))
            Assert.Equal("GEMA Blocks Grooveshark in Germany...", ex.Message)
        Finally
            ' Finally frees the second server's port even when an assertion fails.
            blocked.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LoginChecksThePasswordAndLogoutEndsTheLogin()
        ' A wrong password is expected to give userID 0, and Logout then answers the string
        ' "false" because no login is active.
        Assert.Equal(0, client.Login("listener", "wrong").result.userID)
        Assert.Equal("false", client.Logout().result)

        Dim login = client.Login("listener", "tide-and-lantern").result
        Assert.Equal(42, login.userID)
        Assert.Equal("listener", login.username)
        Assert.Equal("true", client.Logout().result)
    End Sub

    <Fact>
    Public Sub PlaylistsAndTheirSongs()
        Assert.Equal({"Evening", "Brass"}, client.GetPlaylists(42).result.Playlists.Select(Function(p) p.name))
        Dim songs = client.GetPlaylistSongs(7).result.Songs
        Assert.Equal({101, 102}, Ids(songs))
        Assert.Equal({"Harbour Lights", "Lantern Song"}, songs.Select(Function(s) s.SongName))
    End Sub

    <Fact>
    Public Sub SearchArtistMatchesTitleArtistAndAlbum()
        ' Matches are case-insensitive, as the "QUIET" search below shows. Name and SongName are
        ' expected to carry the same title.
        Dim songs = client.SearchArtist("tide").result.result
        Assert.Equal({100, 101}, Ids(songs)) ' title "Morning Tide", album "Low Tide"
        Assert.Equal({"Morning Tide", "Harbour Lights"}, songs.Select(Function(s) s.Name))
        Assert.Equal({"Morning Tide", "Harbour Lights"}, songs.Select(Function(s) s.SongName))
        Assert.Equal({102, 103}, Ids(client.SearchArtist("QUIET").result.result)) ' artist
    End Sub

    <Fact>
    Public Sub PopularFavoriteAndLibrarySongs()
        Assert.Equal({101, 103, 100, 102, 104}, Ids(client.PopularSongs().result.Songs))
        Dim favorites = client.FavoriteSongs(42).result
        Assert.Equal({102, 100}, Ids(favorites))
        Assert.Equal("Lantern Song", favorites(0).SongName)

        ' Library pages hold two songs here: the default call gives 100 and 101 with hasMore set,
        ' and page 2 gives only 104, the last one, with hasMore cleared.
        Dim first = client.UserLibarySong(42).result
        Assert.Equal({100, 101}, Ids(first.Songs))
        Assert.True(first.hasMore)
        Dim last = client.UserLibarySong(42, 2).result
        Assert.Equal({104}, Ids(last.Songs))
        Assert.False(last.hasMore)
    End Sub

    <Fact>
    Public Sub ArtistAutoCompleteSendsNothingForAnEmptyName()
        Assert.Equal({"Ada Lovetone", "Adamant Brass"}, client.GetArtistAutoComplete("ada").Select(Function(a) a.Name))

        ' A ConnectJustInTime client that is still disconnected afterwards proves that an empty
        ' name sends no request at all.
        Dim idle As New GroovesharkClient(ConnectJustInTime:=True, Proxy:=standIn.Proxy)
        Assert.Empty(idle.GetArtistAutoComplete(""))
        Assert.False(idle.isConnected)
    End Sub

    <Fact>
    Public Sub SongsByArtistAndAlbumKeepToVerifiedSongsWhenTheSongIs()
        ' An unverified song (0) gets every song of artist 1, while a verified one (1) keeps only
        ' the verified songs, here 100 alone.
        Dim byArtist = client.GetSongsByArtist(Song(100, 1, 10, 0)).result.songs
        Assert.Equal({100, 101}, Ids(byArtist))
        Assert.Equal("Harbour Lights", byArtist(1).SongName)
        Assert.Equal({100}, Ids(client.GetSongsByArtist(Song(100, 1, 10, 1)).result.songs))
        Assert.Equal({102, 103}, Ids(client.GetSongsByAlbum(Song(102, 2, 11, 1)).result.songs))
    End Sub

    <Fact>
    Public Sub StreamKeyFallsBackToTheBatchRequest()
        Dim key = client.GetStreamKey(100)
        ' A stream key is 40 characters, and ip is the stream host whose stream.php the server
        ' answers.
        Assert.Equal(40, key.streamKey.Length)
        Assert.Equal("stream1.grooveshark.com", key.ip)
        Assert.Equal(40, client.GetStreamKey(103).streamKey.Length) ' only the batch request has one
    End Sub

    <Fact>
    Public Sub MusicStreamQueuesTheSongAndRemovesItWhenTheStreamFails()
        Dim audio = client.GetMusicStream(100, 1)
        ' The advertised Length must equal the bytes actually read.
        Assert.Equal(audio.Length, ReadToEnd(audio))
        Assert.True(QueuedAndPlayed(100))

        ' Song 104 has no audio, and the server answers its stream.php request with a 404, which
        ' the client must let through as a WebException carrying that response.
        Dim ex = Assert.Throws(Of WebException)(Function() client.GetMusicStream(104, 3)) ' no file
        Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
        ' Closing the error response frees its connection before the next request.
        ex.Response.Close()
        Assert.False(QueuedAndPlayed(104))
    End Sub

    <Fact>
    Public Sub RemoveSongsFromQueueRemovesOnlyTheEntriesAsked()
        client.GetMusicStream(100, 1).Stream.Close() ' queued as entry 1
        Dim remove As New removeSongsFromQueue.Request(client)
        remove.Parameter = New removeSongsFromQueue.Params With {.songQueueID = client.QueueID}
        ' Only entry 2 is removed, and song 100 sits in entry 1, so it must stay queued.
        remove.Parameter.songQueueSongIDs.Add(2)
        Assert.True(remove.MakeRequest().result)
        Assert.True(QueuedAndPlayed(100))
    End Sub

    <Fact>
    Public Sub BitrateAndFileSizeOfASong()
        Assert.Equal(320, client.GetSongBitrate(102, 2))
        Assert.Equal(0, client.GetSongBitrate(102, 2, MaxDownloadBytes:=0)) ' nothing is read past the limit
        ' The file size must match the byte count of the whole stream.
        Assert.Equal(ReadToEnd(client.GetMusicStream(102, 2)), client.GetSongFileSize(102, 2))
    End Sub

    <Fact>
    Public Sub SongOnGroovesharkLinksTheSongsToken()
        ' The exact expected string has an empty path segment before the token; the test pins that
        ' form.
        Assert.Equal("http://grooveshark.com/#/s//aTide1", client.GetSongOnGrooveshark(100))
    End Sub

    <Fact>
    Public Sub MarkSongDownloadedNeedsTheSongsStreamKey()
        Dim key = client.GetStreamKey(101)
        Dim req As New markSongDownloadedEx.markSongDownloadedExRequest(client)
        req.Parameter = New markSongDownloadedEx.markSongDownloadedExParams With {.songID = 101, .streamKey = key.streamKey, .streamServerID = key.streamServerID}
        ' With song 101's own stream key the download mark is accepted; the next step keeps the
        ' key but changes the song.
        Assert.True(req.MakeRequest().result.Result)

        ' the fault stays after the reconnect, so it is thrown
        req.Parameter.songID = 100
        Assert.Equal("Invalid stream key", Assert.Throws(Of Exception)(Function() req.MakeRequest()).Message)
    End Sub

    <Fact>
    Public Sub AFaultIsHealedByReconnecting()
        ' A session of 32 zeros is unknown to the server, so the first call faults. The client is
        ' expected to reconnect, which gives a new session ID, and retry, so favorites (102, then
        ' 100) still come back.
        client.SessionID = New String("0"c, 32)
        Assert.Equal({100}, Ids(client.FavoriteSongs(42).result.Skip(1)))
        Assert.NotEqual(New String("0"c, 32), client.SessionID)
    End Sub

    <Fact>
    Public Sub EnableDebugLogWritesCalleTraLog()
        Dim logFile = Path.Combine(Utilities.GetAppPath(), "CalleTra.log")
        ' Deleting the log first makes the assertion see only this test's lines.
        File.Delete(logFile)
        client.EnableDebugLog()
        Try
            client.GetCountry()
            Assert.Contains("Api GetCountry: Begin", File.ReadAllText(logFile))
        Finally
            ' Utilities.log is shared by the whole process, so a new logger is swapped in to stop
            ' later tests from writing to this log.
            Utilities.log = New SciLors_Logger.Logger
        End Try
    End Sub

    <Fact>
    Public Sub UpdateGrooveFixIsFalseWhenNoNewerFileIsListed()
        ' Points the process-wide default proxy at the server, which answers the update check and
        ' GrooveFix.xml; the setting stays for the rest of the run.
        WebRequest.DefaultWebProxy = standIn.Proxy
        Assert.False(client.UpdateGrooveFix())
    End Sub
End Class
