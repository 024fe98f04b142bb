' Stand-in for the maker's Crono.Doc library: the goods-transfer documents between stores and their rows.
Namespace Doc
    Public Class DocTrasfMerciTestate
        Inherits Tabella(Of DocTrasfMerciTestate.DocTrasfMerciTestata, Long)

        Public Structure DocTrasfMerciTestata
            Public ID As Long
            Public WSID As String
            Public Numero As Long
            Public Data As Date
            Public IDPVSorg As Integer
            Public CodPVSorg As String
            Public IDPVDest As Integer
            Public CodPVDest As String
            Public Nota As String
            Public TimeStamp As Date

            Public Sub SetDefault()
                ID = -1 : WSID = String.Empty : Numero = 0 : Data = #1900-01-01# : IDPVSorg = -1 : CodPVSorg = String.Empty
                IDPVDest = -1 : CodPVDest = String.Empty : Nota = String.Empty : TimeStamp = #1900-01-01#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocTrasfMerciTestata", "IDDocTrasfMerciTestata")
            Vista = "viewDocTrasfMerciTestata"
        End Sub

        Public Function GetItemID(WSID As String) As Long
            Return CLng(If(Scalare("SELECT IDDocTrasfMerciTestata FROM DocTrasfMerciTestata WHERE WSID = @p0 LIMIT 1", WSID), -1L))
        End Function

        Public Function GetNumero(ID As Long) As Long
            Return CLng(If(Scalare("SELECT Numero FROM DocTrasfMerciTestata WHERE IDDocTrasfMerciTestata = @p0", ID), 0L))
        End Function

        Public Function GetItemTimeStamp(ID As Long) As Date
            Return CDate(Scalare("SELECT TimeStampCol FROM DocTrasfMerciTestata WHERE IDDocTrasfMerciTestata = @p0", ID))
        End Function

        ''' <summary>Una copia del documento da cui partire per uno nuovo: senza ID, numero e WSID.</summary>
        Public Function GetItemTemplate(ID As Long) As DocTrasfMerciTestata
            Dim Item As DocTrasfMerciTestata = GetItem(ID)
            Item.ID = -1 : Item.Numero = 0 : Item.WSID = String.Empty
            Return Item
        End Function

        ''' <summary>Senza numero, prende il successivo del punto vendita di origine nell'anno.</summary>
        Public Overrides Sub AddItem(ByRef Item As DocTrasfMerciTestata)
            If Item.Numero = 0 Then Item.Numero = CLng(Scalare("SELECT COALESCE(MAX(Numero), 0) + 1 FROM DocTrasfMerciTestata WHERE IDPVSorg = @p0 AND YEAR(Data) = @p1", Item.IDPVSorg, Item.Data.Year))
            MyBase.AddItem(Item)
        End Sub

        Public Overrides Sub DelItem(Item As DocTrasfMerciTestata)
            Esegui("DELETE FROM DocTrasfMerciRighe WHERE IDDocTrasfMerciTestata = @p0", Item.ID)
            MyBase.DelItem(Item)
        End Sub

        Public Function CheckItem(Item As DocTrasfMerciTestata) As DocTrasfMerciTestate_CheckItemResult
            Dim Esiste = Function(IDPV As Integer) CInt(Scalare("SELECT COUNT(*) FROM PuntoVendita WHERE IDPV = @p0", IDPV)) > 0
            If Not Esiste(Item.IDPVSorg) Then Return DocTrasfMerciTestate_CheckItemResult.PuntoVenditaSorgNonValido
            If Not Esiste(Item.IDPVDest) Then Return DocTrasfMerciTestate_CheckItemResult.PuntoVenditaDestNonValido
            If Item.IDPVSorg = Item.IDPVDest Then Return DocTrasfMerciTestate_CheckItemResult.PuntiVenditaUguali
            Return DocTrasfMerciTestate_CheckItemResult.NoError
        End Function

        ''' <summary>True se righe del documento fanno riferimento a documenti di vendita.</summary>
        Public Function CheckDocRif(ID As Long) As Boolean
            Return CInt(Scalare("SELECT COUNT(*) FROM DocTrasfMerciRighe WHERE IDDocTrasfMerciTestata = @p0 AND IDDocVendTestataRif <> -1", ID)) > 0
        End Function
    End Class

    Public Class DocTrasfMerciRighe
        Inherits Tabella(Of DocTrasfMerciRighe.DocTrasfMerciRiga, Long)

        Public Structure DocTrasfMerciRiga
            Public IDDocTrasfMerciTestata As Long
            Public NumRiga As Integer
            Public CodTipo As DocTrasfMerciRighe_Tipo
            Public IDArt As Integer
            Public CodArt As String
            Public IDLotto As Integer
            Public Descrizione As String
            Public AliquotaIVA As Decimal
            Public Costo As Decimal
            Public IDUnitaMisura As Integer
            Public SiglaUM As String
            Public Quantita As Decimal
            Public QtaMisura As Decimal
            Public IDDocVendTestataRif As Long
            Public NumRigaRif As Integer
            Public Nota As String
            Public TimeStamp As Date

            Public Sub SetDefault()
                IDDocTrasfMerciTestata = -1 : NumRiga = 0 : CodTipo = DocTrasfMerciRighe_Tipo.Articolo : IDArt = -1 : CodArt = String.Empty
                IDLotto = -1 : Descrizione = String.Empty : AliquotaIVA = 0 : Costo = 0 : IDUnitaMisura = -1 : SiglaUM = String.Empty
                Quantita = 0 : QtaMisura = 0 : IDDocVendTestataRif = -1 : NumRigaRif = -1 : Nota = String.Empty : TimeStamp = #1900-01-01#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocTrasfMerciRighe", "IDDocTrasfMerciTestata", "NumRiga")
            Vista = "viewDocTrasfMerciRighe"
        End Sub

        Public Sub ClearAllRows(IDDocTrasfMerciTestata As Long)
            Esegui("DELETE FROM DocTrasfMerciRighe WHERE IDDocTrasfMerciTestata = @p0", IDDocTrasfMerciTestata)
        End Sub
    End Class
End Namespace
