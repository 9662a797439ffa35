<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <form id="composeform" method="post" action="{Target}">
      <input type="hidden" name="Transaction" value="secmsgpost" />
      <input type="hidden" name="csrftoken" value="{Identity/CsrfToken}" />
      <input type="hidden" name="Arg08" value="{PassThrough/Arguments/Arg08}" />
      <input type="hidden" name="Arg09" value="{PassThrough/Arguments/Arg09}" />
      <input type="hidden" name="Opt09" value="{TempPackageID}" />
      <p>From: <xsl:value-of select="PassThrough/Arguments/Arg08" /></p>
      <p>To: <span id="recipients"><xsl:choose>
        <xsl:when test="IsSelfProvisioned = 1"><xsl:value-of select="SelfProvisionRecips" /></xsl:when>
        <xsl:otherwise><xsl:value-of select="MessageInfo/SenderName" /> (<xsl:value-of select="MessageInfo/SenderEmail" />)</xsl:otherwise>
      </xsl:choose></span></p>
      <p><label>Subject: <input type="text" name="Arg01" value="{PassThrough/Arguments/Arg01}" /></label></p>
      <p><textarea name="Arg04" rows="12" cols="70"><xsl:value-of select="PassThrough/Arguments/Arg04" /></textarea></p>
      <xsl:if test="Attachments/Attachment">
        <ul id="attachments">
          <xsl:for-each select="Attachments/Attachment">
            <li><xsl:value-of select="Name" /> (<xsl:value-of select="Size" /> bytes)</li>
          </xsl:for-each>
        </ul>
      </xsl:if>
      <p><button type="submit" name="Arg05" value="send">Send</button>
        <button type="submit" name="Arg05" value="cancel">Cancel</button></p>
    </form>
  </xsl:template>
</xsl:stylesheet>
