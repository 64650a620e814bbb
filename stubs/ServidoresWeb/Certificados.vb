' Stand-in de desarrollo: la CA propia (la "ARCA" de esta máquina), el certificado TLS de localhost y la emisión de .crt que hace el sitio de ARCA.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions

Public Module Certificados

    Private _ca As X509Certificate2

    ''' <summary>La CA del stand-in, con su clave; se crea en la carpeta de datos la primera vez (ca.pfx y ca.crt).</summary>
    Public Function Ca() As X509Certificate2
        If _ca IsNot Nothing Then Return _ca
        Dim ruta = Path.Combine(Datos, "ca.pfx")
        If Not File.Exists(ruta) Then
            Dim nombre As New X500DistinguishedNameBuilder()
            nombre.AddCommonName("Computadores (stand-in de desarrollo)")
            nombre.AddOrganizationName("ARCA")
            nombre.AddCountryOrRegion("AR")
            nombre.Add("2.5.4.5", "CUIT 33693450239", Formats.Asn1.UniversalTagNumber.PrintableString)
            Using rsa = System.Security.Cryptography.RSA.Create(2048)
                Dim req As New CertificateRequest(nombre.Build(), rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                req.CertificateExtensions.Add(New X509BasicConstraintsExtension(True, False, 0, True))
                req.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign Or X509KeyUsageFlags.CrlSign, True))
                req.CertificateExtensions.Add(New X509SubjectKeyIdentifierExtension(req.PublicKey, False))
                Using c = req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(20))
                    File.WriteAllBytes(ruta, c.Export(X509ContentType.Pfx))
                    File.WriteAllText(Path.Combine(Datos, "ca.crt"), c.ExportCertificatePem())
                End Using
            End Using
        End If
        _ca = X509CertificateLoader.LoadPkcs12FromFile(ruta, Nothing, X509KeyStorageFlags.Exportable)
        Return _ca
    End Function

    ''' <summary>Certificado autofirmado para localhost (tls.pfx); su parte pública queda en cert.pem para cert-sync --user.</summary>
    Public Function CertificadoTls() As X509Certificate2
        Dim ruta = Path.Combine(Datos, "tls.pfx")
        If Not File.Exists(ruta) Then
            Using rsa = System.Security.Cryptography.RSA.Create(2048)
                ' Un sujeto distinto en cada certificado: cert-sync guarda cada raíz en un archivo con el hash
                ' del sujeto, y al reemplazar una vieja con el mismo sujeto borraría también la nueva.
                Dim req As New CertificateRequest("CN=localhost, OU=stand-in " & Date.Now.ToString("yyyyMMddHHmmss"), rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                Dim san As New SubjectAlternativeNameBuilder()
                san.AddDnsName("localhost")
                req.CertificateExtensions.Add(san.Build())
                ' Sin KeyUsage: el TLS de Mono (BoringSSL) no acepta como raíz un autofirmado cuyo KeyUsage no incluya keyCertSign.
                req.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
                Using c = req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(10))
                    File.WriteAllBytes(ruta, c.Export(X509ContentType.Pfx))
                    File.WriteAllText(Path.Combine(Datos, "cert.pem"), c.ExportCertificatePem())
                End Using
            End Using
        End If
        Return X509CertificateLoader.LoadPkcs12FromFile(ruta, Nothing)
    End Function

    ''' <summary>
    ''' Lo que hace el sitio de ARCA con el pedido: verifica la firma del .csr, exige el CUIT en el
    ''' sujeto (SERIALNUMBER=CUIT n) y emite un certificado por 2 años firmado por la CA, en PEM.
    ''' </summary>
    Public Sub FirmarPedido(rutaCsr As String, rutaCrt As String)
        Dim pedido As CertificateRequest
        Try
            pedido = CertificateRequest.LoadSigningRequestPem(File.ReadAllText(rutaCsr), HashAlgorithmName.SHA256,
                CertificateRequestLoadOptions.Default, RSASignaturePadding.Pkcs1)
        Catch ex As Exception
            Throw New Exception("El archivo no es un pedido de certificado (CSR PKCS#10) con firma válida: " & ex.Message, ex)
        End Try
        Dim cuit = CuitDe(pedido.SubjectName)
        If cuit = 0 Then Throw New Exception("El pedido no tiene el CUIT en el sujeto (serialNumber ""CUIT nnnnnnnnnnn"").")
        pedido.CertificateExtensions.Clear()
        pedido.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, True))
        pedido.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.NonRepudiation, True))
        pedido.CertificateExtensions.Add(X509AuthorityKeyIdentifierExtension.CreateFromCertificate(Ca(), True, False))
        Dim serie = RandomNumberGenerator.GetBytes(8)
        serie(0) = CByte(serie(0) And &H7F)
        Using emitido = pedido.Create(Ca(), DateTimeOffset.Now.AddMinutes(-5), DateTimeOffset.Now.AddYears(2), serie)
            File.WriteAllText(rutaCrt, emitido.ExportCertificatePem())
        End Using
    End Sub

    ''' <summary>¿Lo firmó la CA del stand-in? (la vigencia se mira aparte, para poder informarla).</summary>
    Public Function EmitidoPorCa(cert As X509Certificate2) As Boolean
        Using cadena As New X509Chain()
            cadena.ChainPolicy.TrustMode = X509ChainTrustMode.CustomRootTrust
            cadena.ChainPolicy.CustomTrustStore.Add(Ca())
            cadena.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
            cadena.ChainPolicy.VerificationFlags = X509VerificationFlags.IgnoreNotTimeValid
            Return cadena.Build(cert)
        End Using
    End Function

    ''' <summary>CUIT del atributo serialNumber ("CUIT nnnnnnnnnnn") de un nombre, o 0.</summary>
    Public Function CuitDe(nombre As X500DistinguishedName) As Long
        For Each rdn In nombre.EnumerateRelativeDistinguishedNames()
            If rdn.GetSingleElementType().Value = "2.5.4.5" Then
                Dim m = Regex.Match(If(rdn.GetSingleElementValue(), ""), "^CUIT (\d{11})$")
                If m.Success Then Return Long.Parse(m.Groups(1).Value)
            End If
        Next
        Return 0
    End Function

End Module
