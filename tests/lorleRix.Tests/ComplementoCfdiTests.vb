Imports System.IO
Imports System.Xml.Linq
Imports Xunit
Imports lorleRix

Public Class ComplementoCfdiTests
    ''' <summary>
    ''' Two distinct UUIDs used as related-document IDs, so each document can be told apart in the
    ''' output.
    ''' </summary>
    Private Const UUID1 As String = "6F1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5B"
    Private Const UUID2 As String = "7A1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5C"

    Private Shared Function Ruta(nombre As String) As String
        ' A GUID in "n" format (32 hex digits) prefixes each name, so tests never overwrite each
        ' other's files in the shared temp folder.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("n") & "-" & nombre)
    End Function

    ''' <summary>
    ''' Loads the file the builder just wrote and fails unless the root has both the expected
    ''' namespace and the expected local name.
    ''' </summary>
    Private Shared Function Raiz(archivo As String, espacio As String, nombre As String) As XElement
        Dim elemento As XElement = XDocument.Load(archivo).Root
        Assert.Equal(XName.Get(nombre, espacio), elemento.Name)
        Return elemento
    End Function

    <Fact>
    Public Sub INEConEntidadesYContabilidad()
        Dim ine As New ComplINE11
        ' The first entity has scope "L" and two accounting IDs; the second has an empty scope and
        ' no IDs, to test that empty values are omitted.
        ine.INE_AgregaEntidad("CMX", "L", "101", "102")
        ine.INE_AgregaEntidad("JAL", "")
        Dim ns As XNamespace = "http://www.sat.gob.mx/ine"
        ' INE_CreaXML returns the path it wrote, which is passed straight to Raiz.
        Dim r = Raiz(ine.INE_CreaXML("Ordinario", "Ejecutivo Nacional", "123", Ruta("ine.xml")), ns.NamespaceName, "INE")

        Assert.Equal({"1.1", "Ordinario", "Ejecutivo Nacional", "123"}, {r.@Version, r.@TipoProceso, r.@TipoComite, r.@IdContabilidad})
        Dim entidades = r.Elements(ns + "Entidad").ToList()
        ' The short code "L" is written out as "Local" in the Ambito attribute.
        Assert.Equal({"CMX", "Local"}, {entidades(0).@ClaveEntidad, entidades(0).@Ambito})
        Assert.Equal({"101", "102"}, entidades(0).Elements(ns + "Contabilidad").Select(Function(c) c.@IdContabilidad))
        Assert.Equal("JAL", entidades(1).@ClaveEntidad)
        ' An empty scope leaves the attribute out entirely instead of writing it empty.
        Assert.Null(entidades(1).Attribute("Ambito"))
    End Sub

    <Fact>
    Public Sub INEConTipoProcesoDesconocidoSeRechaza()
        ' A process type outside the accepted set fails with ArgumentException before the file is
        ' written.
        Assert.Throws(Of ArgumentException)(Function() New ComplINE11().INE_CreaXML("Extraordinario", "", "", Ruta("ine.xml")))
    End Sub

    <Fact>
    Public Sub PagosConDosDocumentos()
        Dim pagos As New ComplPagos
        ' Each call adds one related document to the pending payment; the empty exchange rate for
        ' the MXN document should produce no attribute.
        pagos.Pagos_AgregaDR(UUID1, "A", "1", "MXN", "", "PPD", "1", "1000.00", "400.00", "600.00")
        pagos.Pagos_AgregaDR(UUID2, "A", "2", "USD", "18.50", "PPD", "2", "500.00", "100.00", "400.00")
        Dim ns As XNamespace = "http://www.sat.gob.mx/Pagos"
        ' The payment date is passed as a Date.ToString() string in the current culture, and the
        ' output normalizes it to "2026-12-15T10:30:00"; the empty optional arguments should
        ' produce no attributes.
        Dim r = Raiz(pagos.Pagos_CreaXML(New Date(2026, 12, 15, 10, 30, 0).ToString(), "03", "MXN", "", "500.00", "OP1", "", "", "", "", "", "", "", "", "", Ruta("pagos.xml")),
                     ns.NamespaceName, "Pagos")

        Assert.Equal("1.0", r.@Version)
        Dim pago = r.Element(ns + "Pago")
        Assert.Equal({"2026-12-15T10:30:00", "03", "MXN", "500.00", "OP1"}, {pago.@FechaPago, pago.@FormaDePagoP, pago.@MonedaP, pago.@Monto, pago.@NumOperacion})
        ' Empty optional payment fields are omitted instead of written as empty attributes.
        Assert.Null(pago.Attribute("TipoCambioP"))
        Assert.Null(pago.Attribute("CtaOrdenante"))
        Dim documentos = pago.Elements(ns + "DoctoRelacionado").ToList()
        ' Nothing in the expected array stands for the missing TipoCambioDR attribute of the first
        ' document.
        Assert.Equal({UUID1, "MXN", Nothing, "1", "1000.00", "400.00", "600.00"},
                     {documentos(0).@IdDocumento, documentos(0).@MonedaDR, documentos(0).@TipoCambioDR, documentos(0).@NumParcialidad, documentos(0).@ImpSaldoAnt, documentos(0).@ImpPagado, documentos(0).@ImpSaldoInsoluto})
        Assert.Equal({UUID2, "18.50"}, {documentos(1).@IdDocumento, documentos(1).@TipoCambioDR})
    End Sub

    <Fact>
    Public Sub PagosConSegundoPago()
        Dim pagos As New ComplPagos
        pagos.Pagos_AgregaDR(UUID1, "A", "1", "MXN", "", "PUE", "1", "100.00", "100.00", "0.00")
        Dim ns As XNamespace = "http://www.sat.gob.mx/Pagos"
        ' The extra trailing string describes a second Pago; reading it against the assertions
        ' below, OP2 becomes NumOperacion, 200.00 Monto, MXN MonedaP, 02 FormaDePagoP, then the
        ' date, and B/7/UUID2/2/PPD/MXN/500.00/200.00/300.00 fill the related document's fields.
        Dim r = Raiz(pagos.Pagos_CreaXML(New Date(2026, 12, 15).ToString(), "03", "MXN", "", "100.00", "", "", "", "", "", "", "", "", "", "", Ruta("pagos2.xml"),
                                         "x|OP2|200.00|MXN|02|2026-12-16T09:00:00|B|7|" & UUID2 & "|2|PPD|MXN|500.00|200.00|300.00"), ns.NamespaceName, "Pagos")

        Dim segundo = r.Elements(ns + "Pago").ElementAt(1)
        Assert.Equal({"2026-12-16T09:00:00", "02", "MXN", "200.00", "OP2"}, {segundo.@FechaPago, segundo.@FormaDePagoP, segundo.@MonedaP, segundo.@Monto, segundo.@NumOperacion})
        Dim documento = segundo.Elements(ns + "DoctoRelacionado").Single()
        Assert.Equal({UUID2, "B", "7", "PPD", "2", "500.00", "200.00", "300.00"},
                     {documento.@IdDocumento, documento.@Serie, documento.@Folio, documento.@MetodoDePagoDR, documento.@NumParcialidad, documento.@ImpSaldoAnt, documento.@ImpPagado, documento.@ImpSaldoInsoluto})
        ' The first Pago still holds the document added through Pagos_AgregaDR, so the extra
        ' string adds a payment and replaces nothing.
        Assert.Equal(UUID1, r.Element(ns + "Pago").Element(ns + "DoctoRelacionado").@IdDocumento)
    End Sub

    <Fact>
    Public Sub ComercioExteriorConDestinatariosYMercancia()
        Dim ce As New ComplCOMEXT11
        ' Named arguments skip the optional address parts, and those skipped parts should not
        ' appear in the output.
        ce.COMEXT_DatosEmisor("", True, "Reforma", "10", CP:="06600", Pais:="MEX", Estado:="CMX")
        ce.COMEXT_AgregaPropietario("123456789", "USA")
        ' With False the receptor gets no Domicilio element, while the emisor, given True, does.
        ce.COMEXT_DatosReceptor("987654321", False)
        ' Addresses pile up until COMEXT_AgregaDestinatario is called, which takes all of them;
        ' the first recipient therefore gets one address and the second gets the two added after
        ' it.
        ce.COMEXT_AgregaDestDomicilio("Main St", "1", Pais:="USA", Estado:="TX", CP:="75001")
        ce.COMEXT_AgregaDestinatario("111", "Destinatario Uno")
        ce.COMEXT_AgregaDestDomicilio("Elm St", Pais:="USA", Estado:="CA", CP:="90001")
        ce.COMEXT_AgregaDestDomicilio("Oak St", Pais:="USA", Estado:="CA", CP:="90002")
        ce.COMEXT_AgregaDestinatario("222", "Destinatario Dos")
        ' Specific descriptions work the same way: each one attaches to the next
        ' COMEXT_AgregaMercancia call, so S1 goes with A1 and S2 with A2.
        ce.COMEXT_AgregaMercDescrip("Marca", "Modelo", "Sub", "S1")
        ce.COMEXT_AgregaMercancia("A1", "8471300100", "2", "06", "50.00", "100.00")
        ce.COMEXT_AgregaMercDescrip("Marca", "Modelo", "Sub", "S2")
        ce.COMEXT_AgregaMercancia("A2", "8471300100", "1", "06", "80.00", "80.00")
        Dim ns As XNamespace = "http://www.sat.gob.mx/ComercioExterior11"
        Dim r = Raiz(ce.COMEXT_CreaXML("", "2", "A1", "0", "", "", "FOB", "0", "", "18.50", "100.00", Ruta("cce.xml")), ns.NamespaceName, "ComercioExterior")

        Assert.Equal({"1.1", "2", "A1", "0", "FOB", "0", "18.50", "100.00"}, {r.@Version, r.@TipoOperacion, r.@ClaveDePedimento, r.@CertificadoOrigen, r.@Incoterm, r.@Subdivision, r.@TipoCambioUSD, r.@TotalUSD})
        Assert.Equal("Reforma", r.Element(ns + "Emisor").Element(ns + "Domicilio").@Calle)
        Assert.Equal("USA", r.Element(ns + "Propietario").@ResidenciaFiscal)
        Assert.Null(r.Element(ns + "Receptor").Element(ns + "Domicilio"))
        Dim destinatarios = r.Elements(ns + "Destinatario").ToList()
        Assert.Equal({"Main St"}, destinatarios(0).Elements(ns + "Domicilio").Select(Function(d) d.@Calle))
        Assert.Equal({"Elm St", "Oak St"}, destinatarios(1).Elements(ns + "Domicilio").Select(Function(d) d.@Calle))
        Dim mercancia = r.Element(ns + "Mercancias").Element(ns + "Mercancia")
        Assert.Equal({"A1", "2", "50.00", "100.00"}, {mercancia.@NoIdentificacion, mercancia.@CantidadAduana, mercancia.@ValorUnitarioAduana, mercancia.@ValorDolares})
        Assert.Equal("S1", mercancia.Element(ns + "DescripcionesEspecificas").@NumeroSerie)
        Dim segunda = r.Element(ns + "Mercancias").Elements(ns + "Mercancia").ElementAt(1)
        Assert.Equal({"S2"}, segunda.Elements(ns + "DescripcionesEspecificas").Select(Function(d) d.@NumeroSerie))
    End Sub

    <Fact>
    Public Sub ServicioParcialConstruccionSinOpcionalesVacios()
        Dim ns As XNamespace = "http://www.sat.gob.mx/servicioparcialconstruccion"
        ' Only the street, postal code and state are filled in; the other address arguments are
        ' empty and must not appear as attributes.
        Dim r = Raiz(New ComplSPC().SPC_CreaXML("Reforma", "", "", "", "06600", "", "", "", "09", "LIC-1", Ruta("spc.xml")), ns.NamespaceName, "parcialesconstruccion")

        Assert.Equal({"1.0", "LIC-1"}, {r.@Version, r.@NumPerLicoAut})
        Dim inmueble = r.Element(ns + "Inmueble")
        ' Attribute names are sorted before comparing, so the check covers exactly which
        ' attributes exist, in any order.
        Assert.Equal({"Calle", "CodigoPostal", "Estado"}, inmueble.Attributes().Select(Function(a) a.Name.LocalName).OrderBy(Function(n) n))
        Assert.Equal({"Reforma", "06600", "09"}, {inmueble.@Calle, inmueble.@CodigoPostal, inmueble.@Estado})
    End Sub
End Class
