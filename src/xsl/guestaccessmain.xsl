<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <html>
      <head>
        <title>Guest access</title>
        <script>var pageLoaded = false;</script>
      </head>
      <body onload="{BodyOnLoadCode}">
        <div id="page" style="width:{LayoutWidth}{LayoutWidthUnit};text-align:{LayoutAlignment}">
          <xsl:value-of select="Header" disable-output-escaping="yes" />
          <xsl:value-of select="Status" disable-output-escaping="yes" />
          <xsl:value-of select="Content" disable-output-escaping="yes" />
        </div>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
