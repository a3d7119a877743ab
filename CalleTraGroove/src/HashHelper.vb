' Hashes bytes or ASCII text with MD5 or SHA-1 and returns the digest as lowercase hexadecimal,
' two characters per byte, which gives 32 characters for MD5 and 40 for SHA-1.
Imports System.Security.Cryptography
Imports System.Text

Public Module HashHelper
    Public Function GetMD5Hash(ByVal strBytes As Byte()) As String
        Dim sb As StringBuilder
        Dim hasher As New MD5CryptoServiceProvider()
        Dim hashBytes As Byte() = hasher.ComputeHash(strBytes)
        sb = New StringBuilder()
        For Each b As Byte In hashBytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    Public Function GetSHA1Hash(ByVal strBytes As Byte()) As String
        Dim sb As StringBuilder
        Dim hasher As New SHA1CryptoServiceProvider()
        Dim hashBytes As Byte() = hasher.ComputeHash(strBytes)
        sb = New StringBuilder()
        For Each b As Byte In hashBytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    Public Function GetMD5Hash(ByVal str As String) As String
        ' Encoding.ASCII turns any character above 127 into '?', so two strings that differ only
        ' in such characters produce the same hash.
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(str)
        Return GetMD5Hash(bytes)
    End Function

    Public Function GetSHA1Hash(ByVal str As String) As String
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(str)
        Return GetSHA1Hash(bytes)
    End Function
End Module
