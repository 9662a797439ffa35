<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <xsl:if test="MessageInfo">
      <p id="pkginfo">Package "<xsl:value-of select="MessageInfo/Subject" />" from
        <xsl:value-of select="MessageInfo/SenderName" /> (<xsl:value-of select="MessageInfo/SenderEmail" />)</p>
    </xsl:if>
    <form id="passwordform" method="post" action="{Target}">
      <input type="hidden" name="Transaction" value="msgpassword" />
      <input type="hidden" name="Arg06" value="{AccessCode}" />
      <input type="hidden" name="Arg07" value="" />
      <p><label>Password: <input type="password" name="Arg01" value="" /></label>
        <input type="submit" value="Open" /></p>
    </form>
  </xsl:template>
</xsl:stylesheet>
