<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <div id="header">
      <h1><xsl:value-of select="Identity/InstName" /></h1>
      <xsl:if test="Identity/Permission &gt;= 5">
        <p>Guest <span id="guestemail"><xsl:value-of select="Identity/Email" /></span>
          | <a id="signoff" href="{Target}&amp;Transaction=signoff">Sign Off</a></p>
      </xsl:if>
    </div>
  </xsl:template>
</xsl:stylesheet>
