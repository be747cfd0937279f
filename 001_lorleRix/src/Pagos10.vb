' Clases de serialización del complemento de recepción de pagos 1.0 (http://www.sat.gob.mx/Pagos), en la forma que da xsd.exe.

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/Pagos"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.sat.gob.mx/Pagos", IsNullable:=False)>  _
Partial Public Class Pagos

    ''' <summary>
    ''' Each PagosPago becomes one Pago element under the root, with no wrapper element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Pago")>  _
    Public Property Pago As PagosPago()

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Version As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/Pagos")>  _
Partial Public Class PagosPago

    ''' <summary>
    ''' Repeated DoctoRelacionado elements inside each Pago; Nothing or an empty array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("DoctoRelacionado")>  _
    Public Property DoctoRelacionado As PagosPagoDoctoRelacionado()

    ''' <summary>
    ''' A Date with no Specified flag, always written as xs:dateTime text. The Kind of the value
    ''' decides whether a time-zone offset follows the time, and an unset value gives the minimum
    ''' date.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property FechaPago As Date

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property FormaDePagoP As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MonedaP As String

    ''' <summary>
    ''' Written only when TipoCambioPSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TipoCambioP As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TipoCambioPSpecified As Boolean

    ''' <summary>
    ''' Always written, even when 0. The Decimal's scale passes through, so 400.00D is written as
    ''' "400.00" and 400D as "400".
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Monto As Decimal

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumOperacion As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property RfcEmisorCtaOrd As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NomBancoOrdExt As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CtaOrdenante As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property RfcEmisorCtaBen As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CtaBeneficiario As String

    ''' <summary>
    ''' A String with a Specified flag, so it is written only when TipoCadPagoSpecified is True.
    ''' CertPago, CadPago and SelloPago below have no flag and appear whenever they are not Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TipoCadPago As String

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TipoCadPagoSpecified As Boolean

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CertPago As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CadPago As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property SelloPago As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/Pagos")>  _
Partial Public Class PagosPagoDoctoRelacionado

    ''' <summary>
    ''' Plain text with no format check here; the letter case given is the case written.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property IdDocumento As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Serie As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Folio As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MonedaDR As String

    ''' <summary>
    ''' Written only when TipoCambioDRSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TipoCambioDR As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TipoCambioDRSpecified As Boolean

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MetodoDePagoDR As String

    ''' <summary>
    ''' Held as a String under the xs:integer data type, so the caller passes digits such as "1";
    ''' this class does no arithmetic on it.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>  _
    Public Property NumParcialidad As String

    ''' <summary>
    ''' Each of the three amounts appears only if its own Specified flag is True. The class does not
    ''' check that ImpSaldoAnt minus ImpPagado equals ImpSaldoInsoluto, so the caller must keep that
    ''' balance, as in 1000.00 - 400.00 = 600.00.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ImpSaldoAnt As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ImpSaldoAntSpecified As Boolean

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ImpPagado As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ImpPagadoSpecified As Boolean

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ImpSaldoInsoluto As Decimal

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ImpSaldoInsolutoSpecified As Boolean

End Class
