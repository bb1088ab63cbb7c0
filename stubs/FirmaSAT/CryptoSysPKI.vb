' Stand-in for the vendor's CryptoSysPKI library (no registry serves it): only X509.QueryCert,
' which ValidadorCFDI.vb calls for the issuer certificate's serial number and subject.
Namespace CryptoSysPKI
    Public Class X509
        Public Shared Function QueryCert(ByVal certificadoBase64 As String, ByVal consulta As String) As String
            Dim cert As New Security.Cryptography.X509Certificates.X509Certificate2(Convert.FromBase64String(certificadoBase64))
            If consulta.ToLowerInvariant() = "serialnumber" Then Return cert.SerialNumber
            Return cert.Subject
        End Function
    End Class
End Namespace
