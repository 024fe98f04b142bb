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
    ''' <summary>Un suffisso diverso a ogni esecuzione, per codici che non si ripetono nello stesso database.</summary>
    Public Shared ReadOnly Giro As String = Now.ToString("HHmmss")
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

    ''' <summary>Esegue SQL sul database dei servizi, con i valori come parametri @p0, @p1 e così via, per preparare i dati di un test.</summary>
    Public Shared Function Esegui(SQL As String, ParamArray Valori As Object()) As DataTable
        Dim Dati As New DataTable("Dati")
        Using Conn As SqlClient.SqlConnection = New Crono.DB.SqlServer.MSSqlServer().OpenDBConn(Global.CronoWS.My.MySettings.Default.DBParams, 400, 120),
              Adapter As New SqlClient.SqlDataAdapter(SQL, Conn)
            For i As Integer = 0 To Valori.Length - 1
                Adapter.SelectCommand.Parameters.AddWithValue($"@p{i}", Valori(i))
            Next
            Adapter.Fill(Dati)
        End Using
        Return Dati
    End Function

    ''' <summary>Inserisce un record e ne dà la chiave.</summary>
    Public Shared Function Inserisci(SQL As String, ParamArray Valori As Object()) As Integer
        Return CInt(Esegui(SQL & "; SELECT LAST_INSERT_ID()", Valori).Rows(0)(0))
    End Function

End Class
