' Clases de serialización del complemento INE 1.1 (http://www.sat.gob.mx/ine), en la forma que da xsd.exe.

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ine"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.sat.gob.mx/ine", IsNullable:=False)>  _
Partial Public Class INE

    ''' <summary>
    ''' Each item becomes one Entidad element directly under INE; Nothing or an empty array writes
    ''' none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Entidad")>  _
    Public Property Entidad As INEEntidad()

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Version As String

    ''' <summary>
    ''' An enum without a Specified flag, so it is always written; an unset value is the first
    ''' member, Ordinario. Reading text that matches no member name makes deserialization fail with
    ''' InvalidOperationException.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TipoProceso As INETipoProceso

    ''' <summary>
    ''' A String, yet paired with TipoComiteSpecified: it is written only when that flag is True,
    ''' even if TipoComite is set.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TipoComite As String

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TipoComiteSpecified As Boolean

    ''' <summary>
    ''' Written only when IdContabilidadSpecified is True; otherwise 0 or any other value is
    ''' dropped.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property IdContabilidad As Integer

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property IdContabilidadSpecified As Boolean

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ine")>  _
Partial Public Class INEEntidad

    ''' <summary>
    ''' Repeated Contabilidad elements inside each Entidad, with no wrapper element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Contabilidad")>  _
    Public Property Contabilidad As INEEntidadContabilidad()

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ClaveEntidad As String

    ''' <summary>
    ''' Written only when AmbitoSpecified is True; otherwise even Federal is left out.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Ambito As INEEntidadAmbito

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property AmbitoSpecified As Boolean

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ine")>  _
Partial Public Class INEEntidadContabilidad

    ''' <summary>
    ''' No Specified flag, so it is always written, as "0" when never set.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property IdContabilidad As Integer

End Class

''' <summary>
''' Serialized by member name, so the attribute text is exactly "Local" or "Federal".
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ine")>  _
Public Enum INEEntidadAmbito
    Local
    Federal
End Enum

''' <summary>
''' The member names are the XML text, accents included: Precampaña is written with ñ, and renaming
''' a member changes what is written and read.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.sat.gob.mx/ine")>  _
Public Enum INETipoProceso
    Ordinario
    Precampaña
    Campaña
End Enum
