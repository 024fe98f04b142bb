Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json
Imports Crono.Shared.Log
Imports Crono.Base.Enumerati

''' <summary>
''' Exposes sales-office data over SOAP: billing customers and their delivery addresses, payment
''' schemes, sales and goods-transfer documents with their rows and VAT summaries, till receipts,
''' and read-only master data such as articles, price clusters, bank accounts and cash departments.
''' A client first calls Login with the guest credentials and gets an encoded, time-limited token.
''' Methods that take a Token run CheckToken first; on success they open a short-lived Crono
''' business object on My.Settings.DBParams inside a Using block and forward the call, otherwise
''' they skip the database work and return a fallback value. Methods whose names end in C send
''' tables as SevenZipCompress byte arrays, and the row-import methods unpack uploads the same way.
''' A document is saved header first, which clears any previous rows and VAT summaries, then its
''' rows, after which the VAT summary is rebuilt.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://vendor.example/Service/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class Documenti
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Identifier decoded from the StringID setting when the service instance is built. Login puts
    ''' it in the last segment of each token, CheckToken compares that segment against it, and a
    ''' token that decodes to exactly this text is accepted with no expiry.
    ''' </summary>
    Private ReadOnly _StringID As String = Crono.Shared.Stringhe.Decode(My.Settings.StringID, "STRING_KEY_PLACEHOLDER")
    ''' <summary>
    ''' Encoding key for tokens, built from a fixed text plus today's date as yyyyMMdd, so the key
    ''' changes at midnight. Login encodes with it, and CheckToken decodes with it and with the same
    ''' pattern built for yesterday.
    ''' </summary>
    Private ReadOnly _EncodeString As String = String.Format("KEY_PLACEHOLDER@{0:yyyyMMdd}!", Now.Date)

#Region "Login"

    ''' <summary>
    ''' Issues a token only for the GUEST user with the fixed password checked below. Any other
    ''' pair, or an empty value, returns Nothing rather than raising a SOAP fault.
    ''' </summary>
    <WebMethod()>
    Public Function Login(UserName As String, Password As String) As String
        If String.IsNullOrEmpty(UserName) OrElse String.IsNullOrEmpty(Password) Then
            Return Nothing
        ElseIf (Not UserName.ToUpper().Equals("GUEST")) OrElse (Not Password.Equals("PASSWORD_PLACEHOLDER")) Then
            Return Nothing
        End If

        ' Expiry is 30 minutes ahead but stored at minute precision. A token issued at 14:05:40
        ' has expiry 14:35:40, is written as ...1435 and so stops working at 14:35:00, a little
        ' under 30 minutes later.
        Dim Scadenza As Date = Now.AddMinutes(30)
        ' The plain token has three pipe-separated parts: a "#" marker, the expiry as
        ' yyyyMMddHHmm, and _StringID. CheckToken splits on "|" and needs exactly these three
        ' parts.
        Dim Token As String = String.Format("#|{0:yyyyMMddHHmm}|{1}", Scadenza, _StringID)
        ' The token is encoded with today's key, which is why CheckToken also has to try
        ' yesterday's key for tokens issued shortly before midnight.
        Dim Esito As String = Crono.Shared.Stringhe.Encode(Token, _EncodeString)

        Return Esito
    End Function

    ''' <summary>
    ''' Accepts a token in one of two forms: an encoded "#|expiry|id" whose expiry is still in the
    ''' future and whose id equals _StringID, or a value that decodes straight to _StringID with no
    ''' expiry at all. Any exception while decoding or parsing makes it return False. Every
    ''' rejection is logged in the Finally block, including the exception path.
    ''' </summary>
    Private Function CheckToken(Token As String) As Boolean
        WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, String.Format("CheckToken {0}.", Token))

        Try
            ' Both decodes run before any test. An exception from either one jumps to the Catch,
            ' and the token is rejected even if the other key would have decoded it.
            Dim Valore As String = Crono.Shared.Stringhe.Decode(Token, _EncodeString)
            Dim ValoreIeri As String = Crono.Shared.Stringhe.Decode(Token, String.Format("KEY_PLACEHOLDER@{0:yyyyMMdd}!", Now.Date.AddDays(-1)))
            ' Yesterday's decode is used only when today's result is neither a "#" token nor the
            ' bare identifier and yesterday's result starts with "#". For example, a token issued
            ' at 23:50 and checked at 00:10 decodes correctly only with the previous day's key.
            If Not Valore.StartsWith("#") AndAlso Not _StringID.Equals(Valore) AndAlso ValoreIeri.StartsWith("#") Then Valore = ValoreIeri
            If Valore.StartsWith("#") Then
                Dim ValoreList As String() = Valore.Split("|"c)
                ' Exactly three parts are required. An identifier that contains "|" would give
                ' more parts and always fail here.
                If ValoreList.Length = 3 Then
                    Dim Validita As DateTime
                    ' The parse uses the invariant culture and the exact pattern Login writes, so
                    ' server culture settings cannot change how the expiry is read.
                    If DateTime.TryParseExact(ValoreList(1), "yyyyMMddHHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, Validita) Then
                        ' The comparison is strict, so a token is already rejected during its
                        ' expiry minute. See the 14:35 example in Login.
                        If Now < Validita Then
                            If ValoreList(2).Equals(_StringID) Then
                                Return True
                            End If
                        End If
                    End If
                End If
                ' A value that starts with "#" but fails any test is rejected here and never
                ' reaches the bare-identifier comparison below.
                Return False
            End If

            ' The no-expiry form: the decoded text must equal _StringID exactly.
            Return _StringID.Equals(Valore)
        Catch ex As Exception
            WriteLog(LevelType.ErrOperazThread, LoggerType.LogFile, "Errore Check Token.")
            WriteLog(LevelType.ErrOperazThread, LoggerType.LogFileEx, ex:=ex)
            Return False
        Finally
            ' Inside Finally, CheckToken is the function's implicit return variable, which each
            ' Return statement sets. Because of that, this test sees False from both the Return
            ' False paths and the Catch.
            If Not CheckToken Then
                WriteLog(LevelType.ErrOperazThread, LoggerType.LogFile, String.Format("Token {0} non valido.", Token))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Takes no token and touches no database, so it only shows that the service answers requests.
    ''' </summary>
    <WebMethod()>
    Public Function IsAlive() As Boolean
        Return True
    End Function

#End Region

#Region "ClientiFatt"

    ''' <summary>
    ''' With a valid token this returns the table that ItemList builds under the name
    ''' ClienteFatturazione. With an invalid token it returns Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function ClientiFatt_ItemList(Token As String, Fields As String(), Filter As String, Sort As String) As DataTable
        Dim Tabella As DataTable = Nothing

        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, "ClienteFatturazione")
            End Using
        End If

        Return Tabella
    End Function

    <WebMethod()>
    Public Function ClientiFatt_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        ' Same query as ClientiFatt_ItemList, but the table name is set afterwards and the table
        ' is sent compressed. When the token check fails, the compressor receives Nothing.
        Dim Tabella As DataTable = Nothing

        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                ' The name is set explicitly because ItemList was given Nothing for it. This keeps
                ' the compressed table under the same name as the uncompressed variant.
                Tabella.TableName = "ClienteFatturazione"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function ClientiFatt_Count(Token As String, Filter As String) As Integer
        ' -1 marks an invalid token and cannot be confused with a real count of zero.
        If Not CheckToken(Token) Then Return -1
        Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
            Return Anags.Count(Filter)
        End Using
    End Function

    <WebMethod()>
    Public Function ClientiFatt_GetItemID(Token As String, Codice As String) As Integer
        ' -1 is returned for an invalid token. When the token is valid the result is whatever
        ' GetItemID gives for the customer code.
        If Not CheckToken(Token) Then Return -1
        Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
            Return Anags.GetItemID(Codice)
        End Using
    End Function

    <WebMethod()>
    Public Function ClientiFatt_GetItemID2(Token As String, PartitaIVA As String, CodiceFiscale As String) As Integer
        ' Looks up the customer by VAT number together with fiscal code. Returns -1 for an invalid
        ' token.
        If Not CheckToken(Token) Then Return -1
        Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
            Return Anags.GetItemID(PartitaIVA, CodiceFiscale)
        End Using
    End Function

    <WebMethod()>
    Public Function ClientiFatt_GetItemIDs(Token As String, Filter As String, Sort As String) As Collection(Of Integer)
        ' An invalid token yields an empty collection, which the caller cannot tell apart from a
        ' filter that matched nothing. The 0 passed to GetItemIDs is forwarded as written.
        If Not CheckToken(Token) Then Return New Collection(Of Integer)
        Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
            Return Anags.GetItemIDs(Filter, Sort, 0)
        End Using
    End Function

    <WebMethod()>
    Public Function ClientiFatt_GetPageIDs(Token As String, PageNumber As Integer, MaxPageRows As Integer, Filter As String, Sort As String) As Collection(Of Integer)
        ' Returns the IDs on page PageNumber, with MaxPageRows IDs per page, for the filter and
        ' sort given. An invalid token yields an empty collection.
        If Not CheckToken(Token) Then Return New Collection(Of Integer)
        Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
            Return Anags.GetPageIDs(PageNumber, MaxPageRows, Filter, Sort)
        End Using
    End Function

    <WebMethod()>
    Public Function ClientiFatt_GetPageCount(Token As String, MaxPageRows As Integer, Filter As String) As Integer
        ' An invalid token reports 0 pages, the same answer as an empty result.
        If Not CheckToken(Token) Then Return 0
        Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
            Return Anags.GetPageCount(MaxPageRows, Filter)
        End Using
    End Function

    <WebMethod()>
    Public Function ClientiFatt_GetItem(Token As String, IDClienteFatt As Integer) As Crono.Anag.ClientiFatt.ClienteFatt
        Dim Item As Crono.Anag.ClientiFatt.ClienteFatt = Nothing
        ' On an invalid token the item's own SetDefault fills it, so the caller gets default
        ' values rather than an error.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
                Item = Anags.GetItem(IDClienteFatt)
            End Using
        Else
            Item.SetDefault()
        End If

        Return Item
    End Function

    ''' <summary>
    ''' Result of ClientiFatt_AddItem. ID and Codice echo the item after the save, the check result
    ''' gives the validation outcome, and Esito reports only whether the token was valid, not
    ''' whether anything was written.
    ''' </summary>
    Public Structure ClientiFatt_AddItemResult
        Public ID As Integer
        Public Codice As String
        Public ClientiFatt_CheckItemResult As ClientiFatt_CheckItemResult
        Public Esito As Boolean
    End Structure

    <WebMethod()>
    Public Function ClientiFatt_AddItem(Token As String, Item As Crono.Anag.ClientiFatt.ClienteFatt, CodRequired As Boolean) As ClientiFatt_AddItemResult
        Dim CheckResult As ClientiFatt_CheckItemResult
        Dim TokenValido As Boolean = CheckToken(Token)
        If TokenValido Then
            Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
                CheckResult = Anags.CheckItem(Item, CodRequired, True)
                If CheckResult = ClientiFatt_CheckItemResult.NoError Then
                    ' Only the exact value -1 marks a new customer; any other ID, even another
                    ' negative one, goes to UpdItem. ClienteFattDest_AddItem uses a different
                    ' rule.
                    If Item.ID.Equals(-1) Then
                        Anags.AddItem(Item)
                        If Not CodRequired Then
                            ' When the caller did not have to supply a code, the generated code is
                            ' read back by ID after the insert so the result can return it.
                            Item.Codice = Anags.GetItemCode(Item.ID)
                        End If
                    Else
                        Anags.UpdItem(Item)
                    End If
                End If
            End Using
        End If

        Return New ClientiFatt_AddItemResult With {.ID = Item.ID, .Codice = Item.Codice, .ClientiFatt_CheckItemResult = CheckResult, .Esito = TokenValido}
    End Function

    <WebMethod()>
    Public Function ClienteFatt_CheckItem(Token As String, Item As Crono.Anag.ClientiFatt.ClienteFatt, CodRequired As Boolean) As ClientiFatt_CheckItemResult
        Dim CheckResult As ClientiFatt_CheckItemResult
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
                CheckResult = Anags.CheckItem(Item, CodRequired, True)
            End Using
        Else
            ' An invalid token is reported through the ErrorCassa value, because this method has
            ' no separate validity flag.
            CheckResult = ClientiFatt_CheckItemResult.ErrorCassa
        End If
        Return CheckResult
    End Function

    <WebMethod()>
    Public Sub ClientiFatt_DelItem(Token As String, IDClienteFatt As Integer)
        ' The record is loaded first because DelItem takes the whole item, not just its ID.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
                Dim Item As Crono.Anag.ClientiFatt.ClienteFatt = Anags.GetItem(IDClienteFatt)
                Anags.DelItem(Item)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Function ClientiFatt_FatturaPA_QRCode_GetInfo(Token As String, QRCodeContent As String) As Integer
        ' Forwards the QR code text to FatturaPA_QRCode.GetInfo. On an invalid token, Return
        ' Nothing in an Integer function gives 0.
        If CheckToken(Token) Then
            Dim QRCodeUtil As Crono.Doc.FatturaPA_QRCode = New Crono.Doc.FatturaPA_QRCode(My.Settings.DBParams)
            Return QRCodeUtil.GetInfo(QRCodeContent)
        End If

        Return Nothing
    End Function

    <WebMethod()>
    Public Sub ClientiFatt_SaveInfoFatturaPA(Token As String, IDClienteFatt As Integer,
                                             CodTipo As ClienteFatt_FatturaPA_Tipo, SiglaNazione As String,
                                             Codice As String, IndirizzoPEC As String,
                                             EsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA)
        ' Read-modify-write: the customer is loaded, only its FatturaPA fields are replaced, and
        ' the whole record is saved with UpdItem.
        If CheckToken(Token) Then
            Using ClientiFatt As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
                Using Nazioni As Crono.Anag.Nazioni = New Crono.Anag.Nazioni(My.Settings.DBParams, Lingua.Italiano, True)
                    Dim Item As Crono.Anag.ClientiFatt.ClienteFatt = ClientiFatt.GetItem(IDClienteFatt)
                    Item.FatturaPA_CodTipo = CodTipo
                    ' An empty or null country abbreviation is stored as -1. Otherwise the country
                    ' ID comes from an Italian-language Nazioni lookup.
                    Item.FatturaPA_IDNazione = If(String.IsNullOrEmpty(SiglaNazione), -1, Nazioni.GetItemID(SiglaNazione))
                    Item.FatturaPA_Codice = Codice
                    ' A null PEC address becomes an empty string before trimming, so Trim never
                    ' runs on Nothing.
                    Item.FatturaPA_IndirizzoPEC = If(IndirizzoPEC, String.Empty).Trim()
                    Item.FatturaPA_EsigibilitaIVA = EsigibilitaIVA
                    ClientiFatt.UpdItem(Item)
                End Using
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Function ClientiFatt_GetCodTipoStampaDDT(IDClienteFatt As Integer) As ClienteFatt_TipoStampaDDT
        ' Needs no token; the lookup runs for any caller.
        Using ClientiFatt As Crono.Anag.ClientiFatt = New Crono.Anag.ClientiFatt(My.Settings.DBParams)
            Return ClientiFatt.GetCodTipoStampaDDT(IDClienteFatt)
        End Using
    End Function

#End Region

#Region "CLienteFatt_Destinazioni"

    <WebMethod()>
    Public Function ClienteFattDest_GetItem(Token As String, IDClienteFattDest As Integer) As Crono.Anag.ClienteFattDestinazioni.ClienteFattDestinazione
        Dim Item As Crono.Anag.ClienteFattDestinazioni.ClienteFattDestinazione = Nothing
        ' Same pattern as ClientiFatt_GetItem: an invalid token returns the item's SetDefault
        ' values.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClienteFattDestinazioni = New Crono.Anag.ClienteFattDestinazioni(My.Settings.DBParams)
                Item = Anags.GetItem(IDClienteFattDest)
            End Using
        Else
            Item.SetDefault()
        End If

        Return Item
    End Function

    ''' <summary>
    ''' Result of ClienteFattDest_AddItem. Esito reflects only the token check.
    ''' </summary>
    Public Structure ClienteFattDest_AddItemResult
        Public ID As Integer
        Public Codice As String
        Public Esito As Boolean
    End Structure

    <WebMethod()>
    Public Function ClienteFattDest_AddItem(Token As String, Item As Crono.Anag.ClienteFattDestinazioni.ClienteFattDestinazione) As ClienteFattDest_AddItemResult
        Dim TokenValido As Boolean = CheckToken(Token)
        If TokenValido Then
            Using Anags As Crono.Anag.ClienteFattDestinazioni = New Crono.Anag.ClienteFattDestinazioni(My.Settings.DBParams)
                If Item.ID < 0 Then
                    Anags.AddItem(Item)
                Else
                    Anags.UpdItem(Item)
                End If
            End Using
        End If

        Return New ClienteFattDest_AddItemResult With {.ID = Item.ID, .Codice = Item.Codice, .Esito = TokenValido}
    End Function

    <WebMethod()>
    Public Sub ClienteFattDest_DelItem(Token As String, IDClienteFattDest As Integer)
        Dim Item As Crono.Anag.ClienteFattDestinazioni.ClienteFattDestinazione = Nothing

        ' Loads the delivery address by ID and passes the loaded item to DelItem.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClienteFattDestinazioni = New Crono.Anag.ClienteFattDestinazioni(My.Settings.DBParams)
                Item = Anags.GetItem(IDClienteFattDest)
                Anags.DelItem(Item)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Function ClienteFattDest_ItemList(Token As String, Fields As String(), Filter As String, Sort As String) As DataTable
        Dim Tabella As DataTable = Nothing

        ' The table name is set after ItemList because the name argument is passed as Nothing.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClienteFattDestinazioni = New Crono.Anag.ClienteFattDestinazioni(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "ClienteFatturazione_Destinazioni"
            End Using
        End If

        Return Tabella
    End Function

    <WebMethod()>
    Public Function ClienteFattDest_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Compressed form of ClienteFattDest_ItemList. When the token check fails, the compressor
        ' receives Nothing.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClienteFattDestinazioni = New Crono.Anag.ClienteFattDestinazioni(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "ClienteFatturazione_Destinazioni"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "ClienteFattSchemiPagamento"

    <WebMethod()>
    Public Function ClienteFattSchemiPagamento_ItemList(Token As String, Fields As String(), Filter As String, Sort As String) As DataTable
        Dim Tabella As DataTable = Nothing

        ' Returns payment schemes as a table named ClienteFatturazione_SchemaPagamento, or Nothing
        ' on an invalid token.
        If CheckToken(Token) Then
            Using Anags As Crono.Contabilita.ClienteFattSchemiPag = New Crono.Contabilita.ClienteFattSchemiPag(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "ClienteFatturazione_SchemaPagamento"
            End Using
        End If

        Return Tabella
    End Function

    <WebMethod()>
    Public Function ClienteFattSchemiPagamento_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Compressed form of the payment-scheme list, built the same way.
        If CheckToken(Token) Then
            Using Anags As Crono.Contabilita.ClienteFattSchemiPag = New Crono.Contabilita.ClienteFattSchemiPag(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "ClienteFatturazione_SchemaPagamento"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function ClienteFattSchemiPagamento_GetDefaultItemID(Token As String) As Integer
        ' -1 stands for an invalid token. When the token is valid the value comes from the
        ' parameterless GetItemID, which DocVendTestate_AddItem also uses to fill a missing
        ' payment scheme.
        Dim IDDef As Integer = -1

        If CheckToken(Token) Then
            Using Anags As Crono.Contabilita.ClienteFattSchemiPag = New Crono.Contabilita.ClienteFattSchemiPag(My.Settings.DBParams)
                IDDef = Anags.GetItemID()
            End Using
        End If

        Return IDDef
    End Function

#End Region

#Region "DocVendTestate"

    <WebMethod()>
    Public Function DocVendTestate_GetPageCount(Token As String, MaxPageRows As Integer, Filter As String) As Integer
        ' 0 pages on an invalid token.
        If Not CheckToken(Token) Then Return 0
        Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
            Return Anags.GetPageCount(MaxPageRows, Filter)
        End Using
    End Function

    <WebMethod()>
    Public Function DocVendTestate_GetItemIDs(Token As String, Filter As String, Sort As String) As Collection(Of Long)
        ' Document IDs are Long here, unlike the Integer IDs used for customers. An invalid token
        ' gives an empty collection.
        If Not CheckToken(Token) Then Return New Collection(Of Long)
        Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
            Return Anags.GetItemIDs(Filter, Sort)
        End Using
    End Function

    <WebMethod()>
    Public Function DocVendTestate_GetPageIDs(Token As String, PageNumber As Integer, MaxPageRows As Integer, Filter As String, Sort As String) As Collection(Of Long)
        ' Returns one page of document-header IDs for the filter and sort given.
        If Not CheckToken(Token) Then Return New Collection(Of Long)
        Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
            Return Anags.GetPageIDs(PageNumber, MaxPageRows, Filter, Sort)
        End Using
    End Function

    <WebMethod()>
    Public Function DocVendTestate_Count(Token As String, Filter As String) As Integer
        ' -1 stays as the result when the token is invalid, so it is distinct from a real count of
        ' zero.
        Dim Count As Integer = -1
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Count = Anags.Count(Filter)
            End Using
        End If
        Return Count
    End Function

    <WebMethod()>
    Public Function DocVendTestate_GetItem(Token As String, IDDocVendTestata As Long) As Crono.Doc.DocVendTestate.DocVendTestata
        Dim Item As Crono.Doc.DocVendTestate.DocVendTestata = Nothing

        ' Header fields are loaded with Italian as the language.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Item = Anags.GetItem(IDDocVendTestata, Lingua.Italiano)
            End Using
        Else
            Item.SetDefault()
        End If

        Return Item
    End Function

    <WebMethod()>
    Public Function DocVendTestate_GetItemTemplate(Token As String, IDDocVendTestata As Long) As Crono.Doc.DocVendTestate.DocVendTestata
        Dim Item As Crono.Doc.DocVendTestate.DocVendTestata = Nothing

        ' Returns what GetItemTemplate builds from the given document, or SetDefault values on an
        ' invalid token.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Item = Anags.GetItemTemplate(IDDocVendTestata)
            End Using
        Else
            Item.SetDefault()
        End If

        Return Item
    End Function

    <WebMethod()>
    Public Function DocVendTestate_ItemList(Token As String, Fields As String(), Filter As String, Sort As String) As DataTable
        Dim Tabella As DataTable = Nothing

        ' Returns the header list with Italian texts, named DocVendTestata.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Lingua.Italiano, "DocVendTestata")
            End Using
        End If

        Return Tabella
    End Function

    <WebMethod()>
    Public Function DocVendTestate_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Compressed form of the header list.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Lingua.Italiano, "DocVendTestata")
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    ''' <summary>
    ''' Saves a header so that a repeated upload does not create a duplicate. A new item that
    ''' carries a WSID is first matched to an existing document with that WSID. Then the item is
    ''' inserted, or it replaces the existing header after that document's rows and VAT summaries
    ''' are cleared. Item is ByRef so the caller sees the ID and Numero taken over from the stored
    ''' record.
    ''' </summary>
    Private Sub DocVendTestate_AddItem(ByRef Item As Crono.Doc.DocVendTestate.DocVendTestata)
        Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
            ' A client that resends a document with the same WSID but ID -1, for example after a
            ' timeout, is matched here to the document created the first time.
            If Item.ID = -1 AndAlso (Not String.IsNullOrEmpty(Item.WSID)) Then
                Item.ID = DocVendTestate.GetItemID(Item.WSID)
                If Not Item.ID = -1 Then
                    ' Number and timestamp are copied from the stored record so UpdItem receives
                    ' the values already saved, not the client's placeholders.
                    Item.Numero = DocVendTestate.GetNumero(Item.ID)
                    Item.TimeStamp = DocVendTestate.GetItemTimeStamp(Item.ID)
                End If
            End If

            ' Still -1 means no document has this WSID yet, so a fresh header is inserted.
            If Item.ID = -1 Then
                Call DocVendTestate.AddItem(Item)
            Else
                Using DocVendRighe As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
                    ' Existing rows and VAT summaries are removed before the header update. The
                    ' client must then resend the rows, for example through DocVendRighe_AddItems,
                    ' which rebuilds the summary.
                    Call DocVendRighe.ClearAllRows(Item.ID)
                End Using

                Using DocVendRiepiloghiIVA As Crono.Doc.DocVendRiepiloghiIVA = New Crono.Doc.DocVendRiepiloghiIVA(My.Settings.DBParams)
                    Call DocVendRiepiloghiIVA.ClearAllRows(Item.ID)
                End Using

                Call DocVendTestate.UpdItem(Item)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Result of DocVendTestate_AddItem. ID and Numero come from the saved item, the two check
    ''' results say which validation stopped the save, and Esito reports only token validity.
    ''' </summary>
    Public Structure DocVendTestate_AddItemResult
        Public ID As Long
        Public Numero As Long
        Public DocVendTestate_CheckItemResult As DocVendTestata_CheckItemResult
        Public DocVendTestate_CheckInfoFatturaPAResult As DocVendTestata_CheckInfoFatturaPAResult
        Public Esito As Boolean
    End Structure

    <WebMethod()>
    Public Function DocVendTestate_AddItem(Token As String, Item As Crono.Doc.DocVendTestate.DocVendTestata, NumDocRequired As Boolean,
                                           HasDestinazioniMerce As Boolean, ByPassCheckItem As Boolean, ByPassCheckInfoTrasmFatturaPA As Boolean) As DocVendTestate_AddItemResult
        Dim esito As DocVendTestata_CheckItemResult
        Dim esitoTrasmFatturaPA As DocVendTestata_CheckInfoFatturaPAResult
        WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, "DocVendTestate_AddItem.")
        Dim TokenValido As Boolean = CheckToken(Token)
        If TokenValido Then
            WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, String.Format("Testata: {0}", JsonConvert.SerializeObject(Item)))

            Using PuntiVendita As Crono.Anag.PuntiVendita = New Crono.Anag.PuntiVendita(My.Settings.DBParams)
                ' Both point-of-sale IDs are always looked up again from their codes, so any
                ' incoming IDPV or IDPVRitiro is overwritten.
                Item.IDPV = PuntiVendita.GetItemID(Item.CodPV)
                Item.IDPVRitiro = PuntiVendita.GetItemID(Item.CodPVRitiro)

                Dim Suffisso As String
                ' Each listed document type reads its own suffix setting from the point of sale.
                ' Other types, such as FatturaImmediata, fall to Case Else and get an empty
                ' suffix.
                Select Case Item.CodTipo
                    Case DocVendTestata_Tipo.DDTVendita
                        Suffisso = PuntiVendita.GetSuffissoDDT(Item.IDPV)
                    Case DocVendTestata_Tipo.FatturaAccompagnatoria
                        Suffisso = PuntiVendita.GetSuffissoFattAcc(Item.IDPV)
                    Case DocVendTestata_Tipo.FatturaDifferita
                        Suffisso = PuntiVendita.GetSuffissoFattDiff(Item.IDPV)
                    Case DocVendTestata_Tipo.NotaCredito
                        Suffisso = PuntiVendita.GetSuffissoNotaCredito(Item.IDPV)
                    Case DocVendTestata_Tipo.ResoMerce
                        Suffisso = PuntiVendita.GetSuffissoResoMerce(Item.IDPV)
                    Case DocVendTestata_Tipo.Preventivo
                        Suffisso = PuntiVendita.GetSuffissoPreventivo(Item.IDPV)
                    Case Else
                        Suffisso = String.Empty
                End Select

                ' An empty configured suffix leaves the client's Suffisso unchanged rather than
                ' blanking it.
                If Not String.IsNullOrEmpty(Suffisso) Then
                    Item.Suffisso = Suffisso
                End If
            End Using

            ' -1 means no payment scheme was chosen; the default scheme ID takes its place.
            If Item.IDSchemaPagClienteFatt.Equals(-1) Then
                Using Anags As Crono.Contabilita.ClienteFattSchemiPag = New Crono.Contabilita.ClienteFattSchemiPag(My.Settings.DBParams)
                    Item.IDSchemaPagClienteFatt = Anags.GetItemID()
                End Using
            End If

            Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                ' ByPassCheckItem turns the result into NoError without validating. The two -1
                ' arguments are forwarded to CheckItem unchanged.
                esito = If(ByPassCheckItem, DocVendTestata_CheckItemResult.NoError, DocVendTestate.CheckItem(Item, NumDocRequired, HasDestinazioniMerce, -1, -1))
                WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, String.Format("CheckItemResult {0}", esito))
                If esito = DocVendTestata_CheckItemResult.NoError Then
                    ' Only these four invoice-like types need the FatturaPA transmission check.
                    ' Every other type is saved as soon as CheckItem passes, and its FatturaPA
                    ' result stays at the enum zero value.
                    Select Case Item.CodTipo
                        Case DocVendTestata_Tipo.FatturaImmediata,
                             DocVendTestata_Tipo.FatturaAccompagnatoria,
                             DocVendTestata_Tipo.FatturaDifferita,
                             DocVendTestata_Tipo.NotaCredito
                            esitoTrasmFatturaPA = If(ByPassCheckInfoTrasmFatturaPA, DocVendTestata_CheckInfoFatturaPAResult.NoError, DocVendTestate.CheckInfoTrasmFatturaPA(Item, Nothing))
                            WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, String.Format("CheckInfoFatturaPAResult {0}", esitoTrasmFatturaPA))
                            If esitoTrasmFatturaPA = DocVendTestata_CheckInfoFatturaPAResult.NoError Then
                                Call DocVendTestate_AddItem(Item)
                            End If
                        Case Else
                            Call DocVendTestate_AddItem(Item)
                    End Select
                End If
            End Using
        End If

        ' Item.ID and Item.Numero reflect the private save, because that method took Item ByRef.
        ' If a check failed, they are the values the client sent.
        Return New DocVendTestate_AddItemResult With {.ID = Item.ID, .Numero = Item.Numero, .DocVendTestate_CheckItemResult = esito,
               .DocVendTestate_CheckInfoFatturaPAResult = esitoTrasmFatturaPA, .Esito = TokenValido}
    End Function

    <WebMethod()>
    Public Sub DocVendTestate_DelItem(Token As String, IDDocVendTestata As Long)
        ' The header is loaded with Italian texts and then passed whole to DelItem.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Dim Item As Crono.Doc.DocVendTestate.DocVendTestata = Anags.GetItem(IDDocVendTestata, Lingua.Italiano)
                Anags.DelItem(Item)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Function DocVendTestate_CheckDocRif(Token As String, IDDocVendTestataRif As Long) As Boolean
        ' An invalid token answers False, the same as a failed CheckDocRif.
        If CheckToken(Token) Then
            Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Return DocVendTestate.CheckDocRif(IDDocVendTestataRif)
            End Using
        Else
            Return False
        End If
    End Function

    <WebMethod()>
    Public Sub DocVendTestate_CheckDocRifConsistence(Token As String, IDsDocVendRif As Collection(Of Long))
        ' Forwards the referenced document IDs to CheckDocRifConsistence. Nothing is returned to
        ' the caller.
        If CheckToken(Token) Then
            Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                DocVendTestate.CheckDocRifConsistence(IDsDocVendRif)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Sub DocVendTestate_FatturaPA_ImpostaDaTrasmettere(Token As String, IDDocVendTestata As Long)
        ' Forwards the header ID to FatturaPA_ImpostaDaTrasmettere once the token is valid.
        If CheckToken(Token) Then
            Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                DocVendTestate.FatturaPA_ImpostaDaTrasmettere(IDDocVendTestata)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Sub DocVendTestate_SaveInfoPagamento(Token As String, ByRef PagamentoClienteFatt As Crono.Contabilita.ClienteFattPagamenti.ClienteFattPagamento, IDDocVendTestata As Long)
        ' Records a payment, then links it to each open instalment of the document.
        ' PagamentoClienteFatt is ByRef, and its ID after Pagamenti.AddItem is what every link row
        ' references, so the payment has to be added before the loop.
        If CheckToken(Token) Then
            Using Pagamenti As Crono.Contabilita.ClienteFattPagamenti = New Crono.Contabilita.ClienteFattPagamenti(My.Settings.DBParams),
                PagamentiScadenze As Crono.Contabilita.ClienteFattPagamentoScadenze = New Crono.Contabilita.ClienteFattPagamentoScadenze(My.Settings.DBParams),
                ClientiFattScadenzePags As Crono.Contabilita.ClientiFattScadenzePag = New Crono.Contabilita.ClientiFattScadenzePag(My.Settings.DBParams)
                Call Pagamenti.AddItem(PagamentoClienteFatt)

                Dim ScadenzaPagamentoClienteFatt As Crono.Contabilita.ClienteFattPagamentoScadenze.ClienteFattPagamentoScadenza = Nothing

                ' The filter selects the document's instalments whose FLDocRifat is 0. For
                ' document 123 it reads "IDDoc = 123 AND FLDocRifat = 0".
                Dim Filter As String = String.Format("{0} = {1} AND {2} = 0", "IDDoc", IDDocVendTestata, "FLDocRifat")
                Dim Sort As String = Nothing
                Dim FieldNames() As String = {"IDScadenzaPagClienteFatt", "Importo"}
                For Each Row As DataRow In ClientiFattScadenzePags.ItemList(FieldNames, Filter, Sort, Nothing, Nothing).Rows
                    ' One structure is reused for every row, so SetDefault clears the previous
                    ' row's values before new ones are set.
                    ScadenzaPagamentoClienteFatt.SetDefault()
                    ScadenzaPagamentoClienteFatt.IDPagamentoClienteFatt = PagamentoClienteFatt.ID
                    ScadenzaPagamentoClienteFatt.Importo = CType(Row.Item("Importo"), Decimal)
                    ' Instalments with a zero amount get no link row.
                    If Not ScadenzaPagamentoClienteFatt.Importo = 0 Then
                        ScadenzaPagamentoClienteFatt.IDScadenzaPagClienteFatt = CType(Row.Item("IDScadenzaPagClienteFatt"), Long)
                        Call PagamentiScadenze.AddItem(ScadenzaPagamentoClienteFatt)
                    End If
                Next
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Sub DocVendTestate_SaveInfoFatturaPA(Token As String, IDDocVendTestata As Long,
                                                CodTipo As ClienteFatt_FatturaPA_Tipo, SiglaNazione As String,
                                                Codice As String, IndirizzoPEC As String,
                                                EsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA)
        ' Same read-modify-write as ClientiFatt_SaveInfoFatturaPA, applied to the customer
        ' FatturaPA fields stored on the document header instead of on the customer record.
        If CheckToken(Token) Then
            Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Using Nazioni As Crono.Anag.Nazioni = New Crono.Anag.Nazioni(My.Settings.DBParams, Lingua.Italiano, True)
                    Dim Item As Crono.Doc.DocVendTestate.DocVendTestata = DocVendTestate.GetItem(IDDocVendTestata, Lingua.Italiano)
                    Item.Cliente_FatturaPA_CodTipo = CodTipo
                    ' An empty abbreviation is stored as -1. Otherwise the country is resolved
                    ' through Nazioni in Italian.
                    Item.Cliente_FatturaPA_IDNazione = If(String.IsNullOrEmpty(SiglaNazione), -1, Nazioni.GetItemID(SiglaNazione))
                    Item.Cliente_FatturaPA_Codice = Codice
                    Item.Cliente_FatturaPA_IndirizzoPEC = If(IndirizzoPEC, String.Empty).Trim()
                    Item.Cliente_FatturaPA_CodEsigibilitaIVA = EsigibilitaIVA
                    DocVendTestate.UpdItem(Item)
                End Using
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Sub DocVendTestate_SetItemStato(Token As String, IDDocVendTestate As Long(), CodStato As DocVendTestata_Stato)
        ' Sets one status on all the given header IDs in a single call.
        If CheckToken(Token) Then
            Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                DocVendTestate.SetItemStato(IDDocVendTestate, CodStato)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Function DocVendTestate_GetItemStato(Token As String, IDDocVendTestate As Long) As DocVendTestata_Stato
        ' Nuovo is also the answer for an invalid token, so the caller cannot tell that case from
        ' a new document.
        Dim CodStato As DocVendTestata_Stato = DocVendTestata_Stato.Nuovo
        If CheckToken(Token) Then
            Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                CodStato = DocVendTestate.GetItemStato(IDDocVendTestate)
            End Using
        End If
        Return CodStato
    End Function

    <WebMethod()>
    Public Function DocVendTestate_GetWSID(Token As String, CodPV As String, IDClienteFatt As Integer) As String
        Dim WSID As String = Nothing
        If CheckToken(Token) Then
            Using PuntiVendita As Crono.Anag.PuntiVendita = New Crono.Anag.PuntiVendita(My.Settings.DBParams)
                Dim IDPv As Integer = PuntiVendita.GetItemID(CodPV)
                If Not IDPv = -1 And Not IDClienteFatt = -1 Then
                    ' The digits follow the pattern text: year, month, day, hour, then seconds
                    ' before minutes, then four fraction digits. That gives an 18-digit number,
                    ' which fits in a Long, and Base36Encode shortens it.
                    Dim base As Long = Long.Parse(Now.ToString("yyyyMMddHHssmmffff"))
                    WSID = String.Format("{0}-{1}-{2}", IDPv, IDClienteFatt, Crono.Shared.Stringhe.Base36Encode(base))
                End If
            End Using
        End If

        Return WSID
    End Function

#End Region

#Region "DocVendRighe"

    ''' <summary>
    ''' Resolves an article ID, first by article code and, if that fails, by cash-register code. It
    ''' returns -1 when neither code is given or neither lookup finds anything. A CodVend is
    ''' consulted only after the CodArt lookup has yielded -1.
    ''' </summary>
    Private Function GetIDArt(CodArt As String, CodVend As String) As Integer
        Dim IDArt As Integer = -1

        If Not String.IsNullOrEmpty(CodArt) Then
            Using Articoli As Crono.Anag.Articoli.Articoli = New Crono.Anag.Articoli.Articoli(My.Settings.DBParams)
                IDArt = Articoli.GetItemID(CodArt)
            End Using
        End If

        If IDArt.Equals(-1) AndAlso (Not String.IsNullOrEmpty(CodVend)) Then
            Using Articoli As Crono.Anag.Articoli.ArtCodiciCassa = New Crono.Anag.Articoli.ArtCodiciCassa(My.Settings.DBParams)
                IDArt = Articoli.GetItemIDArt(CodVend)
            End Using
        End If

        Return IDArt
    End Function

    <WebMethod()>
    Public Function DocVendRighe_ItemList(Token As String, Fields As String(), Filter As String, Sort As String) As DataTable
        Dim Tabella As DataTable = Nothing

        ' Returns document rows as a table named DocVendRighe, or Nothing on an invalid token.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "DocVendRighe"
            End Using
        End If

        Return Tabella
    End Function

    <WebMethod()>
    Public Function DocVendRighe_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String, PrimaryKey As String()) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Unlike the other compressed lists, this one forwards a caller-chosen primary key to
        ' ItemList together with the table name.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, PrimaryKey, "DocVendRighe")
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function DocVendRighe_SimplifiedItemListC(Token As String, IDDocVendTestata As Long) As Byte()
        Dim Tabella As DataTable = Nothing
        If CheckToken(Token) Then
            Dim SqlCmd As Crono.DB.SqlServer.MSSqlServer.SqlDBStoredProc =
                New Crono.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspGetElencoSemplificatoDocVendRige", Nothing, Nothing)
            ' The procedure takes a single parameter, the header ID, bound by name.
            SqlCmd.ParamNames = New String() {"@IDDocVendTestata"}
            SqlCmd.ParamValues = New Object() {IDDocVendTestata}

            Dim MSSQL As Crono.DB.SqlServer.MSSqlServer = New Crono.DB.SqlServer.MSSqlServer()
            Using Conn As SqlClient.SqlConnection = MSSQL.OpenDBConn(My.Settings.DBParams, 400, 120)
                Tabella = MSSQL.GetDataTable(SqlCmd, Conn, "DocVendRows", "NumRiga", True, Nothing)
            End Using
            MSSQL = Nothing
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Sub DocVendRighe_AddSimplifiedItems(Token As String, IDDocVendTestata As Long, Righe As Byte())
        If CheckToken(Token) Then
            Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()
            Dim Tabella As DataTable = Compressor.UncompressDatatable(Righe, Nothing)

            Using AliquoteIVA As Crono.Anag.AliquoteIVA = New Crono.Anag.AliquoteIVA(My.Settings.DBParams),
                  UnitaMisura As Crono.Anag.UnitaMisura = New Crono.Anag.UnitaMisura(My.Settings.DBParams),
                  DocVendRighe As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
                Dim Riga As Crono.Doc.DocVendRighe.DocVendRiga = Nothing
                Dim IDUnitaMisuraDefault As Integer = UnitaMisura.GetDefaultItemID()

                ' Drops rows whose CodTipo is Cassa and orders the rest by NumRiga. {1:D} writes
                ' the enum as its number, which the DataTable filter syntax needs.
                Dim ImportRows As DataRow() = Tabella.Select(String.Format("{0} <> {1:D}", "CodTipo", DocVendRiga_Tipo.Cassa), "NumRiga")
                For Each row As DataRow In ImportRows
                    If row("FLValida") Then

                        Riga.SetDefault()

                        Riga.IDDocVendTestata = IDDocVendTestata
                        Riga.NumRiga = row("NumRiga")
                        Riga.CodTipo = row("CodTipo")

                        ' The uploaded IDArt is used when present. -1 triggers a lookup by article
                        ' code, falling back to the cash-register code.
                        Riga.IDArt = row("IDArt")
                        If Riga.IDArt = -1 Then
                            Riga.IDArt = GetIDArt(row("CodArt").ToString, row("CodArtCassa").ToString)
                        End If

                        Riga.IDLotto = -1
                        Riga.Descrizione = row("Descrizione").ToString

                        Riga.AliquotaIVA = row("AliquotaIVA")
                        ' A missing VAT code is derived from the rate and written back into the
                        ' uploaded row, so the next line reads it back either way.
                        If String.IsNullOrEmpty(row("CodAliquotaIVA").ToString) Then
                            Riga.CodAliquotaIVA = AliquoteIVA.GetItemCode(Riga.AliquotaIVA)
                            row("CodAliquotaIVA") = Riga.CodAliquotaIVA
                        End If
                        Riga.CodAliquotaIVA = row("CodAliquotaIVA").ToString

                        Riga.Prezzo = row("Prezzo")
                        Riga.ScontoVal = 0
                        Riga.ScontoPerc = String.Empty
                        Riga.CostoAggVal = 0
                        Riga.CostoAggPerc = 0
                        Riga.PrezzoNetto = Riga.Prezzo

                        Riga.PezziImballo = 1
                        ' An unknown unit abbreviation falls back to the default unit read once
                        ' before the loop.
                        Riga.IDUnitaMisura = UnitaMisura.GetItemIDBySigla(row("SiglaUM").ToString)
                        If Riga.IDUnitaMisura.Equals(-1) Then
                            Riga.IDUnitaMisura = IDUnitaMisuraDefault
                        End If

                        Riga.Quantita = row("Quantita")
                        Riga.QtaMisura = row("QtaMisura")

                        Riga.Imponibile = row("Imponibile")
                        Riga.Imposta = row("Imposta")

                        Riga.IDScontrino = row("IDScontrino")

                        Riga.IDDocVendTestataRif = -1
                        Riga.NumRigaRif = -1
                        Riga.ArtCompostoNumRigaRif = row("ArtCompostoNumRigaRif")

                        Riga.Nota = String.Empty
                        Riga.TipoOmaggio = row("CodOmaggio")

                        Call DocVendRighe.AddItem(Riga)
                    End If
                Next row
            End Using

            ' Runs after the Using block has closed the row objects. This overload reloads every
            ' stored row of the document, so rows saved by earlier calls are also counted.
            Call SaveDocVendRiepilogoIVA(IDDocVendTestata)
        End If
    End Sub

    <WebMethod()>
    Public Sub DocVendRighe_AddItems(Token As String, IDDocVendTestata As Long, Righe As Byte())
        WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, "DocVendRighe_AddItems(Token As String, DocVendTestata As DocVendTestate.DocVendTestata, Righe As Byte()).")
        If CheckToken(Token) Then
            Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()
            Dim Tabella As DataTable = Compressor.UncompressDatatable(Righe, Nothing)
            ' A null or empty upload ends the call before any write, so no VAT summary is computed
            ' either.
            If Tabella Is Nothing OrElse Tabella.Rows.Count <= 0 Then
                Exit Sub
            End If

            Using AliquoteIVA As Crono.Anag.AliquoteIVA = New Crono.Anag.AliquoteIVA(My.Settings.DBParams),
                  UnitaMisura As Crono.Anag.UnitaMisura = New Crono.Anag.UnitaMisura(My.Settings.DBParams),
                  DocVendRighe As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
                Dim Riga As Crono.Doc.DocVendRighe.DocVendRiga = Nothing
                For Each row As DataRow In Tabella.Rows
                    Riga.SetDefault()
                    Riga.IDDocVendTestata = IDDocVendTestata
                    Riga.NumRiga = row("NumRiga")
                    Riga.CodTipo = row("CodTipo")
                    ' Any IDArt in the upload is ignored; the ID is always looked up from the
                    ' article code.
                    Riga.IDArt = GetIDArt(row("CodArt").ToString, Nothing)
                    ' DataRow returns DBNull for an empty cell, so IsDBNull is the test that
                    ' decides whether a value was supplied.
                    If Not row("IDLotto") Is Nothing AndAlso Not IsDBNull(row("IDLotto")) Then
                        Riga.IDLotto = row("IDLotto")
                    End If

                    Riga.Descrizione = row("Descrizione").ToString

                    Riga.AliquotaIVA = row("AliquotaIVA")
                    If String.IsNullOrEmpty(row("CodAliquotaIVA").ToString) Then
                        ' A rate of -1 leaves the VAT code empty instead of looking it up.
                        Riga.CodAliquotaIVA = If(Riga.AliquotaIVA = -1, String.Empty, AliquoteIVA.GetItemCode(Riga.AliquotaIVA))
                        ' Writing the derived code back matters here: Tabella itself is passed to
                        ' the VAT summary calculation after the loop, which then sees the
                        ' completed code.
                        row("CodAliquotaIVA") = Riga.CodAliquotaIVA
                    Else
                        Riga.CodAliquotaIVA = row("CodAliquotaIVA").ToString
                    End If

                    Riga.Prezzo = row("Prezzo")
                    Riga.ScontoVal = row("ScontoVal")
                    Riga.ScontoPerc = row("ScontoPerc").ToString
                    Riga.CostoAggVal = row("CostoAggVal")
                    Riga.CostoAggPerc = row("CostoAggPerc")
                    Riga.PrezzoNetto = row("PrezzoNetto")
                    If Not row("PezziImballo") Is Nothing AndAlso Not IsDBNull(row("PezziImballo")) Then
                        Riga.PezziImballo = row("PezziImballo")
                    End If
                    ' Unlike the simplified import, there is no default when the abbreviation is
                    ' unknown; the lookup result is stored as it comes back.
                    Riga.IDUnitaMisura = UnitaMisura.GetItemIDBySigla(row("SiglaUnitaMisura").ToString)
                    Riga.Quantita = row("Quantita")
                    Riga.QtaMisura = row("QtaMisura")
                    Riga.Imponibile = row("Imponibile")
                    Riga.Imposta = row("Imposta")
                    Riga.IDScontrino = row("IDScontrino")
                    Riga.IDDocVendTestataRif = row("IDDocVendTestataRif")
                    Riga.NumRigaRif = row("NumRigaRif")
                    Riga.ArtCompostoNumRigaRif = row("ArtCompostoNumRigaRif")
                    Riga.Nota = row("Nota").ToString
                    If Not row("QuantitaEvasa") Is Nothing AndAlso Not IsDBNull(row("QuantitaEvasa")) Then
                        Riga.QuantitaEvasa = row("QuantitaEvasa")
                    End If
                    If Not row("QtaMisuraEvasa") Is Nothing AndAlso Not IsDBNull(row("QtaMisuraEvasa")) Then
                        Riga.QtaMisuraEvasa = row("QtaMisuraEvasa")
                    End If
                    If Not row("FLEvaso") Is Nothing AndAlso Not IsDBNull(row("FLEvaso")) Then
                        Riga.Evaso = row("FLEvaso")
                    End If
                    If Not row("CodOmaggio") Is Nothing AndAlso Not IsDBNull(row("CodOmaggio")) Then
                        Riga.TipoOmaggio = row("CodOmaggio")
                    End If
                    If Not row("ValVentilazione") Is Nothing AndAlso Not IsDBNull(row("ValVentilazione")) Then
                        Riga.ValVentilazione = row("ValVentilazione")
                    End If

                    ' The row timestamp is taken from the upload's TimeStampCol column.
                    Riga.TimeStamp = row("TimeStampCol")
                    Riga.CodArt = row("CodArt").ToString
                    Riga.CodTipoVendArt = row("CodTipoVendArt")
                    If Not row("Lotto") Is Nothing AndAlso Not IsDBNull(row("Lotto")) Then
                        Riga.Lotto = row("Lotto").ToString.Trim
                    End If
                    If Not row("CodTipoLotto") Is Nothing AndAlso Not IsDBNull(row("CodTipoLotto")) Then
                        Riga.CodTipoLotto = row("CodTipoLotto")
                    End If
                    If Not row("DataLotto") Is Nothing AndAlso Not IsDBNull(row("DataLotto")) Then
                        Riga.DataLotto = row("DataLotto")
                    End If
                    If Not row("DataScadenzaLotto") Is Nothing AndAlso Not IsDBNull(row("DataScadenzaLotto")) Then
                        Riga.DataScadenzaLotto = row("DataScadenzaLotto")
                    End If

                    Call DocVendRighe.AddItem(Riga)
                Next
            End Using

            ' The header is reloaded so the summary uses its stored discount, subtotal cost and
            ' transport values together with the uploaded rows.
            Using Testate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams)
                Dim Testata As Crono.Doc.DocVendTestate.DocVendTestata = Testate.GetItem(IDDocVendTestata, Lingua.Italiano)
                Call SaveDocVendRiepilogoIVA(Testata.ID, Tabella, Testata.ValCostiScontiSubTot, Testata.SpeseTrasportoPerc,
                                                       Testata.SpeseTrasportoVal, Testata.SpeseTrasportoIVA, Testata.SpeseTrasportoCodIVA)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Sub DocVendRighe_AddItems_Compatibility(Token As String, IDDocVendTestata As Long, Righe As Crono.Doc.DocVendRighe.DocVendRiga())
        WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, "DocVendRighe_AddItems_Compatibility(Token As String, Righe As DocVendRighe.DocVendRiga()).")
        If CheckToken(Token) Then
            Using AliquoteIVA As Crono.Anag.AliquoteIVA = New Crono.Anag.AliquoteIVA(My.Settings.DBParams),
                  UnitaMisura As Crono.Anag.UnitaMisura = New Crono.Anag.UnitaMisura(My.Settings.DBParams),
                  DocVendRighe As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
                WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, String.Format("Num. Righe {0}", Righe.Length))
                Dim Riga As Crono.Doc.DocVendRighe.DocVendRiga
                For i As Integer = 0 To Righe.GetUpperBound(0)
                    Riga = Righe(i)
                    Riga.IDDocVendTestata = IDDocVendTestata
                    Riga.IDArt = GetIDArt(Riga.CodArt, Nothing)
                    If String.IsNullOrEmpty(Riga.CodAliquotaIVA) Then
                        Riga.CodAliquotaIVA = If(Riga.AliquotaIVA = -1, String.Empty, AliquoteIVA.GetItemCode(Riga.AliquotaIVA))
                    End If
                    Riga.IDUnitaMisura = UnitaMisura.GetItemIDBySigla(If(String.IsNullOrEmpty(Riga.SiglaUM), "PZ", Riga.SiglaUM))
                    WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, String.Format("Riga: {0}", JsonConvert.SerializeObject(Riga)))

                    Call DocVendRighe.AddItem(Riga)
                Next i

                ' Runs inside the Using block, after the last AddItem, so the reload sees every
                ' row just added.
                Call SaveDocVendRiepilogoIVA(IDDocVendTestata)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Sub DocVendRighe_AddItem_Compatibility(Token As String, IDDocVendTestata As Long, Riga As Crono.Doc.DocVendRighe.DocVendRiga)
        WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, "DocVendRighe_AddItem_Compatibility(Token As String, IDDocVendTestata As Long, Riga As DocVendRighe.DocVendRiga).")
        If CheckToken(Token) Then
            Using AliquoteIVA As Crono.Anag.AliquoteIVA = New Crono.Anag.AliquoteIVA(My.Settings.DBParams),
                  UnitaMisura As Crono.Anag.UnitaMisura = New Crono.Anag.UnitaMisura(My.Settings.DBParams),
                  DocVendRighe As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
                WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, String.Format("Riga: {0}", JsonConvert.SerializeObject(Riga)))

                If Riga.IDDocVendTestata = -1 Then
                    Riga.IDDocVendTestata = IDDocVendTestata
                End If
                Riga.IDArt = GetIDArt(Riga.CodArt, Nothing)
                If String.IsNullOrEmpty(Riga.CodAliquotaIVA) Then
                    Riga.CodAliquotaIVA = If(Riga.AliquotaIVA = -1, String.Empty, AliquoteIVA.GetItemCode(Riga.AliquotaIVA))
                End If
                Riga.IDUnitaMisura = UnitaMisura.GetItemIDBySigla(If(String.IsNullOrEmpty(Riga.SiglaUM), "PZ", Riga.SiglaUM))

                Call DocVendRighe.AddItem(Riga)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Computes the VAT summary with LogicaGestDoc and stores one DocVendRiepilogoIVA per result
    ''' row. The base is rounded to cents away from zero, and the tax is the rounded total minus
    ''' that rounded base. For a base of 10.005 and a total of 12.2061: base 10.01, tax
    ''' round(2.1961) = 2.20. Rows are only added, so callers must make sure old summaries are
    ''' already gone.
    ''' </summary>
    Private Sub SaveDocVendRiepilogoIVA(IDDocVendTestata As Long, Righe As DataTable,
                                        ValCostiScontiSubTot As Decimal, SpeseTrasportoPerc As Decimal,
                                        SpeseTrasportoVal As Decimal, SpeseTrasportoIVA As Decimal, SpeseTrasportoCodIVA As String)
        Dim LogicaGestDoc As Crono.Doc.LogicaGestDoc = New Crono.Doc.LogicaGestDoc(My.Settings.DBParams)
        Dim RiepilogiIVA As DataTable = LogicaGestDoc.CalcolaRiepilogoIVA(ValCostiScontiSubTot, SpeseTrasportoPerc, SpeseTrasportoVal, SpeseTrasportoIVA, SpeseTrasportoCodIVA, Righe)

        Using DocVendRiepiloghiIVA As Crono.Doc.DocVendRiepiloghiIVA = New Crono.Doc.DocVendRiepiloghiIVA(My.Settings.DBParams)
            Dim Riepilogo As Crono.Doc.DocVendRiepiloghiIVA.DocVendRiepilogoIVA
            For Each RiepilogoRow As DataRow In RiepilogiIVA.Rows
                Riepilogo.SetDefault()
                Riepilogo.IDDocVendTestata = IDDocVendTestata
                Riepilogo.IDAliquotaIVA = RiepilogoRow("IDAliquotaIVA")
                Riepilogo.Imponibile = Math.Round(CDec(RiepilogoRow("Imponibile")), 2, MidpointRounding.AwayFromZero)
                ' The tax is derived from the rounded base, not rounded separately, so base plus
                ' tax follows the total from the calculation.
                Riepilogo.Imposta = Math.Round(CDec(RiepilogoRow("Totale")) - Riepilogo.Imponibile, 2, MidpointRounding.AwayFromZero)
                Call DocVendRiepiloghiIVA.AddItem(Riepilogo)
            Next RiepilogoRow
        End Using
    End Sub

    ''' <summary>
    ''' Loads the header and every stored row of the document, ordered by NumRiga, and hands them to
    ''' the calculating overload.
    ''' </summary>
    Private Sub SaveDocVendRiepilogoIVA(IDDocVendTestata As Long)
        Using DocVendTestate As Crono.Doc.DocVendTestate = New Crono.Doc.DocVendTestate(My.Settings.DBParams),
              DocVendRighe As Crono.Doc.DocVendRighe = New Crono.Doc.DocVendRighe(My.Settings.DBParams)
            Dim Testata As Crono.Doc.DocVendTestate.DocVendTestata = DocVendTestate.GetItem(IDDocVendTestata, Lingua.Italiano)

            ' The filter is built from the ID, for example "IDDocVendTestata = 123". The Nothing
            ' field list is forwarded to ItemList as is.
            Dim Righe As DataTable = DocVendRighe.ItemList(Nothing, String.Format("{0} = {1}", "IDDocVendTestata", IDDocVendTestata), "NumRiga", Nothing, Nothing)
            Call SaveDocVendRiepilogoIVA(Testata.ID, Righe, Testata.ValCostiScontiSubTot, Testata.SpeseTrasportoPerc,
                                                   Testata.SpeseTrasportoVal, Testata.SpeseTrasportoIVA, Testata.SpeseTrasportoCodIVA)
        End Using
    End Sub

    <WebMethod()>
    Public Sub DocVendRiepilogoIVA_Calcola(Token As String, IDDocVendTestata As Long)
        WriteLog(LevelType.DebugVerboseTrace, LoggerType.LogFile, "DocVendTestate_CalcolaRiepilogoIVA(Token As String, IDDocVendTestata As Long).")

        If CheckToken(Token) Then
            Call SaveDocVendRiepilogoIVA(IDDocVendTestata)
        End If
    End Sub

    <WebMethod()>
    Public Function DocVendRiepilogoIVA_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' This ItemList overload takes only fields, filter and sort, so the table name is set
        ' afterwards.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocVendRiepiloghiIVA = New Crono.Doc.DocVendRiepiloghiIVA(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort)
                Tabella.TableName = "DocVendRiepilogoIVA"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    ''' <summary>
    ''' Reads order-fulfilment rows as a table named viewOrdiniClienteEvasioneArticoli and sends
    ''' them compressed.
    ''' </summary>
    <WebMethod()> Public Function OrdiniClienteEvasioneArt_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        If CheckToken(Token) Then
            Using Anags As Crono.Doc.OrdiniClienteEvasioneArt = New Crono.Doc.OrdiniClienteEvasioneArt(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, "viewOrdiniClienteEvasioneArticoli")
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    ''' <summary>
    ''' Imposta la quantita evasa e se è evasa o meno 
    ''' </summary>
    ''' <param name="Token">token</param>
    ''' <param name="IDDocVendTestata">riferimento alla testata</param>
    ''' <param name="NumRiga">riferimento alla riga</param>
    ''' <param name="QuantitaEvasa">Articoli evasi</param>
    ''' <param name="FLEvaso">Evaso "si"/"no"</param>
    <WebMethod()> Public Sub OrdiniClienteEvasioneArt_UpdItem(Token As String, IDDocVendTestata As Long, NumRiga As Integer, QuantitaEvasa As Integer, QtaMisuraEvasa As Double, FLEvaso As Boolean)
        ' QtaMisuraEvasa, which the summary above does not describe, is forwarded to UpdItem
        ' unchanged together with the other values.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.OrdiniClienteEvasioneArt = New Crono.Doc.OrdiniClienteEvasioneArt(My.Settings.DBParams)
                Call Anags.UpdItem(IDDocVendTestata, NumRiga, QuantitaEvasa, QtaMisuraEvasa, FLEvaso)
            End Using
        End If
    End Sub
    <WebMethod()> Public Sub OrdiniClienteEvasioneArt_ResetInfo(Token As String, IDDocVendTestata As Long, NumRiga As Integer)
        ' Forwards the header ID and row number to ResetInfo. Nothing is returned.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.OrdiniClienteEvasioneArt = New Crono.Doc.OrdiniClienteEvasioneArt(My.Settings.DBParams)
                Call Anags.ResetInfo(IDDocVendTestata, NumRiga)
            End Using
        End If
    End Sub

#End Region

#Region "DocTrasfMerciTestate"

    ''' <summary>
    ''' Result of DocTrasfMerciTestate_AddItem. Esito reports only token validity; the check result
    ''' tells whether the header was saved.
    ''' </summary>
    Public Structure DocTrasfMerciTestate_AddItemResult
        Public ID As Long
        Public Numero As Long
        Public DocTrasfMerciTestate_CheckItemResult As DocTrasfMerciTestate_CheckItemResult
        Public Esito As Boolean
    End Structure

    <WebMethod()>
    Public Function DocTrasfMerciTestate_AddItem(Token As String, Item As Crono.Doc.DocTrasfMerciTestate.DocTrasfMerciTestata) As DocTrasfMerciTestate_AddItemResult
        Dim esito As DocTrasfMerciTestate_CheckItemResult
        Dim TokenValido As Boolean = CheckToken(Token)
        If TokenValido Then
            ' Only IDs still at -1 are resolved, so IDs the client already supplied are kept. The
            ' sales-document save, by contrast, always re-resolves them.
            If Item.IDPVSorg = -1 OrElse Item.IDPVDest = -1 Then
                Using PuntiVendita As Crono.Anag.PuntiVendita = New Crono.Anag.PuntiVendita(My.Settings.DBParams)
                    If Item.IDPVSorg = -1 Then
                        Item.IDPVSorg = PuntiVendita.GetItemID(Item.CodPVSorg)
                    End If
                    If Item.IDPVDest = -1 Then
                        Item.IDPVDest = PuntiVendita.GetItemID(Item.CodPVDest)
                    End If
                End Using
            End If

            Using DocTrasfMerciTestate As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
                esito = DocTrasfMerciTestate.CheckItem(Item)
                If esito = DocTrasfMerciTestate_CheckItemResult.NoError Then
                    ' Same WSID matching as the private DocVendTestate_AddItem: a resent transfer
                    ' with ID -1 takes over the stored ID, number and timestamp.
                    If Item.ID = -1 AndAlso (Not String.IsNullOrEmpty(Item.WSID)) Then
                        Item.ID = DocTrasfMerciTestate.GetItemID(Item.WSID)
                        If Not Item.ID = -1 Then
                            Item.Numero = DocTrasfMerciTestate.GetNumero(Item.ID)
                            Item.TimeStamp = DocTrasfMerciTestate.GetItemTimeStamp(Item.ID)
                        End If
                    End If

                    If Item.ID = -1 Then
                        Call DocTrasfMerciTestate.AddItem(Item)
                    Else
                        Using DocTrasfMerciRighe As Crono.Doc.DocTrasfMerciRighe = New Crono.Doc.DocTrasfMerciRighe(My.Settings.DBParams)
                            ' Old rows are cleared before the header update.
                            ' DocTrasfMerciRighe_AddItems is then expected to add the new set.
                            Call DocTrasfMerciRighe.ClearAllRows(Item.ID)
                        End Using
                        Call DocTrasfMerciTestate.UpdItem(Item)
                    End If
                End If
            End Using
        End If

        Return New DocTrasfMerciTestate_AddItemResult With {.ID = Item.ID, .Numero = Item.Numero, .DocTrasfMerciTestate_CheckItemResult = esito, .Esito = TokenValido}
    End Function

    <WebMethod()>
    Public Sub DocTrasfMerciTestate_DelItem(Token As String, IDDocTrasfMerciTestata As Long)
        If CheckToken(Token) Then
            ' Loads the transfer and deletes it through the loaded item.
            Using Anags As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
                Dim Item As Crono.Doc.DocTrasfMerciTestate.DocTrasfMerciTestata = Anags.GetItem(IDDocTrasfMerciTestata)
                Anags.DelItem(Item)
            End Using
        End If
    End Sub

    <WebMethod()>
    Public Function DocTrasfMerciTestate_GetPageCount(Token As String, MaxPageRows As Integer, Filter As String) As Integer
        ' 0 pages on an invalid token.
        If Not CheckToken(Token) Then Return 0
        Using Anags As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
            Return Anags.GetPageCount(MaxPageRows, Filter)
        End Using
    End Function

    <WebMethod()>
    Public Function DocTrasfMerciTestate_GetPageIDs(Token As String, PageNumber As Integer, MaxPageRows As Integer, Filter As String, Sort As String) As Collection(Of Long)
        ' An empty collection on an invalid token.
        If Not CheckToken(Token) Then Return New Collection(Of Long)
        Using Anags As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
            Return Anags.GetPageIDs(PageNumber, MaxPageRows, Filter, Sort)
        End Using
    End Function

    <WebMethod()>
    Public Function DocTrasfMerciTestate_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns transfer headers under the name DocTrasfMerciTestata, compressed.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, "DocTrasfMerciTestata")
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function DocTrasfMerciTestate_GetItem(Token As String, IDDocTrasfMerciTestata As Long) As Crono.Doc.DocTrasfMerciTestate.DocTrasfMerciTestata
        Dim Item As Crono.Doc.DocTrasfMerciTestate.DocTrasfMerciTestata = Nothing

        ' On an invalid token the item's SetDefault values are returned.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
                Item = Anags.GetItem(IDDocTrasfMerciTestata)
            End Using
        Else
            Item.SetDefault()
        End If

        Return Item
    End Function

    <WebMethod()>
    Public Function DocTrasfMerciTestate_GetItemTemplate(Token As String, IDDocTrasfMerciTestata As Long) As Crono.Doc.DocTrasfMerciTestate.DocTrasfMerciTestata
        Dim Item As Crono.Doc.DocTrasfMerciTestate.DocTrasfMerciTestata = Nothing

        ' Returns the template that GetItemTemplate builds from the given transfer.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
                Item = Anags.GetItemTemplate(IDDocTrasfMerciTestata)
            End Using
        Else
            Item.SetDefault()
        End If

        Return Item
    End Function

    <WebMethod()>
    Public Function DocTrasfMerciTestate_CheckDocRif(Token As String, IDDocTrasfMerciTestata As Long) As Boolean
        ' An invalid token answers False.
        If CheckToken(Token) Then
            Using DocTrasfMerciTestate As Crono.Doc.DocTrasfMerciTestate = New Crono.Doc.DocTrasfMerciTestate(My.Settings.DBParams)
                Return DocTrasfMerciTestate.CheckDocRif(IDDocTrasfMerciTestata)
            End Using
        Else
            Return False
        End If
    End Function

    <WebMethod()>
    Public Function DocTrasfMerciTestate_GetWSID(Token As String, CodPVSorg As String, CodPVDest As String) As String
        Dim WSID As String = Nothing
        If CheckToken(Token) Then
            Using PuntiVendita As Crono.Anag.PuntiVendita = New Crono.Anag.PuntiVendita(My.Settings.DBParams)
                Dim IDPVOrig As Integer = PuntiVendita.GetItemID(CodPVSorg)
                Dim IDPVDest As Integer = PuntiVendita.GetItemID(CodPVDest)
                If Not IDPVOrig = -1 And Not IDPVDest = -1 Then
                    Dim base As Long = Long.Parse(Now.ToString("yyyyMMddHHssmmffff"))
                    WSID = String.Format("{0}-{1}-{2}", IDPVOrig, IDPVDest, Crono.Shared.Stringhe.Base36Encode(base))
                End If
            End Using
        End If

        Return WSID
    End Function

#End Region

#Region "DocTrasfMerciRighe"

    <WebMethod()>
    Public Function DocTrasfMerciRighe_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns transfer rows under the name DocTrasfMerciRighe, compressed.
        If CheckToken(Token) Then
            Using Anags As Crono.Doc.DocTrasfMerciRighe = New Crono.Doc.DocTrasfMerciRighe(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, "DocTrasfMerciRighe")
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Sub DocTrasfMerciRighe_AddItems(Token As String, IDDocTrasfMerciTestata As Long, Righe As Byte())
        If CheckToken(Token) Then
            Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()
            Dim Tabella As DataTable = Compressor.UncompressDatatable(Righe, Nothing)
            If Tabella Is Nothing OrElse Tabella.Rows.Count <= 0 Then
                Exit Sub
            End If

            Using UnitaMisura As Crono.Anag.UnitaMisura = New Crono.Anag.UnitaMisura(My.Settings.DBParams),
                  DocTrasfMerciRighe As Crono.Doc.DocTrasfMerciRighe = New Crono.Doc.DocTrasfMerciRighe(My.Settings.DBParams)
                Dim Riga As Crono.Doc.DocTrasfMerciRighe.DocTrasfMerciRiga = Nothing
                For Each row As DataRow In Tabella.Rows
                    Riga.SetDefault()
                    Riga.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
                    Riga.NumRiga = row("NumRiga")
                    Riga.CodTipo = row("CodTipo")
                    If Riga.CodTipo = DocTrasfMerciRighe_Tipo.Articolo Then
                        Riga.CodArt = row("CodArt").ToString
                        Riga.IDArt = GetIDArt(Riga.CodArt, Nothing)
                    Else
                        Riga.CodArt = String.Empty
                        Riga.IDArt = -1
                    End If
                    ' An empty lot cell becomes -1; any other value is assigned as stored.
                    Riga.IDLotto = If(row("IDLotto") Is Nothing OrElse IsDBNull(row("IDLotto")), -1, row("IDLotto"))
                    Riga.Descrizione = row("Descrizione").ToString
                    Riga.AliquotaIVA = row("AliquotaIVA")
                    Riga.Costo = row("Costo")
                    Riga.SiglaUM = row("SiglaUnitaMisura").ToString
                    Riga.IDUnitaMisura = UnitaMisura.GetItemIDBySigla(Riga.SiglaUM)
                    Riga.Quantita = row("Quantita")
                    Riga.QtaMisura = row("QtaMisura")
                    Riga.IDDocVendTestataRif = row("IDDocVendTestataRif")
                    Riga.NumRigaRif = row("NumRigaRif")
                    Riga.Nota = row("Nota").ToString
                    Riga.TimeStamp = row("TimeStampCol")
                    Call DocTrasfMerciRighe.AddItem(Riga)
                Next row
            End Using
        End If
    End Sub

#End Region

#Region "Scontrini"

    <WebMethod()>
    Public Function Scontrini_AddItem(Token As String, Item As Crono.Doc.Scontrini.Scontrino) As Long
        If CheckToken(Token) Then
            If Item.IDPV = -1 Then
                Using PuntiVendita As Crono.Anag.PuntiVendita = New Crono.Anag.PuntiVendita(My.Settings.DBParams)
                    Item.IDPV = PuntiVendita.GetItemID(Item.CodPV)
                End Using
            End If
            If Item.IDRegCassa = -1 Then
                Using RegsCassa As Crono.Anag.RegsCassa = New Crono.Anag.RegsCassa(My.Settings.DBParams)
                    ' The register lookup is scoped to the point of sale, so IDPV must be resolved
                    ' before this line.
                    Item.IDRegCassa = RegsCassa.GetItemID(Item.CodRegCassa, Item.IDPV, True)
                End Using
            End If
            If Item.IDOperatoreRegCassa = -1 Then
                Using OperatoriRegCassa As Crono.Anag.OperatoriRegCassa = New Crono.Anag.OperatoriRegCassa(My.Settings.DBParams)
                    ' The operator lookup is scoped to the point of sale as well.
                    Item.IDOperatoreRegCassa = OperatoriRegCassa.GetItemID(Item.CodOperatoreRegCassa, Item.IDPV, True)
                End Using
            End If

            Using Scontrini As Crono.Doc.Scontrini = New Crono.Doc.Scontrini(My.Settings.DBParams)
                ' Any ID the client supplied is replaced by the result of the natural-key lookup.
                Item.ID = Scontrini.GetItemID(Item.IDPV, Item.IDRegCassa, Item.NumTransazione, Item.Inizio)
                If Item.ID.Equals(-1L) Then
                    Scontrini.AddItem(Item)
                Else
                    ' For an update, the stored timestamp replaces the client's before UpdItem
                    ' runs.
                    Item.TimeStamp = Scontrini.GetItemTimeStamp(Item.ID)
                    Scontrini.UpdItem(Item)
                End If
            End Using
        End If

        Return Item.ID
    End Function

    <WebMethod()>
    Public Function Scontrini_GetNumTransasione(Token As String, CodicePV As String, CodCassa As String) As Integer
        ' -1 stays as the result when the token is invalid. Otherwise GetNumTransazione answers
        ' for the point-of-sale and register codes.
        Dim NumTransazione As Integer = -1
        If CheckToken(Token) Then
            Using Scontrini As Crono.Doc.Scontrini = New Crono.Doc.Scontrini(My.Settings.DBParams)
                NumTransazione = Scontrini.GetNumTransazione(CodicePV, CodCassa)
            End Using
        End If
        Return NumTransazione
    End Function

    <WebMethod()>
    Public Function Scontrini_GetItemID(Token As String, CodPV As String, CodRegCassa As String, NumTransazione As Integer, DataOraInizio As Date) As Long
        Dim IDScontrino As Long = -1
        If CheckToken(Token) Then
            Dim IDPV As Integer
            Using PuntiVendita As Crono.Anag.PuntiVendita = New Crono.Anag.PuntiVendita(My.Settings.DBParams)
                IDPV = PuntiVendita.GetItemID(CodPV)
            End Using

            If Not IDPV = -1 Then
                Dim IDRegCassa As Integer
                Using RegsCassa As Crono.Anag.RegsCassa = New Crono.Anag.RegsCassa(My.Settings.DBParams)
                    IDRegCassa = RegsCassa.GetItemID(CodRegCassa, IDPV, True)
                End Using

                Using Scontrini As Crono.Doc.Scontrini = New Crono.Doc.Scontrini(My.Settings.DBParams)
                    IDScontrino = Scontrini.GetItemID(IDPV, IDRegCassa, NumTransazione, DataOraInizio)
                End Using
            End If
        End If

        Return IDScontrino
    End Function

    <WebMethod()>
    Public Sub ScontrinoDettaglio_AddItems(Token As String, Righe As Byte())
        If CheckToken(Token) Then
            Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()
            Dim Tabella As DataTable = Compressor.UncompressDatatable(Righe, Nothing)
            ' Has to run before the insert loop, because it removes the Sconto lines from Tabella
            ' and adds ScontoRipartito lines in their place.
            ComputeReceiptDiscount(Tabella)

            Using ScontriniDettaglio As Crono.Doc.ScontriniDettaglio = New Crono.Doc.ScontriniDettaglio(My.Settings.DBParams),
                  RepartiCassa As Crono.Anag.RepartiCassa = New Crono.Anag.RepartiCassa(My.Settings.DBParams)
                Dim Riga As Crono.Doc.ScontriniDettaglio.ScontrinoDettaglio = Nothing

                For Each row As DataRow In Tabella.Rows
                    Riga.SetDefault()
                    Riga.IDScontrino = CType(row("IDScontrino"), Long)
                    Riga.NumRiga = CType(row("NumRiga"), Integer)
                    Riga.CodTipo = CType(row("CodTipo"), ScontrinoDettaglio_Tipo)
                    Riga.CodStato = CType(row("CodStato"), ScontrinoDettaglio_Stato)
                    Riga.Codice = row("Codice").ToString
                    Riga.Descrizione = row("Descrizione").ToString
                    Riga.Importo = CType(row("Importo"), Decimal)
                    Riga.AliquotaIVA = CType(row("AliquotaIVA"), Decimal)
                    Riga.Quantita = CType(row("Quantita"), Integer)
                    Riga.Peso = CType(row("Peso"), Decimal)
                    ' Cart-department lines never carry a cash department; all other lines fall
                    ' back to a lookup when their ID is -1.
                    If Riga.CodTipo = ScontrinoDettaglio_Tipo.RepartoCarrello Then
                        Riga.IDRepartoCassa = -1
                    Else
                        Riga.IDRepartoCassa = CType(row("IDRepartoCassa"), Integer)
                        If Riga.IDRepartoCassa = -1 Then
                            Riga.IDRepartoCassa = RepartiCassa.GetItemID(CType(row("CodRepartoCassa"), Integer), True)
                        End If
                    End If
                    Riga.IDRepStatPV = CType(row("IDRepStatPV"), Integer)
                    Riga.CodTipoInput = CType(row("CodTipoInput"), ScontrinoDettaglio_TipoInput)
                    Riga.CodTipoPrezzo = CType(row("CodTipoPrezzo"), ScontrinoDettaglio_TipoPrezzo)
                    Riga.CodTipoOfferta = CType(row("CodTipoOfferta"), OffertaDettaglio_Tipo)
                    Riga.IsOffertaFid = CType(row("FLOffertaFid"), Boolean)
                    Riga.Punti = CType(row("Punti"), Integer)
                    Riga.IDRaccoltaFid = CType(row("IDRaccoltaFid"), Integer)
                    Riga.FLFidelityImported = CType(row("FLFidelityImported"), Boolean)
                    Riga.InfoDC = row("InfoDC").ToString

                    Call ScontriniDettaglio.AddItem(Riga)
                Next row
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Replaces each Sconto line with its spread-out parts. Select returns an array, so removing
    ''' the processed line from Rows does not disturb the loop, and lines are handled in NumRiga
    ''' order.
    ''' </summary>
    Private Sub ComputeReceiptDiscount(ByRef Righe As DataTable)
        Dim Filter As String = String.Format("{0} = {1:D}", "CodTipo", ScontrinoDettaglio_Tipo.Sconto)
        Dim Rows As DataRow() = Righe.Select(Filter, "NumRiga")
        For Each Row As DataRow In Rows
            ComputeReceiptDiscount(Row, Righe)
            Righe.Rows.Remove(Row)
        Next Row
    End Sub

    ''' <summary>
    ''' Spreads one discount line across the sale lines, in proportion to their amounts. A sale line
    ''' counts when its type is Vendita, Succursale or Corrispettivo, its status is 1, and its
    ''' amount is non-zero. Each part is rounded to 4 decimals, and any rounding remainder goes to
    ''' the last part. Example: a discount of -10 over sales of 30, 60 and 10 gives -3, -6 and -1
    ''' with no remainder.
    ''' </summary>
    Private Sub ComputeReceiptDiscount(RigaSconto As DataRow, ByRef Righe As DataTable)
        ' New line numbers start after the highest existing one. The maximum is computed again on
        ' every call, so parts from an earlier discount line are counted and the numbers stay
        ' unique.
        Dim NumRigaNew As Integer = CType(Righe.Compute(String.Format("MAX({0})", "NumRiga"), Nothing), Integer) + 1
        ' VB array bounds are inclusive, so (2) gives three slots, one per sale type.
        Dim ListTipoVendite(2) As String
        ' ToString("D") writes the enum as its number, which the IN list of the filter needs.
        ListTipoVendite(0) = ScontrinoDettaglio_Tipo.Vendita.ToString("D")
        ListTipoVendite(1) = ScontrinoDettaglio_Tipo.Succursale.ToString("D")
        ListTipoVendite(2) = ScontrinoDettaglio_Tipo.Corrispettivo.ToString("D")

        ' Calcolo il totale delle righe di vendita
        Dim SQLFilter As String = String.Format("{0} IN ({1}) AND {2} = 1 AND {3} <> 0", "CodTipo", String.Join(",", ListTipoVendite), "CodStato", "Importo")
        Dim ImportoTotale As Object = Righe.Compute(String.Format("SUM({0})", "Importo"), SQLFilter)

        ' Compute returns DBNull when no line matches. A zero total would divide by zero. In both
        ' cases no parts are created, and the caller then removes the discount line anyway.
        If Not IsDBNull(ImportoTotale) AndAlso Not CType(ImportoTotale, Decimal) = 0 Then
            Dim ImportoTotaleDec As Decimal = CType(ImportoTotale, Decimal)
            Dim ImportoSconto As Decimal
            Dim ImportoDistribuito As Decimal = 0
            Dim SumPercImportiLibero As Decimal
            Dim RigaScontoRipartita As DataRow = Nothing

            ImportoSconto = CType(RigaSconto("Importo"), Decimal)

            ' The same filter as the total, so the shares add up to one before rounding. The parts
            ' are added only after this array has been taken, so they never count as sales.
            Dim RowFilter() As DataRow = Righe.Select(SQLFilter, "NumRiga")
            For Each row As DataRow In RowFilter
                ' Each sale line's share of the total, for example 30 / 100 = 0.3.
                SumPercImportiLibero = CType(row("Importo"), Decimal) / ImportoTotaleDec

                Dim ImportoSpezzato As Decimal = Math.Round(ImportoSconto * SumPercImportiLibero, 4, MidpointRounding.AwayFromZero)

                RigaScontoRipartita = Righe.NewRow
                ' Copying ItemArray gives each part every column of the discount line, such as
                ' receipt ID and status. The lines after it then take code, department and VAT
                ' rate from the sale line.
                RigaScontoRipartita.ItemArray = RigaSconto.ItemArray

                RigaScontoRipartita("CodTipo") = ScontrinoDettaglio_Tipo.ScontoRipartito.ToString("D")
                RigaScontoRipartita("Codice") = row("Codice")
                RigaScontoRipartita("CodRepartoCassa") = row("CodRepartoCassa")
                RigaScontoRipartita("AliquotaIVA") = row("AliquotaIVA")
                RigaScontoRipartita("InfoDC") = RigaSconto("InfoDC")
                RigaScontoRipartita("Importo") = ImportoSpezzato
                RigaScontoRipartita("NumRiga") = NumRigaNew

                NumRigaNew += 1
                ImportoDistribuito += ImportoSpezzato
                ' A part that rounds to zero is not added, but it is still kept as the last part,
                ' so it can receive the remainder below.
                If Not ImportoSpezzato = 0 Then
                    Righe.Rows.Add(RigaScontoRipartita)
                End If
            Next row

            'Aggiungo il resto nell'ultima iterazione del ciclo di distribuzione
            If Not RigaScontoRipartita Is Nothing Then
                ' Example: a discount of -1 over three sales of 1 each gives -0.3333 per part,
                ' -0.9999 in total; the missing -0.0001 is added to the last part, which becomes
                ' -0.3334.
                If Not ImportoSconto = ImportoDistribuito Then
                    RigaScontoRipartita("Importo") = CType(RigaScontoRipartita("Importo"), Decimal) + (ImportoSconto - ImportoDistribuito)
                    ' A Detached last part is one that was skipped for rounding to zero. It is
                    ' added now that it carries the remainder, so the total discount is kept.
                    If RigaScontoRipartita.RowState = DataRowState.Detached Then
                        Righe.Rows.Add(RigaScontoRipartita)
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region "Articoli"

    <WebMethod()>
    Public Function Articoli_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' This ItemList overload takes no name, so the table is named Articolo afterwards.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Articoli.Articoli = New Crono.Anag.Articoli.Articoli(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort)
                Tabella.TableName = "Articolo"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function ArtCodiciCassa_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns cash-register codes under the name Articolo_CodiciCassa.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Articoli.ArtCodiciCassa = New Crono.Anag.Articoli.ArtCodiciCassa(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "Articolo_CodiciCassa"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function ArtPrezziVendCluster_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns cluster selling prices under the name Articolo_PrezzoVendCluster.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Articoli.ArtPrezziVendCluster = New Crono.Anag.Articoli.ArtPrezziVendCluster(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "Articolo_PrezzoVendCluster"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function ArtPVHoReCa_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns HoReCa settings per point of sale under the name Articolo_PuntoVendita_HoReCa.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Articoli.ArtPVHoReCa = New Crono.Anag.Articoli.ArtPVHoReCa(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "Articolo_PuntoVendita_HoReCa"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function ArtPVHoReCaArtComposto_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns composite-article HoReCa entries, using the three-argument ItemList overload.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Articoli.ArtPVHoReCaArtComposto = New Crono.Anag.Articoli.ArtPVHoReCaArtComposto(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort)
                Tabella.TableName = "Articolo_PuntoVendita_HoReCaArtComposto"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "PuntiVendita"

    <WebMethod()>
    Public Function GetPuntoVendita(Token As String, Codice As String) As Crono.Anag.PuntiVendita.PuntoVendita
        Dim Item As Crono.Anag.PuntiVendita.PuntoVendita = Nothing
        Item.SetDefault()
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.PuntiVendita = New Crono.Anag.PuntiVendita(My.Settings.DBParams)
                Dim ItemID As Integer = Anags.GetItemID(Codice)
                If Not ItemID = -1 Then
                    Item = Anags.GetItem(ItemID)
                End If
            End Using
        End If

        Return Item
    End Function

    <WebMethod()>
    Public Function GetNazioni() As DataTable
        Return My.Settings.Nazioni.ItemList(Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

#End Region

#Region "ArticoloStoricoLotti"

    <WebMethod()>
    Public Function ArticoloStoricoLotti_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' The table name goes to ItemList as its fourth argument here, not set afterwards.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Articoli.ArtStoricoLotti = New Crono.Anag.Articoli.ArtStoricoLotti(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, "Articolo_StoricoLotti")
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "ClusterPrezzi"

    <WebMethod()>
    Public Function ClusterPrezzi_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns price clusters under the name ClusterPrezzi.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ClusterPrezzi = New Crono.Anag.ClusterPrezzi(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "ClusterPrezzi"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

    <WebMethod()>
    Public Function ClusterPrezzi_GetItemID() As Integer
        Using Anags As Crono.Anag.ClusterPrezzi = New Crono.Anag.ClusterPrezzi(My.Settings.DBParams)
            Return Anags.GetItemID()
        End Using
    End Function

#End Region

#Region "ContoCorrente"

    <WebMethod()>
    Public Function ContiCorrente_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns bank accounts under the name ContoCorrente.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.ContiCorrente = New Crono.Anag.ContiCorrente(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "ContoCorrente"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "Info_Comuni"

    ''' <summary>
    ''' Filters the in-memory InfoComuni list by type, joining the caller's filter with AND. CodTipo
    ''' 3 with Filter "X = 1" gives "CodTipo = 3 AND X = 1". Needs no token.
    ''' </summary>
    <WebMethod()> Public Function InfoComuni_ItemList(CodTipo As Short, Filter As String) As DataTable
        Dim ElencoCodTipi As String = String.Format("{0} = {1:D}", "CodTipo", CodTipo)
        Dim SQLFilter As String
        If Not String.IsNullOrEmpty(Filter) Then
            SQLFilter = ElencoCodTipi & " AND " & Filter
        Else
            SQLFilter = ElencoCodTipi
        End If

        Dim Tabella As DataTable = My.Settings.InfoComuni.OnMemoryItemList(SQLFilter, Nothing)
        Return Tabella
    End Function

    ''' <summary>
    ''' Compressed form of InfoComuni_ItemList, with the same filter construction and no token.
    ''' </summary>
    <WebMethod()> Public Function InfoComuni_ItemListC(CodTipo As Short, Filter As String) As Byte()
        Dim ElencoCodTipi As String = String.Format("{0} = {1:D}", "CodTipo", CodTipo)
        Dim SQLFilter As String

        If Not String.IsNullOrEmpty(Filter) Then
            SQLFilter = ElencoCodTipi & " AND " & Filter
        Else
            SQLFilter = ElencoCodTipi
        End If

        Dim Tabella As DataTable = My.Settings.InfoComuni.OnMemoryItemList(SQLFilter, Nothing)

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "DTC"

    <WebMethod()>
    Public Function DTC(Token As String, Param1 As String, Param2 As String, Param3 As Integer, Param4 As String) As Byte()
        Dim Tabella As DataTable = Nothing

        If CheckToken(Token) Then
            Dim MSSQL As Crono.DB.SqlServer.MSSqlServer = New Crono.DB.SqlServer.MSSqlServer()
            ' The connection is closed by the Using block as soon as the table has been read.
            Using Conn As SqlClient.SqlConnection = MSSQL.OpenDBConn(My.Settings.DBParams, 400, 120)
                Tabella = MSSQL.GetDataTable(Param1, Conn, Param2, Param3, Param4)
            End Using
            MSSQL = Nothing
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "DocVend"

    <WebMethod()>
    Public Function DocVend_GetIDClienteFattGenerico() As Integer
        Return My.Settings.Configurazioni.GetValInt32(Crono.Settings.Configurazioni.TipoConf.IDClienteFattGenerico, Crono.Settings.Configurazioni.ValoreConf_IDClienteFattGenerico.Default)
    End Function

    <WebMethod()>
    Public Function DocVend_GetIDClienteFattECommGenerico() As Integer
        Return My.Settings.Configurazioni.GetValInt32(Crono.Settings.Configurazioni.TipoConf.ECommGenerico, Crono.Settings.Configurazioni.ValoreConf_ECommGenerico.IDClienteFattGenerico)
    End Function

#End Region

#Region "RepartiCassa"

    <WebMethod()>
    Public Function RepartiCassa_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns cash departments under the name RepartiCassa.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.RepartiCassa = New Crono.Anag.RepartiCassa(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "RepartiCassa"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "PrioritaOrdini"

    <WebMethod()>
    Public Function PrioritaOrdini_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns order priorities, with the table name passed to ItemList.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.PrioritaOrdini = New Crono.Anag.PrioritaOrdini(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, "PrioritaOrdini")
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "AssortimentiArt"

    <WebMethod()>
    Public Function AssortimentiArt_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns article assortments under the name AssortimentoArt.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Articoli.AssortimentiArt = New Crono.Anag.Articoli.AssortimentiArt(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "AssortimentoArt"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

#Region "Agenti"

    <WebMethod()>
    Public Function Agenti_ItemListC(Token As String, Fields As String(), Filter As String, Sort As String) As Byte()
        Dim Tabella As DataTable = Nothing

        ' Returns agents under the name Agente, compressed, or the compressor's output for Nothing
        ' on an invalid token.
        If CheckToken(Token) Then
            Using Anags As Crono.Anag.Agenti = New Crono.Anag.Agenti(My.Settings.DBParams)
                Tabella = Anags.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                Tabella.TableName = "Agente"
            End Using
        End If

        Dim Compressor As Crono.Shared.SevenZipCompress = New Crono.Shared.SevenZipCompress()

        Return Compressor.CompressDataTable(Tabella)
    End Function

#End Region

End Class
