<%@ Application Inherits="ValvoVex.DMZ.WebApp.GlobalAsax" %>
