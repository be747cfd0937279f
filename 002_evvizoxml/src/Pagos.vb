Imports System.Globalization
Imports System.Xml

''' <summary>
''' Clase para la creación del complemento para Recepción de Pagos 
''' </summary>
''' <remarks></remarks>
Public Class Pagos

	''' <summary>
	''' Crear XML Cfdi - Recepción de Pagos
	''' </summary>
	''' <param name="ArchivoXML">Archivo de salida</param>
	''' <param name="Certificado">Certificado en formato *.cer</param>
	''' <param name="LlavePrivadaKey">Llave privada en formato *.key</param>
	''' <param name="PasswordLlavePrivadaKey">Contraseña de la llave privada en formato *.key</param>
	''' <param name="Comprobante">Clase de Comprobante</param>
	''' <param name="Emisor">Clase de Emisor</param>
	''' <param name="Receptor">Clase de Receptor</param>
	''' <param name="Complemento">Clase de Complemento</param>
	''' <param name="CfdiRelacionados">Clase opcional de CfdiRelacionado</param>
	''' <param name="CrearCadenaOnLine">Opcional - Crear cadena en Línea</param>
	''' <returns></returns>
	Public Function CrearPago(ArchivoXML As String,
	                        Certificado As String,
	                        LlavePrivadaKey As String,
	                        PasswordLlavePrivadaKey As String,
	                        Comprobante As Comprobante,
	                        Emisor As Emisor,
	                        Receptor As Receptor,
	                        Complemento As Complemento,
	                        Optional CfdiRelacionados As CfdiRelacionados = Nothing,
	                        Optional CrearCadenaOnLine As Boolean = False) As Boolean

		' These checks run before anything is built, so no file is written when the
		' certificate, key or password is missing.
		If Certificado.Trim.ToLower.EndsWith("cer") = False Then Throw New ArgumentException("Error (Pagos): El certificado debe contener una extensión *.cer")
		If IO.File.Exists(Certificado.Trim.ToLower) = False Then Throw New ArgumentException("Error (Pagos): La ruta del certificado no existe")
		If LlavePrivadaKey.Trim.ToLower.EndsWith("key") = False Then Throw New ArgumentException("Error (Pagos): La llave privada debe contener una extensión *.key")
		If IO.File.Exists(LlavePrivadaKey.Trim.ToLower) = False Then Throw New ArgumentException("Error (Pagos): La ruta de la llave privada no existe")
		If PasswordLlavePrivadaKey.Length <= 0 Then Throw New ArgumentException("Error (Pagos): La contraseña de la llave privada no ha sido establecida")


		' Every failure is thrown from ValidarDatos, so this function either returns True or
		' throws; it never returns False.
		ValidarDatos(ArchivoXML, Certificado, LlavePrivadaKey, PasswordLlavePrivadaKey, Comprobante, Emisor, Receptor, Complemento, CfdiRelacionados, CrearCadenaOnLine)
		Return True
	End Function

	''' <summary>
	''' This runs the business checks first, then builds and signs the XML, then validates the
	''' written file. Every failure surfaces as an ArgumentException whose message is prefixed
	''' by its stage.
	''' </summary>
	Private Sub ValidarDatos(ArchivoXML As String,
	                         Certificado As String,
	                         Llave As String,
	                         Pass As String,
	                         c As Comprobante,
	                         em As Emisor,
	                         r As Receptor,
	                         com As Complemento,
	                         t As CfdiRelacionados,
	                         Optional online As Boolean = False)

		' FormatNumber and the numeric checks below use the current thread culture. This
		' setting stays on the calling thread after the method returns, and PagosaXML sets it
		' again.
		System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")

		If com.FormaDePagoP.Trim = "99" Then Throw New ArgumentException("Error (Validación): El campo FormaDePagoP del nodo Pagos.Pago debe ser diferente a '99'")
		If com.MonedaP.Trim.ToUpper = "XXX" Then Throw New ArgumentException("Error (Validación): El campo MonedaP del nodo Pagos.Pago debe ser diferente a 'XXX'")
		' -1 is the "not given" marker for TipoCambioP. Any other value, including 0, counts
		' as present and is refused when MonedaP is MXN.
		If com.MonedaP.Trim.ToUpper = "MXN" AndAlso Math.Round(com.TipoCambioP, 2) > -1 Then Throw New ArgumentException("Error (Validación): El campo TipoCambioP del nodo Pagos.Pago no debe existir cuando el campo MonedaP es 'MXN'")


		' The bank chain fields are all-or-none. With TipoCadPago empty, none of SelloPago,
		' CertPago or CadPago may be set. With it set, all three must be non-empty.
		If com.TipoCadPago.Trim.Length = 0 Then
			If com.SelloPago.Trim.Length > 0 Or com.CertPago.Trim.Length > 0 Or com.CadPago.Trim.Length > 0 Then Throw New ArgumentException("Error (Validación): Cuando el campo TipoCadPago no es bancarizado, los campos 'SelloPago', 'CertPago' y 'CadPago' no deben existir")
		Else
			If com.SelloPago.Trim.Length = 0 Or com.CertPago.Trim.Length = 0 Or com.CadPago.Trim.Length = 0 Then Throw New ArgumentException("Error (Validación): Cuando el campo TipoCadPago es bancarizado, los campos 'SelloPago', 'CertPago' y 'CadPago' deben existir")
		End If

		' Validar DoctoRelacionado
		If com.Value.Count = 0 Then Throw New ArgumentException("Error (Validación): Cuando el campo TipoDeComprobante es 'P', debe existir por lo menos un nodo DoctoRelacionado")
		Dim cImpPagado As Double = 0
		For i = 0 To com.Value.Count - 1
			Dim fila = com.Value.Value(i)
			cImpPagado += fila.ImpPagado

			If fila.MonedaDR = "XXX" Then Throw New ArgumentException("Error (Validación): El campo MonedaDR del nodo Pagos.Pago.DoctoRelacionado no puede contener valor 'XXX'")

			' -1 marks TipoCambioDR as absent. An MXN row must not carry it, and any other
			' currency must carry it.
			If Math.Round(fila.TipoCambioDR, 2) > -1 Then
				If fila.MonedaDR = "MXN" Then Throw New ArgumentException("Error (Validación): El campo TpoCambioDR del nodo Pagos.Pago.DoctoRelacionado debe ser igual a 1 o no ser declarado cuando la moneda sea 'MXN'")
			Else
				If fila.MonedaDR <> "MXN" Then Throw New ArgumentException("Error (Validación): El campo TpoCambioDR del nodo Pagos.Pago.DoctoRelacionado es obligatorio cuando la Moneda sea diferente de 'MXN'")
			End If

			' For PPD rows, NumParcialidad and ImpSaldoAnt must be above zero and
			' ImpSaldoInsoluto must not be the -1 marker. A balance of 0 is accepted here.
			If fila.MetodoDePagoDR = "PPD" Then
				If fila.NumParcialidad <= 0 Or fila.ImpSaldoAnt <= 0 Or fila.ImpSaldoInsoluto <= -1 Then Throw New ArgumentException("Error (Validación): Cuando el campo MetodoDePagoDR es 'PPD', deben existir los campos 'ImpSaldoAnt', 'ImpSaldoInsoluto' y 'NumParcialidad'")
			End If


			' This applies to every row whatever MetodoDePagoDR is, so ImpSaldoAnt is required
			' even outside PPD.
			If Math.Round(fila.ImpSaldoAnt, 2) <= 0 Then Throw New ArgumentException("Error (Validación): El campo ImpSaldoAnt del nodo Pagos.Pago.DoctoRelacionado debe ser mayor a cero")
			' A single document may leave ImpPagado at 0. With two or more documents, each one
			' must give ImpPagado.
			If com.Value.Count > 1 Then If Math.Round(fila.ImpPagado, 2) <= 0 Then Throw New ArgumentException("Error (Validación): El campo ImpPagado del nodo Pagos.Pago.DoctoRelacionado es obligatorio cuando existe más de un DoctoRelacionado")

			' ImpSaldoInsoluto is required on every row, because the -1 left by
			' AgregarDoctoRelacionado when it is omitted falls through to the error below.
			' When ImpPagado is given, the balance must equal ImpSaldoAnt minus ImpPagado at
			' two decimals: ImpSaldoAnt 1000.00 and ImpPagado 400.00 require ImpSaldoInsoluto
			' 600.00, and 600.01 is rejected. When ImpPagado is 0 (omitted), the document is paid
			' with the whole Monto, so the balance must equal ImpSaldoAnt minus Monto.
			If Math.Round(fila.ImpSaldoInsoluto, 2) >= 0 Then
				If Math.Round(fila.ImpPagado, 2) <= 0 Then
					' The pair of "<" and ">" tests is an inequality test on the two-decimal
					' rounded values, so any difference of one cent or more fails.
					If Math.Round(fila.ImpSaldoInsoluto, 2) < Math.Round(fila.ImpSaldoAnt - com.Monto, 2) Or Math.Round(fila.ImpSaldoInsoluto, 2) > Math.Round(fila.ImpSaldoAnt - com.Monto, 2) Then Throw New ArgumentException("Error (Validación): El campo ImpSaldoInsoluto debe ser igual 'ImpSaldoAnt' menos 'Monto' cuando el campo 'ImpPagado' no existe (Fila - " & i & ")")
				Else
					If Math.Round(fila.ImpSaldoInsoluto, 2) < Math.Round(fila.ImpSaldoAnt - fila.ImpPagado, 2) Or Math.Round(fila.ImpSaldoInsoluto, 2) > Math.Round(fila.ImpSaldoAnt - fila.ImpPagado, 2) Then Throw New ArgumentException("Error (Validación): El campo ImpSaldoInsoluto debe ser igual 'ImpSaldoAnt' menos 'ImpPagado' cuando el campo 'ImpPagado' existe (Fila - " & i & ")")
				End If
			Else
				Throw New ArgumentException("Error (Validación): El campo ImpSaldoInsoluto del nodo Pagos.Pago.DoctoRelacionado debe ser mayor o igual a cero")
			End If
		Next

		' Rows without ImpPagado add 0 to the sum. Example: rows paying 400.00 and 700.00 sum
		' to 1100.00, which is rejected against a Monto of 1000.00. A sum equal to or below
		' Monto passes.
		If Math.Round(cImpPagado, 2) > Math.Round(com.Monto, 2) Then Throw New ArgumentException("Error (Validación): El campo Monto del nodo Pagos.Pago no puede ser mayor a la suma del campo ImpPagado de los nodos DoctoRelacionado")

		' Nothing means no CfdiRelacionados node is written. An instance with no UUIDs is
		' refused, because an empty node would be written otherwise.
		If t IsNot Nothing AndAlso t.Count() = 0 Then Throw New ArgumentException("Error (Validación): El nodo CfdiRelacionados debe contener por lo menos una relación de UUID")

		' crear xml
		PagosaXML(ArchivoXML, Certificado, Llave, Pass, c, t, em, r, com, online)
		' By this point the XML file has already been written and signed. A validation failure
		' leaves that file on disk. Only the message of the inner exception is carried in the
		' new ArgumentException.
		Try
			ValidarCFDI(ArchivoXML, online)
		Catch ex As Exception
			Throw New ArgumentException("Error (Validación): " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' This builds the whole document and saves it, then seals it and saves it again. Any
	''' exception is rethrown as an ArgumentException that keeps only the message.
	''' </summary>
	Private Sub PagosaXML(ArchivoXML As String,
	                      Certificado As String,
	                      LlavePrivada As String,
	                      Password As String,
	                      Comprobante As Comprobante,
	                      CfdiRelacionados As CfdiRelacionados,
	                      Emisor As Emisor,
	                      Receptor As Receptor,
	                      Pagos As Complemento,
	                      Online As Boolean)
		Try
			System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")

			Dim x As New XmlDocument
			' <?xml version="1.0" encoding="UTF-8"?>  
			Dim xmlDecl As XmlDeclaration = x.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
			x.AppendChild(xmlDecl)
			'**********************************************************************************
			'Generacion del nodo : <cfdi:Comprobante  xmlns:cfdi="http://www.sat.gob.mx/cfd/3" />
			'**********************************************************************************
			Dim cfdiComprobante As XmlElement = x.CreateElement("cfdi", "Comprobante", "http://www.sat.gob.mx/cfd/3")
			' Declaring cfdi, pago10 and xsi on the root puts all three prefixes in scope for
			' the whole document.
			Dim attxmlns As XmlAttribute = x.CreateAttribute("xmlns:cfdi")
			attxmlns.Value = "http://www.sat.gob.mx/cfd/3"
			cfdiComprobante.Attributes.Append(attxmlns)

			Dim attxmlnspago10 As XmlAttribute = x.CreateAttribute("xmlns:pago10")
			attxmlnspago10.Value = "http://www.sat.gob.mx/Pagos"
			cfdiComprobante.Attributes.Append(attxmlnspago10)

			Dim attxmlnsxsi As XmlAttribute = x.CreateAttribute("xmlns:xsi")
			attxmlnsxsi.Value = "http://www.w3.org/2001/XMLSchema-instance"
			cfdiComprobante.Attributes.Append(attxmlnsxsi)

			' schemaLocation lists namespace and XSD pairs: one pair for cfdi 3.3 and one for
			' Pagos 1.0.
			Dim attxsischemaLocation As XmlAttribute = x.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
			attxsischemaLocation.Value = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd http://www.sat.gob.mx/Pagos http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos10.xsd"
			cfdiComprobante.Attributes.Append(attxsischemaLocation)

			Dim attVersion As XmlAttribute = x.CreateAttribute("Version")
			attVersion.Value = "3.3"
			cfdiComprobante.Attributes.Append(attVersion)

			' Serie is always written, even when empty. Folio and Confirmacion are written
			' only when non-empty.
			Dim attSerie As XmlAttribute = x.CreateAttribute("Serie")
			attSerie.Value = Comprobante.Serie
			cfdiComprobante.Attributes.Append(attSerie)
			If Comprobante.Folio.Length > 0 Then
				Dim attFolio As XmlAttribute = x.CreateAttribute("Folio")
				attFolio.Value = Comprobante.Folio
				cfdiComprobante.Attributes.Append(attFolio)
			End If

			Dim attFecha As XmlAttribute = x.CreateAttribute("Fecha")
			' The date is formatted from local time with no offset, for example
			' 2017-09-01T13:05:00. The T is a literal.
			attFecha.Value = Format(Comprobante.Fecha, "yyyy-MM-ddTHH:mm:ss")
			cfdiComprobante.Attributes.Append(attFecha)

			' Sello is created empty so that it exists when the chain is built. It is set by
			' name after signing, so it must stay on the root element.
			Dim attSello As XmlAttribute = x.CreateAttribute("Sello")
			attSello.Value = ""
			cfdiComprobante.Attributes.Append(attSello)

			Dim attNoCertificado As XmlAttribute = x.CreateAttribute("NoCertificado")
			' NoCertificado and Certificado are both derived from the same .cer file used for
			' the key pair.
			attNoCertificado.Value = SerieCert(Certificado)
			cfdiComprobante.Attributes.Append(attNoCertificado)

			Dim attCertificado As XmlAttribute = x.CreateAttribute("Certificado")
			attCertificado.Value = CertBase64(Certificado)
			cfdiComprobante.Attributes.Append(attCertificado)

			' A payment receipt carries no amounts in the header. SubTotal and Total are fixed
			' at 0 and Moneda at XXX, and the real amounts live only in the Pagos complement.
			' That is why MonedaP may not be XXX.
			Dim attSubTotal As XmlAttribute = x.CreateAttribute("SubTotal")
			attSubTotal.Value = "0"
			cfdiComprobante.Attributes.Append(attSubTotal)

			Dim attMoneda As XmlAttribute = x.CreateAttribute("Moneda")
			attMoneda.Value = "XXX"
			cfdiComprobante.Attributes.Append(attMoneda)

			Dim attTotal As XmlAttribute = x.CreateAttribute("Total")
			attTotal.Value = "0"
			cfdiComprobante.Attributes.Append(attTotal)

			Dim attTipoDeComprobante As XmlAttribute = x.CreateAttribute("TipoDeComprobante")
			attTipoDeComprobante.Value = "P"
			cfdiComprobante.Attributes.Append(attTipoDeComprobante)

			Dim attLugarExpedicion As XmlAttribute = x.CreateAttribute("LugarExpedicion")
			attLugarExpedicion.Value = Comprobante.LugarExpedicion
			cfdiComprobante.Attributes.Append(attLugarExpedicion)
			If Comprobante.Confirmacion.Length > 0 Then
				Dim attConfirmacion As XmlAttribute = x.CreateAttribute("Confirmacion")
				attConfirmacion.Value = Comprobante.Confirmacion
				cfdiComprobante.Attributes.Append(attConfirmacion)
			End If

			If IsNothing(CfdiRelacionados) = False Then
				Dim nodoRelacionados = x.CreateElement("cfdi", "CfdiRelacionados", "http://www.sat.gob.mx/cfd/3")
				Dim attTipoRelacion = x.CreateAttribute("TipoRelacion")
				' Every related UUID is emitted under the single fixed TipoRelacion "04".
				attTipoRelacion.Value = "04"
				nodoRelacionados.Attributes.Append(attTipoRelacion)

				For y = 0 To CfdiRelacionados.Count - 1
					Dim cfdiRelacionado As XmlElement = x.CreateElement("cfdi", "CfdiRelacionado", "http://www.sat.gob.mx/cfd/3")
					Dim attUUID As XmlAttribute = x.CreateAttribute("UUID")
					' AgregarUUID already stores the UUID upper-cased, so this ToUpper keeps
					' the same value.
					attUUID.Value = CfdiRelacionados.Value(y).ToUpper
					cfdiRelacionado.Attributes.Append(attUUID)

					nodoRelacionados.AppendChild(cfdiRelacionado)
				Next
				cfdiComprobante.AppendChild(nodoRelacionados)
			End If

			Dim cfdiEmisor As XmlElement = x.CreateElement("cfdi", "Emisor", "http://www.sat.gob.mx/cfd/3")
			Dim attRfcEmisor As XmlAttribute = x.CreateAttribute("Rfc")
			attRfcEmisor.Value = Emisor.Rfc
			cfdiEmisor.Attributes.Append(attRfcEmisor)
			If Emisor.Nombre.Length > 0 Then
				Dim attNombreEmisor As XmlAttribute = x.CreateAttribute("Nombre")
				attNombreEmisor.Value = Emisor.Nombre
				cfdiEmisor.Attributes.Append(attNombreEmisor)
			End If
			Dim attRegimenFiscalEmisor As XmlAttribute = x.CreateAttribute("RegimenFiscal")
			attRegimenFiscalEmisor.Value = Emisor.RegimenFiscal
			cfdiEmisor.Attributes.Append(attRegimenFiscalEmisor)

			cfdiComprobante.AppendChild(cfdiEmisor)


			Dim cfdiReceptor As XmlElement = x.CreateElement("cfdi", "Receptor", "http://www.sat.gob.mx/cfd/3")
			Dim attRfcReceptor As XmlAttribute = x.CreateAttribute("Rfc")
			attRfcReceptor.Value = Receptor.Rfc
			cfdiReceptor.Attributes.Append(attRfcReceptor)
			If Receptor.Nombre.Length > 0 Then
				Dim attNombreReceptor As XmlAttribute = x.CreateAttribute("Nombre")
				attNombreReceptor.Value = Receptor.Nombre
				cfdiReceptor.Attributes.Append(attNombreReceptor)
			End If
			If Receptor.ResidenciaFiscal.Length > 0 Then
				Dim attResidenciaFiscal = x.CreateAttribute("ResidenciaFiscal")
				attResidenciaFiscal.Value = Receptor.ResidenciaFiscal
				cfdiReceptor.Attributes.Append(attResidenciaFiscal)
			End If
			If Receptor.NumRegIdTrib.Length > 0 Then
				Dim attNumRegIdTrib = x.CreateAttribute("NumRegIdTrib")
				attNumRegIdTrib.Value = Receptor.NumRegIdTrib
				cfdiReceptor.Attributes.Append(attNumRegIdTrib)
			End If
			Dim attUsoCFDIReceptor As XmlAttribute = x.CreateAttribute("UsoCFDI")
			' UsoCFDI is fixed for this receipt type and is not taken from Receptor.
			attUsoCFDIReceptor.Value = "P01"
			cfdiReceptor.Attributes.Append(attUsoCFDIReceptor)

			cfdiComprobante.AppendChild(cfdiReceptor)


			Dim cfdiConceptos As XmlElement = x.CreateElement("cfdi", "Conceptos", "http://www.sat.gob.mx/cfd/3")

			Dim cfdiConcepto As XmlElement = x.CreateElement("cfdi", "Concepto", "http://www.sat.gob.mx/cfd/3")
			Dim attClaveProdServ As XmlAttribute = x.CreateAttribute("ClaveProdServ")
			attClaveProdServ.Value = "84111506" ' Fijo para el Complemento de Pagos
			cfdiConcepto.Attributes.Append(attClaveProdServ)

			Dim attCantidad As XmlAttribute = x.CreateAttribute("Cantidad")
			attCantidad.Value = "1"
			cfdiConcepto.Attributes.Append(attCantidad)

			Dim attClaveUnidad As XmlAttribute = x.CreateAttribute("ClaveUnidad")
			attClaveUnidad.Value = "ACT" ' Fijo para el Complemento de Pagos
			cfdiConcepto.Attributes.Append(attClaveUnidad)

			Dim attDescripcion As XmlAttribute = x.CreateAttribute("Descripcion")
			attDescripcion.Value = "Pago"
			cfdiConcepto.Attributes.Append(attDescripcion)

			Dim attValorUnitario As XmlAttribute = x.CreateAttribute("ValorUnitario")
			attValorUnitario.Value = "0" ' Cuando el valor es 0, No debe existir el Nodo Impuestos en Concepto
			cfdiConcepto.Attributes.Append(attValorUnitario)

			Dim attImporte As XmlAttribute = x.CreateAttribute("Importe")
			attImporte.Value = "0" ' Cuando el valor es 0, No debe existir el Nodo Impuestos en Concepto
			cfdiConcepto.Attributes.Append(attImporte)

			cfdiConceptos.AppendChild(cfdiConcepto)
			cfdiComprobante.AppendChild(cfdiConceptos)

			Dim cfdiComplemento = x.CreateElement("cfdi", "Complemento", "http://www.sat.gob.mx/cfd/3")
			Dim pagosPagos = x.CreateElement("pago10", "Pagos", "http://www.sat.gob.mx/Pagos")

			' The pago10 prefix is declared here as well as on the root element.
			Dim attpagoxmlns = x.CreateAttribute("xmlns:pago10")
			attpagoxmlns.Value = "http://www.sat.gob.mx/Pagos"
			pagosPagos.Attributes.Append(attpagoxmlns)

			Dim attpagoVersion = x.CreateAttribute("Version")
			attpagoVersion.Value = "1.0"
			pagosPagos.Attributes.Append(attpagoVersion)

			Dim pagosPago = x.CreateElement("pago10", "Pago", "http://www.sat.gob.mx/Pagos")
			Dim attFechaPago = x.CreateAttribute("FechaPago")
			attFechaPago.Value = Format(Pagos.FechaPago, "yyyy-MM-ddTHH:mm:ss")
			pagosPago.Attributes.Append(attFechaPago)

			Dim attFormaDePagoP = x.CreateAttribute("FormaDePagoP")
			attFormaDePagoP.Value = Pagos.FormaDePagoP
			pagosPago.Attributes.Append(attFormaDePagoP)

			Dim attMonedaP = x.CreateAttribute("MonedaP")
			attMonedaP.Value = Pagos.MonedaP
			pagosPago.Attributes.Append(attMonedaP)

			If Pagos.TipoCambioP > -1 Then
				Dim attTipoCambioP = x.CreateAttribute("TipoCambioP")
				' This writes two decimals with no thousands grouping, using the separator of
				' the thread culture. Example: 18.123456 is written as "18.12", so the value
				' in the XML can differ from the one validated in the constructor.
				attTipoCambioP.Value = FormatNumber(Pagos.TipoCambioP, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
				pagosPago.Attributes.Append(attTipoCambioP)
			End If

			Dim attMonto = x.CreateAttribute("Monto")
			attMonto.Value = FormatNumber(Pagos.Monto, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
			pagosPago.Attributes.Append(attMonto)

			If Pagos.NumOperacion.Trim.Length > 0 Then
				Dim attNumOperacion = x.CreateAttribute("NumOperacion")
				attNumOperacion.Value = Pagos.NumOperacion
				pagosPago.Attributes.Append(attNumOperacion)
			End If

			If Pagos.RfcEmisorCtaOrd.Trim.Length > 0 Then
				Dim attRfcEmisorCtaOrd = x.CreateAttribute("RfcEmisorCtaOrd")
				attRfcEmisorCtaOrd.Value = Pagos.RfcEmisorCtaOrd
				pagosPago.Attributes.Append(attRfcEmisorCtaOrd)
			End If

			If Pagos.NomBancoOrdExt.Trim.Length > 0 Then
				Dim attNomBancoOrdExt = x.CreateAttribute("NomBancoOrdExt")
				attNomBancoOrdExt.Value = Pagos.NomBancoOrdExt
				pagosPago.Attributes.Append(attNomBancoOrdExt)
			End If

			If Pagos.CtaOrdenante.Trim.Length > 0 Then
				Dim attCtaOrdenante = x.CreateAttribute("CtaOrdenante")
				attCtaOrdenante.Value = Pagos.CtaOrdenante
				pagosPago.Attributes.Append(attCtaOrdenante)
			End If

			If Pagos.RfcEmisorCtaBen.Trim.Length > 0 Then
				Dim attRfcEmisorCtaBen = x.CreateAttribute("RfcEmisorCtaBen")
				attRfcEmisorCtaBen.Value = Pagos.RfcEmisorCtaBen
				pagosPago.Attributes.Append(attRfcEmisorCtaBen)
			End If

			If Pagos.CtaBeneficiario.Trim.Length > 0 Then
				Dim attCtaBeneficiario = x.CreateAttribute("CtaBeneficiario")
				attCtaBeneficiario.Value = Pagos.CtaBeneficiario
				pagosPago.Attributes.Append(attCtaBeneficiario)
			End If

			' These four attributes are emitted only when non-empty. ValidarDatos has already
			' enforced that they appear together or not at all.
			If Pagos.TipoCadPago.Trim.Length > 0 Then
				Dim attTipoCadPago = x.CreateAttribute("TipoCadPago")
				attTipoCadPago.Value = Pagos.TipoCadPago
				pagosPago.Attributes.Append(attTipoCadPago)
			End If

			If Pagos.CertPago.Trim.Length > 0 Then
				Dim attCertPago = x.CreateAttribute("CertPago")
				attCertPago.Value = Pagos.CertPago
				pagosPago.Attributes.Append(attCertPago)
			End If

			If Pagos.CadPago.Trim.Length > 0 Then
				Dim attCadPago = x.CreateAttribute("CadPago")
				attCadPago.Value = Pagos.CadPago
				pagosPago.Attributes.Append(attCadPago)
			End If

			If Pagos.SelloPago.Trim.Length > 0 Then
				Dim attSelloPago = x.CreateAttribute("SelloPago")
				attSelloPago.Value = Pagos.SelloPago
				pagosPago.Attributes.Append(attSelloPago)
			End If

			If Pagos.Value.Count > 0 Then
				For y = 0 To Pagos.Value.Count - 1
					Dim pagosDoctoRelacionado = x.CreateElement("pago10", "DoctoRelacionado", "http://www.sat.gob.mx/Pagos")
					Dim r = Pagos.Value.Value(y)

					Dim attIdDocumento = x.CreateAttribute("IdDocumento")
					attIdDocumento.Value = r.IdDocumento
					pagosDoctoRelacionado.Attributes.Append(attIdDocumento)

					If r.Serie.Trim.Length > 0 Then
						Dim attSerieDR = x.CreateAttribute("Serie")
						attSerieDR.Value = r.Serie
						pagosDoctoRelacionado.Attributes.Append(attSerieDR)
					End If

					If r.Folio.Trim.Length > 0 Then
						Dim attFolioDR = x.CreateAttribute("Folio")
						attFolioDR.Value = r.Folio
						pagosDoctoRelacionado.Attributes.Append(attFolioDR)
					End If

					Dim attMonedaDR = x.CreateAttribute("MonedaDR")
					attMonedaDR.Value = r.MonedaDR
					pagosDoctoRelacionado.Attributes.Append(attMonedaDR)

					If r.TipoCambioDR > -1 Then
						Dim attTipoCambioDR = x.CreateAttribute("TipoCambioDR")
						attTipoCambioDR.Value = FormatNumber(r.TipoCambioDR, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
						pagosDoctoRelacionado.Attributes.Append(attTipoCambioDR)
					End If

					Dim attMetodoDePagoDR = x.CreateAttribute("MetodoDePagoDR")
					attMetodoDePagoDR.Value = r.MetodoDePagoDR
					pagosDoctoRelacionado.Attributes.Append(attMetodoDePagoDR)

					' 0 means the installment number was not given, so the attribute is
					' omitted. The Integer is converted implicitly to text.
					If r.NumParcialidad > 0 Then
						Dim attNumParcialidad = x.CreateAttribute("NumParcialidad")
						attNumParcialidad.Value = r.NumParcialidad
						pagosDoctoRelacionado.Attributes.Append(attNumParcialidad)
					End If

					' 0 marks ImpSaldoAnt and ImpPagado as absent. A positive value is written
					' with two decimals.
					If r.ImpSaldoAnt > 0 Then
						Dim attImpSaldoAnt = x.CreateAttribute("ImpSaldoAnt")
						attImpSaldoAnt.Value = FormatNumber(r.ImpSaldoAnt, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
						pagosDoctoRelacionado.Attributes.Append(attImpSaldoAnt)
					End If

					If r.ImpPagado > 0 Then
						Dim attImpPagado = x.CreateAttribute("ImpPagado")
						attImpPagado.Value = FormatNumber(r.ImpPagado, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
						pagosDoctoRelacionado.Attributes.Append(attImpPagado)
					End If

					' -1 marks the balance as absent. A balance of 0 is written as "0.00",
					' which shows a fully paid document.
					If r.ImpSaldoInsoluto > -1 Then
						Dim attImpSaldoInsoluto = x.CreateAttribute("ImpSaldoInsoluto")
						attImpSaldoInsoluto.Value = FormatNumber(r.ImpSaldoInsoluto, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
						pagosDoctoRelacionado.Attributes.Append(attImpSaldoInsoluto)
					End If

					pagosPago.AppendChild(pagosDoctoRelacionado)
				Next
			End If

			' Impuestos
			If Pagos.ValueAt.TotalImpuestosRetenidos > 0 Or Pagos.ValueAt.TotalImpuestosTrasladados > 0 Then

				' The Impuestos node appears only when an accumulated total is above zero.
				' Entries whose Importe was 0 or the -1 marker do not cause it to be written.
				Dim pImpuestos = x.CreateElement("pago10", "Impuestos", "http://www.sat.gob.mx/Pagos")
				If Pagos.ValueAt.TotalImpuestosTrasladados > 0 Then
					Dim attTotalImpuestosTrasladados = x.CreateAttribute("TotalImpuestosTrasladados")
					attTotalImpuestosTrasladados.Value = FormatNumber(Pagos.ValueAt.TotalImpuestosTrasladados, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
					pImpuestos.Attributes.Append(attTotalImpuestosTrasladados)
				End If

				If Pagos.ValueAt.TotalImpuestosRetenidos > 0 Then
					Dim attTotalImpuestosRetenidos = x.CreateAttribute("TotalImpuestosRetenidos")
					attTotalImpuestosRetenidos.Value = FormatNumber(Pagos.ValueAt.TotalImpuestosRetenidos, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
					pImpuestos.Attributes.Append(attTotalImpuestosRetenidos)
				End If


				' CountAt and ValueAt read retentions, while Count and Value read transfers.
				' Retenciones is appended before Traslados.
				If Pagos.ValueAt.CountAt > 0 Then
					Dim pRetenciones = x.CreateElement("pago10", "Retenciones", "http://www.sat.gob.mx/Pagos")
					For y = 0 To Pagos.ValueAt.CountAt - 1
						Dim pagosRetencion = x.CreateElement("pago10", "Retencion", "http://www.sat.gob.mx/Pagos")
						Dim a = Pagos.ValueAt.ValueAt(y)

						Dim attImpuesto = x.CreateAttribute("Impuesto")
						attImpuesto.Value = a.Impuesto
						pagosRetencion.Attributes.Append(attImpuesto)

						Dim attImporteRet = x.CreateAttribute("Importe")
						attImporteRet.Value = FormatNumber(a.Importe, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
						pagosRetencion.Attributes.Append(attImporteRet)

						pRetenciones.AppendChild(pagosRetencion)
					Next
					pImpuestos.AppendChild(pRetenciones)
				End If


				If Pagos.ValueAt.Count > 0 Then
					Dim pTraslados = x.CreateElement("pago10", "Traslados", "http://www.sat.gob.mx/Pagos")
					For y = 0 To Pagos.ValueAt.Count - 1
						Dim pagosTraslado = x.CreateElement("pago10", "Traslado", "http://www.sat.gob.mx/Pagos")
						Dim b = Pagos.ValueAt.Value(y)

						Dim attImpuesto = x.CreateAttribute("Impuesto")
						attImpuesto.Value = b.Impuesto
						pagosTraslado.Attributes.Append(attImpuesto)

						Dim attTipoFactor = x.CreateAttribute("TipoFactor")
						attTipoFactor.Value = b.TipoFactor
						pagosTraslado.Attributes.Append(attTipoFactor)

						Dim attTasaOCuota = x.CreateAttribute("TasaOCuota")
						' TipoFactor holds the enum name ("Tasa" or "Cuota"), compared here
						' without regard to case. A rate uses six decimals, so 0.16 is written
						' as "0.160000". A quota uses two decimals.
						If b.TipoFactor.Trim.ToLower = "tasa" Then
							attTasaOCuota.Value = FormatNumber(b.TasaOCuota, 6, TriState.UseDefault, TriState.UseDefault, TriState.False)
						Else
							If b.TipoFactor.Trim.ToLower = "cuota" Then attTasaOCuota.Value = FormatNumber(b.TasaOCuota, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
						End If
						pagosTraslado.Attributes.Append(attTasaOCuota)

						Dim attImporteTras = x.CreateAttribute("Importe")
						attImporteTras.Value = FormatNumber(b.Importe, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
						pagosTraslado.Attributes.Append(attImporteTras)

						pTraslados.AppendChild(pagosTraslado)
					Next
					pImpuestos.AppendChild(pTraslados)
				End If

				pagosPago.AppendChild(pImpuestos)
			End If

			pagosPagos.AppendChild(pagosPago)
			cfdiComplemento.AppendChild(pagosPagos)

			cfdiComprobante.AppendChild(cfdiComplemento)
			x.AppendChild(cfdiComprobante)
			x.Save(ArchivoXML)

			' The file must be saved before this call because the chain is built from the file
			' at ArchivoXML, not from the document in memory. Any attribute changed after this
			' point would no longer match the seal. The second Save writes the document again
			' with Sello filled in.
			Dim cxml = CrearCadenaXSLT(ArchivoXML, Online)
			x.DocumentElement.Attributes("Sello").Value = FuncSello(cxml, LlavePrivada, Password)
			x.Save(ArchivoXML)

		Catch ex As Exception
			Throw New ArgumentException("Error (Construcción Pagos): " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Clase para la configuración de un Complemento de Pagos
	''' </summary>
	''' <remarks></remarks>
	Public Class Complemento

		''' <summary>
		''' Defaults act as "not given" markers. Empty strings suppress optional attributes, and
		''' TipoCambioP -1 means no exchange rate.
		''' </summary>
		Private vDoctoRelacionado As New DoctoRelacionado
		Private vImpuestos As New Impuestos
		Private vFechaPago As Date
		Private vFormaDePagoP As String = ""
		Private vMonedaP As String = ""
		Private vMonto As Double = 0
		Private vTipoCambioP As Double = -1
		Private vNumOperacion As String = ""
		Private vRfcEmisorCtaOrd As String = ""
		Private vNomBancoOrdExt As String = ""
		Private vCtaOrdenante As String = ""
		Private vRfcEmisorCtaBen As String = ""
		Private vCtaBeneficiario As String = ""
		Private vTipoCadPago As String = ""
		Private vCadPago As String = ""
		Private vSelloPago As String = ""
		Private vCertPago As String = ""

		''' <summary>
		''' Clase para la declaración del Complemento para Recepción de Pagos
		''' </summary>
		''' <param name="FechaPago">Fecha y hora en la que el beneficiario recibe el pago</param>
		''' <param name="FormaDePagoP">Forma en la que se efectúa el pago, se debe incluir alguna de las claves descritas en la tabla 31 del catálogo</param>
		''' <param name="MonedaP">Clave de la Moneda utilizada para el pago, se debe incluir alguna de las claves descritas en la tabla 10 del catálogo</param>
		''' <param name="Monto">Nodo expresado sin el separador de miles y donde el separador de decimales es el punto</param>
		''' <param name="TipoCambioP">Nodo expresado con el equivalente al peso mexicano en cuyo caso el Tipo de Moneda sea distinto al Peso</param>
		''' <param name="NumOperacion">Dato incorporado para fines informativos, el cual identifica al documento que se registra</param>
		''' <param name="RfcEmisorCtaOrd">Dato incorporado para fines informativos, el cual registra el RFC de la Entidad emisora de la cuenta origen</param>
		''' <param name="NomBancoOrdExt">Dato incorporado para fines informativos, en caso de que el RFC del emisor de la cuenta origen sea 'XEXX010101000', éste dato debe ser obligatorio para identificar el Banco extranjero</param>
		''' <param name="CtaOrdenante">Dato incorporado para fines informativos, el cual registra el Número de la cuenta origen</param>
		''' <param name="RfcEmisorCtaBen">Dato incorporado para fines informativos, el cual registra el RFC de la Entidad emisora de la cuenta destino</param>
		''' <param name="CtaBeneficiario">Dato incorporado para fines informativos, el cual registra el Número de la cuenta destino</param>
		''' <param name="TipoCadPago">Clave del tipo de cadena de pago generada por la entidad emisora de la cuenta beneficiaria, se debe incluir alguna de las claves descritas en la tabla 56 del catálogo</param>
		''' <param name="CertPago">Certificado que ampara al pago, como una cadena de texto en formato base 64</param>
		''' <param name="CadPago">Cadena original del pago</param>
		''' <param name="SelloPago">Sello digital que ampara al pago, como una cadena de texto en formato base 64</param>
		''' <remarks></remarks>
		Public Sub New(FechaPago As Date,
		               FormaDePagoP As String,
		               MonedaP As String,
		               Monto As Double,
		               Optional TipoCambioP As Double = -1,
		               Optional NumOperacion As String = "",
		               Optional RfcEmisorCtaOrd As String = "",
		               Optional NomBancoOrdExt As String = "",
		               Optional CtaOrdenante As String = "",
		               Optional RfcEmisorCtaBen As String = "",
		               Optional CtaBeneficiario As String = "",
		               Optional TipoCadPago As String = "",
		               Optional CertPago As String = "",
		               Optional CadPago As String = "",
		               Optional SelloPago As String = "")

			If Not IsDate(FechaPago) Then Throw New ArgumentException("Error (Pago): El campo Fecha debe contener un dato de tipo date/time")
			vFechaPago = FechaPago

			If FormaDePagoP.Trim.Length = 0 Then Throw New ArgumentException("Error (Pago): El campo FormaDePagoP no contiene ningun valor")
			vFormaDePagoP = FormaDePagoP.Trim

			If MonedaP.Trim.Length = 0 Then Throw New ArgumentException("Error (Pago): El campo FormaDePagoP no contiene ningun valor")
			vMonedaP = MonedaP.Trim

			' Monto is mandatory and must pass the Moneda decimal check before it is stored.
			If catCFDI_Decimal(Monto, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pago): El campo Monto debe ser mayor a cero y máximo 6 decimales")
			vMonto = Monto

			' opcionales
			If TipoCambioP > -1 Then
				If catCFDI_Decimal(TipoCambioP, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pago): El campo TipoCambioP debe ser mayor a cero y máximo 6 decimales")
				vTipoCambioP = TipoCambioP
			End If

			If NumOperacion.Trim.Length > 0 Then
				If catCFDI_String(NumOperacion.Trim, opCATCFDI_String.NumOperacion) = False Then Throw New ArgumentException("Error (Pago): El campo NumOperacion contiene caracteres ó cantidad de caracteres no permitidos")
				vNumOperacion = NumOperacion.Trim
			End If


			' empiezan proceso de validación
			If RfcEmisorCtaOrd.Trim.Length > 0 Then
				' The RFC is upper-cased and trimmed before the check, and the stored value is
				' that normalized form.
				If catCFDI_String(RfcEmisorCtaOrd.ToUpper.Trim, opCATCFDI_String.RfcEmisorCtaOrd) = False Then Throw New ArgumentException("Error (Pago): El campo RfcEmisorCtaOrg no cumple con el requisito")
				vRfcEmisorCtaOrd = RfcEmisorCtaOrd.ToUpper.Trim
			End If

			If NomBancoOrdExt.Trim.Length > 0 Then
				If catCFDI_String(NomBancoOrdExt.Trim, opCATCFDI_String.NomBancoOrdExt) = False Then Throw New ArgumentException("Error (Pago): El campo NomBancoOrdExt no cumple con el requisito")
				vNomBancoOrdExt = NomBancoOrdExt.Trim
			End If

			If CtaOrdenante.Trim.Length > 0 Then
				If catCFDI_String(CtaOrdenante.Trim, opCATCFDI_String.CtaOrdenante) = False Then Throw New ArgumentException("Error (Pago): El campo CtaOrdenante no cumple con el requisito")
				vCtaOrdenante = CtaOrdenante.Trim
			End If

			If RfcEmisorCtaBen.Trim.Length > 0 Then
				' The destination account RFC is checked with the RFC_PM rule, not with the
				' rule used for RfcEmisorCtaOrd.
				If catCFDI_String(RfcEmisorCtaBen.ToUpper.Trim, opCATCFDI_String.RFC_PM) = False Then Throw New ArgumentException("Error (Pago): El campo RfcEmisorCtaBen no cumple con el requisito")
				vRfcEmisorCtaBen = RfcEmisorCtaBen.ToUpper.Trim
			End If

			If CtaBeneficiario.Trim.Length > 0 Then
				' CtaBeneficiario is checked with the same rule as CtaOrdenante.
				If catCFDI_String(CtaBeneficiario.Trim, opCATCFDI_String.CtaOrdenante) = False Then Throw New ArgumentException("Error (Pago): El campo CtaBeneficiario no cumple con el requisito")
				vCtaBeneficiario = CtaBeneficiario.Trim
			End If


			' These four fields are stored without any format check. Only the all-or-none rule
			' in ValidarDatos applies to them.
			vTipoCadPago = TipoCadPago.ToUpper.Trim
			vCertPago = CertPago.Trim
			vCadPago = CadPago.Trim
			vSelloPago = SelloPago.Trim

		End Sub

		''' <summary>
		''' Establecer un DoctoRelacionado 
		''' </summary>
		''' <param name="DoctoRelacionado">Clase de DoctoRelacionado</param>
		''' <remarks></remarks>
		Public Sub EstablecerDoctoRelacionado(DoctoRelacionado As DoctoRelacionado)
			' This keeps a reference to the given object, so rows added to it later are still
			' included when the XML is built. The default instance created at construction is
			' replaced.
			vDoctoRelacionado = DoctoRelacionado
		End Sub

		''' <summary>
		''' Obtener un DoctoRelacionado
		''' </summary>
		''' <returns>Clase de DoctoRelacionado</returns>
		''' <remarks></remarks>
		Public Function Value() As DoctoRelacionado
			Return vDoctoRelacionado
		End Function

		''' <summary>
		''' Establecer Impuestos
		''' </summary>
		''' <param name="Impuestos">Clase de Impuestos</param>
		''' <remarks></remarks>
		Public Sub EstablecerImpuestos(Impuestos As Impuestos)
			' This also keeps a reference to the given object, so transfers and retentions
			' added later still count toward the totals.
			vImpuestos = Impuestos
		End Sub

		''' <summary>
		''' Obtener los impuestos establecidos
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function ValueAt() As Impuestos
			Return vImpuestos
		End Function

		''' <summary>
		''' Obtener la fecha del Pago
		''' </summary>
		''' <value>Fecha y hora en la que el beneficiario recibe el pago</value>
		''' <returns>Fecha y hora en la que el beneficiario recibe el pago</returns>
		''' <remarks></remarks>
		Public ReadOnly Property FechaPago As Date
			Get
				Return vFechaPago
			End Get
		End Property

		''' <summary>
		''' Obtener la forma de pago utilizada
		''' </summary>
		''' <value>Clave de la forma en la que se efectúa el pago, se debe incluir alguna de las claves descritas en la tabla 31 del catálogo</value>
		''' <returns>Clave de la forma en la que se efectúa el pago, se debe incluir alguna de las claves descritas en la tabla 31 del catálogo</returns>
		''' <remarks></remarks>
		Public ReadOnly Property FormaDePagoP As String
			Get
				Return vFormaDePagoP
			End Get
		End Property

		''' <summary>
		''' Clave de la Moneda utilizada para el pago
		''' </summary>
		''' <value>Clave de la Moneda utilizada para el pago, se debe incluir alguna de las claves descritas en la tabla 10 del catálogo</value>
		''' <returns>Clave de la Moneda utilizada para el pago, se debe incluir alguna de las claves descritas en la tabla 10 del catálogo</returns>
		''' <remarks></remarks>
		Public ReadOnly Property MonedaP As String
			Get
				Return vMonedaP
			End Get
		End Property

		''' <summary>
		''' Monto del pago
		''' </summary>
		''' <value>Nodo expresado sin el separador de miles y donde el separador de decimales es el punto</value>
		''' <returns>Nodo expresado sin el separador de miles y donde el separador de decimales es el punto</returns>
		''' <remarks></remarks>
		Public ReadOnly Property Monto As Double
			Get
				Return vMonto
			End Get
		End Property

		''' <summary>
		''' Tipo de cambio 
		''' </summary>
		''' <value>Nodo expresado con el equivalente al peso mexicano en cuyo caso el Tipo de Moneda sea distinto al Peso</value>
		''' <returns>Nodo expresado con el equivalente al peso mexicano en cuyo caso el Tipo de Moneda sea distinto al Peso</returns>
		''' <remarks></remarks>
		Public ReadOnly Property TipoCambioP As Double
			Get
				Return vTipoCambioP
			End Get
		End Property

		''' <summary>
		''' Número de Operación
		''' </summary>
		''' <value>Dato incorporado para fines informativos, el cual identifica al documento que se registra</value>
		''' <returns>Dato incorporado para fines informativos, el cual identifica al documento que se registra</returns>
		''' <remarks></remarks>
		Public ReadOnly Property NumOperacion As String
			Get
				Return vNumOperacion
			End Get
		End Property

		''' <summary>
		''' Nombre del Banco extranjero
		''' </summary>
		''' <value>Dato incorporado para fines informativos, en caso de que el RFC del emisor de la cuenta origen sea 'XEXX010101000', éste dato debe ser obligatorio para identificar el Banco extranjero</value>
		''' <returns>Dato incorporado para fines informativos, en caso de que el RFC del emisor de la cuenta origen sea 'XEXX010101000', éste dato debe ser obligatorio para identificar el Banco extranjero</returns>
		''' <remarks></remarks>
		Public ReadOnly Property NomBancoOrdExt As String
			Get
				Return vNomBancoOrdExt
			End Get
		End Property

		''' <summary>
		''' Registro de RFC
		''' </summary>
		''' <value>Dato incorporado para fines informativos, el cual registra el RFC de la Entidad emisora de la cuenta origen</value>
		''' <returns>Dato incorporado para fines informativos, el cual registra el RFC de la Entidad emisora de la cuenta origen</returns>
		''' <remarks></remarks>
		Public ReadOnly Property RfcEmisorCtaOrd As String
			Get
				Return vRfcEmisorCtaOrd
			End Get
		End Property

		''' <summary>
		''' Número de la cuenta origen
		''' </summary>
		''' <value>Dato incorporado para fines informativos, el cual registra el Número de la cuenta origen</value>
		''' <returns>Dato incorporado para fines informativos, el cual registra el Número de la cuenta origen</returns>
		''' <remarks></remarks>
		Public ReadOnly Property CtaOrdenante As String
			Get
				Return vCtaOrdenante
			End Get
		End Property

		''' <summary>
		''' Registro de RFC destino
		''' </summary>
		''' <value>Dato incorporado para fines informativos, el cual registra el RFC de la Entidad emisora de la cuenta destino</value>
		''' <returns>Dato incorporado para fines informativos, el cual registra el RFC de la Entidad emisora de la cuenta destino</returns>
		''' <remarks></remarks>
		Public ReadOnly Property RfcEmisorCtaBen As String
			Get
				Return vRfcEmisorCtaBen
			End Get
		End Property

		''' <summary>
		''' Número de la cuenta destino
		''' </summary>
		''' <value>Dato incorporado para fines informativos, el cual registra el Número de la cuenta destino</value>
		''' <returns>Dato incorporado para fines informativos, el cual registra el Número de la cuenta destino</returns>
		''' <remarks></remarks>
		Public ReadOnly Property CtaBeneficiario As String
			Get
				Return vCtaBeneficiario
			End Get
		End Property

		''' <summary>
		''' Tipo de cadena de pago 
		''' </summary>
		''' <value>Clave del tipo de cadena de pago generada por la entidad emisora de la cuenta beneficiaria, se debe incluir alguna de las claves descritas en la tabla 56 del catálogo</value>
		''' <returns>Clave del tipo de cadena de pago generada por la entidad emisora de la cuenta beneficiaria, se debe incluir alguna de las claves descritas en la tabla 56 del catálogo</returns>
		''' <remarks></remarks>
		Public ReadOnly Property TipoCadPago As String
			Get
				Return vTipoCadPago
			End Get
		End Property

		''' <summary>
		''' Cadena original de pago 
		''' </summary>
		''' <value>Cadena original del pago</value>
		''' <returns>Cadena original del pago</returns>
		''' <remarks></remarks>
		Public ReadOnly Property CadPago As String
			Get
				Return vCadPago
			End Get
		End Property

		''' <summary>
		''' Sello de Pago
		''' </summary>
		''' <value>Sello digital que ampara al pago, como una cadena de texto en formato base 64</value>
		''' <returns>Sello digital que ampara al pago, como una cadena de texto en formato base 64</returns>
		''' <remarks></remarks>
		Public ReadOnly Property SelloPago As String
			Get
				Return vSelloPago
			End Get
		End Property

		''' <summary>
		''' Certificado de Pago
		''' </summary>
		''' <value>Certificado que ampara al pago, como una cadena de texto en formato base 64</value>
		''' <returns>Certificado que ampara al pago, como una cadena de texto en formato base 64</returns>
		''' <remarks></remarks>
		Public ReadOnly Property CertPago As String
			Get
				Return vCertPago
			End Get
		End Property

		''' <summary>
		''' Clase para la declaración de un DoctoRelacionado
		''' </summary>
		''' <remarks></remarks>
		Public Class DoctoRelacionado

			''' <summary>
			''' Rows are stored as boxed structures. Value returns a copy of a row, so changing
			''' the returned row does not change the stored one.
			''' </summary>
			Private vDoctoRelacionado As New ArrayList

			''' <summary>
			''' Agregar y configurar un elemento de DoctoRelacionado
			''' </summary>
			''' <param name="IdDocumento">Contiene el identificador único del documento relacionado al pago del CFDI Origen</param>
			''' <param name="MonedaDR">Contiene la Clave de la moneda utilizada en los importes del documento relacionado, se debe incluir alguna de las claves descritas en la tabla 10 del catálogo</param>
			''' <param name="MetodoDePagoDR">Clave del Método de Pago del CFDI Origen</param>
			''' <param name="Serie">Serie registrada en el CFDI Origen</param>
			''' <param name="Folio">Folio registrado en el CFDI Origen</param>
			''' <param name="TipoCambioDR">Contiene el Tipo de cambio conforme con la moneda registrada en el documento relacionado. Es requerido cuando la moneda del documento relacionado es distinta de la moneda de pago y el valor es igual al TipoCambioP, salvo cuando el pago se realiza en Moneda Nacional y el documento se expresa en ME el valor es equivalente a la moneda de pago al tipo de la moneda del documento relacionado</param>
			''' <param name="NumParcialidad">Número de parcialidad que corresponde al pago, columna "No. de parcia-lidad" de la Tabla 21</param>
			''' <param name="ImpSaldoAnt">Monto del saldo insoluto de la parcialidad anterior, columna "Saldo anterior de la parcialidad" de la Tabla 21</param>
			''' <param name="ImpPagado">Importe pagado para el documento relacionado, columna "Importe pagado de la parcialidad" de la Tabla 21</param>
			''' <param name="ImpSaldoInsoluto">Saldo pendiente por cobrar o pagar correspondiente al documento relacionado, columna "Saldo pendiente por pagar" de la Tabla 21</param>
			''' <remarks></remarks>
			Public Sub AgregarDoctoRelacionado(IdDocumento As String,
			                                   MonedaDR As String,
			                                   MetodoDePagoDR As String,
			                                   Optional Serie As String = "",
			                                   Optional Folio As String = "",
			                                   Optional TipoCambioDR As Double = -1,
			                                   Optional NumParcialidad As Integer = 0,
			                                   Optional ImpSaldoAnt As Double = 0,
			                                   Optional ImpPagado As Double = 0,
			                                   Optional ImpSaldoInsoluto As Double = -1)

				' Every field of the row is set below, including the absent markers, so no row
				' keeps a structure default.
				Dim r As New resDoctoRelacionado

				If catCFDI_String(IdDocumento.Trim, opCATCFDI_String.IdDocumento) = False Then Throw New ArgumentException("Error (Pagos - DoctoRelacionado): El campo IdDocumento no cumple con el requisito")
				r.IdDocumento = IdDocumento.Trim

				If MonedaDR.Trim.Length = 0 Then Throw New ArgumentException("Error (Pagos - DoctoRelacionado): El campo MonedaDR no cumple con el requisito")
				r.MonedaDR = MonedaDR.Trim

				If MetodoDePagoDR.Trim.Length = 0 Then Throw New ArgumentException("Error (Pagos - DoctoRelacionado): El campo MetodoDePagoDR no cumple con el requisito")
				r.MetodoDePagoDR = MetodoDePagoDR.Trim

				If Serie.Trim.Length > 0 Then
					If catCFDI_String(Serie.Trim, opCATCFDI_String.SerieP) = False Then Throw New ArgumentException("Error (Pagos - DoctoRelacionado): El campo Serie no cumple con el requisito")
					r.Serie = Serie.Trim
				Else
					r.Serie = ""
				End If

				If Folio.Trim.Length > 0 Then
					If catCFDI_String(Folio.Trim, opCATCFDI_String.FolioP) = False Then Throw New ArgumentException("Error (Pagos - DoctoRelacionado): El campo Folio no cumple con el requisito")
					r.Folio = Folio.Trim
				Else
					r.Folio = ""
				End If

				' Values at or below -1 collapse to the -1 "absent" marker. Others must pass
				' the Moneda decimal check.
				If TipoCambioDR > -1 Then
					If catCFDI_Decimal(TipoCambioDR, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pagos - DoctoRelacionado): El campo TipoCambioDR debe ser mayor a cero y máximo 6 decimales")
					r.TipoCambioDR = TipoCambioDR
				Else
					r.TipoCambioDR = -1
				End If

				' NumParcialidad is stored unchecked. A zero or negative value is refused only
				' for PPD rows in ValidarDatos, and it is omitted from the XML.
				r.NumParcialidad = NumParcialidad

				' Values at or below zero are stored as 0, which marks ImpSaldoAnt as absent.
				If ImpSaldoAnt > 0 Then
					If catCFDI_Decimal(ImpSaldoAnt, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pago - DoctoRelacionado): El campo ImpSaldoAnt debe ser mayor a cero y máximo 6 decimales")
					r.ImpSaldoAnt = ImpSaldoAnt
				Else
					r.ImpSaldoAnt = 0
				End If

				' Values at or below zero are stored as 0, which marks ImpPagado as absent.
				' ValidarDatos and the XML writer both read 0 that way.
				If ImpPagado > 0 Then
					If catCFDI_Decimal(ImpPagado, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pago - DoctoRelacionado): El campo ImpPagado debe ser mayor a cero y máximo 6 decimales")
					r.ImpPagado = ImpPagado
				Else
					r.ImpPagado = 0
				End If

				' Values at or below -1 become -1, which marks the balance as absent. 0 is
				' kept as a real balance.
				If ImpSaldoInsoluto > -1 Then
					If catCFDI_Decimal(ImpSaldoInsoluto, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pago - DoctoRelacionado): El campo ImpSaldoInsoluto debe ser mayor a cero y máximo 6 decimales")
					r.ImpSaldoInsoluto = ImpSaldoInsoluto
				Else
					r.ImpSaldoInsoluto = -1
				End If

				vDoctoRelacionado.Add(r)
			End Sub


			''' <summary>
			''' El total de elementos de un DoctoRelacionado
			''' </summary>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function Count() As Integer
				Return vDoctoRelacionado.Count
			End Function

			''' <summary>
			''' Obtener los elementos de un DoctoRelacionado
			''' </summary>
			''' <param name="Fila">Posición de la fila a obtener</param>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function Value(Fila As Integer) As resDoctoRelacionado
				Dim t = vDoctoRelacionado.Item(Fila)
				If t Is Nothing Then Return Nothing
				Return DirectCast(t, resDoctoRelacionado)
			End Function

			Public Structure resDoctoRelacionado
				Public IdDocumento As String
				Public MonedaDR As String
				Public MetodoDePagoDR As String
				Public Serie As String
				Public Folio As String
				Public TipoCambioDR As Double
				Public NumParcialidad As Integer
				Public ImpSaldoAnt As Double
				Public ImpPagado As Double
				Public ImpSaldoInsoluto As Double
			End Structure
		End Class

		''' <summary>
		''' Clase para la declaración de impuestos
		''' </summary>
		''' <remarks></remarks>
		Public Class Impuestos

			''' <summary>
			''' The two running totals grow with each added entry and are never reduced. They
			''' decide whether the Impuestos node is written and supply its total attributes.
			''' </summary>
			Private vTraslados As New ArrayList
			Private vRetenciones As New ArrayList
			Private vtr As Double = 0
			Private vret As Double = 0

			''' <summary>
			''' Agregar y configurar un elemento de Traslado para los Impuestos
			''' </summary>
			''' <param name="Impuesto">Clave del tipo de impuesto trasladado, los valores admi-tidos son: 002 (IVA), 003 (IEPS)</param>
			''' <param name="TipoFactor">Clave de tipo de factor que se aplica a la base del impuesto, los valores admitidos son: Tasa, Cuota o Exento</param>
			''' <param name="TasaOCuota">Valor de la tasa o cuota del impuesto que se trasladó</param>
			''' <param name="Importe">Suma de los importes de los impuestos trasladados</param>
			''' <remarks></remarks>
			Public Sub AgregarTraslado(Impuesto As opPagosImpuestosTraslado,
			                           TipoFactor As opPagosImpuestosTipoFactor,
			                           TasaOCuota As Double,
			                           Importe As Double)
				Dim t As New resImpuestosP

				' This accepts only the enum values 0 and 1 (IVA and IEPS), so an integer cast
				' to the enum outside that range is refused.
				If Impuesto < 0 Or Impuesto > 1 Then Throw New ArgumentException("Error (Pagos - Impuestos): El campo Impuesto del nodo Traslado no se ha definido correctamente")

				Select Case Impuesto
					Case opPagosImpuestosTraslado.IVA
						t.Impuesto = "002"

					Case opPagosImpuestosTraslado.IEPS
						t.Impuesto = "003"

					Case Else
						t.Impuesto = ""
				End Select

				If TipoFactor < 0 Or TipoFactor > 2 Then Throw New ArgumentException("Error (Pagos - Impuestos): El campo TipoFactor del nodo Traslado debe comprender entre los valores 'Tasa', 'Cuota' y 'Exento'")
				' The enum name itself becomes the TipoFactor text in the XML, so renaming a
				' member changes the output.
				t.TipoFactor = TipoFactor.ToString

				' -1 marks the rate or quota as absent. A rate must pass the Moneda decimal
				' check and a quota the Seis_Decimales check. Exento values are stored without
				' a check.
				If TasaOCuota > -1 Then
					If TipoFactor = opPagosImpuestosTipoFactor.Tasa Then
						If catCFDI_Decimal(TasaOCuota, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pagos - Impuestos): El campo TasaOCuota del nodo Traslado no cumple con el requisito")
					Else
						If TipoFactor = opPagosImpuestosTipoFactor.Cuota Then
							If catCFDI_Decimal(TasaOCuota, opCATCFDI_Decimal.Seis_Decimales) = False Then Throw New ArgumentException("Error (Pagos - Impuestos): El campo TasaOCuota del nodo Traslado no cumple con el requisito")
						End If
					End If

					t.TasaOCuota = TasaOCuota
				Else
					t.TasaOCuota = -1
				End If

				' Only an Importe above -1 is added to the transfer total. At -1 the entry is
				' kept but adds nothing.
				If Importe > -1 Then
					If catCFDI_Decimal(Importe, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pagos - Impuestos): El campo Importe del nodo Traslado no cumple con el requisito")
					t.Importe = Importe
					vtr += Importe
				Else
					t.Importe = -1
				End If

				vTraslados.Add(t)
			End Sub


			''' <summary>
			''' Agregar y configurar un elemento de una Retención para los Impuestos
			''' </summary>
			''' <param name="Impuesto">Clave del un tipo de impuesto retenido, los valores admi-tidos son: 001 (ISR), 002 (IVA), 003 (IEPS)</param>
			''' <param name="Importe">Suma de los importes de los impuestos retenidos</param>
			''' <remarks></remarks>
			Public Sub AgregarRetencion(Impuesto As opPagosImpuestosRetencion,
			                            Importe As Double)
				Dim r As New resImpuestosP

				' This accepts only the enum values 0 to 2. The mapping to codes is by name,
				' so it does not depend on declaration order.
				If Impuesto < 0 Or Impuesto > 2 Then Throw New ArgumentException("Error (Pagos - Impuestos): El campo Impuesto del nodo Retencion no se ha definido correctamente")

				Select Case Impuesto
					Case opPagosImpuestosRetencion.ISR
						r.Impuesto = "001"

					Case opPagosImpuestosRetencion.IVA
						r.Impuesto = "002"

					Case opPagosImpuestosRetencion.IEPS
						r.Impuesto = "003"

					Case Else
						r.Impuesto = ""

				End Select

				' Only an Importe above -1 is added to the retention total.
				If Importe > -1 Then
					If catCFDI_Decimal(Importe, opCATCFDI_Decimal.Moneda) = False Then Throw New ArgumentException("Error (Pagos - Impuestos): El campo Importe del nodo Retencion no cumple con el requisito")
					r.Importe = Importe
					vret += Importe
				Else
					r.Importe = -1
				End If

				vRetenciones.Add(r)
			End Sub

			''' <summary>
			''' Importar el total de los Impuestos Retenidos
			''' </summary>
			''' <value>Suma de los importes de los impuestos retenidos</value>
			''' <returns>Suma de los importes de los impuestos retenidos</returns>
			''' <remarks></remarks>
			Public ReadOnly Property TotalImpuestosRetenidos As Double
				Get
					Return vret
				End Get
			End Property

			''' <summary>
			''' Importar el total de los Impuestos Trasladados
			''' </summary>
			''' <value>Suma de los importes de los impuestos trasladados</value>
			''' <returns>Suma de los importes de los impuestos trasladados</returns>
			''' <remarks></remarks>
			Public ReadOnly Property TotalImpuestosTrasladados As Double
				Get
					Return vtr
				End Get
			End Property

			''' <summary>
			''' El total de elementos de Traslados
			''' </summary>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function Count() As Integer
				Return vTraslados.Count
			End Function

			''' <summary>
			''' El total de elementos de Retenciones
			''' </summary>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function CountAt() As Integer
				Return vRetenciones.Count
			End Function

			''' <summary>
			''' Obtener los elementos de Traslados
			''' </summary>
			''' <param name="Fila">Posición de la fila a obtener</param>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function Value(Fila As Integer) As resImpuestosP
				Dim t = vTraslados.Item(Fila)
				If t Is Nothing Then Return Nothing
				Return DirectCast(t, resImpuestosP)
			End Function

			''' <summary>
			''' Obtener los elementos de Retenciones
			''' </summary>
			''' <param name="Fila">Posición de la fila a obtener</param>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function ValueAt(Fila As Integer) As resImpuestosP
				Dim t = vRetenciones.Item(Fila)
				If t Is Nothing Then Return Nothing
				Return DirectCast(t, resImpuestosP)
			End Function

			''' <summary>
			''' The numeric values follow declaration order (IVA=0, IEPS=1, ISR=2), and the
			''' range check in AgregarRetencion relies on that.
			''' </summary>
			Public Enum opPagosImpuestosRetencion
				IVA
				IEPS
				ISR
			End Enum

			''' <summary>
			''' The values follow declaration order (Tasa=0, Cuota=1, Exento=2). The range check
			''' in AgregarTraslado and the text written to XML both depend on these members.
			''' </summary>
			Public Enum opPagosImpuestosTipoFactor
				Tasa
				Cuota
				Exento
			End Enum

			Public Enum opPagosImpuestosTraslado
				IVA
				IEPS
			End Enum

			Public Structure resImpuestosP
				Public Impuesto As String
				Public TipoFactor As String
				Public TasaOCuota As Double
				Public Importe As Double
			End Structure
		End Class


	End Class

	''' <summary>
	''' Clase para la configuración de la información de encabezado de un Cfdi
	''' </summary>
	''' <remarks></remarks>
	Public Class Comprobante

		''' <summary>
		''' Clase para la declaración del encabezado de un Cfdi
		''' </summary>
		''' <param name="Serie">Serie</param>
		''' <param name="Folio">Folio</param>
		''' <param name="Fecha">Fecha y hora</param>
		''' <param name="LugarExpedicion">C.P del lugar de expedición</param>
		''' <param name="Confirmacion">5 dígitos generados por LA EMPRESA para la generación de este campo, para ver el cálculo correspondiente a que hace referencia la regla</param>
		''' <remarks></remarks>
		Public Sub New(Serie As String,
		               Folio As String,
		               Fecha As Date,
		               LugarExpedicion As String,
		               Optional Confirmacion As String = "")
			If Not IsDate(Fecha) Then Throw New ArgumentException("Error (Pagos - Comprobante): El campo Fecha debe contener un dato de tipo date/time")
			vFecha = Fecha

			' LugarExpedicion must be numeric and exactly five characters long; for example,
			' "06600" passes.
			If IsNumeric(LugarExpedicion.Trim) = False Or (IsNumeric(LugarExpedicion.Trim) And Not LugarExpedicion.Trim.Length = 5) Then Throw New ArgumentException("Error (Pagos - Comprobante): El campo LugarExpedicion debe tener como valor un Código Postal")
			vLugarExpedicion = LugarExpedicion.Trim

			' Folio is checked even when empty, so the Folio rule decides whether an empty
			' folio is allowed. The checks run in the order Fecha, LugarExpedicion, Folio,
			' Serie, which sets which error is reported first.
			If catCFDI_String(Folio.Trim, opCATCFDI_String.Folio) = False Then Throw New ArgumentException("Error (Pagos - Comprobante): El campo Folio contiene caracteres ó cantidad de caracteres no permitidos")
			vFolio = Folio.Trim

			If catCFDI_String(Serie.Trim, opCATCFDI_String.Serie) = False Then Throw New ArgumentException("Error (Pagos - Comprobante): El campo Serie contiene caracteres ó cantidad de caracteres no permitidos")
			vSerie = Serie.Trim

			' Confirmacion is optional and stays empty unless a non-blank value passes its
			' check.
			If Confirmacion.Trim.Length > 0 Then
				If catCFDI_String(Confirmacion.Trim, opCATCFDI_String.Confirmacion) = False Then Throw New ArgumentException("Error (Pagos - Comprobante): El campo Confirmacion contiene caracteres ó cantidad de caracteres no permitidos")
				vConfirmacion = Confirmacion.Trim
			End If

		End Sub

		''' <summary>
		''' Fecha
		''' </summary>
		''' <value>Fecha y hora de Emisión Establecer con "Now"</value>
		''' <returns>Fecha y hora de Emisión Establecer con "Now"</returns>
		''' <remarks></remarks>
		Public ReadOnly Property Fecha As Date
			Get
				Return vFecha
			End Get
		End Property
		Private vFecha As Date

		''' <summary>
		''' Folio
		''' </summary>
		''' <value>Número que debe asignarse a la factura</value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property Folio As String
			Get
				Return vFolio
			End Get
		End Property
		Private vFolio As String = ""

		''' <summary>
		''' Lugar Expedición 
		''' </summary>
		''' <value>C.P del lugar de expedición</value>
		''' <returns>C.P del lugar de expedición</returns>
		''' <remarks></remarks>
		Public ReadOnly Property LugarExpedicion As String
			Get
				Return vLugarExpedicion
			End Get
		End Property
		Private vLugarExpedicion As String = ""

		''' <summary>
		''' Confirmacion
		''' </summary>
		''' <value>Nodo condicional se utiliza para expresar la confirmación para que el comprobante pueda ser emitido con la clave de un proveedor de certificación de CFDI cuando el resultado de que la sumatoria del Total del comprobante más el IVA trasladado supere $ 2,000,000.00 (DOS MILLONES DE PESOS 00/100 M.N.), 5 dígitos generados por el SAT para la generación de este campo, para ver el cálculo correspondiente a que hace referencia el "Apartado Válido de acuerdo a la regla 2.7.1.35. (Resolución Miscelánea Fiscal 2014 [Versión 1.0] para el Sexto Transitorio de la Miscelánea Fiscal 2013 [Versión 1.0])"</value>
		''' <returns>Nodo condicional se utiliza para expresar la confirmación para que el comprobante pueda ser emitido con la clave de un proveedor de certificación de CFDI cuando el resultado de que la sumatoria del Total del comprobante más el IVA trasladado supere $ 2,000,000.00 (DOS MILLONES DE PESOS 00/100 M.N.), 5 dígitos generados por el SAT para la generación de este campo, para ver el cálculo correspondiente a que hace referencia el "Apartado Válido de acuerdo a la regla 2.7.1.35. (Resolución Miscelánea Fiscal 2014 [Versión 1.0] para el Sexto Transitorio de la Miscelánea Fiscal 2013 [Versión 1.0])"</returns>
		''' <remarks></remarks>
		Public ReadOnly Property Confirmacion As String
			Get
				Return vConfirmacion
			End Get
		End Property
		Private vConfirmacion As String = ""

		Public ReadOnly Property Serie As String
			Get
				Return vSerie
			End Get
		End Property
		Private vSerie As String = ""

		Public Enum opMetodoDePago
			PUE
			PPD
		End Enum

		Public Enum opTipoDeComprobante
			Ingreso
			Egreso
			Traslado
		End Enum

	End Class
	''' <summary>
	''' Clase para la declaración del Emisor
	''' </summary>
	''' <remarks></remarks>
	Public Class Emisor

		''' <summary>
		''' Clase para la declaración del Emisor
		''' </summary>
		''' <param name="Rfc">Contiene la Clave del Registro Federal de Contribuyentes correspondiente al Contribuyente emisor</param>
		''' <param name="RegimenFiscal">Clave del Régimen</param>
		''' <param name="Nombre">Razón social del contribuyente emisor, deberá expresar el mismo valor que el atributo "nombre" del elemento "cfdi:Emisor" que se encuentra en el certificado de sello digital vigente del emisor</param>
		''' <remarks></remarks>
		Public Sub New(Rfc As String, RegimenFiscal As String, Optional Nombre As String = "")

			' The RFC is trimmed and upper-cased before both the check and storage.
			If catCFDI_String(Rfc.Trim.ToUpper, opCATCFDI_String.RFC) = False Then Throw New ArgumentException("Error (Pagos - Emisor): El campo Rfc no cumple con el requisito")
			vRfc = Rfc.Trim.ToUpper

			If Nombre.Trim.Length > 0 Then
				If catCFDI_String(Nombre.Trim, opCATCFDI_String.Nombre) = False Then Throw New ArgumentException("Error (Pagos - Emisor): El campo Nombre contiene caracteres no permitidos ó excede el límite de caracteres permitidos")
				vNombre = Nombre.Trim
			End If

			' RegimenFiscal must be numeric. It is stored trimmed.
			If Not IsNumeric(RegimenFiscal.Trim.ToUpper) Then Throw New ArgumentException("Error (Pagos - Emisor): El RegimenFiscal no contiene un valor permitido")
			vRegimenFiscal = RegimenFiscal.Trim.ToUpper
		End Sub

		''' <summary>
		''' Nombre del Emisor
		''' </summary>
		''' <value>Razón social del contribuyente emisor, deberá expresar el mismo valor que el atributo "nombre" del elemento "cfdi:Emisor" que se encuentra en el certificado de sello digital vigente del emisor</value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property Nombre As String
			Get
				Return vNombre
			End Get
		End Property
		Private vNombre As String = ""

		''' <summary>
		''' RFC del Emisor
		''' </summary>
		''' <value>Contiene la Clave del Registro Federal de Contribuyentes correspondiente al Contribuyente emisor</value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property Rfc As String
			Get
				Return vRfc
			End Get
		End Property
		Private vRfc As String = ""

		''' <summary>
		''' Regimen Fiscal del Emisor
		''' </summary>
		''' <value>Clave del Régimen</value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property RegimenFiscal As String
			Get
				Return vRegimenFiscal
			End Get
		End Property
		Private vRegimenFiscal As String = ""


	End Class


	''' <summary>
	''' Clase para la declaración del Receptor
	''' </summary>
	''' <remarks></remarks>
	Public Class Receptor

		Private vRegimenFiscal As String = ""

		''' <summary>
		''' Clase para la declaración del Receptor
		''' </summary>
		''' <param name="Rfc">Contiene la Clave del Registro Federal de Contribuyentes correspondiente al contribuyente receptor del comprobante</param>
		''' <param name="Nombre">Nombre(s), primer apellido, segundo apellido, según corresponda</param>
		''' <param name="ResidenciaFiscal">Si el residente en el extranjero es considerado residente en territorio nacional para efectos fiscales</param>
		''' <param name="NumRegIdTrib">Número de registro o identificación fiscal del receptor</param>
		''' <remarks></remarks>
		Public Sub New(Rfc As String,
		               Optional Nombre As String = "",
		         Optional ResidenciaFiscal As String = "",
		         Optional NumRegIdTrib As String = "")

			If catCFDI_String(Rfc.Trim.ToUpper, opCATCFDI_String.RFC) = False Then Throw New ArgumentException("Error (Receptor): El campo Rfc del nodo Receptor no cumple con el requisito")
			vRfc = Rfc.Trim.ToUpper

			If Nombre.Trim.Length > 0 Then
				If catCFDI_String(Nombre.Trim, opCATCFDI_String.Nombre) = False Then Throw New ArgumentException("Error (Receptor): El campo Nombre del nodo Receptor contiene caracteres no permitidos ó excede el límite de caracteres permitidos")
				vNombre = Nombre.Trim
			End If

			If ResidenciaFiscal.Trim.Length > 0 Then
				' CChar takes only the first character, so only that character is tested to be
				' a letter.
				If Not Char.IsLetter(CChar(ResidenciaFiscal.Trim.ToUpper)) Then Throw New ArgumentException("Error (Receptor): El campo ResidenciaFiscal del nodo Receptor solo permite letras")
				vResidenciaFiscal = ResidenciaFiscal.Trim.ToUpper
			End If

			If NumRegIdTrib.Trim.Length > 0 Then
				' The limit of 40 is counted after trimming.
				If NumRegIdTrib.Trim.Length > 40 Then Throw New ArgumentException("Error (Receptor): El campo NumRegIdTrib del nodo Receptor no puede exceder los 40 caracteres")
				vNumRegIdTrib = NumRegIdTrib.Trim
			End If
		End Sub

		''' <summary>
		''' Nombre del Receptor
		''' </summary>
		''' <value>Nombre(s), primer apellido, segundo apellido, según corresponda</value>
		''' <returns>Nombre(s), primer apellido, segundo apellido, según corresponda</returns>
		''' <remarks></remarks>
		Public ReadOnly Property Nombre As String
			Get
				Return vNombre
			End Get
		End Property
		Private vNombre As String = ""

		''' <summary>
		''' RFC del Receptor
		''' </summary>
		''' <value>Contiene la Clave del Registro Federal de Contribuyentes correspondiente al contribuyente receptor del comprobante</value>
		''' <returns>Contiene la Clave del Registro Federal de Contribuyentes correspondiente al contribuyente receptor del comprobante</returns>
		''' <remarks></remarks>
		Public ReadOnly Property Rfc As String
			Get
				Return vRfc
			End Get
		End Property
		Private vRfc As String = ""

		''' <summary>
		''' Residencia Fiscal
		''' </summary>
		''' <value>Si el residente en el extranjero es considerado residente en territorio nacional para efectos fiscales</value>
		''' <returns>Si el residente en el extranjero es considerado residente en territorio nacional para efectos fiscales</returns>
		''' <remarks></remarks>
		Public ReadOnly Property ResidenciaFiscal As String
			Get
				Return vResidenciaFiscal
			End Get
		End Property
		Private vResidenciaFiscal As String = ""

		''' <summary>
		''' Número de Registro o Identificación Fiscal del Receptor
		''' </summary>
		''' <value>Número de registro o identificación fiscal del receptor</value>
		''' <returns>Número de registro o identificación fiscal del receptor</returns>
		''' <remarks></remarks>
		Public ReadOnly Property NumRegIdTrib As String
			Get
				Return vNumRegIdTrib
			End Get
		End Property
		Private vNumRegIdTrib As String = ""

	End Class


	''' <summary>
	''' Clase para agrupar los UUID de facturas relacionadas a una nota de crédito
	''' </summary>
	''' <remarks></remarks>
	Public Class CfdiRelacionados

		Private vUUID As New ArrayList
		''' <summary>
		''' Agregar y configurar un elemento de CfdiRelacionados
		''' </summary>
		''' <param name="UUID">Contiene el folio fiscal (UUID) de un CFDI relacionado con el presente comprobante</param>
		''' <remarks></remarks>
		Public Sub AgregarUUID(UUID As String)
			' The UUID is trimmed and upper-cased before the check and before storage.
			' Duplicates are not refused.
			If catCFDI_String(UUID.Trim.ToUpper, opCATCFDI_String.UUID) = False Then Throw New ArgumentException("Error (CfdiRelacionados): El campo UUID del nodo CfdiRelacionado no cumple con el requisito")
			vUUID.Add(UUID.Trim.ToUpper)
		End Sub

		''' <summary>
		''' Obtener el total de listado de UUID
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function Count() As Long
			' This returns a Long. It serves as the loop bound in PagosaXML and as the
			' emptiness test in ValidarDatos.
			Return vUUID.Count
		End Function

		''' <summary>
		''' Obtener el UUID
		''' </summary>
		''' <param name="Item">Posición de la fila</param>
		''' <returns>Devolver el UUID</returns>
		''' <remarks></remarks>
		Public Function Value(Item As Integer) As String
			Return CStr(vUUID.Item(Item))
		End Function

	End Class

End Class
