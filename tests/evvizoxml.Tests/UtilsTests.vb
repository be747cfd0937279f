Imports System.IO
Imports System.Text
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Xunit
Imports evvizo.xml

Public Class UtilsTests
    Private ReadOnly u As New Utils

    <Fact>
    Public Sub ValidarRFC()
        ' The second RFC differs from the valid one only in its date digits and the third adds
        ' trailing characters; both must be rejected.
        Assert.True(u.ValidarRFC("XAXX010101000"))
        Assert.False(u.ValidarRFC("XAXX011301000"))
        Assert.False(u.ValidarRFC("XAXX010101000XYZ"))
    End Sub

    <Fact>
    Public Sub LeeElCertificado()
        Dim cer As String = Carpeta & "csd.cer"
        Assert.Equal("30001000000400002434", u.NoSerieDeCertificado(cer))
        ' The expiry is checked against BouncyCastle's NotAfter converted to local time, so
        ' ExpiracionDeCertificado must return local time, not UTC.
        Assert.Equal(New X509CertificateParser().ReadCertificate(File.ReadAllBytes(cer)).NotAfter.ToLocalTime(), u.ExpiracionDeCertificado(cer))
        ' The Base64 must cover the raw file bytes with nothing stripped or re-encoded.
        Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(cer)), u.CertificadoEnBase64(cer))
    End Sub

    <Fact>
    Public Sub CertificadoSinExtensionCerSeRechaza()
        ' A file without the .cer extension is rejected with the "Error (Utilidades):" prefix,
        ' even though the file exists.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() u.NoSerieDeCertificado(Carpeta & "csd.key"))
        Assert.Equal("Error (Utilidades): El archivo debe contener una extensión *.cer para la lectura del certificado digital", ex.Message)
    End Sub

    <Fact>
    Public Sub CrearSelloVerificaConElCertificado()
        Dim cadena As String = "||3.3|A|1|2026-12-15T10:00:00||"
        Dim sello As String = Nothing
        ConLicencia("P", "XAXX010101000", Sub() sello = u.CrearSello(cadena, Carpeta & "csd.key", Password))
        ' The seal is checked independently: a SHA-256 RSA verifier loaded with the certificate's
        ' public key runs over the UTF-8 bytes of the chain, so CrearSello must sign those exact
        ' bytes and return Base64.
        Dim verificador = SignerUtilities.GetSigner("SHA256WithRSAEncryption")
        verificador.Init(False, New X509CertificateParser().ReadCertificate(File.ReadAllBytes(Carpeta & "csd.cer")).GetPublicKey())
        Dim datos As Byte() = Encoding.UTF8.GetBytes(cadena)
        verificador.BlockUpdate(datos, 0, datos.Length)
        Assert.True(verificador.VerifySignature(Convert.FromBase64String(sello)))
    End Sub

    <Fact>
    Public Sub CrearQRStringYLeerQR()
        Dim texto As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=ABC&re=XAXX010101000"
        Dim leido As String = Nothing
        ConLicencia("P", "XAXX010101000", Sub()
                                                 ' Round trip: the text written into the image must
                                                 ' come back unchanged when the same image is read.
                                                 u.CrearQRString(texto, Carpeta & "qr.jpg")
                                                 leido = u.LeerQR(Carpeta & "qr.jpg")
                                             End Sub)
        Assert.Equal(texto, leido)
    End Sub

    <Fact>
    Public Sub LeerQRDeArchivoInexistente()
        ConLicencia("P", "XAXX010101000", Sub()
                                                 ' A missing file raises ArgumentException with the
                                                 ' utility prefix instead of a file-system exception.
                                                 Dim ex = Assert.Throws(Of ArgumentException)(Function() u.LeerQR(Carpeta & "no-existe.png"))
                                                 Assert.Equal("Error (Utilidades): La ruta del archivo QR no existe", ex.Message)
                                             End Sub)
    End Sub

    <Fact>
    Public Sub CrearQRDeUnTimbradoDaLaUrlDeVerificacion()
        Dim leido As String = Nothing
        ConLicencia("P", "XAXX010101000", Sub()
                                                 ' The QR is built from fields of the stamped XML; in
                                                 ' the expected text the total appears zero-padded to
                                                 ' ten integer digits and six decimals
                                                 ' (0000000116.000000).
                                                 u.CrearQR(Carpeta & "timbrado.xml", Carpeta & "timbrado.png")
                                                 leido = u.LeerQR(Carpeta & "timbrado.png")
                                             End Sub)
        Assert.Equal("https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=6F1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5B" &
                     "&re=XAXX010101000&rr=XEXX010101000&tt=0000000116.000000&fe=REVGR0g=", leido)
    End Sub

    <Fact>
    Public Sub ValidarCertificados()
        ConLicencia("P", "XAXX010101000", Sub()
                                                 ' The same call tells a CSD pair from a FIEL pair by
                                                 ' its return value, and a wrong key password throws
                                                 ' instead of returning a value.
                                                 Assert.Equal(Utils.opResCertificados.CSD, u.ValidarCertificados(Carpeta & "csd.cer", Carpeta & "csd.key", Password, "XAXX010101000"))
                                                 Assert.Equal(Utils.opResCertificados.FIEL, u.ValidarCertificados(Carpeta & "fiel.cer", Carpeta & "fiel.key", Password, "XAXX010101000"))
                                                 Dim ex = Assert.Throws(Of ArgumentException)(Function() u.ValidarCertificados(Carpeta & "csd.cer", Carpeta & "csd.key", "otra", "XAXX010101000"))
                                                 Assert.Equal("Error (Utilidades): La contraseña de la Llave privada es incorrecta. Verifique su escritura", ex.Message)
                                             End Sub)
    End Sub
End Class
