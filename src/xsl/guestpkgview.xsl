<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <div id="package">
      <xsl:for-each select="Message">
        <p>From: <span id="sender"><xsl:value-of select="SenderName" /> (<xsl:value-of select="SenderEmail" />)</span></p>
        <p>Sent: <xsl:value-of select="Created" /></p>
        <p>To: <xsl:for-each select="Recipients/Recipient"><xsl:if test="position() &gt; 1">, </xsl:if><xsl:value-of select="Email" /></xsl:for-each></p>
        <h2 id="subject"><xsl:value-of select="Subject" /></h2>
        <div id="body" style="white-space:pre-wrap"><xsl:value-of select="Body" disable-output-escaping="yes" /></div>
        <xsl:if test="Attachments/Attachment">
          <ul id="attachments">
            <xsl:for-each select="Attachments/Attachment">
              <li><a href="DownloadFile.aspx?Transaction=guestattachment&amp;Arg01={ID}"><xsl:value-of select="Name" /></a> (<xsl:value-of select="Size" /> bytes)</li>
            </xsl:for-each>
          </ul>
        </xsl:if>
        <p>
          <xsl:if test="NoReplyAll != 2"><a id="reply" href="{/root/Target}&amp;Arg12=pkgreply">Reply</a> | </xsl:if>
          <a id="compose" href="{/root/Target}&amp;Arg12=pkgcompose">New package</a>
        </p>
      </xsl:for-each>
    </div>
  </xsl:template>
</xsl:stylesheet>
