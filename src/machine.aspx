<%@ Page AutoEventWireup="false" Inherits="ValvoVex.DMZ.WebApp.machine" %>
