Imports CronoWS
Imports Crono.Anag

''' <summary>Documenti: accesso e clienti di fatturazione.</summary>
Public Class DocumentiTests

    Private ReadOnly Servizio As Documenti
    Private ReadOnly Token As String

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test runs Ambiente.Prepara
    ''' and gets its own service and login token.
    ''' </summary>
    Public Sub New()
        Ambiente.Prepara()
        Servizio = New Documenti()
        Token = Servizio.Login("guest", "PASSWORD_PLACEHOLDER")
    End Sub

    Private Function NuovoCliente(Codice As String, RagioneSociale As String, PartitaIVA As String) As ClientiFatt.ClienteFatt
        Dim Item As ClientiFatt.ClienteFatt = Nothing
        ' Assigning Nothing to a structure gives its default value. Calling SetDefault right away
        ' therefore works only because ClienteFatt is a value type; with a class this line would
        ' throw.
        Item.SetDefault()
        Item.Codice = Codice
        Item.RagioneSociale = RagioneSociale
        Item.PartitaIVA = PartitaIVA
        Return Item
    End Function

    <Fact>
    Public Sub Login_DaUnTokenCheIServiziAccettano()
        Assert.NotNull(Token)
        Assert.NotNull(Servizio.ClientiFatt_ItemListC(Token, Nothing, Nothing, Nothing))
        Assert.Null(Servizio.Login("GUEST", "sbagliata"))
        Assert.Null(Servizio.ClientiFatt_ItemListC("inventato", Nothing, Nothing, Nothing))
        ' With an unknown token, Count reports -1 while GetPageCount reports 0, so callers cannot
        ' treat the two failure values alike.
        Assert.Equal({-1, 0}, {Servizio.ClientiFatt_Count("inventato", Nothing), Servizio.ClientiFatt_GetPageCount("inventato", 1, Nothing)})
        Assert.Empty(Servizio.ClientiFatt_GetItemIDs("inventato", Nothing, Nothing))
        ' An add with an unknown token fails (Esito False) even though the customer itself is well
        ' formed.
        Assert.False(Servizio.ClientiFatt_AddItem("inventato", NuovoCliente("T3X" & Ambiente.Giro, "Nessuno", "55555" & Ambiente.Giro), True).Esito)
        ' The token follows the "#|time|id" layout, with a time one minute in the past, and is
        ' encoded with a key that carries today's date. The service must reject it as expired, not
        ' as malformed.
        Dim Scaduto As String = Crono.Shared.Stringhe.Encode($"#|{Now.AddMinutes(-1):yyyyMMddHHmm}|{Ambiente.StringID}", $"KEY_PLACEHOLDER@{Now:yyyyMMdd}!")
        Assert.Null(Servizio.ClientiFatt_ItemListC(Scaduto, Nothing, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub ClientiFatt_AggiungeTrovaElencaAggiornaEElimina()
        Dim A As Documenti.ClientiFatt_AddItemResult = Servizio.ClientiFatt_AddItem(Token, NuovoCliente("T3A" & Ambiente.Giro, "Alfa Srl", "01234" & Ambiente.Giro), True)
        ' B has an empty code and the flag False. The asserts below show that the result still
        ' carries a non-empty Codice, so the code comes back from the service.
        Dim B As Documenti.ClientiFatt_AddItemResult = Servizio.ClientiFatt_AddItem(Token, NuovoCliente(String.Empty, "Beta Spa", "09876" & Ambiente.Giro), False)
        Assert.Equal(ClientiFatt_CheckItemResult.NoError, B.ClientiFatt_CheckItemResult)
        Assert.False(String.IsNullOrEmpty(B.Codice))

        Assert.Equal(A.ID, Servizio.ClientiFatt_GetItemID(Token, "T3A" & Ambiente.Giro))
        Assert.Equal(B.ID, Servizio.ClientiFatt_GetItemID(Token, B.Codice))
        ' GetItemID2 finds the customer by VAT number, here with an empty second argument.
        Assert.Equal(A.ID, Servizio.ClientiFatt_GetItemID2(Token, "01234" & Ambiente.Giro, String.Empty))

        Dim Filtro As String = $"IDClienteFatt IN ({A.ID}, {B.ID})"
        Assert.Equal("Alfa Srl", Servizio.ClientiFatt_ItemList(Token, Nothing, $"Codice = 'T3A{Ambiente.Giro}'", Nothing).Rows(0)("RagioneSociale"))
        Dim Elenco As DataTable = Ambiente.Tabella(Servizio.ClientiFatt_ItemListC(Token, {"IDClienteFatt", "RagioneSociale"}, Filtro, "RagioneSociale DESC"))
        Assert.Equal("ClienteFatturazione", Elenco.TableName)
        Assert.Equal({"Beta Spa", "Alfa Srl"}, Elenco.Rows.Cast(Of DataRow).Select(Function(r) r("RagioneSociale").ToString()))
        Assert.Equal(2, Servizio.ClientiFatt_Count(Token, Filtro))
        Assert.Equal({A.ID, B.ID}, Servizio.ClientiFatt_GetItemIDs(Token, Filtro, "IDClienteFatt"))
        ' Page 2 with one item per page holds only B, since the line above shows IDs sorting A
        ' before B.
        Assert.Equal({B.ID}, Servizio.ClientiFatt_GetPageIDs(Token, 2, 1, Filtro, "IDClienteFatt"))
        ' Two matching rows at one row per page give two pages.
        Assert.Equal(2, Servizio.ClientiFatt_GetPageCount(Token, 1, Filtro))

        Dim Item As ClientiFatt.ClienteFatt = Servizio.ClientiFatt_GetItem(Token, A.ID)
        Assert.Equal("01234" & Ambiente.Giro, Item.PartitaIVA)
        Item.RagioneSociale = "Alfa Due Srl"
        ' Re-adding a fetched item whose ID is set updates that row and returns the same ID
        ' instead of creating a new one.
        Assert.Equal(A.ID, Servizio.ClientiFatt_AddItem(Token, Item, True).ID)
        Assert.Equal("Alfa Due Srl", Servizio.ClientiFatt_GetItem(Token, A.ID).RagioneSociale)

        ' Reusing A's code makes the check fail, and the result's ID is -1, so no row was written.
        Dim Doppio As Documenti.ClientiFatt_AddItemResult = Servizio.ClientiFatt_AddItem(Token, NuovoCliente("T3A" & Ambiente.Giro, "Gamma", "11111" & Ambiente.Giro), True)
        Assert.NotEqual(ClientiFatt_CheckItemResult.NoError, Doppio.ClientiFatt_CheckItemResult)
        Assert.Equal(-1, Doppio.ID)

        ' After the delete, a lookup by B's code gives -1 and the filter counts only A.
        Servizio.ClientiFatt_DelItem(Token, B.ID)
        Assert.Equal(-1, Servizio.ClientiFatt_GetItemID(Token, B.Codice))
        Assert.Equal(1, Servizio.ClientiFatt_Count(Token, Filtro))
    End Sub

End Class
