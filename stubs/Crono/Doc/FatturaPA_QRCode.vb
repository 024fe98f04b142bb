' Stand-in for the maker's Crono.Doc library: the billing customer named by an e-invoice QR code.
Namespace Doc

    Public Class FatturaPA_QRCode
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFatturazione", "IDClienteFatt")
        End Sub

        ''' <summary>Il cliente la cui partita IVA o il cui codice fiscale compare nel testo del QR code (il più lungo che compare), -1 se nessuno.</summary>
        Public Function GetInfo(QRCodeContent As String) As Integer
            Return CInt(If(Scalare("SELECT IDClienteFatt FROM ClienteFatturazione " &
                                   "WHERE (PartitaIVA <> '' AND INSTR(@p0, PartitaIVA) > 0) OR (CodiceFiscale <> '' AND INSTR(@p0, CodiceFiscale) > 0) " &
                                   "ORDER BY GREATEST(IF(PartitaIVA <> '' AND INSTR(@p0, PartitaIVA) > 0, CHAR_LENGTH(PartitaIVA), 0), " &
                                   "IF(CodiceFiscale <> '' AND INSTR(@p0, CodiceFiscale) > 0, CHAR_LENGTH(CodiceFiscale), 0)) DESC, IDClienteFatt LIMIT 1",
                                   If(QRCodeContent, String.Empty)), -1))
        End Function

    End Class

End Namespace
