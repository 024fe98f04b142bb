Imports System.Globalization
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Le impostazioni che Web.config dà ai servizi, date a My.Settings prima che un servizio parta
''' (sotto Mono ApplicationSettingsBase non legge l'app.config dei test), e gli strumenti comuni ai test.
''' </summary>
Public Class Ambiente

    Public Const PasswordDB As String = "CronoTest2026"
    Public Const StringID As String = "CronoWS-Negozi"
    Private Shared _Pronto As Boolean

    Public Shared Sub Prepara()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        If _Pronto Then Return
        Dim Impostazioni As Global.CronoWS.My.MySettings = Global.CronoWS.My.MySettings.Default
        Impostazioni("DBServer") = "127.0.0.1"
        Impostazioni("DBUserPwd") = Crono.Shared.Stringhe.Encode(PasswordDB, "YOUR_DECODE_KEY")
        Impostazioni("StringID") = Crono.Shared.Stringhe.Encode(StringID, "STRING_KEY_PLACEHOLDER")
        _Pronto = True
    End Sub

    Public Shared Function Tabella(Dati As Byte()) As DataTable
        Return New Crono.Shared.SevenZipCompress().UncompressDatatable(Dati, Nothing)
    End Function

    Public Shared Function Comprimi(Tabella As DataTable) As Byte()
        Return New Crono.Shared.SevenZipCompress().CompressDataTable(Tabella)
    End Function

    ''' <summary>Esegue SQL sul database dei servizi, per preparare i dati di un test.</summary>
    Public Shared Function Esegui(SQL As String) As DataTable
        Dim Server As New Crono.DB.SqlServer.MSSqlServer()
        Using Conn As SqlClient.SqlConnection = Server.OpenDBConn(Global.CronoWS.My.MySettings.Default.DBParams, 400, 120)
            Return Server.GetDataTable(SQL, Conn, "Dati", 0, Nothing)
        End Using
    End Function

End Class
