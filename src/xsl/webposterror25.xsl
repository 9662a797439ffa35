<?xml version="1.0" encoding="utf-8"?>
<!-- The page for a web form that was not accepted (SILWebPost, results 30, 20 and 10). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/Worksheet">
    <html>
      <head>
        <title>Form not accepted</title>
        <xsl:if test="Identity/StylesheetFile != ''"><link rel="stylesheet" type="text/css" href="{Identity/StylesheetFile}" /></xsl:if>
      </head>
      <body>
        <h1>Form not accepted</h1>
        <p id="message"><xsl:value-of select="Message" /></p>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
