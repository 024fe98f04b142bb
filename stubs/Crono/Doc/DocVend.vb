' Stand-in for the maker's Crono.Doc library: the headers of the sales documents.
Namespace Doc

    Public Class DocVendTestate
        Inherits Tabella(Of DocVendTestate.DocVendTestata, Long)

        Private Const FatturaPA_DaTrasmettere As Integer = 1

        Public Structure DocVendTestata
            Public ID As Long
            Public WSID As String
            Public Numero As Long
            Public Suffisso As String
            Public Data As Date
            Public DataConsegna As Date
            Public CodTipo As DocVendTestata_Tipo
            Public CodStato As DocVendTestata_Stato
            Public IDPV As Integer
            Public CodPV As String
            Public IDPVRitiro As Integer
            Public CodPVRitiro As String
            Public IDClienteFatt As Integer
            Public IDClienteFattDest As Integer
            Public IDSchemaPagClienteFatt As Integer
            Public Cliente_FatturaPA_CodTipo As ClienteFatt_FatturaPA_Tipo
            Public Cliente_FatturaPA_IDNazione As Integer
            Public Cliente_FatturaPA_Codice As String
            Public Cliente_FatturaPA_IndirizzoPEC As String
            Public Cliente_FatturaPA_CodEsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA
            Public ValCostiScontiSubTot As Decimal
            Public SpeseTrasportoPerc As Decimal
            Public SpeseTrasportoVal As Decimal
            Public SpeseTrasportoIVA As Decimal
            Public SpeseTrasportoCodIVA As String
            Public TimeStamp As Date

            Public Sub SetDefault()
                ID = -1 : WSID = String.Empty : Numero = 0 : Suffisso = String.Empty : Data = #1900-01-01# : DataConsegna = #1900-01-01#
                CodTipo = DocVendTestata_Tipo.DDTVendita : CodStato = DocVendTestata_Stato.Nuovo
                IDPV = -1 : CodPV = String.Empty : IDPVRitiro = -1 : CodPVRitiro = String.Empty
                IDClienteFatt = -1 : IDClienteFattDest = -1 : IDSchemaPagClienteFatt = -1
                Cliente_FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.Nessuno : Cliente_FatturaPA_IDNazione = -1
                Cliente_FatturaPA_Codice = String.Empty : Cliente_FatturaPA_IndirizzoPEC = String.Empty
                Cliente_FatturaPA_CodEsigibilitaIVA = ClienteFatt_FatturaPA_EsigibilitaIVA.Immediata
                ValCostiScontiSubTot = 0 : SpeseTrasportoPerc = 0 : SpeseTrasportoVal = 0 : SpeseTrasportoIVA = 0
                SpeseTrasportoCodIVA = String.Empty : TimeStamp = #1900-01-01#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocVendTestata", "IDDocVendTestata")
            Vista = "viewDocVendTestata"
        End Sub

        Public Overloads Function GetItem(ID As Long, Lingua As Lingua) As DocVendTestata
            Return MyBase.GetItem(ID)
        End Function

        Public Overloads Function ItemList(Fields As String(), Filter As String, Sort As String, Lingua As Lingua, TableName As String) As DataTable
            Return MyBase.ItemList(Fields, Filter, Sort, Nothing, TableName)
        End Function

        Public Function GetItemID(WSID As String) As Long
            Return If(Scalare("SELECT IDDocVendTestata FROM DocVendTestata WHERE WSID = @p0 ORDER BY IDDocVendTestata LIMIT 1", WSID), -1L)
        End Function

        Public Function GetNumero(ID As Long) As Long
            Return CLng(If(Scalare("SELECT Numero FROM DocVendTestata WHERE IDDocVendTestata = @p0", ID), 0L))
        End Function

        Public Function GetItemTimeStamp(ID As Long) As Date
            Return CDate(If(Scalare("SELECT TimeStampCol FROM DocVendTestata WHERE IDDocVendTestata = @p0", ID), #1900-01-01#))
        End Function

        ''' <summary>Una copia del documento da cui partire per uno nuovo: senza ID, numero e WSID, nello stato Nuovo, con la data di oggi.</summary>
        Public Function GetItemTemplate(ID As Long) As DocVendTestata
            Dim Item As DocVendTestata = GetItem(ID)
            Item.ID = -1 : Item.Numero = 0 : Item.WSID = String.Empty : Item.CodStato = DocVendTestata_Stato.Nuovo
            Item.Data = Date.Today : Item.TimeStamp = #1900-01-01#
            Return Item
        End Function

        ''' <summary>Con Numero 0 il documento prende il numero successivo del suo tipo, punto vendita, suffisso e anno.</summary>
        Public Overrides Sub AddItem(ByRef Item As DocVendTestata)
            If Item.Numero = 0 Then
                Item.Numero = CLng(Scalare("SELECT COALESCE(MAX(Numero), 0) + 1 FROM DocVendTestata WHERE CodTipo = @p0 AND IDPV = @p1 " &
                                           "AND COALESCE(Suffisso, '') = @p2 AND YEAR(Data) = YEAR(@p3)",
                                           Item.CodTipo, Item.IDPV, If(Item.Suffisso, String.Empty), Item.Data))
            End If
            MyBase.AddItem(Item)
        End Sub

        Public Overrides Sub DelItem(Item As DocVendTestata)
            DelItem(Item.ID)
        End Sub

        Public Overrides Sub DelItem(ID As Long)
            Esegui("DELETE FROM DocVendRighe WHERE IDDocVendTestata = @p0; DELETE FROM DocVendRiepilogoIVA WHERE IDDocVendTestata = @p0; " &
                   "DELETE FROM DocVendTestata WHERE IDDocVendTestata = @p0", ID)
        End Sub

        Private Function Esiste(SQL As String, ParamArray Valori As Object()) As Boolean
            Return CInt(Scalare($"SELECT EXISTS({SQL})", Valori)) = 1
        End Function

        Public Function CheckItem(Item As DocVendTestata, NumDocRequired As Boolean, HasDestinazioniMerce As Boolean,
                                  Opzione1 As Integer, Opzione2 As Integer) As DocVendTestata_CheckItemResult
            If Not Esiste("SELECT 1 FROM PuntoVendita WHERE IDPV = @p0", Item.IDPV) Then Return DocVendTestata_CheckItemResult.PuntoVenditaNonValido
            If Not Esiste("SELECT 1 FROM ClienteFatturazione WHERE IDClienteFatt = @p0", Item.IDClienteFatt) Then Return DocVendTestata_CheckItemResult.ClienteNonValido
            If NumDocRequired AndAlso Item.Numero = 0 Then Return DocVendTestata_CheckItemResult.NumeroMancante
            If Item.Numero <> 0 AndAlso Esiste("SELECT 1 FROM DocVendTestata WHERE CodTipo = @p0 AND IDPV = @p1 AND COALESCE(Suffisso, '') = @p2 " &
                                               "AND YEAR(Data) = YEAR(@p3) AND Numero = @p4 AND IDDocVendTestata <> @p5 AND NOT (WSID = @p6 AND @p6 <> '')",
                                               Item.CodTipo, Item.IDPV, If(Item.Suffisso, String.Empty), Item.Data, Item.Numero, Item.ID, If(Item.WSID, String.Empty)) Then
                Return DocVendTestata_CheckItemResult.NumeroDuplicato
            End If
            If HasDestinazioniMerce AndAlso Not Esiste("SELECT 1 FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @p0 AND IDClienteFatt = @p1",
                                                       Item.IDClienteFattDest, Item.IDClienteFatt) Then
                Return DocVendTestata_CheckItemResult.DestinazioneMancante
            End If
            Return DocVendTestata_CheckItemResult.NoError
        End Function

        ''' <summary>Per la trasmissione serve il codice destinatario o l'indirizzo PEC.</summary>
        Public Function CheckInfoTrasmFatturaPA(Item As DocVendTestata, Opzione As Object) As DocVendTestata_CheckInfoFatturaPAResult
            Return If(String.IsNullOrWhiteSpace(Item.Cliente_FatturaPA_Codice) AndAlso String.IsNullOrWhiteSpace(Item.Cliente_FatturaPA_IndirizzoPEC),
                      DocVendTestata_CheckInfoFatturaPAResult.CodiceDestinatarioMancante, DocVendTestata_CheckInfoFatturaPAResult.NoError)
        End Function

        ''' <summary>True se righe di altri documenti fanno riferimento al documento.</summary>
        Public Function CheckDocRif(ID As Long) As Boolean
            Return Esiste("SELECT 1 FROM DocVendRighe WHERE IDDocVendTestataRif = @p0 AND IDDocVendTestata <> @p0", ID)
        End Function

        ''' <summary>
        ''' Lo stato di ogni documento da quanto delle sue righe (non descrittive) è ripreso da altri documenti (o evaso):
        ''' nulla = Nuovo, tutte le righe = Evaso, altrimenti EvasoParzialmente.
        ''' </summary>
        Public Sub CheckDocRifConsistence(IDs As Collection(Of Long))
            For Each ID As Long In IDs
                Dim Righe As DataRow() = Leggi("SELECT o.Quantita, o.FLEvaso, GREATEST(COALESCE(SUM(x.Quantita), 0), o.QuantitaEvasa) AS QtaRif " &
                                               "FROM DocVendRighe o LEFT JOIN DocVendRighe x ON x.IDDocVendTestataRif = o.IDDocVendTestata " &
                                               "AND x.NumRigaRif = o.NumRiga AND x.IDDocVendTestata <> o.IDDocVendTestata " &
                                               "WHERE o.IDDocVendTestata = @p0 AND o.Quantita <> 0 AND o.CodTipo <> @p1 GROUP BY o.NumRiga, o.Quantita, o.FLEvaso, o.QuantitaEvasa",
                                               ID, DocVendRiga_Tipo.Descrizione).Select()
                Dim Evase As Integer = Righe.Count(Function(r) CBool(r("FLEvaso")) OrElse CDec(r("QtaRif")) >= CDec(r("Quantita")))
                Dim Toccate As Integer = Righe.Count(Function(r) CBool(r("FLEvaso")) OrElse CDec(r("QtaRif")) <> 0)
                SetItemStato({ID}, If(Righe.Length > 0 AndAlso Evase = Righe.Length, DocVendTestata_Stato.Evaso,
                                   If(Toccate > 0, DocVendTestata_Stato.EvasoParzialmente, DocVendTestata_Stato.Nuovo)))
            Next
        End Sub

        Public Sub FatturaPA_ImpostaDaTrasmettere(ID As Long)
            Esegui("UPDATE DocVendTestata SET FatturaPA_CodStato = @p0 WHERE IDDocVendTestata = @p1", FatturaPA_DaTrasmettere, ID)
        End Sub

        Public Sub SetItemStato(IDs As Long(), CodStato As DocVendTestata_Stato)
            If IDs.Length = 0 Then Return
            Esegui($"UPDATE DocVendTestata SET CodStato = @p0 WHERE IDDocVendTestata IN ({String.Join(", ", IDs.Select(Function(x, i) $"@p{i + 1}"))})",
                   New Object() {CodStato}.Concat(IDs.Cast(Of Object)).ToArray())
        End Sub

        Public Function GetItemStato(ID As Long) As DocVendTestata_Stato
            Return CType(CInt(If(Scalare("SELECT CodStato FROM DocVendTestata WHERE IDDocVendTestata = @p0", ID), 0)), DocVendTestata_Stato)
        End Function

    End Class

End Namespace
