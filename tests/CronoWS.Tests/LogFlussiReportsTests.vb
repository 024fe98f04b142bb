Imports CronoWS
Imports Crono.Shared
Imports Flussi = Crono.Settings.LogFlussi

''' <summary>LogFlussi (accesso, punti vendita, log dei flussi) e Reports (token, ordinati dei clienti, fidelity).</summary>
Public Class LogFlussiReportsTests

    ''' <summary>
    ''' Suffix appended to every code and user name this test inserts, and removed again by Righe,
    ''' so the expected strings stay fixed.
    ''' </summary>
    Private ReadOnly G As String = Ambiente.Giro
    ''' <summary>Lo StringID come Reports lo decodifica.</summary>
    Private ReadOnly SID As String
    Private ReadOnly Chiave As String = $"System@{Now:yyyyMMdd}!"
    Private ReadOnly Documenti As Documenti
    ''' <summary>Il token di Documenti, da cui arrivano ordini e scontrini.</summary>
    Private ReadOnly Accesso As String

    ''' <summary>
    ''' Runs Ambiente.Prepara before any service is created, then logs into Documenti once so that
    ''' Ordine and Scontrino can add headers through the service with Accesso.
    ''' </summary>
    Public Sub New()
        Ambiente.Prepara()
        SID = Stringhe.Decode(Global.CronoWS.My.MySettings.Default.StringID, "TOKEN_KEY_PLACEHOLDER")
        Documenti = New Documenti()
        Accesso = Documenti.Login("guest", "PASSWORD_PLACEHOLDER")
    End Sub

    Private Function Nuovo(SQL As String, Codice As String, ParamArray Altri As Object()) As Integer
        Return Ambiente.Inserisci(SQL, New Object() {$"T8{Codice}{G}"}.Concat(Altri).ToArray())
    End Function

    ''' <summary>
    ''' Uses the same "T8{Codice}{G}" form as Ordine's CodPV and the Codici arrays, so reports can
    ''' match the point of sale by code.
    ''' </summary>
    Private Function PV(Codice As String) As Integer
        Return Nuovo("INSERT INTO PuntoVendita (Codice) VALUES (@p0)", Codice)
    End Function

    ''' <summary>Un documento di una riga, la testata mandata come la manda un client.</summary>
    Private Sub Ordine(Tipo As DocVendTestata_Tipo, Stato As Integer, CodPV As String, IDCliente As Integer, Consegna As Date, IDArt As Integer, Quantita As Integer)
        Dim Item As Crono.Doc.DocVendTestate.DocVendTestata = Nothing
        Item.SetDefault()
        Item.CodTipo = Tipo : Item.CodStato = Stato : Item.CodPV = $"T8{CodPV}{G}" : Item.IDClienteFatt = IDCliente : Item.Data = Today : Item.DataConsegna = Consegna
        ' The header goes through the service, and only its returned ID links the single row;
        ' Quantita is written to both Quantita and QtaMisura.
        Dim ID As Long = Documenti.DocVendTestate_AddItem(Accesso, Item, False, False, False, False).ID
        Ambiente.Esegui("INSERT INTO DocVendRighe (IDDocVendTestata, NumRiga, IDArt, Quantita, QtaMisura) VALUES (@p0, 1, @p1, @p2, @p2)", ID, IDArt, Quantita)
    End Sub

    ''' <summary>Le righe come testo, le colonne unite da '|', senza il suffisso del giro.</summary>
    Private Function Righe(Dati As DataTable, ParamArray Colonne As String()) As String()
        ' Replace runs on the joined row, so "T8A" plus the suffix becomes "T8A" in any column.
        Return Dati.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", Colonne.Select(Function(c) r(c).ToString())).Replace(G, "")).ToArray()
    End Function

    ''' <summary>
    ''' The fidelity reports return gzip-compressed JSON; this inflates it and turns it back into a
    ''' DataTable.
    ''' </summary>
    Private Shared Function Json(Dati As Byte()) As DataTable
        Using Testo As New IO.StreamReader(New IO.Compression.GZipStream(New IO.MemoryStream(Dati), IO.Compression.CompressionMode.Decompress))
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(Testo.ReadToEnd())
        End Using
    End Function

    <Fact>
    Public Sub LogFlussi_LoginGetIDPVEAddLog_UnLogPerPuntoVenditaTipoEGiorno()
        Dim Servizio As New LogFlussi()
        Ambiente.Inserisci("INSERT INTO Utente (UserName, Password) VALUES (@p0, @p1)", "t8" & G, "Segreta8")
        Dim Token As String = Servizio.Login("t8" & G, "Segreta8")
        ' The third '|' field of the decoded token is the expiry in yyyyMMddHHmm; the minute
        ' granularity is why the range allows two minutes below twelve hours.
        Dim Scadenza As Date = Date.ParseExact(Stringhe.Decode(Token, "TOKEN_KEY_PLACEHOLDER").Split("|"c)(2), "yyyyMMddHHmm", Nothing)
        Assert.InRange(Scadenza, Now.AddHours(12).AddMinutes(-2), Now.AddHours(12))
        ' Login is case-sensitive on the password and returns an empty string on failure.
        Assert.Equal(String.Empty, Servizio.Login("t8" & G, "segreta8"))

        Dim IDPV As Integer = PV("L")
        Assert.Equal(IDPV, Servizio.GetIDPV($"T8L{G}", Token))
        ' One token with an unknown user and a future expiry, and one with the real user but
        ' expired a minute ago; GetIDPV returns -1 for both.
        Dim Inventato As String = Stringhe.Encode($"t8x{G}|Segreta8|{Now.AddHours(1):yyyyMMddHHmm}", "TOKEN_KEY_PLACEHOLDER")
        Dim Scaduto As String = Stringhe.Encode($"t8{G}|Segreta8|{Now.AddMinutes(-1):yyyyMMddHHmm}", "TOKEN_KEY_PLACEHOLDER")
        Assert.Equal(-1, Servizio.GetIDPV($"T8L{G}", Inventato))
        Assert.Equal(-1, Servizio.GetIDPV($"T8L{G}", Scaduto))

        ' Two Gapos logs today at 8:00 and 20:00, one Gapos and one Cards log yesterday; the three
        ' expected rows show today's two logs collapse into one per point of sale, type and day.
        ' Cards sorts as 1 and Gapos as 3.
        Dim Log As New Flussi.LogFlusso With {.IDPV = IDPV, .CodTipo = Flussi.Tipo.Gapos, .Data = Today.AddHours(8)}
        Assert.True(Servizio.AddLog(Log, Token))
        Log.Data = Today.AddHours(20)
        Assert.True(Servizio.AddLog(Log, Token))
        Log.Data = Today.AddDays(-1)
        Assert.True(Servizio.AddLog(Log, Token))
        Log.CodTipo = Flussi.Tipo.Cards
        Assert.True(Servizio.AddLog(Log, Token))
        ' A rejected token makes AddLog return False and write nothing, so the listing still has
        ' three rows.
        Assert.False(Servizio.AddLog(Log, Inventato))
        Dim Elenco = Function() Righe(Ambiente.Esegui("SELECT CodTipo, DATEDIFF(Data, CURDATE()) AS Giorno FROM LogFlusso WHERE IDPV = @p0 ORDER BY CodTipo, Data", IDPV), "CodTipo", "Giorno")
        Assert.Equal({"1|-1", "3|-1", "3|0"}, Elenco())

        ' A negated type still returns True, and it removes today's Gapos row, whatever the hour
        ' given.
        Log.CodTipo = -Flussi.Tipo.Gapos
        Log.Data = Today.AddHours(12)
        Assert.True(Servizio.AddLog(Log, Token))
        Assert.Equal({"1|-1", "3|-1"}, Elenco())
    End Sub

    <Fact>
    Public Sub Reports_CheckToken_AccettaStringIDETokenConScadenza()
        Dim Servizio As New Reports()
        ' Only the token matters here: a non-null result means it was accepted, and Nothing means
        ' it was rejected.
        Dim Prova = Function(Token As String) Servizio.Magazzino_ArticoliOrdinati(Token, "-1", "20260101", "20260131")
        Assert.NotNull(Prova(Stringhe.Encode(SID, Chiave)))
        ' A "#|expiry|StringID" token is accepted only while the expiry is in the future and the
        ' last field equals SID.
        Assert.NotNull(Prova(Stringhe.Encode($"#|{Now.AddMinutes(5):yyyyMMddHHmm}|{SID}", Chiave)))
        Assert.Null(Prova(Stringhe.Encode($"#|{Now.AddMinutes(-1):yyyyMMddHHmm}|{SID}", Chiave)))
        Assert.Null(Prova(Stringhe.Encode($"#|{Now.AddMinutes(5):yyyyMMddHHmm}|altro", Chiave)))
        Assert.Null(Prova(Stringhe.Encode(SID, "System@19000101!")))
        Assert.Null(Prova("inventato"))
    End Sub

    <Fact>
    Public Sub Reports_Magazzino_QuantitaOrdinatePerArticoloPuntoVenditaClienteERepartoNelPeriodo()
        Dim Servizio As New Reports()
        Dim Token As String = Stringhe.Encode(SID, Chiave)
        ' Each created ID is unused; the reports are filtered by code.
        PV("A") : PV("B")
        Dim Rossi As Integer = Nuovo("INSERT INTO ClienteFatturazione (Codice, RagioneSociale) VALUES (@p0, 'Rossi')", "C1")
        Dim Bianchi As Integer = Nuovo("INSERT INTO ClienteFatturazione (Codice, RagioneSociale) VALUES (@p0, 'Bianchi')", "C2")
        Dim R1 As Integer = Nuovo("INSERT INTO RepartoProd (Codice, Descrizione) VALUES (@p0, 'Forno')", "R1")
        Dim R2 As Integer = Nuovo("INSERT INTO RepartoProd (Codice, Descrizione) VALUES (@p0, 'Pasticceria')", "R2")
        Dim Pane As Integer = Nuovo("INSERT INTO Articolo (Codice, Descrizione, IDRepartoProd) VALUES (@p0, 'Pane', @p1)", "X", R1)
        Dim Torta As Integer = Nuovo("INSERT INTO Articolo (Codice, Descrizione, IDRepartoProd) VALUES (@p0, 'Torta', @p1)", "Y", R2)
        ' Only client orders dated 1 to 15 March count. The 18:00 order on the 15th is included,
        ' so the end date covers the whole day. The orders on the 16th and 28 February, and the
        ' DDT, are left out.
        Ordine(DocVendTestata_Tipo.OrdineCliente, 0, "A", Rossi, #2026-03-01 07:00#, Pane, 2)
        Ordine(DocVendTestata_Tipo.OrdineCliente, 0, "A", Rossi, #2026-03-10#, Torta, 1)
        Ordine(DocVendTestata_Tipo.OrdineCliente, 0, "A", Bianchi, #2026-03-12#, Pane, 3)
        Ordine(DocVendTestata_Tipo.OrdineCliente, 1, "B", Rossi, #2026-03-15 18:00#, Pane, 5)
        Ordine(DocVendTestata_Tipo.OrdineCliente, 0, "A", Rossi, #2026-03-16#, Pane, 7)
        Ordine(DocVendTestata_Tipo.OrdineCliente, 0, "A", Rossi, #2026-02-28 23:00#, Pane, 13)
        Ordine(DocVendTestata_Tipo.DDTVendita, 0, "A", Rossi, #2026-03-10#, Pane, 11)
        Dim Codici As String() = {$"T8A{G}", $"T8B{G}"}

        ' Pane: 2 + 3 + 5 = 10. The state-1 order at B is counted, because this report takes no
        ' state filter.
        Assert.Equal({"Forno|Pane|10", "Pasticceria|Torta|1"},
                     Righe(Ambiente.Tabella(Servizio.Magazzino_ArticoliOrdinati(Token, $"{R1},{R2}", "20260301", "20260315")), "DescrRepartoProd", "Descrizione", "Quantita"))
        ' States "0,1" keep B's order, so the rows are A Pane 2 + 3 = 5, A Torta 1 and B Pane 5.
        Assert.Equal({"T8A|Pane|5", "T8A|Torta|1", "T8B|Pane|5"},
                     Righe(Ambiente.Tabella(Servizio.Magazzino_ArticoliOrdinatiPV(Token, Codici, "20260301", "20260315", "0,1")), "CodPV", "Descrizione", "Quantita"))
        ' State "0" drops B. Rows are ordered by point of sale, then by customer name, so C2 comes
        ' before C1.
        Assert.Equal({"T8A|Bianchi|Pane|3", "T8A|Rossi|Pane|2", "T8A|Rossi|Torta|1"},
                     Righe(Ambiente.Tabella(Servizio.Magazzino_ArticoliOrdinatiPVCliente(Token, Codici, "20260301", "20260315", "0")), "CodPV", "RagioneSociale", "Descrizione", "Quantita"))
        ' Reparto R1 alone excludes Torta, and the empty state list applies no filter, so B's
        ' state-1 order is included.
        Assert.Equal({"T8A|Forno|Bianchi|Pane|3", "T8A|Forno|Rossi|Pane|2", "T8B|Forno|Rossi|Pane|5"},
                     Righe(Ambiente.Tabella(Servizio.Magazzino_ArticoliOrdinatiPVRepProdCliente(Token, Codici, R1.ToString(), "20260301", "20260315", "")), "CodPV", "DescrRepartoProd", "RagioneSociale", "Descrizione", "Quantita"))
    End Sub

    <Fact>
    Public Sub Reports_Fidelity_EstrattoContoCrescitaFlessioneEClientiAttiviConDatiCifrati()
        Dim Servizio As New Reports()
        Dim Token As String = Stringhe.Encode(SID, Chiave)
        ' The encoded passphrase lets the reports decrypt fields that were encrypted in SQL with
        ' the same plain phrase.
        Dim Frase As String = Stringhe.Encode("Frase8", "TOKEN_KEY_PLACEHOLDER")
        PV("F") : PV("E")
        Dim Raccolta As Integer = Nuovo("INSERT INTO RaccoltaFid (Codice, Descrizione) VALUES (@p0, 'Premi')", "")
        Dim Tessera = Function(Codice As String, Cognome As String)
                          ' Surname, name and email are encrypted with AES_ENCRYPT under the
                          ' phrase; the holder is inserted without the suffix.
                          Dim Titolare As Integer = Ambiente.Inserisci("INSERT INTO ClienteFid (Cognome, Nome, Email) VALUES (AES_ENCRYPT(@p0, @p1), AES_ENCRYPT('Anna', @p1), AES_ENCRYPT('a@b.it', @p1))", Cognome, "Frase8")
                          Return Nuovo("INSERT INTO TesseraFid (Codice, IDClienteFid) VALUES (@p0, @p1)", Codice, Titolare)
                      End Function
        Dim Verdi As Integer = Tessera("T1", "Verdi"), Neri As Integer = Tessera("T2", "Neri")
        ' Each receipt gets three detail rows: the total and its points in state 1 for the
        ' collection, 9 more points for the collection whose state is Stato, and 20 points in
        ' state 1 outside any collection (-1).
        Dim Scontrino = Sub(IDTessera As Integer, CodPV As String, Inizio As Date, Totale As Integer, Punti As Integer, Stato As Integer)
                            Dim Item As Crono.Doc.Scontrini.Scontrino = Nothing
                            Item.SetDefault()
                            Item.CodPV = $"T8{CodPV}{G}" : Item.Inizio = Inizio : Item.Totale = Totale : Item.IDTesseraFid = IDTessera
                            Dim ID As Long = Documenti.Scontrini_AddItem(Accesso, Item)
                            Ambiente.Esegui("INSERT INTO ScontrinoDettaglio (IDScontrino, NumRiga, CodTipo, CodStato, Importo, Punti, IDRaccoltaFid) VALUES (@p0, 1, 1, 1, @p1, @p2, @p3), (@p0, 2, 1, @p4, 1, 9, @p3), (@p0, 3, 1, 1, 1, 20, -1)",
                                            ID, Totale, Punti, Raccolta, Stato)
                        End Sub
        Scontrino(Verdi, "F", #2026-01-10 10:00#, 40, 4, 1)
        Scontrino(Verdi, "F", #2026-02-10 11:00#, 60, 6, 0)
        Scontrino(Verdi, "E", #2026-02-11#, 500, 50, 0)
        Scontrino(Neri, "F", #2026-01-31 19:00#, 100, 10, 0)
        Scontrino(Neri, "F", #2026-02-20#, 30, 3, 0)

        ' For T1: 4 + 9 = 13, because the first receipt's second row has state 1; then 6 alone,
        ' since state 0 drops the 9; then 50 from point of sale E. Running totals are 13, 19, 69,
        ' and the -1 rows are never counted.
        Assert.Equal({"T8T1|Verdi|13|13", "T8T1|Verdi|6|19", "T8T1|Verdi|50|69"},
                     Righe(Json(Servizio.Fidelity_EstrattoContoTesseraRaccolta(Token, Frase, $"T8T1{G}", Raccolta)), "CodTessera", "Cognome", "Punti", "PuntiProgressivi"))
        Dim Codici As String() = {$"T8F{G}"}
        ' Point of sale F only. T2 spends 100 on 31 January at 19:00 and 30 in February, so the
        ' change is -70. T1 spends 40 and 60, change +20, and E's 500 is left out. The amounts
        ' match the receipt totals.
        Assert.Equal({"Neri|100|30|-70", "Verdi|40|60|20"},
                     Righe(Json(Servizio.Fidelity_ClientiCrescitaFlessione(Token, Frase, Codici, #2026-01-01#, #2026-01-31#, #2026-02-01#, #2026-02-28#)), "Cognome", "Spesa1", "Spesa2", "Variazione"))
        ' Spend must fall within 100 and 129.99. T1's 40 + 60 = 100 over 2 receipts is kept, so
        ' the lower bound is inclusive; T2's 130 is over the upper bound.
        Assert.Equal({"Verdi|Anna|a@b.it|2|100"},
                     Righe(Json(Servizio.Fidelity_ClientiAttiviPeriodo(Token, Frase, Codici, #2026-01-01#, #2026-02-28#, 100D, 129.99D)), "Cognome", "Nome", "Email", "NumScontrini", "Spesa"))
        ' With another phrase the row still comes back, but the surname does not decrypt to the
        ' stored value.
        Dim Altra As DataTable = Json(Servizio.Fidelity_ClientiAttiviPeriodo(Token, Stringhe.Encode("Altra", "TOKEN_KEY_PLACEHOLDER"), Codici, #2026-01-01#, #2026-02-28#, 100D, 129.99D))
        Assert.NotEqual("Verdi", Altra.Rows(0)("Cognome").ToString())
    End Sub

End Class
