' The stand-in's certificate authority and the per-host certificates it signs for the https
' tunnels. The authority is made on the first start and kept in the state folder (ca.crt, the
' certificate to trust; ca.pfx, with its key), so a restart keeps the trust given to it.
Imports System.IO
Imports System.Security.Cryptography
Imports Mono.Security.X509
Imports Mono.Security.X509.Extensions
Imports X509Certificate2 = System.Security.Cryptography.X509Certificates.X509Certificate2

Friend NotInheritable Class Certificates

    Private Shared authorityName As String
    Private Shared authorityKey As RSA
    Private Shared hostKey As RSA
    Private Shared ReadOnly hostCertificates As New Dictionary(Of String, X509Certificate2)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub Load(stateFolder As String)
        Dim pfxPath As String = Path.Combine(stateFolder, "ca.pfx")
        If File.Exists(pfxPath) Then
            Dim store As New PKCS12(File.ReadAllBytes(pfxPath), "")
            authorityKey = DirectCast(store.Keys(0), RSA)
            authorityName = store.Certificates(0).SubjectName
        Else
            ' A name of its own for each authority, so that two state folders trusted side by side
            ' don't stand in each other's place in the trust store.
            authorityName = "CN=MusicBee web services stand-in " & Guid.NewGuid().ToString("N").Substring(0, 8)
            authorityKey = New RSACryptoServiceProvider(2048)
            Dim raw As Byte() = Sign(authorityName, authorityKey, Nothing, 10)
            Dim store As New PKCS12() With {.Password = ""}
            store.AddCertificate(New X509Certificate(raw))
            store.AddPkcs8ShroudedKeyBag(authorityKey)
            File.WriteAllBytes(pfxPath, store.GetBytes())
            File.WriteAllText(Path.Combine(stateFolder, "ca.crt"), "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(raw, Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        End If
        hostKey = New RSACryptoServiceProvider(2048)
    End Sub

    ''' <summary>The certificate (with its key) that answers for the host, signed by the authority.</summary>
    Public Shared Function ForHost(host As String) As X509Certificate2
        SyncLock hostCertificates
            Dim certificate As X509Certificate2 = Nothing
            If hostCertificates.TryGetValue(host, certificate) Then Return certificate
            Dim store As New PKCS12() With {.Password = ""}
            store.AddCertificate(New X509Certificate(Sign("CN=" & host, hostKey, host, 1)))
            store.AddPkcs8ShroudedKeyBag(hostKey)
            certificate = New X509Certificate2(store.GetBytes(), "")
            hostCertificates.Add(host, certificate)
            Return certificate
        End SyncLock
    End Function

    ''' <summary>An authority's own certificate when host is Nothing, else one for the host.</summary>
    Private Shared Function Sign(subject As String, key As RSA, host As String, years As Integer) As Byte()
        Dim builder As New X509CertificateBuilder(3)
        Dim serial As Byte() = Guid.NewGuid().ToByteArray()
        serial(0) = CByte(serial(0) And &H7F)
        builder.SerialNumber = serial
        builder.IssuerName = authorityName
        builder.SubjectName = subject
        builder.NotBefore = DateTime.UtcNow.AddDays(-1)
        builder.NotAfter = DateTime.UtcNow.AddYears(years)
        builder.SubjectPublicKey = key
        builder.Hash = "SHA256"
        If host Is Nothing Then
            builder.Extensions.Add(New BasicConstraintsExtension() With {.CertificateAuthority = True, .Critical = True})
        Else
            builder.Extensions.Add(New SubjectAltNameExtension(Nothing, {host}, Nothing, Nothing))
        End If
        Return builder.Sign(authorityKey)
    End Function

End Class
