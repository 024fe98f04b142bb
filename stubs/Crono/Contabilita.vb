' Stand-in for the maker's Crono.Contabilita library: payment schemes, payments and due dates of billing customers.
Namespace Contabilita

    Public Class ClienteFattSchemiPag
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFatturazione_SchemaPagamento", "IDSchemaPagClienteFatt")
        End Sub

        ''' <summary>Lo schema predefinito, -1 se non c'è.</summary>
        Public Function GetItemID() As Integer
            Return CInt(If(Scalare("SELECT IDSchemaPagClienteFatt FROM ClienteFatturazione_SchemaPagamento WHERE FLDefault = 1 ORDER BY IDSchemaPagClienteFatt LIMIT 1"), -1))
        End Function
    End Class

    Public Class ClienteFattPagamenti
        Inherits Tabella(Of ClienteFattPagamenti.ClienteFattPagamento, Long)

        Public Structure ClienteFattPagamento
            Public ID As Long
            Public IDClienteFatt As Integer
            Public IDContoCorrente As Integer
            Public Data As Date
            Public Importo As Decimal
            Public Descrizione As String

            Public Sub SetDefault()
                ID = -1 : IDClienteFatt = -1 : IDContoCorrente = -1 : Data = #1900-01-01# : Importo = 0 : Descrizione = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFatturazione_Pagamento", "IDPagamentoClienteFatt")
        End Sub
    End Class

    Public Class ClienteFattPagamentoScadenze
        Inherits Tabella(Of ClienteFattPagamentoScadenze.ClienteFattPagamentoScadenza, Long)

        Public Structure ClienteFattPagamentoScadenza
            Public IDPagamentoClienteFatt As Long
            Public IDScadenzaPagClienteFatt As Long
            Public Importo As Decimal

            Public Sub SetDefault()
                IDPagamentoClienteFatt = -1 : IDScadenzaPagClienteFatt = -1 : Importo = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFatturazione_PagamentoScadenza", "IDPagamentoClienteFatt", "IDScadenzaPagClienteFatt")
        End Sub
    End Class

    Public Class ClientiFattScadenzePag
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFatturazione_ScadenzaPagamento", "IDScadenzaPagClienteFatt")
        End Sub
    End Class

End Namespace
