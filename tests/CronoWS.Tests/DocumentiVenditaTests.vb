Imports CronoWS.Documenti
Imports Crono.Anag.ClientiFatt
Imports Crono.Anag.ClienteFattDestinazioni
Imports Crono.Doc.DocVendTestate
Imports Crono.Doc.DocVendRighe

''' <summary>Documenti: clienti, destinazioni, schemi di pagamento, documenti di vendita con righe e riepilogo IVA, pagamenti, ordini.</summary>
Public Class DocumentiVenditaTests

    Private ReadOnly Servizio As Documenti
    Private ReadOnly Token As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test prepares the environment, creates a
    ''' service and logs in again.
    ''' </summary>
    Public Sub New()
        Ambiente.Prepara()
        Servizio = New Documenti()
        Token = Servizio.Login("guest", "PASSWORD_PLACEHOLDER")
    End Sub

    ''' <summary>
    ''' Every test code is "T5", a letter and Ambiente.Giro. Each test below uses its own letters,
    ''' so its points of sale, customers and VAT rates do not meet those of other tests.
    ''' </summary>
    Private Shared Function Codice(Lettera As String) As String
        Return $"T5{Lettera}{Ambiente.Giro}"
    End Function

    ''' <summary>Un punto vendita (suffisso DDT "D", fattura accompagnatoria "FA") e un cliente con lo stesso codice; dà l'ID del cliente.</summary>
    Private Shared Function NuovoPVECliente(Lettera As String) As Integer
        ' The point of sale and the customer share one code, which also serves as the customer's
        ' VAT number. CodTipoStampaDDT 1 is read back as SenzaPrezzi in the first test.
        Ambiente.Inserisci("INSERT INTO PuntoVendita (Codice, SuffissoDDT, SuffissoFattAcc) VALUES (@p0, 'D', 'FA')", Codice(Lettera))
        ' The value returned by Ambiente.Inserisci is used as the customer ID everywhere below.
        Return Ambiente.Inserisci("INSERT INTO ClienteFatturazione (Codice, RagioneSociale, PartitaIVA, CodTipoStampaDDT) VALUES (@p0, 'Cliente', @p0, 1)", Codice(Lettera))
    End Function

    ''' <summary>
    ''' Creates a VAT rate and returns its code, which rows and the IVA summary refer to.
    ''' </summary>
    Private Shared Function NuovaAliquota(Lettera As String, Aliquota As Decimal) As String
        Ambiente.Inserisci("INSERT INTO AliquotaIVA (Codice, Aliquota) VALUES (@p0, @p1)", Codice(Lettera), Aliquota)
        Return Codice(Lettera)
    End Function

    ''' <summary>
    ''' Gives a default header for the point of sale coded from Lettera, dated today. With Lettera
    ''' "-", no such point of sale was inserted.
    ''' </summary>
    Private Shared Function Testata(Lettera As String, Cliente As Integer, Optional Tipo As DocVendTestata_Tipo = DocVendTestata_Tipo.DDTVendita) As DocVendTestata
        Dim Item As DocVendTestata = Nothing
        Item.SetDefault()
        Item.CodPV = Codice(Lettera) : Item.CodTipo = Tipo : Item.IDClienteFatt = Cliente : Item.Data = Today
        Return Item
    End Function

    ''' <summary>
    ''' The three trailing flags stay False here; only the last numbering test passes True for the
    ''' final two.
    ''' </summary>
    Private Function Aggiungi(Item As DocVendTestata, Optional NumDocRequired As Boolean = False) As DocVendTestate_AddItemResult
        Return Servizio.DocVendTestate_AddItem(Token, Item, NumDocRequired, False, False, False)
    End Function

    Private Function NuovoDDT(Lettera As String, Cliente As Integer) As Long
        Return Aggiungi(Testata(Lettera, Cliente)).ID
    End Function

    ''' <summary>
    ''' Imposta is derived from Imponibile and rounded to two decimals: 100 at 22% gives 22.00, and
    ''' 50 at 10% gives 5.00.
    ''' </summary>
    Private Shared Function Riga(NumRiga As Integer, CodIVA As String, Aliquota As Decimal, Imponibile As Decimal, Optional Quantita As Integer = 1,
                                 Optional Tipo As DocVendRiga_Tipo = DocVendRiga_Tipo.Articolo) As DocVendRiga
        Dim Item As DocVendRiga = Nothing
        Item.SetDefault()
        Item.NumRiga = NumRiga : Item.CodTipo = Tipo : Item.Descrizione = $"Riga {NumRiga}" : Item.CodAliquotaIVA = CodIVA : Item.AliquotaIVA = Aliquota
        Item.Quantita = Quantita : Item.Imponibile = Imponibile : Item.Imposta = Math.Round(Imponibile * Aliquota / 100, 2)
        Return Item
    End Function

    ''' <summary>Il riepilogo IVA del documento, una voce "codice imponibile imposta" per aliquota.</summary>
    Private Function Riepilogo(ID As Long) As String()
        ' Entries are ordered by rate, highest first. Amounts are formatted as 0.00 in the current
        ' culture, so the expected strings with a comma decimal separator need such a culture.
        Return Ambiente.Tabella(Servizio.DocVendRiepilogoIVA_ItemListC(Token, Nothing, $"IDDocVendTestata = {ID}", "Aliquota DESC")).Rows.Cast(Of DataRow).
            Select(Function(r) $"{r("CodAliquotaIVA")} {r("Imponibile"):0.00} {r("Imposta"):0.00}").ToArray()
    End Function

    ''' <summary>
    ''' Reads rows 1, 3 and 4 in NumRiga order (indexes 0, 2 and 3), so the document must hold at
    ''' least four rows.
    ''' </summary>
    Private Function Righe134(ID As Long) As String
        Dim Righe = Servizio.DocVendRighe_ItemList(Token, Nothing, $"IDDocVendTestata = {ID}", "NumRiga").Rows
        Return $"{Righe(0)("CodArt")} {Righe(2)("Descrizione")} {Righe(3)("SiglaUnitaMisura")}"
    End Function

    <Fact>
    Public Sub ClientiFatt_ControllaSalvaInfoFatturaPALeggeQRCodeETipoStampaDDT()
        Dim ID = NuovoPVECliente("C")
        Dim Item = Servizio.ClientiFatt_GetItem(Token, ID)
        ' An existing customer checked as itself passes. With ID -1 it looks new and clashes with
        ' its own code.
        Assert.Equal(ClientiFatt_CheckItemResult.NoError, Servizio.ClienteFatt_CheckItem(Token, Item, True))
        Item.ID = -1
        Assert.Equal(ClientiFatt_CheckItemResult.CodiceDuplicato, Servizio.ClienteFatt_CheckItem(Token, Item, True))
        ' An unknown token is reported as ErrorCassa, not as a code error.
        Assert.Equal(ClientiFatt_CheckItemResult.ErrorCassa, Servizio.ClienteFatt_CheckItem("inventato", Item, True))

        ' INSERT IGNORE lets the statement run whether or not IT is already present. The SELECT
        ' then supplies the nation ID the save is expected to store for "IT".
        Dim IDNazione = Ambiente.Esegui("INSERT IGNORE INTO Nazione (Sigla) VALUES ('IT'); SELECT IDNazione FROM Nazione WHERE Sigla = 'IT'").Rows(0)(0)
        ' The PEC address is passed with surrounding spaces, and the stored value comes back
        ' trimmed.
        Servizio.ClientiFatt_SaveInfoFatturaPA(Token, ID, ClienteFatt_FatturaPA_Tipo.Azienda, "IT", "ABC1234", " pec@esempio.it ", ClienteFatt_FatturaPA_EsigibilitaIVA.SplitPayment)
        Item = Servizio.ClientiFatt_GetItem(Token, ID)
        Assert.Equal($"Azienda {IDNazione} ABC1234 pec@esempio.it SplitPayment",
                     $"{Item.FatturaPA_CodTipo} {Item.FatturaPA_IDNazione} {Item.FatturaPA_Codice} {Item.FatturaPA_IndirizzoPEC} {Item.FatturaPA_EsigibilitaIVA}")
        ' Saving again with Nothing as PEC stores an empty string, not a null.
        Servizio.ClientiFatt_SaveInfoFatturaPA(Token, ID, ClienteFatt_FatturaPA_Tipo.Azienda, "IT", "ABC1234", Nothing, ClienteFatt_FatturaPA_EsigibilitaIVA.SplitPayment)
        Assert.Equal(String.Empty, Servizio.ClientiFatt_GetItem(Token, ID).FatturaPA_IndirizzoPEC)

        ' The QR text is JSON whose piva field holds the customer's VAT number, here equal to its
        ' code. Text that matches no customer gives -1.
        Assert.Equal(ID, Servizio.ClientiFatt_FatturaPA_QRCode_GetInfo(Token, $"{{""piva"":""{Codice("C")}""}}"))
        Assert.Equal(-1, Servizio.ClientiFatt_FatturaPA_QRCode_GetInfo(Token, "T5-nessuno"))
        Assert.Equal(ClienteFatt_TipoStampaDDT.SenzaPrezzi, Servizio.ClientiFatt_GetCodTipoStampaDDT(ID))
    End Sub

    <Fact>
    Public Sub ClienteFattDest_AggiungeAggiornaLeggeElencaEElimina()
        Dim Cliente = NuovoPVECliente("E"), Filtro = $"IDClienteFatt = {Cliente}"
        Dim Item As ClienteFattDestinazione = Nothing
        Item.SetDefault()
        Item.Codice = "D1" : Item.IDClienteFatt = Cliente : Item.Localita = "Roma"
        ' The first AddItem inserts and returns the new ID. The second, given the item read back,
        ' keeps that ID and updates the row.
        Dim ID = Servizio.ClienteFattDest_AddItem(Token, Item).ID
        Item = Servizio.ClienteFattDest_GetItem(Token, ID)
        Assert.Equal("Roma", Item.Localita)
        Item.Localita = "Milano"
        Assert.Equal(ID, Servizio.ClienteFattDest_AddItem(Token, Item).ID)
        Assert.Equal("Milano", Servizio.ClienteFattDest_ItemList(Token, Nothing, Filtro, Nothing).Rows(0)("Localita"))
        Dim Elenco = Ambiente.Tabella(Servizio.ClienteFattDest_ItemListC(Token, {"IDClienteFattDest", "Codice"}, Filtro, Nothing))
        ' Rows.Find needs a primary key on the returned table; the lookup value here is the
        ' destination ID.
        Assert.Equal("ClienteFatturazione_Destinazioni D1", $"{Elenco.TableName} {Elenco.Rows.Find(ID)("Codice")}")
        Servizio.ClienteFattDest_DelItem(Token, ID)
        Assert.Equal(0, Servizio.ClienteFattDest_ItemList(Token, Nothing, Filtro, Nothing).Rows.Count)
    End Sub

    <Fact>
    Public Sub ClienteFattSchemiPagamento_ElencaEDaIlPredefinito()
        ' Inserts a payment scheme flagged FLDefault = 1, so at least one default exists.
        Dim ID = Ambiente.Inserisci("INSERT INTO ClienteFatturazione_SchemaPagamento (Codice, FLDefault) VALUES (@p0, 1)", Codice("S"))
        Assert.Equal(Codice("S"), Servizio.ClienteFattSchemiPagamento_ItemList(Token, Nothing, $"IDSchemaPagClienteFatt = {ID}", Nothing).Rows(0)("Codice"))
        Dim Elenco = Ambiente.Tabella(Servizio.ClienteFattSchemiPagamento_ItemListC(Token, Nothing, "FLDefault = 1", "IDSchemaPagClienteFatt"))
        Assert.Equal("ClienteFatturazione_SchemaPagamento", Elenco.TableName)
        ' The default ID is expected to match the lowest-ID row flagged FLDefault = 1, since other
        ' tests add further default schemes.
        Assert.Equal(Elenco.Rows(0)("IDSchemaPagClienteFatt"), Servizio.ClienteFattSchemiPagamento_GetDefaultItemID(Token))
    End Sub

    <Fact>
    Public Sub DocVendTestate_AggiungeLeggeElencaAggiornaPerWSIDEdElimina()
        Dim Cliente = NuovoPVECliente("A"), Filtro = $"CodPV = '{Codice("A")}'"
        ' A default payment scheme must exist so the new header can pick it up; the check comes a
        ' few lines below.
        Ambiente.Esegui("INSERT INTO ClienteFatturazione_SchemaPagamento (Codice, FLDefault) VALUES (@p0, 1)", Codice("A"))
        ' GetWSID yields an identifier beginning with the point of sale ID and the customer ID. An
        ' unknown point of sale code gives Nothing.
        Dim WSID = Servizio.DocVendTestate_GetWSID(Token, Codice("A"), Cliente)
        Assert.Null(Servizio.DocVendTestate_GetWSID(Token, "T5-nessuno", Cliente))
        Dim Item = Testata("A", Cliente)
        Item.WSID = WSID
        Dim A = Aggiungi(Item)
        Item = Servizio.DocVendTestate_GetItem(Token, A.ID)
        Assert.StartsWith($"{Item.IDPV}-{Cliente}-", WSID)
        ' The first DDT of this point of sale gets number 1 and the DDT suffix D stored on the
        ' point of sale.
        Assert.Equal($"1 {Codice("A")} D {WSID}", $"{A.Numero} {Item.CodPV} {Item.Suffisso} {Item.WSID}")
        Assert.Equal(Servizio.ClienteFattSchemiPagamento_GetDefaultItemID(Token), Item.IDSchemaPagClienteFatt)

        ' One row is added so that the next save can show it being removed.
        Servizio.DocVendRighe_AddItem_Compatibility(Token, A.ID, Riga(1, "", 0, 10))
        ' A second header with the same WSID updates the existing document: the ID is the same,
        ' the number stays 1, the transport cost becomes 7 and no rows remain.
        Item = Testata("A", Cliente)
        Item.WSID = WSID : Item.SpeseTrasportoVal = 7
        Assert.Equal($"{A.ID} 1", $"{Aggiungi(Item).ID} {Servizio.DocVendTestate_GetItem(Token, A.ID).Numero}")
        Assert.Equal(7D, Servizio.DocVendTestate_GetItem(Token, A.ID).SpeseTrasportoVal)
        Assert.Equal(0, Servizio.DocVendRighe_ItemList(Token, Nothing, $"IDDocVendTestata = {A.ID}", Nothing).Rows.Count)

        ' A template built from A is added as a new document and takes the next number, 2.
        Dim B = Aggiungi(Servizio.DocVendTestate_GetItemTemplate(Token, A.ID))
        Dim Elenco = Ambiente.Tabella(Servizio.DocVendTestate_ItemListC(Token, {"IDDocVendTestata", "Numero"}, Filtro, Nothing))
        Assert.Equal("DocVendTestata 2", $"{Elenco.TableName} {Elenco.Rows.Find(B.ID)("Numero")}")
        Assert.Equal(2, Servizio.DocVendTestate_Count(Token, Filtro))
        Assert.Equal({A.ID, B.ID}, Servizio.DocVendTestate_GetItemIDs(Token, Filtro, "Numero"))
        ' Page 2 of size 1, ordered by number, holds only B.
        Assert.Equal({B.ID}, Servizio.DocVendTestate_GetPageIDs(Token, 2, 1, Filtro, "Numero"))
        Assert.Equal(2, Servizio.DocVendTestate_GetPageCount(Token, 1, Filtro))
        Assert.Empty(Servizio.DocVendTestate_GetItemIDs("inventato", Filtro, Nothing))
        Assert.False(Servizio.DocVendTestate_AddItem("inventato", Testata("A", Cliente), False, False, False, False).Esito)

        ' The state is set on both documents in one call.
        Servizio.DocVendTestate_SetItemStato(Token, {A.ID, B.ID}, DocVendTestata_Stato.Evaso)
        Assert.Equal(DocVendTestata_Stato.Evaso, Servizio.DocVendTestate_GetItemStato(Token, B.ID))
        ' An empty nation is stored as IDNazione -1 and the PEC is trimmed. ImpostaDaTrasmettere
        ' then sets FatturaPA_CodStato to 1, while CodStato stays Evaso.
        Servizio.DocVendTestate_SaveInfoFatturaPA(Token, A.ID, ClienteFatt_FatturaPA_Tipo.Privato, String.Empty, "XYZ9876", " a@b.it ", ClienteFatt_FatturaPA_EsigibilitaIVA.Differita)
        Servizio.DocVendTestate_FatturaPA_ImpostaDaTrasmettere(Token, A.ID)
        Item = Servizio.DocVendTestate_GetItem(Token, A.ID)
        Assert.Equal("Privato -1 XYZ9876 a@b.it Differita Evaso", $"{Item.Cliente_FatturaPA_CodTipo} {Item.Cliente_FatturaPA_IDNazione} {Item.Cliente_FatturaPA_Codice} " &
                     $"{Item.Cliente_FatturaPA_IndirizzoPEC} {Item.Cliente_FatturaPA_CodEsigibilitaIVA} {Item.CodStato}")
        Assert.Equal(1, Servizio.DocVendTestate_ItemList(Token, {"FatturaPA_CodStato"}, $"IDDocVendTestata = {A.ID}", Nothing).Rows(0)(0))
        Servizio.DocVendTestate_SaveInfoFatturaPA(Token, A.ID, ClienteFatt_FatturaPA_Tipo.Privato, String.Empty, "XYZ9876", Nothing, ClienteFatt_FatturaPA_EsigibilitaIVA.Differita)
        Assert.Equal(String.Empty, Servizio.DocVendTestate_GetItem(Token, A.ID).Cliente_FatturaPA_IndirizzoPEC)

        ' Deleting A leaves only B under the point of sale filter.
        Servizio.DocVendTestate_DelItem(Token, A.ID)
        Assert.Equal({B.ID}, Servizio.DocVendTestate_GetItemIDs(Token, Filtro, Nothing))
    End Sub

    <Fact>
    Public Sub DocVendTestate_NumeraPerTipoEPuntoVenditaEControllaLaTestata()
        ' Point of sale M gets its own numbering sequence. The customer created with it is not
        ' used; N's customer serves both headers.
        NuovoPVECliente("M")
        Dim Cliente = NuovoPVECliente("N")
        ' Numbers run per point of sale and type: two DDTs at N get 1 and 2, and the first DDT at
        ' M gets 1.
        Assert.Equal({1L, 2L, 1L}, {Aggiungi(Testata("N", Cliente)).Numero, Aggiungi(Testata("N", Cliente)).Numero, Aggiungi(Testata("M", Cliente)).Numero})
        Dim Fattura = Testata("N", Cliente, DocVendTestata_Tipo.FatturaAccompagnatoria)
        ' An accompanying invoice without a FatturaPA destination code is refused, with ID -1.
        Dim Esito = Aggiungi(Fattura)
        Assert.Equal("CodiceDestinatarioMancante -1", $"{Esito.DocVendTestate_CheckInfoFatturaPAResult} {Esito.ID}")
        Fattura.Cliente_FatturaPA_Codice = "0000000"
        ' Once a destination code is set, the invoice is accepted as the first of its type at N
        ' (number 1) with the suffix FA.
        Esito = Aggiungi(Fattura)
        Assert.Equal("1 FA", $"{Esito.Numero} {Servizio.DocVendTestate_GetItem(Token, Esito.ID).Suffisso}")

        Dim Doppio = Testata("N", Cliente)
        ' Requiring a number but supplying none fails with NumeroMancante.
        Assert.Equal(DocVendTestata_CheckItemResult.NumeroMancante, Aggiungi(Doppio, True).DocVendTestate_CheckItemResult)
        ' Number 2 is already taken by the second DDT at N, so the add fails as a duplicate and
        ' returns ID -1.
        Doppio.Numero = 2
        Esito = Aggiungi(Doppio, True)
        Assert.Equal("NumeroDuplicato -1", $"{Esito.DocVendTestate_CheckItemResult} {Esito.ID}")
        ' Lettera "-" names a point of sale that was never inserted.
        Assert.Equal(DocVendTestata_CheckItemResult.PuntoVenditaNonValido, Aggiungi(Testata("-", Cliente)).DocVendTestate_CheckItemResult)
        ' The same unknown point of sale is accepted for an immediate invoice when the last two
        ' flags are True.
        Assert.NotEqual(-1L, Servizio.DocVendTestate_AddItem(Token, Testata("-", Cliente, DocVendTestata_Tipo.FatturaImmediata), False, False, True, True).ID)
    End Sub

    <Fact>
    Public Sub DocVendRighe_AggiungeElencaCopiaERicalcolaIlRiepilogoIVA()
        ' Inserts the PZ unit only if it is missing, so repeated runs add no second PZ row.
        Ambiente.Esegui("INSERT INTO UnitaMisura (Sigla) SELECT 'PZ' WHERE NOT EXISTS (SELECT 1 FROM UnitaMisura WHERE Sigla = 'PZ')")
        Dim Cliente = NuovoPVECliente("R"), IVA22 = NuovaAliquota("R", 22), IVA10 = NuovaAliquota("Q", 10)
        Dim ID = NuovoDDT("R", Cliente), Prima = Riga(1, IVA22, 22, 100)
        ' The article code matches row 1's CodArt, which the copies below must carry over.
        Ambiente.Inserisci("INSERT INTO Articolo (Codice) VALUES (@p0)", Codice("R"))
        Prima.CodArt = Codice("R")
        ' The rows are 100 at 22%, 50 at 10%, and a description row with no rate. The summary
        ' lists only the two rates.
        Servizio.DocVendRighe_AddItems_Compatibility(Token, ID, {Prima, Riga(2, IVA10, 10, 50), Riga(3, "", 0, 0, 1, DocVendRiga_Tipo.Descrizione)})
        Dim Atteso = {$"{IVA22} 100,00 22,00", $"{IVA10} 50,00 5,00"}
        Assert.Equal(Atteso, Riepilogo(ID))
        ' Row 4 adds 50 at 22%. After recalculation the 22% entry reads 150.00 taxable and 33.00
        ' tax (22 + 11).
        Servizio.DocVendRighe_AddItem_Compatibility(Token, ID, Riga(4, IVA22, 22, 50))
        Servizio.DocVendRiepilogoIVA_Calcola(Token, ID)
        Atteso = {$"{IVA22} 150,00 33,00", $"{IVA10} 50,00 5,00"}
        Assert.Equal(Atteso, Riepilogo(ID))

        Dim Tabella = Ambiente.Tabella(Servizio.DocVendRighe_ItemListC(Token, Nothing, $"IDDocVendTestata = {ID}", "NumRiga", Nothing))
        Assert.Equal("DocVendRighe", Tabella.TableName)
        Dim Copia = NuovoDDT("R", Cliente)
        ' The full row list is compressed and added to a fresh DDT. The copy keeps the article
        ' code, the description and the unit, and its summary matches the recalculated original.
        Servizio.DocVendRighe_AddItems(Token, Copia, Ambiente.Comprimi(Tabella))
        Assert.Equal($"{Codice("R")} Riga 3 PZ", Righe134(Copia))
        Assert.Equal(Atteso, Riepilogo(Copia))

        ' The simplified row list must round-trip in the same way, giving the same rows and
        ' summary.
        Tabella = Ambiente.Tabella(Servizio.DocVendRighe_SimplifiedItemListC(Token, ID))
        Copia = NuovoDDT("R", Cliente)
        Servizio.DocVendRighe_AddSimplifiedItems(Token, Copia, Ambiente.Comprimi(Tabella))
        Assert.Equal($"{Codice("R")} Riga 3 PZ", Righe134(Copia))
        Assert.Equal(Atteso, Riepilogo(Copia))
    End Sub

    <Fact>
    Public Sub DocVendRiepilogoIVA_RipartisceLoScontoSulSubtotaleEAggiungeIlTrasporto()
        Dim IVA22 = NuovaAliquota("T", 22), IVA10 = NuovaAliquota("U", 10), IVA4 = NuovaAliquota("V", 4)
        Dim Item = Testata("T", NuovoPVECliente("T"))
        ' Sets a -10 discount on the subtotal, and transport of 10 plus 2% taxed at 4%.
        Item.ValCostiScontiSubTot = -10 : Item.SpeseTrasportoVal = 10 : Item.SpeseTrasportoPerc = 2 : Item.SpeseTrasportoIVA = 4 : Item.SpeseTrasportoCodIVA = IVA4
        Dim ID = Aggiungi(Item).ID
        Servizio.DocVendRighe_AddItems_Compatibility(Token, ID, {Riga(1, IVA22, 22, 200), Riga(2, IVA10, 10, 100)})
        ' The discount is split by each rate's share of the 300 total: 200 - 10*200/300 = 193.33
        ' with tax 42.53, and 100 - 10*100/300 = 96.67 with tax 9.67. Transport is 10 plus 2% of
        ' 300 = 16.00, with tax 0.64.
        Assert.Equal({$"{IVA22} 193,33 42,53", $"{IVA10} 96,67 9,67", $"{IVA4} 16,00 0,64"}, Riepilogo(ID))
    End Sub

    <Fact>
    Public Sub DocVendTestate_SaveInfoPagamento_SalvaIlPagamentoELeScadenzeDelDocumento()
        Dim Cliente = NuovoPVECliente("P")
        Dim ID = NuovoDDT("P", Cliente)
        ' Each call inserts a due date for this document, flagged as re-invoiced or not, and
        ' returns its ID.
        Dim Scadenza = Function(Rifatturata As Boolean, Importo As Integer) Ambiente.Inserisci(
            "INSERT INTO ClienteFatturazione_ScadenzaPagamento (IDDoc, FLDocRifat, Importo) VALUES (@p0, @p1, @p2)", ID, Rifatturata, Importo)
        Dim S1 = Scadenza(False, 60), S2 = Scadenza(False, 40)
        ' A re-invoiced due date and a zero-amount one are added too; the assert shows neither
        ' receives a share of the payment.
        Scadenza(True, 100) : Scadenza(False, 0)
        Dim Pagamento As Crono.Contabilita.ClienteFattPagamenti.ClienteFattPagamento = Nothing
        Pagamento.SetDefault()
        Pagamento.IDClienteFatt = Cliente : Pagamento.Data = Today : Pagamento.Importo = 100
        ' The payment of 100 is saved against the document's due dates.
        Servizio.DocVendTestate_SaveInfoPagamento(Token, Pagamento, ID)
        ' Pagamento.ID as it stands after the save selects the shares, largest first. Only S1 and
        ' S2 get a share, 60 and 40.
        Dim Quote = Ambiente.Esegui("SELECT IDScadenzaPagClienteFatt, Importo FROM ClienteFatturazione_PagamentoScadenza WHERE IDPagamentoClienteFatt = @p0 ORDER BY 2 DESC", Pagamento.ID)
        Assert.Equal({$"{S1} 60,00", $"{S2} 40,00"}, Quote.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)} {r(1):0.00}"))
    End Sub

    <Fact>
    Public Sub OrdiniClienteEvasioneArt_AggiornaAzzeraEDaLoStatoDeiDocumentiRiferiti()
        Dim Cliente = NuovoPVECliente("O")
        ' Ordini holds the single order that the consistency check in Stato works on.
        Dim Ordine = Aggiungi(Testata("O", Cliente, DocVendTestata_Tipo.OrdineCliente)).ID, Ordini As New Collection(Of Long)({Ordine})
        ' The order rows have quantities 5 and 3, plus a description row that gets no evasion
        ' entry.
        Servizio.DocVendRighe_AddItems_Compatibility(Token, Ordine, {Riga(1, "", 0, 10, 5), Riga(2, "", 0, 10, 3), Riga(3, "", 0, 0, 1, DocVendRiga_Tipo.Descrizione)})
        Dim Evasione = Function() Ambiente.Tabella(Servizio.OrdiniClienteEvasioneArt_ItemListC(Token, Nothing, $"IDDocVendTestata = {Ordine}", "NumRiga")).Rows.Cast(Of DataRow).
            Select(Function(r) $"{r("QuantitaEvasa")} {r("QuantitaDaEvadere")} {r("FLEvaso")}")
        ' The state is read only after CheckDocRifConsistence has run on the order.
        Dim Stato = Function()
                        Servizio.DocVendTestate_CheckDocRifConsistence(Token, Ordini)
                        Return Servizio.DocVendTestate_GetItemStato(Token, Ordine)
                    End Function
        Assert.Equal({"0 5 False", "0 3 False"}, Evasione())

        ' Row 1 becomes fully evaded and row 2 partly (1 of 3), so the order counts as partially
        ' evaded.
        Servizio.OrdiniClienteEvasioneArt_UpdItem(Token, Ordine, 1, 5, 5, True)
        Servizio.OrdiniClienteEvasioneArt_UpdItem(Token, Ordine, 2, 1, 1, False)
        Assert.Equal({"5 0 True", "1 2 False"}, Evasione())
        Assert.Equal(DocVendTestata_Stato.EvasoParzialmente, Stato())

        ' A DDT row that points to order row 2 with quantity 3 links the DDT to the order.
        Dim DDT = NuovoDDT("O", Cliente)
        Dim Ripresa = Riga(1, "", 0, 10, 3)
        Ripresa.IDDocVendTestataRif = Ordine : Ripresa.NumRigaRif = 2
        Servizio.DocVendRighe_AddItem_Compatibility(Token, DDT, Ripresa)
        ' CheckDocRif is True for the order, now referenced by the DDT row, and False for the DDT
        ' itself.
        Assert.Equal({True, False}, {Servizio.DocVendTestate_CheckDocRif(Token, Ordine), Servizio.DocVendTestate_CheckDocRif(Token, DDT)})
        Assert.Equal(DocVendTestata_Stato.Evaso, Stato())

        ' Resetting row 1 returns it to 0 evaded and 5 to evade. Row 2 keeps its values.
        Servizio.OrdiniClienteEvasioneArt_ResetInfo(Token, Ordine, 1)
        Assert.Equal({"0 5 False", "1 2 False"}, Evasione())
    End Sub

End Class
