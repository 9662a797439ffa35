<?xml version="1.0" encoding="utf-8"?>
<!-- The reply page after a web form was accepted (SILWebPost, result 40). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/Worksheet">
    <html>
      <head>
        <title>Form received</title>
        <xsl:if test="InstStylesheet != ''"><link rel="stylesheet" type="text/css" href="{InstStylesheet}" /></xsl:if>
        <xsl:if test="ResponsePath != '' and number(ResponseTime) &gt; 0">
          <meta http-equiv="refresh" content="{ResponseTime};url={ResponsePath}" />
        </xsl:if>
      </head>
      <body>
        <xsl:if test="FolderBanner != '0'"><img id="banner" src="{FolderBanner}" alt="" /></xsl:if>
        <div id="message"><xsl:value-of select="Message" /></div>
        <p>Tracking ID: <span id="trackingid"><xsl:value-of select="TrackingID" /></span></p>
        <xsl:if test="ResponsePath != ''"><p><a id="continue" href="{ResponsePath}">Continue</a></p></xsl:if>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
