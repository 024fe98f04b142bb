' Stand-in for the maker's Crono.Base library: the enumerations that src/ and the stand-in use.
Namespace Base.Enumerati

    Public Enum Lingua
        Italiano = 0
    End Enum

    Public Enum ClientiFatt_CheckItemResult
        NoError = 0
        ErrorCassa
        CodiceMancante
        CodiceDuplicato
        PartitaIVADuplicata
        RagioneSocialeMancante
    End Enum

    Public Enum ClienteFatt_FatturaPA_Tipo
        Nessuno = 0
        PubblicaAmministrazione
        Azienda
        Privato
    End Enum

    Public Enum ClienteFatt_FatturaPA_EsigibilitaIVA
        Immediata = 0
        Differita
        SplitPayment
    End Enum

    Public Enum ClienteFatt_TipoStampaDDT
        ConPrezzi = 0
        SenzaPrezzi
    End Enum

    Public Enum DocVendTestata_CheckItemResult
        NoError = 0
        PuntoVenditaNonValido
        ClienteNonValido
        NumeroMancante
        NumeroDuplicato
        DestinazioneMancante
    End Enum

    Public Enum DocVendTestata_CheckInfoFatturaPAResult
        NoError = 0
        CodiceDestinatarioMancante
    End Enum

    Public Enum DocVendTestata_Tipo
        DDTVendita = 1
        FatturaImmediata
        FatturaAccompagnatoria
        FatturaDifferita
        NotaCredito
        ResoMerce
        Preventivo
        OrdineCliente
    End Enum

    Public Enum DocVendTestata_Stato
        Nuovo = 0
        EvasoParzialmente
        Evaso
    End Enum

    Public Enum DocVendRiga_Tipo
        Articolo = 0
        Descrizione
        Cassa
    End Enum

    Public Enum DocTrasfMerciTestate_CheckItemResult
        NoError = 0
        PuntoVenditaSorgNonValido
        PuntoVenditaDestNonValido
        PuntiVenditaUguali
    End Enum

    Public Enum DocTrasfMerciRighe_Tipo
        Articolo = 0
        Descrizione
    End Enum

    Public Enum ScontrinoDettaglio_Tipo
        Vendita = 1
        Succursale
        Corrispettivo
        Sconto
        ScontoRipartito
        RepartoCarrello
    End Enum

    Public Enum ScontrinoDettaglio_Stato
        Annullato = 0
        Valido = 1
    End Enum

    Public Enum ScontrinoDettaglio_TipoInput
        Tastiera = 0
        Scanner
    End Enum

    Public Enum ScontrinoDettaglio_TipoPrezzo
        Listino = 0
        Manuale
    End Enum

    Public Enum OffertaDettaglio_Tipo
        Nessuna = 0
        Sconto
    End Enum

End Namespace
