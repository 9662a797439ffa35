<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/root">
    <html>
      <head><title>New items</title></head>
      <body>
        <p>New packages: <span id="NewMsgsCount"><xsl:value-of select="NewMsgsCount" /></span></p>
        <p>New files: <span id="NewFilesCount"><xsl:value-of select="NewFilesCount" /></span></p>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
