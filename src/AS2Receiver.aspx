<%@ Page AutoEventWireup="false" Inherits="ValvoVex.DMZ.WebApp.AS2Receiver" %>
