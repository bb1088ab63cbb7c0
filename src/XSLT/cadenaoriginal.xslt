<?xml version="1.0" encoding="UTF-8"?>
<!-- Cadena original: "||", the values of the attributes of every element in document order joined by "|", "||".
     Left out: Sello and Certificado (any case), the xsi: attributes, the Addenda and the TimbreFiscalDigital.
     The build copies this file as cadenaoriginal_3_2, _3_3, _4_0 and retenciones.xslt. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
                xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital">
  <xsl:output method="text" encoding="UTF-8"/>
  <xsl:variable name="mayusculas" select="'ABCDEFGHIJKLMNOPQRSTUVWXYZ'"/>
  <xsl:variable name="minusculas" select="'abcdefghijklmnopqrstuvwxyz'"/>
  <xsl:template match="/">
    <xsl:text>|</xsl:text>
    <xsl:apply-templates select="*"/>
    <xsl:text>||</xsl:text>
  </xsl:template>
  <xsl:template match="*">
    <xsl:for-each select="@*[namespace-uri() != 'http://www.w3.org/2001/XMLSchema-instance'
                             and translate(local-name(), $mayusculas, $minusculas) != 'sello'
                             and translate(local-name(), $mayusculas, $minusculas) != 'certificado']">
      <xsl:text>|</xsl:text>
      <xsl:value-of select="normalize-space(.)"/>
    </xsl:for-each>
    <xsl:apply-templates select="*"/>
  </xsl:template>
  <xsl:template match="*[local-name() = 'Addenda'] | tfd:TimbreFiscalDigital"/>
</xsl:stylesheet>
