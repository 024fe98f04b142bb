<%@ WebService Language="VB" Class="CronoWS.Reports" %>
