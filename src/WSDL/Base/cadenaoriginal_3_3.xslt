<?xml version="1.0" encoding="UTF-8"?>
<!-- Original string of a CFDI 3.3 (SAT Anexo 20): "||", then each present attribute's value with
     its whitespace normalised and a "|" after it, in the Anexo's order, then "|". -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:cfdi="http://www.sat.gob.mx/cfd/3">
  <xsl:output method="text" encoding="UTF-8" />

  <xsl:template name="v">
    <xsl:param name="a" />
    <xsl:if test="$a">
      <xsl:value-of select="normalize-space($a)" />
      <xsl:text>|</xsl:text>
    </xsl:if>
  </xsl:template>

  <xsl:template match="/">
    <xsl:text>||</xsl:text>
    <xsl:apply-templates select="cfdi:Comprobante" />
    <xsl:text>|</xsl:text>
  </xsl:template>

  <xsl:template match="cfdi:Comprobante">
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Version" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Serie" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Folio" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Fecha" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@FormaPago" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@NoCertificado" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@CondicionesDePago" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@SubTotal" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Descuento" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Moneda" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@TipoCambio" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Total" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@TipoDeComprobante" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@MetodoPago" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@LugarExpedicion" /></xsl:call-template>
    <xsl:call-template name="v"><xsl:with-param name="a" select="@Confirmacion" /></xsl:call-template>
    <xsl:for-each select="cfdi:Emisor">
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Rfc" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Nombre" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@RegimenFiscal" /></xsl:call-template>
    </xsl:for-each>
    <xsl:for-each select="cfdi:Receptor">
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Rfc" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Nombre" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@ResidenciaFiscal" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@NumRegIdTrib" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@UsoCFDI" /></xsl:call-template>
    </xsl:for-each>
    <xsl:for-each select="cfdi:Conceptos/cfdi:Concepto">
      <xsl:call-template name="v"><xsl:with-param name="a" select="@ClaveProdServ" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@NoIdentificacion" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Cantidad" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@ClaveUnidad" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Unidad" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Descripcion" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@ValorUnitario" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Importe" /></xsl:call-template>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@Descuento" /></xsl:call-template>
      <xsl:for-each select="cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado">
        <xsl:call-template name="v"><xsl:with-param name="a" select="@Base" /></xsl:call-template>
        <xsl:call-template name="v"><xsl:with-param name="a" select="@Impuesto" /></xsl:call-template>
        <xsl:call-template name="v"><xsl:with-param name="a" select="@TipoFactor" /></xsl:call-template>
        <xsl:call-template name="v"><xsl:with-param name="a" select="@TasaOCuota" /></xsl:call-template>
        <xsl:call-template name="v"><xsl:with-param name="a" select="@Importe" /></xsl:call-template>
      </xsl:for-each>
    </xsl:for-each>
    <xsl:for-each select="cfdi:Impuestos">
      <xsl:for-each select="cfdi:Traslados/cfdi:Traslado">
        <xsl:call-template name="v"><xsl:with-param name="a" select="@Impuesto" /></xsl:call-template>
        <xsl:call-template name="v"><xsl:with-param name="a" select="@TipoFactor" /></xsl:call-template>
        <xsl:call-template name="v"><xsl:with-param name="a" select="@TasaOCuota" /></xsl:call-template>
        <xsl:call-template name="v"><xsl:with-param name="a" select="@Importe" /></xsl:call-template>
      </xsl:for-each>
      <xsl:call-template name="v"><xsl:with-param name="a" select="@TotalImpuestosTrasladados" /></xsl:call-template>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
