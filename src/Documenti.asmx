<%@ WebService Language="VB" Class="CronoWS.Documenti" %>
