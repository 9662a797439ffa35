<?xml version="1.0" encoding="utf-8"?>
<!-- samlsignon.aspx's choice of identity provider: one button per provider that asks the page
     again with its idpid and the other query parameters. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <html>
      <head>
        <title>Sign on</title>
        <xsl:if test="Identity/StylesheetFile != ''"><link rel="stylesheet" href="{Identity/StylesheetFile}" /></xsl:if>
      </head>
      <body>
        <xsl:value-of select="Header" disable-output-escaping="yes" />
        <div id="content">
          <h2>Choose where to sign on</h2>
          <xsl:for-each select="IdP">
            <form method="get" action="samlsignon.aspx" class="idp">
              <input type="hidden" name="idpid" value="{ID}" />
              <xsl:for-each select="/root/QueryParam[Name != 'idpid' and Name != 'idpidstore']">
                <input type="hidden" name="{Name}" value="{Value}" />
              </xsl:for-each>
              <button type="submit"><xsl:value-of select="Name" /></button>
            </form>
          </xsl:for-each>
        </div>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
