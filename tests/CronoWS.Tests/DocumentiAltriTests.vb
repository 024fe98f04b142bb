Imports CronoWS
Imports Crono.Doc

''' <summary>Documenti: trasferimenti merce, scontrini, anagrafiche, configurazione e DTC.</summary>
Public Class DocumentiAltriTests

    ''' <summary>
    ''' Runs the Documenti service end to end against the test database. Each test seeds rows with
    ''' Ambiente.Inserisci or Esegui, calls the service with the constructor's token, and checks
    ''' what comes back or what the tables hold afterwards. Codes carry the run suffix G, so a rerun
    ''' on the same database does not collide with older rows. Data goes to the service as a
    ''' compressed DataTable from Compressa, and compressed lists coming back are unpacked by Righe
    ''' or Unica.
    ''' </summary>
    Private ReadOnly Servizio As Documenti
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test logs in and gets its own token.
    ''' </summary>
    Private ReadOnly Token As String
    Private ReadOnly G As String = Ambiente.Giro

    ''' <summary>
    ''' Prepara must run before the service is created, because it fills the My.Settings values the
    ''' service reads and sets the it-IT culture.
    ''' </summary>
    Public Sub New()
        Ambiente.Prepara()
        Servizio = New Documenti()
        Token = Servizio.Login("guest", "PASSWORD_PLACEHOLDER")
    End Sub

    ''' <summary>
    ''' Returns the new store's key; its description "Negozio " plus the code is compared in later
    ''' tests.
    ''' </summary>
    Private Shared Function NuovoPV(Codice As String) As Integer
        Return Ambiente.Inserisci("INSERT INTO PuntoVendita (Codice, Descrizione) VALUES (@p0, @p1)", Codice, "Negozio " & Codice)
    End Function

    Private Shared Function Righe(Dati As Byte()) As DataRow()
        Return Ambiente.Tabella(Dati).Rows.Cast(Of DataRow).ToArray()
    End Function

    ''' <summary>L'unica riga di un elenco compresso, verificato il nome della tabella.</summary>
    Private Shared Function Unica(Dati As Byte(), Nome As String) As DataRow
        Dim Tabella As DataTable = Ambiente.Tabella(Dati)
        Assert.Equal(Nome, Tabella.TableName)
        Return Assert.Single(Tabella.Rows.Cast(Of DataRow))
    End Function

    ''' <summary>Una tabella compressa come la manda un client; i tipi delle colonne dai valori della prima riga.</summary>
    Private Shared Function Compressa(Colonne As String, ParamArray Dati As Object()()) As Byte()
        Dim T As New DataTable("Righe")
        Dim Nomi As String() = Colonne.Split(" "c)
        ' Each column takes the type of the first row's value, so that row must hold no Nothing or
        ' DBNull and later rows must fit those types; 22D makes a Decimal column and Now a
        ' DateTime one.
        For i As Integer = 0 To Nomi.Length - 1
            T.Columns.Add(Nomi(i), Dati(0)(i).GetType())
        Next
        For Each Riga As Object() In Dati
            T.Rows.Add(Riga)
        Next
        Return Ambiente.Comprimi(T)
    End Function

    ''' <summary>Le righe di uno scontrino come le manda la cassa, da {CodTipo, CodStato, Importo} ciascuna.</summary>
    Private Shared Function RigheScontrino(IDScontrino As Long, CodReparto As Integer, ParamArray Dati As Object()()) As Byte()
        Return Compressa("IDScontrino NumRiga CodTipo CodStato Importo Codice Descrizione AliquotaIVA Quantita Peso IDRepartoCassa CodRepartoCassa " &
                         "IDRepStatPV CodTipoInput CodTipoPrezzo CodTipoOfferta FLOffertaFid Punti IDRaccoltaFid FLFidelityImported InfoDC",
                         Dati.Select(Function(d, i) New Object() {IDScontrino, i + 1, CInt(d(0)), CInt(d(1)), CDec(d(2)), $"A{i + 1}", "Riga", 22D, 1, 0D, -1,
                                                                  CodReparto, -1, 0, 0, 0, False, 0, -1, False, String.Empty}).ToArray())
    End Function

    Private Function NuovoScontrino(CodPV As String, NumTransazione As Integer) As Scontrini.Scontrino
        Dim Item As Scontrini.Scontrino = Nothing
        Item.SetDefault()
        Item.CodPV = CodPV : Item.CodRegCassa = "C1" : Item.CodOperatoreRegCassa = "OP1"
        ' The test passes this exact start, 250 ms included, back to Scontrini_GetItemID and
        ' expects the stored receipt to match it.
        Item.NumTransazione = NumTransazione : Item.Inizio = New Date(2026, 1, 10, 9, 30, 0, 250) : Item.Totale = 30
        Return Item
    End Function

    <Fact>
    Public Sub DocTrasfMerci_NumeraAggiornaRigheLeggeEdElimina()
        Dim S As String = "T6S" & G, D As String = "T6D" & G
        Dim IDS As Integer = NuovoPV(S), IDD As Integer = NuovoPV(D)
        Dim IDArt As Integer = Ambiente.Inserisci("INSERT INTO Articolo (Codice) VALUES (@p0)", "T6A" & G)
        Dim IDUM As Integer = Ambiente.Inserisci("INSERT INTO UnitaMisura (Sigla) VALUES (@p0)", "U" & G)
        Dim WSID As String = Servizio.DocTrasfMerciTestate_GetWSID(Token, S, D)
        ' The WSID starts with the two store keys, "IDS-IDD-"; an unknown destination code gives
        ' Nothing.
        Assert.StartsWith($"{IDS}-{IDD}-", WSID)
        Assert.Null(Servizio.DocTrasfMerciTestate_GetWSID(Token, S, "T6Nessuno"))

        Dim Item As DocTrasfMerciTestate.DocTrasfMerciTestata = Nothing
        Item.SetDefault()
        Item.WSID = WSID : Item.CodPVSorg = S : Item.CodPVDest = D : Item.Data = Today
        Dim A As Documenti.DocTrasfMerciTestate_AddItemResult = Servizio.DocTrasfMerciTestate_AddItem(Token, Item)
        Assert.Equal(DocTrasfMerciTestate_CheckItemResult.NoError, A.DocTrasfMerciTestate_CheckItemResult)
        ' With the WSID cleared the call makes a second document, and the expected numbers 1 and 2
        ' rely on both stores being new in this run.
        Item.WSID = String.Empty
        Dim B As Documenti.DocTrasfMerciTestate_AddItemResult = Servizio.DocTrasfMerciTestate_AddItem(Token, Item)
        Assert.Equal({1L, 2L}, {A.Numero, B.Numero})
        Item.CodPVDest = S
        Dim Uguali As Documenti.DocTrasfMerciTestate_AddItemResult = Servizio.DocTrasfMerciTestate_AddItem(Token, Item)
        Assert.Equal(DocTrasfMerciTestate_CheckItemResult.PuntiVenditaUguali, Uguali.DocTrasfMerciTestate_CheckItemResult)
        Assert.Equal(-1L, Uguali.ID)

        ' Rows name the article by code and the unit by sigla, and the reads below expect IDArt
        ' (-1 for the empty code) and IDUnitaMisura. Only row 2 refers to another document (77,
        ' row 3), so CheckDocRif is true for A and false for B, which has no rows.
        Servizio.DocTrasfMerciRighe_AddItems(Token, A.ID, Compressa("NumRiga CodTipo CodArt IDLotto Descrizione AliquotaIVA Costo SiglaUnitaMisura Quantita QtaMisura IDDocVendTestataRif NumRigaRif Nota TimeStampCol",
                                                                {1, 0, "T6A" & G, -1, "Pasta", 22D, 1.5D, "U" & G, 2D, 0D, -1L, -1, "", Now},
                                                                {2, 1, "", -1, "Nota", 0D, 0D, "U" & G, 0D, 0D, 77L, 3, "", Now}))
        Dim Lette As DataRow() = Righe(Servizio.DocTrasfMerciRighe_ItemListC(Token, Nothing, $"IDDocTrasfMerciTestata = {A.ID}", "NumRiga"))
        Assert.Equal({IDArt, -1}, Lette.Select(Function(r) CInt(r("IDArt"))))
        Assert.Equal({IDUM, IDUM}, Lette.Select(Function(r) CInt(r("IDUnitaMisura"))))
        Assert.True(Servizio.DocTrasfMerciTestate_CheckDocRif(Token, A.ID))
        Assert.False(Servizio.DocTrasfMerciTestate_CheckDocRif(Token, B.ID))

        ' Sending again with A's WSID updates A in place, keeping its ID and Numero 1, and the
        ' test expects its rows to be deleted.
        Item.WSID = WSID : Item.CodPVDest = D : Item.Nota = "Rivisto"
        Dim DiNuovo As Documenti.DocTrasfMerciTestate_AddItemResult = Servizio.DocTrasfMerciTestate_AddItem(Token, Item)
        Assert.Equal({A.ID, 1L}, {DiNuovo.ID, DiNuovo.Numero})
        Assert.Empty(Righe(Servizio.DocTrasfMerciRighe_ItemListC(Token, Nothing, $"IDDocTrasfMerciTestata = {A.ID}", Nothing)))
        Dim Letto As DocTrasfMerciTestate.DocTrasfMerciTestata = Servizio.DocTrasfMerciTestate_GetItem(Token, A.ID)
        Assert.Equal({"Rivisto", S, D, WSID}, {Letto.Nota, Letto.CodPVSorg, Letto.CodPVDest, Letto.WSID})
        ' The template keeps A's stores but resets ID to -1, Numero to 0 and WSID to empty.
        Dim Modello As DocTrasfMerciTestate.DocTrasfMerciTestata = Servizio.DocTrasfMerciTestate_GetItemTemplate(Token, A.ID)
        Assert.Equal({-1L, 0L, IDD}, {Modello.ID, Modello.Numero, Modello.IDPVDest})
        Assert.Equal(String.Empty, Modello.WSID)

        Dim Filtro As String = $"IDPVSorg = {IDS}"
        Dim Elenco As DataTable = Ambiente.Tabella(Servizio.DocTrasfMerciTestate_ItemListC(Token, {"IDDocTrasfMerciTestata"}, Filtro, "Numero DESC"))
        Assert.Equal("DocTrasfMerciTestata", Elenco.TableName)
        Assert.Equal({B.ID, A.ID}, Elenco.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))))
        ' With page size 1 the two documents of S give two pages; GetPageIDs takes page number
        ' then size, so page 2 of size 1 by Numero is B.
        Assert.Equal(2, Servizio.DocTrasfMerciTestate_GetPageCount(Token, 1, Filtro))
        Assert.Equal({B.ID}, Servizio.DocTrasfMerciTestate_GetPageIDs(Token, 2, 1, Filtro, "Numero"))
        Servizio.DocTrasfMerciTestate_DelItem(Token, B.ID)
        Assert.Equal({A.ID}, Servizio.DocTrasfMerciTestate_GetPageIDs(Token, 1, 5, Filtro, Nothing))
    End Sub

    <Fact>
    Public Sub Scontrini_RegistraConCassaEOperatoreNuoviEAggiornaAlReinvio()
        ' The department code is "61" followed by G, e.g. 61093015 for G 093015, which fits
        ' Integer and is new each run.
        Dim P As String = "T6R" & G, Reparto As Integer = CInt("61" & G)
        Dim IDPV As Integer = NuovoPV(P)
        Dim Item As Scontrini.Scontrino = NuovoScontrino(P, 5)
        Dim ID As Long = Servizio.Scontrini_AddItem(Token, Item)
        Item.Totale = 35
        ' Resending the receipt with only the total changed returns the same ID, and the stored
        ' total becomes 35.0000.
        Assert.Equal(ID, Servizio.Scontrini_AddItem(Token, Item))
        Dim ID7 As Long = Servizio.Scontrini_AddItem(Token, NuovoScontrino(P, 7))
        Assert.NotEqual(ID, ID7)
        Assert.Equal($"{IDPV}|C1|OP1|35.0000", Ambiente.Esegui("SELECT CONCAT_WS('|', IDPV, CodRegCassa, CodOperatoreRegCassa, Totale) FROM viewScontrino WHERE IDScontrino = @p0", ID).Rows(0)(0))

        ' C1 reports 7, the transaction number of the last receipt sent; a register without
        ' receipts gives 0.
        Assert.Equal(7, Servizio.Scontrini_GetNumTransasione(Token, P, "C1"))
        Assert.Equal(0, Servizio.Scontrini_GetNumTransasione(Token, P, "C2"))
        ' Transaction number 6 was never sent, so the lookup gives -1.
        Assert.Equal(ID, Servizio.Scontrini_GetItemID(Token, P, "C1", 5, Item.Inizio))
        Assert.Equal(-1L, Servizio.Scontrini_GetItemID(Token, P, "C1", 6, Item.Inizio))

        ' The test inserts no department with this code, yet expects the join below to find it for
        ' both lines.
        Servizio.ScontrinoDettaglio_AddItems(Token, RigheScontrino(ID, Reparto, {ScontrinoDettaglio_Tipo.Vendita, 1, 4.5D}, {ScontrinoDettaglio_Tipo.Vendita, 0, 2D}))
        Dim Dettaglio As DataTable = Ambiente.Esegui("SELECT CONCAT_WS('|', d.Importo, d.CodStato, r.Codice) FROM ScontrinoDettaglio d JOIN RepartiCassa r ON r.IDRepartoCassa = d.IDRepartoCassa " &
                                                    "WHERE d.IDScontrino = @p0 ORDER BY d.NumRiga", ID)
        Assert.Equal({"4.5000|1|" & Reparto, "2.0000|0|" & Reparto}, Dettaglio.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub ScontoScontrino_RipartitoSulleVenditeValideConIlRestoSullUltima()
        Dim P As String = "T6Q" & G
        NuovoPV(P)
        Dim ID As Long = Servizio.Scontrini_AddItem(Token, NuovoScontrino(P, 1))
        Servizio.ScontrinoDettaglio_AddItems(Token, RigheScontrino(ID, CInt("62" & G),
            {ScontrinoDettaglio_Tipo.Vendita, 1, 10D}, {ScontrinoDettaglio_Tipo.Succursale, 1, 10D}, {ScontrinoDettaglio_Tipo.Vendita, 0, 50D},
            {ScontrinoDettaglio_Tipo.Corrispettivo, 1, 10D}, {ScontrinoDettaglio_Tipo.Sconto, 1, -10D}))
        Dim Sconti As DataTable = Ambiente.Esegui("SELECT CONCAT_WS('|', NumRiga, Codice, Importo) FROM ScontrinoDettaglio WHERE IDScontrino = @p0 AND CodTipo IN (@p1, @p2) ORDER BY NumRiga",
                                                  ID, ScontrinoDettaglio_Tipo.Sconto, ScontrinoDettaglio_Tipo.ScontoRipartito)
        Assert.Equal({"6|A1|-3.3333", "7|A2|-3.3333", "8|A4|-3.3334"}, Sconti.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub Anagrafiche_ElenchiDiOgniTabella()
        ' G read as a number in hex: G 093015 gives 93015, so "16B57".
        Dim P As String = "T6P" & G, Sigla As String = CInt(G).ToString("X")
        Dim IDPV As Integer = NuovoPV(P)
        Dim IDArt As Integer = Ambiente.Inserisci("INSERT INTO Articolo (Codice, Descrizione) VALUES (@p0, 'Caffè')", "T6B" & G)
        Dim IDCluster As Integer = Ambiente.Inserisci("INSERT INTO ClusterPrezzi (Codice, FLDefault) VALUES (@p0, 1)", "T6K" & G)
        Dim IDLotto As Integer = Ambiente.Inserisci("INSERT INTO Articolo_StoricoLotti (IDArt, Lotto) VALUES (@p0, 'L6')", IDArt)
        ' p0 cash code, p1 article, p2 cluster, p3 store, p4 the code shared by bank account,
        ' priority, agent and both InfoComune rows, p5 department, p6 sigla; inserts without
        ' column lists follow each table's column order.
        Ambiente.Esegui("INSERT INTO Articolo_CodiciCassa VALUES (@p0, @p1); INSERT INTO Articolo_PrezzoVendCluster VALUES (@p1, @p2, 2.5); " &
                        "INSERT INTO Articolo_PuntoVendita_HoReCa VALUES (@p1, @p3, 3.5, 1); INSERT INTO Articolo_PuntoVendita_HoReCaArtComposto VALUES (@p1, @p3, @p1, 2); " &
                        "INSERT INTO AssortimentoArt VALUES (@p1, @p1, 'Bar'); INSERT INTO ContoCorrente (Codice, IBAN) VALUES (@p4, 'IT60X'); " &
                        "INSERT INTO RepartiCassa (Codice, Descrizione) VALUES (@p5, 'Bar'); INSERT INTO PrioritaOrdini (Codice, Descrizione) VALUES (@p4, 'Alta'); " &
                        "INSERT INTO Agente (Codice, Descrizione) VALUES (@p4, 'Rossi'); INSERT INTO Nazione (Sigla, Descrizione) VALUES (@p6, 'Italia'); " &
                        "INSERT INTO InfoComune (CodTipo, Codice, Descrizione) VALUES (6, @p4, 'sei'), (7, @p4, 'sette')",
                        "T6V" & G, IDArt, IDCluster, IDPV, "T6C" & G, CInt("63" & G), Sigla)
        Dim Art As String = $"IDArt = {IDArt}", Cod As String = $"Codice = 'T6C{G}'"

        Assert.Equal("Caffè", Unica(Servizio.Articoli_ItemListC(Token, {"Descrizione"}, $"Codice = 'T6B{G}'", Nothing), "Articolo")(0))
        Assert.Equal("T6V" & G, Unica(Servizio.ArtCodiciCassa_ItemListC(Token, Nothing, Art, Nothing), "Articolo_CodiciCassa")("CodVend"))
        Assert.Equal(2.5D, CDec(Unica(Servizio.ArtPrezziVendCluster_ItemListC(Token, Nothing, Art, Nothing), "Articolo_PrezzoVendCluster")("Prezzo")))
        Assert.Equal(3.5D, CDec(Unica(Servizio.ArtPVHoReCa_ItemListC(Token, Nothing, Art, Nothing), "Articolo_PuntoVendita_HoReCa")("Prezzo")))
        Assert.Equal(2D, CDec(Unica(Servizio.ArtPVHoReCaArtComposto_ItemListC(Token, Nothing, Art, Nothing), "Articolo_PuntoVendita_HoReCaArtComposto")("Quantita")))
        Assert.Equal(IDLotto, Unica(Servizio.ArticoloStoricoLotti_ItemListC(Token, Nothing, Art, Nothing), "Articolo_StoricoLotti")("IDLotto"))
        Assert.Equal("Bar", Unica(Servizio.AssortimentiArt_ItemListC(Token, Nothing, Art, Nothing), "AssortimentoArt")("Descrizione"))
        Assert.Equal(IDCluster, Unica(Servizio.ClusterPrezzi_ItemListC(Token, Nothing, $"Codice = 'T6K{G}'", Nothing), "ClusterPrezzi")("IDClusterPrezzi"))
        ' Only the default flag of the returned cluster is checked, not that it is the one
        ' inserted above.
        Assert.True(CBool(Ambiente.Esegui("SELECT FLDefault FROM ClusterPrezzi WHERE IDClusterPrezzi = @p0", Servizio.ClusterPrezzi_GetItemID()).Rows(0)(0)))
        Assert.Equal("IT60X", Unica(Servizio.ContiCorrente_ItemListC(Token, Nothing, Cod, Nothing), "ContoCorrente")("IBAN"))
        ' RepartiCassa codes are numbers, so the filter has no quotes.
        Assert.Equal("Bar", Unica(Servizio.RepartiCassa_ItemListC(Token, Nothing, $"Codice = 63{G}", Nothing), "RepartiCassa")("Descrizione"))
        Assert.Equal("Alta", Unica(Servizio.PrioritaOrdini_ItemListC(Token, Nothing, Cod, Nothing), "PrioritaOrdini")("Descrizione"))
        Assert.Equal("Rossi", Unica(Servizio.Agenti_ItemListC(Token, Nothing, Cod, Nothing), "Agente")("Descrizione"))

        Assert.Equal({IDPV, -1}, {Servizio.GetPuntoVendita(Token, P).ID, Servizio.GetPuntoVendita(Token, "T6Nessuno").ID})
        Assert.Equal("Negozio " & P, Servizio.GetPuntoVendita(Token, P).Descrizione)
        Assert.Equal("Italia", Assert.Single(Servizio.GetNazioni().Select($"Sigla = '{Sigla}'"))("Descrizione"))
        ' The uncompressed and compressed variants both take the type first, so under the same
        ' code type 6 finds "sei" and type 7 "sette".
        Assert.Equal("sei", Assert.Single(Servizio.InfoComuni_ItemList(6, Cod).Select())("Descrizione"))
        Assert.Equal("sette", Assert.Single(Righe(Servizio.InfoComuni_ItemListC(7, Cod)))("Descrizione"))
    End Sub

    <Fact>
    Public Sub Configurazione_DaIClientiFattGenerici()
        ' INSERT IGNORE keeps rows already there, so the expected IDs are read back instead of
        ' assuming 601 and 602.
        Ambiente.Esegui("INSERT IGNORE INTO Configurazione VALUES (1, 1, @p0), (2, 1, @p1)", "601", "602")
        Dim Valore As Func(Of Integer, Integer) = Function(t) CInt(Ambiente.Esegui("SELECT Valore FROM Configurazione WHERE TipoConf = @p0 AND ValoreConf = 1", t).Rows(0)(0))
        Assert.Equal(Valore(1), Servizio.DocVend_GetIDClienteFattGenerico())
        Assert.Equal(Valore(2), Servizio.DocVend_GetIDClienteFattECommGenerico())
    End Sub

    <Fact>
    Public Sub DTC_EseguiIlSQLDelChiamante()
        Dim P As String = "T6X" & G
        Dim IDPV As Integer = NuovoPV(P)
        ' DTC runs the caller's SQL and names the result "Negozi"; IDPV, given last, becomes the
        ' primary key, which Rows.Find needs.
        Dim Tabella As DataTable = Ambiente.Tabella(Servizio.DTC(Token, $"SELECT IDPV, Descrizione FROM PuntoVendita WHERE Codice = '{P}'", "Negozi", 0, "IDPV"))
        Assert.Equal("Negozi", Tabella.TableName)
        Assert.Equal("Negozio " & P, Tabella.Rows.Find(IDPV)("Descrizione"))
    End Sub

End Class
