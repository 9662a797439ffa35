<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <div id="wizard">
      <p>A transfer wizard can be used to send and receive files.</p>
      <p><a href="{Target}&amp;Arg12=pkgview">Continue to the package</a></p>
    </div>
  </xsl:template>
</xsl:stylesheet>
