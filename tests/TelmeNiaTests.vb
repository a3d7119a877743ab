Imports System.IO
Imports System.Net

Public Class TelmeNiaTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly updates As New TelmeNia.TelmeNia

    Public Sub New(ByVal standIn As StandInFixture)
        WebRequest.DefaultWebProxy = standIn.Proxy
    End Sub

    <Fact>
    Public Sub CheckVersionTellsNewestNewerAndConnectionError()
        Assert.Equal("You seem to have the newest version of CalleTra", updates.checkVersion("calletra", "CalleTra", "2.3.0.0"))
        Assert.False(updates.LastCheckPositive)

        Dim newer = updates.checkVersion("calletra", "CalleTra", "2.2.9.0")
        Assert.StartsWith("There seems to be a new version of CalleTra", newer)
        Assert.Contains("2.3.0.0", newer)
        Assert.True(updates.LastCheckPositive)

        ' With the default proxy on a closed port the request fails, and the error text is
        ' returned instead of an exception.
        WebRequest.DefaultWebProxy = StandInFixture.ClosedProxy()
        Assert.Equal("Connection Error, please check your online status", updates.checkVersion("calletra", "CalleTra", "1.0"))
        Assert.False(updates.LastCheckPositive)
    End Sub

    <Fact>
    Public Sub CheckVersionBooleanGivesNothingForTheNewest()
        Assert.Null(updates.checkVersionBoolean("groovefix", "GrooveFix.xml", "1.0.0.0"))
        Assert.False(updates.LastCheckPositive)
        Assert.Contains("2.3.0.0", updates.checkVersionBoolean("calletra", "CalleTra", "1.0.0.0"))
        Assert.True(updates.LastCheckPositive)
    End Sub

    <Fact>
    Public Sub GetAllListsEveryVersionAndGetAllWithLinksTheLinks()
        ' One line per product, name and version joined by "*", with the lines separated by LF.
        Assert.Equal("groovefix*1.0.0.0" & vbLf & "calletra*2.3.0.0", updates.getAll())
        Dim withLinks = updates.getAllWithLinks()
        Assert.StartsWith("groovefix*1.0.0.0*https://updates.example/grooveshark/xml/GrooveFix.xml" & vbLf & "calletra*2.3.0.0*", withLinks)
        Assert.EndsWith("available @belbeno.com", withLinks)
    End Sub

    <Fact>
    Public Sub DownloadAndUpdateReplacesTheLocalFileOverHttpsOnly()
        Dim local = Path.GetTempFileName()
        File.WriteAllText(local, New String("x"c, 5000))
        ' A plain http URL must be refused before the local file is touched, which the next
        ' assertion checks.
        Assert.Throws(Of ArgumentException)(Sub() updates.DownloadAndUpdate("http://updates.example/grooveshark/xml/GrooveFix.xml", local))
        Assert.Equal(New String("x"c, 5000), File.ReadAllText(local))

        ' Over https the request goes through a CONNECT tunnel to the server, and the file is
        ' replaced by the served XML.
        updates.DownloadAndUpdate("https://updates.example/grooveshark/xml/GrooveFix.xml", local)
        Dim root = XDocument.Load(local).Root
        Assert.Equal("1.0.0.0", root.@version)
        Assert.Equal("jsqueue", root.<jsqueue>.@client)
        File.Delete(local)
    End Sub
End Class
