' Clases de serialización del complemento ComercioExterior 1.1 (http://www.sat.gob.mx/ComercioExterior11), en la forma que da xsd.exe.

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.sat.gob.mx/ComercioExterior11", IsNullable:=False)>  _
Partial Public Class ComercioExterior

    ''' <summary>
    ''' Written as a child element named after the property; when Nothing the element is left out,
    ''' and after reading it stays Nothing if the document has no Emisor element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute()>  _
    Public Property Emisor As ComercioExteriorEmisor

    ''' <summary>
    ''' Each array item becomes its own Propietario element directly under the root, with no wrapper
    ''' element. A Nothing or empty array writes none, and reading collects every Propietario
    ''' element in document order.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Propietario")>  _
    Public Property Propietario As ComercioExteriorPropietario()

    ''' <summary>
    ''' A single object rather than an array, so at most one Receptor element is written, unlike
    ''' Propietario and Destinatario.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute()>  _
    Public Property Receptor As ComercioExteriorReceptor

    ''' <summary>
    ''' Repeated like Propietario, one Destinatario element per item, and each item can itself carry
    ''' several Domicilio elements.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Destinatario")>  _
    Public Property Destinatario As ComercioExteriorDestinatario()

    ''' <summary>
    ''' XmlArrayItem, not XmlElement, so the items go inside one Mercancias wrapper element as
    ''' Mercancia children. With IsNullable False, Nothing entries are skipped rather than written
    ''' with xsi:nil. An empty array still writes an empty Mercancias wrapper, while Nothing leaves
    ''' the wrapper out.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("Mercancia", IsNullable:=False)>  _
    Public Property Mercancias As ComercioExteriorMercancia()

    ''' <summary>
    ''' A String attribute is written only when it is not Nothing; an empty string is still written,
    ''' as Version="".
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Version As String

    ''' <summary>
    ''' Held as plain text with no catalogue check in this class, so any value given, an empty one
    ''' included, goes into the XML unchanged.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MotivoTraslado As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TipoOperacion As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ClaveDePedimento As String

    ''' <summary>
    ''' An Integer cannot be Nothing, so its presence is ruled by CertificadoOrigenSpecified.
    ''' Setting CertificadoOrigen = 1 alone produces no attribute until the flag is also set True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CertificadoOrigen As Integer

    ''' <summary>
    ''' Never serialized itself. XmlSerializer consults it when writing and sets it True when the
    ''' attribute is present on reading, so a False flag after reading means the attribute was
    ''' absent and CertificadoOrigen holds 0.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property CertificadoOrigenSpecified As Boolean

    ''' <summary>
    ''' Nothing in this class ties it to CertificadoOrigen; it is written whenever it is not
    ''' Nothing, whatever CertificadoOrigenSpecified says.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumCertificadoOrigen As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroExportadorConfiable As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Incoterm As String

    ''' <summary>
    ''' With SubdivisionSpecified True, a value of 0 is written as Subdivision="0"; leaving the flag
    ''' False omits the attribute whatever the value.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Subdivision As Integer

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SubdivisionSpecified As Boolean

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Observaciones As String

    ''' <summary>
    ''' A Decimal is written with the invariant culture and keeps the scale it holds: 19.5000D gives
    ''' "19.5000" and 19.5D gives "19.5". The number of decimal places therefore comes from the
    ''' value the caller builds, not from the class.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TipoCambioUSD As Decimal

    ''' <summary>
    ''' Must be set True together with TipoCambioUSD; otherwise the rate is dropped from the output
    ''' even when it is nonzero.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TipoCambioUSDSpecified As Boolean

    ''' <summary>
    ''' This class keeps no relation between TotalUSD and the ValorDolares of the Mercancia items;
    ''' each is set on its own.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TotalUSD As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TotalUSDSpecified As Boolean

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorEmisor

    ''' <summary>
    ''' One Domicilio child element of Emisor; Nothing leaves it out.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute()>  _
    Public Property Domicilio As ComercioExteriorEmisorDomicilio

    ''' <summary>
    ''' Written as an attribute of the Emisor element only when it is not Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Curp As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorEmisorDomicilio

    ''' <summary>
    ''' Every address field in this class is a String attribute: each one left as Nothing is
    ''' omitted, and each one set to an empty string appears as an empty attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Calle As String

    ''' <summary>
    ''' NumeroExterior and NumeroInterior are text, so values such as "12-B" keep their letters and
    ''' leading zeros.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroExterior As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroInterior As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Colonia As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Localidad As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Referencia As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Municipio As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Estado As String

    ''' <summary>
    ''' Plain text; no country or state catalogue is checked in this class.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Pais As String

    ''' <summary>
    ''' Kept as a String, so a code such as "06600" keeps its leading zero, which an Integer would
    ''' drop to 6600.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CodigoPostal As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorPropietario

    ''' <summary>
    ''' One Propietario object becomes one Propietario element whose two plain string attributes are
    ''' each written only when not Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumRegIdTrib As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ResidenciaFiscal As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorReceptor

    ''' <summary>
    ''' This Domicilio type is distinct from the Emisor one even though the fields match, so an
    ''' address must be copied field by field, not assigned across. Receptor also has NumRegIdTrib
    ''' where Emisor has Curp.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute()>  _
    Public Property Domicilio As ComercioExteriorReceptorDomicilio

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumRegIdTrib As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorReceptorDomicilio

    ''' <summary>
    ''' Same attribute layout as ComercioExteriorEmisorDomicilio; each String is omitted when
    ''' Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Calle As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroExterior As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroInterior As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Colonia As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Localidad As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Referencia As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Municipio As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Estado As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Pais As String

    ''' <summary>
    ''' Text, so leading zeros survive, as in the other address types.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CodigoPostal As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorDestinatario

    ''' <summary>
    ''' An array with XmlElement, so several Domicilio elements sit directly inside the Destinatario
    ''' element, one per item. None are written when the array is Nothing or empty.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Domicilio")>  _
    Public Property Domicilio As ComercioExteriorDestinatarioDomicilio()

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumRegIdTrib As String

    ''' <summary>
    ''' A plain string attribute; Nothing omits it.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Nombre As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorDestinatarioDomicilio

    ''' <summary>
    ''' A third copy of the address layout, typed separately from the Emisor and Receptor ones;
    ''' every field is a String attribute omitted when Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Calle As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroExterior As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroInterior As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Colonia As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Localidad As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Referencia As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Municipio As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Estado As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Pais As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CodigoPostal As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorMercancia

    ''' <summary>
    ''' Repeated DescripcionesEspecificas elements inside each Mercancia, with no wrapper element;
    ''' Nothing or an empty array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("DescripcionesEspecificas")>  _
    Public Property DescripcionesEspecificas As ComercioExteriorMercanciaDescripcionesEspecificas()

    ''' <summary>
    ''' Plain text; nothing in this class keeps it unique across the Mercancias array.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NoIdentificacion As String

    ''' <summary>
    ''' Kept as text, so leading zeros survive serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property FraccionArancelaria As String

    ''' <summary>
    ''' Written only while CantidadAduanaSpecified is True, and its Decimal scale passes into the
    ''' text as stored.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CantidadAduana As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property CantidadAduanaSpecified As Boolean

    ''' <summary>
    ''' Nothing here ties it to CantidadAduana; it is written whenever it is not Nothing, even if
    ''' the quantity is omitted.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property UnidadAduana As String

    ''' <summary>
    ''' Same flag rule: written only when ValorUnitarioAduanaSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ValorUnitarioAduana As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ValorUnitarioAduanaSpecified As Boolean

    ''' <summary>
    ''' Has no Specified flag, so it is always written, zero included: a Mercancia whose
    ''' ValorDolares was never set still carries ValorDolares="0". The class does not derive it from
    ''' CantidadAduana and ValorUnitarioAduana.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ValorDolares As Decimal

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>  _
Partial Public Class ComercioExteriorMercanciaDescripcionesEspecificas

    ''' <summary>
    ''' Each of the four string attributes is omitted independently when Nothing, so a
    ''' DescripcionesEspecificas element may carry any subset of them.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Marca As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Modelo As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property SubModelo As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumeroSerie As String

End Class
