<?xml version="1.0" encoding="utf-8"?>
<!-- The header of a page shown before sign-on: the organisation's name, and a link past the
     navigation unless ForceNoSkipRepetitiveNavigation is set. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <xsl:if test="ForceNoSkipRepetitiveNavigation != '1'"><a href="#content" class="skipnav">Skip navigation</a></xsl:if>
    <div class="header"><h1><xsl:value-of select="Identity/InstName" /></h1></div>
  </xsl:template>
</xsl:stylesheet>
