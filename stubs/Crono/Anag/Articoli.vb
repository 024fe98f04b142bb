' Stand-in for the maker's Crono.Anag.Articoli library: articles, till codes, prices and stock.
Namespace Anag.Articoli

    Public Class Articoli
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo", "IDArt")
        End Sub

        Public Function GetItemID(Codice As String) As Integer
            Return CInt(If(Scalare("SELECT IDArt FROM Articolo WHERE Codice = @p0", Codice), -1))
        End Function

        Public Sub SetFLArtGiacPV_Preferito(IDArt As Integer, Valore As Boolean)
            Esegui("UPDATE Articolo SET FLArtGiacPV_Preferito = @p1 WHERE IDArt = @p0", IDArt, Valore)
        End Sub
    End Class

    Public Class ArtCodiciCassa
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_CodiciCassa", "CodVend")
        End Sub

        ''' <summary>L'articolo di un codice di cassa, -1 se non c'è.</summary>
        Public Function GetItemIDArt(CodVend As String) As Integer
            Return CInt(If(Scalare("SELECT IDArt FROM Articolo_CodiciCassa WHERE CodVend = @p0", CodVend), -1))
        End Function
    End Class

    Public Class ArtPrezziVendCluster
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_PrezzoVendCluster", "IDArt", "IDClusterPrezzi")
        End Sub
    End Class

    Public Class ArtPVHoReCa
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_PuntoVendita_HoReCa", "IDArt", "IDPV")
        End Sub
    End Class

    Public Class ArtPVHoReCaArtComposto
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_PuntoVendita_HoReCaArtComposto", "IDArt", "IDPV", "IDArtComponente")
        End Sub
    End Class

    Public Class ArtStoricoLotti
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_StoricoLotti", "IDLotto")
        End Sub

        Public Overloads Function ItemList(Fields As String(), Filter As String, Sort As String, TableName As String) As DataTable
            Return ItemList(Fields, Filter, Sort, Nothing, TableName)
        End Function
    End Class

    Public Class AssortimentiArt
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "AssortimentoArt", "IDAssortimentoArt", "IDArt")
        End Sub
    End Class

    ' Tabelle e viste, per NameOf.
    Public NotInheritable Class Articolo
        Public IDArt As Integer
        Public Descrizione As String
    End Class

    Public NotInheritable Class ArticoloPuntoVendita
        Public IDArt As Integer
        Public IDPV As Integer
        Public QtaGiacenza As Decimal
        Public QtaMisuraGiacenza As Decimal
    End Class

    Public NotInheritable Class viewArticolo : End Class

End Namespace
