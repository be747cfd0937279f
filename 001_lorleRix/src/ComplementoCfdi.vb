' Builds four kinds of XML complement documents (INE, Pagos, ComercioExterior and
' parcialesconstruccion) as XmlSerializer object graphs and writes each to a UTF-8 file. Each
' class keeps a root object plus private lists of child items. Its Agrega/Datos methods add items
' to those lists one at a time. Its CreaXML method then copies the lists into arrays on the root,
' sets the version, serializes with a fixed namespace prefix and returns the path it was given.
' Items must be added before CreaXML is called, and the lists are not cleared afterwards, so a
' later CreaXML call on the same instance includes everything added so far.
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Text
Imports System.Xml.Serialization
Public Class ComplINE11
    Private INE_Compl As New INE
    ''' <summary>
    ''' Entities accumulate in call order and are never cleared, so every later INE_CreaXML call on
    ''' this instance repeats them.
    ''' </summary>
    Private INE_Entidad As New List(Of INEEntidad)

    Sub New()
    End Sub

    ''' <summary>
    ''' When no IDContabilidad arguments are passed, VB supplies an empty ParamArray rather than
    ''' Nothing, so the entity gets an empty Contabilidad array. The Nothing check below only
    ''' matters when a caller passes Nothing explicitly.
    ''' </summary>
    Sub INE_AgregaEntidad(ClaveEntidad As String, Ambito As String, ParamArray IDContabilidad() As String)
        Dim Entidad As New INEEntidad
        With Entidad
            .ClaveEntidad = ClaveEntidad
            If Ambito = "" Then
                .AmbitoSpecified = False
            Else
                ' Matching is case-insensitive. Any other non-empty text leaves the flag False, so
                ' no attribute is emitted.
                If (UCase(Ambito) = "LOCAL") Or (UCase(Ambito) = "L") Then .Ambito = INEEntidadAmbito.Local : .AmbitoSpecified = True
                If (UCase(Ambito) = "FEDERAL") Or (UCase(Ambito) = "F") Then .Ambito = INEEntidadAmbito.Federal : .AmbitoSpecified = True
            End If
            If Not IDContabilidad Is Nothing Then
                Dim Contabilidad As New List(Of INEEntidadContabilidad)
                For Each ID As String In IDContabilidad
                    Dim EntidadContabilidad As INEEntidadContabilidad
                    EntidadContabilidad = New INEEntidadContabilidad
                    ' Val reads the leading numeric part and ignores embedded spaces, e.g. "12abc"
                    ' gives 12, "1 2" gives 12 and "abc" gives 0, so bad input never throws here.
                    EntidadContabilidad.IdContabilidad = Val(ID)
                    Contabilidad.Add(EntidadContabilidad)
                Next
                .Contabilidad = Contabilidad.ToArray
            End If
        End With
        INE_Entidad.Add(Entidad)
    End Sub

    Function INE_CreaXML(TipoProceso As String, TipoComite As String, IDContabilidad As String, RutaXML As String) As String
        With INE_Compl
            .Version = "1.1"
            ' Enum.Parse is case-sensitive and throws ArgumentException for an empty string or an
            ' unknown name; a numeric string such as "0" is accepted as the underlying value.
            .TipoProceso = [Enum].Parse(GetType(INETipoProceso), TipoProceso)
            ' The Specified flags follow the XmlSerializer convention: when False, the matching
            ' attribute is left out of the XML whatever its value.
            If TipoComite = "" Then
                .TipoComiteSpecified = False
            Else
                .TipoComiteSpecified = True
                .TipoComite = TipoComite
            End If
            If IDContabilidad = "" Then
                .IdContabilidadSpecified = False
            Else
                .IdContabilidadSpecified = True
                ' Same Val parsing as in INE_AgregaEntidad, so a non-numeric string still marks
                ' the attribute present with value 0.
                .IdContabilidad = Val(IDContabilidad)
            End If
            ' Snapshot of every entity added so far; entities added after this call only appear on
            ' the next call.
            .Entidad = INE_Entidad.ToArray
        End With

        ' Creates or overwrites the file at RutaXML. Encoding.UTF8 writes a byte-order mark before
        ' the XML declaration.
        Dim objWriter As New XmlTextWriter(RutaXML, System.Text.Encoding.UTF8)
        Dim spacioNombres As New XmlSerializerNamespaces
        ' Mapping the namespace to a prefix makes the elements come out as ine:... instead of
        ' using a default xmlns declaration.
        spacioNombres.Add("ine", "http://www.sat.gob.mx/ine")
        Dim xs As New XmlSerializer(GetType(INE))

        xs.Serialize(objWriter, INE_Compl, spacioNombres)
        ' Close flushes the buffered XML and releases the file; until then the file may be
        ' incomplete.
        objWriter.Close()

        Return RutaXML
    End Function
End Class

Public Class ComplPagos
    Private Pagos_Compl As New Pagos
    ''' <summary>
    ''' Related documents accumulate across Pagos_AgregaDR calls and all of them are attached to the
    ''' first payment only; the list is never reset.
    ''' </summary>
    Private Pagos_DoctoRelacionado As New List(Of PagosPagoDoctoRelacionado)

    Sub New()
    End Sub

    ''' <summary>
    ''' TipoCambioDR is optional through its Specified flag, but the three amount flags are always
    ''' set, so those amounts are emitted even when the strings are empty.
    ''' </summary>
    Sub Pagos_AgregaDR(IdDocumento As String, Serie As String, Folio As String, MonedaDR As String, TipoCambioDR As String, MetodoPagoDR As String, NumParcialidad As String, ImpSaldoAnt As String, ImpPagado As String, ImpSaldoInsoluto As String)
        Dim Dr As New PagosPagoDoctoRelacionado
        With Dr
            .IdDocumento = IdDocumento
            .Serie = Serie
            .Folio = Folio
            .MonedaDR = MonedaDR
            If TipoCambioDR = "" Then
                .TipoCambioDRSpecified = False
            Else
                .TipoCambioDR = TipoCambioDR
                .TipoCambioDRSpecified = True
            End If
            .MetodoDePagoDR = MetodoPagoDR
            .NumParcialidad = NumParcialidad
            .ImpSaldoAnt = ImpSaldoAnt
            .ImpSaldoAntSpecified = True
            .ImpPagado = ImpPagado
            .ImpPagadoSpecified = True
            .ImpSaldoInsoluto = ImpSaldoInsoluto
            .ImpSaldoInsolutoSpecified = True
        End With
        Pagos_DoctoRelacionado.Add(Dr)
    End Sub

    Function Pagos_CreaXML(FechaPago As String, FormaDePagoP As String, MonedaP As String, TipoCambioP As String, Monto As String, NumOperacion As String, RfcEmisorCtaOrd As String, NomBancoOrdExt As String, CtaOrdenante As String, RfcEmisorCtaBen As String, CtaBeneficiario As String, TipoCadPago As String, CertPago As String, CadPago As String, SelloPago As String, RutaXML As String, Optional SegundoPago As String = Nothing)
        Dim Pago As New List(Of PagosPago)
        Dim Pagos_Pago As New PagosPago
        With Pagos_Pago
            ' The string is converted to a Date using the current culture and then re-formatted as
            ' a general date, so the written text depends on the thread culture. Input that cannot
            ' be read as a date throws InvalidCastException.
            .FechaPago = FormatDateTime(FechaPago, DateFormat.GeneralDate)
            .FormaDePagoP = FormaDePagoP
            .MonedaP = MonedaP
            If TipoCambioP = "" Then
                .TipoCambioPSpecified = False
            Else
                .TipoCambioP = TipoCambioP
                .TipoCambioPSpecified = True
            End If
            .Monto = Monto
            ' VB Trim returns "" for Nothing, so null and whitespace-only inputs both become
            ' Nothing and the attribute is omitted. Non-blank values keep their original untrimmed
            ' text, e.g. " 123 " stays " 123 ".
            .NumOperacion = IIf(Trim(NumOperacion) = "", Nothing, NumOperacion)
            .RfcEmisorCtaOrd = IIf(Trim(RfcEmisorCtaOrd) = "", Nothing, RfcEmisorCtaOrd)
            .NomBancoOrdExt = IIf(Trim(NomBancoOrdExt) = "", Nothing, NomBancoOrdExt)
            .CtaOrdenante = IIf(Trim(CtaOrdenante) = "", Nothing, CtaOrdenante)
            .RfcEmisorCtaBen = IIf(Trim(RfcEmisorCtaBen) = "", Nothing, RfcEmisorCtaBen)
            .CtaBeneficiario = IIf(Trim(CtaBeneficiario) = "", Nothing, CtaBeneficiario)
            ' Unlike the Trim checks around it, this test is exact, so a value of " " counts as
            ' specified.
            If TipoCadPago = "" Then
                .TipoCadPagoSpecified = False
            Else
                .TipoCadPago = TipoCadPago
                .TipoCadPagoSpecified = True
            End If
            .CertPago = IIf(Trim(CertPago) = "", Nothing, CertPago)
            .CadPago = IIf(Trim(CadPago) = "", Nothing, CadPago)
            .SelloPago = IIf(Trim(SelloPago) = "", Nothing, SelloPago)
            .DoctoRelacionado = Pagos_DoctoRelacionado.ToArray
        End With
        Pago.Add(Pagos_Pago)
        ' SegundoPago must split on "|" into at least 15 fields or the indexing below throws
        ' IndexOutOfRangeException. Fields 1 to 14 map to NumOperacion, Monto, MonedaP,
        ' FormaDePagoP, FechaPago, Serie, Folio, IdDocumento, NumParcialidad, MetodoDePagoDR,
        ' MonedaDR, ImpSaldoAnt, ImpPagado and ImpSaldoInsoluto.
        If Not SegundoPago Is Nothing Then
            Dim sPago() As String = SegundoPago.Split("|"c)
            Dim Pa2 As New PagosPago
            With Pa2
                ' Fields are copied verbatim: the date is not re-formatted like the first
                ' payment's, and an empty field stays "" instead of becoming Nothing.
                .FechaPago = sPago(5)
                .FormaDePagoP = sPago(4)
                .MonedaP = sPago(3)
                .TipoCambioPSpecified = False
                .Monto = sPago(2)
                .NumOperacion = sPago(1)
                .RfcEmisorCtaOrd = Nothing
                .NomBancoOrdExt = Nothing
                .CtaOrdenante = Nothing
                .RfcEmisorCtaBen = Nothing
                .CtaBeneficiario = Nothing
                .TipoCadPagoSpecified = False
                .CertPago = Nothing
                .CadPago = Nothing
                .SelloPago = Nothing
                ' The second payment always carries exactly one related document, built only from
                ' SegundoPago and independent of the accumulated list.
                Dim sDoctoRelacionado As New List(Of PagosPagoDoctoRelacionado)
                Dim DoctoRelacionado As New PagosPagoDoctoRelacionado
                With DoctoRelacionado
                    .IdDocumento = sPago(8)
                    .Serie = sPago(6)
                    .Folio = sPago(7)
                    .MonedaDR = sPago(11)
                    .TipoCambioDRSpecified = False
                    .MetodoDePagoDR = sPago(10)
                    .NumParcialidad = sPago(9)
                    .ImpSaldoAnt = sPago(12)
                    .ImpSaldoAntSpecified = True
                    .ImpPagado = sPago(13)
                    .ImpPagadoSpecified = True
                    .ImpSaldoInsoluto = sPago(14)
                    .ImpSaldoInsolutoSpecified = True
                End With
                sDoctoRelacionado.Add(DoctoRelacionado)
                .DoctoRelacionado = sDoctoRelacionado.ToArray
            End With
            Pago.Add(Pa2)
        End If

        With Pagos_Compl
            .Version = "1.0"
            ' Holds one payment, or two when SegundoPago was given, in that order.
            .Pago = Pago.ToArray
        End With

        Dim objWriter As New XmlTextWriter(RutaXML, System.Text.Encoding.UTF8)
        Dim spacioNombres As New XmlSerializerNamespaces
        spacioNombres.Add("pago10", "http://www.sat.gob.mx/Pagos")
        Dim xs As New Serialization.XmlSerializer(GetType(Pagos))

        xs.Serialize(objWriter, Pagos_Compl, spacioNombres)
        objWriter.Close()

        Return RutaXML
    End Function

End Class

Public Class ComplCOMEXT11
    Private COMEXT_Compl As New ComercioExterior
    ''' <summary>
    ''' Emisor and Receptor are single objects reused across calls. A later Datos call overwrites
    ''' Curp/NumRegIdTrib, but with TieneDomilicio False it leaves any earlier Domicilio in place.
    ''' </summary>
    Private COMEXT_Emisor As New ComercioExteriorEmisor
    Private COMEXT_Propietario As New List(Of ComercioExteriorPropietario)
    Private COMEXT_Receptor As New ComercioExteriorReceptor
    Private COMEXT_Destinatario As New List(Of ComercioExteriorDestinatario)
    ''' <summary>
    ''' Addresses staged here wait for the next COMEXT_AgregaDestinatario call, which takes them
    ''' all.
    ''' </summary>
    Private COMEXT_DestinatarioDomicilio As New List(Of ComercioExteriorDestinatarioDomicilio)
    Private COMEXT_Mercancias As New List(Of ComercioExteriorMercancia)
    Private COMEXT_MercDescrip As New List(Of ComercioExteriorMercanciaDescripcionesEspecificas)

    Sub New()
    End Sub

    ''' <summary>
    ''' Omitted address parts default to "" rather than Nothing, so they are assigned as empty
    ''' strings. SPC_CreaXML, by contrast, turns blanks into Nothing.
    ''' </summary>
    Sub COMEXT_DatosEmisor(Curp As String, TieneDomilicio As Boolean, Calle As String, Optional NumeroExterior As String = "", Optional NumeroInterior As String = "", Optional Colonia As String = "", Optional Localidad As String = "", Optional Referencia As String = "", Optional Municipio As String = "", Optional Estado As String = "", Optional Pais As String = "", Optional CP As String = "")
        With COMEXT_Emisor
            .Curp = Curp
            If TieneDomilicio Then
                Dim Domi As New ComercioExteriorEmisorDomicilio
                With Domi
                    .Calle = Calle
                    .NumeroExterior = NumeroExterior
                    .NumeroInterior = NumeroInterior
                    .Colonia = Colonia
                    .Localidad = Localidad
                    .Referencia = Referencia
                    .Municipio = Municipio
                    .Estado = Estado
                    .Pais = Pais
                    .CodigoPostal = CP
                End With
                .Domicilio = Domi
            End If
        End With
    End Sub

    Sub COMEXT_AgregaPropietario(NumRegIdTrib As String, ResidenciaFiscal As String)
        Dim Propietario As New ComercioExteriorPropietario
        With Propietario
            .NumRegIdTrib = NumRegIdTrib
            .ResidenciaFiscal = ResidenciaFiscal
        End With
        COMEXT_Propietario.Add(Propietario)
    End Sub

    Sub COMEXT_DatosReceptor(NumRegIdTrib As String, TieneDomilicio As Boolean, Optional Calle As String = "", Optional NumeroExterior As String = "", Optional NumeroInterior As String = "", Optional Colonia As String = "", Optional Localidad As String = "", Optional Referencia As String = "", Optional Municipio As String = "", Optional Estado As String = "", Optional Pais As String = "", Optional CP As String = "")
        With COMEXT_Receptor
            .NumRegIdTrib = NumRegIdTrib
            If TieneDomilicio Then
                Dim Domi As New ComercioExteriorReceptorDomicilio
                With Domi
                    .Calle = Calle
                    .NumeroExterior = NumeroExterior
                    .NumeroInterior = NumeroInterior
                    .Colonia = Colonia
                    .Localidad = Localidad
                    .Referencia = Referencia
                    .Municipio = Municipio
                    .Estado = Estado
                    .Pais = Pais
                    .CodigoPostal = CP
                End With
                .Domicilio = Domi
            End If
        End With
    End Sub

    Sub COMEXT_AgregaDestDomicilio(Calle As String, Optional NumeroExterior As String = "", Optional NumeroInterior As String = "", Optional Colonia As String = "", Optional Localidad As String = "", Optional Referencia As String = "", Optional Municipio As String = "", Optional Estado As String = "", Optional Pais As String = "", Optional CP As String = "")
        Dim Domi As New ComercioExteriorDestinatarioDomicilio
        With Domi
            .Calle = Calle
            .NumeroExterior = NumeroExterior
            .NumeroInterior = NumeroInterior
            .Colonia = Colonia
            .Localidad = Localidad
            .Referencia = Referencia
            .Municipio = Municipio
            .Estado = Estado
            .Pais = Pais
            .CodigoPostal = CP
        End With
        COMEXT_DestinatarioDomicilio.Add(Domi)
    End Sub
    ''' <summary>
    ''' All addresses staged since the previous recipient go to this one, so call
    ''' COMEXT_AgregaDestDomicilio for each address first. With none staged, Domicilio becomes an
    ''' empty array.
    ''' </summary>
    Sub COMEXT_AgregaDestinatario(NumRegIdTrib As String, Nombre As String)
        Dim Dest As New ComercioExteriorDestinatario
        With Dest
            .NumRegIdTrib = NumRegIdTrib
            .Nombre = Nombre
            .Domicilio = COMEXT_DestinatarioDomicilio.ToArray
        End With
        COMEXT_Destinatario.Add(Dest)
        ' Resetting the staging list means the next recipient starts with no addresses.
        COMEXT_DestinatarioDomicilio = New List(Of ComercioExteriorDestinatarioDomicilio)
    End Sub

    Sub COMEXT_AgregaMercDescrip(Marca As String, Modelo As String, SubModelo As String, NumeroSerie As String)
        Dim MerD As New ComercioExteriorMercanciaDescripcionesEspecificas
        With MerD
            .Marca = Marca
            .Modelo = Modelo
            .SubModelo = SubModelo
            .NumeroSerie = NumeroSerie
        End With
        COMEXT_MercDescrip.Add(MerD)
    End Sub

    ''' <summary>
    ''' CantidadAduana and ValorUnitarioAduana are optional: when empty, their Specified flags are
    ''' not touched here. The other four values are always assigned.
    ''' </summary>
    Sub COMEXT_AgregaMercancia(NoIdentificacion As String, FraccionArancelaria As String, CantidadAduana As String, UnidadAduana As String, ValorUnitarioAduana As String, ValorDolares As String)
        Dim Mer As New ComercioExteriorMercancia
        With Mer
            .NoIdentificacion = NoIdentificacion
            .FraccionArancelaria = FraccionArancelaria
            If CantidadAduana <> "" Then
                .CantidadAduana = CantidadAduana
                .CantidadAduanaSpecified = True
            End If
            .UnidadAduana = UnidadAduana
            If ValorUnitarioAduana <> "" Then
                .ValorUnitarioAduana = ValorUnitarioAduana
                .ValorUnitarioAduanaSpecified = True
            End If
            .ValorDolares = ValorDolares
            ' Attaches every description added since the last good, then the list is reset. Each
            ' good's descriptions must therefore be added just before this call.
            .DescripcionesEspecificas = COMEXT_MercDescrip.ToArray
        End With
        COMEXT_Mercancias.Add(Mer)
        COMEXT_MercDescrip = New List(Of ComercioExteriorMercanciaDescripcionesEspecificas)
    End Sub

    ''' <summary>
    ''' CertificadoOrigen, Subdivision, TipoCambioUSD and TotalUSD use Specified flags and are
    ''' omitted when empty. The remaining strings are assigned as given.
    ''' </summary>
    Function COMEXT_CreaXML(MotivoTraslado As String, TipoOperacion As String, ClaveDePedimento As String, CertificadoOrigen As String, NumCertificadoOrigen As String, NumeroExortadorConfiable As String, Incoterm As String, Subdivision As String, Observaciones As String, TipoCambioUSD As String, TotalUSD As String, RutaXML As String) As String
        With COMEXT_Compl
            .Version = "1.1"
            .MotivoTraslado = MotivoTraslado
            .TipoOperacion = TipoOperacion
            .ClaveDePedimento = ClaveDePedimento
            If CertificadoOrigen = "" Then
                .CertificadoOrigenSpecified = False
            Else
                .CertificadoOrigen = CertificadoOrigen
                .CertificadoOrigenSpecified = True
            End If
            .NumCertificadoOrigen = NumCertificadoOrigen
            .NumeroExportadorConfiable = NumeroExortadorConfiable
            .Incoterm = Incoterm
            If Subdivision = "" Then
                .SubdivisionSpecified = False
            Else
                .Subdivision = Subdivision
                .SubdivisionSpecified = True
            End If
            .Observaciones = Observaciones
            If TipoCambioUSD = "" Then
                .TipoCambioUSDSpecified = False
            Else
                .TipoCambioUSD = TipoCambioUSD
                .TipoCambioUSDSpecified = True
            End If
            If TotalUSD = "" Then
                .TotalUSDSpecified = False
            Else
                .TotalUSD = TotalUSD
                .TotalUSDSpecified = True
            End If
            ' Takes snapshots of the staged data. Descriptions or addresses added but not yet
            ' consumed by a good or recipient do not appear in the output.
            .Emisor = COMEXT_Emisor
            .Propietario = COMEXT_Propietario.ToArray
            .Receptor = COMEXT_Receptor
            .Destinatario = COMEXT_Destinatario.ToArray
            .Mercancias = COMEXT_Mercancias.ToArray
        End With
        Dim objWriter As New XmlTextWriter(RutaXML, System.Text.Encoding.UTF8)
        Dim spacioNombres As New XmlSerializerNamespaces
        ' Elements are written with the cce11 prefix for this namespace.
        spacioNombres.Add("cce11", "http://www.sat.gob.mx/ComercioExterior11")
        Dim xs As New Serialization.XmlSerializer(GetType(ComercioExterior))

        xs.Serialize(objWriter, COMEXT_Compl, spacioNombres)
        objWriter.Close()
        Return RutaXML
    End Function
End Class

Public Class ComplSPC
    Private SPC_Compl As New parcialesconstruccion
    Sub New()
    End Sub

    ''' <summary>
    ''' With no As clause the function returns Object; the value is the RutaXML path. Unlike the
    ''' other classes, this one builds the whole complement in a single call.
    ''' </summary>
    Function SPC_CreaXML(Calle As String, NoExterior As String, NoInterior As String, Colonia As String, CodigoPostal As String, Localidad As String, Referencia As String, Municipio As String, Estado As String, NumPerLicoAut As String, RutaXML As String)
        Dim SPC_Inmueble As New parcialesconstruccionInmueble
        ' Only exact empty strings become Nothing, so the serializer omits those address parts;
        ' whitespace-only values pass through. Estado and NumPerLicoAut are assigned as given even
        ' when empty.
        If Calle = "" Then Calle = Nothing
        If NoExterior = "" Then NoExterior = Nothing
        If NoInterior = "" Then NoInterior = Nothing
        If Colonia = "" Then Colonia = Nothing
        If CodigoPostal = "" Then CodigoPostal = Nothing
        If Localidad = "" Then Localidad = Nothing
        If Referencia = "" Then Referencia = Nothing
        If Municipio = "" Then Municipio = Nothing


        With SPC_Inmueble
            .Calle = Calle
            .NoExterior = NoExterior
            .NoInterior = NoInterior
            .Colonia = Colonia
            .CodigoPostal = CodigoPostal
            .Localidad = Localidad
            .Referencia = Referencia
            .Municipio = Municipio
            .Estado = Estado
        End With
        ' SPC_Compl is reused, so each call overwrites the version, permit number and property
        ' from the previous call.
        With SPC_Compl
            .Version = "1.0"
            .NumPerLicoAut = NumPerLicoAut
            .Inmueble = SPC_Inmueble
        End With

        Dim objWriter As New XmlTextWriter(RutaXML, System.Text.Encoding.UTF8)
        Dim spacioNombres As New XmlSerializerNamespaces
        ' Elements are written with the servicioparcial prefix for this namespace.
        spacioNombres.Add("servicioparcial", "http://www.sat.gob.mx/servicioparcialconstruccion")
        Dim xs As New Serialization.XmlSerializer(GetType(parcialesconstruccion))

        xs.Serialize(objWriter, SPC_Compl, spacioNombres)
        objWriter.Close()

        Return RutaXML
    End Function
End Class
