' Stand-in for System.Security.Cryptography.X509Certificates.CertificateRequest, whose constructor
' throws PlatformNotSupportedException under Mono. It holds only the members that
' Certificates.aspx.vb calls and hands the building and signing of the certificate to
' Mono.Security's X509CertificateBuilder. Declared in the framework's namespace, it wins over
' System.dll's type of the same name.
Imports System.Collections.ObjectModel

Namespace System.Security.Cryptography.X509Certificates

    Public NotInheritable Class CertificateRequest

        Private ReadOnly Subject As X500DistinguishedName
        Private ReadOnly Key As RSA
        Private ReadOnly Hash As HashAlgorithmName

        Public ReadOnly Property CertificateExtensions As New Collection(Of X509Extension)
        Public ReadOnly Property PublicKey As PublicKey

        Public Sub New(subjectName As String, key As RSA, hashAlgorithm As HashAlgorithmName, padding As RSASignaturePadding)
            Subject = New X500DistinguishedName(subjectName)
            Me.Key = key
            Hash = hashAlgorithm
            Dim Parameters As RSAParameters = key.ExportParameters(False)
            Dim RSAPublicKey As New Mono.Security.ASN1(&H30)
            RSAPublicKey.Add(Mono.Security.ASN1Convert.FromUnsignedBigInteger(Parameters.Modulus))
            RSAPublicKey.Add(Mono.Security.ASN1Convert.FromUnsignedBigInteger(Parameters.Exponent))
            PublicKey = New PublicKey(New Oid("1.2.840.113549.1.1.1"), New AsnEncodedData(New Byte() {5, 0}), New AsnEncodedData(RSAPublicKey.GetBytes()))
        End Sub

        Public Function CreateSelfSigned(notBefore As DateTimeOffset, notAfter As DateTimeOffset) As X509Certificate2
            Dim SerialNumber(7) As Byte
            Using RNG As RandomNumberGenerator = RandomNumberGenerator.Create()
                RNG.GetBytes(SerialNumber)
            End Using
            SerialNumber(0) = CByte(SerialNumber(0) And &H7F)
            Return CertificateKeys.CopyWithPrivateKey(Build(Subject, Key, notBefore, notAfter, SerialNumber), Key)
        End Function

        Public Function Create(issuerCertificate As X509Certificate2, notBefore As DateTimeOffset, notAfter As DateTimeOffset, serialNumber As Byte()) As X509Certificate2
            Return Build(issuerCertificate.SubjectName, CType(issuerCertificate.PrivateKey, RSA), notBefore, notAfter, serialNumber)
        End Function

        Private Function Build(Issuer As X500DistinguishedName, SigningKey As RSA, NotBefore As DateTimeOffset, NotAfter As DateTimeOffset, SerialNumber As Byte()) As X509Certificate2
            Dim Builder As New Mono.Security.X509.X509CertificateBuilder(3)
            ' The builder parses names in the order written and writes the serial number reversed;
            ' both are handed over so that the encoded certificate holds them as given.
            Builder.IssuerName = Issuer.Decode(X500DistinguishedNameFlags.None)
            Builder.SubjectName = Subject.Decode(X500DistinguishedNameFlags.None)
            Builder.SerialNumber = SerialNumber.Reverse().ToArray()
            Builder.NotBefore = NotBefore.UtcDateTime
            Builder.NotAfter = NotAfter.UtcDateTime
            Builder.SubjectPublicKey = Key
            Builder.Hash = Hash.Name
            For Each Extension As X509Extension In CertificateExtensions
                Dim Encoded As New Mono.Security.ASN1(&H30)
                Encoded.Add(Mono.Security.ASN1Convert.FromOid(Extension.Oid.Value))
                If Extension.Critical Then Encoded.Add(New Mono.Security.ASN1(&H1, New Byte() {&HFF}))
                Encoded.Add(New Mono.Security.ASN1(&H4, Extension.RawData))
                Builder.Extensions.Add(New Mono.Security.X509.X509Extension(Encoded))
            Next
            Return New X509Certificate2(Builder.Sign(SigningKey))
        End Function

    End Class

End Namespace
