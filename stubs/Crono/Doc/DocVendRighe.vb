' Stand-in for the maker's Crono.Doc library: the rows and VAT summaries of the sales documents, and the fulfilment of customer orders.
Namespace Doc

    ''' <summary>Le righe: Evaso e TipoOmaggio sono le colonne FLEvaso e CodOmaggio; SiglaUM si legge dalla vista (SiglaUnitaMisura).</summary>
    Public Class DocVendRighe
        Inherits Tabella(Of DocVendRighe.DocVendRiga, Long)

        Public Structure DocVendRiga
            Public IDDocVendTestata As Long
            Public NumRiga As Integer
            Public CodTipo As DocVendRiga_Tipo
            Public IDArt As Integer
            Public CodArt As String
            Public CodTipoVendArt As Integer
            Public IDLotto As Integer
            Public Lotto As String
            Public CodTipoLotto As Integer
            Public DataLotto As Date
            Public DataScadenzaLotto As Date
            Public Descrizione As String
            Public AliquotaIVA As Decimal
            Public CodAliquotaIVA As String
            Public Prezzo As Decimal
            Public ScontoVal As Decimal
            Public ScontoPerc As String
            Public CostoAggVal As Decimal
            Public CostoAggPerc As Decimal
            Public PrezzoNetto As Decimal
            Public PezziImballo As Integer
            Public IDUnitaMisura As Integer
            Public SiglaUM As String
            Public Quantita As Integer
            Public QtaMisura As Double
            Public Imponibile As Decimal
            Public Imposta As Decimal
            Public IDScontrino As Long
            Public IDDocVendTestataRif As Long
            Public NumRigaRif As Integer
            Public ArtCompostoNumRigaRif As Integer
            Public Nota As String
            Public QuantitaEvasa As Integer
            Public QtaMisuraEvasa As Double
            Public Evaso As Boolean
            Public TipoOmaggio As Integer
            Public ValVentilazione As Decimal
            Public TimeStamp As Date

            Public Sub SetDefault()
                IDDocVendTestata = -1 : NumRiga = 0 : CodTipo = DocVendRiga_Tipo.Articolo : IDArt = -1 : CodArt = String.Empty : CodTipoVendArt = 0
                IDLotto = -1 : Lotto = String.Empty : CodTipoLotto = 0 : DataLotto = #1900-01-01# : DataScadenzaLotto = #1900-01-01#
                Descrizione = String.Empty : AliquotaIVA = 0 : CodAliquotaIVA = String.Empty
                Prezzo = 0 : ScontoVal = 0 : ScontoPerc = String.Empty : CostoAggVal = 0 : CostoAggPerc = 0 : PrezzoNetto = 0 : PezziImballo = 0
                IDUnitaMisura = -1 : SiglaUM = String.Empty : Quantita = 0 : QtaMisura = 0 : Imponibile = 0 : Imposta = 0
                IDScontrino = -1 : IDDocVendTestataRif = -1 : NumRigaRif = -1 : ArtCompostoNumRigaRif = -1 : Nota = String.Empty
                QuantitaEvasa = 0 : QtaMisuraEvasa = 0 : Evaso = False : TipoOmaggio = 0 : ValVentilazione = 0 : TimeStamp = #1900-01-01#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocVendRighe", "IDDocVendTestata", "NumRiga")
            Vista = "viewDocVendRighe"
        End Sub

        Protected Overrides Function Colonna(Campo As String) As String
            Select Case Campo
                Case "Evaso" : Return "FLEvaso"
                Case "TipoOmaggio" : Return "CodOmaggio"
                Case "SiglaUM" : Return "SiglaUnitaMisura"
                Case Else : Return MyBase.Colonna(Campo)
            End Select
        End Function

        Public Sub ClearAllRows(IDDocVendTestata As Long)
            Esegui("DELETE FROM DocVendRighe WHERE IDDocVendTestata = @p0", IDDocVendTestata)
        End Sub

    End Class

    Public Class DocVendRiepiloghiIVA
        Inherits Tabella(Of DocVendRiepiloghiIVA.DocVendRiepilogoIVA, Long)

        Public Structure DocVendRiepilogoIVA
            Public IDDocVendTestata As Long
            Public IDAliquotaIVA As Integer
            Public Imponibile As Decimal
            Public Imposta As Decimal

            Public Sub SetDefault()
                IDDocVendTestata = -1 : IDAliquotaIVA = -1 : Imponibile = 0 : Imposta = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocVendRiepilogoIVA", "IDDocVendTestata", "IDAliquotaIVA")
            Vista = "viewDocVendRiepilogoIVA"
        End Sub

        ''' <summary>Scrive o sostituisce la voce di quell'aliquota: il ricalcolo riscrive il riepilogo.</summary>
        Public Overrides Sub AddItem(ByRef Item As DocVendRiepilogoIVA)
            Esegui("REPLACE INTO DocVendRiepilogoIVA (IDDocVendTestata, IDAliquotaIVA, Imponibile, Imposta) VALUES (@p0, @p1, @p2, @p3)",
                   Item.IDDocVendTestata, Item.IDAliquotaIVA, Item.Imponibile, Item.Imposta)
        End Sub

        Public Sub ClearAllRows(IDDocVendTestata As Long)
            Esegui("DELETE FROM DocVendRiepilogoIVA WHERE IDDocVendTestata = @p0", IDDocVendTestata)
        End Sub

    End Class

    ''' <summary>Le righe degli ordini cliente con quanto ne è evaso.</summary>
    Public Class OrdiniClienteEvasioneArt
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocVendRighe", "IDDocVendTestata", "NumRiga")
            Vista = "viewOrdiniClienteEvasioneArticoli"
        End Sub

        Public Sub UpdItem(IDDocVendTestata As Long, NumRiga As Integer, QuantitaEvasa As Integer, QtaMisuraEvasa As Double, FLEvaso As Boolean)
            Esegui("UPDATE DocVendRighe SET QuantitaEvasa = @p2, QtaMisuraEvasa = @p3, FLEvaso = @p4 WHERE IDDocVendTestata = @p0 AND NumRiga = @p1",
                   IDDocVendTestata, NumRiga, QuantitaEvasa, QtaMisuraEvasa, FLEvaso)
        End Sub

        Public Sub ResetInfo(IDDocVendTestata As Long, NumRiga As Integer)
            UpdItem(IDDocVendTestata, NumRiga, 0, 0, False)
        End Sub

    End Class

End Namespace
