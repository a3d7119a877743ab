Imports System.IO
Imports CalleTra.Groove
Imports CalleTra.Groove.Mp3Header
Imports CalleTra.Groove.Utilities

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks library code that needs no network: MP3 frame-header parsing from in-memory bytes, the
''' certificate policies given raw error codes, and the hash helpers. The assembly attribute turns
''' off parallel test runs for the whole test assembly, which the other test classes need because
''' they change the process-wide default proxy and logger.
''' </summary>
Public Class OfflineTests
    ''' <summary>
    ''' The assertions require the reader to leave the stream at its end and to report found exactly
    ''' when it sets a positive bitrate.
    ''' </summary>
    Private Shared Function BitRateOf(ParamArray bytes As Byte()) As Integer
        Dim header As New MP3Header
        Using stream As New MemoryStream
            stream.Write(bytes, 0, bytes.Length)
            Dim found = header.ReadMP3Information(stream)
            Assert.Equal(stream.Length, stream.Position)
            Assert.Equal(found, header.intBitRate > 0)
        End Using
        Return header.intBitRate
    End Function

    <Fact>
    Public Sub MP3HeaderReadsTheBitrateOfTheFirstFrameHeader()
        ' MPEG-1 layer III, index 9, after two bytes of junk
        Assert.Equal(128, BitRateOf(&H0, &H12, &HFF, &HFB, &H90, &H44))
        ' MPEG-2 layer III, index 9
        Assert.Equal(80, BitRateOf(&HFF, &HF3, &H90, &H44))
    End Sub

    <Fact>
    Public Sub MP3HeaderSkipsBytesThatAreNoFrameHeader()
        ' no frame sync; a free and a bad bitrate index; reserved version, layer and sample rate
        Assert.Equal(0, BitRateOf(&H49, &H44, &H33, &H3, &H0, &HFF, &H7F, &H90))
        ' The bitrate index is the high nibble of the third byte: 0 (free format) in the first
        ' header and 15 (bad) in the second, so neither is taken.
        Assert.Equal(0, BitRateOf(&HFF, &HFB, &H0, &H0, &HFF, &HFB, &HF0, &H0))
        ' 0xEB carries version bits 01, 0xF9 carries layer bits 00, and 0x9C carries sample-rate
        ' bits 11, so each of the three headers is skipped.
        Assert.Equal(0, BitRateOf(&HFF, &HEB, &H90, &H0, &HFF, &HF9, &H90, &H0, &HFF, &HFB, &H9C, &H0))
        ' a valid header after the bad ones is found
        Assert.Equal(112, BitRateOf(&HFF, &HFB, &HF0, &H0, &HFF, &HFB, &H80, &H0))
    End Sub

    <Fact>
    Public Sub SpecialCertificatePolicyAcceptsOnlyListedProblems()
        ' The codes do not fit a signed Integer as written, so 2^32 is taken off the Long first:
        ' &H800B0101 is 2148204801, and minus 4294967296 that gives -2146762495, an Integer with
        ' the same bits.
        Dim expired = CInt(&H800B0101L - &H100000000L)
        Dim untrustedRoot = CInt(&H800B0109L - &H100000000L)
        Dim policy As New SpecialCertificatePolicy({SpecialCertificatePolicy.CertificateProblem.CertEXPIRED})
        ' Code 0 means no problem, and every policy tested here accepts it.
        Assert.True(policy.CheckValidationResult(Nothing, Nothing, Nothing, 0))
        Assert.True(policy.CheckValidationResult(Nothing, Nothing, Nothing, expired))
        Assert.False(policy.CheckValidationResult(Nothing, Nothing, Nothing, untrustedRoot))

        ' The constructor without a list accepts no problem, so even an expired certificate is
        ' refused.
        Dim strict As New SpecialCertificatePolicy
        Assert.True(strict.CheckValidationResult(Nothing, Nothing, Nothing, 0))
        Assert.False(strict.CheckValidationResult(Nothing, Nothing, Nothing, expired))
    End Sub

    <Fact>
    Public Sub IgnoreCertificatePolicyAcceptsOnlyCertificatesWithoutProblems()
        Dim policy As New IgnoreCertificatePolicy
        Assert.True(policy.CheckValidationResult(Nothing, Nothing, Nothing, 0))
        ' Only code 0 passes this policy; the expired code is refused.
        Assert.False(policy.CheckValidationResult(Nothing, Nothing, Nothing, CInt(&H800B0101L - &H100000000L)))
    End Sub

    <Fact>
    Public Sub HashHelperGivesLowercaseHex()
        ' These are the standard MD5 and SHA-1 digests of "abc", so the helpers must give
        ' lowercase hex without separators.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", HashHelper.GetMD5Hash("abc"))
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", HashHelper.GetSHA1Hash("abc"))
        ' non-ASCII characters are hashed as "?"
        Assert.Equal(HashHelper.GetMD5Hash("?"), HashHelper.GetMD5Hash("é"))
    End Sub
End Class
