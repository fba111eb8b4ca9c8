<?xml version="1.0"?>
<!-- Stand-in for Microsoft Office's omml2mml.xsl. It makes one MathML math element holding, in
     document order and not wrapped, the MathML of each m:oMath of the Word document: a run's text
     becomes mo, mn and mi; fractions, scripts, radicals and delimiters their MathML elements. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:m="http://schemas.openxmlformats.org/officeDocument/2006/math"
    xmlns="http://www.w3.org/1998/Math/MathML" exclude-result-prefixes="m">

  <xsl:variable name="operators" select="'+-=&lt;&gt;()[]{}/*,!|&#x2212;&#xB1;&#xD7;&#xF7;&#x2264;&#x2265;&#x2260;'"/>

  <xsl:template match="/">
    <math><xsl:apply-templates select="//m:oMath"/></math>
  </xsl:template>

  <!-- Property elements and text outside m:t give nothing; any other element gives its content. -->
  <xsl:template match="*[substring(local-name(), string-length(local-name()) - 1) = 'Pr'] | text()"/>

  <xsl:template match="m:t">
    <xsl:call-template name="tokens"><xsl:with-param name="text" select="."/></xsl:call-template>
  </xsl:template>

  <!-- Each operator character is an mo, a run of digits an mn, a run of other characters an mi. -->
  <xsl:template name="tokens">
    <xsl:param name="text"/>
    <xsl:param name="run"/>
    <xsl:param name="kind"/>
    <xsl:variable name="c" select="substring($text, 1, 1)"/>
    <xsl:variable name="class">
      <xsl:choose>
        <xsl:when test="$c = ''">end</xsl:when>
        <xsl:when test="contains($operators, $c)">mo</xsl:when>
        <xsl:when test="contains('0123456789.', $c)">mn</xsl:when>
        <xsl:otherwise>mi</xsl:otherwise>
      </xsl:choose>
    </xsl:variable>
    <xsl:if test="$run != '' and $class != $kind">
      <xsl:element name="{$kind}"><xsl:value-of select="$run"/></xsl:element>
    </xsl:if>
    <xsl:if test="$class = 'mo'"><mo><xsl:value-of select="$c"/></mo></xsl:if>
    <xsl:if test="$class != 'end'">
      <xsl:call-template name="tokens">
        <xsl:with-param name="text" select="substring($text, 2)"/>
        <xsl:with-param name="run">
          <xsl:if test="$class = $kind"><xsl:value-of select="$run"/></xsl:if>
          <xsl:if test="$class != 'mo'"><xsl:value-of select="$c"/></xsl:if>
        </xsl:with-param>
        <xsl:with-param name="kind" select="string($class)"/>
      </xsl:call-template>
    </xsl:if>
  </xsl:template>

  <xsl:template match="m:f">
    <mfrac><mrow><xsl:apply-templates select="m:num"/></mrow><mrow><xsl:apply-templates select="m:den"/></mrow></mfrac>
  </xsl:template>

  <xsl:template match="m:sSup">
    <msup><mrow><xsl:apply-templates select="m:e"/></mrow><mrow><xsl:apply-templates select="m:sup"/></mrow></msup>
  </xsl:template>

  <xsl:template match="m:sSub">
    <msub><mrow><xsl:apply-templates select="m:e"/></mrow><mrow><xsl:apply-templates select="m:sub"/></mrow></msub>
  </xsl:template>

  <xsl:template match="m:rad">
    <msqrt><xsl:apply-templates select="m:e"/></msqrt>
  </xsl:template>

  <xsl:template match="m:rad[normalize-space(m:deg) != '']">
    <mroot><mrow><xsl:apply-templates select="m:e"/></mrow><mrow><xsl:apply-templates select="m:deg"/></mrow></mroot>
  </xsl:template>

  <!-- A missing begChr or endChr means a parenthesis. -->
  <xsl:template match="m:d">
    <mrow>
      <mo><xsl:value-of select="concat(m:dPr/m:begChr/@m:val, substring('(', 1, not(m:dPr/m:begChr)))"/></mo>
      <xsl:apply-templates select="m:e"/>
      <mo><xsl:value-of select="concat(m:dPr/m:endChr/@m:val, substring(')', 1, not(m:dPr/m:endChr)))"/></mo>
    </mrow>
  </xsl:template>
</xsl:stylesheet>
