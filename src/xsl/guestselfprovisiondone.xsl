<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <div id="selfprovisiondone">
      <xsl:choose>
        <xsl:when test="PackageSent = 1"><p>Your package was sent.</p></xsl:when>
        <xsl:otherwise><p>You have signed off.</p></xsl:otherwise>
      </xsl:choose>
      <p><a href="{HumanTarget}">Sign on</a></p>
    </div>
  </xsl:template>
</xsl:stylesheet>
