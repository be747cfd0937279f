' Builds, signs and validates CFDI 3.3 invoice XML files from in-memory objects, and reads result
' fields back from an existing XML file. Callers first assemble Comprobante, Emisor, Receptor and
' Conceptos objects, plus optional CfdiRelacionados and Complementos; their constructors and
' Agregar methods check each field as it is stored. CrearXML checks the certificate and key paths
' and passes everything to ValidarDatos. ValidarDatos cross-checks totals, gathers every concept
' tax into a DataTable, calls CFDiaXML to write and seal the file, and then runs ValidarCFDI on
' the result. Optional numbers use -1 and optional text an empty string to mean absent, and the
' writer tests those exact values to decide which attributes to omit.
Imports System.Threading
Imports System.Globalization
Imports System.Xml
Imports System.IO


''' <summary>
''' Outer class whose nested classes carry the invoice data. It declares no fields of its own, so
''' one instance can write several files in turn; each call works only from its arguments and the
''' files it is given.
''' </summary>
Public Class CFDI
    ''' <summary>
    ''' Public entry point for writing a sealed file. Here it only checks the certificate and key
    ''' paths and that a password was given; field rules and totals are left to ValidarDatos. It
    ''' returns True only when every later step completes, and any failure arrives as an
    ''' ArgumentException rather than a False result. An existing file at ArchivoXML is overwritten,
    ''' because CFDiaXML writes to it with XmlDocument.Save.
    ''' </summary>
    Public Function CrearXML(ArchivoXML As String, Certificado As String, LlavePrivadaKey As String, PasswordLlavePrivadaKey As String, _
                         Comprobante As evvizo.xml.CFDI.Comprobante, Emisor As evvizo.xml.CFDI.Emisor, Receptor As evvizo.xml.CFDI.Receptor, Conceptos As evvizo.xml.CFDI.Conceptos, _
                         Optional CfdiRelacionados As evvizo.xml.CFDI.CfdiRelacionados = Nothing, _
                         Optional Complementos As evvizo.xml.CFDI.Complementos = Nothing, _
                         Optional CrearCadenaOnLine As Boolean = False) As Boolean

        ' The trimmed, lower-cased copies are used only by the checks below; the original
        ' Certificado and LlavePrivadaKey strings are what get passed on to ValidarDatos and, from
        ' there, to SerieCert, CertBase64 and FuncSello.
        Dim sCert As String = Certificado.Trim().ToLower()
        Dim sLlaves As String = LlavePrivadaKey.Trim().ToLower()


        'Verificación Certificados
        If sCert.EndsWith("cer") = False Then
            Throw New System.ArgumentException("Error (CFDI): El certificado debe contener una extensión *.cer")
        End If

        ' Existence is tested on the lower-cased path, not the caller's spelling, so the caller's
        ' spelling only matters later when the original string is used.
        If System.IO.File.Exists(sCert) = False Then
            Throw New System.ArgumentException("Error (CFDI): La ruta del certificado no existe")
        End If

        'Verificación Llaves
        If sLlaves.EndsWith("key") = False Then
            Throw New System.ArgumentException("Error (CFDI): La llave privada debe contener una extensión *.key")
        End If

        If System.IO.File.Exists(sLlaves) = False Then
            Throw New System.ArgumentException("Error (CFDI): La ruta de la llave privada no existe")
        End If

        ' Only emptiness is checked here. The password is next used by FuncSello inside CFDiaXML,
        ' which runs after the file has already been saved once with an empty Sello, so if
        ' FuncSello throws, that unsealed file is left on disk.
        If PasswordLlavePrivadaKey.Length <= 0 Then
            Throw New System.ArgumentException("Error (CFDI): La contraseña de la llave privada no ha sido establecida")
        End If


        ' ValidarDatos validates, builds the tax table, writes and seals the file and then
        ' validates it, so once this call returns nothing remains for CrearXML but to report
        ' success.
        ValidarDatos(ArchivoXML, Certificado, LlavePrivadaKey, PasswordLlavePrivadaKey, Comprobante, CfdiRelacionados, Emisor, Receptor, Conceptos, Complementos, CrearCadenaOnLine)

        Return True
    End Function

    ''' <summary>
    ''' Reads an existing XML file into a resCFDI structure. The extension and existence checks
    ''' mirror CrearXML, and the same trimmed, lower-cased path is passed to
    ''' FuncionLecturaXMLResCFDI, which produces the returned structure.
    ''' </summary>
    Public Function ResultadosCFDI(ArchivoXML As String) As evvizo.xml.CFDI.resCFDI

        'Verificación Archivo XML
        If ArchivoXML.Trim().ToLower().EndsWith("xml") = False Then
            Throw New System.ArgumentException("Error (CFDI): El archivo de lectura debe contener una extensión *.xml")
        End If

        If System.IO.File.Exists(ArchivoXML.Trim().ToLower()) = False Then
            Throw New System.ArgumentException("Error (CFDI): La ruta del archivo de lectura no existe")
        End If

        Return FuncionLecturaXMLResCFDI(ArchivoXML.Trim().ToLower())
    End Function

    ''' <summary>
    ''' Writes the XML document from objects ValidarDatos has already checked, then seals it.
    ''' Impuestos must be the DataTable that ValidarDatos builds, with text columns impuesto, tipo,
    ''' importe, tasa and factor and tipo values TRASLADO or RETENCION; the document-level tax node
    ''' is built only from it, while concept-level taxes are read from the Conceptos objects. The
    ''' file is saved twice: first with an empty Sello so CrearCadenaXSLT can read it by path, then
    ''' again once the seal is filled in. Every exception is rethrown as an ArgumentException.
    ''' </summary>
    Private Sub CFDiaXML(ArchivoXML As String, Certificado As String, LlavePrivada As String, Password As String, _
                         Comprobante As CFDI.Comprobante, CfdiRelacionados As CFDI.CfdiRelacionados, Emisor As CFDI.Emisor, _
                         Receptor As CFDI.Receptor, Conceptos As CFDI.Conceptos, Complementos As CFDI.Complementos, Impuestos As DataTable, _
                         Online As Boolean)

        Try
            ' Set before any formatting so that FormatNumber and Format produce es-MX text, whose
            ' decimal separator is a period. The culture is not restored, so it stays in effect on
            ' the calling thread after this method returns.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")

            Dim fileXML As New XmlDocument()

            ' The declaration is appended before anything else so that it precedes the root
            ' element in the saved file; the root itself is only appended at the very end.
            Dim xmlDec As System.Xml.XmlDeclaration = fileXML.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
            fileXML.AppendChild(xmlDec)


            ' The root element lives in the cfdi namespace. All its attributes and children are
            ' attached while it is still detached, and it joins the document only after every node
            ' has been built.
            Dim Node_Comprobante As XmlElement = fileXML.CreateElement("cfdi", "Comprobante", "http://www.sat.gob.mx/cfd/3")

            ' Namespace declarations are added as ordinary attributes so they appear on the root
            ' exactly as written, next to the xsi declaration that the schemaLocation attribute
            ' below depends on.
            Dim at_comprobante As XmlAttribute = fileXML.CreateAttribute("xmlns:cfdi")
            at_comprobante.Value = "http://www.sat.gob.mx/cfd/3"
            Node_Comprobante.Attributes.Append(at_comprobante)

            Dim at_xsi As XmlAttribute = fileXML.CreateAttribute("xmlns:xsi")
            at_xsi.Value = "http://www.w3.org/2001/XMLSchema-instance"
            Node_Comprobante.Attributes.Append(at_xsi)


            ' schemaLocation is assembled as a space-separated list of namespace and schema pairs;
            ' the complement switch and the iedu scan below each append their own pair before the
            ' attribute is finally written.
            Dim xsiSchemaLocation As String = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"


            ' The complement code chooses which extra namespace is declared on the root; the
            ' complement element itself is written near the end, after the document-level
            ' Impuestos node. These codes must stay in step with the second Select Case at the end
            ' and with the values AgregarComplemento assigns.
            If IsNothing(Complementos) = False Then

                Select Case Complementos.IsType()

                    Case 0  'COMPLEMENTO DONATARIAS

                        xsiSchemaLocation &= " http://www.sat.gob.mx/donat http://www.sat.gob.mx/sitio_internet/cfd/donat/donat11.xsd"

                        Dim at_donat As XmlAttribute = fileXML.CreateAttribute("xmlns:donat")
                        at_donat.Value = "http://www.sat.gob.mx/donat"
                        Node_Comprobante.Attributes.Append(at_donat)

                    Case 1  'COMPLEMENTO DIVISAS

                        xsiSchemaLocation &= " http://www.sat.gob.mx/divisas http://www.sat.gob.mx/sitio_internet/cfd/divisas/divisas.xsd"

                        Dim at_divisas As XmlAttribute = fileXML.CreateAttribute("xmlns:divisas")
                        at_divisas.Value = "http://www.sat.gob.mx/divisas"
                        Node_Comprobante.Attributes.Append(at_divisas)

                    Case 2  'COMPLEMENTO IMPUESTOS LOCALES

                        xsiSchemaLocation &= " http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd"

                        Dim at_impLocal As XmlAttribute = fileXML.CreateAttribute("xmlns:implocal")
                        at_impLocal.Value = "http://www.sat.gob.mx/implocal"
                        Node_Comprobante.Attributes.Append(at_impLocal)

                    Case 3  'COMPLEMENTO INE

                        xsiSchemaLocation &= " http://www.sat.gob.mx/ine http://www.sat.gob.mx/sitio_internet/cfd/ine/INE11.xsd"

                        Dim at_ine As XmlAttribute = fileXML.CreateAttribute("xmlns:ine")
                        at_ine.Value = "http://www.sat.gob.mx/ine"
                        Node_Comprobante.Attributes.Append(at_ine)

                End Select
            End If


            'COMPLEMENTO INSTITUCIONES EDUCATIVAS
            For itemConcepto As Integer = 0 To Conceptos.Count() - 1
                ' Only whether at least one concept carries an educational-institution complement
                ' matters here. Exit For after the first match keeps the iedu pair from being
                ' appended to schemaLocation once per such concept.
                With Conceptos.Read(itemConcepto)
                    If IsNothing(.vInstitucionEducativa) = False Then
                        xsiSchemaLocation &= " http://www.sat.gob.mx/iedu http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd"

                        Dim at_iedu As XmlAttribute = fileXML.CreateAttribute("xmlns:iedu")
                        at_iedu.Value = "http://www.sat.gob.mx/iedu"
                        Node_Comprobante.Attributes.Append(at_iedu)

                        Exit For
                    End If
                End With
            Next


            ' Created with the xsi prefix and namespace so it serializes as xsi:schemaLocation; by
            ' this point the string holds the base pair plus any complement and iedu pairs.
            Dim at_xsischemaLocation As XmlAttribute = fileXML.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
            at_xsischemaLocation.Value = xsiSchemaLocation
            Node_Comprobante.Attributes.Append(at_xsischemaLocation)

            ' Version is fixed. The root attributes appear in the saved file in the order their
            ' Append calls run, so moving these blocks changes the attribute order of the output.
            Dim at_version As XmlAttribute = fileXML.CreateAttribute("Version")
            at_version.Value = "3.3"
            Node_Comprobante.Attributes.Append(at_version)

            ' Serie and Folio are written only when non-empty; the Comprobante constructor leaves
            ' them as empty strings when they are not supplied or are blank.
            If Comprobante.Serie.Length > 0 Then
                Dim at_serie As XmlAttribute = fileXML.CreateAttribute("Serie")
                at_serie.Value = Comprobante.Serie
                Node_Comprobante.Attributes.Append(at_serie)
            End If

            If Comprobante.Folio.Length > 0 Then
                Dim at_folio As XmlAttribute = fileXML.CreateAttribute("Folio")
                at_folio.Value = Comprobante.Folio
                Node_Comprobante.Attributes.Append(at_folio)
            End If

            Dim at_fecha As XmlAttribute = fileXML.CreateAttribute("Fecha")
            ' The pattern gives a local date and time to the second with a literal T between them
            ' and no time-zone part.
            at_fecha.Value = Format(CDate(Comprobante.Fecha), "yyyy-MM-ddTHH:mm:ss")
            Node_Comprobante.Attributes.Append(at_fecha)

            ' Sello is appended empty so that it exists when the document is saved the first time;
            ' after CrearCadenaXSLT and FuncSello run, it is looked up by name on the root and its
            ' value replaced, which depends on this attribute already being there.
            Dim at_sello As XmlAttribute = fileXML.CreateAttribute("Sello")
            at_sello.Value = ""
            Node_Comprobante.Attributes.Append(at_sello)

            If Comprobante.FormaPago.Length > 0 Then
                Dim at_formaPago As XmlAttribute = fileXML.CreateAttribute("FormaPago")
                at_formaPago.Value = Comprobante.FormaPago
                Node_Comprobante.Attributes.Append(at_formaPago)
            End If

            Dim at_noCertificado As XmlAttribute = fileXML.CreateAttribute("NoCertificado")
            ' NoCertificado and Certificado are the values SerieCert and CertBase64 return for the
            ' certificate path that CrearXML checked exists.
            at_noCertificado.Value = SerieCert(Certificado)
            Node_Comprobante.Attributes.Append(at_noCertificado)

            Dim at_certificado As XmlAttribute = fileXML.CreateAttribute("Certificado")
            at_certificado.Value = CertBase64(Certificado)
            Node_Comprobante.Attributes.Append(at_certificado)

            If Comprobante.CondicionesDePago.Length > 0 Then
                Dim at_condPago As XmlAttribute = fileXML.CreateAttribute("CondicionesDePago")
                at_condPago.Value = Comprobante.CondicionesDePago
                Node_Comprobante.Attributes.Append(at_condPago)
            End If

            Dim at_subtotal As XmlAttribute = fileXML.CreateAttribute("SubTotal")
            ' FormatNumber with two decimals and GroupDigits set to False gives plain amounts with
            ' no thousands separator, e.g. 1234.5 becomes "1234.50".
            at_subtotal.Value = FormatNumber(Comprobante.SubTotal, 2, , , TriState.False)
            Node_Comprobante.Attributes.Append(at_subtotal)

            ' Descuento uses -1 to mean absent, so a discount of zero is still written as "0.00".
            ' ValidarDatos has already required the -1 marker for Traslado documents.
            If Comprobante.Descuento >= 0 Then
                Dim at_descuento As XmlAttribute = fileXML.CreateAttribute("Descuento")
                at_descuento.Value = FormatNumber(Comprobante.Descuento, 2, , , TriState.False)
                Node_Comprobante.Attributes.Append(at_descuento)
            End If

            ' The constructor rejects an empty Moneda, so for any Comprobante built through it
            ' this attribute is always written.
            If Comprobante.Moneda.Length >= 1 Then
                Dim at_moneda As XmlAttribute = fileXML.CreateAttribute("Moneda")
                at_moneda.Value = Comprobante.Moneda
                Node_Comprobante.Attributes.Append(at_moneda)
            End If

            ' -1 means no exchange rate. ValidarDatos requires the -1 marker for MXN and XXX and a
            ' positive rate for every other currency.
            If Comprobante.TipoCambio > -1 Then
                Dim at_tipodecambio As XmlAttribute = fileXML.CreateAttribute("TipoCambio")
                ' Written with the 6 decimals the constructor allows: 18.756321 stays "18.756321".
                at_tipodecambio.Value = FormatNumber(Comprobante.TipoCambio, 6, , , TriState.False)
                Node_Comprobante.Attributes.Append(at_tipodecambio)
            End If

            Dim at_total As XmlAttribute = fileXML.CreateAttribute("Total")
            at_total.Value = FormatNumber(Comprobante.Total, 2, , , TriState.False)
            Node_Comprobante.Attributes.Append(at_total)

            Dim at_tipoComprobante As XmlAttribute = fileXML.CreateAttribute("TipoDeComprobante")
            ' The enum maps to the one-letter codes I, E and T. Any other value would leave the
            ' attribute empty, but the Comprobante constructor only accepts these three.
            Select Case Comprobante.TipoDeComprobante
                Case CFDI.Comprobante.opTipoDeComprobante.Ingreso
                    at_tipoComprobante.Value = "I"

                Case CFDI.Comprobante.opTipoDeComprobante.Egreso
                    at_tipoComprobante.Value = "E"

                Case CFDI.Comprobante.opTipoDeComprobante.Traslado
                    at_tipoComprobante.Value = "T"
            End Select
            Node_Comprobante.Attributes.Append(at_tipoComprobante)

            ' MetodoPago defaults to -1; when set, its enum name (PUE or PPD) is written directly
            ' through ToString.
            If Comprobante.MetodoPago > -1 Then
                Dim at_metodoPago As XmlAttribute = fileXML.CreateAttribute("MetodoPago")
                at_metodoPago.Value = Comprobante.MetodoPago.ToString()
                Node_Comprobante.Attributes.Append(at_metodoPago)
            End If

            ' Always written; the Comprobante constructor guarantees a five-character numeric
            ' value.
            Dim at_lugarexpedicion As XmlAttribute = fileXML.CreateAttribute("LugarExpedicion")
            at_lugarexpedicion.Value = Comprobante.LugarExpedicion
            Node_Comprobante.Attributes.Append(at_lugarexpedicion)

            If Comprobante.Confirmacion.Length > 0 Then
                Dim at_confirmacion As XmlAttribute = fileXML.CreateAttribute("Confirmacion")
                at_confirmacion.Value = Comprobante.Confirmacion
                Node_Comprobante.Attributes.Append(at_confirmacion)
            End If


            '<cfdi:CfdiRelacionados TipoRelacion="">
            '   <cfdi:CfdiRelacionado UUID=""/>
            '</cfdi:CfdiRelacionados>
            If IsNothing(CfdiRelacionados) = False Then
                ' CfdiRelacionados is placed as the first child, ahead of Emisor. ValidarDatos
                ' guarantees that when this object is passed it holds at least one UUID, and that
                ' it is passed for every Egreso.
                Dim Node_CfdiRelacionados As XmlElement = fileXML.CreateElement("cfdi", "CfdiRelacionados", "http://www.sat.gob.mx/cfd/3")

                Dim at_tiporelacion As XmlAttribute = fileXML.CreateAttribute("TipoRelacion")
                at_tiporelacion.Value = CfdiRelacionados.TipoRelacion
                Node_CfdiRelacionados.Attributes.Append(at_tiporelacion)

                For iCfdiRel = 0 To CfdiRelacionados.Count() - 1

                    Dim Node_CfdiRelacionado As XmlElement = fileXML.CreateElement("cfdi", "CfdiRelacionado", "http://www.sat.gob.mx/cfd/3")

                    Dim at_uuid As XmlAttribute = fileXML.CreateAttribute("UUID")
                    at_uuid.Value = CfdiRelacionados.Value(iCfdiRel).ToUpper()
                    Node_CfdiRelacionado.Attributes.Append(at_uuid)

                    Node_CfdiRelacionados.AppendChild(Node_CfdiRelacionado)
                Next

                Node_Comprobante.AppendChild(Node_CfdiRelacionados)
            End If

            ' Emisor, Receptor and Conceptos follow in that fixed order. Rfc and RegimenFiscal are
            ' always written, Nombre only when non-empty.
            Dim Node_Emisor As XmlElement = fileXML.CreateElement("cfdi", "Emisor", "http://www.sat.gob.mx/cfd/3")

            Dim at_rfc_emisor As XmlAttribute = fileXML.CreateAttribute("Rfc")
            at_rfc_emisor.Value = Emisor.Rfc
            Node_Emisor.Attributes.Append(at_rfc_emisor)

            If Emisor.Nombre.Length > 0 Then
                Dim at_nombre_emisor As XmlAttribute = fileXML.CreateAttribute("Nombre")
                at_nombre_emisor.Value = Emisor.Nombre
                Node_Emisor.Attributes.Append(at_nombre_emisor)
            End If

            Dim at_regimefiscal_emisor As XmlAttribute = fileXML.CreateAttribute("RegimenFiscal")
            at_regimefiscal_emisor.Value = Emisor.RegimenFiscal
            Node_Emisor.Attributes.Append(at_regimefiscal_emisor)

            Node_Comprobante.AppendChild(Node_Emisor)


            Dim Node_Receptor As XmlElement = fileXML.CreateElement("cfdi", "Receptor", "http://www.sat.gob.mx/cfd/3")

            Dim at_rfc_receptor As XmlAttribute = fileXML.CreateAttribute("Rfc")
            at_rfc_receptor.Value = Receptor.Rfc
            Node_Receptor.Attributes.Append(at_rfc_receptor)

            If Receptor.Nombre.Length > 0 Then
                Dim at_nombre_receptor As XmlAttribute = fileXML.CreateAttribute("Nombre")
                at_nombre_receptor.Value = Receptor.Nombre
                Node_Receptor.Attributes.Append(at_nombre_receptor)
            End If

            ' These two are written only when non-empty. ValidarDatos allows them only for the
            ' generic foreign RFC XEXX010101000 and requires both for it.
            If Receptor.ResidenciaFiscal.Length > 0 Then
                Dim at_residenciafiscal As XmlAttribute = fileXML.CreateAttribute("ResidenciaFiscal")
                at_residenciafiscal.Value = Receptor.ResidenciaFiscal
                Node_Receptor.Attributes.Append(at_residenciafiscal)
            End If

            If Receptor.NumRegIdTrib.Length > 0 Then
                Dim at_numregidtrib As XmlAttribute = fileXML.CreateAttribute("NumRegIdTrib")
                at_numregidtrib.Value = Receptor.NumRegIdTrib
                Node_Receptor.Attributes.Append(at_numregidtrib)
            End If

            Dim at_UsoCFDI As XmlAttribute = fileXML.CreateAttribute("UsoCFDI")
            at_UsoCFDI.Value = Receptor.UsoCFDI
            Node_Receptor.Attributes.Append(at_UsoCFDI)

            Node_Comprobante.AppendChild(Node_Receptor)


            ' One Concepto element per stored concept, in the order they were added; ValidarDatos
            ' has already refused an empty list.
            Dim Node_Conceptos As XmlElement = fileXML.CreateElement("cfdi", "Conceptos", "http://www.sat.gob.mx/cfd/3")

            For itemConcepto As Integer = 0 To Conceptos.Count() - 1
                ' Read returns a copy of the stored resConcepto structure, but vImpuestos and the
                ' other node fields inside it are class references to the same objects the caller
                ' created.
                With Conceptos.Read(itemConcepto)
                    Dim Node_Concepto As XmlElement = fileXML.CreateElement("cfdi", "Concepto", "http://www.sat.gob.mx/cfd/3")

                    Dim at_cprodservc As XmlAttribute = fileXML.CreateAttribute("ClaveProdServ")
                    at_cprodservc.Value = .ClaveProdServ
                    Node_Concepto.Attributes.Append(at_cprodservc)

                    If .NoIdentificacion.Length > 0 Then
                        Dim at_noIdentificacion_concepto As XmlAttribute = fileXML.CreateAttribute("NoIdentificacion")
                        at_noIdentificacion_concepto.Value = .NoIdentificacion
                        Node_Concepto.Attributes.Append(at_noIdentificacion_concepto)
                    End If

                    Dim at_cantidad As XmlAttribute = fileXML.CreateAttribute("Cantidad")
                    ' Cantidad is a Double assigned straight to the attribute text, so it is
                    ' converted with the current culture's default form rather than a fixed number
                    ' of decimals: 2.5 becomes "2.5", not "2.500000".
                    at_cantidad.Value = .Cantidad
                    Node_Concepto.Attributes.Append(at_cantidad)

                    Dim at_cunidad As XmlAttribute = fileXML.CreateAttribute("ClaveUnidad")
                    at_cunidad.Value = .ClaveUnidad
                    Node_Concepto.Attributes.Append(at_cunidad)

                    If .Unidad.Length > 0 Then
                        Dim at_unidad_concepto As XmlAttribute = fileXML.CreateAttribute("Unidad")
                        at_unidad_concepto.Value = .Unidad
                        Node_Concepto.Attributes.Append(at_unidad_concepto)
                    End If

                    Dim at_descripcion_concepto As XmlAttribute = fileXML.CreateAttribute("Descripcion")
                    at_descripcion_concepto.Value = .Descripcion
                    Node_Concepto.Attributes.Append(at_descripcion_concepto)

                    Dim at_unitario_concepto As XmlAttribute = fileXML.CreateAttribute("ValorUnitario")
                    ' ValorUnitario, Importe and the concept Descuento are turned into text by
                    ' ValidarDecimales rather than FormatNumber, so their exact form is whatever
                    ' that helper returns.
                    at_unitario_concepto.Value = ValidarDecimales(.ValorUnitario)
                    Node_Concepto.Attributes.Append(at_unitario_concepto)

                    Dim at_importe_concepto As XmlAttribute = fileXML.CreateAttribute("Importe")
                    at_importe_concepto.Value = ValidarDecimales(.Importe)
                    Node_Concepto.Attributes.Append(at_importe_concepto)

                    ' The concept Descuento follows the same -1 convention as the document field;
                    ' ValidarDatos sums only the values above -1.
                    If .Descuento > -1 Then
                        Dim at_descuento_concepto As XmlAttribute = fileXML.CreateAttribute("Descuento")
                        at_descuento_concepto.Value = ValidarDecimales(.Descuento)
                        Node_Concepto.Attributes.Append(at_descuento_concepto)
                    End If


                    If IsNothing(.vImpuestos) = False Then
                        With .vImpuestos
                            ' A concept Impuestos node is written only when the concept has at
                            ' least one traslado or retención, so an empty Impuestos object yields
                            ' no element at all.
                            If .Count() > 0 Or .CountAt() > 0 Then
                                Dim Node_Impuestos As XmlElement = fileXML.CreateElement("cfdi", "Impuestos", "http://www.sat.gob.mx/cfd/3")

                                ' Inside a concept, Traslados is written before Retenciones, the
                                ' reverse of the document-level Impuestos node further down; keep
                                ' each order as it is.
                                If .CountAt() > 0 Then

                                    Dim Node_Traslado As XmlElement = fileXML.CreateElement("cfdi", "Traslados", "http://www.sat.gob.mx/cfd/3")

                                    For itrasladado = 0 To .CountAt() - 1
                                        With .ValueAt(itrasladado)

                                            Dim Node_Ntraslado As XmlElement = fileXML.CreateElement("cfdi", "Traslado", "http://www.sat.gob.mx/cfd/3")

                                            Dim at_baseNT As XmlAttribute = fileXML.CreateAttribute("Base")
                                            ' Base is formatted to six decimals and then converted
                                            ' back to Double before being assigned as text, so
                                            ' trailing zeros are lost: 1000.5 becomes
                                            ' "1000.500000", then 1000.5, then "1000.5".
                                            at_baseNT.Value = CDbl(FormatNumber(.Base, 6, , , TriState.False))
                                            Node_Ntraslado.Attributes.Append(at_baseNT)

                                            Dim at_impuestoNT As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                            at_impuestoNT.Value = .Impuesto
                                            Node_Ntraslado.Attributes.Append(at_impuestoNT)

                                            Dim at_tfactor As XmlAttribute = fileXML.CreateAttribute("TipoFactor")
                                            at_tfactor.Value = .TipoFactor
                                            Node_Ntraslado.Attributes.Append(at_tfactor)

                                            ' TasaOCuota is written only when it was supplied (not
                                            ' -1), with six decimals for Tasa, e.g. 0.16 becomes
                                            ' "0.160000", and two for Cuota. ValidarDatos requires
                                            ' both TasaOCuota and Importe to be -1 for an Exento
                                            ' traslado, so both attributes are omitted for it.
                                            If .TasaOCuota > -1 Then
                                                Dim at_tasa As XmlAttribute = fileXML.CreateAttribute("TasaOCuota")

                                                If .TipoFactor.Trim().ToLower() = "tasa" Then
                                                    at_tasa.Value = FormatNumber(.TasaOCuota, 6, , , TriState.False)
                                                    Node_Ntraslado.Attributes.Append(at_tasa)
                                                ElseIf .TipoFactor.Trim().ToLower() = "cuota" Then
                                                    at_tasa.Value = FormatNumber(.TasaOCuota, 2, , , TriState.False)
                                                    Node_Ntraslado.Attributes.Append(at_tasa)
                                                End If
                                            End If

                                            ' Importe is written only for Tasa and Cuota; an
                                            ' Exento traslado still carries -1 here and fails both
                                            ' tests.
                                            If .Importe > -1 Then
                                                If .TipoFactor.Trim().ToLower() = "tasa" Or .TipoFactor.Trim().ToLower() = "cuota" Then
                                                    Dim at_importeNT As XmlAttribute = fileXML.CreateAttribute("Importe")
                                                    at_importeNT.Value = FormatNumber(.Importe, 2, , , TriState.False)
                                                    Node_Ntraslado.Attributes.Append(at_importeNT)
                                                End If
                                            End If

                                            Node_Traslado.AppendChild(Node_Ntraslado)
                                        End With
                                    Next

                                    Node_Impuestos.AppendChild(Node_Traslado)
                                End If

                                ' Retenciones always carry TasaOCuota and Importe, because
                                ' AgregarRetencion requires every argument and ValidarDatos
                                ' refuses Exento retenciones before this point.
                                If .Count() > 0 Then
                                    Dim Node_Retenciones As XmlElement = fileXML.CreateElement("cfdi", "Retenciones", "http://www.sat.gob.mx/cfd/3")

                                    For iretenido = 0 To .Count() - 1
                                        With .Value(iretenido)
                                            Dim Node_Nretencion As XmlElement = fileXML.CreateElement("cfdi", "Retencion", "http://www.sat.gob.mx/cfd/3")

                                            Dim at_baseN As XmlAttribute = fileXML.CreateAttribute("Base")
                                            at_baseN.Value = CDbl(FormatNumber(.Base, 6, , , TriState.False))
                                            Node_Nretencion.Attributes.Append(at_baseN)

                                            Dim at_impuestoN As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                            at_impuestoN.Value = .Impuesto
                                            Node_Nretencion.Attributes.Append(at_impuestoN)

                                            Dim at_tfactor As XmlAttribute = fileXML.CreateAttribute("TipoFactor")
                                            at_tfactor.Value = .TipoFactor
                                            Node_Nretencion.Attributes.Append(at_tfactor)

                                            ' The attribute is appended even when TipoFactor is
                                            ' neither Tasa nor Cuota, in which case it would stay
                                            ' empty; the Exento rejection in ValidarDatos means
                                            ' only Tasa or Cuota reach this branch.
                                            Dim at_tasa As XmlAttribute = fileXML.CreateAttribute("TasaOCuota")
                                            If .TipoFactor.Trim().ToLower() = "tasa" Then
                                                at_tasa.Value = FormatNumber(.TasaOCuota, 6, , , TriState.False)
                                            ElseIf .TipoFactor.Trim().ToLower() = "cuota" Then
                                                at_tasa.Value = FormatNumber(.TasaOCuota, 2, , , TriState.False)
                                            End If
                                            Node_Nretencion.Attributes.Append(at_tasa)

                                            Dim at_importeN As XmlAttribute = fileXML.CreateAttribute("Importe")
                                            at_importeN.Value = FormatNumber(.Importe, 2, , , TriState.False)
                                            Node_Nretencion.Attributes.Append(at_importeN)

                                            Node_Retenciones.AppendChild(Node_Nretencion)
                                        End With
                                    Next

                                    Node_Impuestos.AppendChild(Node_Retenciones)
                                End If

                                Node_Concepto.AppendChild(Node_Impuestos)
                            End If
                        End With
                    End If


                    ' Each customs number becomes its own InformacionAduanera element directly
                    ' under the Concepto, in insertion order. ValidarDatos forbids these when the
                    ' complement code is 4.
                    If IsNothing(.vInformacionAduanera) = False Then
                        With .vInformacionAduanera
                            For ipedimento = 0 To .Count() - 1
                                Dim Node_Pedimento As XmlElement = fileXML.CreateElement("cfdi", "InformacionAduanera", "http://www.sat.gob.mx/cfd/3")

                                Dim at_pedimento As XmlAttribute = fileXML.CreateAttribute("NumeroPedimento")
                                at_pedimento.Value = .NumeroPedimento(ipedimento)
                                Node_Pedimento.Attributes.Append(at_pedimento)

                                Node_Concepto.AppendChild(Node_Pedimento)
                            Next
                        End With
                    End If


                    ' At most one CuentaPredial per concept, since the concept stores a single
                    ' object.
                    If IsNothing(.vCuentaPredial) = False Then
                        With .vCuentaPredial
                            Dim Node_predial As XmlElement = fileXML.CreateElement("cfdi", "CuentaPredial", "http://www.sat.gob.mx/cfd/3")
                            Dim at_numero As XmlAttribute = fileXML.CreateAttribute("Numero")

                            at_numero.Value = .Numero

                            Node_predial.Attributes.Append(at_numero)

                            Node_Concepto.AppendChild(Node_predial)
                        End With
                    End If


                    If IsNothing(.vInstitucionEducativa) = False Then
                        With .vInstitucionEducativa
                            ' The iedu data is wrapped in a ComplementoConcepto element inside the
                            ' Concepto, and its prefix is declared again on instEducativas in
                            ' addition to the root declaration added earlier.
                            Dim Node_ComplementoConcepto As XmlElement = fileXML.CreateElement("cfdi", "ComplementoConcepto", "http://www.sat.gob.mx/cfd/3")
                            Dim Node_Instituciones As XmlElement = fileXML.CreateElement("iedu", "instEducativas", "http://www.sat.gob.mx/iedu")
                            Dim at_xmlns_iedu As XmlAttribute = fileXML.CreateAttribute("xmlns:iedu")

                            at_xmlns_iedu.Value = "http://www.sat.gob.mx/iedu"
                            Node_Instituciones.Attributes.Append(at_xmlns_iedu)

                            Dim at_version_iedu As XmlAttribute = fileXML.CreateAttribute("version")
                            at_version_iedu.Value = .version
                            Node_Instituciones.Attributes.Append(at_version_iedu)

                            Dim at_nombreAlumno As XmlAttribute = fileXML.CreateAttribute("nombreAlumno")
                            at_nombreAlumno.Value = .nombreAlumno
                            Node_Instituciones.Attributes.Append(at_nombreAlumno)

                            Dim at_curp As XmlAttribute = fileXML.CreateAttribute("CURP")
                            at_curp.Value = .CURP
                            Node_Instituciones.Attributes.Append(at_curp)

                            Dim at_niveleducativo As XmlAttribute = fileXML.CreateAttribute("nivelEducativo")
                            at_niveleducativo.Value = .nivelEducativo
                            Node_Instituciones.Attributes.Append(at_niveleducativo)

                            Dim at_aurRVOE As XmlAttribute = fileXML.CreateAttribute("autRVOE")
                            at_aurRVOE.Value = .autRVOE
                            Node_Instituciones.Attributes.Append(at_aurRVOE)

                            ' rfcPago is written only when it is not an empty string.
                            If .rfcPago <> "" Then
                                Dim at_rfcpago As XmlAttribute = fileXML.CreateAttribute("rfcPago")
                                at_rfcpago.Value = .rfcPago
                                Node_Instituciones.Attributes.Append(at_rfcpago)
                            End If

                            Node_ComplementoConcepto.AppendChild(Node_Instituciones)

                            Node_Concepto.AppendChild(Node_ComplementoConcepto)
                        End With
                    End If

                    Node_Conceptos.AppendChild(Node_Concepto)
                End With
            Next

            Node_Comprobante.AppendChild(Node_Conceptos)

            ' Document-level totals come from the DataTable, not from re-reading the concepts.
            ' ValidarDatos adds a row for every traslado and retención of every concept, so a
            ' document whose concepts have no taxes skips this whole Impuestos node.
            If Impuestos.Rows.Count > 0 Then
                Dim Node_Impuestos As XmlElement = fileXML.CreateElement("cfdi", "Impuestos", "http://www.sat.gob.mx/cfd/3")

                Dim tr_suma As Double = 0      'Almacena el valor total del nodo de trasladados bajo la sumatoria de sus subnodos importe
                Dim re_suma As Double = 0      'Almacena el valor total del nodo de retenidos bajo la sumatoria de sus subnodos importe
                Dim tr_itemfrow As Integer = 0
                Dim re_itemfrow As Integer = 0
                ' Stays True only while every traslado row has factor Exento; in that case neither
                ' TotalImpuestosTrasladados nor the Traslados element is written.
                Dim tr_liberado As Boolean = True

                Dim imp_Traslados As DataView = New DataView(Impuestos)
                ' The filter text must match the exact tipo values ValidarDatos stores, TRASLADO
                ' and RETENCION.
                imp_Traslados.RowFilter() = "tipo = 'TRASLADO'"
                tr_itemfrow = imp_Traslados.Count()

                For itraslado = 0 To imp_Traslados.Count() - 1
                    ' Exento traslados carry importe -1, so the >= 0 test keeps them out of the
                    ' total. The column holds text, so the comparison and the addition rely on
                    ' late-bound conversion under es-MX. Example: rows 160, 8 and an Exento -1
                    ' give tr_suma 168.
                    If imp_Traslados(itraslado)("importe") >= 0 Then
                        tr_suma = tr_suma + imp_Traslados(itraslado)("importe")
                    End If

                    ' One non-Exento traslado is enough to require the Traslados group; the factor
                    ' text is compared in lower case, so "Exento" as stored by AgregarTraslado
                    ' matches.
                    If imp_Traslados(itraslado)("factor").ToString().ToLower() <> "exento" Then
                        tr_liberado = False
                    End If
                Next

                Dim imp_Retenciones As DataView = New DataView(Impuestos)
                imp_Retenciones.RowFilter() = "tipo = 'RETENCION'"
                ' re_itemfrow counts the retention rows; with none, the whole Retenciones block
                ' below is skipped even though re_suma is 0.
                re_itemfrow = imp_Retenciones.Count()

                For iretenido = 0 To imp_Retenciones.Count() - 1
                    If imp_Retenciones(iretenido)("importe") >= 0 Then
                        re_suma = re_suma + imp_Retenciones(iretenido)("importe")
                    End If
                Next
                

                '»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»
                ' Retenciones »»»»» Retencion
                '»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»
                If re_suma >= 0 And re_itemfrow > 0 Then    'Es necesarios que el total del nodo de retenidos sea mayor o igual a 0 y que en la tabla hayan registros para procesar
                    Dim at_total_re As XmlAttribute = fileXML.CreateAttribute("TotalImpuestosRetenidos")
                    ' TotalImpuestosRetenidos is appended before TotalImpuestosTrasladados, and
                    ' the Retenciones element before Traslados; keep both orders when editing.
                    at_total_re.Value = FormatNumber(re_suma, 2, , , TriState.False)
                    Node_Impuestos.Attributes.Append(at_total_re)

                    Dim Node_Retenciones As XmlElement = fileXML.CreateElement("cfdi", "Retenciones", "http://www.sat.gob.mx/cfd/3")
                    Dim ref_impuesto_re As String = ""      'Almacena una referencia de comparacion para agrupar subnodos dentro del mismo padre Traslado por tipo de impuesto
                    Dim subtotal_re As Double = 0    'Almacena la suma total para cada grupo de subnodos

                    ' A second view is sorted by impuesto code, descending as text, so equal codes
                    ' sit next to each other. The loop then runs from 0 up to and including Count:
                    ' index 0 seeds the first group, each later row flushes the finished group
                    ' when its code differs from the previous one, and the extra index Count
                    ' flushes the last group. Example: rows 002 with 10, 002 with 5 and 001 with 3
                    ' give Retencion 002 = 15.00 and 001 = 3.00.
                    Dim imp_Retenciones_AT As DataView = New DataView(Impuestos)
                    imp_Retenciones_AT.RowFilter() = "tipo = 'RETENCION'"
                    imp_Retenciones_AT.Sort = "impuesto DESC"

                    'Iteracion para recorrer tabla DATATABLE
                    For irowr = 0 To imp_Retenciones_AT.Count()

                        'Verifica si la iteracion tiene almenos un indice anterior para realizar la comparacion y evitar un OUT OF INDEX
                        If irowr > 0 And irowr < imp_Retenciones_AT.Count() Then
                            'Verifica que el factor actual sea diferente a la referencia y que el total de la sumatoria sea mayor o igual a cero
                            If ref_impuesto_re <> imp_Retenciones_AT(irowr)("impuesto") Then
                                ' A finished group is written only when its total is zero or more,
                                ' and the running subtotal is reset only inside that test; the
                                ' Retencion carries just Impuesto and Importe, with no Base or
                                ' rate.
                                If subtotal_re >= 0 Then
                                    'Crea el nodo y establece los atributos
                                    Dim Node_Retencion As XmlElement = fileXML.CreateElement("cfdi", "Retencion", "http://www.sat.gob.mx/cfd/3")

                                    Dim at_impuesto As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                    at_impuesto.Value = ref_impuesto_re
                                    Node_Retencion.Attributes.Append(at_impuesto)

                                    Dim at_importe As XmlAttribute = fileXML.CreateAttribute("Importe")
                                    at_importe.Value = FormatNumber(subtotal_re, 2, , , TriState.False)
                                    Node_Retencion.Attributes.Append(at_importe)

                                    'Lo anexa al padre
                                    Node_Retenciones.AppendChild(Node_Retencion)

                                    'Establece la sumatoria a cero para procesar un nuevo valor a acumular
                                    subtotal_re = 0
                                End If
                            End If
                            'Actualiza la referencia y agrega su valor actual al acumulado
                            ref_impuesto_re = imp_Retenciones_AT(irowr)("impuesto")
                            ' The row that triggered the flush starts the next group: the
                            ' reference moves to its code and its importe is added to the
                            ' just-reset subtotal. Example: after 002 rows totalling 15, a 001 row
                            ' with 3 leaves ref 001 and subtotal 3.
                            subtotal_re = subtotal_re + CDbl(imp_Retenciones_AT(irowr)("importe"))

                        ElseIf irowr = imp_Retenciones_AT.Count() Then
                            ' Index Count is past the last row, so this branch reads nothing from
                            ' the view; it only writes the pending group from ref_impuesto_re and
                            ' subtotal_re.
                            If subtotal_re >= 0 Then
                                'Agrega un nodo si la iteracion ha llegado al final del recorrido y acumula su valor
                                Dim Node_Retencion As XmlElement = fileXML.CreateElement("cfdi", "Retencion", "http://www.sat.gob.mx/cfd/3")

                                'Crea el nodo y establece los atributos
                                Dim at_impuesto As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                at_impuesto.Value = ref_impuesto_re
                                Node_Retencion.Attributes.Append(at_impuesto)

                                Dim at_importe As XmlAttribute = fileXML.CreateAttribute("Importe")
                                at_importe.Value = FormatNumber(subtotal_re, 2, , , TriState.False)
                                Node_Retencion.Attributes.Append(at_importe)

                                'Lo anexa al padre
                                Node_Retenciones.AppendChild(Node_Retencion)

                                'Establece la sumatoria a cero para procesar un nuevo valor a acumular
                                subtotal_re = 0
                            End If

                        ElseIf irowr = 0 Then
                            'Agrega la primera iteracion y acumula su valor
                            ref_impuesto_re = imp_Retenciones_AT(irowr)("impuesto")
                            ' Index 0 only seeds the first group. With a single row, the next pass
                            ' is already index Count, which writes that row as its own group.
                            subtotal_re = imp_Retenciones_AT(irowr)("importe")

                        End If
                    Next

                    'Establece los atributos al padre
                    Node_Impuestos.AppendChild(Node_Retenciones)

                End If
                '»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»
                'Impuestos »»»»» Traslados
                '»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»»
                If tr_liberado = False Then

                    If tr_suma >= 0 And tr_itemfrow > 0 Then   'Es necesarios que el total del nodo de trasladados sea mayor o igual a 0 y que en la tabla hayan registros para procesar
                        Dim at_total_tr As XmlAttribute = fileXML.CreateAttribute("TotalImpuestosTrasladados")
                        at_total_tr.Value = FormatNumber(tr_suma, 2, , , TriState.False)
                        Node_Impuestos.Attributes.Append(at_total_tr)

                        Dim Node_Trasladados As XmlElement = fileXML.CreateElement("cfdi", "Traslados", "http://www.sat.gob.mx/cfd/3")
                        Dim ref_impuesto_tr As String = ""      'Almacena una referencia de comparacion para agrupar subnodos dentro del mismo padre Traslado por tipo de impuesto
                        Dim ref_tasa_tr As String = ""      'Almacena una referencia de comparacion para agrupar subnodos dentro del mismo padre Traslado por tasa
                        Dim ref_factor_tr As String = ""    'Almacena una referencia de comparacion para agrupar subnodos dentro del mismo padre Traslado por factor
                        Dim subtotal_tr As Double = 0      'Almacena la suma total para cada grupo de subnodos

                        ' Sorting by impuesto, then factor, then tasa, all descending as text,
                        ' puts rows with the same triple next to each other, so the same
                        ' one-past-the-end loop used for retenciones can total each distinct
                        ' combination.
                        Dim imp_Traslado_AT As DataView = New DataView(Impuestos)
                        imp_Traslado_AT.RowFilter() = "tipo = 'TRASLADO'"
                        imp_Traslado_AT.Sort = "impuesto DESC, factor DESC, tasa DESC"

                        'Iteracion para recorrer tabla DATATABLE
                        For irowt = 0 To imp_Traslado_AT.Count()

                            'Verifica si la iteracion tiene almenos un indice anterior para realizar la comparacion y evitar un OUT OF INDEX
                            If irowt > 0 And irowt < imp_Traslado_AT.Count() Then

                                'Verifica que el impuesto actual sea diferente al de la referencia almacenada
                                If ref_impuesto_tr <> imp_Traslado_AT(irowt)("impuesto") Then
                                    ' Impuesto changed, so the previous group is written with the
                                    ' remembered impuesto, factor and tasa. A group made only of
                                    ' Exento rows adds up below zero because each contributes -1,
                                    ' so the >= 0 test drops it: two Exento IVA rows sum to -2 and
                                    ' produce no Traslado. Unlike the retention loop, the subtotal
                                    ' is reset even when nothing is written.
                                    If subtotal_tr >= 0 Then
                                        'Crea el nodo y establece los atributos
                                        Dim Node_Traslado As XmlElement = fileXML.CreateElement("cfdi", "Traslado", "http://www.sat.gob.mx/cfd/3")

                                        Dim at_impuesto As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                        at_impuesto.Value = ref_impuesto_tr
                                        Node_Traslado.Attributes.Append(at_impuesto)

                                        Dim at_tfactor As XmlAttribute = fileXML.CreateAttribute("TipoFactor")
                                        at_tfactor.Value = ref_factor_tr
                                        Node_Traslado.Attributes.Append(at_tfactor)

                                        Dim at_tasa As XmlAttribute = fileXML.CreateAttribute("TasaOCuota")
                                        ' TasaOCuota reuses the text ValidarDatos stored, six
                                        ' decimals for Tasa and two for Cuota, rather than
                                        ' formatting the number again.
                                        at_tasa.Value = ref_tasa_tr
                                        Node_Traslado.Attributes.Append(at_tasa)

                                        Dim at_importe As XmlAttribute = fileXML.CreateAttribute("Importe")
                                        at_importe.Value = FormatNumber(subtotal_tr, 2, , , TriState.False)
                                        Node_Traslado.Attributes.Append(at_importe)

                                        'Lo anexa al padre
                                        Node_Trasladados.AppendChild(Node_Traslado)

                                    End If
                                    'Establece la sumatoria a cero para procesar un nuevo valor a acumular
                                    subtotal_tr = 0

                                    'El impuesto es igual al de la referencia almacenada
                                    'Verifica que el factor actual sea diferente al de la referencia almacenada
                                Else
                                    ' Same impuesto but a different factor also closes the group,
                                    ' e.g. IVA at Tasa followed by IVA Exento, so those are never
                                    ' summed together.
                                    If ref_factor_tr <> imp_Traslado_AT(irowt)("factor") Then
                                        If subtotal_tr >= 0 Then
                                            'Crea el aqui un nodo y establece los atributos
                                            Dim Node_Traslado As XmlElement = fileXML.CreateElement("cfdi", "Traslado", "http://www.sat.gob.mx/cfd/3")

                                            Dim at_impuesto As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                            at_impuesto.Value = ref_impuesto_tr
                                            Node_Traslado.Attributes.Append(at_impuesto)

                                            Dim at_tfactor As XmlAttribute = fileXML.CreateAttribute("TipoFactor")
                                            at_tfactor.Value = ref_factor_tr
                                            Node_Traslado.Attributes.Append(at_tfactor)

                                            Dim at_tasa As XmlAttribute = fileXML.CreateAttribute("TasaOCuota")
                                            at_tasa.Value = ref_tasa_tr
                                            Node_Traslado.Attributes.Append(at_tasa)

                                            Dim at_importe As XmlAttribute = fileXML.CreateAttribute("Importe")
                                            at_importe.Value = FormatNumber(subtotal_tr, 2, , , TriState.False)
                                            Node_Traslado.Attributes.Append(at_importe)

                                            'Lo anexa al padre
                                            Node_Trasladados.AppendChild(Node_Traslado)

                                        End If
                                        'Establece la sumatoria a cero para procesar un nuevo valor a acumular
                                        subtotal_tr = 0

                                        'El impuesto y el factor son iguales a la referencia almacenada
                                        'Verifica que la tasa actual sea diferente al de la referencia almacenada
                                    Else
                                        ' Same impuesto and factor but a different tasa closes the
                                        ' group too; the comparison is on the stored text, so
                                        ' "0.160000" and "0.080000" are separate groups.
                                        If ref_tasa_tr <> imp_Traslado_AT(irowt)("tasa") Then
                                            If subtotal_tr >= 0 Then
                                                'Crea aqui un nodo y establece los atributos
                                                Dim Node_Traslado As XmlElement = fileXML.CreateElement("cfdi", "Traslado", "http://www.sat.gob.mx/cfd/3")

                                                Dim at_impuesto As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                                at_impuesto.Value = ref_impuesto_tr
                                                Node_Traslado.Attributes.Append(at_impuesto)

                                                Dim at_tfactor As XmlAttribute = fileXML.CreateAttribute("TipoFactor")
                                                at_tfactor.Value = ref_factor_tr
                                                Node_Traslado.Attributes.Append(at_tfactor)

                                                Dim at_tasa As XmlAttribute = fileXML.CreateAttribute("TasaOCuota")
                                                at_tasa.Value = ref_tasa_tr
                                                Node_Traslado.Attributes.Append(at_tasa)

                                                Dim at_importe As XmlAttribute = fileXML.CreateAttribute("Importe")
                                                at_importe.Value = FormatNumber(subtotal_tr, 2, , , TriState.False)
                                                Node_Traslado.Attributes.Append(at_importe)

                                                'Lo anexa al padre
                                                Node_Trasladados.AppendChild(Node_Traslado)

                                            End If
                                            'Establece la sumatoria a cero para procesar un nuevo valor a acumular
                                            subtotal_tr = 0
                                        End If
                                    End If
                                End If

                                'Actualiza la referencia correspondiente y agrega su valor actual al acumulado
                                ref_impuesto_tr = imp_Traslado_AT(irowt)("impuesto")
                                ' All three references are refreshed from the current row on every
                                ' pass, so each comparison is always against the row just before
                                ' it.
                                ref_tasa_tr = imp_Traslado_AT(irowt)("tasa")
                                ref_factor_tr = imp_Traslado_AT(irowt)("factor")
                                subtotal_tr = subtotal_tr + CDbl(imp_Traslado_AT(irowt)("importe"))

                            ElseIf irowt = imp_Traslado_AT.Count() Then
                                ' Past the last row: the pending group is written if its total is
                                ' not negative, which again drops an all-Exento final group.
                                If subtotal_tr >= 0 Then
                                    'Agrega un nodo si la iteracion ha llegado al final del recorrido y acumula su valor
                                    Dim Node_Traslado As XmlElement = fileXML.CreateElement("cfdi", "Traslado", "http://www.sat.gob.mx/cfd/3")

                                    'Crea el nodo y establece los atributos
                                    Dim at_impuesto As XmlAttribute = fileXML.CreateAttribute("Impuesto")
                                    at_impuesto.Value = ref_impuesto_tr
                                    Node_Traslado.Attributes.Append(at_impuesto)

                                    Dim at_tfactor As XmlAttribute = fileXML.CreateAttribute("TipoFactor")
                                    at_tfactor.Value = ref_factor_tr
                                    Node_Traslado.Attributes.Append(at_tfactor)

                                    Dim at_tasa As XmlAttribute = fileXML.CreateAttribute("TasaOCuota")
                                    at_tasa.Value = ref_tasa_tr
                                    Node_Traslado.Attributes.Append(at_tasa)

                                    Dim at_importe As XmlAttribute = fileXML.CreateAttribute("Importe")
                                    at_importe.Value = FormatNumber(subtotal_tr, 2, , , TriState.False)
                                    Node_Traslado.Attributes.Append(at_importe)

                                    'Lo anexa al padre
                                    Node_Trasladados.AppendChild(Node_Traslado)
                                End If

                                'Establece la sumatoria a cero para procesar un nuevo valor a acumular
                                subtotal_tr = 0

                            ElseIf irowt = 0 Then
                                'Agrega la primera iteracion y acumula su valor
                                ref_impuesto_tr = imp_Traslado_AT(irowt)("impuesto")
                                ref_tasa_tr = imp_Traslado_AT(irowt)("tasa")
                                ref_factor_tr = imp_Traslado_AT(irowt)("factor")
                                subtotal_tr = imp_Traslado_AT(irowt)("importe")

                            End If
                        Next

                        'Establece los atributos al padre
                        Node_Impuestos.AppendChild(Node_Trasladados)
                    End If
                End If

                'Establece los atributos al padre end
                Node_Comprobante.AppendChild(Node_Impuestos)
            End If

            ' The complement element is the last child of the root, after Impuestos; its Select
            ' Case uses the same codes as the namespace switch at the top of this method.
            If IsNothing(Complementos) = False Then

                Dim Node_Complemento As XmlElement = fileXML.CreateElement("cfdi", "Complemento", "http://www.sat.gob.mx/cfd/3")
                ' Node_Cls holds the complement's own element and Node_Tertiary each repeated
                ' child; both variables are given a new element every time they are used.
                Dim Node_Cls As XmlElement
                Dim Node_Tertiary As XmlElement

                Select Case Complementos.IsType()

                    Case 0  'COMPLEMENTO DONATARIAS
                        ' AgregarComplemento always sets the type code and the stored object
                        ' together, so whenever a complement was added the cast here matches its
                        ' code.
                        With CType(Complementos.Value(), evvizo.xml.CFDI.Complementos.Donatarias)
                            Node_Cls = fileXML.CreateElement("donat", "Donatarias", "http://www.sat.gob.mx/donat")

                            Dim at_xmlns_donat As XmlAttribute = fileXML.CreateAttribute("xmlns:donat")
                            at_xmlns_donat.Value = "http://www.sat.gob.mx/donat"
                            Node_Cls.Attributes.Append(at_xmlns_donat)

                            Dim at_version_donat As XmlAttribute = fileXML.CreateAttribute("version")
                            at_version_donat.Value = .version
                            Node_Cls.Attributes.Append(at_version_donat)

                            Dim at_noAutorizacion As XmlAttribute = fileXML.CreateAttribute("noAutorizacion")
                            at_noAutorizacion.Value = .noAutorizacion
                            Node_Cls.Attributes.Append(at_noAutorizacion)

                            Dim at_fechaAutorizacion As XmlAttribute = fileXML.CreateAttribute("fechaAutorizacion")
                            ' fechaAutorizacion is written as a date only, year-month-day, without
                            ' time.
                            at_fechaAutorizacion.Value = Format(.fechaAutorizacion, "yyyy-MM-dd")
                            Node_Cls.Attributes.Append(at_fechaAutorizacion)

                            Dim at_leyenda As XmlAttribute = fileXML.CreateAttribute("leyenda")
                            at_leyenda.Value = .leyenda
                            Node_Cls.Attributes.Append(at_leyenda)

                            Node_Complemento.AppendChild(Node_Cls)
                        End With

                    Case 1  'COMPLEMENTO DIVISAS
                        With CType(Complementos.Value(), evvizo.xml.CFDI.Complementos.Divisas)
                            Node_Cls = fileXML.CreateElement("divisas", "Divisas", "http://www.sat.gob.mx/divisas")

                            Dim at_xmlns_divisas As XmlAttribute = fileXML.CreateAttribute("xmlns:divisas")
                            at_xmlns_divisas.Value = "http://www.sat.gob.mx/divisas"
                            Node_Cls.Attributes.Append(at_xmlns_divisas)

                            Dim at_version_divisas As XmlAttribute = fileXML.CreateAttribute("version")
                            at_version_divisas.Value = .version
                            Node_Cls.Attributes.Append(at_version_divisas)

                            Dim at_tipooperacion As XmlAttribute = fileXML.CreateAttribute("tipoOperacion")
                            ' tipoOperacion is the enum name stored by the Divisas constructor,
                            ' compra or venta.
                            at_tipooperacion.Value = .tipoOperacion
                            Node_Cls.Attributes.Append(at_tipooperacion)

                            Node_Complemento.AppendChild(Node_Cls)
                        End With

                    Case 2  'COMPLEMENTO IMPUESTOS LOCALES

                        With CType(Complementos.Value(), evvizo.xml.CFDI.Complementos.ImpuestosLocales)
                            Node_Cls = fileXML.CreateElement("implocal", "ImpuestosLocales", "http://www.sat.gob.mx/implocal")

                            Dim at_xmlns_implocal As XmlAttribute = fileXML.CreateAttribute("xmlns:implocal")
                            at_xmlns_implocal.Value = "http://www.sat.gob.mx/implocal"
                            Node_Cls.Attributes.Append(at_xmlns_implocal)

                            Dim at_version_implocal As XmlAttribute = fileXML.CreateAttribute("version")
                            at_version_implocal.Value = .version
                            Node_Cls.Attributes.Append(at_version_implocal)

                            Dim at_totRetenidos As XmlAttribute = fileXML.CreateAttribute("TotaldeRetenciones")
                            ' These totals are the running sums ImpuestosLocales kept as entries
                            ' were added, each entry already rounded to two decimals.
                            at_totRetenidos.Value = ValidarDecimales(.TotaldeRetenciones)
                            Node_Cls.Attributes.Append(at_totRetenidos)

                            Dim at_totTraslados As XmlAttribute = fileXML.CreateAttribute("TotaldeTraslados")
                            at_totTraslados.Value = ValidarDecimales(.TotaldeTraslados)
                            Node_Cls.Attributes.Append(at_totTraslados)

                            ' Index 0 of every ImpuestosLocales array is an empty placeholder, so
                            ' both loops start at 1; with two retenciones added the arrays have
                            ' length 3 and indexes 1 and 2 are written. All RetencionesLocales
                            ' come before all TrasladosLocales.
                            For ilocren = 1 To .ImportedeRetencion.Length - 1
                                Node_Tertiary = fileXML.CreateElement("implocal", "RetencionesLocales", "http://www.sat.gob.mx/implocal")

                                Dim at_impLocRetenido As XmlAttribute = fileXML.CreateAttribute("ImpLocRetenido")
                                at_impLocRetenido.Value = .ImpuestodeRetencion(ilocren)
                                Node_Tertiary.Attributes.Append(at_impLocRetenido)

                                Dim at_tasadeRetencion As XmlAttribute = fileXML.CreateAttribute("TasadeRetencion")
                                at_tasadeRetencion.Value = ValidarDecimales(.TasadeRetencion(ilocren))
                                Node_Tertiary.Attributes.Append(at_tasadeRetencion)

                                Dim at_importeImpLocRenido As XmlAttribute = fileXML.CreateAttribute("Importe")
                                at_importeImpLocRenido.Value = ValidarDecimales(.ImportedeRetencion(ilocren))
                                Node_Tertiary.Attributes.Append(at_importeImpLocRenido)

                                Node_Cls.AppendChild(Node_Tertiary)
                            Next

                            For ilocras = 1 To .ImportedeTraslado.Length - 1
                                Node_Tertiary = fileXML.CreateElement("implocal", "TrasladosLocales", "http://www.sat.gob.mx/implocal")

                                Dim at_impLocTrasladado As XmlAttribute = fileXML.CreateAttribute("ImpLocTrasladado")
                                at_impLocTrasladado.Value = .ImpuestodeTraslado(ilocras)
                                Node_Tertiary.Attributes.Append(at_impLocTrasladado)

                                Dim at_tasadeTraslado As XmlAttribute = fileXML.CreateAttribute("TasadeTraslado")
                                at_tasadeTraslado.Value = ValidarDecimales(.TasadeTraslado(ilocras))
                                Node_Tertiary.Attributes.Append(at_tasadeTraslado)

                                Dim at_importeImpLocTraslado As XmlAttribute = fileXML.CreateAttribute("Importe")
                                at_importeImpLocTraslado.Value = ValidarDecimales(.ImportedeTraslado(ilocras))
                                Node_Tertiary.Attributes.Append(at_importeImpLocTraslado)

                                Node_Cls.AppendChild(Node_Tertiary)
                            Next

                            Node_Complemento.AppendChild(Node_Cls)
                        End With

                    Case 3  'COMPLEMENTO INE

                        With CType(Complementos.Value(), evvizo.xml.CFDI.Complementos.INE)
                            Node_Cls = fileXML.CreateElement("ine", "INE", "http://www.sat.gob.mx/ine")

                            Dim at_xmlns_ine As XmlAttribute = fileXML.CreateAttribute("xmlns:ine")
                            at_xmlns_ine.Value = "http://www.sat.gob.mx/ine"
                            Node_Cls.Attributes.Append(at_xmlns_ine)

                            ' INE uses a capitalized Version attribute, unlike the other
                            ' complements here, which write version.
                            Dim at_version_ine As XmlAttribute = fileXML.CreateAttribute("Version")
                            at_version_ine.Value = .Version
                            Node_Cls.Attributes.Append(at_version_ine)

                            Dim at_tipoProceso As XmlAttribute = fileXML.CreateAttribute("TipoProceso")
                            at_tipoProceso.Value = .TipoProceso
                            Node_Cls.Attributes.Append(at_tipoProceso)

                            ' TipoComite stays an empty string unless the constructor received a
                            ' committee type, and IdContabilidad stays -1 unless one was given;
                            ' each is written only when set.
                            If .TipoComite.Length > 0 Then
                                Dim at_tipoComite As XmlAttribute = fileXML.CreateAttribute("TipoComite")
                                at_tipoComite.Value = .TipoComite
                                Node_Cls.Attributes.Append(at_tipoComite)
                            End If

                            If .IdContabilidad > -1 Then
                                Dim at_idContabilidad As XmlAttribute = fileXML.CreateAttribute("IdContabilidad")
                                at_idContabilidad.Value = .IdContabilidad
                                Node_Cls.Attributes.Append(at_idContabilidad)
                            End If

                            ' Starts at 1 because slot 0 of the INE entity array, and of each
                            ' entity's contabilidad array, is empty.
                            For ientidad = 1 To .Count() - 1
                                With .Value()(ientidad)
                                    Node_Tertiary = fileXML.CreateElement("ine", "Entidad", "http://www.sat.gob.mx/ine")

                                    Dim at_claveEntidad As XmlAttribute = fileXML.CreateAttribute("ClaveEntidad")
                                    at_claveEntidad.Value = .ClaveEntidad
                                    Node_Tertiary.Attributes.Append(at_claveEntidad)

                                    If .TipoAmbito.Length > 0 Then
                                        Dim at_ambito As XmlAttribute = fileXML.CreateAttribute("Ambito")
                                        at_ambito.Value = .TipoAmbito
                                        Node_Tertiary.Attributes.Append(at_ambito)
                                    End If

                                    ' An entity with no AgregarContabilidad call has Count 1, so
                                    ' this loop body never runs and the Entidad gets no
                                    ' Contabilidad children.
                                    For icontabilidad = 1 To .Count() - 1
                                        Dim Node_Contabilidad As XmlElement = fileXML.CreateElement("ine", "Contabilidad", "http://www.sat.gob.mx/ine")

                                        Dim at_idContabilidadEnt As XmlAttribute = fileXML.CreateAttribute("IdContabilidad")
                                        at_idContabilidadEnt.Value = .Value()(icontabilidad)
                                        Node_Contabilidad.Attributes.Append(at_idContabilidadEnt)

                                        Node_Tertiary.AppendChild(Node_Contabilidad)
                                    Next

                                    Node_Cls.AppendChild(Node_Tertiary)
                                End With
                            Next

                            Node_Complemento.AppendChild(Node_Cls)
                        End With
                End Select

                Node_Comprobante.AppendChild(Node_Complemento)
            End If

            ' The root is appended only now, after every attribute and child is in place; the
            ' declaration appended first stays ahead of it.
            fileXML.AppendChild(Node_Comprobante)

            ' First save writes everything except the seal, which is still empty. CrearCadenaXSLT
            ' receives the file path rather than the in-memory document, so this save must happen
            ' before it.
            fileXML.Save(ArchivoXML)

            ' Online is CrearXML's CrearCadenaOnLine argument, passed through unchanged.
            Dim cadenaOriginal As String = CrearCadenaXSLT(ArchivoXML, Online)

            ' FuncSello receives the cadena original, the key path and the password, and its
            ' result replaces the empty value of the Sello attribute appended earlier.
            fileXML.DocumentElement.Attributes("Sello").Value = FuncSello(cadenaOriginal, LlavePrivada, Password)

            ' Second save overwrites the same file with the seal filled in; if anything before it
            ' throws, the file from the first save remains with an empty Sello.
            fileXML.Save(ArchivoXML)

        Catch ex As Exception
            ' Every failure, including the seal and file writes, is rethrown as an
            ' ArgumentException carrying only the original message; the original exception is not
            ' attached as an inner exception.
            Throw New System.ArgumentException("Error (Construccion XML): " + ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Checks the rules that span several objects, which no single constructor can see, collects
    ''' every concept tax into a DataTable, then writes the file and validates it. Note the
    ''' parameter order differs from CrearXML: t (CfdiRelacionados) comes right after the
    ''' Comprobante. Checks run in a fixed order and the first failure throws, so nothing is written
    ''' unless all pass; exceptions from CFDiaXML propagate as they are, while those from
    ''' ValidarCFDI are rewrapped.
    ''' </summary>
    Private Sub ValidarDatos(ArchivoXML As String, Certificado As String, Llave As String, _
                             Pass As String, c As evvizo.xml.CFDI.Comprobante, t As evvizo.xml.CFDI.CfdiRelacionados, em As evvizo.xml.CFDI.Emisor, r As evvizo.xml.CFDI.Receptor, _
                             co As evvizo.xml.CFDI.Conceptos, Optional com As evvizo.xml.CFDI.Complementos = Nothing, Optional online As Boolean = False)

        'Verificación Cultura
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")

        'Verificación Descuento del nodo Comprobante
        If c.TipoDeComprobante = CFDI.Comprobante.opTipoDeComprobante.Ingreso Or c.TipoDeComprobante = CFDI.Comprobante.opTipoDeComprobante.Egreso Then
            ' For Ingreso and Egreso the discount may not exceed SubTotal once both are rounded to
            ' cents; an absent discount (-1) passes whenever SubTotal is not negative. For
            ' Traslado any discount of zero or more is refused, so the -1 marker is the only
            ' allowed value.
            If Math.Round(c.Descuento, 2) > Math.Round(c.SubTotal, 2) Then
                Throw New System.ArgumentException("Error (Validación): El campo Descuento del nodo Comprobante no puede ser mayor al campo SubTotal")
            End If
        Else
            If Math.Round(c.Descuento, 2) >= 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo Descuento del nodo Comprobante no puede existir cuando el TipoDeComprobante es 'T' ó 'P'")
            End If
        End If

        'Verificación TipoCambio del nodo Comprobante
        If c.Moneda = "MXN" Or c.Moneda = "XXX" Then
            ' MXN and XXX require the -1 marker. Every other currency needs a rate that stays
            ' positive after rounding to two decimals, so 0.004 rounds to 0.00 and is refused.
            If Math.Round(c.TipoCambio, 2) >= 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo TipoCambio del nodo Comprobante no debe existir cuando la moneda es 'MXN' ó 'XXX'")
            End If
        Else
            If Math.Round(c.TipoCambio, 2) <= 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo TipoCambio del nodo Comprobante debe existir cuando la moneda es diferente a 'MXN' y 'XXX'")
            End If
        End If

        'Verificación Total, CondicionesPago, Descuento, FormaPAgo y MetodoPago del nodo Comprobante
        If c.TipoDeComprobante = CFDI.Comprobante.opTipoDeComprobante.Traslado Then

            ' Traslado documents may not have a Total above zero or any of the payment fields;
            ' each test relies on the empty-string or -1 markers the Comprobante constructor
            ' leaves for absent values.
            If c.Total > 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo Total del nodo Comprobante solo puede ser mayor a cero cuando TipoDeComprobante es diferente de 'T' ó 'P'")
            End If

            If c.CondicionesDePago.Length > 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo CondicionesDePago del nodo Comprobante solo puede existir cuando TipoDeComprobante es diferente de 'T', 'P' ó 'N'")
            End If

            If Math.Round(c.Descuento, 2) >= 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo Descuento del nodo Comprobante solo puede existir cuando TipoDeComprobante es diferente de 'T' ó 'P'")
            End If

            If c.FormaPago.Length > 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo FormaPago del nodo Comprobante solo puede existir cuando TipoDeComprobante es diferente de 'T' ó 'P'")
            End If

            If c.MetodoPago > -1 Then
                Throw New System.ArgumentException("Error (Validación): El campo MetodoPago del nodo Comprobante solo puede existir cuando TipoDeComprobante es diferente de 'T' ó 'P'")
            End If
        End If

        'Verificación Rfc del nodo Emisos
        If globales.tipolicencia = "P" Or globales.tipolicencia = "T" Then
            ' With licence type P or T the issuer RFC must equal the licensed RFC exactly. The
            ' comparison is case-sensitive, and Emisor stores its RFC trimmed and upper-cased.
            If em.Rfc <> globales.rfclicencia Then
                Throw New System.ArgumentException("El RFC del Emisor no coincide con los permisos de licencia. Contacte a soporte técnico")
            End If
        End If

        'Verificación ResidenciaFiscal y NumRegDibTrib del nodo Receptor
        If r.Rfc <> "XEXX010101000" Then
            ' Any receptor other than the generic foreign RFC must leave ResidenciaFiscal and
            ' NumRegIdTrib empty.
            If r.ResidenciaFiscal.Length > 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo ResidenciaFiscal del nodo Comprobante solo puede existir cuando el RFC se encuentra registrado en el SAT ó es un RFC Genérico Nacional")
            End If

            If r.NumRegIdTrib.Length > 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo NumRegIdTrib del nodo Comprobante solo puede existir cuando el RFC se encuentra registrado en el SAT ó es un RFC Genérico Nacional")
            End If
        Else
            ' The generic foreign RFC XEXX010101000 must supply both ResidenciaFiscal and
            ' NumRegIdTrib.
            If r.ResidenciaFiscal.Length = 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo ResidenciaFiscal del nodo Comprobante debe existir cuando es un RFC Genérico Extranjero")
            End If

            If r.NumRegIdTrib.Length = 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo NumRegIdTrib del nodo Comprobante debe existir cuando es un RFC Genérico Extranjero")
            End If
        End If

        ' Running sums over all concepts feed the Descuento, SubTotal and Total checks after the
        ' loop; the traslado sum includes only non-Exento entries.
        Dim sumImpConceptos As Double = 0
        Dim sumDescConceptos As Double = 0
        Dim sumImpTraslados_in_Conceptos As Double = 0
        Dim sumImpRetenidos_in_Conceptos As Double = 0

        'Estructura
        Dim dt_Impuestos As New DataTable()
        ' Columns are added without a type, so every column is String: values are stored as text,
        ' and CFDiaXML later filters, sorts and compares them as text.
        dt_Impuestos.TableName = "Impuestos"
        dt_Impuestos.Columns.Add("impuesto")
        dt_Impuestos.Columns.Add("tipo")
        dt_Impuestos.Columns.Add("importe")
        dt_Impuestos.Columns.Add("tasa")
        dt_Impuestos.Columns.Add("factor")


        'Verificación Conceptos.Concepto
        If co.Count() = 0 Then
            Throw New System.ArgumentException("Error (Validación): El nodo Conceptos debe tener por lo menos un registro")
        End If

        For itemConcepto As Integer = 0 To co.Count() - 1
            With co.Read(itemConcepto)

                'Validacion COMPLEMENTO DE COMERCIO EXTERIOR
                If IsNothing(com) = False Then
                    ' When the complement code is 4, InformacionAduanera and CuentaPredial are
                    ' refused on every concept; the row number in the message is 1-based.
                    If com.IsType() = 4 Then
                        If IsNothing(.vInformacionAduanera) = False Then
                            Throw New System.ArgumentException("Error (Validación): No puede existir el nodo InformacionAduanera cuando el complemento de comercio exterior se ha declarado (Fila: " + CStr(itemConcepto + 1) + ")")
                        End If


                        If IsNothing(.vCuentaPredial) = False Then
                            Throw New System.ArgumentException("Error (Validación): No puede existir el nodo CuentaPredial cuando el complemento de comercio exterior se ha declarado (Fila: " + CStr(itemConcepto + 1) + ")")
                        End If
                    End If
                End If

                '  Verificación Importe / ValorUnitario-Cantidad
                If Math.Round(.Importe, 2) > Math.Round(((.Cantidad + Math.Pow(10, -6) / 2 - Math.Pow(10, -12)) * (.ValorUnitario + Math.Pow(10, -6) / 2 - Math.Pow(10, -12))), 2) Then
                    ' Importe must round to the same cents as Cantidad times ValorUnitario once
                    ' each factor is widened by half a unit in the sixth decimal; the upper bound
                    ' also subtracts 1e-12 from each half-unit. Example: Cantidad 3 and
                    ' ValorUnitario 10.333333 give bounds near 31.0000057 and 30.9999923, both
                    ' rounding to 31.00, so Importe 31.00 passes and 31.01 fails.
                    Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto supera el limite superior con el calculo 'Cantidad x ValorUnitario' (Fila: " + CStr(itemConcepto + 1) + ")")

                ElseIf Math.Round(.Importe, 2) < Math.Round(((.Cantidad - Math.Pow(10, -6) / 2) * (.ValorUnitario - Math.Pow(10, -6) / 2)), 2) Then
                    Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto supera el limite inferior con el calculo 'Cantidad x ValorUnitario' (Fila: " + CStr(itemConcepto + 1) + ")")

                End If

                'Verificación Ningun Impuesto puede ser trasladado como exento en la sección de retencion

                'SACA LA SUMATORIO DE LOS IMPORTES DE LOS DESCUENTOS DE CADA CONCEPTO QUE EN CASO DE QUE EXISTA METE EL DESCUENTO DEL CONCEPTO
                sumImpConceptos = sumImpConceptos + .Importe
                ' Only concept discounts that were supplied (above -1) count toward
                ' sumDescConceptos.
                If .Descuento > -1 Then
                    sumDescConceptos = sumDescConceptos + .Descuento
                End If

                If IsNothing(.vImpuestos) = False Then

                    'SACA LA SUMATORIA TOTAL DE LAS RETENCIONES Y TRASLADOS DE LOS IMPUESTOS DE CADA UNO DE LOS CONCEPTOS

                    'RETENCIONES
                    For iretenido = 0 To .vImpuestos.Count() - 1

                        With .vImpuestos.Value(iretenido)
                            ' A retención may not be Exento; this is what lets CFDiaXML write
                            ' TasaOCuota and Importe for every retención unconditionally.
                            If .TipoFactor.Trim().ToLower() = "exento" Then
                                Throw New System.ArgumentException("Error (Validación): El campo Impuesto del nodo Concepto.Impuestos.Retencion no puede ser de tipo 'Exento' (Fila: " + CStr(itemConcepto + 1) + ")")
                            End If

                            ' The retención is added to the sum before its bounds are checked; if
                            ' a check below fails the method throws, so that sum is never used.
                            sumImpRetenidos_in_Conceptos += .Importe

                            ' Same half-unit tolerance as the concept check, applied only to Base;
                            ' TasaOCuota is used as given. Example: Base 1000 at 0.106667 gives
                            ' 106.667, so Importe must be 106.67.
                            If Math.Round(.Importe, 2) > Math.Round(((.Base + Math.Pow(10, -6) / 2 - Math.Pow(10, -12)) * .TasaOCuota), 2) Then
                                Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto.Impuestos.Retencion excede el límite superior permitido (Fila: " + CStr(itemConcepto + 1) + ")")
                            ElseIf Math.Round(.Importe, 2) < Math.Round(((.Base - Math.Pow(10, -6) / 2) * .TasaOCuota), 2) Then
                                Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto.Impuestos.Retencion excede el límite inferior permitido (Fila: " + CStr(itemConcepto + 1) + ")")
                            End If

                            Dim newrow As DataRow = dt_Impuestos.NewRow()

                            newrow("impuesto") = .Impuesto
                            newrow("tipo") = "RETENCION"
                            newrow("importe") = .Importe
                            ' Rate text follows the same rule as the traslado rows: six decimals
                            ' for Tasa, two for Cuota.
                            If .TipoFactor.Trim().ToLower() = "tasa" Then
                                newrow("tasa") = FormatNumber(.TasaOCuota, 6, , , TriState.False)
                            ElseIf .TipoFactor.Trim().ToLower() = "cuota" Then
                                newrow("tasa") = FormatNumber(.TasaOCuota, 2, , , TriState.False)
                            End If
                            newrow("factor") = .TipoFactor

                            dt_Impuestos.Rows.Add(newrow)
                        End With

                    Next

                    'TRASLADADOS
                    For itrasladado = 0 To .vImpuestos.CountAt() - 1
                        With .vImpuestos.ValueAt(itrasladado)

                            If .TipoFactor.Trim().ToLower() = "exento" Then
                                ' An Exento traslado must keep the -1 defaults AgregarTraslado
                                ' stores when TasaOCuota and Importe are omitted; rounding leaves
                                ' -1 unchanged, so only a value actually passed in trips these
                                ' tests.
                                If Math.Round(.TasaOCuota, 6) > -1 Then
                                    Throw New System.ArgumentException("Error (Validación): El campo TasaOCuota del nodo Concepto.Impuestos.Traslado no debe existir cuando el Impuesto sea 'Exento' (Fila: " + CStr(itemConcepto + 1) + ")")
                                End If

                                If Math.Round(.Importe, 2) > -1 Then
                                    Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto.Impuestos.Traslado no debe existir cuando el Impuesto sea 'Exento' (Fila: " + CStr(itemConcepto + 1) + ")")
                                End If

                            Else
                                ' Tasa and Cuota traslados must supply both values. The test is
                                ' equality with -1 because AgregarTraslado stores exactly -1
                                ' whenever a value is omitted or not above -1.
                                If Math.Round(.TasaOCuota, 6) = -1 Then
                                    Throw New System.ArgumentException("Error (Validación): El campo TasaOCuota del nodo Concepto.Impuestos.Traslado debe existir cuando el Impuesto sea 'Tasa' ó 'Cuota' (Fila: " + CStr(itemConcepto + 1) + ")")
                                End If

                                If Math.Round(.Importe, 2) = -1 Then
                                    Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto.Impuestos.Traslado debe existir cuando el Impuesto sea 'Tasa' ó 'Cuota' (Fila: " + CStr(itemConcepto + 1) + ")")
                                End If

                                ' Only non-Exento traslados reach this sum, so an Exento entry's
                                ' -1 never lowers the expected Total.
                                sumImpTraslados_in_Conceptos += .Importe

                                If Math.Round(.Importe, 2) > Math.Round(((.Base + Math.Pow(10, -6) / 2 - Math.Pow(10, -12)) * .TasaOCuota), 2) Then
                                    Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto.Impuestos.Traslado excede el límite superior permitido (Fila: " + CStr(itemConcepto + 1) + ")")
                                End If

                                If Math.Round(.Importe, 2) < Math.Round(((.Base - Math.Pow(10, -6) / 2) * .TasaOCuota), 2) Then
                                    Throw New System.ArgumentException("Error (Validación): El campo Importe del nodo Concepto.Impuestos.Traslado excede el límite inferior permitido (Fila: " + CStr(itemConcepto + 1) + ")")
                                End If
                            End If

                            ' Every traslado gets a row, Exento included; CFDiaXML uses the Exento
                            ' rows to decide whether a Traslados node is needed at all.
                            Dim newrow As DataRow = dt_Impuestos.NewRow()

                            newrow("impuesto") = .Impuesto
                            newrow("tipo") = "TRASLADO"
                            newrow("importe") = .Importe
                            ' Tasa text is six decimals for Tasa, e.g. "0.160000", two for Cuota,
                            ' and 0 for Exento; CFDiaXML groups on and writes these exact strings.
                            If .TipoFactor.Trim().ToLower() = "tasa" Then
                                newrow("tasa") = FormatNumber(.TasaOCuota, 6, , , TriState.False)
                            ElseIf .TipoFactor.Trim().ToLower() = "cuota" Then
                                newrow("tasa") = FormatNumber(.TasaOCuota, 2, , , TriState.False)
                            Else
                                newrow("tasa") = 0
                            End If


                            newrow("factor") = .TipoFactor

                            dt_Impuestos.Rows.Add(newrow)
                        End With
                    Next
                End If
            End With
        Next

        ' Local taxes from the ImpuestosLocales complement join the Total check only when the
        ' complement code is 2; their arrays skip the placeholder index 0 as elsewhere.
        Dim importeImpLocalesTraslado As Double = 0
        Dim importeImpLocalesRetencion As Double = 0

        'Valida Complemento Impuestos Locales
        If IsNothing(com) = False Then
            If com.IsType() = 2 Then
                With CType(com.Value(), evvizo.xml.CFDI.Complementos.ImpuestosLocales)
                    For ilocren = 1 To .ImportedeRetencion.Length - 1
                        importeImpLocalesRetencion = importeImpLocalesRetencion + .ImportedeRetencion(ilocren)
                    Next

                    For ilocras = 1 To .ImportedeTraslado.Length - 1
                        importeImpLocalesTraslado = importeImpLocalesTraslado + .ImportedeTraslado(ilocras)
                    Next
                End With
            End If
        End If


        'Verificación
        If Math.Round(c.Descuento, 2) = -1 Then
            ' With no document discount (the -1 marker), concept discounts must add up to zero at
            ' cents.
            If Math.Round(sumDescConceptos, 2) > 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo Descuento del nodo Comprobante debe existir cuando se han establecido descuentos en los conceptos")
            End If
        Else
            ' With a document discount present, concept discounts must be positive in total and
            ' equal to it at cents; the two-sided comparison acts as an equality test. Example:
            ' concept discounts 10 and 5.5 require Descuento 15.50.
            If Math.Round(sumDescConceptos, 2) <= 0 Then
                Throw New System.ArgumentException("Error (Validación): El campo Descuento del nodo Comprobante no debe existir cuando no se han establecido descuentos en los conceptos")
            Else
                If Math.Round(c.Descuento, 2) > Math.Round(sumDescConceptos, 2) Or Math.Round(c.Descuento, 2) < Math.Round(sumDescConceptos, 2) Then
                    Throw New System.ArgumentException("Error (Validación): El campo Descuento del nodo Comprobante no coincide con la sumatoria de los Importes de todos los conceptos")
                End If
            End If
        End If

        'Verificación
        If c.SubTotal > Math.Round(sumImpConceptos, 2) Or c.SubTotal < Math.Round(sumImpConceptos, 2) Then
            ' SubTotal itself is not rounded, only the sum of importes, so a SubTotal with extra
            ' decimals fails even when it would round to the sum. Example: importes 100 and 50.5
            ' require SubTotal 150.5.
            Throw New System.ArgumentException("Error (Validación): El campo SubTotal del nodo Comprobante no coincide con la sumatoria de los Importes de todos los conceptos (" + CStr(c.SubTotal) + " - " + CStr(sumImpConceptos) + ")")
        End If

        'Verificación Descuento mas Retenidos mayor a comprobante.total (No existe validacion para garantirzar que el importe menos las retenciones no me dé en negativo)
        If Math.Round(c.Total, 2) > Math.Round(sumImpConceptos + sumImpTraslados_in_Conceptos + importeImpLocalesTraslado - (sumDescConceptos + sumImpRetenidos_in_Conceptos + importeImpLocalesRetencion), 2) Or Math.Round(c.Total, 2) < Math.Round(sumImpConceptos + sumImpTraslados_in_Conceptos + importeImpLocalesTraslado - (sumDescConceptos + sumImpRetenidos_in_Conceptos + importeImpLocalesRetencion), 2) Then
            ' Expected Total is importes plus traslados plus local traslados, minus discounts,
            ' retenciones and local retenciones, compared at cents. Example: Importe 1000, IVA
            ' traslado 160, ISR retención 100 and no discounts give 1000 + 160 - 100 = 1060, so
            ' Total must round to 1060.00.
            Throw New System.ArgumentException("Error (Validación): El campo Total del nodo Comprobante no coincide con la sumatoria de los Importes de todos los conceptos e Impuestos Trasladados menos la suma de los Descuentos y Retenciones")
        End If

        'Verificación Obligado uso CfdiRelacionados
        If IsNothing(t) = False Then
            ' A CfdiRelacionados object passed with no UUIDs is refused; without one, only Egreso
            ' documents are refused.
            If t.Count() <= 0 Then
                Throw New System.ArgumentException("Error (Validación): El nodo CfdiRelacionados debe contener por lo menos una relación de UUID")
            End If
        Else
            If c.TipoDeComprobante = CFDI.Comprobante.opTipoDeComprobante.Egreso Then
                Throw New System.ArgumentException("Error (Validación): El nodo CfdiRelacionados debe existir cuando el TipoDeComprobante es 'E'")
            End If
        End If

        'Si todo es correcto, se procede a la creacion del Archivo XML
        CFDiaXML(ArchivoXML, Certificado, Llave, Pass, c, t, em, r, co, com, dt_Impuestos, online)

        'Se Valida el documento XML según los lineamientos XSD del proveedor del PAC
        Try
            ' ValidarCFDI runs on the file already written and sealed, so a failure here leaves
            ' that file on disk and is reported with a Validación prefix.
            ValidarCFDI(ArchivoXML, online)
        Catch ex As Exception
            Throw New System.ArgumentException("Error (Validación): " + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Holds at most one complement: each AgregarComplemento overload replaces whatever was stored
    ''' before and records its code (Donatarias 0, Divisas 1, ImpuestosLocales 2, INE 3), which
    ''' CFDiaXML switches on. vtipo starts at 0, the Donatarias code, so ValueAt rather than IsType
    ''' tells whether anything was added.
    ''' </summary>
    Public Class Complementos
        Private res As Boolean = False
        Private vcomplemento As Object
        Private vtipo As Integer

        Public Sub New()
        End Sub


        Public Sub AgregarComplemento(ComplementoDivisas As Divisas)
            vtipo = 1
            vcomplemento = ComplementoDivisas
            res = True
        End Sub

        Public Sub AgregarComplemento(ComplementoDonatarias As Donatarias)
            vtipo = 0
            vcomplemento = ComplementoDonatarias
            res = True
        End Sub

        Public Sub AgregarComplemento(ComplementoImpuestosLocales As ImpuestosLocales)
            vtipo = 2
            vcomplemento = ComplementoImpuestosLocales
            res = True
        End Sub

        Public Sub AgregarComplemento(ComplementoINE As INE)
            vtipo = 3
            vcomplemento = ComplementoINE
            res = True
        End Sub


        ''' <summary>
        ''' True once any AgregarComplemento overload has run; it never goes back to False.
        ''' </summary>
        Public Function ValueAt() As Boolean
            Return res
        End Function

        Public Function IsType() As Integer

            Return vtipo
        End Function

        ''' <summary>
        ''' Returned as Object; callers cast it to the class that matches IsType, as CFDiaXML and
        ''' ValidarDatos do with CType.
        ''' </summary>
        Public Function Value() As Object
            Return vcomplemento
        End Function


        ''' <summary>
        ''' Foreign-exchange complement data: a fixed version and the operation type stored as its
        ''' enum name.
        ''' </summary>
        Public Class Divisas
            Private vtipoOperacion As String
            Private vversion As String = "1.0"

            Public Enum optipoOperacion
                compra
                venta
            End Enum

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            Public ReadOnly Property tipoOperacion() As String
                Get
                    Return vtipoOperacion
                End Get
            End Property

            Public Sub New(TipoOperacion As optipoOperacion)
                ' An enum parameter can still carry any integer, so anything other than compra (0)
                ' or venta (1) is refused here.
                If TipoOperacion <> optipoOperacion.compra And TipoOperacion <> optipoOperacion.venta Then
                    Throw New System.ArgumentException("Error (Divisas): El campo Operacion solo puede ser de tipo compra ó venta")
                End If

                vtipoOperacion = TipoOperacion.ToString()
            End Sub


        End Class


        ''' <summary>
        ''' Donation-authorization complement data with a fixed version; noAutorizacion and leyenda
        ''' are stored trimmed and may not be blank.
        ''' </summary>
        Public Class Donatarias
            Private vfechaAutorizacion As Date
            Private vleyenda As String
            Private vnoAutorizacion As String
            Private vversion As String = "1.1"

            Public ReadOnly Property fechaAutorizacion() As Date
                Get
                    Return vfechaAutorizacion
                End Get
            End Property

            Public ReadOnly Property leyenda() As String
                Get
                    Return vleyenda
                End Get
            End Property

            Public ReadOnly Property noAutorizacion() As String
                Get
                    Return vnoAutorizacion
                End Get
            End Property

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            Public Sub New(noAutorizacion As String, fechaAutorizacion As Date, leyenda As String)
                If noAutorizacion.Trim().Length = 0 Then
                    Throw New System.ArgumentException("Error (Donatarias): El campo noAutorizacion debe contener como mínimo un caracter")
                End If

                vnoAutorizacion = noAutorizacion.Trim()

                If IsDate(fechaAutorizacion) = False Then
                    Throw New System.ArgumentException("Error (Donatarias): El campo fechaAutorizacion debe contener ser de tipo fecha")
                End If

                vfechaAutorizacion = fechaAutorizacion

                If leyenda.Trim().Length = 0 Then
                    Throw New System.ArgumentException("Error (Donatarias): El campo fechaAutorizacion debe contener ser de tipo fecha")
                End If

                vleyenda = leyenda.Trim()
            End Sub
        End Class


        ''' <summary>
        ''' Local-tax complement data kept in parallel arrays, one set for retenciones and one for
        ''' traslados, each starting with an unused slot 0, plus running totals of the rounded
        ''' importes that CFDiaXML writes and ValidarDatos adds to the Total check.
        ''' </summary>
        Public Class ImpuestosLocales

            ''' <summary>
            ''' re and tr record whether any retención or traslado was added; IsRead and IsReadAt
            ''' return them.
            ''' </summary>
            Dim re As Boolean = False
            Dim tr As Boolean = False

            ''' <summary>
            ''' Index i of the name, importe and tasa arrays of one kind always describes the same
            ''' local tax, and Length - 1 is the number of entries of that kind.
            ''' </summary>
            Dim vImpLocRetenido(0) As String
            Dim vImpLocTraslado(0) As String
            Dim vImporteRetencion(0) As Double
            Dim vImporteTraslado(0) As Double
            Dim vTasadeRetencion(0) As Double
            Dim vTasadeTraslado(0) As Double
            Dim vTotaldeRetenciones As Double = 0
            Dim vTotaldeTraslados As Double = 0
            Dim vversion As String = "1.0"


            Public ReadOnly Property ImportedeRetencion() As Double()
                Get
                    Return vImporteRetencion
                End Get
            End Property

            Public ReadOnly Property ImportedeTraslado() As Double()
                Get
                    Return vImporteTraslado
                End Get
            End Property

            Public ReadOnly Property ImpuestodeRetencion() As String()
                Get
                    Return vImpLocRetenido
                End Get
            End Property

            Public ReadOnly Property ImpuestodeTraslado() As String()
                Get
                    Return vImpLocTraslado
                End Get
            End Property

            Public ReadOnly Property TasadeRetencion() As Double()
                Get
                    Return vTasadeRetencion
                End Get
            End Property

            Public ReadOnly Property TasadeTraslado() As Double()
                Get
                    Return vTasadeTraslado
                End Get
            End Property

            Public ReadOnly Property TotaldeRetenciones() As Double
                Get
                    Return vTotaldeRetenciones
                End Get
            End Property

            Public ReadOnly Property TotaldeTraslados() As Double
                Get
                    Return vTotaldeTraslados
                End Get
            End Property

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property
           

            Public Sub AgregarImpuestoLocalRetenido(Impuesto As String, TasaDeRetencion As Double, ImporteDeRetencion As Double)
                If Impuesto.Trim().Length = 0 Then
                    Throw New System.ArgumentException("Error (ImpuestosLocales): El nombre del impuesto local retenido no se ha definido correctamente")
                End If

                If TasaDeRetencion < 0 Then
                    Throw New System.ArgumentException("Error (ImpuestosLocales): La tasa de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                End If

                If ImporteDeRetencion < 0 Then
                    Throw New System.ArgumentException("Error (ImpuestosLocales): El importe de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                End If

                ' The new entry goes at index Length, and the three parallel arrays grow together;
                ' on the first call Length is 1, so the tax lands at index 1 and index 0 stays
                ' empty.
                Dim posRetenido As Integer = vImpLocRetenido.Length


                ReDim Preserve vImpLocRetenido(posRetenido)

                ReDim Preserve vImporteRetencion(posRetenido)

                ReDim Preserve vTasadeRetencion(posRetenido)

                vImpLocRetenido(posRetenido) = Impuesto.Trim()
                ' Importe and tasa are rounded to two decimals by formatting with FormatNumber and
                ' converting the text back to Double, e.g. 12.3456 becomes 12.35; the running
                ' total adds the same rounded importe, so it equals the sum of the stored entries.
                vImporteRetencion(posRetenido) = FormatNumber(ImporteDeRetencion, 2, , , TriState.UseDefault)
                vTasadeRetencion(posRetenido) = FormatNumber(TasaDeRetencion, 2, , , TriState.UseDefault)

                vTotaldeRetenciones = vTotaldeRetenciones + FormatNumber(ImporteDeRetencion, 2, , , TriState.UseDefault)

                re = True
            End Sub

            Public Sub AgregarImpuestoLocalTrasladado(Impuesto As String, TasaDeTraslado As Double, ImporteDeTraslado As Double)
                If Impuesto.Trim().Length = 0 Then
                    Throw New System.ArgumentException("Error (ImpuestosLocales): El nombre del impuesto local trasladado no se ha definido correctamente")
                End If

                If TasaDeTraslado < 0 Then
                    Throw New System.ArgumentException("Error (ImpuestosLocales): La tasa de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                End If

                If ImporteDeTraslado < 0 Then
                    Throw New System.ArgumentException("Error (ImpuestosLocales): El importe de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                End If

                ' Same append scheme as for retenciones, on the traslado arrays.
                Dim posTraslado As Integer = vImpLocTraslado.Length

                ReDim Preserve vImpLocTraslado(posTraslado)

                ReDim Preserve vImporteTraslado(posTraslado)

                ReDim Preserve vTasadeTraslado(posTraslado)

                vImpLocTraslado(posTraslado) = Impuesto.Trim()
                vImporteTraslado(posTraslado) = FormatNumber(ImporteDeTraslado, 2, , , TriState.UseDefault)
                ' The traslado rate is also kept to two decimals, and the total again adds the
                ' rounded importe.
                vTasadeTraslado(posTraslado) = FormatNumber(TasaDeTraslado, 2, , , TriState.UseDefault)

                vTotaldeTraslados = vTotaldeTraslados + FormatNumber(ImporteDeTraslado, 2, , , TriState.UseDefault)

                tr = True
            End Sub

            ''' <summary>
            ''' IsRead reports whether any retención was added and IsReadAt whether any traslado
            ''' was; the writer loops over the arrays directly instead of consulting these flags.
            ''' </summary>
            Public Function IsRead() As Boolean
                Return re
            End Function

            Public Function IsReadAt() As Boolean
                Return tr
            End Function


        End Class


        ''' <summary>
        ''' Electoral complement data: a fixed version, a process type, an optional committee type
        ''' and accounting id, and a list of entities. The entity array starts with an empty slot 0,
        ''' which Count includes and the writer skips.
        ''' </summary>
        Public Class INE

            Public Enum opINETipoAmbito
                Local
                Federal
            End Enum

            Public Enum opINETipoComite
                Ejecutivo_Nacional
                Ejecutivo_Estatal
                Directivo_Estatal
            End Enum

            Public Enum opINETipoProceso
                Ordinario
                Precampaña
                Campaña
            End Enum

            Private vEntidad(0) As INEEntidad
            Private vTipoComite As String = ""
            Private vTipoProceso As String = ""
            Private vIdContabilidad As Integer = -1
            Private vversion As String = "1.1"

            Public ReadOnly Property TipoProceso() As String
                Get
                    Return vTipoProceso
                End Get
            End Property

            Public ReadOnly Property TipoComite() As String
                Get
                    Return vTipoComite
                End Get
            End Property


            Public ReadOnly Property IdContabilidad() As Integer
                Get
                    Return vIdContabilidad
                End Get
            End Property


            Public ReadOnly Property Version As String
                Get
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' Enum names become the attribute text: TipoProceso keeps its name, and TipoComite has
            ''' underscores replaced by spaces, e.g. Ejecutivo_Nacional becomes "Ejecutivo
            ''' Nacional". TipoComite and IdContabilidad default to -1, meaning absent; only 0 to 2
            ''' are accepted for either enum.
            ''' </summary>
            Public Sub New(TipoProceso As opINETipoProceso, Optional TipoComite As opINETipoComite = -1, Optional IdContabilidad As Integer = -1)
                If TipoProceso < 0 Or TipoProceso > 2 Then
                    Throw New System.ArgumentException("Error (INE): El TipoProceso no tiene un valor permitido")
                End If
                vTipoProceso = TipoProceso.ToString()

                If TipoComite >= 0 Then
                    If TipoComite > 2 Then
                        Throw New System.ArgumentException("Error (INE): El TipoComite no tiene un valor permitido")
                    End If
                    vTipoComite = TipoComite.ToString().Replace("_", " ")
                End If

                vIdContabilidad = IdContabilidad
            End Sub
           

            ''' <summary>
            ''' Grows the array by one and stores the entity in the new last slot, so slot 0 stays
            ''' Nothing; the size check counts that empty slot.
            ''' </summary>
            Public Sub AgregarEntidad(Entidad As INEEntidad)
                If IsNothing(Entidad) Then
                    Throw New System.ArgumentException("Error (INE): No ha agregado un tipo Entidad válido")
                End If

                If vEntidad.Length >= 64 Then
                    Throw New System.ArgumentException("Error (INE): Solo pueden insertarse 64 registros de Entidad")

                End If

                ReDim Preserve vEntidad(vEntidad.Length)
                vEntidad(vEntidad.Length - 1) = Entidad
            End Sub

            ''' <summary>
            ''' One more than the number of entities added, because of the empty slot 0.
            ''' </summary>
            Public Function Count() As Integer
                Return vEntidad.Length
            End Function

            Public Function Value() As INEEntidad()
                Return vEntidad
            End Function


            ''' <summary>
            ''' One entity of the INE complement: a required ClaveEntidad, an optional Ambito (Local
            ''' or Federal, empty when absent) and a list of accounting ids whose slot 0 is an
            ''' unused 0.
            ''' </summary>
            Public Class INEEntidad
                Private vIdContabilidad(0) As Integer
                Private vClaveEntidad As String = ""
                Private vTipoAmbito As String = ""

                Public ReadOnly Property ClaveEntidad As String
                    Get
                        Return vClaveEntidad
                    End Get
                End Property

                Public ReadOnly Property TipoAmbito As String
                    Get
                        Return vTipoAmbito
                    End Get
                End Property


                ''' <summary>
                ''' Ambito defaults to -1, meaning absent; only 0 (Local) and 1 (Federal) are
                ''' accepted, and the name is stored as text.
                ''' </summary>
                Public Sub New(ClaveEntidad As String, Optional Ambito As opINETipoAmbito = -1)
                    If ClaveEntidad.Trim().Length = 0 Then
                        Throw New System.ArgumentException("Error (INEEntidad): No ha agregado una ClaveEntidad válida")
                    End If
                    vClaveEntidad = ClaveEntidad.Trim()

                    If Ambito >= 0 Then
                        If Ambito > 1 Then
                            Throw New System.ArgumentException("Error (INEEntidad): No ha agregado un TipoAmbito válido")
                        End If
                        vTipoAmbito = Ambito.ToString()
                    End If
                End Sub

                ''' <summary>
                ''' Ids are appended after the placeholder slot, with no range or duplicate check;
                ''' Count therefore exceeds the number of ids by one.
                ''' </summary>
                Public Sub AgregarContabilidad(IdContabilidad As Integer)
                    ReDim Preserve vIdContabilidad(vIdContabilidad.Length)
                    vIdContabilidad(vIdContabilidad.Length - 1) = IdContabilidad
                End Sub

                Public Function Count() As Integer
                    Return vIdContabilidad.Length
                End Function

                Public Function Value() As Integer()
                    Return vIdContabilidad
                End Function
            End Class
        End Class

    End Class


    ''' <summary>
    ''' Header data for the invoice, set once by the constructor and exposed only through read-only
    ''' properties. Optional numbers and enums use -1 and optional strings an empty string to mean
    ''' absent, and ValidarDatos and CFDiaXML test for exactly those values.
    ''' </summary>
    Public Class Comprobante
        Public Enum opTipoDeComprobante
            Ingreso
            Egreso
            Traslado
        End Enum

        Public Enum opMetodoDePago
            PUE
            PPD
        End Enum

        Private vCondicionesDePago As String = ""
        ''' <summary>
        ''' These defaults are the absent markers; vTipoDeComprobante, vSubTotal, vTotal, vMoneda
        ''' and vLugarExpedicion are always overwritten by the constructor.
        ''' </summary>
        Private vDescuento As Double = -1
        Private vFecha As Date
        Private vFolio As String = ""
        Private vFormaPago As String = ""
        Private vLugarExpedicion As String = ""
        Private vMetodoPago As opMetodoDePago = -1
        Private vMoneda As String = ""
        Private vSerie As String = ""
        Private vSubTotal As Double = -1
        Private vTipoCambio As Double = -1
        Private vTipoDeComprobante As opTipoDeComprobante = -1
        Private vTotal As Double = -1
        Private vConfirmacion As String = ""


        Public ReadOnly Property CondicionesDePago() As String
            Get
                Return vCondicionesDePago
            End Get
        End Property

        Public ReadOnly Property Descuento() As Double
            Get
                Return vDescuento
            End Get
        End Property

        Public ReadOnly Property Fecha() As Date
            Get
                Return vFecha
            End Get
        End Property

        Public ReadOnly Property Folio() As String
            Get
                Return vFolio
            End Get
        End Property

        Public ReadOnly Property FormaPago() As String
            Get
                Return vFormaPago
            End Get
        End Property

        Public ReadOnly Property LugarExpedicion() As String
            Get
                Return vLugarExpedicion
            End Get
        End Property

        Public ReadOnly Property MetodoPago() As opMetodoDePago
            Get
                Return vMetodoPago
            End Get
        End Property

        Public ReadOnly Property Moneda() As String
            Get
                Return vMoneda
            End Get
        End Property

        Public ReadOnly Property Confirmacion() As String
            Get
                Return vConfirmacion
            End Get
        End Property

        Public ReadOnly Property Serie() As String
            Get
                Return vSerie
            End Get
        End Property

        Public ReadOnly Property SubTotal() As Double
            Get
                Return vSubTotal
            End Get
        End Property

        Public ReadOnly Property TipoCambio() As Double
            Get
                Return vTipoCambio
            End Get
        End Property

        Public ReadOnly Property TipoDeComprobante() As opTipoDeComprobante
            Get
                Return vTipoDeComprobante
            End Get
        End Property

        Public ReadOnly Property Total() As Double
            Get
                Return vTotal
            End Get
        End Property
        

        ''' <summary>
        ''' Validates each value as it is stored and throws an ArgumentException at the first bad
        ''' one. The checks are per field only; relations between fields, such as Descuento against
        ''' SubTotal or TipoCambio against Moneda, are left to ValidarDatos.
        ''' </summary>
        Public Sub New(Fecha As Date, SubTotal As Double, Total As Double, Moneda As String, FormaPago As String, TipoDeComprobante As opTipoDeComprobante, LugarExpedicion As String, _
                           Optional Folio As String = "", Optional Serie As String = "", Optional CondicionesDePago As String = "", _
                           Optional MetodoPago As opMetodoDePago = -1, Optional Descuento As Double = -1, Optional TipoCambio As Double = -1, Optional Confirmacion As String = "")

            If IsDate(Fecha) = False Then
                Throw New System.ArgumentException("Error (Comprobante): El campo Fecha debe contener un dato de tipo date/time")
            End If

            vFecha = Fecha

            ' SubTotal, Total and Descuento use the Moneda rule of catCFDI_Decimal and TipoCambio
            ' the Seis_Decimales rule; what each rule accepts is decided by that function.
            If catCFDI_Decimal(SubTotal, opCATCFDI_Decimal.Moneda) = False Then
                Throw New System.ArgumentException("Error (Comprobante): El campo SubTotal no puede ser menor a cero y como máximo solo puede tener 6 decimales")
            End If

            vSubTotal = SubTotal

            If catCFDI_Decimal(Total, opCATCFDI_Decimal.Moneda) = False Then
                Throw New System.ArgumentException("Error (Comprobante): El campo Total no puede ser menor a cero y como máximo solo puede tener 6 decimales")
            End If

            vTotal = Total

            If Moneda.Trim().Length = 0 Then
                Throw New System.ArgumentException("Error (Comprobante): El campo Moneda debe contener caracteres")
            End If

            vMoneda = Moneda.Trim()

            ' An enum parameter can still receive any integer, so only 0 to 2 (Ingreso, Egreso,
            ' Traslado) are accepted.
            If TipoDeComprobante > 2 Or TipoDeComprobante < 0 Then
                Throw New System.ArgumentException("Error (Comprobante): El campo TipoDeComprobante del Comprobante debe comprender entre la opcion 'Ingreso', 'Egreso', 'Traslado', 'Nomina' y 'Pago'")
            End If
            
            vTipoDeComprobante = TipoDeComprobante

            ' LugarExpedicion must pass IsNumeric and be exactly five characters after trimming:
            ' "01000" passes, "1000" fails.
            If IsNumeric(LugarExpedicion.Trim()) = False Or (IsNumeric(LugarExpedicion.Trim()) = True And LugarExpedicion.Trim().Length <> 5) Then
                Throw New System.ArgumentException("Error (Comprobante): El campo LugarExpedicion debe tener como valor un Código Postal")
            End If

            vLugarExpedicion = LugarExpedicion.Trim()

            If Folio.Trim().Length > 0 Then
                If catCFDI_String(Folio.Trim(), opCATCFDI_String.Folio) = False Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo Folio contiene caracteres ó cantidad de caracteres no permitidos")
                End If
            
                vFolio = Folio.Trim()
            End If

            If Serie.Trim().Length > 0 Then
                If catCFDI_String(Serie.Trim(), opCATCFDI_String.Serie) = False Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo Folio contiene caracteres ó cantidad de caracteres no permitidos")
                End If
            
                vSerie = Serie.Trim()
            End If

            If CondicionesDePago.Length > 0 Then
                If catCFDI_String(CondicionesDePago.Trim(), opCATCFDI_String.CondicionesDePago) = False Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo CondicionesDePago contiene caracteres ó cantidad de caracteres no permitidos")
                End If

                vCondicionesDePago = CondicionesDePago.Trim()
            End If

            ' FormaPago may be blank only for Traslado; it is stored upper-cased and trimmed, and
            ' an empty value is left out of the XML.
            If FormaPago.Trim().Length = 0 And TipoDeComprobante <> opTipoDeComprobante.Traslado Then
                Throw New System.ArgumentException("Error (Comprobante): El campo FormaPago no cumple con el requisito")
            End If

            vFormaPago = FormaPago.ToUpper().Trim()


            ' Only 0 (PUE) and 1 (PPD) are accepted; the -1 default keeps the field absent.
            If MetodoPago > -1 Then
                If MetodoPago < 0 Or MetodoPago > 1 Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo MetodoPago debe comprender entre la opcion 'PUE' y 'PPD'")
                End If
                vMetodoPago = MetodoPago
            End If

            ' A negative discount other than -1 is not stored, so it is treated the same as no
            ' discount.
            If Descuento >= 0 Then
                If catCFDI_Decimal(Descuento, opCATCFDI_Decimal.Moneda) = False Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo Descuento no puede ser menor a cero y como máximo solo puede tener 6 decimales")
                End If

                vDescuento = Descuento
            End If

            ' Any value above -1 counts as supplied, so a value such as -0.5 also reaches
            ' catCFDI_Decimal.
            If TipoCambio > -1 Then
                If catCFDI_Decimal(TipoCambio, opCATCFDI_Decimal.Seis_Decimales) = False Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo TipoCambio del Comprobante debe ser mayor a 0")
                End If

                vTipoCambio = TipoCambio
            End If

            If Confirmacion.Trim().Length > 0 Then
                If catCFDI_String(Confirmacion.Trim(), opCATCFDI_String.Confirmacion) = False Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo Confirmacion contiene caracteres ó cantidad de caracteres no permitidos")
                End If

                vConfirmacion = Confirmacion.Trim()
            End If

        End Sub
    End Class


    ''' <summary>
    ''' Result record returned by ResultadosCFDI; FuncionLecturaXMLResCFDI fills its fields.
    ''' </summary>
    Public Structure resCFDI
        Dim Leyenda As String
        Dim RfcProvCertif As String
        Dim UUID As String
        Dim CadenaOriginal As String
        Dim SelloSAT As String
        Dim SelloCFD As String
        Dim FechaTimbrado As Date
        Dim NoCertificadoSAT As String
        Dim NoCertificado As String
        Dim Version As String
    End Structure


    ''' <summary>
    ''' Related-document list: one TipoRelacion, stored trimmed and upper-cased, and any number of
    ''' UUIDs in insertion order. Duplicate UUIDs are not checked for.
    ''' </summary>
    Public Class CfdiRelacionados
        Private vUUID As New ArrayList
        Private vTipoRelacion As String = ""

        Public Sub New(TipoRelacion As String)
            If TipoRelacion.Trim().Length = 0 Then
                Throw New System.ArgumentException("Error (CfdiRelacionados): El campo TipoRelacion debe contener un valor permitido")
            Else
                vTipoRelacion = TipoRelacion.Trim().ToUpper()
            End If
        End Sub

        Public Sub AgregarUUID(UUID As String)
            If catCFDI_String(UUID.Trim().ToUpper(), opCATCFDI_String.UUID) = False Then
                Throw New System.ArgumentException("Error (CfdiRelacionados): El campo UUID del nodo CfdiRelacionado no cumple con el requisito")
            End If

            ' UUIDs are stored trimmed and upper-cased, the same form catCFDI_String checked.
            vUUID.Add(UUID.Trim().ToUpper())
        End Sub

        ''' <summary>
        ''' Returned as Long although the list count is an Integer; callers loop from 0 to Count -
        ''' 1.
        ''' </summary>
        Public Function Count() As Long
            Return vUUID.Count
        End Function

        ''' <summary>
        ''' Out-of-range indexes throw from the ArrayList indexer.
        ''' </summary>
        Public Function Value(Item As Integer) As String
            Return vUUID(Item)
        End Function

        Public ReadOnly Property TipoRelacion() As String
            Get
                Return vTipoRelacion
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Ordered list of concept rows; each AgregarConcepto call validates one row and appends it,
    ''' and Read hands rows back by 0-based index.
    ''' </summary>
    Public Class Conceptos


        Private vConceptos As New ArrayList

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Validates each argument, fills a resConcepto and appends it; nothing is stored if any
        ''' check throws. Row numbers in the messages are Count + 1, the 1-based position the new
        ''' row would take.
        ''' </summary>
        Public Sub AgregarConcepto(ClaveProdServ As String, Cantidad As Double, ClaveUnidad As String, Descripcion As String, ValorUnitario As Double, Importe As Double, _
                                   Optional NoIdentificacion As String = "", Optional Unidad As String = "", Optional Descuento As Double = -1, Optional Nodo_Impuestos As evvizo.xml.CFDI.Conceptos.Impuestos = Nothing, _
                                   Optional Nodo_InformacionAduanera As evvizo.xml.CFDI.Conceptos.InformacionAduanera = Nothing, Optional Nodo_CuentaPredial As evvizo.xml.CFDI.Conceptos.CuentaPredial = Nothing, _
                                   Optional Nodo_InstitucionEducativa As evvizo.xml.CFDI.Conceptos.InstitucionEducativa = Nothing)

            Dim objConcepto As New resConcepto

            ' IsNumeric is applied to the raw value, and the key is then stored trimmed and
            ' upper-cased.
            If IsNumeric(ClaveProdServ) = False Then
                Throw New System.ArgumentException("Error (Conceptos): El campo ClaveProdSer del nodo Concepto no tiene un valor permitido")
            End If
            objConcepto.ClaveProdServ = ClaveProdServ.Trim.ToUpper


            'ESTO EN BASE A INDICACIONES DE LA OPCION QUE PROPORCIONO EL SAT
            If Cantidad < 0.000001 Then
                ' Zero and negative quantities fall below 0.000001 and are refused before the
                ' decimal-count check.
                Throw New System.ArgumentException("Error (Conceptos): El campo Cantidad del nodo Concepto debe ser mayor ó igual a 0.000001")
            End If

            If catCFDI_Decimal(Cantidad, opCATCFDI_Decimal.Seis_Decimales) = False Then
                Throw New System.ArgumentException("Error (Conceptos): El campo Cantidad del nodo Concepto no cumple con el requisito (Fila: " + CStr(vConceptos.Count + 1) + ")")
            End If

            objConcepto.Cantidad = Cantidad


            If ClaveUnidad.Trim().Length = 0 Then
                Throw New System.ArgumentException("Error (Conceptos): El campo ClaveUnidad del nodo Concepto no tiene un valor permitido (Fila: " + CStr(vConceptos.Count + 1) + ")")
            End If

            objConcepto.ClaveUnidad = ClaveUnidad.Trim().ToUpper()

            If Descripcion.Trim().Length = 0 Then
                Throw New System.ArgumentException("Error (Conceptos): El campo Descripción del nodo Concepto debe contener mínimo un caracter (Fila: " + CStr(vConceptos.Count + 1) + ")")
            End If

            If catCFDI_String(Descripcion.Trim(), opCATCFDI_String.Descripcion) = False Then
                Throw New System.ArgumentException("Error (Conceptos): El campo Descripción del nodo Concepto no tiene un valor permitido (Fila: " + CStr(vConceptos.Count + 1) + ")")
            End If

            objConcepto.Descripcion = Descripcion.Trim()

            If catCFDI_Decimal(ValorUnitario, opCATCFDI_Decimal.Moneda) = False Then
                Throw New System.ArgumentException("Error (Conceptos): El campo ValorUnitario del nodo Concepto no puede ser menor a cero y solo puede tener 2 decimales (Fila: " + CStr(vConceptos.Count + 1) + ")")
            End If

            objConcepto.ValorUnitario = ValorUnitario

            If catCFDI_Decimal(Importe, opCATCFDI_Decimal.Moneda) = False Then
                Throw New System.ArgumentException("Error (Conceptos): El campo ValorUnitario del nodo Concepto no puede ser menor a cero y solo puede tener 2 decimales (Fila: " + CStr(vConceptos.Count + 1) + ")")
            End If

            objConcepto.Importe = Importe

            ' Descuento is checked only when above -1 and stored as passed, so -1 stays the absent
            ' marker that ValidarDatos and CFDiaXML test for.
            If Descuento > -1 Then
                If catCFDI_Decimal(Descuento, opCATCFDI_Decimal.Moneda) = False Then
                    Throw New System.ArgumentException("Error (Conceptos): El campo Descuento del nodo Concepto no puede ser menor a cero y solo puede tener 2 decimales (Fila: " + CStr(vConceptos.Count + 1) + ")")
                End If
            End If

            objConcepto.Descuento = Descuento

            If NoIdentificacion.Trim().Length > 0 Then
                If catCFDI_String(NoIdentificacion.Trim(), opCATCFDI_String.NoIdentificacion) = False Then
                    Throw New System.ArgumentException("Error (Conceptos): El campo NoIdentificacion del nodo Concepto no tiene un valor permitido (Fila: " + CStr(vConceptos.Count + 1) + ")")
                End If
            End If

            objConcepto.NoIdentificacion = NoIdentificacion.Trim()


            If Unidad.Trim().Length > 0 Then
                If catCFDI_String(Unidad.Trim(), opCATCFDI_String.Unidad) = False Then
                    Throw New System.ArgumentException("Error (Conceptos): El campo NoIdentificacion del nodo Concepto no tiene un valor permitido (Fila: " + CStr(vConceptos.Count + 1) + ")")
                End If
            End If

            objConcepto.Unidad = Unidad.Trim()

            ' Optional nodes are stored by reference, so changes made to those objects after this
            ' call still appear when the file is written.
            If IsNothing(Nodo_CuentaPredial) = False Then
                objConcepto.vCuentaPredial = Nodo_CuentaPredial
            End If

            If IsNothing(Nodo_InformacionAduanera) = False Then
                objConcepto.vInformacionAduanera = Nodo_InformacionAduanera
            End If

            If IsNothing(Nodo_InstitucionEducativa) = False Then
                objConcepto.vInstitucionEducativa = Nodo_InstitucionEducativa
            End If

            If IsNothing(Nodo_Impuestos) = False Then
                objConcepto.vImpuestos = Nodo_Impuestos
            End If

            vConceptos.Add(objConcepto)
        End Sub

        Public Function Count() As Integer
            Return vConceptos.Count
        End Function

        ''' <summary>
        ''' The stored structure is unboxed, so the caller gets a copy and editing its fields does
        ''' not change the stored row. Out-of-range indexes throw from the ArrayList indexer.
        ''' </summary>
        Public Function Read(Item As Integer) As resConcepto
            Dim obj = vConceptos(Item)

            If obj Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(obj, resConcepto)
            End If
        End Function


        ''' <summary>
        ''' Value type holding one concept row; its Descuento uses -1 for absent and its four node
        ''' fields are Nothing unless supplied.
        ''' </summary>
        Public Structure resConcepto
            Dim ClaveProdServ As String
            Dim ClaveUnidad As String
            Dim Cantidad As Double
            Dim Unidad As String
            Dim NoIdentificacion As String
            Dim Descripcion As String
            Dim ValorUnitario As Double
            Dim Importe As Double
            Dim Descuento As Double
            Dim vImpuestos As evvizo.xml.CFDI.Conceptos.Impuestos
            Dim vInformacionAduanera As evvizo.xml.CFDI.Conceptos.InformacionAduanera
            Dim vCuentaPredial As evvizo.xml.CFDI.Conceptos.CuentaPredial
            Dim vInstitucionEducativa As evvizo.xml.CFDI.Conceptos.InstitucionEducativa

        End Structure


        ''' <summary>
        ''' Single property-account number for one concept, stored trimmed after the CuentaPredial
        ''' rule of catCFDI_String accepts it.
        ''' </summary>
        Public Class CuentaPredial
            Private vnumero As String = ""

            Public Sub New(Numero As String)
                If catCFDI_String(Numero.Trim(), opCATCFDI_String.CuentaPredial) = False Then
                    Throw New System.ArgumentException("Error (CuentaPredial): El campo Numero de nodo CuentaPredial no cumple con el requisito")
                End If
                vnumero = Numero.Trim()
            End Sub

            Public ReadOnly Property Numero() As String
                Get
                    Return vnumero
                End Get
            End Property


        End Class


        ''' <summary>
        ''' List of customs document numbers for one concept, stored trimmed and upper-cased in
        ''' insertion order, with no duplicate check; CFDiaXML writes one element per number.
        ''' </summary>
        Public Class InformacionAduanera

            Private vNumeroPedimento As New ArrayList

            Public Sub New()


            End Sub

            Public Sub AgregarPedimento(NumeroPedimento As String)
                If catCFDI_String(NumeroPedimento.Trim(), opCATCFDI_String.NumeroPedimento) = False Then
                    Throw New System.ArgumentException("Error (InformacionAduanera): El campo NumeroPedimento no cumple con el requisito")
                End If

                vNumeroPedimento.Add(NumeroPedimento.Trim().ToUpper())
            End Sub

            Public Function Count() As Integer
                Return vNumeroPedimento.Count
            End Function

            Public Function NumeroPedimento(Item As Integer) As String
                Return vNumeroPedimento(Item)
            End Function

        End Class


        ''' <summary>
        ''' Data for the per-concept educational-institution complement, with a fixed version. Its
        ''' presence on any concept also makes CFDiaXML declare the iedu namespace and schema on the
        ''' root.
        ''' </summary>
        Public Class InstitucionEducativa
            Public Enum opnivelEducativo
                Preescolar
                Primaria
                Secundaria
                Profesional_técnico
                Bachillerato_o_su_equivalente
            End Enum

            Private vautRVOE As String
            Private vCURP As String
            Private vnivelEducativo As String
            Private vnombreAlumno As String
            Private vrfcPago As String
            Private vversion As String = "1.0"

            Public ReadOnly Property autRVOE() As String
                Get
                    Return vautRVOE
                End Get
            End Property

            Public ReadOnly Property CURP() As String
                Get
                    Return vCURP
                End Get
            End Property


            Public ReadOnly Property nivelEducativo() As String
                Get
                    Return vnivelEducativo
                End Get
            End Property

            Public ReadOnly Property nombreAlumno() As String
                Get
                    Return vnombreAlumno
                End Get
            End Property


            Public ReadOnly Property rfcPago() As String
                Get
                    Return vrfcPago
                End Get
            End Property

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property


            ''' <summary>
            ''' nivelEducativo is stored as its enum name with underscores turned into spaces, e.g.
            ''' Bachillerato_o_su_equivalente becomes "Bachillerato o su equivalente". CURP and
            ''' rfcPago are stored trimmed and upper-cased after catCFDI_String accepts them.
            ''' </summary>
            Public Sub New(nombreAlumno As String, CURP As String, nivelEducativo As opnivelEducativo, autRVOE As String, rfcPago As String)
                If nombreAlumno.Trim().Length = 0 Then
                    Throw New System.ArgumentException("Error (InstitucionEducativa): El campo nombreAlumno debe contener como mínimo un caracter")
                End If

                vnombreAlumno = nombreAlumno.Trim()

                If catCFDI_String(CURP.Trim().ToUpper(), opCATCFDI_String.CURP) = False Then
                    Throw New System.ArgumentException("Error (InstitucionEducativa): El campo CURP debe contener 18 caracteres")
                End If

                vCURP = CURP.Trim().ToUpper()

                If Not (nivelEducativo >= 0 Or nivelEducativo <= 4) Then
                    Throw New System.ArgumentException("Error (InstitucionEducativa): El campo nivelEducativo no se ha establecido correctamente")
                End If

                vnivelEducativo = nivelEducativo.ToString().Replace("_", " ")

                If autRVOE.Trim().Length = 0 Then
                    Throw New System.ArgumentException("Error (InstitucionEducativa): El campo autRVOE debe contener como mínimo un caracter")
                End If

                vautRVOE = autRVOE.Trim()

                If catCFDI_String(rfcPago.Trim().ToUpper(), opCATCFDI_String.RFC) = False Then
                    Throw New System.ArgumentException("Error (InstitucionEducativa): El campo rfcPago no cumple con el requisito de un RFC")
                End If

                vrfcPago = rfcPago.Trim().ToUpper()
            End Sub
        End Class


        ''' <summary>
        ''' A concept's taxes in two lists: retenciones (Count and Value) and traslados (CountAt and
        ''' ValueAt). Entries hold the impuesto as its three-digit code and TipoFactor as the enum
        ''' name Tasa, Cuota or Exento, which ValidarDatos and CFDiaXML compare in lower case.
        ''' </summary>
        Public Class Impuestos

            Public Enum opImpuestosRetencion
                ISR
                IVA
                IEPS
            End Enum

            Public Enum opImpuestosTraslado
                IEPS
                IVA
            End Enum

            Public Enum opImpuestosTipoFactor
                Tasa
                Cuota
                Exento
            End Enum

            Public Structure resImpuestos
                Dim Base As Double
                Dim Impuesto As String
                Dim TipoFactor As String
                Dim TasaOCuota As Double
                Dim Importe As Double
            End Structure

            Private impret As New ArrayList
            Private imptr As New ArrayList

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Maps ISR to 001, IVA to 002 and IEPS to 003. Every argument is required; TasaOCuota
            ''' is checked only for Tasa or Cuota, so an Exento retención stores it unchecked, and
            ''' ValidarDatos later refuses Exento retenciones.
            ''' </summary>
            Public Sub AgregarRetencion(Impuesto As opImpuestosRetencion, [Base] As Double, TipoFactor As opImpuestosTipoFactor, TasaOCuota As Double, [Importe] As Double)
                Dim obj As New resImpuestos

                If Impuesto < 0 Or Impuesto > 2 Then
                    Throw New System.ArgumentException("Error (Impuestos): El campo Impuesto del nodo Retencion no se ha definido correctamente")
                End If

                Select Case Impuesto

                    Case opImpuestosRetencion.ISR
                        obj.Impuesto = "001"

                    Case opImpuestosRetencion.IVA
                        obj.Impuesto = "002"

                    Case opImpuestosRetencion.IEPS
                        obj.Impuesto = "003"
                End Select


                If catCFDI_Decimal(Base, opCATCFDI_Decimal.Seis_Decimales) = False Then
                    Throw New System.ArgumentException("Error (Impuestos): El campo Base del nodo Retencion no cumple con el requisito")
                End If

                obj.Base = Base


                If TipoFactor < 0 Or TipoFactor > 2 Then
                    Throw New System.ArgumentException("Error (Impuestos): El campo TipoFactor del nodo Retencion debe comprender entre los valores 'Tasa', 'Cuota' y 'Exento'")
                End If

                obj.TipoFactor = TipoFactor.ToString()

                If TipoFactor = opImpuestosTipoFactor.Tasa Then
                    If catCFDI_Decimal(TasaOCuota, opCATCFDI_Decimal.Seis_Decimales) = False Then
                        Throw New System.ArgumentException("Error (Impuestos): El campo TasaOCuota del nodo Retencion no cumple con el requisito")
                    End If

                ElseIf TipoFactor = opImpuestosTipoFactor.Cuota Then
                    If catCFDI_Decimal(TasaOCuota, opCATCFDI_Decimal.Seis_Decimales) = False Then
                        Throw New System.ArgumentException("Error (Impuestos): El campo TasaOCuota del nodo Retencion no cumple con el requisito")
                    End If
                End If

                obj.TasaOCuota = TasaOCuota

                If catCFDI_Decimal(Importe, opCATCFDI_Decimal.Moneda) = False Then
                    Throw New System.ArgumentException("Error (Impuestos): El campo Importe del nodo Retencion no cumple con el requisito")
                End If

                obj.Importe = Importe

                impret.Add(obj)
            End Sub

            ''' <summary>
            ''' Enum order differs from the codes here: IEPS (0) maps to 003 and IVA (1) to 002.
            ''' TasaOCuota and Importe default to -1 and are stored as exactly -1 whenever they are
            ''' not above -1, which is how ValidarDatos and CFDiaXML recognize an omitted value.
            ''' </summary>
            Public Sub AgregarTraslado(Impuesto As opImpuestosTraslado, Base As Double, TipoFactor As opImpuestosTipoFactor, Optional TasaOCuota As Double = -1, Optional Importe As Double = -1)
                Dim obj As New resImpuestos

                If Impuesto < 0 Or Impuesto > 1 Then
                    Throw New System.ArgumentException("Error (Impuestos): El campo Impuesto del nodo Traslado no se ha definido correctamente")
                End If

                Select Case Impuesto

                    Case opImpuestosTraslado.IEPS
                        obj.Impuesto = "003"

                    Case opImpuestosTraslado.IVA
                        obj.Impuesto = "002"

                End Select

                If catCFDI_Decimal(Base, opCATCFDI_Decimal.Seis_Decimales) = False Then
                    Throw New System.ArgumentException("Error (Impuestos): El campo Base del nodo Traslado no cumple con el requisito")
                End If

                obj.Base = Base

                If TipoFactor < 0 Or TipoFactor > 2 Then
                    Throw New System.ArgumentException("Error (Impuestos): El campo TipoFactor del nodo Traslado debe comprender entre los valores 'Tasa', 'Cuota' y 'Exento'")
                End If

                obj.TipoFactor = TipoFactor.ToString()

                If TasaOCuota > -1 Then
                    If TipoFactor = opImpuestosTipoFactor.Tasa Then
                        If catCFDI_Decimal(TasaOCuota, opCATCFDI_Decimal.Seis_Decimales) = False Then
                            Throw New System.ArgumentException("Error (Impuestos): El campo TasaOCuota del nodo Traslado no cumple con el requisito")
                        End If

                    ElseIf TipoFactor = opImpuestosTipoFactor.Cuota Then

                        If catCFDI_Decimal(TasaOCuota, opCATCFDI_Decimal.Seis_Decimales) = False Then
                            Throw New System.ArgumentException("Error (Impuestos): El campo TasaOCuota del nodo Traslado no cumple con el requisito")
                        End If
                    End If
                    obj.TasaOCuota = TasaOCuota
                Else
                    obj.TasaOCuota = -1
                End If

                If Importe > -1 Then
                    If catCFDI_Decimal(Importe, opCATCFDI_Decimal.Moneda) = False Then
                        Throw New System.ArgumentException("Error (Impuestos): El campo Importe del nodo Traslado no cumple con el requisito")
                    End If
                    obj.Importe = Importe
                Else
                    obj.Importe = -1
                End If


                imptr.Add(obj)
            End Sub

            Public Function Count() As Integer
                Return impret.Count
            End Function

            Public Function CountAt() As Integer
                Return imptr.Count
            End Function

            ''' <summary>
            ''' Unboxes the stored structure, so the caller receives a copy; ValueAt does the same
            ''' for traslados.
            ''' </summary>
            Public Function Value(Item As Integer) As resImpuestos
                Dim obj = impret(Item)

                If obj Is Nothing Then
                    Return Nothing
                Else
                    Return DirectCast(obj, resImpuestos)
                End If
            End Function

            Public Function ValueAt(Item As Integer) As resImpuestos
                Dim obj = imptr(Item)

                If obj Is Nothing Then
                    Return Nothing
                Else
                    Return DirectCast(obj, resImpuestos)
                End If
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Issuer data: a required RFC, stored trimmed and upper-cased, a numeric RegimenFiscal and an
    ''' optional Nombre that stays empty when blank.
    ''' </summary>
    Public Class Emisor
        Private vNombre As String = ""
        Private vRegimenFiscal As String = ""
        Private vRfc As String = ""
      

        Public Sub New(Rfc As String, RegimenFiscal As String, Optional Nombre As String = "")
            'VALIDACION 23

            If catCFDI_String(Rfc.Trim().ToUpper(), opCATCFDI_String.RFC) = False Then
                Throw New System.ArgumentException("Error (Emisor): El campo Rfc no cumple con el requisito")
            End If

            vRfc = Rfc.Trim().ToUpper()

            'VALIDACION 99
            If Nombre.Trim().Length > 0 Then
                If catCFDI_String(Nombre.Trim(), opCATCFDI_String.Nombre) = False Then
                    Throw New System.ArgumentException("Error (Emisor): El campo Nombre contiene caracteres no permitidos ó excede el límite de caracteres permitidos")
                End If
                
                vNombre = Nombre.Trim()
            End If

            ' IsNumeric is applied before trimming; the value is then stored trimmed and
            ' upper-cased.
            If IsNumeric(RegimenFiscal) = False Then
                Throw New System.ArgumentException("Error (Emisor): El RegimenFiscal no contiene un valor permitido")
            End If

            vRegimenFiscal = RegimenFiscal.Trim().ToUpper()
        End Sub


        Public ReadOnly Property Nombre() As String
            Get
                Return vNombre
            End Get
        End Property

        Public ReadOnly Property Rfc() As String
            Get
                Return vRfc
            End Get
        End Property

        Public ReadOnly Property RegimenFiscal() As String
            Get
                Return vRegimenFiscal
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Recipient data: RFC and UsoCFDI are required, while Nombre, ResidenciaFiscal and
    ''' NumRegIdTrib stay empty when blank. Whether the last two may or must be present is decided
    ''' in ValidarDatos from the RFC.
    ''' </summary>
    Public Class Receptor
        Private vNombre As String = ""
        Private vRegimenFiscal As String = ""
        Private vRfc As String = ""
        Private vUsoCFDI As String = ""
        Private vNumRegIdTrib As String = ""
        Private vResidenciaFiscal As String = ""

        Public Sub New(Rfc As String, UsoCFDI As String, Optional Nombre As String = "", Optional ResidenciaFiscal As String = "", _
               Optional NumRegIdTrib As String = "")
            'VALIDACION 23

            If catCFDI_String(Rfc.Trim().ToUpper(), opCATCFDI_String.RFC) = False Then
                Throw New System.ArgumentException("Error (Receptor): El campo Rfc del nodo Receptor no cumple con el requisito")
            End If

            vRfc = Rfc.Trim().ToUpper()


            If UsoCFDI.Trim().Length = 0 Then
                Throw New System.ArgumentException("Error (Receptor): El campo UsoCFDI del nodo Receptor no contiene ningun valor")
            End If

            vUsoCFDI = UsoCFDI.Trim()

            'VALIDACION 1000
            If Nombre.Trim().Length > 0 Then
                If catCFDI_String(Nombre.Trim(), opCATCFDI_String.Nombre) = False Then
                    Throw New System.ArgumentException("Error (Receptor): El campo Nombre del nodo Receptor contiene caracteres no permitidos ó excede el límite de caracteres permitidos")
                End If
               
                vNombre = Nombre.Trim()
            End If

            If ResidenciaFiscal.Trim().Length > 0 Then
                ' Char.IsLetter takes a single Char, so the string is converted and only its first
                ' character is tested; "MEX" is checked as "M".
                If Char.IsLetter(ResidenciaFiscal.Trim().ToUpper()) = False Then
                    Throw New System.ArgumentException("Error (Receptor): El campo ResidenciaFiscal del nodo Receptor solo permite letras")
                End If

                vResidenciaFiscal = ResidenciaFiscal.Trim().ToUpper()
            End If

            If NumRegIdTrib.Trim().Length > 0 Then
                ' Length is measured after trimming, so at most 40 characters are kept.
                If NumRegIdTrib.Trim().Length > 40 Then
                    Throw New System.ArgumentException("Error (Receptor): El campo NumRegIdTrib del nodo Receptor no puede exceder los 40 caracteres")
                End If

                vNumRegIdTrib = NumRegIdTrib.Trim()
            End If

        End Sub

        Public ReadOnly Property Nombre() As String
            Get
                Return vNombre
            End Get
        End Property

        Public ReadOnly Property Rfc() As String
            Get
                Return vRfc
            End Get
        End Property

        Public ReadOnly Property UsoCFDI() As String
            Get
                Return vUsoCFDI
            End Get
        End Property

        Public ReadOnly Property ResidenciaFiscal() As String
            Get
                Return vResidenciaFiscal
            End Get
        End Property

        Public ReadOnly Property NumRegIdTrib() As String
            Get
                Return vNumRegIdTrib
            End Get
        End Property
       
    End Class
End Class
