<?xml version="1.0" encoding="UTF-8"?>
<!-- The original string of a CFDI 3.2, in the shape a caller hands to CrearCadenaOriginal: the
     values of the comprobante, issuer, receiver, line items and taxes, between pipes. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:cfdi="http://www.sat.gob.mx/cfd/3">
  <xsl:output method="text" encoding="UTF-8"/>
  <xsl:template match="/">||<xsl:apply-templates select="cfdi:Comprobante"/>|</xsl:template>
  <xsl:template match="cfdi:Comprobante">
    <xsl:for-each select="@version|@fecha|@tipoDeComprobante|@formaDePago|@subTotal|@TipoCambio|@Moneda|@total|@metodoDePago|@LugarExpedicion">
      <xsl:value-of select="normalize-space(.)"/>|</xsl:for-each>
    <xsl:for-each select="cfdi:Emisor|cfdi:Emisor/cfdi:DomicilioFiscal|cfdi:Receptor|cfdi:Receptor/cfdi:Domicilio|cfdi:Conceptos/cfdi:Concepto|cfdi:Impuestos//cfdi:Traslado|cfdi:Impuestos">
      <xsl:for-each select="@*">
        <xsl:value-of select="normalize-space(.)"/>|</xsl:for-each>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
