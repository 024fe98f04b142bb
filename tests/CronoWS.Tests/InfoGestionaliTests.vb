Imports System.IO
Imports System.IO.Compression
Imports CronoWS
Imports Crono.Shared

''' <summary>InfoGestionali: controllo incassi, giacenze per punto vendita, cassetti elettronici, anagrafiche e DTC.</summary>
Public Class InfoGestionaliTests

    Private ReadOnly Servizio As New InfoGestionali()
    Private ReadOnly Token As String
    ''' <summary>
    ''' Every code these tests insert ends with G.
    ''' </summary>
    Private ReadOnly G As String = Ambiente.Giro

    Public Sub New()
        Ambiente.Prepara()
        ' The token is built locally rather than through a login. The StringID setting is decoded
        ' and re-encoded with a key that embeds today's date, the same key DTC uses for its SQL.
        Token = Stringhe.Encode(Stringhe.Decode(Global.CronoWS.My.MySettings.Default.StringID, "<STRING_ID_KEY>"), $"<TOKEN_KEY>@{Now:yyyyMMdd}!")
    End Sub

    ''' <summary>
    ''' Service payloads are GZip-compressed JSON text. This inflates them and deserializes the
    ''' result into a DataTable with Newtonsoft.Json.
    ''' </summary>
    Private Shared Function Json(Dati As Byte()) As DataTable
        Using Testo As New StreamReader(New GZipStream(New MemoryStream(Dati), CompressionMode.Decompress))
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(Testo.ReadToEnd())
        End Using
    End Function

    Private Shared Function NuovoPV(Codice As String) As Integer
        Return Ambiente.Inserisci("INSERT INTO PuntoVendita (Codice) VALUES (@p0)", Codice)
    End Function

    ''' <summary>Salva il controllo incassi di oggi di un punto vendita e cassa, con IVA al 7,7% e un circuito cashless.</summary>
    Private Sub Salva(IDPV As Integer, IDRegCassa As Integer, IDCC As Integer, Corrispettivo As Decimal, IVA As Decimal, CC As Decimal, Log As String)
        ' The column names drive the save: AIVA7.7 holds the VAT for the 7.7% rate, and CC
        ' followed by the circuit ID holds the cashless amount. Each column's type is taken from
        ' its value.
        Dim Nomi As String() = {"IDPV", "IDRegCassa", "Data", "Corrispettivo", "SaldoCassaIniziale", "VersamentiBanca", "UsciteCassa", "FLInfoVerificate", "LogModifiche", "Nota", "AIVA7.7", $"CC{IDCC}"}
        ' Nota is sent with spaces and read back trimmed. The starting cash balance is always 50.
        Dim Valori As Object() = {IDPV, IDRegCassa, Today, Corrispettivo, 50D, 0D, 0D, True, Log, " Nota ", IVA, CC}
        Dim Info As New DataTable("Info")
        For i As Integer = 0 To Nomi.Length - 1
            Info.Columns.Add(Nomi(i), Valori(i).GetType())
        Next
        Info.Rows.Add(Valori)
        Servizio.InfoControlloIncassi_Save(Token, Ambiente.Comprimi(Info))
    End Sub

    Private Function Incassi(IDPV As Integer, InfoAgg As InfoGestionali.InfoCtrlIncassi_InfoAggiuntive) As DataRow
        ' Single throws unless exactly one verified record exists for the point of sale.
        Return Ambiente.Tabella(Servizio.InfoControlloIncassi_ItemListC(Token, $"IDPV = {IDPV} AND FLInfoVerificate = 1", Nothing, InfoAgg)).Rows.Cast(Of DataRow).Single()
    End Function

    ''' <summary>
    ''' Returns the new point of sale's ID and hands back the register and circuit IDs through
    ''' ByRef. It also inserts the 7.7% VAT rate that the AIVA7.7 column refers to.
    ''' </summary>
    Private Function Cassa(Sigla As String, ByRef IDRegCassa As Integer, ByRef IDCC As Integer) As Integer
        Dim IDPV As Integer = NuovoPV(Sigla & G)
        IDRegCassa = Ambiente.Inserisci("INSERT INTO RegCassa (Codice, IDPV) VALUES ('1', @p0)", IDPV)
        IDCC = Ambiente.Inserisci("INSERT INTO CircuitoCashless (Codice, Descrizione) VALUES (@p0, 'Bancomat')", "T7" & G)
        Ambiente.Esegui("INSERT INTO AliquotaIVA (Codice, Aliquota) VALUES (@p0, 7.7)", "T7" & G)
        Return IDPV
    End Function

    <Fact>
    Public Sub InfoControlloIncassi_SalvaEElencaConIVACashlessEFatture()
        Dim IDRegCassa, IDCC As Integer
        Dim IDPV As Integer = Cassa("T7I", IDRegCassa, IDCC)
        Dim IDScontrino As Integer = Ambiente.Inserisci("INSERT INTO Scontrino (IDPV, IDRegCassa) VALUES (@p0, @p1)", IDPV, IDRegCassa)
        ' Two invoices, numbered 5 and 7, each with one 7.7% row of 10 taxable and 0.77 tax, both
        ' tied to the same receipt.
        For Each Numero As Integer In {5, 7}
            Dim IDDoc As Integer = Ambiente.Inserisci("INSERT INTO DocVendTestata (Numero, Data, CodTipo, IDPV) VALUES (@p0, @p1, 2, @p2)", Numero, Now, IDPV)
            Ambiente.Esegui("INSERT INTO DocVendRighe (IDDocVendTestata, NumRiga, AliquotaIVA, Imponibile, Imposta, IDScontrino) VALUES (@p0, 1, 7.7, 10, 0.77, @p1)", IDDoc, IDScontrino)
        Next
        Salva(IDPV, IDRegCassa, IDCC, 100D, 18D, 30D, String.Empty)

        Dim R As DataRow = Incassi(IDPV, InfoGestionali.InfoCtrlIncassi_InfoAggiuntive.Nessuno)
        ' With no extra info, the cashless total equals the single circuit's 30.
        Assert.Equal({100D, 50D, 18D, 30D, 30D}, {"Corrispettivo", "SaldoCassaIniziale", "AIVA7.7", $"CC{IDCC}", "TotaleCricuitiCashless"}.Select(Function(c) CDec(R(c))))
        Assert.Equal({IDRegCassa, Today, True, "Nota"}, {R("IDRegCassa"), R("Data"), R("FLInfoVerificate"), R("Nota")})
        ' The invoice VAT column appears only when extra info is requested.
        Assert.False(R.Table.Columns.Contains("FAIVA7.7"))

        R = Incassi(IDPV, InfoGestionali.InfoCtrlIncassi_InfoAggiuntive.RiepilogoIVAFattScontrino)
        ' FAIVA7.7 adds both invoices' taxable and tax amounts, 2 * (10 + 0.77) = 21.54, and the
        ' invoice numbers span 5 to 7.
        Assert.Equal({21.54D, 5D, 7D}, {"FAIVA7.7", "NumFattMin", "NumFattMax"}.Select(Function(c) CDec(R(c))))
    End Sub

    <Fact>
    Public Sub InfoControlloIncassi_SecondoSalvataggioAnnotaLeModifiche()
        Dim IDRegCassa, IDCC As Integer
        Dim IDPV As Integer = Cassa("T7L", IDRegCassa, IDCC)
        Salva(IDPV, IDRegCassa, IDCC, 100D, 18D, 30D, "Apertura")
        ' The log after the first save is passed back, so the second save appends to it.
        Dim Log As String = Incassi(IDPV, 0)("LogModifiche").ToString()
        Salva(IDPV, IDRegCassa, IDCC, 120D, 20D, 35D, Log)
        Dim Righe As String() = Incassi(IDPV, 0)("LogModifiche").ToString().Split({vbNewLine}, StringSplitOptions.None)
        ' Each entry is compared after its first " - " separator; lines without one, such as
        ' Apertura, are kept whole. The first save logs corrispettivo and VAT changing from 0,00,
        ' and the second logs all three changed values.
        Assert.Equal({"Apertura", "Corrispettivo 0,00 -> 100,00", "IVA 7,7% 0,00 -> 18,00", "Corrispettivo 100,00 -> 120,00", "IVA 7,7% 18,00 -> 20,00", "Bancomat 30,00 -> 35,00"},
                     Righe.Select(Function(r) If(r.Contains(" - "), r.Substring(r.IndexOf(" - ") + 3), r)))
    End Sub

    ''' <summary>Tre articoli con giacenza in due punti vendita (A e B in PV1, B e C in PV2) e uno senza.</summary>
    Private Function Giacenze(Sigla As String, ByRef Articoli As Integer()) As Collection(Of Integer)
        Dim PV As New Collection(Of Integer) From {NuovoPV(Sigla & "1" & G), NuovoPV(Sigla & "2" & G)}
        Articoli = {"A", "B", "C", "D"}.Select(Function(d) Ambiente.Inserisci("INSERT INTO Articolo (Codice, Descrizione) VALUES (@p0, @p1)", $"{Sigla}{G}{d}", d)).ToArray()
        ' Each tuple is article index, point of sale index, quantity and measured quantity. This
        ' gives A 5 and B 2 in PV1, B 0/3 and C 4 in PV2, and D 0 in PV1.
        For Each Giacenza As Integer() In {({0, 0, 5, 0}), ({1, 0, 2, 0}), ({1, 1, 0, 3}), ({2, 1, 4, 0}), ({3, 0, 0, 0})}
            ' The insert lists no columns, so it relies on the table's column order.
            Ambiente.Esegui("INSERT INTO Articolo_PuntoVendita VALUES (@p0, @p1, @p2, @p3)", Articoli(Giacenza(0)), PV(Giacenza(1)), Giacenza(2), Giacenza(3))
        Next
        Return PV
    End Function

    <Fact>
    Public Sub ArticoliGiacenze_ContaElencaPerPuntoVenditaEImpostaPreferito()
        Dim Art As Integer() = Nothing
        Dim PV As Collection(Of Integer) = Giacenze("T7G", Art)
        Dim Filtro As String = $"Codice LIKE 'T7G{G}%'"
        ' Three stocked articles at 2 per page give 2 pages; D, with no stock, is not counted.
        Assert.Equal(2, Servizio.ArticoliGiacenze_GetPageCount(Token, 2, PV, Filtro))

        ' Page 1 of size 2, sorted by description descending, gives C then B. The per-PV columns
        ' are numbered by position in the PV collection.
        Dim Pagina As DataTable = Json(Servizio.ArticoliGiacenze_ItemListC(Token, PV, Filtro, "Descrizione DESC", 1, 2))
        Assert.Equal({Art(2), Art(1)}, Pagina.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDArt"))))
        ' C has PV1 0/0 and PV2 4/0; B has PV1 2/0 and PV2 0/3.
        Assert.Equal({0D, 0D, 4D, 0D, 2D, 0D, 0D, 3D}, Pagina.Rows.Cast(Of DataRow).SelectMany(
                     Function(r) {"QtaGiacenzaPV1", "QtaMisuraGiacenzaPV1", "QtaGiacenzaPV2", "QtaMisuraGiacenzaPV2"}.Select(Function(c) CDec(r(c)))))
        ' With only the second point of sale, only its articles B and C are listed and no PV2
        ' columns exist.
        Pagina = Json(Servizio.ArticoliGiacenze_ItemListC(Token, New Collection(Of Integer) From {PV(1)}, Filtro, Nothing, 1, 5))
        Assert.Equal({"B", "C"}, Pagina.Rows.Cast(Of DataRow).Select(Function(r) r("Descrizione").ToString()))
        Assert.False(Pagina.Columns.Contains("QtaGiacenzaPV2"))
        ' D has no stock, so only A survives the filter.
        Pagina = Json(Servizio.ArticoliGiacenze_ItemListC(Token, PV, $"Codice = 'T7G{G}D' OR Codice = 'T7G{G}A'", Nothing, 1, 5))
        Assert.Equal({"A"}, Pagina.Rows.Cast(Of DataRow).Select(Function(r) r("Descrizione").ToString()))

        Servizio.ArticoliGiacenze_SetArtPreferito(Token, Art(1), True)
        ' Only B's flag is set; A stays False.
        Assert.Equal({False, True}, Ambiente.Esegui("SELECT FLArtGiacPV_Preferito FROM Articolo WHERE IDArt IN (@p0, @p1) ORDER BY IDArt", Art(0), Art(1)).Rows.Cast(Of DataRow).Select(Function(r) CBool(r(0))))
    End Sub

    <Fact>
    Public Sub ArticoliGiacenze_GetPageCount_ArrotondaPerEccesso()
        Dim PV As Collection(Of Integer) = Giacenze("T7P", Nothing)
        Dim Filtro As String = $"Codice LIKE 'T7P{G}%'"
        ' Three stocked articles give ceil(3 / n) pages: 3, 2, 1 and 1 for page sizes 1 to 4.
        Assert.Equal({3, 2, 1, 1}, {1, 2, 3, 4}.Select(Function(n) Servizio.ArticoliGiacenze_GetPageCount(Token, n, PV, Filtro)))
        ' A filter matching only D, which has no stock, gives zero pages.
        Assert.Equal(0, Servizio.ArticoliGiacenze_GetPageCount(Token, 2, PV, Filtro & " AND Descrizione = 'D'"))
    End Sub

    <Fact>
    Public Sub EDrawers_ElencaCassettiTransazioniECodici()
        Dim IDPV As Integer = NuovoPV("T7E" & G)
        ' The drawer codes are 3, 1 and 3, so two drawers share a code.
        Dim IDs As Integer() = {3, 1, 3}.Select(Function(c) Ambiente.Inserisci("INSERT INTO EDrawer (Codice, Descrizione, IDPV) VALUES (@p0, 'Cassetto', @p1)", c, IDPV)).ToArray()
        Ambiente.Esegui("INSERT INTO EDrawerTransaction (IDEDrawer, IDPV, Data, Importo) VALUES (@p0, @p1, @p2, 12.5)", IDs(1), IDPV, Today)
        Dim Filtro As String = $"IDPV = {IDPV}"

        ' Sorting by code and then by ID puts the code-1 drawer first, followed by the two code-3
        ' drawers in insertion order.
        Assert.Equal({IDs(1), IDs(0), IDs(2)}, Json(Servizio.EDrawers_ItemListC(Token, {"IDEDrawer", "Codice"}, Filtro, "Codice, IDEDrawer")).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDEDrawer"))))
        Dim Trans As DataRow = Json(Servizio.EDrawerTrans_ItemListC(Token, Nothing, Filtro, Nothing)).Rows.Cast(Of DataRow).Single()
        ' JSON numbers are compared through CDec, whatever type the deserializer chose for them.
        Assert.Equal({CDec(IDs(1)), 12.5D}, {CDec(Trans("IDEDrawer")), CDec(Trans("Importo"))})
        ' These calls return the codes 3, 1, 3 as {1, 3}. Ordered by descending code, the second
        ' call returns the single value 3.
        Assert.Equal({1, 3}, Servizio.EDrawers_GetItemCodes(Token, Filtro, Nothing, {"Codice"}, 0, True))
        Assert.Equal({3}, Servizio.EDrawers_GetItemCodes(Token, Filtro, "Codice DESC", Nothing, 1, False))
    End Sub

    <Fact>
    Public Sub Anagrafiche_ElencanoLeProprieVoci()
        Dim Elenchi As New Dictionary(Of String, Func(Of String, String(), String, String, Byte())) From {
            {"AliquotaIVA", AddressOf Servizio.AliquoteIVA_ItemListC}, {"CircuitoCashless", AddressOf Servizio.CircuitiCashless_ItemListC},
            {"PuntoVendita", AddressOf Servizio.PuntiVendita_ItemListC}, {"Produttore", AddressOf Servizio.Produttori_ItemListC},
            {"GruppoArticoli", AddressOf Servizio.GruppiArticoli_ItemListC}, {"Fornitore", AddressOf Servizio.Fornitori_ItemListC},
            {"RepartiCassa", AddressOf Servizio.RepartiCassa_ItemListC}, {"Categoria", AddressOf Servizio.Categorie_ItemListC},
            {"Classe", AddressOf Servizio.Classi_ItemListC}, {"SottoClasse", AddressOf Servizio.SottoClassi_ItemListC}}
        Dim ID As New Dictionary(Of String, Integer)
        For Each E In Elenchi
            ' RepartiCassa gets the code "7" plus G; every other table uses "T7" plus G.
            Dim Codice As String = If(E.Key = "RepartiCassa", "7", "T7") & G
            ' Uses the INSERT ... SET form. AliquotaIVA also needs a rate, so 7.7 is added for it.
            ID(E.Key) = Ambiente.Inserisci($"INSERT INTO {E.Key} SET Codice = @p0, Descrizione = @p1{If(E.Key = "AliquotaIVA", ", Aliquota = 7.7", "")}", Codice, E.Key)
            Dim Elenco As DataTable = Ambiente.Tabella(E.Value(Token, {"Codice", "Descrizione"}, $"Codice = '{Codice}'", "Codice"))
            ' Each list names its DataTable after the source table.
            Assert.Equal(E.Key, Elenco.TableName)
            Assert.Equal(E.Key, Elenco.Rows.Cast(Of DataRow).Single()("Descrizione"))
            ' An unrelated encoded string used as the token makes each list return Nothing.
            Assert.Null(E.Value(Stringhe.Encode("T7", "x"), Nothing, Nothing, Nothing))
        Next

        Assert.Equal({"T7" & G}, Servizio.PuntiVendita_GetItemCodes(Token, $"IDPV = {ID("PuntoVendita")}", Nothing, 0))
        Assert.Equal({ID("PuntoVendita")}, Servizio.PuntiVendita_GetItemIDs(Token, $"Codice = 'T7{G}'", Nothing, 0))
        ' A category tied to the new cash department must appear when listing by that department.
        Dim IDCat As Integer = Ambiente.Inserisci("INSERT INTO Categoria (Codice, IDRepartoCassa) VALUES ('T7R', @p0)", ID("RepartiCassa"))
        Dim Categorie As DataTable = Ambiente.Tabella(Servizio.Categorie_IDRepCassa_ItemListC(Token, ID("RepartiCassa"), {"IDCategoria"}, Nothing))
        Assert.Equal("Categoria", Categorie.TableName)
        Assert.Equal(IDCat, CInt(Categorie.Rows.Cast(Of DataRow).Single()(0)))
    End Sub

    <Fact>
    Public Sub DTC_EsegueLaSQLCodificataColToken()
        Dim ID As Integer = Ambiente.Inserisci("INSERT INTO Fornitore (Codice, Descrizione) VALUES (@p0, 'Fornitore DTC')", "T7D" & G)
        ' The SQL is encoded with the same dated key as the token.
        Dim SQL As String = Stringhe.Encode($"SELECT IDFornitore, Descrizione FROM Fornitore WHERE Codice = 'T7D{G}'", $"<TOKEN_KEY>@{Now:yyyyMMdd}!")
        Dim R As DataRow = Json(Servizio.DTC(Token, SQL, "Fornitore", 0, "IDFornitore")).Rows.Cast(Of DataRow).Single()
        ' Values are compared as text, since the JSON round-trip may change their types.
        Assert.Equal({ID.ToString(), "Fornitore DTC"}, {R(0).ToString(), R(1).ToString()})
    End Sub

End Class
