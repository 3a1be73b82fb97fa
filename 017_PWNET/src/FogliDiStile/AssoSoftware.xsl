<?xml version="1.0" encoding="utf-8"?>
<!-- Plain view of an electronic invoice (FatturaPA XML): every element as a labelled, nested block. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="yes"/>
  <xsl:template match="/">
    <html><head><meta charset="utf-8"/><title>Fattura elettronica</title>
      <style>body{font:13px Arial,sans-serif} div{margin-left:14px} b{color:#2a5d9f}</style></head>
      <body><xsl:apply-templates select="*"/></body></html>
  </xsl:template>
  <xsl:template match="*">
    <div><b><xsl:value-of select="local-name()"/></b>
      <xsl:if test="not(*)">: <xsl:value-of select="."/></xsl:if>
      <xsl:apply-templates select="*"/></div>
  </xsl:template>
</xsl:stylesheet>
