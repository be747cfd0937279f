Imports System.IO
Imports System.Security
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>
''' Estado y operaciones del sustituto del servicio de timbrado, todo en memoria. Las cuentas NIP se
''' leen de cuentas.txt; el certificado y la llave del SAT de prueba, de sat.cer y sat.key. Cada
''' error sale como ArgumentException, que el servidor devuelve como falla SOAP con su mensaje.
''' </summary>
Public Class Servicio
    Private Const RfcProvCertif As String = "SAT970701NN3"
    Private Const EspacioCfdi As String = "http://www.sat.gob.mx/cfd/3"
    Private Const EspacioTimbre As String = "http://www.sat.gob.mx/TimbreFiscalDigital"

    Private Class Cuenta
        Public Password As String
        Public Estatus As Integer
        Public Compradas As Long
        Public Consumos As New List(Of Date)
        Public Asignaciones As New Dictionary(Of String, Long)

        Public Function Restantes() As Long
            Return Compradas - Consumos.Count - Asignaciones.Values.Sum()
        End Function
    End Class

    Private Class Timbrado
        Public Rfc As String
        Public Xml As Byte()
        Public Cancelado As Boolean
    End Class

    Private ReadOnly cuentas As New Dictionary(Of String, Cuenta)
    Private ReadOnly timbrados As New Dictionary(Of String, Timbrado)
    Private ReadOnly certificados As New Dictionary(Of String, Byte())
    Private ReadOnly usuariosPanel As New Dictionary(Of String, String())
    Private ReadOnly cadenaOriginal As New XslCompiledTransform
    Private ReadOnly certificadoSat As Org.BouncyCastle.X509.X509Certificate
    Private ReadOnly llaveSat As AsymmetricKeyParameter

    Public Sub New(carpeta As String)
        For Each linea As String In File.ReadAllLines(Path.Combine(carpeta, "cuentas.txt"))
            If linea.StartsWith("#") OrElse linea.Trim().Length = 0 Then Continue For
            Dim campos As String() = linea.Split("|"c)
            cuentas(campos(0)) = New Cuenta With {.Password = campos(1), .Estatus = CInt(campos(2)), .Compradas = CLng(campos(3))}
        Next
        cadenaOriginal.Load(Path.Combine(carpeta, "cadorig33.xslt"))
        certificadoSat = New X509CertificateParser().ReadCertificate(File.ReadAllBytes(Path.Combine(carpeta, "sat.cer")))
        llaveSat = PrivateKeyFactory.CreateKey(File.ReadAllBytes(Path.Combine(carpeta, "sat.key")))
    End Sub

    Public Function Ejecutar(operacion As String, p As Dictionary(Of String, String)) As Object
        Select Case operacion
            Case "TimbrePrueba"
                Return Timbrar(Convert.FromBase64String(p("XML")))
            Case "TimbreProduccion"
                Dim cuenta As Cuenta = CuentaActiva(p("CuentaNIP"), p("Password"))
                If cuenta.Restantes() <= 0 Then Throw New ArgumentException("La cuenta NIP no tiene timbres disponibles")
                Dim xml As Byte() = Timbrar(Convert.FromBase64String(p("XML")))
                cuenta.Consumos.Add(Now)
                Return xml
            Case "RecuperarXML"
                Dim timbrado As Timbrado = Nothing
                If Not timbrados.TryGetValue(p("UUID").ToUpper(), timbrado) OrElse timbrado.Rfc <> p("RFC").ToUpper() Then
                    Throw New ArgumentException("No existe un CFDI timbrado con ese folio fiscal para el RFC indicado")
                End If
                Return timbrado.Xml
            Case "Cancelaciones"
                CuentaActiva(p("CuentaNIP"), p("Password"))
                Return Cancelar(Convert.FromBase64String(p("XML")))
            Case "CantidadFoliosStandard"
                Dim cuenta As Cuenta = BuscarCuenta(p("CuentaNIP"))
                Select Case CInt(p("Resultado"))
                    Case 0
                        Return cuenta.Consumos.Count
                    Case 1
                        Return cuenta.Restantes()
                    Case Else
                        Return cuenta.Compradas
                End Select
            Case "CantidadFoliosPremium"
                Return BuscarCuenta(p("CuentaNIP")).Consumos.Where(Function(f) f.Month = CInt(p("Mes")) AndAlso f.Year = CInt(p("Año"))).Count()
            Case "AsignarTimbres"
                Dim cuenta As Cuenta = BuscarCuenta(p("CuentaNIP"))
                Dim cantidad As Long = CLng(p("CantidadTimbres"))
                If cantidad <= 0 OrElse cantidad > cuenta.Restantes() Then Return False
                Dim asignados As Long = 0
                cuenta.Asignaciones.TryGetValue(p("RFC"), asignados)
                cuenta.Asignaciones(p("RFC")) = asignados + cantidad
                Return True
            Case "ConsultaTimbresAsignaciones"
                Dim asignados As Long = 0
                BuscarCuenta(p("CuentaNIP")).Asignaciones.TryGetValue(p("RFC"), asignados)
                Return asignados
            Case "StatusNip"
                Return BuscarCuenta(p("CuentaNIP")).Estatus
            Case "CambiarPassword"
                Dim cuenta As Cuenta = BuscarCuenta(p("CuentaNIP"))
                If cuenta.Password <> p("PasswordActual") Then Return False
                cuenta.Password = p("PasswordNuevo")
                Return True
            Case "AltaCertificados"
                If Not ParValido(p) Then Return False
                certificados(p("RFC")) = Convert.FromBase64String(p("Cer"))
                Return True
            Case "FirmaAutorizacion"
                If Not ParValido(p) Then Return False
                usuariosPanel(p("RFC")) = {p("Email"), Guid.NewGuid().ToString("N").Substring(0, 10)}
                Return True
            Case "RecuperarUsuarioPanelCFDI"
                Return UsuarioPanel(p)(0)
            Case "RecuperarPasswordPanelCFDI"
                Return UsuarioPanel(p)(1)
            Case "ValidarLicencia"
                ' Servidor de licencias: siempre responde que la licencia no existe.
                Return 1000
            Case Else
                Throw New ArgumentException("La operación " & operacion & " no está disponible en el servicio de prueba")
        End Select
    End Function

    Private Function BuscarCuenta(nip As String) As Cuenta
        Dim cuenta As Cuenta = Nothing
        If Not cuentas.TryGetValue(nip, cuenta) Then Throw New ArgumentException("La cuenta NIP no existe")
        Return cuenta
    End Function

    Private Function CuentaActiva(nip As String, password As String) As Cuenta
        Dim cuenta As Cuenta = BuscarCuenta(nip)
        If cuenta.Password <> password Then Throw New ArgumentException("La contraseña de la cuenta NIP es incorrecta")
        If cuenta.Estatus = 1 Then Throw New ArgumentException("La cuenta NIP se encuentra suspendida")
        If cuenta.Estatus = 2 Then Throw New ArgumentException("La cuenta NIP ha expirado")
        Return cuenta
    End Function

    ''' <summary>
    ''' Comprueba el sello del CFDI contra su cadena original y su certificado, y le agrega el
    ''' TimbreFiscalDigital 1.1 sellado con la llave del SAT de prueba.
    ''' </summary>
    Private Function Timbrar(xml As Byte()) As Byte()
        Dim documento As New XmlDocument With {.PreserveWhitespace = True}
        documento.Load(New MemoryStream(xml))
        Dim raiz As XmlElement = documento.DocumentElement
        ' Before the seal, only the root name, its namespace and Version are checked; in this stub
        ' the CFDI is not validated against its schema. Stamping by an authorized provider under
        ' the SAT rules does include that validation.
        If raiz.LocalName <> "Comprobante" OrElse raiz.NamespaceURI <> EspacioCfdi OrElse raiz.GetAttribute("Version") <> "3.3" Then
            Throw New ArgumentException("El documento no es un CFDI 3.3")
        End If
        If documento.GetElementsByTagName("TimbreFiscalDigital", EspacioTimbre).Count > 0 Then Throw New ArgumentException("El CFDI ya se encuentra timbrado")

        Dim selloCFD As String = raiz.GetAttribute("Sello")
        Dim valido As Boolean
        Try
            Dim salida As New StringWriter
            cadenaOriginal.Transform(documento, Nothing, salida)
            Dim verificador As ISigner = SignerUtilities.GetSigner("SHA256WithRSAEncryption")
            verificador.Init(False, New X509CertificateParser().ReadCertificate(Convert.FromBase64String(raiz.GetAttribute("Certificado"))).GetPublicKey())
            Dim datos As Byte() = Encoding.UTF8.GetBytes(salida.ToString())
            verificador.BlockUpdate(datos, 0, datos.Length)
            valido = verificador.VerifySignature(Convert.FromBase64String(selloCFD))
        Catch ex As Exception
            valido = False
        End Try
        If Not valido Then Throw New ArgumentException("El sello del CFDI no corresponde a su cadena original y a su certificado")

        Dim uuid As String = Guid.NewGuid().ToString().ToUpper()
        Dim fecha As String = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        Dim noCertificadoSAT As String = Encoding.ASCII.GetString(certificadoSat.SerialNumber.ToByteArrayUnsigned())
        Dim timbre As XmlElement = documento.CreateElement("tfd", "TimbreFiscalDigital", EspacioTimbre)
        timbre.SetAttribute("Version", "1.1")
        timbre.SetAttribute("UUID", uuid)
        timbre.SetAttribute("FechaTimbrado", fecha)
        timbre.SetAttribute("RfcProvCertif", RfcProvCertif)
        timbre.SetAttribute("SelloCFD", selloCFD)
        timbre.SetAttribute("NoCertificadoSAT", noCertificadoSAT)
        timbre.SetAttribute("SelloSAT", Firmar("||1.1|" & uuid & "|" & fecha & "|" & RfcProvCertif & "|" & selloCFD & "|" & noCertificadoSAT & "||"))

        Dim complemento As XmlElement = raiz.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.LocalName = "Complemento" AndAlso e.NamespaceURI = EspacioCfdi)
        If complemento Is Nothing Then complemento = CType(raiz.AppendChild(documento.CreateElement("cfdi", "Complemento", EspacioCfdi)), XmlElement)
        complemento.AppendChild(timbre)

        Dim timbrado As New MemoryStream
        documento.Save(timbrado)
        timbrados(uuid) = New Timbrado With {.Rfc = RfcEmisor(documento), .Xml = timbrado.ToArray()}
        Return timbrados(uuid).Xml
    End Function

    Private Function Cancelar(xml As Byte()) As Byte()
        Dim documento As New XmlDocument
        documento.Load(New MemoryStream(xml))
        Dim timbre As XmlElement = CType(documento.GetElementsByTagName("TimbreFiscalDigital", EspacioTimbre)(0), XmlElement)
        If timbre Is Nothing Then Throw New ArgumentException("El documento no contiene un TimbreFiscalDigital")
        Dim uuid As String = timbre.GetAttribute("UUID").ToUpper()
        Dim timbrado As Timbrado = Nothing
        If Not timbrados.TryGetValue(uuid, timbrado) OrElse timbrado.Cancelado Then
            Throw New ArgumentException("El folio fiscal " & uuid & " no existe o ya fue cancelado")
        End If
        timbrado.Cancelado = True
        Return Encoding.UTF8.GetBytes(String.Format("<?xml version=""1.0"" encoding=""utf-8""?><Acuse Fecha=""{0}"" RfcEmisor=""{1}""><Folios UUID=""{2}"" EstatusUUID=""Cancelado"" /></Acuse>",
                                                    Format(Now, "yyyy-MM-ddTHH:mm:ss"), SecurityElement.Escape(timbrado.Rfc), uuid))
    End Function

    Private Function RfcEmisor(documento As XmlDocument) As String
        Return CType(documento.GetElementsByTagName("Emisor", EspacioCfdi)(0), XmlElement).GetAttribute("Rfc").ToUpper()
    End Function

    Private Function Firmar(cadena As String) As String
        Dim firmante As ISigner = SignerUtilities.GetSigner("SHA256WithRSAEncryption")
        firmante.Init(True, llaveSat)
        Dim datos As Byte() = Encoding.UTF8.GetBytes(cadena)
        firmante.BlockUpdate(datos, 0, datos.Length)
        Return Convert.ToBase64String(firmante.GenerateSignature())
    End Function

    ''' <summary>
    ''' La llave abre con la contraseña, forma par con el certificado y el sujeto del certificado
    ''' contiene el RFC.
    ''' </summary>
    Private Function ParValido(p As Dictionary(Of String, String)) As Boolean
        Try
            Dim certificado = New X509CertificateParser().ReadCertificate(Convert.FromBase64String(p("Cer")))
            Dim llave = CType(PrivateKeyFactory.DecryptKey(p("Password").ToCharArray(), Convert.FromBase64String(p("Key"))), RsaKeyParameters)
            Return CType(certificado.GetPublicKey(), RsaKeyParameters).Modulus.Equals(llave.Modulus) AndAlso certificado.SubjectDN.ToString().Contains(p("RFC").ToUpper())
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function UsuarioPanel(p As Dictionary(Of String, String)) As String()
        If Not ParValido(p) OrElse Not usuariosPanel.ContainsKey(p("RFC")) Then
            Throw New ArgumentException("La FIEL no corresponde a un usuario registrado en el panel")
        End If
        Return usuariosPanel(p("RFC"))
    End Function
End Class
