<%@ WebService Language="VB" Class="CronoWS.InfoGestionali" %>
