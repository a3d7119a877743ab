#Region "Imports"
Imports TelmeNia.My.Resources
Imports System.IO
Imports System.Text
Imports System.Net
#End Region


Public Class TelmeNia

#Region "VARIABLES"
    ' url zum check script
    Const url As String = "http://www.belbeno.com/updatecheck.php"

    ''' <summary>
    ''' True when the last checkVersion or checkVersionBoolean found a newer version, else False
    ''' </summary>
    Public Property LastCheckPositive As Boolean
#End Region

#Region "PRIVATE"

    ''' <summary>
    ''' Returns the content of the supplied url
    ''' </summary>
    ''' <param name="sURL">requested url</param>
    ''' <returns>content of the url</returns>
    Private Function webDownload(ByVal sURL As String) As String
        Return webDownload(sURL, Encoding.Default)
    End Function
    ''' <summary>
    ''' Overload to handle cases when we have to record from nonstandard encodings
    ''' </summary>
    Private Function webDownload(ByVal sURL As String, ByVal enc As Encoding) As String
        Try
            Dim webRequest As WebRequest = WebRequest.Create(sURL)
            'add the http method!
            webRequest.Method = "GET"

            'Request response, closed with its stream and reader also when the read fails:
            Using response As WebResponse = webRequest.GetResponse
                ' Open data stream:
                Dim webStream As Stream = response.GetResponseStream
                ' Create reader of data stream
                Using reader As StreamReader = New StreamReader(webStream, enc)
                    Return reader.ReadToEnd
                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Sub ReadWriteStream(ByVal readStream As Stream, ByVal writeStream As Stream)


        Dim Length As Integer = 256
        Dim buffer(Length - 1) As [Byte]
        Dim bytesRead As Integer = readStream.Read(buffer, 0, Length)
        ' write the required bytes 
        Do While bytesRead > 0
            writeStream.Write(buffer, 0, bytesRead)
            bytesRead = readStream.Read(buffer, 0, Length)
        Loop
        readStream.Close()

        writeStream.Flush()
        writeStream.Close()

    End Sub

#End Region

#Region "OPEN"
    ''' <summary>
    ''' Replaces LocalFile with the download of Url, which must be https: plain http lets anyone on the way change the file
    ''' </summary>
    Public Sub DownloadAndUpdate(ByVal Url As String, ByVal LocalFile As String)
        If New Uri(Url).Scheme <> Uri.UriSchemeHttps Then Throw New ArgumentException("Updates are downloaded over https only", "Url")

        ' Create a request for the URL.        
        Dim webRequest As WebRequest = WebRequest.Create(Url)
        'add the http method!
        webRequest.Method = "GET"

        ' The whole download is read before the local file is truncated, so a failed one leaves it as it was
        Dim downloaded As New MemoryStream
        'Request response:
        Using response As WebResponse = webRequest.GetResponse

            ' Open data stream:
            Dim webStream As Stream = response.GetResponseStream
            ReadWriteStream(webStream, downloaded)
        End Using

        ' Open the local file
        Using Local As New FileStream(LocalFile, FileMode.Truncate)
            ReadWriteStream(New MemoryStream(downloaded.ToArray()), Local)
        End Using

    End Sub
#End Region

#Region "PUBLIC"
    ''' <summary>
    ''' builds the correct url from the input parameters
    ''' </summary>
    ''' <param name="Program">program identifier</param>
    ''' <param name="Version">program version</param>
    ''' <returns>complete url</returns>
    Private Function buildURL(ByVal Program As String, ByVal Version As String) As String
        Return url & "?p=" & WebUtility.UrlEncode(Program) & "&v=" & WebUtility.UrlEncode(Version)
    End Function

    ''' <summary>
    ''' checks the most recent version of your program
    ''' </summary>
    ''' <param name="Program">your program identifier</param>
    ''' <param name="LongName">your full package name</param>
    ''' <param name="Version">your version as 1.0.0.0</param>
    ''' <returns>string with information for your user</returns>
    ''' <remarks>this function will always return your users a readable string, thus no validation needed</remarks>
    Public Function checkVersion(ByVal Program As String, ByVal LongName As String, ByVal Version As String) As String

        ' connect to website and get all versions in the form
        ' <identifier>*<version>

        Dim lines As String = webDownload(buildURL(Program, Version))
        LastCheckPositive = Not (lines = Nothing OrElse lines = "0")

        If lines = Nothing Then
            Return "Connection Error, please check your online status"
        ElseIf lines = "0" Then
            Return "You seem to have the newest version of " & LongName
        Else
            Return "There seems to be a new version of " & LongName & vbNewLine & vbNewLine & lines

        End If

    End Function

    ''' <summary>
    ''' checks the most recent version of your program
    ''' </summary>
    ''' <param name="Program">your program identifier</param>
    ''' <param name="LongName">your full package name</param>
    ''' <param name="Version">your version as 1.0.0.0</param>
    ''' <returns>string with information for your user OR nothing if he has the recent version</returns>
    ''' <remarks>this function will return nothing upon connection error or newest version. permits easy decision making
    ''' I would recommend creating a custom version of this function to work in your program with eventual standard stream redirecting</remarks>
    Public Function checkVersionBoolean(ByVal Program As String, ByVal LongName As String, ByVal Version As String) As String

        ' connect to website and get all versions in the form
        ' <identifier>*<version>

        Dim lines As String = webDownload(buildURL(Program, Version))
        LastCheckPositive = Not (lines = Nothing OrElse lines = "0")

        If lines = Nothing OrElse lines = "0" Then
            Return Nothing
        Else
            Return "There seems to be a new version of " & LongName & vbNewLine & vbNewLine & lines

        End If

    End Function

    ''' <summary>
    ''' Returns all available versions on the database with the given type (if available)
    ''' </summary>
    ''' <returns>plain text list of all available versions</returns>
    ''' <remarks>may be an empty line if nothing is available</remarks>
    Public Function getAll() As String

        ' connect to website and get all versions in the form
        ' <identifier>*<version>

        Dim data As String = webDownload(url & "?a=all")

        If data Is Nothing Then
            Return "Connection Error, please check your online status"
        Else
            Return data
        End If

    End Function

    ''' <summary>
    ''' Gets all information from my website in a more complex form containing private information
    ''' </summary>
    ''' <remarks>returns links, list size, helper links, and the ability to create your own links for your new versions</remarks>
    Public Function getAllWithLinks() As String
        ' connect to website and get all versions in the form
        ' <identifier>*<version>
        Dim data As String = webDownload(url & "?a=all&o=links")
        If data Is Nothing Then
            Return "Connection Error, please check your online status"
        Else
            Return data & vbNewLine & vbNewLine & "available @belbeno.com"
        End If
    End Function

#End Region

End Class
