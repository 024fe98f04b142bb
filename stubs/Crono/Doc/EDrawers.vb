' Stand-in for the maker's Crono.Doc library: the electronic cash drawers of the stores and their transactions.
Namespace Doc
    Public Class EDrawers
        Inherits Tabella(Of Integer)

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "EDrawer", "IDEDrawer")
        End Sub

        ''' <summary>I codici dei cassetti; senza Sort ordina per SortFields.</summary>
        Public Function GetItemCodes(Filter As String, Sort As String, SortFields As String(), TopN As Integer, Distinct As Boolean) As Collection(Of Integer)
            Dim Ordine As String = If(String.IsNullOrEmpty(Sort) AndAlso SortFields IsNot Nothing, String.Join(", ", SortFields), Sort)
            Return Elenco($"SELECT {If(Distinct, "DISTINCT ", String.Empty)}Codice FROM {Vista}{Dove(Filter)}{Ordina(Ordine)}{If(TopN > 0, " LIMIT @p0", String.Empty)}", TopN)
        End Function
    End Class

    Public Class EDrawerTransactions
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "EDrawerTransaction", "IDEDrawerTransaction")
        End Sub
    End Class
End Namespace
