<?xml version="1.0"?>
<!-- Stand-in for the W3C's MathML stylesheet pmathml.xsl. Browsers now draw MathML themselves, so it
     hands the document on unchanged. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="@*|node()">
    <xsl:copy><xsl:apply-templates select="@*|node()"/></xsl:copy>
  </xsl:template>
</xsl:stylesheet>
