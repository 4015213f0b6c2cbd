' Stand-in for System.Deployment's RSAPKCS1SHA256SignatureDescription, which Mono's System.Deployment
' lacks: a real signature description for RSA PKCS#1 signatures over a SHA-256 digest.
Imports System.Security.Cryptography

Namespace System.Deployment.Internal.CodeSigning
    Public Class RSAPKCS1SHA256SignatureDescription
        Inherits SignatureDescription

        Public Sub New()
            KeyAlgorithm = GetType(RSACryptoServiceProvider).FullName
            DigestAlgorithm = GetType(SHA256Managed).FullName
            FormatterAlgorithm = GetType(RSAPKCS1SignatureFormatter).FullName
            DeformatterAlgorithm = GetType(RSAPKCS1SignatureDeformatter).FullName
        End Sub

        Public Overrides Function CreateDeformatter(key As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
            Dim deformatter As New RSAPKCS1SignatureDeformatter(key)
            deformatter.SetHashAlgorithm("SHA256")
            Return deformatter
        End Function

        Public Overrides Function CreateFormatter(key As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
            Dim formatter As New RSAPKCS1SignatureFormatter(key)
            formatter.SetHashAlgorithm("SHA256")
            Return formatter
        End Function
    End Class
End Namespace
