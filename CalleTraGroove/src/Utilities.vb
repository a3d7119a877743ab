Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Public Module Utilities
    Public log As New SciLors_Logger.Logger

    ''' <summary>
    ''' gets the path to the app with a trailing slash
    ''' </summary>
    Public Function GetAppPath() As String
        ' CodeBase is a URI, so GetDirectoryName leaves a "file:\" prefix (Windows) or a "file:"
        ' prefix before the leading "/" (Mono) in front of the local path. The next lines strip
        ' it. A path without the prefix is returned as it is.
        Dim path As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
        If path.StartsWith("file:\") Then path = path.Substring(6)
        If path.StartsWith("file:/") Then path = path.Substring(5)
        Return path
    End Function

    ''' <summary>
    ''' gets the image folder path
    ''' </summary>
    Public Function GetImagePath() As String
        ' Combine supplies the separator between the folder and "img".
        Return IO.Path.Combine(GetAppPath(), "img")
    End Function

    ''' <summary>
    ''' Class for specifying certificate policies for .NET 3.5 apps
    ''' Works just like the previous (deprecated) ICertificatePolicy,
    ''' except that in .NET 4.0, it will work ONLY on WebRequest
    ''' objects, not on TCP sockets like SMTPClient, etc.
    ''' </summary>
    Public Class SpecialCertificatePolicy
        Implements ICertificatePolicy

        ''' <summary>
        ''' These codes are above Integer.MaxValue, so the enum is Long; the check converts the
        ''' signed problem value to this range before comparing.
        ''' </summary>
        Public Enum CertificateProblem As Long
            CertEXPIRED = &H800B0101L
            CertVALIDITYPERIODNESTING = &H800B0102L
            CertROLE = &H800B0103L
            CertPATHLENCONST = &H800B0104L
            CertCRITICAL = &H800B0105L
            CertPURPOSE = &H800B0106L
            CertISSUERCHAINING = &H800B0107L
            CertMALFORMED = &H800B0108L
            CertUNTRUSTEDROOT = &H800B0109L
            CertCHAINING = &H800B010AL
            CertREVOKED = &H800B010CL
            CertUNTRUSTEDTESTROOT = &H800B010DL
            CertREVOCATION_FAILURE = &H800B010EL
            CertCN_NO_MATCH = &H800B010FL
            CertWRONG_USAGE = &H800B0110L
            CertUNTRUSTEDCA = &H800B0112L
        End Enum

        ''' <summary>
        ''' This is never Nothing after construction. An empty array means only a problem-free
        ''' certificate is accepted.
        ''' </summary>
        Private allowedProblems As CertificateProblem()

        Public Sub New(Optional ByVal allowedProblems As CertificateProblem() = Nothing)
            If (allowedProblems Is Nothing) Then
                ' New CertificateProblem(-1) {} is a zero-length array, so Contains finds
                ' nothing.
                allowedProblems = New CertificateProblem(-1) {}
            End If
            Me.allowedProblems = allowedProblems
        End Sub

        Public Function CheckValidationResult(ByVal sp As ServicePoint, _
          ByVal cert As X509Certificate, ByVal request As WebRequest, _
          ByVal problem As Integer) As Boolean _
          Implements ICertificatePolicy.CheckValidationResult
            ' Zero means no problem, and it is accepted whatever the allowed list holds.
            If (problem = &H0) Then
                Return True
            End If

            ' if there are problems with the certificate we have to make sure
            ' the specific problem is listed in the allowed problems of the
            ' CertificatePolicy instance. problem is an inconsistent value in
            ' that it is the win32 api value but .net declares it as positive
            ' so we convert it first to win32 api value and then check it
            Dim problemCode As Long = problem + &H100000000L

            ' now check if this problem is allowed by allowedProblems.
            If Not (allowedProblems.Contains(CType(problemCode, CertificateProblem))) Then
                ' The signed value is turned back into the unsigned code before the lookup.
                ' For example, -2146762495 + &H100000000 = &H800B0101 (CertEXPIRED). So an
                ' expired certificate passes only when CertEXPIRED is in the list, and any
                ' code missing from the list rejects the certificate.
                Return False
            End If

            ' all errors checked, so the certicate is good enough
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Deprecated. Accepts certificates only when they have no errors, and only on System.Net.WebRequest objects
    ''' Use <see cref="SpecialCertificatePolicy" /> 
    ''' </summary>
    Public Class IgnoreCertificatePolicy
        Implements ICertificatePolicy

        ''' <summary>
        ''' Any nonzero problem rejects the certificate; there is no list of exceptions here.
        ''' </summary>
        Public Function CheckValidationResult(ByVal sp As ServicePoint, _
          ByVal cert As X509Certificate, ByVal request As WebRequest, _
          ByVal problem As Integer) As Boolean _
          Implements ICertificatePolicy.CheckValidationResult
            Return (problem = &H0)
        End Function
    End Class
End Module

''' <summary>
''' Every response class implements this, so header and fault can be read the same way for any
''' call.
''' </summary>
Public Interface IJsonResponse
    Property header() As JsonResponseHeader
    Property fault() As JsonResponseFault
End Interface
