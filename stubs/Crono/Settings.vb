' Stand-in for the maker's Crono.Settings library: users, data-flow logs and configuration values.
Namespace Settings

    Public Class Utenti
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Utente", "IDUtente")
        End Sub

        Public Function GetItemID(UserName As String, Password As String) As Integer
            Return CInt(If(Scalare("SELECT IDUtente FROM Utente WHERE UserName = @p0 AND Password = @p1", UserName, Password), -1))
        End Function
    End Class

    Public Class LogFlussi
        Inherits Tabella(Of LogFlussi.LogFlusso, Long)

        ''' <summary>I tipi di flusso; un valore negato chiede di togliere il log di quel tipo.</summary>
        Public Enum Tipo
            Cards = 1
            Cats
            Gapos
            Skip
        End Enum

        Public Structure LogFlusso
            Public ID As Long
            Public IDPV As Integer
            Public CodTipo As Integer
            Public Data As Date

            Public Sub SetDefault()
                ID = -1 : IDPV = -1 : CodTipo = 0 : Data = #1900-01-01#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "LogFlusso", "IDLogFlusso")
        End Sub

        Public Function GetItemID(IDPV As Integer, CodTipo As Integer, Data As Date) As Long
            Return CLng(If(Scalare("SELECT IDLogFlusso FROM LogFlusso WHERE IDPV = @p0 AND CodTipo = @p1 AND CAST(Data AS DATE) = CAST(@p2 AS DATE)", IDPV, CodTipo, Data), -1L))
        End Function
    End Class

    Public Class Configurazioni
        Inherits Tabella

        Public Enum TipoConf
            IDClienteFattGenerico = 1
            ECommGenerico
        End Enum

        Public Enum ValoreConf_IDClienteFattGenerico
            [Default] = 1
        End Enum

        Public Enum ValoreConf_ECommGenerico
            IDClienteFattGenerico = 1
        End Enum

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Configurazione", "TipoConf", "ValoreConf")
        End Sub

        ''' <summary>Il valore memorizzato per il tipo e la voce, -1 se manca.</summary>
        Public Function GetValInt32(TipoConf As Integer, ValoreConf As Integer) As Integer
            Return CInt(If(Scalare("SELECT Valore FROM Configurazione WHERE TipoConf = @p0 AND ValoreConf = @p1", TipoConf, ValoreConf), -1))
        End Function
    End Class

End Namespace
