<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" omit-xml-declaration="yes" />
  <xsl:template match="/root">
    <html>
      <head><title>Address book</title></head>
      <body>
        <h1>Address book of <span id="owner"><xsl:choose><xsl:when test="Owner != ''"><xsl:value-of select="Owner" /></xsl:when><xsl:otherwise><xsl:value-of select="Identity/LoginName" /></xsl:otherwise></xsl:choose></span></h1>
        <table id="addressbook"><tr><th>Name</th><th>E-mail</th><th>Type</th></tr></table>
        <script>
          var req = new XMLHttpRequest();
          req.open("GET", "ajax.aspx?Transaction=useraddressbooklist&amp;Arg01=" + encodeURIComponent("<xsl:value-of select="translate(Owner, '&quot;\', '')" />"));
          req.onload = function () {
            var table = document.getElementById("addressbook");
            var list = req.responseText ? JSON.parse(req.responseText) : [];
            for (var i = 0; i &lt; list.length; i++) {
              var row = table.insertRow(-1);
              row.insertCell(-1).textContent = list[i].fullname + (list[i].loginname ? " (" + list[i].loginname + ")" : "");
              row.insertCell(-1).textContent = list[i].email;
              row.insertCell(-1).textContent = list[i].type;
            }
          };
          req.send();
        </script>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
