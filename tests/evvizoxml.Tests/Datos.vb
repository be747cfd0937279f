Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Xunit
Imports evvizo.xml
Imports Impuestos = evvizo.xml.CFDI.Conceptos.Impuestos

' La licencia y la cultura del hilo son estado global del SDK: las pruebas corren una a una.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Datos de prueba copiados a una carpeta temporal en minúsculas, porque Utils y CFDI comprueban
''' las rutas en minúsculas; y la licencia puesta por la prueba misma, por reflexión.
''' </summary>
Module Datos
    Public Const Password As String = "12345678a"
    Public ReadOnly Xsd As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xsd") & "/"
    Public ReadOnly Carpeta As String = PrepararDatos()
    Public ReadOnly Fecha As New Date(2026, 12, 15, 10, 0, 0)

    ''' <summary>Copia los datos de prueba y apunta Utils.DirectorioXSD al xsd/ que se entrega.</summary>
    Private Function PrepararDatos() As String
        Dim utilerias As New Utils
        utilerias.DirectorioXSD = Xsd
        Dim destino As String = Path.Combine(Path.GetTempPath().ToLower(), "evvizo-" & Guid.NewGuid().ToString("n")) & "/"
        Directory.CreateDirectory(destino)
        For Each archivo As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            File.Copy(archivo, destino & Path.GetFileName(archivo).ToLower())
        Next
        Return destino
    End Function

    ''' <summary>Cadena original del archivo según el XSLT que se entrega con la biblioteca.</summary>
    Public Function Cadena(archivo As String) As String
        Dim xslt As New XslCompiledTransform
        xslt.Load(Xsd & "cadorig33.xslt")
        Dim salida As New StringWriter
        xslt.Transform(archivo, Nothing, salida)
        Return salida.ToString()
    End Function

    ''' <summary>Verifica el Sello del Comprobante contra su cadena original y su Certificado.</summary>
    Public Function SelloValido(archivo As String) As Boolean
        Dim raiz As XmlElement = CargarXml(archivo).DocumentElement
        Dim verificador = SignerUtilities.GetSigner("SHA256WithRSAEncryption")
        verificador.Init(False, New X509CertificateParser().ReadCertificate(Convert.FromBase64String(raiz.GetAttribute("Certificado"))).GetPublicKey())
        Dim datos As Byte() = Encoding.UTF8.GetBytes(Cadena(archivo))
        verificador.BlockUpdate(datos, 0, datos.Length)
        Return verificador.VerifySignature(Convert.FromBase64String(raiz.GetAttribute("Sello")))
    End Function

    Public Function CargarXml(archivo As String) As XmlDocument
        Dim documento As New XmlDocument
        documento.Load(archivo)
        Return documento
    End Function

    ''' <summary>Crea con CFDI.CrearXML un CFDI de ingreso sellado: un concepto de 1 x 100 con IVA de 16, o con los impuestos dados.</summary>
    Public Function Factura(nombre As String, total As Double, Optional complementos As CFDI.Complementos = Nothing, _
                             Optional iedu As CFDI.Conceptos.InstitucionEducativa = Nothing, Optional rfcEmisor As String = "XAXX010101000", _
                             Optional subTotal As Double = 100, Optional importe As Double = 100, Optional impuestos As Impuestos = Nothing) As String
        If impuestos Is Nothing Then
            impuestos = New Impuestos
            impuestos.AgregarTraslado(Impuestos.opImpuestosTraslado.IVA, 100, Impuestos.opImpuestosTipoFactor.Tasa, 0.16, 16)
        End If
        Dim conceptos As New CFDI.Conceptos
        conceptos.AgregarConcepto("84111506", 1, "E48", "Servicio", 100, importe, Nodo_Impuestos:=impuestos, Nodo_InstitucionEducativa:=iedu)
        Dim archivo As String = Carpeta & nombre
        Call New CFDI().CrearXML(archivo, Carpeta & "csd.cer", Carpeta & "csd.key", Password,
                                 New CFDI.Comprobante(Fecha, subTotal, total, "MXN", "01", CFDI.Comprobante.opTipoDeComprobante.Ingreso, "06600"),
                                 New CFDI.Emisor(rfcEmisor, "601"), New CFDI.Receptor("XAXX010101000", "G03"), conceptos, Complementos:=complementos)
        Return archivo
    End Function

    Public Sub ConLicencia(tipo As String, rfc As String, accion As Action)
        Dim modulo As Type = GetType(evvizo.xml.Utils).Assembly.GetType("evvizo.xml.globales")
        Dim tipoLicencia = modulo.GetField("tipolicencia"), rfcLicencia = modulo.GetField("rfclicencia")
        Dim tipoAnterior As Object = tipoLicencia.GetValue(Nothing), rfcAnterior As Object = rfcLicencia.GetValue(Nothing)
        tipoLicencia.SetValue(Nothing, tipo)
        rfcLicencia.SetValue(Nothing, rfc)
        Try
            accion()
        Finally
            tipoLicencia.SetValue(Nothing, tipoAnterior)
            rfcLicencia.SetValue(Nothing, rfcAnterior)
        End Try
    End Sub
End Module
