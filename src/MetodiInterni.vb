Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports Crono.DB.SqlServer
Imports Crono.Shared

''' <summary>
''' Metodi interni comuni a più moduli gestionali
''' </summary>
Public Class MetodiInterni

End Class
