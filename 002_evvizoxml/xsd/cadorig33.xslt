<?xml version="1.0" encoding="UTF-8"?>
<!--
  Cadena original de un CFDI 3.3 (Anexo 20): "||", los valores separados por "|" y "||", cada valor
  con sus espacios normalizados, en el orden del estándar. Donde el documento ya trae atributos e
  hijos en ese orden basta la plantilla genérica; las específicas van donde el orden difiere.
  Sello y Certificado del Comprobante y el TimbreFiscalDigital no forman parte de la cadena.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:cfdi="http://www.sat.gob.mx/cfd/3" xmlns:pago10="http://www.sat.gob.mx/Pagos"
    xmlns:nomina12="http://www.sat.gob.mx/nomina12" xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital">
  <xsl:output method="text" encoding="UTF-8" indent="no"/>

  <xsl:template match="/"><xsl:text>|</xsl:text><xsl:apply-templates select="cfdi:Comprobante"/><xsl:text>||</xsl:text></xsl:template>

  <xsl:template match="@*"><xsl:text>|</xsl:text><xsl:value-of select="normalize-space(.)"/></xsl:template>

  <xsl:template match="*">
    <xsl:apply-templates select="@*[namespace-uri()='']"/>
    <xsl:apply-templates select="*"/>
  </xsl:template>

  <xsl:template match="cfdi:Comprobante">
    <xsl:apply-templates select="@*[namespace-uri()='' and name()!='Sello' and name()!='Certificado']"/>
    <xsl:apply-templates select="*"/>
  </xsl:template>

  <xsl:template match="cfdi:Receptor">
    <xsl:apply-templates select="@Rfc"/>
    <xsl:apply-templates select="@Nombre"/>
    <xsl:apply-templates select="@ResidenciaFiscal"/>
    <xsl:apply-templates select="@NumRegIdTrib"/>
    <xsl:apply-templates select="@UsoCFDI"/>
  </xsl:template>

  <xsl:template match="cfdi:Comprobante/cfdi:Impuestos">
    <xsl:apply-templates select="cfdi:Retenciones/cfdi:Retencion"/>
    <xsl:apply-templates select="@TotalImpuestosRetenidos"/>
    <xsl:apply-templates select="cfdi:Traslados/cfdi:Traslado"/>
    <xsl:apply-templates select="@TotalImpuestosTrasladados"/>
  </xsl:template>

  <xsl:template match="pago10:Impuestos">
    <xsl:apply-templates select="@TotalImpuestosRetenidos"/>
    <xsl:apply-templates select="@TotalImpuestosTrasladados"/>
    <xsl:apply-templates select="*"/>
  </xsl:template>

  <xsl:template match="nomina12:Percepcion">
    <xsl:apply-templates select="@*"/>
    <xsl:apply-templates select="nomina12:AccionesOTitulos"/>
    <xsl:apply-templates select="nomina12:HorasExtra"/>
  </xsl:template>

  <xsl:template match="tfd:TimbreFiscalDigital"/>
</xsl:stylesheet>
