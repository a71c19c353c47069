' Stand-in for RSACertificateExtensions.CopyWithPrivateKey as Mono runs it here. Mono hands the key
' to BoringSSL as PKCS#8 (Mono.Security's PKCS8.PrivateKeyInfo.Encode) with each value padded to its
' full length; BoringSSL refuses an INTEGER that starts with a needless zero byte, and Mono then
' drops the key without a word (HasPrivateKey False), for about one key in thirty. This module, in
' the project's global namespace, is found before the framework's extension by Certificates.aspx.vb;
' it hands Mono's the same key with each value in its shortest form.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Module CertificateKeys

    <Extension>
    Public Function CopyWithPrivateKey(Certificate As X509Certificate2, PrivateKey As RSA) As X509Certificate2
        Return RSACertificateExtensions.CopyWithPrivateKey(Certificate, New ShortestRSA(PrivateKey.ExportParameters(True)))
    End Function

    Private Class ShortestRSA
        Inherits RSA

        Private Key As RSAParameters

        Public Sub New(Key As RSAParameters)
            Me.Key = Key
        End Sub

        Public Overrides Function ExportParameters(includePrivateParameters As Boolean) As RSAParameters
            Return New RSAParameters With {.Modulus = Shortest(Key.Modulus), .Exponent = Shortest(Key.Exponent), .D = Shortest(Key.D),
                .P = Shortest(Key.P), .Q = Shortest(Key.Q), .DP = Shortest(Key.DP), .DQ = Shortest(Key.DQ), .InverseQ = Shortest(Key.InverseQ)}
        End Function

        Private Shared Function Shortest(Value As Byte()) As Byte()
            Return Value.SkipWhile(Function(B) B = 0).DefaultIfEmpty().ToArray()
        End Function

        Public Overrides Sub ImportParameters(parameters As RSAParameters)
            Key = parameters
        End Sub

    End Class

End Module
