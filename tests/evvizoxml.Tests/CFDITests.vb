Imports System.IO
Imports Xunit
Imports evvizo.xml
Imports Impuestos = evvizo.xml.CFDI.Conceptos.Impuestos

''' <summary>
''' Each test builds a document through the library in Datos' temporary folder, with its
''' certificate, key and fixed date, then checks it through the original chain made by the shipped
''' XSLT and, where asked, through the seal.
''' </summary>
Public Class CFDITests
    ''' <summary>
    ''' One UUID string serves as the related document, so the expected chain can be assembled by
    ''' concatenation.
    ''' </summary>
    Private Const UUIDRelacionado As String = "6F1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5B"

    ''' <summary>
    ''' Puts transfer, withholding, customs number, property account and related CFDIs into one
    ''' invoice; the total 106 given to Comprobante is subtotal 100 plus IVA 16 minus ISR 10.
    ''' </summary>
    <Fact>
    Public Sub CrearXMLIngresoSelladoYValidado()
        Dim impuestos As New Impuestos
        impuestos.AgregarTraslado(Impuestos.opImpuestosTraslado.IVA, 100, Impuestos.opImpuestosTipoFactor.Tasa, 0.16, 16)
        impuestos.AgregarRetencion(Impuestos.opImpuestosRetencion.ISR, 100, Impuestos.opImpuestosTipoFactor.Tasa, 0.1, 10)
        Dim aduana As New CFDI.Conceptos.InformacionAduanera
        ' The number is written with double spaces, yet the expected chain holds it with single
        ' spaces, so runs of spaces collapse on the way to the chain.
        aduana.AgregarPedimento("17  24  3807  7000001")
        Dim conceptos As New CFDI.Conceptos
        conceptos.AgregarConcepto("84111506", 1, "E48", "Servicio", 100, 100, Nodo_Impuestos:=impuestos,
                                  Nodo_InformacionAduanera:=aduana, Nodo_CuentaPredial:=New CFDI.Conceptos.CuentaPredial("12345"))
        ' Relation type 04 comes out right after the postal code 06600 in the chain, followed by
        ' the UUID.
        Dim relacionados As New CFDI.CfdiRelacionados("04")
        relacionados.AgregarUUID(UUIDRelacionado)
        Dim archivo As String = Carpeta & "ingreso.xml"

        Assert.True(New CFDI().CrearXML(archivo, Carpeta & "csd.cer", Carpeta & "csd.key", Password,
                                        New CFDI.Comprobante(Fecha, 100, 106, "MXN", "01", CFDI.Comprobante.opTipoDeComprobante.Ingreso, "06600", MetodoPago:=CFDI.Comprobante.opMetodoDePago.PUE),
                                        New CFDI.Emisor("XAXX010101000", "601", "EMPRESA PRUEBA"), New CFDI.Receptor("XAXX010101000", "G03", "PUBLICO EN GENERAL"),
                                        conceptos, relacionados))

        ' Amounts show two decimals and rates six, while the concept tax base stays 100. The tail
        ' is the document-level summary: ISR 10.00 with its total, then IVA 16.00 with its total.
        Assert.Equal("||3.3|2026-12-15T10:00:00|01|30001000000400002434|100.00|MXN|106.00|I|PUE|06600|04|" & UUIDRelacionado &
                     "|XAXX010101000|EMPRESA PRUEBA|601|XAXX010101000|PUBLICO EN GENERAL|G03" &
                     "|84111506|1|E48|Servicio|100.00|100.00|100|002|Tasa|0.160000|16.00|100|001|Tasa|0.100000|10.00|17 24 3807 7000001|12345" &
                     "|001|10.00|10.00|002|Tasa|0.160000|16.00|16.00||", Cadena(archivo))
        ' The seal is checked against the certificate embedded in the file, so a field changed
        ' after signing makes this fail.
        Assert.True(SelloValido(archivo))
    End Sub

    ''' <summary>
    ''' A transfer document with zero amounts, currency XXX and an empty payment form string.
    ''' </summary>
    <Fact>
    Public Sub CrearXMLTrasladoSinFormaPago()
        Dim conceptos As New CFDI.Conceptos
        conceptos.AgregarConcepto("78101800", 1, "E48", "Traslado de mercancía", 0, 0)
        conceptos.AgregarConcepto("78101800", 2, "H87", "Caja", 0, 0)
        Dim archivo As String = Carpeta & "traslado.xml"

        Assert.True(New CFDI().CrearXML(archivo, Carpeta & "csd.cer", Carpeta & "csd.key", Password,
                                        New CFDI.Comprobante(Fecha, 0, 0, "XXX", "", CFDI.Comprobante.opTipoDeComprobante.Traslado, "44100"),
                                        New CFDI.Emisor("XAXX010101000", "601"), New CFDI.Receptor("XAXX010101000", "P01"), conceptos))

        ' An empty payment form leaves the attribute out entirely instead of writing it empty.
        Assert.False(CargarXml(archivo).DocumentElement.HasAttribute("FormaPago"))
        Assert.True(SelloValido(archivo))
    End Sub

    <Fact>
    Public Sub ComplementoDonatarias()
        Dim complementos As New CFDI.Complementos
        complementos.AgregarComplemento(New CFDI.Complementos.Donatarias("01", New Date(2020, 1, 1), "Leyenda"))
        ' The complement follows the transferred total 16.00; 1.1 is its version, and the date is
        ' written without a time.
        Assert.EndsWith("|16.00|1.1|01|2020-01-01|Leyenda||", Cadena(Factura("donat.xml", 116, complementos)))
    End Sub

    <Fact>
    Public Sub ComplementoDivisas()
        Dim complementos As New CFDI.Complementos
        complementos.AgregarComplemento(New CFDI.Complementos.Divisas(CFDI.Complementos.Divisas.optipoOperacion.venta))
        ' The enum member name venta goes into the chain as it stands.
        Assert.EndsWith("|16.00|1.0|venta||", Cadena(Factura("divisas.xml", 116, complementos)))
    End Sub

    ''' <summary>
    ''' The local tax of 2 comes on top of 100 + 16, so the total passed is 118 and the amount check
    ''' must count it. The chain then lists withheld 0.00, transferred 2.00 and the ISH line.
    ''' </summary>
    <Fact>
    Public Sub ComplementoImpuestosLocalesSumaAlTotal()
        Dim locales As New CFDI.Complementos.ImpuestosLocales
        locales.AgregarImpuestoLocalTrasladado("ISH", 2, 2)
        Dim complementos As New CFDI.Complementos
        complementos.AgregarComplemento(locales)
        Assert.EndsWith("|16.00|1.0|0.00|2.00|ISH|2.00|2.00||", Cadena(Factura("implocal.xml", 118, complementos)))
    End Sub

    <Fact>
    Public Sub ComplementoINEConEntidad()
        Dim ine As New CFDI.Complementos.INE(CFDI.Complementos.INE.opINETipoProceso.Ordinario, CFDI.Complementos.INE.opINETipoComite.Ejecutivo_Nacional, 123)
        Dim entidad As New CFDI.Complementos.INE.INEEntidad("CMX", CFDI.Complementos.INE.opINETipoAmbito.Local)
        entidad.AgregarContabilidad(456)
        ine.AgregarEntidad(entidad)
        Dim complementos As New CFDI.Complementos
        complementos.AgregarComplemento(ine)
        Dim archivo As String = Factura("ine.xml", 116, complementos)

        Dim nodos As New System.Xml.XmlNamespaceManager(New System.Xml.NameTable)
        ' The complement's elements carry their own namespace, so XPath needs this prefix to reach
        ' them.
        nodos.AddNamespace("ine", "http://www.sat.gob.mx/ine")
        Assert.Equal("456", CargarXml(archivo).SelectSingleNode("//ine:INE/ine:Entidad[@ClaveEntidad='CMX']/ine:Contabilidad/@IdContabilidad", nodos).Value)
        ' The enum member Ejecutivo_Nacional shows up as Ejecutivo Nacional, with the underscore
        ' turned into a space.
        Assert.EndsWith("|16.00|1.1|Ordinario|Ejecutivo Nacional|123|CMX|Local|456||", Cadena(archivo))
        Assert.True(SelloValido(archivo))
    End Sub

    <Fact>
    Public Sub ComplementoConceptoIedu()
        Dim iedu As New CFDI.Conceptos.InstitucionEducativa("Juan Pérez", "PEGJ800101HDFRNN09", CFDI.Conceptos.InstitucionEducativa.opnivelEducativo.Primaria, "1234", "XAXX010101000")
        ' The educational complement belongs to the concept, so it sits between the concept's IVA
        ' amount 16.00 and the document-level transfer 002; Contains is used because more fields
        ' follow.
        Assert.Contains("|16.00|1.0|Juan Pérez|PEGJ800101HDFRNN09|Primaria|1234|XAXX010101000|002|", Cadena(Factura("iedu.xml", 116, iedu:=iedu)))
    End Sub

    ''' <summary>
    ''' Each case breaks one sum: subtotal 90 against a concept amount of 100; total 120 against 100
    ''' + 16 = 116; and a concept amount of 150 for 1 x 100, with subtotal 150 and total 166 kept
    ''' consistent so only the concept check fires.
    ''' </summary>
    <Fact>
    Public Sub ImportesQueNoCuadranSeRechazan()
        Dim ex = Assert.Throws(Of ArgumentException)(Function() Factura("subtotal.xml", 116, subTotal:=90))
        Assert.StartsWith("Error (Validación): El campo SubTotal del nodo Comprobante no coincide", ex.Message)
        ex = Assert.Throws(Of ArgumentException)(Function() Factura("total.xml", 120))
        Assert.StartsWith("Error (Validación): El campo Total del nodo Comprobante no coincide", ex.Message)
        ex = Assert.Throws(Of ArgumentException)(Function() Factura("importe.xml", 166, subTotal:=150, importe:=150))
        Assert.StartsWith("Error (Validación): El campo Importe del nodo Concepto supera el limite superior", ex.Message)
    End Sub

    ''' <summary>
    ''' The exempt IEPS has no rate or amount, and the summary must still show IVA 16.00 and a
    ''' transferred total of 16.00.
    ''' </summary>
    <Fact>
    Public Sub TrasladoExentoNoDescuentaDelSiguienteTraslado()
        Dim impuestos As New Impuestos
        impuestos.AgregarTraslado(Impuestos.opImpuestosTraslado.IEPS, 100, Impuestos.opImpuestosTipoFactor.Exento)
        impuestos.AgregarTraslado(Impuestos.opImpuestosTraslado.IVA, 100, Impuestos.opImpuestosTipoFactor.Tasa, 0.16, 16)
        Assert.EndsWith("|16.00|002|Tasa|0.160000|16.00|16.00||", Cadena(Factura("exento.xml", 116, impuestos:=impuestos)))
    End Sub

    <Fact>
    Public Sub ConLicenciaDePruebaOtroRFCEmisorSeRechaza()
        ' The other tests use XAXX010101000 as emitter and succeed, so this rejection rests on the
        ' emitter RFC alone.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() Factura("rfc.xml", 116, rfcEmisor:="AAA010101AAA"))
        Assert.Equal("El RFC del Emisor no coincide con los permisos de licencia. Contacte a soporte técnico", ex.Message)
    End Sub

    <Fact>
    Public Sub ValidarCFDIRechazaLoQueElEsquemaNoAdmite()
        Dim documento = CargarXml(Factura("esquema.xml", 116))
        documento.DocumentElement.RemoveAttribute("LugarExpedicion")
        documento.Save(Carpeta & "esquema.xml")
        ' ValidarCFDI is found by name through the assembly, and Invoke wraps what it throws in
        ' TargetInvocationException, hence the check on InnerException.
        Dim validar = GetType(Utils).Assembly.GetType("evvizo.xml.globales").GetMethod("ValidarCFDI")
        Dim ex = Assert.Throws(Of System.Reflection.TargetInvocationException)(Function() validar.Invoke(Nothing, {Carpeta & "esquema.xml", False}))
        Assert.IsType(Of ArgumentException)(ex.InnerException)
        Assert.Contains("LugarExpedicion", ex.InnerException.Message)
        ' A file that fails schema validation is deleted, not left on disk.
        Assert.False(File.Exists(Carpeta & "esquema.xml"))
    End Sub

    <Fact>
    Public Sub ResultadosCFDIDeUnTimbrado()
        ' Reads a stamped file copied from the data folder; CadenaOriginal here is the stamp's own
        ' chain, version 1.1, not the invoice's.
        Dim r As CFDI.resCFDI = New CFDI().ResultadosCFDI(Carpeta & "timbrado.xml")
        Assert.Equal("6F1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5B", r.UUID)
        Assert.Equal(New Date(2026, 12, 15, 10, 0, 0), r.FechaTimbrado)
        Assert.Equal("U0VMTE9TQVQ=", r.SelloSAT)
        Assert.Equal("||1.1|6F1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5B|2026-12-15T10:00:00|SAT970701NN3|QUJDREVGR0g=|20001000000300022323||", r.CadenaOriginal)
    End Sub
End Class
