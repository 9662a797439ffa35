<?xml version="1.0" encoding="utf-8"?>
<!-- human.aspx / humancc.aspx: the sign-on form, or the signed-on user's page. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/root">
    <html>
      <head>
        <title><xsl:value-of select="Identity/InstName" /></title>
        <xsl:if test="Identity/StylesheetFile != ''"><link rel="stylesheet" href="{Identity/StylesheetFile}" /></xsl:if>
        <xsl:if test="Identity/CsrfToken != ''"><meta name="csrftoken" content="{Identity/CsrfToken}" /></xsl:if>
      </head>
      <body>
        <h1><xsl:value-of select="Identity/InstName" /></h1>
        <xsl:value-of select="Status" disable-output-escaping="yes" />
        <xsl:choose>
          <xsl:when test="Identity/IsAnonymous = '1' and Arg06 != ''">
            <!-- A guest handed over by guestaccess.aspx: the package's password goes back there. -->
            <form id="signon" method="post" action="guestaccess.aspx">
              <input type="hidden" name="Transaction" value="msgpassword" />
              <input type="hidden" name="FromSignon" value="1" />
              <input type="hidden" name="OrgID" value="{OrgID}" />
              <input type="hidden" name="Arg02" value="{Arg06}" />
              <input type="hidden" name="Arg06" value="{Arg06}" />
              <input type="hidden" name="Arg12" value="{Arg12}" />
              <input type="hidden" name="LoginName" value="{LoginName}" />
              <p>Password for <xsl:value-of select="LoginName" />: <input type="password" name="Arg01" /></p>
              <p><input type="submit" value="Sign On" /></p>
            </form>
          </xsl:when>
          <xsl:when test="Identity/IsAnonymous = '1'">
            <form id="signon" method="post" action="{Target}">
              <input type="hidden" name="Transaction" value="signon" />
              <input type="hidden" name="OrgID" value="{OrgID}" />
              <p>Username: <input type="text" name="LoginName" value="{LoginName}" /></p>
              <p>Password: <input type="password" name="Password" /></p>
              <p><input type="submit" value="Sign On" /></p>
            </form>
          </xsl:when>
          <xsl:otherwise>
            <p id="user">Signed on as <span id="realname"><xsl:value-of select="Identity/RealName" /></span>
              (<span id="loginname"><xsl:value-of select="Identity/LoginName" /></span>)</p>
            <p><a id="signoff" href="{Target}?Transaction=signoff">Sign Off</a></p>
          </xsl:otherwise>
        </xsl:choose>
        <ul id="features">
          <xsl:for-each select="Features/Feature">
            <li data-enabled="{@enabled}"><xsl:value-of select="@name" /></li>
          </xsl:for-each>
        </ul>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
