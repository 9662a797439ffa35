<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <form id="accesscodeform" method="post" action="{Target}">
      <p><label>Access code: <input type="text" name="Arg06" value="" /></label>
        <input type="submit" value="Continue" /></p>
    </form>
  </xsl:template>
</xsl:stylesheet>
