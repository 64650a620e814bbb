Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Asistente para generar el certificado digital que exige el acceso a los Web Service de ARCA,
''' sin necesidad de instalar OpenSSL ni tocar consolas.
'''
''' Flujo:
'''  1) GenerarPedido: crea un par de claves RSA en este equipo y arma el pedido CSR (formato PKCS#10),
'''     firmado, para subir a mano a ARCA. La clave privada queda guardada en la configuración.
'''  2) CargarCertificado: toma el .crt que se baja de ARCA, lo une con la clave privada del punto 1,
'''     verifica que sea el par correcto y lo deja guardado como .pfx (con clave) para facturar.
'''
''' Para armar el PKCS#10 se usa el módulo Der, sin dependencias ajenas.
''' </summary>
Public Module GeneradorCertificado
    ''' <summary>Carpeta donde este módulo deja los archivos del certificado.</summary>
    Public ReadOnly Property CarpetaCertificados As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "FacturadorArca", "Certificados")
        End Get
    End Property

    Private Const ClavePendiente As String = "CertClavePendiente"

    ''' <summary>
    ''' Genera el par de claves RSA y el pedido CSR para subir a ARCA. Guarda el XML de la clave
    ''' privada en la configuración del programa (para recomponer el certificado al volver con el .crt).
    ''' </summary>
    Public Function GenerarPedido(cuit As Long, empresa As String, aliasCert As String, carpeta As String, Optional emisorId As Integer = 0) As ResultadoPedido
        If Not Catalogos.CuitValido(cuit) Then Throw New Exception("El CUIT no es válido.")
        If String.IsNullOrWhiteSpace(empresa) Then Throw New Exception("Ingresá la razón social.")
        aliasCert = aliasCert.Trim()
        ' Trimmed before the check. The alias also goes into the common name and the file names,
        ' so only 3 to 30 ASCII letters or digits are accepted.
        If Not Regex.IsMatch(aliasCert, "^[A-Za-z0-9]{3,30}$") Then
            Throw New Exception("El alias tiene que tener entre 3 y 30 letras o números, sin espacios (por ejemplo: pelbenia).")
        End If

        ' An emisorId of 0 uses the general configuration. A positive one uses that issuer's
        ' configuration.
        Dim cfg As Configuracion = If(emisorId > 0, Configuracion.ParaEmisor(emisorId, 0), Configuracion.Cargar())

        Dim p As RSAParameters
        Dim csrSolicitud As Byte()
        Using rsa As New RSACryptoServiceProvider(2048, New CspParameters(24))
            ' The key is not kept in the machine key store; it lives only in p and, later, in the
            ' configuration.
            rsa.PersistKeyInCsp = False
            ' The private parameters are exported before the provider is disposed, because the
            ' .key file and the configuration need them afterwards.
            p = rsa.ExportParameters(True)

            ' CertificationRequestInfo (PKCS#10), armado con el módulo Der.
            Dim spki = Der.DerSeq(Der.DerSeq(Der.DerOid("1.2.840.113549.1.1.1"), Der.DerNulo()),
                                  Der.DerBits(Der.DerSeq(Der.DerEntero(p.Modulus), Der.DerEntero(p.Exponent))))
            Dim sujeto = Der.DerSeq(
                Der.DerSet(Der.DerSeq(Der.DerOid("2.5.4.6"), Der.DerTexto("AR"))),
                Der.DerSet(Der.DerSeq(Der.DerOid("2.5.4.10"), Der.DerUtf8(empresa.Trim()))),
                Der.DerSet(Der.DerSeq(Der.DerOid("2.5.4.3"), Der.DerUtf8(aliasCert))),
                Der.DerSet(Der.DerSeq(Der.DerOid("2.5.4.5"), Der.DerTexto("CUIT " & cuit))))
            ' Version 0 and an empty [0] attribute set (bytes A0 00). The attribute element is
            ' written even when empty.
            Dim tbs = Der.DerSeq(Der.DerEntero({0}), sujeto, spki, Der.DerTlv(&HA0, {}))
            ' The signature covers these exact DER bytes. Any change to tbs after this point
            ' invalidates the request.
            Dim firma = rsa.SignData(tbs, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            ' The algorithm identifier written next to the signature must name the same hash and
            ' padding SignData used.
            csrSolicitud = Der.DerSeq(tbs, Der.DerSeq(Der.DerOid("1.2.840.113549.1.1.11"), Der.DerNulo()), Der.DerBits(firma))
        End Using

        IO.Directory.CreateDirectory(carpeta)
        ' Generating again with the same CUIT and alias overwrites the earlier .csr and .key. The
        ' pending key is also replaced, so a certificate for the earlier request will no longer
        ' match.
        Dim baseNombre = "pelbenia_" & cuit & "_" & aliasCert
        Dim res As New ResultadoPedido With {
            .RutaCsr = IO.Path.Combine(carpeta, baseNombre & ".csr"),
            .RutaClave = IO.Path.Combine(carpeta, baseNombre & ".key"),
            .CsrPem = Pem("CERTIFICATE REQUEST", csrSolicitud)}
        IO.File.WriteAllText(res.RutaCsr, res.CsrPem)
        ' Copia de respaldo de la clave privada en formato PKCS#1 (PEM).
        IO.File.WriteAllText(res.RutaClave, Pem("RSA PRIVATE KEY",
            Der.DerSeq(Der.DerEntero({0}), Der.DerEntero(p.Modulus), Der.DerEntero(p.Exponent), Der.DerEntero(p.D),
                       Der.DerEntero(p.P), Der.DerEntero(p.Q), Der.DerEntero(p.DP), Der.DerEntero(p.DQ), Der.DerEntero(p.InverseQ))))

        ' Conserva la clave privada para cuando vuelva el .crt.
        Using rsa As New RSACryptoServiceProvider(New CspParameters(24))
            rsa.PersistKeyInCsp = False
            ' Reimported only to get the XML form that CargarCertificado reads back with
            ' FromXmlString.
            rsa.ImportParameters(p)
            cfg.Establecer(ClavePendiente, rsa.ToXmlString(True))
        End Using
        ' Memoriza el alias, el archivo de pedido y el emisor para el paso 2.
        cfg.Establecer("CertAlias", aliasCert)
        cfg.Establecer("CertPedidoCsr", res.RutaCsr)
        ' Stored so that CargarCertificado, called without emisorId, opens the same configuration.
        cfg.Establecer("CertPedidoEmisor", emisorId.ToString())
        ' Completa CUIT y razón social del emisor si todavía no están cargados.
        If cfg.CuitEmisor = 0 Then cfg.Establecer("CuitEmisor", cuit.ToString())
        If cfg.Obtener("RazonSocialEmisor", "") = "" Then cfg.Establecer("RazonSocialEmisor", empresa.Trim())
        cfg.Guardar()
        Return res
    End Function

    ''' <summary>¿Hay un pedido de certificado pendiente en este equipo?</summary>
    Public ReadOnly Property HayPedidoPendiente As Boolean
        Get
            Return Configuracion.Cargar().Obtener(ClavePendiente, "") <> ""
        End Get
    End Property

    ''' <summary>
    ''' Une el certificado (.crt de ARCA) con la clave privada del pedido y guarda el .pfx
    ''' listo para facturar.
    ''' </summary>
    Public Function CargarCertificado(rutaCrt As String, Optional emisorId As Integer = 0) As X509Certificate2
        Dim config = Configuracion.Cargar()
        ' Cuando no llega emisorId, se usa el de la generación del pedido.
        If emisorId = 0 Then Integer.TryParse(config.Obtener("CertPedidoEmisor", ""), emisorId)
        Dim cfg As Configuracion = If(emisorId > 0, Configuracion.ParaEmisor(emisorId, 0), config)
        Dim xmlClave = cfg.Obtener(ClavePendiente, "")
        ' The pending key is read from the selected issuer's configuration, so step 1 and step 2
        ' must target the same issuer.
        If xmlClave = "" Then Throw New Exception("No hay un pedido de certificado generado en este equipo." & vbCrLf & "Generá el pedido en el paso 1 (con este mismo programa) y subí ese archivo .csr a ARCA.")

        Dim certificado As X509Certificate2
        Try
            certificado = New X509Certificate2(rutaCrt)
        Catch ex As Exception
            Throw New Exception("El archivo no es un certificado válido. Descargá desde ARCA el certificado (.crt) del alias.", ex)
        End Try

        ' La clave privada se carga en un contenedor propio con nombre único.
        Dim csp As New CspParameters(24) With {.KeyContainerName = "PelbeNia_" & Guid.NewGuid().ToString("N")}
        Dim clave As New RSACryptoServiceProvider(csp)
        Try
            clave.FromXmlString(xmlClave)
            ' El certificado descargado de ARCA tiene que corresponder al pedido generado en este programa.
            If Not Enumerable.SequenceEqual(
                DirectCast(certificado.PublicKey.Key, RSA).ExportParameters(False).Modulus,
                clave.ExportParameters(False).Modulus) Then
                Throw New Exception("Este certificado no corresponde al pedido generado en PelbeNia." & vbCrLf & "Asegurate de haber subido a ARCA el archivo .csr que generó este asistente y de descargar el certificado de ese alias.")
            End If
            ' Without the private key attached, Export would produce a .pfx without a key.
            certificado = certificado.CopyWithPrivateKey(clave)

            ' Each 16-byte GUID encodes to 24 Base64 characters, so the password is 48 characters
            ' long. It is stored in the configuration because nobody types it.
            Dim clavePfx = Convert.ToBase64String(Guid.NewGuid().ToByteArray()) & Convert.ToBase64String(Guid.NewGuid().ToByteArray())
            Dim pfx = certificado.Export(X509ContentType.Pfx, clavePfx)
            IO.Directory.CreateDirectory(CarpetaCertificados)
            Dim cuit = ExtraerCuit(certificado.Subject)
            ' Named by CUIT and expiry. A certificate with the same CUIT and expiry overwrites the
            ' earlier file. The configured CUIT is used when the subject has none.
            Dim rutaPfx = IO.Path.Combine(CarpetaCertificados, "pelbenia_" & If(cuit = 0, cfg.CuitEmisor, cuit) & "_" & certificado.NotAfter.ToString("yyyyMMdd") & ".pfx")
            IO.File.WriteAllBytes(rutaPfx, pfx)

            cfg.Establecer("CertificadoPath", rutaPfx)
            cfg.Establecer("CertificadoPassword", clavePfx)
            ' Clearing the pending key makes HayPedidoPendiente false. Loading the same .crt again
            ' then fails with the "no request" message.
            cfg.Establecer(ClavePendiente, "")
            If cuit <> 0 Then cfg.Establecer("CuitEmisor", cuit.ToString())
            cfg.Guardar()
            ' Reloaded from the file because the key container is cleared in Finally, which leaves
            ' the certificado instance without a usable key.
            Return New X509Certificate2(rutaPfx, clavePfx)
        Finally
            ' Turning persistence off before Clear removes the uniquely named container instead of
            ' leaving it on the machine.
            clave.PersistKeyInCsp = False
            clave.Clear()
        End Try
    End Function

    ''' <summary>Extrae el CUIT del sujeto ("CUIT" seguido de 11 dígitos) o 0 si no lo encuentra.</summary>
    Public Function ExtraerCuit(subject As String) As Long
        ' Matches the "CUIT nnnnnnnnnnn" serial written by GenerarPedido. Whitespace between the
        ' word and the digits is optional.
        Dim m = Regex.Match(subject, "CUIT\s*(\d{11})")
        Dim v As Long
        If m.Success AndAlso Long.TryParse(m.Groups(1).Value, v) Then Return v
        Return 0
    End Function

    Private Function Pem(tipo As String, der As Byte()) As String
        Dim b64 As String = Convert.ToBase64String(der)
        Dim sb As New StringBuilder("-----BEGIN " & tipo & "-----" & vbLf)
        ' Base64 is split into 64-character lines. For example, 1000 characters give 15 full lines
        ' and one line of 40.
        For i As Integer = 0 To b64.Length - 1 Step 64
            sb.Append(b64.Substring(i, Math.Min(64, b64.Length - i))).Append(vbLf)
        Next
        sb.Append("-----END " & tipo & "-----" & vbLf)
        Return sb.ToString()
    End Function

    ''' <summary>Resultado de generar el pedido.</summary>
    Public Class ResultadoPedido
        Public Property RutaCsr As String
        Public Property RutaClave As String
        Public Property CsrPem As String
    End Class
End Module
