' Stand-in for the maker's Crono.Doc library: the receipts of the tills and their rows.
Namespace Doc
    Public Class Scontrini
        Inherits Tabella(Of Scontrini.Scontrino, Long)

        Public Structure Scontrino
            Public ID As Long
            Public IDPV As Integer
            Public CodPV As String
            Public IDRegCassa As Integer
            Public CodRegCassa As String
            Public IDOperatoreRegCassa As Integer
            Public CodOperatoreRegCassa As String
            Public NumTransazione As Integer
            Public Inizio As Date
            Public Fine As Date
            Public Totale As Decimal
            Public IDTesseraFid As Integer
            Public TimeStamp As Date

            Public Sub SetDefault()
                ID = -1 : IDPV = -1 : CodPV = String.Empty : IDRegCassa = -1 : CodRegCassa = String.Empty : IDOperatoreRegCassa = -1
                CodOperatoreRegCassa = String.Empty : NumTransazione = 0 : Inizio = #1900-01-01# : Fine = #1900-01-01# : Totale = 0 : IDTesseraFid = -1 : TimeStamp = #1900-01-01#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Scontrino", "IDScontrino")
            Vista = "viewScontrino"
        End Sub

        Public Function GetItemID(IDPV As Integer, IDRegCassa As Integer, NumTransazione As Integer, Inizio As Date) As Long
            Return CLng(If(Scalare("SELECT IDScontrino FROM Scontrino WHERE IDPV = @p0 AND IDRegCassa = @p1 AND NumTransazione = @p2 AND Inizio = @p3 LIMIT 1",
                                   IDPV, IDRegCassa, NumTransazione, Inizio), -1L))
        End Function

        Public Function GetItemTimeStamp(ID As Long) As Date
            Return CDate(Scalare("SELECT TimeStampCol FROM Scontrino WHERE IDScontrino = @p0", ID))
        End Function

        ''' <summary>Il numero di transazione più alto registrato per la cassa del punto vendita, 0 se nessuno.</summary>
        Public Function GetNumTransazione(CodPV As String, CodRegCassa As String) As Integer
            Return CInt(Scalare("SELECT COALESCE(MAX(NumTransazione), 0) FROM viewScontrino WHERE CodPV = @p0 AND CodRegCassa = @p1", CodPV, CodRegCassa))
        End Function
    End Class

    Public Class ScontriniDettaglio
        Inherits Tabella(Of ScontriniDettaglio.ScontrinoDettaglio, Long)

        Public Structure ScontrinoDettaglio
            Public IDScontrino As Long
            Public NumRiga As Integer
            Public CodTipo As ScontrinoDettaglio_Tipo
            Public CodStato As ScontrinoDettaglio_Stato
            Public Codice As String
            Public Descrizione As String
            Public Importo As Decimal
            Public AliquotaIVA As Decimal
            Public Quantita As Integer
            Public Peso As Decimal
            Public IDRepartoCassa As Integer
            Public IDRepStatPV As Integer
            Public CodTipoInput As ScontrinoDettaglio_TipoInput
            Public CodTipoPrezzo As ScontrinoDettaglio_TipoPrezzo
            Public CodTipoOfferta As OffertaDettaglio_Tipo
            Public IsOffertaFid As Boolean
            Public Punti As Integer
            Public IDRaccoltaFid As Integer
            Public FLFidelityImported As Boolean
            Public InfoDC As String

            Public Sub SetDefault()
                IDScontrino = -1 : NumRiga = 0 : CodTipo = 0 : CodStato = 0 : Codice = String.Empty : Descrizione = String.Empty : Importo = 0
                AliquotaIVA = 0 : Quantita = 0 : Peso = 0 : IDRepartoCassa = -1 : IDRepStatPV = -1 : CodTipoInput = 0 : CodTipoPrezzo = 0
                CodTipoOfferta = 0 : IsOffertaFid = False : Punti = 0 : IDRaccoltaFid = -1 : FLFidelityImported = False : InfoDC = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ScontrinoDettaglio", "IDScontrino", "NumRiga")
        End Sub
    End Class
End Namespace
