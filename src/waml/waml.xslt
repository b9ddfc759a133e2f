<?xml version="1.0" encoding="utf-8"?>
<!-- The site's stylesheet: renders a WAML page (root element waml) to HTML, passing its content through. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" />

  <xsl:template match="@*|node()">
    <xsl:copy><xsl:apply-templates select="@*|node()" /></xsl:copy>
  </xsl:template>

  <!-- An empty comment keeps an empty element, void ones aside, from being written self-closed; the handler strips it. -->
  <xsl:template match="*[not(node())][not(contains(' area base br col embed hr img input link meta param source track wbr ', concat(' ', local-name(), ' ')))]">
    <xsl:copy><xsl:apply-templates select="@*" /><xsl:comment /></xsl:copy>
  </xsl:template>

  <xsl:template match="/waml">
    <html><body><xsl:apply-templates /></body></html>
  </xsl:template>
</xsl:stylesheet>
