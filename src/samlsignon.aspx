<%@ Page AutoEventWireup="false" Inherits="ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleSignon.SignonPage" %>
