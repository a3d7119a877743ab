''' <summary>
''' Holds the request header shapes sent with calls and the header, alert and fault shapes read back
''' from replies. GroovesharkHeader carries a session and a token, ConnectGroovesharkHeader drops
''' the token, and SessionGroovesharkHeader drops the session as well. Each constructor stores the
''' GroovesharkCountry it is given and calls FixNumbers on it, so every country field is a string
''' afterwards. The constructors store the caller's country object itself rather than a copy, and it
''' must not be Nothing.
''' </summary>
Public Class GroovesharkHeader
    Public session As String
    Public clientRevision As String
    Public token As String
    Public client As String
    Public uuid As String
    Public country As GroovesharkCountry
    Public privacy As Integer = 0

    Public Sub New(ByVal myUuid As String, ByVal mySession As String, ByVal myClient As String, ByVal myClientRevision As String, ByVal myToken As String, ByVal myCountry As GroovesharkCountry)
        Me.token = myToken
        Me.uuid = myUuid
        Me.clientRevision = myClientRevision
        Me.session = mySession
        Me.client = myClient
        Me.country = myCountry
        ' Changes the caller's country object in place; passing Nothing throws a
        ' NullReferenceException here.
        Me.country.FixNumbers()
    End Sub
End Class

Public Class ConnectGroovesharkHeader
    Public uuid As String
    Public clientRevision As String
    Public session As String
    Public client As String
    Public privacy As Integer = 0
    Public country As GroovesharkCountry

    Public Sub New(ByVal myUuid As String, ByVal mySession As String, ByVal myClient As String, ByVal myClientRevision As String, ByVal myCountry As GroovesharkCountry)
        Me.uuid = myUuid
        Me.clientRevision = myClientRevision
        Me.session = mySession
        Me.client = myClient
        Me.country = myCountry
        Me.country.FixNumbers()
    End Sub
End Class

Public Class SessionGroovesharkHeader
    Public uuid As String
    Public clientRevision As String
    Public client As String
    Public privacy As Integer = 0
    Public country As GroovesharkCountry

    Public Sub New(ByVal myUuid As String, ByVal myClient As String, ByVal myClientRevision As String, ByVal myCountry As GroovesharkCountry)
        Me.uuid = myUuid
        Me.clientRevision = myClientRevision
        Me.client = myClient
        Me.country = myCountry
        Me.country.FixNumbers()
    End Sub
End Class

Public Class JsonResponseHeader
    Public session As String

    Public alerts As List(Of JsonResponseHeaderAlert)
End Class

Public Class JsonResponseHeaderAlert
    Public AlertID As String
    Public Text As String
    Public Type As String
    Public Target As String
    Public TSExpires As String
End Class

Public Class JsonResponseFault
    Public code As Integer
    Public message As String
End Class

Public Class GroovesharkCountry
    ''' <summary>
    ''' The fields are typed Object so that either a number or a string can be assigned; FixNumbers
    ''' then turns each one into a string.
    ''' </summary>
    Public CC2 As Object
    Public DMA As Object
    Public ID As Object
    Public CC1 As Object
    Public CC3 As Object
    Public CC4 As Object
    Public IPR As Object

    Public Sub New()
        CC3 = "0"
        CC2 = "0"
        ID = "55"
        CC1 = "18014398509481984"
        CC4 = "0"
        FixNumbers()
    End Sub

    Public Sub New(ByVal myCC3 As Object, ByVal myDMA As Object, ByVal myCC2 As Object, ByVal myID As Object, ByVal myCC1 As Object, ByVal myCC4 As Object, ByVal myIPR As Object)
        CC3 = myCC3
        DMA = myDMA
        CC2 = myCC2
        ID = myID
        CC1 = myCC1
        CC4 = myCC4
        IPR = myIPR
        FixNumbers()
    End Sub

    Public Sub FixNumbers()
        Me.CC3 = ConvertToString(Me.CC3)
        Me.DMA = ConvertToString(Me.DMA)
        Me.CC2 = ConvertToString(Me.CC2)
        Me.ID = ConvertToString(Me.ID)
        Me.CC1 = ConvertToString(Me.CC1)
        Me.CC4 = ConvertToString(Me.CC4)
        Me.IPR = ConvertToString(Me.IPR)
    End Sub

    ''' <summary>
    ''' Concatenating with an empty string turns any value into its string form and turns Nothing
    ''' into an empty string; for example, an ID of 55 becomes "55". The function has no declared
    ''' return type, so it returns Object.
    ''' </summary>
    Private Function ConvertToString(value As Object)
        Return value & ""
    End Function
End Class
