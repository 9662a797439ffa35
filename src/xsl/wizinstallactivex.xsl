<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <div id="wizard">
      <object id="{ObjectName}" classid="clsid:{ObjectClassID}"></object>
      <p><a href="{Target}&amp;Arg12=pkgview">Continue to the package</a></p>
    </div>
  </xsl:template>
</xsl:stylesheet>
