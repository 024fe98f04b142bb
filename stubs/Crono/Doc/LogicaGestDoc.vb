' Stand-in for the maker's Crono.Doc library: the calculations on sales documents.
Namespace Doc

    Public Class LogicaGestDoc
        Inherits Tabella

        Private Class Gruppo
            Public Aliquota, Imponibile, Imposta As Decimal
        End Class

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "AliquotaIVA", "IDAliquotaIVA")
        End Sub

        Private Shared Function Arrotonda(Valore As Decimal) As Decimal
            Return Math.Round(Valore, 2, MidpointRounding.AwayFromZero)
        End Function

        Private Shared Function Importo(Riga As DataRow, Colonna As String) As Decimal
            Return If(IsDBNull(Riga(Colonna)), 0D, CDec(Riga(Colonna)))
        End Function

        ''' <summary>Aggiunge al gruppo un imponibile e la sua imposta all'aliquota data.</summary>
        Private Shared Sub Applica(Voce As Gruppo, Valore As Decimal, Aliquota As Decimal)
            Voce.Imponibile += Valore
            Voce.Imposta += Arrotonda(Valore * Aliquota / 100)
        End Sub

        ''' <summary>
        ''' Il riepilogo IVA (IDAliquotaIVA, Imponibile, Totale): le righe raggruppate per codice IVA (ID dalla tabella AliquotaIVA);
        ''' costi (positivi) o sconti (negativi) sul subtotale ripartiti sui gruppi in proporzione all'imponibile, con il resto
        ''' dell'arrotondamento sul gruppo maggiore; spese di trasporto (valore più percentuale sull'imponibile della merce)
        ''' nel loro codice IVA e alla loro aliquota.
        ''' </summary>
        Public Function CalcolaRiepilogoIVA(ValCostiScontiSubTot As Decimal, SpeseTrasportoPerc As Decimal, SpeseTrasportoVal As Decimal,
                                            SpeseTrasportoIVA As Decimal, SpeseTrasportoCodIVA As String, Righe As DataTable) As DataTable
            Dim Aliquote As DataRow() = ItemList({"IDAliquotaIVA", "Codice", "Aliquota"}).Select()
            Dim Gruppi As New Dictionary(Of Integer, Gruppo)
            Dim GruppoDi = Function(Codice As String, Aliquota As Decimal) As Gruppo
                               Codice = If(Codice, String.Empty).Trim()
                               Dim Voce As DataRow = Aliquote.FirstOrDefault(Function(a) String.Equals(a("Codice").ToString().Trim(), Codice, StringComparison.OrdinalIgnoreCase))
                               If Voce Is Nothing AndAlso Codice = String.Empty Then Voce = Aliquote.FirstOrDefault(Function(a) CDec(a("Aliquota")) = Aliquota)
                               Dim ID As Integer = If(Voce Is Nothing, -1, CInt(Voce("IDAliquotaIVA")))
                               If Not Gruppi.ContainsKey(ID) Then Gruppi(ID) = New Gruppo With {.Aliquota = If(Voce Is Nothing, Math.Max(Aliquota, 0), CDec(Voce("Aliquota")))}
                               Return Gruppi(ID)
                           End Function

            For Each Riga As DataRow In Righe.Rows
                Dim Imponibile As Decimal = Importo(Riga, "Imponibile"), Imposta As Decimal = Importo(Riga, "Imposta")
                If Imponibile <> 0 OrElse Imposta <> 0 Then
                    Dim Voce As Gruppo = GruppoDi(Riga("CodAliquotaIVA").ToString(), Importo(Riga, "AliquotaIVA"))
                    Voce.Imponibile += Imponibile
                    Voce.Imposta += Imposta
                End If
            Next

            Dim Merce As Decimal = Gruppi.Values.Sum(Function(g) g.Imponibile)
            If ValCostiScontiSubTot <> 0 AndAlso Gruppi.Count > 0 Then
                Dim Maggiore As Gruppo = Gruppi.Values.OrderBy(Function(g) Math.Abs(g.Imponibile)).Last()
                Dim Resto As Decimal = ValCostiScontiSubTot
                For Each Voce As Gruppo In Gruppi.Values.Where(Function(g) g IsNot Maggiore).ToList()
                    Dim Quota As Decimal = If(Merce = 0, 0D, Arrotonda(ValCostiScontiSubTot * Voce.Imponibile / Merce))
                    Applica(Voce, Quota, Voce.Aliquota)
                    Resto -= Quota
                Next
                Applica(Maggiore, Resto, Maggiore.Aliquota)
            End If

            Dim Trasporto As Decimal = Arrotonda(SpeseTrasportoVal + Merce * SpeseTrasportoPerc / 100)
            If Trasporto <> 0 Then Applica(GruppoDi(SpeseTrasportoCodIVA, SpeseTrasportoIVA), Trasporto, SpeseTrasportoIVA)

            Dim Esito As New DataTable("RiepilogoIVA")
            Esito.Columns.Add("IDAliquotaIVA", GetType(Integer))
            Esito.Columns.Add("Imponibile", GetType(Decimal))
            Esito.Columns.Add("Totale", GetType(Decimal))
            For Each Voce As KeyValuePair(Of Integer, Gruppo) In Gruppi
                Esito.Rows.Add(Voce.Key, Voce.Value.Imponibile, Voce.Value.Imponibile + Voce.Value.Imposta)
            Next
            Return Esito
        End Function

    End Class

End Namespace
