<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/root">
    <html>
      <head><title>Download</title></head>
      <body>
        <h1>The file could not be downloaded</h1>
        <p id="message"><xsl:value-of select="ErrorDescription" /></p>
        <p id="code">Error <xsl:value-of select="ErrorCode" /></p>
      </body>
    </html>
  </xsl:template>
  <!-- ViewGraph.aspx's error: the user's identity and the message. -->
  <xsl:template match="/Worksheet">
    <html>
      <head><title>Error</title></head>
      <body>
        <h1>Error</h1>
        <p id="message"><xsl:value-of select="Message" /></p>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
