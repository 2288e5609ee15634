' Implements ICertificatePolicy, so the framework calls CheckValidationResult to decide whether to
' accept a server certificate during a web request. A certificate is accepted only when the
' reported problem code is zero. Every other code is traced as an error and the certificate is
' rejected.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security

Public Class cCertificate
    Implements System.Net.ICertificatePolicy

    Public Enum CertificateProblem
        CertVALID = 0
        CertCN_NO_MATCH = &H800B010F
    End Enum

    Public Function CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, _
                                          ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, _
                                          ByVal request As System.Net.WebRequest, _
                                          ByVal problem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
        Select Case problem
            Case CertificateProblem.CertVALID
                Return True
            ' CertCN_NO_MATCH also lands here, so a name mismatch is rejected like any other
            ' nonzero code.
            Case Else
                cTrace.TraceError("CERTIFICATE PROBLEM: " & problem.ToString)
                Return False
        End Select
    End Function 'CheckValidationresult
End Class
