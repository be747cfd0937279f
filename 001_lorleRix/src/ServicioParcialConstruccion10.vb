' Clases de serialización del complemento servicioparcialconstruccion 1.0 (http://www.sat.gob.mx/servicioparcialconstruccion), en la forma que da xsd.exe.

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/servicioparcialconstruccion"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.sat.gob.mx/servicioparcialconstruccion", IsNullable:=False)>  _
Partial Public Class parcialesconstruccion

    ''' <summary>
    ''' A single Inmueble element; Nothing omits it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute()>  _
    Public Property Inmueble As parcialesconstruccionInmueble

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Version As String

    ''' <summary>
    ''' NumPerLicoAut is a plain string attribute written when not Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NumPerLicoAut As String

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/servicioparcialconstruccion")>  _
Partial Public Class parcialesconstruccionInmueble

    ''' <summary>
    ''' Every Inmueble field is a String attribute: Nothing omits it, and an empty string writes an
    ''' empty attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Calle As String

    ''' <summary>
    ''' Named NoExterior and NoInterior here, not NumeroExterior and NumeroInterior as in the
    ''' ComercioExterior address types, so values cannot be copied between them by matching names.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NoExterior As String

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property NoInterior As String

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
    ''' Text, so leading zeros survive. This type has no Pais attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CodigoPostal As String

End Class
