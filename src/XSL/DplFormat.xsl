<?xml version="1.0" encoding="utf-8"?>
<!-- DplFormat.xsl: shows a ProcessLayoutPlan document, as DplExchange writes it, as one HTML page
     listing every element with its attributes and text. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>

  <xsl:template match="/">
    <html>
      <head><title>DieLayout Attribute List</title></head>
      <body>
        <h1>DieLayout Attribute List</h1>
        <ul><xsl:apply-templates select="*"/></ul>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="*">
    <li>
      <b><xsl:value-of select="name()"/></b>
      <xsl:for-each select="@*">
        <xsl:text> </xsl:text><xsl:value-of select="name()"/>
        <xsl:text>="</xsl:text><xsl:value-of select="."/><xsl:text>"</xsl:text>
      </xsl:for-each>
      <xsl:if test="normalize-space(text())">
        <xsl:text> : </xsl:text><xsl:value-of select="text()"/>
      </xsl:if>
      <xsl:if test="*">
        <ul><xsl:apply-templates select="*"/></ul>
      </xsl:if>
    </li>
  </xsl:template>
</xsl:stylesheet>
