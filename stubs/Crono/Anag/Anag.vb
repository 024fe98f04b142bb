' Stand-in for the maker's Crono.Anag library: customers, stores, tills and the other master data.
Namespace Anag

    Public Class ClientiFatt
        Inherits Tabella(Of ClientiFatt.ClienteFatt, Integer)

        Public Structure ClienteFatt
            Public ID As Integer
            Public Codice As String
            Public RagioneSociale As String
            Public PartitaIVA As String
            Public CodiceFiscale As String
            Public FatturaPA_CodTipo As ClienteFatt_FatturaPA_Tipo
            Public FatturaPA_IDNazione As Integer
            Public FatturaPA_Codice As String
            Public FatturaPA_IndirizzoPEC As String
            Public FatturaPA_EsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA
            Public CodTipoStampaDDT As ClienteFatt_TipoStampaDDT

            Public Sub SetDefault()
                ID = -1 : Codice = String.Empty : RagioneSociale = String.Empty : PartitaIVA = String.Empty : CodiceFiscale = String.Empty
                FatturaPA_CodTipo = 0 : FatturaPA_IDNazione = -1 : FatturaPA_Codice = String.Empty : FatturaPA_IndirizzoPEC = String.Empty
                FatturaPA_EsigibilitaIVA = 0 : CodTipoStampaDDT = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFatturazione", "IDClienteFatt")
        End Sub

        Public Function GetItemID(Codice As String) As Integer
            Return CInt(If(Scalare("SELECT IDClienteFatt FROM ClienteFatturazione WHERE Codice = @p0", Codice), -1))
        End Function

        ''' <summary>Il cliente con quella partita IVA o quel codice fiscale (i valori vuoti non contano).</summary>
        Public Function GetItemID(PartitaIVA As String, CodiceFiscale As String) As Integer
            Return CInt(If(Scalare("SELECT IDClienteFatt FROM ClienteFatturazione WHERE (@p0 <> '' AND PartitaIVA = @p0) OR (@p1 <> '' AND CodiceFiscale = @p1) ORDER BY IDClienteFatt LIMIT 1",
                                   PartitaIVA, CodiceFiscale), -1))
        End Function

        Public Function GetItemCode(ID As Integer) As String
            Return CStr(Scalare("SELECT Codice FROM ClienteFatturazione WHERE IDClienteFatt = @p0", ID))
        End Function

        Public Function GetCodTipoStampaDDT(ID As Integer) As ClienteFatt_TipoStampaDDT
            Return CType(CInt(If(Scalare("SELECT CodTipoStampaDDT FROM ClienteFatturazione WHERE IDClienteFatt = @p0", ID), 0)), ClienteFatt_TipoStampaDDT)
        End Function

        Public Function CheckItem(Item As ClienteFatt, CodRequired As Boolean, Completo As Boolean) As ClientiFatt_CheckItemResult
            Dim Altri As String = "SELECT COUNT(*) FROM ClienteFatturazione WHERE {0} = @p0 AND IDClienteFatt <> @p1"
            If CodRequired AndAlso String.IsNullOrWhiteSpace(Item.Codice) Then Return ClientiFatt_CheckItemResult.CodiceMancante
            If String.IsNullOrWhiteSpace(Item.RagioneSociale) Then Return ClientiFatt_CheckItemResult.RagioneSocialeMancante
            If Not String.IsNullOrEmpty(Item.Codice) AndAlso CInt(Scalare(String.Format(Altri, "Codice"), Item.Codice, Item.ID)) > 0 Then Return ClientiFatt_CheckItemResult.CodiceDuplicato
            If Not String.IsNullOrEmpty(Item.PartitaIVA) AndAlso CInt(Scalare(String.Format(Altri, "PartitaIVA"), Item.PartitaIVA, Item.ID)) > 0 Then Return ClientiFatt_CheckItemResult.PartitaIVADuplicata
            Return ClientiFatt_CheckItemResult.NoError
        End Function

        ''' <summary>Senza codice, il cliente prende il codice numerico più alto + 1, con gli zeri iniziali degli altri.</summary>
        Public Overrides Sub AddItem(ByRef Item As ClienteFatt)
            If String.IsNullOrEmpty(Item.Codice) Then
                Item.Codice = CStr(Scalare("SELECT LPAD(n, GREATEST(l, LENGTH(n)), '0') FROM (SELECT COALESCE(MAX(CAST(Codice AS UNSIGNED)), 0) + 1 AS n, " &
                                           "COALESCE(MAX(LENGTH(Codice)), 1) AS l FROM ClienteFatturazione WHERE Codice REGEXP '^[0-9]+$') t"))
            End If
            MyBase.AddItem(Item)
        End Sub
    End Class

    Public Class ClienteFattDestinazioni
        Inherits Tabella(Of ClienteFattDestinazioni.ClienteFattDestinazione, Integer)

        Public Structure ClienteFattDestinazione
            Public ID As Integer
            Public Codice As String
            Public IDClienteFatt As Integer
            Public RagioneSociale As String
            Public Indirizzo As String
            Public CAP As String
            Public Localita As String
            Public Provincia As String
            Public IDNazione As Integer

            Public Sub SetDefault()
                ID = -1 : Codice = String.Empty : IDClienteFatt = -1 : RagioneSociale = String.Empty : Indirizzo = String.Empty
                CAP = String.Empty : Localita = String.Empty : Provincia = String.Empty : IDNazione = -1
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFatturazione_Destinazioni", "IDClienteFattDest")
        End Sub
    End Class

    Public Class PuntiVendita
        Inherits Tabella(Of PuntiVendita.PuntoVendita, Integer)

        Public Structure PuntoVendita
            Public ID As Integer
            Public Codice As String
            Public Descrizione As String
            Public FLMagEsterno As Boolean
            Public DataDisattivazione As Date
            Public SuffissoDDT As String
            Public SuffissoFattAcc As String
            Public SuffissoFattDiff As String
            Public SuffissoNotaCredito As String
            Public SuffissoResoMerce As String
            Public SuffissoPreventivo As String

            Public Sub SetDefault()
                ID = -1 : Codice = String.Empty : Descrizione = String.Empty : FLMagEsterno = False : DataDisattivazione = #1900-01-01#
                SuffissoDDT = String.Empty : SuffissoFattAcc = String.Empty : SuffissoFattDiff = String.Empty
                SuffissoNotaCredito = String.Empty : SuffissoResoMerce = String.Empty : SuffissoPreventivo = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "PuntoVendita", "IDPV")
        End Sub

        Public Function GetItemID(Codice As String) As Integer
            Return CInt(If(Scalare("SELECT IDPV FROM PuntoVendita WHERE Codice = @p0", Codice), -1))
        End Function

        Public Function GetItemCodes(Filter As String, Sort As String, TopN As Integer, Distinct As Boolean) As Collection(Of String)
            Return New Collection(Of String)(Leggi($"SELECT Codice FROM PuntoVendita{Dove(Filter)}{Ordina(If(Sort, "Codice"))}{If(TopN > 0, " LIMIT @p0", String.Empty)}", TopN).
                                             Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToList())
        End Function

        Private Function Suffisso(Colonna As String, IDPV As Integer) As String
            Return CStr(Scalare($"SELECT {Colonna} FROM PuntoVendita WHERE IDPV = @p0", IDPV))
        End Function

        Public Function GetSuffissoDDT(IDPV As Integer) As String
            Return Suffisso("SuffissoDDT", IDPV)
        End Function

        Public Function GetSuffissoFattAcc(IDPV As Integer) As String
            Return Suffisso("SuffissoFattAcc", IDPV)
        End Function

        Public Function GetSuffissoFattDiff(IDPV As Integer) As String
            Return Suffisso("SuffissoFattDiff", IDPV)
        End Function

        Public Function GetSuffissoNotaCredito(IDPV As Integer) As String
            Return Suffisso("SuffissoNotaCredito", IDPV)
        End Function

        Public Function GetSuffissoResoMerce(IDPV As Integer) As String
            Return Suffisso("SuffissoResoMerce", IDPV)
        End Function

        Public Function GetSuffissoPreventivo(IDPV As Integer) As String
            Return Suffisso("SuffissoPreventivo", IDPV)
        End Function
    End Class

    Public Class Nazioni
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams, Lingua As Lingua, Completo As Boolean)
            MyBase.New(DBParams, "Nazione", "IDNazione")
        End Sub

        Public Function GetItemID(Sigla As String) As Integer
            Return CInt(If(Scalare("SELECT IDNazione FROM Nazione WHERE Sigla = @p0", Sigla), -1))
        End Function
    End Class

    Public Class InfoComuni
        Inherits Tabella

        Private _Tutte As DataTable

        Public Sub New(DBParams As MSSqlServer.DBParams, Lingua As Lingua)
            MyBase.New(DBParams, "InfoComune", "IDInfoComune")
        End Sub

        ''' <summary>La tabella letta una volta per istanza, poi filtrata e ordinata in memoria in una copia.</summary>
        Public Function OnMemoryItemList(Filter As String, Sort As String) As DataTable
            SyncLock Me
                If _Tutte Is Nothing Then _Tutte = ItemList()
                Dim Esito As DataTable = _Tutte.Clone()
                For Each Riga As DataRow In _Tutte.Select(Filter, Sort)
                    Esito.ImportRow(Riga)
                Next
                Return Esito
            End SyncLock
        End Function
    End Class

    Public Class AliquoteIVA
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "AliquotaIVA", "IDAliquotaIVA")
        End Sub

        Public Function GetAliquote() As Decimal()
            Return Leggi("SELECT DISTINCT Aliquota FROM AliquotaIVA ORDER BY Aliquota").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray()
        End Function

        Public Function GetItemCode(Aliquota As Decimal) As String
            Return CStr(Scalare("SELECT Codice FROM AliquotaIVA WHERE Aliquota = @p0 ORDER BY IDAliquotaIVA LIMIT 1", Aliquota))
        End Function
    End Class

    Public Class UnitaMisura
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "UnitaMisura", "IDUnitaMisura")
        End Sub

        Public Function GetDefaultItemID() As Integer
            Return CInt(If(Scalare("SELECT IDUnitaMisura FROM UnitaMisura WHERE FLDefault = 1 ORDER BY IDUnitaMisura LIMIT 1"), -1))
        End Function

        Public Function GetItemIDBySigla(Sigla As String) As Integer
            Return CInt(If(Scalare("SELECT IDUnitaMisura FROM UnitaMisura WHERE Sigla = @p0", Sigla), -1))
        End Function
    End Class

    ''' <summary>Anagrafiche di cassa: il record con quei valori nelle colonne Campi, aggiunto a richiesta quando manca (le casse possono mandare codici nuovi).</summary>
    Public MustInherit Class AnagCassa
        Inherits Tabella(Of Integer)

        Private ReadOnly Campi As String()

        Protected Sub New(DBParams As MSSqlServer.DBParams, NomeTabella As String, Chiave As String, ParamArray Campi As String())
            MyBase.New(DBParams, NomeTabella, Chiave)
            Me.Campi = Campi
        End Sub

        Protected Function Trova(Aggiungi As Boolean, ParamArray Valori As Object()) As Integer
            Dim ID As Object = Scalare($"SELECT {Chiavi(0)} FROM {NomeTabella} WHERE {String.Join(" AND ", Campi.Select(Function(c, i) $"{c} = @p{i}"))}", Valori)
            If ID Is Nothing AndAlso Aggiungi Then
                ID = Scalare($"INSERT INTO {NomeTabella} ({String.Join(", ", Campi)}) VALUES ({String.Join(", ", Campi.Select(Function(c, i) $"@p{i}"))}); SELECT LAST_INSERT_ID()", Valori)
            End If
            Return CInt(If(ID, -1))
        End Function
    End Class

    Public Class RegsCassa
        Inherits AnagCassa

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "RegCassa", "IDRegCassa", "Codice", "IDPV")
        End Sub

        Public Function GetItemID(Codice As String, IDPV As Integer, Aggiungi As Boolean) As Integer
            Return Trova(Aggiungi, Codice, IDPV)
        End Function
    End Class

    Public Class OperatoriRegCassa
        Inherits AnagCassa

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "OperatoreRegCassa", "IDOperatoreRegCassa", "Codice", "IDPV")
        End Sub

        Public Function GetItemID(Codice As String, IDPV As Integer, Aggiungi As Boolean) As Integer
            Return Trova(Aggiungi, Codice, IDPV)
        End Function
    End Class

    Public Class RepartiCassa
        Inherits AnagCassa

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "RepartiCassa", "IDRepartoCassa", "Codice")
        End Sub

        Public Function GetItemID(Codice As Integer, Aggiungi As Boolean) As Integer
            Return Trova(Aggiungi, Codice)
        End Function
    End Class

    Public Class ClusterPrezzi
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClusterPrezzi", "IDClusterPrezzi")
        End Sub

        ''' <summary>Il cluster predefinito, -1 se non c'è.</summary>
        Public Function GetItemID() As Integer
            Return CInt(If(Scalare("SELECT IDClusterPrezzi FROM ClusterPrezzi WHERE FLDefault = 1 ORDER BY IDClusterPrezzi LIMIT 1"), -1))
        End Function
    End Class

    Public Class Categorie
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Categoria", "IDCategoria")
        End Sub

        ''' <summary>Le categorie di un reparto di cassa.</summary>
        Public Overloads Function ItemList(IDRepCassa As Integer, Fields As String(), Sort As String) As DataTable
            Dim Campi As String = If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(", ", Fields))
            Return Leggi($"SELECT {Campi} FROM Categoria WHERE IDRepartoCassa = @p0{Ordina(Sort)}", IDRepCassa)
        End Function
    End Class

    Public Class CircuitiCashless
        Inherits Tabella(Of Integer)

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "CircuitoCashless", "IDCircuitoCashless")
        End Sub
    End Class

    Public Class ContiCorrente
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ContoCorrente", "IDContoCorrente")
        End Sub
    End Class

    Public Class PrioritaOrdini
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "PrioritaOrdini", "IDPrioritaOrdini")
        End Sub
    End Class

    Public Class Agenti
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Agente", "IDAgente")
        End Sub
    End Class

    Public Class Produttori
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Produttore", "IDProduttore")
        End Sub
    End Class

    Public Class GruppiArticoli
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "GruppoArticoli", "IDGruppoArticoli")
        End Sub
    End Class

    Public Class Fornitori
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Fornitore", "IDFornitore")
        End Sub
    End Class

    Public Class Classi
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Classe", "IDClasse")
        End Sub
    End Class

    Public Class SottoClassi
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "SottoClasse", "IDSottoClasse")
        End Sub
    End Class

    ' Nomi delle tabelle, per NameOf.
    Public NotInheritable Class PuntoVendita : End Class
    Public NotInheritable Class Produttore : End Class
    Public NotInheritable Class Categoria : End Class
    Public NotInheritable Class Classe : End Class
    Public NotInheritable Class SottoClasse : End Class

End Namespace
