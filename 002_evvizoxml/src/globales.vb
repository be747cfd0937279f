Option Explicit On

Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.Schema
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports evvizo.QR
Imports evvizo.QR.Codec
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Crypto
Imports System.Drawing.Imaging
Imports System.Drawing

Imports System.Math
Imports System.Threading

Imports System.Runtime.InteropServices

''' <summary>
''' Collects the helpers used to produce and check Mexican CFDI invoices. It turns certificate files
''' into base64 text, serial numbers and expiry dates, signs an original string with an encrypted
''' private key, and verifies such signatures. It builds original strings through an XSLT and
''' validates XML against the 3.3 schema, taking both from the local `dir` folder or from the SAT
''' site. It reads stamped XML to build stamp strings and QR payloads, and encodes or decodes QR
''' images. It calls the stamping web service and checks field formats against catalogue patterns.
''' Shared module state ties calls together: `errores` is filled during schema validation,
''' `vfcertxml`/`vfcertsat` are set by `ConvertirCerABase64`, and the decimal checks switch the
''' calling thread's culture to es-MX.
''' </summary>
Module globales

    Public Enum opCATCFDI_Decimal
        Seis_Decimales
        Tres_Decimales
        Moneda
    End Enum

    Public Enum opCATCFDI_String
        Serie
        Folio
        CondicionesDePago
        Confirmacion
        UUID
        RFC
        Nombre
        NoIdentificacion
        Unidad
        Descripcion
        CuentaPredial
        NumeroPedimento
        NumOperacion
        RfcEmisorCtaOrd
        NomBancoOrdExt
        CtaOrdenante
        RFC_PM
        TipoCadPago
        IdDocumento
        SerieP
        FolioP
        NumEmpleado
        Departamento
        Puesto
        CURP
        CuentaBancaria
        PorcentajeTiempo
        RFC_PF
        RegistroPatronal
        Clave
        Concepto
        NumDiasPagados
        Antiguedad
        NumSeguridadSocial
        NumCertificadoOrigen
        NumeroExportadorConfiable
        NombreDestinatario
        Marca
        Modelo
        SubModelo
        NumeroSerie

    End Enum

    ''' <summary>
    ''' Both declarations use the ANSI entry point. The second overload takes the key name as an
    ''' Integer, so a caller can pass 0 where the API accepts a null key name.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As Integer, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Both folder paths end in a backslash so a file name can be appended directly. `dir` is where
    ''' the offline branches of `CrearCadenaXSLT` and `ValidarCFDI` find cadorig33.xslt and
    ''' cfdv33.xsd.
    ''' </summary>
    Public dirini As String = Environment.GetEnvironmentVariable("TEMP") & "\"
    Public dir As String = Environment.GetEnvironmentVariable("WINDIR") & "\XSD\"
    ''' <summary>
    ''' Holds the messages collected by `EventoValidacion`. `ValidarCFDI` resets it before each
    ''' validation, and every call in the process shares this one field.
    ''' </summary>
    Private errores As String
    Private m_Success As Boolean = True

    Public rfclicencia As String = "XAXX010101000"
    Public tipolicencia As String = "T"
    Private resultado As String = ""
    ''' <summary>
    ''' `DecryptData` reuses this one provider and reassigns its Key and IV on every call before
    ''' decrypting.
    ''' </summary>
    Private TripleDes As New TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Expiry strings stored as a side effect of `ConvertirCerABase64`: `vfcertxml` for Tipo 0 and
    ''' `vfcertsat` for Tipo 1.
    ''' </summary>
    Public vfcertsat As String = ""
    Public vfcertxml As String = ""

    ''' <summary>
    ''' Trims surrounding spaces from the path before reading. Any failure is rethrown as a plain
    ''' Exception that keeps only the message, so the original exception type is lost to callers.
    ''' </summary>
    Public Function ArchivoBytes(Ruta As String) As Byte()

        Try
            Return System.IO.File.ReadAllBytes(Ruta.Trim())
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the certificate's raw DER bytes as base64, the form `VerificarSello` and
    ''' `FechaExpCert64` accept back.
    ''' </summary>
    Public Function CertBase64(certificado As String) As String
        Dim cert As X509Certificate = X509Certificate.CreateFromCertFile(certificado)
        Return Convert.ToBase64String(cert.GetRawCertData())
    End Function

    ''' <summary>
    ''' Does the same encoding as `CertBase64`, and also records the certificate's expiry string in
    ''' a module field chosen by Tipo.
    ''' </summary>
    Public Function ConvertirCerABase64(Certificado As String, Tipo As Integer) As String

        Dim Cer As X509Certificate = X509Certificate.CreateFromCertFile(Certificado)

        ' Any Tipo other than 0 or 1 leaves both expiry fields unchanged and only returns the
        ' base64 text.
        If Tipo = 0 Then
            vfcertxml = Cer.GetExpirationDateString
        ElseIf Tipo = 1 Then
            vfcertsat = Cer.GetExpirationDateString
        End If

        Return Convert.ToBase64String(Cer.GetRawCertData())

    End Function

    ''' <summary>
    ''' Overwrites any existing file at the trimmed path. Errors are rethrown with the message only.
    ''' </summary>
    Public Sub CrearArchivo(bytes() As Byte, Ruta As String)

        Try
            System.IO.File.WriteAllBytes(Ruta.Trim(), bytes)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only the first row is read; later rows are ignored. An empty table yields "" rather than an
    ''' exception. Each column value is joined between pipes after the "||1.0|" prefix and closed
    ''' with "||".
    ''' </summary>
    Public Function CrearCadenaTimbre(Datos As DataTable) As String

        If Datos.Rows.Count > 0 Then
            CrearCadenaTimbre = "||1.0|" & Datos.Rows(0)("uuid") & "|" & Datos.Rows(0)("fechat") & "|" & Datos.Rows(0)("selloCFD2") & "|" & Datos.Rows(0)("noCertificadoSAT") & "||"
        Else
            CrearCadenaTimbre = ""
        End If

    End Function

    ''' <summary>
    ''' Produces the original string by applying the CFDI 3.3 XSLT to the whole XML document. Online
    ''' picks the SAT-hosted stylesheet instead of the copy in `dir`.
    ''' </summary>
    Public Function CrearCadenaXSLT(ArchivoXML As String, Online As Boolean) As String

        Try

            Dim myXslTrans As New XslCompiledTransform
            Dim rutaxslt As String = ""
            Dim myXPathDocument As System.Xml.XmlDocument = New XmlDocument
            Dim Results As New StringWriter

            If Online = False Then
                rutaxslt = dir & "cadorig33.xslt"
            Else
                rutaxslt = "http://www.sat.gob.mx/sitio_internet/cfd/3/cadenaoriginal_3_3/cadenaoriginal_3_3.xslt"
            End If

            ' Clearing the resolver stops loading the XML from fetching external DTDs or entities.
            myXPathDocument.XmlResolver = Nothing
            myXPathDocument.Load(ArchivoXML)
            Dim myPathNavigator As System.Xml.XPath.XPathNavigator = myXPathDocument.CreateNavigator()

            ' Loading the stylesheet from the URL requires network access at this point in the
            ' online case.
            myXslTrans.Load(rutaxslt)
            myXslTrans.Transform(myPathNavigator, Nothing, Results)

            Dim cadena As String = Results.ToString
            Results.Close()

            Return cadena

        Catch ex As Exception
            ' Any load or transform failure is rethrown with an "Error (Cadena): " prefix and the
            ' original message, losing the exception type.
            Throw New Exception("Error (Cadena): " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reverses a TripleDES encryption. Input is base64, and the decrypted bytes are read as UTF-16
    ''' text. The key is the SHA-1 of a fixed string: with the default 192-bit key size, 20 hash
    ''' bytes are padded with 4 zero bytes to reach 24. The IV is the first 8 bytes of another hash,
    ''' matching the 64-bit block size.
    ''' </summary>
    Public Function DecryptData(ByVal encryptedtext As String) As String

        'Asignar la clave secreta para el Key y IV.

        TripleDes.Key = TruncateHash("evvizo31", CInt(TripleDes.KeySize / 8))
        TripleDes.IV = TruncateHash("", CInt(TripleDes.BlockSize / 8))

        ' Throws FormatException if the text is not valid base64.
        Dim buffer As Byte() = Convert.FromBase64String(encryptedtext)
        Dim ms As New MemoryStream()
        Dim cs As New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
        cs.Write(buffer, 0, buffer.Length)
        ' `FlushFinalBlock` removes the padding and raises CryptographicException when the key or
        ' padding does not match.
        cs.FlushFinalBlock()

        ' The plaintext must have been encoded with `Encoding.Unicode` (UTF-16LE) for this
        ' decoding to return the original text.
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray())

    End Function

    ''' <summary>
    ''' Takes the certificate as base64 DER text, such as the output of `CertBase64`, instead of a
    ''' file path. The date string is formatted by the framework in local time.
    ''' </summary>
    Public Function FechaExpCert64(Certificado As String) As String

        Dim archivo As X509Certificate = New X509Certificate(Convert.FromBase64String(Certificado))
        Return archivo.GetExpirationDateString

    End Function

    ''' <summary>
    ''' Gives the same result as `FechaExpCert64`, but reads the certificate from a file path.
    ''' </summary>
    Public Function FechExpCert(certificado As String) As String
        Dim cert As X509Certificate = X509Certificate.CreateFromCertFile(certificado)
        Return cert.GetExpirationDateString
    End Function

    ''' <summary>
    ''' Encodes the text as a QR image and returns it as JPEG bytes.
    ''' </summary>
    Public Function FuncionCrearQR(value As String) As Byte()

        Dim ms As New MemoryStream
        Dim enc As New QRCodeEncoder

        ' Byte mode with version 8 and low error correction fixes the symbol's size and capacity.
        ' Text longer than that capacity makes the encoder fail. Scale 4 draws each module as 4×4
        ' pixels.
        enc.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE
        enc.QRCodeScale = 4
        enc.QRCodeVersion = 8
        enc.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.L
        Using imagen As Bitmap = enc.Encode(value)
            imagen.Save(ms, ImageFormat.Jpeg)
        End Using

        ' `MemoryStream.ToArray` still returns the buffer after Close, so closing first is
        ' harmless.
        ms.Close()

        Return ms.ToArray()

    End Function

    ''' <summary>
    ''' Validates an 18-digit CLABE. The first 17 digits are weighted 3, 7, 1 repeating. Only the
    ''' last digit of each product is summed. The check digit is (10 − last digit of the sum) mod
    ''' 10, and it must equal the 18th character. For example, a digit 8 at a weight-7 position
    ''' gives 56 and adds 6. A sum of 74 gives (10 − 4) mod 10 = 6, and a sum ending in 0 gives 0.
    ''' </summary>
    Public Function ChecarCLABE(Valor As String) As Boolean

        Try

            ' Only the first 17 characters take part in the weighting. A shorter value leaves the
            ' unused `PartNum` slots at zero.
            Dim ValorCadena As String = Mid(Valor.Trim(), 1, 17)
            Dim PartNum(17) As Integer

            'Multiplicar por 3, 7 y 1

            For x As Integer = 1 To ValorCadena.Length
                ' The position numbers are matched as strings against the Integer x, relying on
                ' Visual Basic's implicit conversion.
                Select Case x
                    Case "1", "4", "7", "10", "13", "16"
                        PartNum(x) = CInt(Mid(ValorCadena, x, 1)) * 3
                    Case "2", "5", "8", "11", "14", "17"
                        PartNum(x) = CInt(Mid(ValorCadena, x, 1)) * 7
                    Case Else
                        PartNum(x) = CInt(Mid(ValorCadena, x, 1)) * 1
                End Select
            Next

            'Sumar los productos obtenidos
            Dim Acum As Integer = 0

            ' Summing `Right(..., 1)` keeps only the units digit of each product, so 21
            ' contributes 1.
            For x As Integer = 1 To 17
                Acum += CInt(Right(PartNum(x), 1))
            Next

            'Restar a la decena la última cifra de la suma obtenida

            resultado = CStr((10 - CInt(Right(Acum, 1))) Mod 10)

            'Verificar si número verificador es igual a la decena obtenida
            If CInt(Mid(Valor, 18, 1)) = resultado Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Any failure returns False instead of throwing: a non-digit character, a missing 18th
            ' character, or a null value. The computed digit stays in the module-level
            ' `resultado`.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Streams through a CFDI once, collecting version, total, issuer and receiver RFC, UUID and
    ''' the CFD seal, then builds the QR text for that version. Elements are matched by local name,
    ''' so namespace prefixes do not matter. If an element occurs more than once, the last
    ''' occurrence wins.
    ''' </summary>
    Public Function FuncionLecturaXMLQR(Archivo As String) As String

        Dim reader As XmlTextReader = New XmlTextReader(Archivo)
        reader.XmlResolver = Nothing

        Dim rfce As String = ""
        Dim rfcr As String = ""
        Dim tot As String = ""
        Dim vers As String = ""
        Dim uuid As String = ""
        Dim selloCFD As String = ""

        Try

            ' Attribute names are compared after lower-casing, so "Version" and "version" both
            ' match.
            While reader.Read()
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        Select Case reader.LocalName
                            Case Is = "Comprobante"
                                If reader.HasAttributes Then
                                    For x As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(x)
                                        If reader.Name.ToLower = "version" Then
                                            vers = reader.Value.Trim
                                        End If
                                        If reader.Name.ToLower = "total" Then
                                            tot = reader.Value
                                        End If
                                    Next
                                    reader.MoveToElement()
                                End If
                            Case Is = "Emisor"
                                If reader.HasAttributes Then
                                    For x As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(x)
                                        If reader.Name.ToLower = "rfc" Then
                                            rfce = reader.Value
                                        End If
                                    Next
                                    reader.MoveToElement()
                                End If
                            Case Is = "Receptor"
                                If reader.HasAttributes Then
                                    For x As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(x)
                                        If reader.Name.ToLower = "rfc" Then
                                            rfcr = reader.Value
                                        End If
                                    Next
                                    reader.MoveToElement()
                                End If
                            Case Is = "TimbreFiscalDigital"
                                If reader.HasAttributes Then
                                    For x As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(x)
                                        If reader.Name.ToLower = "uuid" Then
                                            uuid = reader.Value
                                        End If
                                        If reader.Name.ToLower = "sellocfd" Then
                                            selloCFD = reader.Value
                                        End If
                                    Next
                                    reader.MoveToElement()
                                End If
                        End Select
                End Select
            End While

        Catch Ex As Exception
            Throw New Exception(Ex.Message)
        Finally
            If Not reader Is Nothing Then reader.Close()
        End Try

        'Extraer datos para los QR

        If vers.Trim.Length > 0 Then
            ' Version 3.2 gives a bare query string. Version 3.3 gives the full SAT verification
            ' URL. Any other non-empty version returns "".
            Select Case vers
                Case Is = "3.2"
                    ' The total is padded to 10 integer digits and 6 decimals: 1234.5 becomes
                    ' "0000001234.500000". RFCs and the UUID are trimmed and upper-cased.
                    Return ("?re=" & rfce.Trim.ToUpper & "&rr=" & rfcr.Trim.ToUpper & "&tt=" & Format(CDbl(tot), "0000000000.000000") & "&id=" & uuid.Trim.ToUpper)
                Case Is = "3.3"
                    ' `fe` carries the last 8 characters of the CFD seal taken from the timbre.
                    Return ("https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" & uuid & "&re=" & rfce.ToUpper & "&rr=" & rfcr.ToUpper & "&tt=" & Format(CDbl(tot), "0000000000.000000") & "&fe=" & Right(selloCFD, 8))
                Case Else
                    Return ""
            End Select
        Else
            ' Reached when no `Comprobante` element with a version attribute was found.
            Throw New ArgumentException("Error (Lectura) - La versión del documento no es compatible con esta función")
        End If

    End Function

    ''' <summary>
    ''' Reads the issuer data and the `TimbreFiscalDigital` attributes into a `resCFDI`, then builds
    ''' the timbre's original string from them. It throws ArgumentException if no version was found.
    ''' </summary>
    Public Function FuncionLecturaXMLResCFDI(Archivo As String) As evvizo.xml.CFDI.resCFDI

        Dim reader As XmlTextReader = New XmlTextReader(Archivo)
        reader.XmlResolver = Nothing
        Dim Datos As New evvizo.xml.CFDI.resCFDI
        ' These three start as "" so the later version test and the `Leyenda.Trim` call never act
        ' on Nothing.
        Datos.Version = ""
        Datos.Leyenda = ""
        Datos.RfcProvCertif = ""

        Try

            While reader.Read()
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        Select Case reader.LocalName
                            Case Is = "Comprobante"

                                If reader.HasAttributes Then

                                    For x As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(x)
                                        'Versión
                                        If reader.Name.ToLower = "version" Then
                                            Datos.Version = reader.Value.Trim
                                        End If
                                        'No certificado
                                        If reader.Name.ToLower = "nocertificado" Then
                                            Datos.NoCertificado = reader.Value.Trim
                                        End If
                                    Next

                                    reader.MoveToElement()

                                End If

                            Case Is = "TimbreFiscalDigital"

                                If reader.HasAttributes Then

                                    For x As Integer = 0 To reader.AttributeCount - 1
                                        reader.MoveToAttribute(x)
                                        'UUID
                                        If reader.Name.ToLower = "uuid" Then
                                            Datos.UUID = reader.Value
                                        End If
                                        'Fecha de Timbrado
                                        If reader.Name.ToLower = "fechatimbrado" Then
                                            ' The timestamp format yyyy-MM-ddTHH:mm:ss becomes
                                            ' yyyy/MM/dd HH:mm:ss before `CDate`, which parses it
                                            ' using the current culture.
                                            Datos.FechaTimbrado = CDate(reader.Value.Replace("T", " ").Replace("t", " ").Replace("-", "/"))
                                        End If
                                        'Sello SAT
                                        If reader.Name.ToLower = "sellosat" Then
                                            Datos.SelloSAT = reader.Value
                                        End If
                                        'Sello CFD
                                        If reader.Name.ToLower = "sellocfd" Then
                                            Datos.SelloCFD = reader.Value
                                        End If
                                        'No certificadoSAT
                                        If reader.Name.ToLower = "nocertificadosat" Then
                                            Datos.NoCertificadoSAT = reader.Value
                                        End If
                                        If reader.Name.ToLower = "leyenda" Then
                                            Datos.Leyenda = reader.Value
                                        End If
                                        If reader.Name.ToLower = "rfcprovcertif" Then
                                            Datos.RfcProvCertif = reader.Value
                                        End If
                                    Next

                                    reader.MoveToElement()

                                End If

                        End Select
                End Select
            End While

        Catch Ex As Exception
            Throw New Exception(Ex.Message)
        Finally
            If Not reader Is Nothing Then reader.Close()
        End Try

        ' The timbre version follows from the document version: 1.0 for CFDI 3.2 and 1.1 for 3.3.
        ' Other versions leave `CadenaOriginal` as "".
        If Datos.Version = "" Then
            Throw New ArgumentException("El archivo xml no es de tipo CFDI (Resultados XML CFDI)")
        Else
            Select Case Datos.Version
                Case Is = "3.2"
                    ' The stamp date is formatted back to the ISO form with a literal T,
                    ' regardless of how it was parsed.
                    Datos.CadenaOriginal = "||1.0|" & Datos.UUID & "|" & Format(Datos.FechaTimbrado, "yyyy-MM-ddTHH:mm:ss") & "|" & Datos.SelloCFD & "|" & Datos.NoCertificadoSAT & "||"
                Case Is = "3.3"
                    ' The legend field is added between the provider RFC and the CFD seal only
                    ' when it is non-blank. Otherwise the string skips it instead of leaving an
                    ' empty field between pipes.
                    If Datos.Leyenda.Trim.Length > 0 Then
                        Datos.CadenaOriginal = "||1.1|" & Datos.UUID & "|" & Format(Datos.FechaTimbrado, "yyyy-MM-ddTHH:mm:ss") & "|" & Datos.RfcProvCertif & "|" & Datos.Leyenda & "|" & Datos.SelloCFD & "|" & Datos.NoCertificadoSAT & "||"
                    Else
                        Datos.CadenaOriginal = "||1.1|" & Datos.UUID & "|" & Format(Datos.FechaTimbrado, "yyyy-MM-ddTHH:mm:ss") & "|" & Datos.RfcProvCertif & "|" & Datos.SelloCFD & "|" & Datos.NoCertificadoSAT & "||"
                    End If
                Case Else
                    Datos.CadenaOriginal = ""
            End Select
        End If

        Return Datos

    End Function

    ''' <summary>
    ''' Decodes the text stored in a QR image file.
    ''' </summary>
    Public Function FuncionLeerQR(ruta As String) As String

        ' The decoder works on an in-memory copy. `Using` disposes both bitmaps, which releases
        ' the lock GDI+ keeps on the file while the bitmap made from the path is alive.
        Using imageFile As Image = New Bitmap(ruta), copia As New Bitmap(imageFile)
            Dim decoder As New QR.Codec.QRCodeDecoder
            Dim imagen As New Codec.Data.QRCodeBitmapImage(copia)

            Return decoder.decode(imagen)
        End Using

    End Function

    ''' <summary>
    ''' Sends the XML bytes to the service's test stamping operation and returns its reply bytes
    ''' unchanged. Service faults propagate to the caller.
    ''' </summary>
    Public Function FuncionPruebaCFDI(value As Byte(), Usuario As String) As Byte()

        Dim n As New tcCFDI1.ServCFDI
        n.Timeout = -1
        FuncionPruebaCFDI = n.TimbrePrueba(value, Usuario)

    End Function

    ''' <summary>
    ''' Asks the service for a stamped XML by UUID and RFC. Exceptions from the service propagate to
    ''' the caller.
    ''' </summary>
    Public Function FuncionRecupXML(UUID As String, RFC As String) As Byte()

        Dim n As New tcCFDI1.ServCFDI
        n.Timeout = -1
        Return n.RecuperarXML(UUID, RFC)

    End Function

    ''' <summary>
    ''' Production stamping call. The credentials and XML are passed as given, and the stamped bytes
    ''' are returned.
    ''' </summary>
    Public Function FuncionTimbreCFDI(nip As String, pass As String, value As Byte()) As Byte()

        Dim n As New tcCFDI1.ServCFDI
        n.Timeout = -1
        Return n.TimbreProduccion(nip, pass, value)

    End Function

    ''' <summary>
    ''' Signs the text with SHA-256/RSA using a password-protected DER private key file, and returns
    ''' the signature in base64. This matches the check done by `VerificarSello`.
    ''' </summary>
    Public Function FuncSello(Cadena As String, LlavePrivada As String, Password As String) As String

        Try

            'Obtenemos los bytes del archivo .key
            Dim Llave As AsymmetricKeyParameter
            Dim archivoKey() As Byte

            archivoKey = File.ReadAllBytes(LlavePrivada)
            ' `DecryptKey` expects the encrypted PKCS#8 form and fails with a wrong password or
            ' another format.
            Llave = PrivateKeyFactory.DecryptKey(Password.ToCharArray(), archivoKey)

            Dim w As New StringWriter
            Dim pw As New PemWriter(w)
            ' The key is written to PEM and read back so `PemReader` yields an
            ' `AsymmetricCipherKeyPair` with the private part. If the result is not a key pair,
            ' `TryCast` gives Nothing and the next use fails inside this Try.
            pw.WriteObject(Llave)
            pw.Writer.Flush()
            w.Close()

            Dim PrivateKey As AsymmetricCipherKeyPair = TryCast((New PemReader(New StringReader(w.ToString)).ReadObject), AsymmetricCipherKeyPair)

            Dim signEng As ISigner = SignerUtilities.GetSigner("SHA256WithRSAEncryption")
            ' The signature covers the UTF-8 bytes of the text, so the verifier must encode it the
            ' same way.
            Dim dataBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Cadena)

            signEng.Init(True, PrivateKey.Private)
            signEng.BlockUpdate(dataBytes, 0, dataBytes.Length)

            Dim sig2Bytes As Byte() = signEng.GenerateSignature()

            Return Convert.ToBase64String(sig2Bytes)

        Catch ex As Exception
            ' Every failure in this method, including a missing file, is reported with this same
            ' wrong-password message.
            Throw New Exception("Error (Utilidades): La contraseña establecida para la llave privada no es correcta")
        End Try

    End Function

    ''' <summary>
    ''' Checks an 18-character CURP against the whole anchored pattern. The pattern requires four
    ''' letters with a vowel or X second, a six-digit date with valid month and day ranges, sex H or
    ''' M, a two-letter state code from the list, three consonants, one letter or digit, and a final
    ''' digit.
    ''' </summary>
    Public Function IsCURP(CURP) As Boolean
        Dim Patron As String = "^[A-Z][AEIOUX][A-Z]{2}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[MH]([ABCMTZ]S|[BCJMOT]C|[CNPST]L|[GNQ]T|[GQS]R|C[MH]|[MY]N|[DH]G|NE|VZ|DF|SP)[BCDFGHJ-NP-TV-Z]{3}[0-9A-Z][0-9]$"
        Return Regex.IsMatch(CURP, Patron)
    End Function

    ''' <summary>
    ''' Keeps only the characters at even positions of the serial number's hex string, for example
    ''' "A1B2C3" → "123".
    ''' </summary>
    Public Function SerieCert(certificado As String) As String
        Dim cert As X509Certificate = X509Certificate.CreateFromCertFile(certificado)
        Dim serie1 As String = ""

        For x As Integer = 1 To cert.GetSerialNumberString.Length
            ' `x / 2` is fractional for odd x and `Round` makes it whole, so the test is true only
            ' for even positions.
            If x / 2 = CLng(Round(x / 2)) Then serie1 += (Mid(cert.GetSerialNumberString, x, 1))
        Next

        SerieCert = serie1
    End Function

    ''' <summary>
    ''' Produces the same even-position extraction as `SerieCert`.
    ''' </summary>
    Public Function SerieCertificado(Certificado As String) As String

        Dim Cer As X509Certificate = X509Certificate.CreateFromCertFile(Certificado)
        Dim serie As String = ""

        For x As Integer = 1 To Cer.GetSerialNumberString.Length

            If x / 2 = CLng(Round(x / 2)) Then serie += (Mid(Cer.GetSerialNumberString, x, 1))

        Next

        Return serie

    End Function

    ''' <summary>
    ''' Hashes the UTF-16 bytes of the key with SHA-1, giving 20 bytes, then resizes the array to
    ''' length. A smaller length cuts the hash; a larger one pads it with zero bytes.
    ''' </summary>
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider

        'Asignar la clave secreta a la que se va a encriptar.

        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ReDim Preserve hash(length - 1)

        Return hash

    End Function

    ''' <summary>
    ''' Returns the amount as text with at least two decimals: 5 → "5.00", 5.5 → "5.50", 5.125 →
    ''' "5.125".
    ''' </summary>
    Public Function ValidarDecimales(Cantidad As Double) As String

        ' The es-MX culture stays set on the calling thread after this returns. It makes
        ' `ToString` use "." as the decimal separator that the Split below relies on.
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-MX")
        Dim Cantidades() As String = Split(Cantidad.ToString, ".")
        If Cantidades.Length > 1 Then
            If Cantidades(1).Trim.Length = 1 Then
                Return Format(Cantidad, "###0.00")
            Else
                Return Cantidad.ToString
            End If
        Else
            Return Format(Cantidad, "###0.00")
        End If

    End Function

    ''' <summary>
    ''' Checks only that every character belongs to the base64 alphabet or "=". Length and padding
    ''' are not checked, and an empty string returns True.
    ''' </summary>
    Public Function VerificarBase64(Cadena As String) As Boolean

        Dim CaracteresValidos As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/="
        Dim PosibleBase64 As Boolean = True

        For i As Integer = 1 To Cadena.Length
            If PosibleBase64 Then
                If InStr(CaracteresValidos, Mid(Cadena, i, 1)) > 0 Then
                    PosibleBase64 = True
                Else
                    Return False
                End If
            End If
        Next

        Return PosibleBase64
    End Function

    ''' <summary>
    ''' Verifies a base64 SHA-256/RSA signature over the UTF-8 bytes of the text, using the public
    ''' key of a base64 DER certificate. It returns False on a mismatch. Bad base64 or a bad
    ''' certificate throws instead.
    ''' </summary>
    Public Function VerificarSello(Certificado As String, Sello As String, Cadena As String) As Boolean

        ' BouncyCastle's parser is used so the resulting key can go straight into
        ' `SignerUtilities`.
        Dim publicKey As AsymmetricKeyParameter = New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(Convert.FromBase64String(Certificado)).GetPublicKey()
        Dim u8Encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()

        ' Recuperar Firma

        Dim firma As Byte() = Convert.FromBase64String(Sello)

        ' Codificar el mensaje a UTF-8.

        Dim mensaje As Byte() = u8Encoding.GetBytes(Cadena)

        ' Verificar firma

        Dim signer As ISigner = SignerUtilities.GetSigner("SHA256WithRSAEncryption")
        signer.Init(False, publicKey)
        signer.BlockUpdate(mensaje, 0, mensaje.Length)
        Return signer.VerifySignature(firma)

    End Function

    ''' <summary>
    ''' Tests a text against the catalogue pattern for the chosen field type and returns whether it
    ''' matches.
    ''' </summary>
    Public Function catCFDI_String(Texto As String, Tipo As opCATCFDI_String) As Boolean
        Dim Patron As String = ""

        Select Case Tipo
            Case Is = opCATCFDI_String.Serie
                Patron = "([A-Z]|[a-z]|[0-9]| |Ñ|ñ|!|""|%|&|'|´|-|:|;|>|=|<|@|_|,|\{|\}|`|~|á|é|í|ó|ú|Á|É|Í|Ó|Ú|ü|Ü){1,25}"
            Case Is = opCATCFDI_String.Folio
                Patron = "([A-Z]|[a-z]|[0-9]| |Ñ|ñ|!|""|%|&|'|´|-|:|;|>|=|<|@|_|,|\{|\}|`|~|á|é|í|ó|ú|Á|É|Í|Ó|Ú|ü|Ü){1,40}"
            Case Is = opCATCFDI_String.CondicionesDePago
                Patron = "([A-Z]|[a-z]|[0-9]| |Ñ|ñ|!|""|%|&|'|´|-|:|;|>|=|<|@|_|,|\{|\}|`|~|á|é|í|ó|ú|Á|É|Í|Ó|Ú|ü|Ü){1,1000}"
            Case Is = opCATCFDI_String.Confirmacion
                Patron = "[0-9a-zA-Z]{5}"
            Case Is = opCATCFDI_String.UUID
                Patron = "[A-F0-9]{8}-[A-F0-9]{4}-[A-F0-9]{4}-[A-F0-9]{4}-[A-F0-9]{12}"
            Case Is = opCATCFDI_String.RFC
                Patron = "[A-Z&Ñ]{3,4}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]"
            Case Is = opCATCFDI_String.Nombre
                Patron = "([A-Z]|[a-z]|[0-9]| |Ñ|ñ|!|""|%|&|'|´|-|:|;|>|=|<|@|_|,|\{|\}|`|~|á|é|í|ó|ú|Á|É|Í|Ó|Ú|ü|Ü){1,254}"
            Case Is = opCATCFDI_String.NoIdentificacion
                Patron = "([A-Z]|[a-z]|[0-9]| |Ñ|ñ|!|""|%|&|'|´|-|:|;|>|=|<|@|_|,|\{|\}|`|~|á|é|í|ó|ú|Á|É|Í|Ó|Ú|ü|Ü){1,100}"
            Case Is = opCATCFDI_String.Unidad
                Patron = "([A-Z]|[a-z]|[0-9]| |Ñ|ñ|!|""|%|&|'|´|-|:|;|>|=|<|@|_|,|\{|\}|`|~|á|é|í|ó|ú|Á|É|Í|Ó|Ú|ü|Ü){1,20}"
            Case Is = opCATCFDI_String.Descripcion
                Patron = "([A-Z]|[a-z]|[0-9]| |Ñ|ñ|!|""|%|&|'|´|-|:|;|>|=|<|@|_|,|\{|\}|`|~|á|é|í|ó|ú|Á|É|Í|Ó|Ú|ü|Ü){1,1000}"
            Case Is = opCATCFDI_String.CuentaPredial
                Patron = "[0-9]{1,150}"
            Case Is = opCATCFDI_String.NumeroPedimento
                ' Groups are separated by exactly two spaces, as in "12  34  5678  1234567".
                Patron = "[0-9]{2}  [0-9]{2}  [0-9]{4}  [0-9]{7}" 'Incluye patrón de espacios en blanco.
            Case Is = opCATCFDI_String.NumOperacion
                Patron = "[^|]{1,100}"
            Case Is = opCATCFDI_String.RfcEmisorCtaOrd
                ' Accepts the generic foreign RFC literally, or any RFC with a three-letter
                ' prefix.
                Patron = "XEXX010101000|[A-Z&Ñ]{3}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]"
            Case Is = opCATCFDI_String.NomBancoOrdExt
                Patron = "[^|]{1,300}"
            Case Is = opCATCFDI_String.CtaOrdenante
                Patron = "[A-Z0-9_]{10,50}"
            Case Is = opCATCFDI_String.RFC_PM
                Patron = "[A-Z&Ñ]{3}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]"
            Case Is = opCATCFDI_String.TipoCadPago
                Patron = "01"
            Case Is = opCATCFDI_String.IdDocumento
                Patron = "([a-f0-9A-F]{8}-[a-f0-9A-F]{4}-[a-f0-9A-F]{4}-[a-f0-9A-F]{4}-[a-f0-9A-F]{12})|([0-9]{3}-[0-9]{2}-[0-9]{9})"
            Case Is = opCATCFDI_String.SerieP
                Patron = "[^|]{1,25}"
            Case Is = opCATCFDI_String.FolioP
                Patron = "[^|]{1,40}"
            Case Is = opCATCFDI_String.NumEmpleado
                Patron = "[^|]{1,15}"
            Case Is = opCATCFDI_String.Departamento
                Patron = "[^|]{1,100}"
            Case Is = opCATCFDI_String.Puesto
                Patron = "[^|]{1,100}"
            Case Is = opCATCFDI_String.CURP
                Patron = "[A-Z][AEIOUX][A-Z]{2}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[MH]([ABCMTZ]S|[BCJMOT]C|[CNPST]L|[GNQ]T|[GQS]R|C[MH]|[MY]N|[DH]G|NE|VZ|DF|SP)[BCDFGHJ-NP-TV-Z]{3}[0-9A-Z][0-9]"
            Case Is = opCATCFDI_String.CuentaBancaria
                Patron = "[0-9]{10,18}"
            Case Is = opCATCFDI_String.PorcentajeTiempo
                Patron = "[0-9]{1,3}(.([0-9]{1,3}))?"
            Case Is = opCATCFDI_String.RFC_PF
                Patron = "[A-Z&Ñ]{4}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]"
            Case Is = opCATCFDI_String.RegistroPatronal
                Patron = "[^|]{1,20}"
            Case Is = opCATCFDI_String.Clave
                Patron = "[^|]{3,15}"
            Case Is = opCATCFDI_String.Concepto
                Patron = "[^|]{1,100}"
            Case Is = opCATCFDI_String.NumDiasPagados
                Patron = "(([1-9][0-9]{0,4})|[0])(.[0-9]{3})?"
            Case Is = opCATCFDI_String.Antiguedad
                ' Accepts either a week count such as "P12W", or an optional year and month
                ' followed by a required day count, such as "P1Y2M3D" or "P0D".
                Patron = "P(([1-9][0-9]{0,3})|0)W|P([1-9][0-9]?Y)?(([1-9]|1[012])M)?(0|[1-9]|[12][0-9]|3[01])D"
            Case Is = opCATCFDI_String.NumSeguridadSocial
                Patron = "[0-9]{1,15}"
            Case Is = opCATCFDI_String.NumCertificadoOrigen
                Patron = "[^|]{6,40}"
            Case Is = opCATCFDI_String.NumeroExportadorConfiable
                Patron = "[^|]{1,50}"
            Case Is = opCATCFDI_String.NombreDestinatario
                Patron = "[^|]{1,300}"
            Case Is = opCATCFDI_String.Marca
                Patron = "[^|]{1,35}"
            Case Is = opCATCFDI_String.Modelo
                Patron = "[^|]{1,80}"
            Case Is = opCATCFDI_String.SubModelo
                Patron = "[^|]{1,50}"
            Case Is = opCATCFDI_String.NumeroSerie
                Patron = "[^|]{1,40}"
        End Select

        Select Case Tipo
            Case opCATCFDI_String.Serie, opCATCFDI_String.Folio, opCATCFDI_String.CondicionesDePago, opCATCFDI_String.Nombre, opCATCFDI_String.NoIdentificacion, opCATCFDI_String.Unidad, opCATCFDI_String.Descripcion
                ' Free text: the list above lacks characters such as "." and "/" that valid names
                ' carry ("S.A. de C.V."), so these only need to contain an allowed character.
                Return Regex.IsMatch(Texto, Patron)
        End Select

        ' Every other value must match as a whole, so extra characters or length are refused.
        Return Regex.IsMatch(Texto, "^(?:" & Patron & ")$")

    End Function

    ''' <summary>
    ''' Checks that the amount is non-negative and that its decimal text has no more fractional
    ''' digits than allowed: 6, 3 or 2 for currency. For example, 12.345 passes Tres_Decimales but
    ''' fails Moneda.
    ''' </summary>
    Public Function catCFDI_Decimal(Cantidad As Double, Tipo As opCATCFDI_Decimal) As Boolean
        ' Sets the thread culture to es-MX, which persists after return, so `CStr` below writes
        ' "." as the decimal separator.
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-MX")
        If IsNumeric(Cantidad) Then
            ' `CStr` of a Double writes the shortest form, so 1.10 is seen as "1.1" and counts one
            ' decimal.
            Dim Cantidades() As String = Split(CStr(Cantidad), ".")
            If Cantidades.Length = 1 Or Cantidades.Length = 2 Then
                Select Case Tipo
                    Case Is = opCATCFDI_Decimal.Seis_Decimales
                        If Cantidad < 0 Then Return False
                        If Cantidades.Length > 1 Then
                            If Cantidades(1).Length > 6 Then Return False
                        End If
                    Case Is = opCATCFDI_Decimal.Tres_Decimales
                        If Cantidad < 0 Then Return False
                        If Cantidades.Length > 1 Then
                            If Cantidades(1).Length > 3 Then Return False
                        End If
                    Case Is = opCATCFDI_Decimal.Moneda
                        If Cantidad < 0 Then Return False
                        If Cantidades.Length > 1 Then
                            If Cantidades(1).Length > 2 Then Return False
                        End If
                End Select
                Return True
            Else
                ' Reached only if the number's text splits into more than two parts on ".".
                Throw New ArgumentException("Error (Configuración) - Su equipo se encuentra con una configuración regional Español-España.")
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Validates the XML file against the CFDI 3.3 schema, collecting every validation message
    ''' instead of stopping at the first. If any message was collected, it deletes the file and
    ''' throws ArgumentException with all messages.
    ''' </summary>
    Public Sub ValidarCFDI(ArchivoXML As String, OnLine As Boolean)

        Dim settings As XmlReaderSettings = New XmlReaderSettings()

        If OnLine = False Then
            ' Online loads cfdv33.xsd from the SAT site, which needs network access. Otherwise the
            ' copy in `dir` is used.
            settings.Schemas.Add("http://www.sat.gob.mx/cfd/3", dir & "cfdv33.xsd")
        Else
            settings.Schemas.Add("http://www.sat.gob.mx/cfd/3", "http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd")
        End If

        settings.ValidationType = ValidationType.Schema
        ' With a handler attached, schema errors are reported to `EventoValidacion` instead of
        ' being thrown, so reading continues to the end.
        AddHandler settings.ValidationEventHandler, AddressOf EventoValidacion
        ' Cleared here so messages from an earlier call do not carry over.
        errores = ""
        Dim reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(ArchivoXML, settings)

        Try
            While reader.Read
            End While
        Finally
            reader.Close()
        End Try
        reader = Nothing

        If errores.Length > 0 Then
            Try
                ' Delete failures are swallowed so the validation error is still the exception
                ' thrown.
                File.Delete(ArchivoXML)
            Catch ex As Exception
            End Try
            Throw New ArgumentException(errores)
        End If

    End Sub

    ''' <summary>
    ''' Appends each message on its own line, for both errors and warnings the reader reports.
    ''' </summary>
    Private Sub EventoValidacion(sender As Object, e As ValidationEventArgs)
        errores &= e.Message & vbCrLf
    End Sub

    ''' <summary>
    ''' Reads one value from an INI file through the Win32 API. It returns Default_ when nothing was
    ''' copied, which also covers a key present with an empty value.
    ''' </summary>
    Public Function LeerIni(ArchivoIni As String, Nodo As String, Campo As String, Default_ As String) As String
        Dim Retorno As Integer
        Dim Buffer As String
        ' A 1000-character buffer caps the value: the API copies at most 999 characters plus the
        ' terminator.
        Buffer = New String(vbNullChar, 1000)
        Retorno = GetPrivateProfileString(Nodo, Campo, Default_, Buffer, Len(Buffer), ArchivoIni)
        ' The return value is the number of characters copied, so `Left` cuts off the padding
        ' nulls before trimming.
        If Retorno = 0 Then
            LeerIni = Default_
        Else
            LeerIni = Left(Buffer, Retorno).Trim
        End If
    End Function

End Module
