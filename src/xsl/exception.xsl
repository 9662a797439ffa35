<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/Exception">
    <html>
      <head><title>Error</title></head>
      <body>
        <h1>An error has occurred</h1>
        <p id="message"><xsl:value-of select="Message" /></p>
        <xsl:if test="Detail != ''"><pre><xsl:value-of select="Detail" /></pre></xsl:if>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
