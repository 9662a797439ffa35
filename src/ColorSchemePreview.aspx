<%@ Page AutoEventWireup="false" Inherits="ValvoVex.DMZ.WebApp.ColorSchemePreview" %>
<html>
<head><title>Color scheme preview</title></head>
<body>
  <p>Scheme: <span id="schemename"><asp:Literal id="LitStyleSheetName" runat="server" /></span></p>
  <p>Stylesheet: <span id="stylesheet"><asp:Literal id="LitStyleSheetFilename" runat="server" /></span></p>
  <p>Header background: <span id="headerbg"><asp:Literal id="LitHeaderBGLogoFilename" runat="server" /></span></p>
  <p>Logo: <span id="logo"><asp:Literal id="LitLogoFilename" runat="server" /></span></p>
  <p>Right logo: <span id="logoright"><asp:Literal id="LitRightLogoFilename" runat="server" /></span></p>
  <p>Bullet: <span id="bullet"><asp:Literal id="LitBulletFilename" runat="server" /></span></p>
</body>
</html>
