<%@ WebService Language="VB" Class="CronoWS.LogFlussi" %>
