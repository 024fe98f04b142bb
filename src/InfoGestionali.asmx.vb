Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Crono.DB.SqlServer
Imports System.Data.SqlClient
Imports Crono.Anag
Imports Crono.Doc
Imports Crono.Shared
Imports System.Collections.ObjectModel
Imports Crono.Anag.Articoli

''' <summary>
''' Publishes an ASMX web service whose methods read business tables through data-access classes
''' built from My.Settings.DBParams and return them as compressed DataTables, plus a few ID/code
''' lists and two write methods. Every method except IsAlive first calls CheckToken; on failure,
''' table methods compress Nothing, list methods return an empty collection and the write methods do
''' nothing. InfoControlloIncassi_ItemListC turns detail rows into extra AIVA*, FAIVA* and CC*
''' columns, and InfoControlloIncassi_Save reads the AIVA* and CC* columns of a table in that shape
''' back into header and detail records. ArticoliGiacenze_GetPageCount and
''' ArticoliGiacenze_ItemListC use the same quantity predicate, so page counts line up with page
''' contents. The class has no fields; each call creates and disposes its own database objects.
''' </summary>
<ToolboxItem(False)>
<WebService(Namespace:="http://vendor.example/Service/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class InfoGestionali
    Inherits System.Web.Services.WebService

#Region "INIT / DESTROY"

    ''' <summary>
    ''' Empty constructor: the service keeps no state between calls, so nothing needs to be set up
    ''' here.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region "PRIVATE FUNCTIONS & METHODS"

    ''' <summary>
    ''' Decodes two strings and accepts only if they are equal under String.Equals, which is ordinal
    ''' and case-sensitive. The reference string comes from My.Settings.StringID with a fixed key.
    ''' The caller's token is decoded with a key that embeds the server's local date as yyyyMMdd, so
    ''' the key changes whenever that date changes. A client must therefore encode its token with
    ''' the server's current date.
    ''' </summary>
    Private Function CheckToken(ByVal Token As String) As Boolean
        Dim TokenCheck As String = Stringhe.Decode(My.Settings.StringID, "<STRING_ID_KEY>")
        Dim UserToken As String = Stringhe.Decode(Token, $"<TOKEN_KEY>@{Now.Date:yyyyMMdd}!")
        Return TokenCheck.Equals(UserToken)
    End Function

#End Region

#Region "PROTECTED VARS"

#End Region

#Region "TEST"

    ''' <summary>
    ''' Needs no token and always returns True, so a client can test whether the service answers
    ''' without having a valid token.
    ''' </summary>
    <WebMethod()>
    Public Function IsAlive() As Boolean
        Return True
    End Function

#End Region

#Region "INFO CONTROLLO INCASSI"

    ''' <summary>
    ''' Flags enum, so callers may OR values together. Only bit 1 is defined; Nessuno (0) means no
    ''' extra columns are requested.
    ''' </summary>
    <Flags>
    Public Enum InfoCtrlIncassi_InfoAggiuntive As Short
        Nessuno = 0
        RiepilogoIVAFattScontrino = 1
    End Enum

    ''' <summary>
    ''' Builds one table from the header list plus three detail sources. Every detail source is read
    ''' once with the same Filter, and each header row is then filled by key lookups. Column names
    ''' carry their key: an aliquota of 22 becomes "AIVA22", 5.5 becomes "AIVA5.5", and circuit ID 7
    ''' becomes "CC7". The filling loop parses these names back, so the "#0.##" invariant format
    ''' here and the Decimal.Parse below must stay in step. When the RiepilogoIVAFattScontrino bit
    ''' is set, FAIVA* columns and NumFattMin/NumFattMax are added as well.
    ''' </summary>
    <WebMethod()>
    Public Function InfoControlloIncassi_ItemListC(ByVal Token As String, ByVal Filter As String, ByVal Sort As String, ByVal InfoAgg As InfoCtrlIncassi_InfoAggiuntive) As Byte()
        Dim IDInfoCtrlIncasso As Long
        Dim AliqIVA As Decimal
        Dim IDCircuitoCashless As Integer
        ' Bit test on the flags value: for example, InfoAgg = 1 sets AddFatturato to True and
        ' InfoAgg = 0 sets it to False.
        Dim AddFatturato As Boolean = (InfoAgg And InfoCtrlIncassi_InfoAggiuntive.RiepilogoIVAFattScontrino) <> 0

        Dim dt As DataTable = Nothing
        ' When the token is rejected, dt stays Nothing and that Nothing is what gets compressed at
        ' the end.
        If CheckToken(Token) Then
            Using InfoCtrlIncassi As New InfoCtrlIncassi(My.Settings.DBParams)
                dt = InfoCtrlIncassi.ItemList(Nothing, Filter, Sort, Nothing, Nothing)
                dt.TableName = "InfoControlloIncassi"

                Using AliquoteIVA As New AliquoteIVA(My.Settings.DBParams)
                    For Each AliqIVA In AliquoteIVA.GetAliquote()
                        ' Each added column defaults to 0D, so an aliquota with no detail row for
                        ' a header shows 0 instead of DBNull. The FAIVA column is added right
                        ' after its AIVA twin only when AddFatturato is set.
                        dt.Columns.Add(New DataColumn($"AIVA{AliqIVA.ToString("#0.##", System.Globalization.CultureInfo.InvariantCulture)}", GetType(Decimal)) With {.DefaultValue = 0D})
                        If AddFatturato Then dt.Columns.Add(New DataColumn($"FAIVA{AliqIVA.ToString("#0.##", System.Globalization.CultureInfo.InvariantCulture)}", GetType(Decimal)) With {.DefaultValue = 0D})
                    Next
                End Using

                Using CircCashless As New CircuitiCashless(My.Settings.DBParams)
                    Dim CircuitoCashlessCol As String, TotaleExpr As String = String.Empty
                    ' Circuit IDs come in "Codice" order. While the loop adds one CC column per
                    ' ID, it also builds the sum expression: IDs 3 and 7 give "[CC3]+[CC7]".
                    For Each IDCircuitoCashless In CircCashless.GetItemIDs(Nothing, "Codice", 0)
                        CircuitoCashlessCol = $"CC{IDCircuitoCashless}"
                        dt.Columns.Add(New DataColumn(CircuitoCashlessCol, GetType(Decimal)) With {.DefaultValue = 0D})
                        If Not String.IsNullOrEmpty(TotaleExpr) Then TotaleExpr &= "+"
                        TotaleExpr &= $"[{CircuitoCashlessCol}]"
                    Next
                    ' A computed column that DataTable evaluates from TotaleExpr. If there are no
                    ' circuits, TotaleExpr stays empty, so the column has no expression and keeps
                    ' its default 0.
                    dt.Columns.Add(New DataColumn("TotaleCricuitiCashless", GetType(Decimal)) With {.DefaultValue = 0D, .Expression = TotaleExpr})
                End Using

                '******************************************
                ' Recupera IVA dettaglio per tutti gli Info Incassi
                Dim IVA_Dett As DataTable

                ' Looked up below with Rows.Find({IDInfoCtrlIncasso, aliquota}). Find needs the
                ' returned table to have a primary key on those two columns in that order,
                ' otherwise it throws.
                Using IVA_InfoCtrlIncassi As New InfoCtrlIncassi_AliquoteIVA(My.Settings.DBParams)
                    IVA_Dett = IVA_InfoCtrlIncassi.ItemList(Nothing, Filter, Nothing, Nothing, Nothing)
                End Using

                '******************************************
                ' Recupera circuiti cashless dettaglio per tutti gli Info Incassi
                Dim CC_Dett As DataTable
                ' Same rule as for IVA_Dett: the primary key must be (IDInfoCtrlIncasso, circuit
                ' ID), matching the Find call in the loop.
                Using CC_InfoCtrlIncassi As New InfoCtrlIncassi_CircuitiCashless(My.Settings.DBParams)
                    CC_Dett = CC_InfoCtrlIncassi.ItemList(Nothing, Filter, Nothing, Nothing, Nothing)
                End Using

                '******************************************
                ' Recupera IVA fatturata da scontrino per tutti gli Info Incassi
                Dim FAIVA_Dett As DataTable = Nothing
                ' FAIVA_Dett is loaded only when AddFatturato is set. The FAIVA and NumFatt
                ' branches below run only in that case too, so it is never read while Nothing.
                If AddFatturato Then
                    Using FAIVA_InfoCtrlIncassi As New InfoCtrlIncassi_AliquotaIVAFattScontrino(My.Settings.DBParams)
                        FAIVA_Dett = FAIVA_InfoCtrlIncassi.ItemList(Nothing, Filter, Nothing, Nothing, Nothing)
                    End Using
                End If

                ' NumFattMin/NumFattMax default to 0. That value stays for rows whose IDRegCassa
                ' is -1, because those rows are skipped when filling.
                dt.Columns.Add(New DataColumn("SaldoCassa", GetType(Decimal)) With {.DefaultValue = 0D})
                If AddFatturato Then
                    dt.Columns.Add(New DataColumn("NumFattMin", GetType(Integer)) With {.DefaultValue = 0})
                    dt.Columns.Add(New DataColumn("NumFattMax", GetType(Integer)) With {.DefaultValue = 0})
                End If
                Dim r As DataRow
                ' For each header row, the key values are read once, then every column is checked
                ' by name prefix to decide which detail table feeds it.
                For i As Integer = 0 To dt.Rows.Count - 1
                    r = dt.Rows(i)
                    IDInfoCtrlIncasso = r("IDInfoCtrlIncasso")
                    Dim IDPV As Integer = r("IDPV")
                    Dim IDRegCassa As Integer = r("IDRegCassa")
                    Dim DTData As DateTime = r("Data")

                    For j As Integer = 0 To dt.Columns.Count - 1
                        Dim col As DataColumn = dt.Columns(j)
                        If col.ColumnName.StartsWith("AIVA") Then
                            ' Strips the four-character prefix and parses the rest invariantly:
                            ' "AIVA5.5" gives 5.5D, which then serves as the second key part for
                            ' Find. The cell keeps its default 0 when no detail row exists.
                            AliqIVA = Decimal.Parse(col.ColumnName.Remove(0, 4), System.Globalization.CultureInfo.InvariantCulture)
                            Dim dr As DataRow = IVA_Dett.Rows.Find({IDInfoCtrlIncasso, AliqIVA})
                            If dr IsNot Nothing Then
                                r(col.ColumnName) = dr("Importo")
                            End If
                        End If
                        ' "FAIVA…" does not start with "AIVA", so these columns never enter the
                        ' AIVA branch above. Here the prefix stripped is five characters long.
                        If col.ColumnName.StartsWith("FAIVA") Then
                            AliqIVA = Decimal.Parse(col.ColumnName.Remove(0, 5), System.Globalization.CultureInfo.InvariantCulture)
                            Dim dr As DataRow = FAIVA_Dett.Rows.Find({IDInfoCtrlIncasso, AliqIVA})
                            If dr IsNot Nothing Then
                                r(col.ColumnName) = dr("Importo")
                            End If
                        End If
                        If col.ColumnName.StartsWith("CC") Then
                            ' "CC12" gives 12. This branch handles any column whose name starts
                            ' with "CC", including header columns from ItemList if any carry that
                            ' prefix.
                            IDCircuitoCashless = Integer.Parse(col.ColumnName.Remove(0, 2))
                            Dim dr As DataRow = CC_Dett.Rows.Find({IDInfoCtrlIncasso, IDCircuitoCashless})
                            If dr IsNot Nothing Then
                                r(col.ColumnName) = dr("Importo")
                            End If
                        End If
                        If AddFatturato Then
                            ' Aggregates over FAIVA_Dett rows with the same IDPV, IDRegCassa and
                            ' day, e.g. "IDPV = 4 AND IDRegCassa = 2 AND Data = '<dd/MM/yyyy>'".
                            ' If no row matches, Compute returns DBNull and the cell becomes null
                            ' instead of 0.
                            If IDRegCassa <> -1 AndAlso col.ColumnName.Equals("NumFattMin") Then
                                Dim expr As String = $"{NameOf(IDPV)} = {IDPV} AND {NameOf(IDRegCassa)} = {IDRegCassa} AND Data = '{DTData:dd/MM/yyyy}'"
                                r(col.ColumnName) = FAIVA_Dett.Compute("MIN(NumFattMin)", expr)
                            End If
                            If IDRegCassa <> -1 AndAlso col.ColumnName.Equals("NumFattMax") Then
                                Dim expr As String = $"{NameOf(IDPV)} = {IDPV} AND {NameOf(IDRegCassa)} = {IDRegCassa} AND Data = '{DTData:dd/MM/yyyy}'"
                                r(col.ColumnName) = FAIVA_Dett.Compute("MAX(NumFattMax)", expr)
                            End If
                        End If
                    Next
                Next
            End Using
        End If

        ' Uses the plain DataTable compression (not the JSON variant), so clients must decompress
        ' this method's result accordingly.
        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

    ''' <summary>
    ''' Takes a compressed table with the column layout produced by InfoControlloIncassi_ItemListC.
    ''' Header rows are matched on (IDPV, IDRegCassa, Data). Only AIVA* and CC* columns are written
    ''' as details; FAIVA*, NumFatt*, SaldoCassa and the total column match neither prefix and are
    ''' ignored. Changes are appended to the LogModifiche text, which is saved only after the header
    ''' exists, because it needs the header ID.
    ''' </summary>
    <WebMethod()>
    Public Sub InfoControlloIncassi_Save(ByVal Token As String, ByVal Info As Byte())
        If Not CheckToken(Token) Then Exit Sub

        Dim dt As DataTable = New Crono.Shared.SevenZipCompress().UncompressDatatable(Info, Nothing)

        Dim infoIncassi As New InfoCtrlIncassi.InfoCtrlIncasso
        Dim infoIncassiInUso As New InfoCtrlIncassi.InfoCtrlIncasso

        Dim IVA_CurrRow As New InfoCtrlIncassi_AliquoteIVA.InfoCtrlIncasso_AliquoteIVA
        Dim IVA_InUso As New InfoCtrlIncassi_AliquoteIVA.InfoCtrlIncasso_AliquoteIVA

        Dim CC_CurrRow As New InfoCtrlIncassi_CircuitiCashless.InfoCtrlIncasso_CircuitiCashless
        Dim CC_InUso As New InfoCtrlIncassi_CircuitiCashless.InfoCtrlIncasso_CircuitiCashless

        Using InfoCtrlIncassi As New InfoCtrlIncassi(My.Settings.DBParams)
            Using IVA_InfoCtrlIncassi As New InfoCtrlIncassi_AliquoteIVA(My.Settings.DBParams)
                Using CC_InfoCtrlIncassi As New InfoCtrlIncassi_CircuitiCashless(My.Settings.DBParams)
                    For Each r As DataRow In dt.Rows
                        ' Both holders are reset at the start of each row, so values from the
                        ' previous row never carry into a new record or its comparisons.
                        infoIncassi.SetDefault()
                        infoIncassiInUso.SetDefault()

                        infoIncassi.IDPV = r("IDPV")
                        infoIncassi.IDRegCassa = r("IDRegCassa")
                        infoIncassi.Data = r("Data")

                        ' The returned ID picks the path. Above zero, the stored record is loaded
                        ' and also assigned to infoIncassiInUso for the comparisons below. Below
                        ' zero, AddItem runs. Exactly zero loads nothing but still goes to
                        ' UpdItem.
                        infoIncassi.ID = InfoCtrlIncassi.GetItemID(infoIncassi.IDPV, infoIncassi.IDRegCassa, infoIncassi.Data)
                        If infoIncassi.ID > 0 Then
                            infoIncassi = InfoCtrlIncassi.GetItem(infoIncassi.ID)
                            infoIncassiInUso = infoIncassi
                        End If

                        ' Incoming values overwrite the record's fields. LogModifiche is taken
                        ' from the client's row, so the log built below starts from the client's
                        ' text.
                        infoIncassi.Corrispettivo = r("Corrispettivo")
                        infoIncassi.SaldoCassaIniziale = r("SaldoCassaIniziale")
                        infoIncassi.VersamentiBanca = r("VersamentiBanca")
                        infoIncassi.UsciteCassa = r("UsciteCassa")
                        infoIncassi.InfoVerificate = r("FLInfoVerificate")
                        infoIncassi.LogModifiche = r("LogModifiche").ToString()
                        infoIncassi.Nota = r("Nota").ToString.Trim()

                        ' The detail rows below use infoIncassi.ID as it stands after this call,
                        ' so a new header needs its ID at this point.
                        If infoIncassi.ID < 0 Then
                            InfoCtrlIncassi.AddItem(infoIncassi)
                        Else
                            InfoCtrlIncassi.UpdItem(infoIncassi)
                        End If

                        Dim LogModifiche As String = infoIncassi.LogModifiche

                        ' Each logged change is one line, "dd-MM-yyyy HH:mm:ss - <field> old ->
                        ' new", joined by vbNewLine. The amounts use "#,##0.00" in the current
                        ' culture, so 1234.5 prints as "1,234.50" in en-US and "1.234,50" in
                        ' it-IT.
                        If infoIncassi.Corrispettivo <> infoIncassiInUso.Corrispettivo Then
                            If Not String.IsNullOrEmpty(LogModifiche) Then LogModifiche &= vbNewLine
                            LogModifiche &= $"{Now:dd-MM-yyyy HH:mm:ss} - Corrispettivo {infoIncassiInUso.Corrispettivo:#,##0.00} -> {infoIncassi.Corrispettivo:#,##0.00}"
                        End If
                        ' Unlike Corrispettivo, this field and the next two are logged only when
                        ' the compared value is nonzero, so a change starting from 0 leaves no log
                        ' line.
                        If infoIncassiInUso.SaldoCassaIniziale <> 0 AndAlso infoIncassi.SaldoCassaIniziale <> infoIncassiInUso.SaldoCassaIniziale Then
                            If Not String.IsNullOrEmpty(LogModifiche) Then LogModifiche &= vbNewLine
                            LogModifiche &= $"{Now:dd-MM-yyyy HH:mm:ss} - Saldo Cassa Iniziale {infoIncassiInUso.SaldoCassaIniziale:#,##0.00} -> {infoIncassi.SaldoCassaIniziale:#,##0.00}"
                        End If
                        If infoIncassiInUso.VersamentiBanca <> 0 AndAlso infoIncassi.VersamentiBanca <> infoIncassiInUso.VersamentiBanca Then
                            If Not String.IsNullOrEmpty(LogModifiche) Then LogModifiche &= vbNewLine
                            LogModifiche &= $"{Now:dd-MM-yyyy HH:mm:ss} - Versamenti Banca {infoIncassiInUso.VersamentiBanca:#,##0.00} -> {infoIncassi.VersamentiBanca:#,##0.00}"
                        End If
                        If infoIncassiInUso.UsciteCassa <> 0 AndAlso infoIncassi.UsciteCassa <> infoIncassiInUso.UsciteCassa Then
                            If Not String.IsNullOrEmpty(LogModifiche) Then LogModifiche &= vbNewLine
                            LogModifiche &= $"{Now:dd-MM-yyyy HH:mm:ss} - Uscite Cassa {infoIncassiInUso.UsciteCassa:#,##0.00} -> {infoIncassi.UsciteCassa:#,##0.00}"
                        End If

                        For Each col As DataColumn In dt.Columns
                            ' Rebuilds one detail row per AIVA column. The aliquota is parsed from
                            ' the column name in the same way as in
                            ' InfoControlloIncassi_ItemListC.
                            If col.ColumnName.StartsWith("AIVA") Then
                                IVA_CurrRow.SetDefault()
                                IVA_CurrRow.IDInfoCtrlIncasso = infoIncassi.ID
                                IVA_CurrRow.Aliquota = Decimal.Parse(col.ColumnName.Remove(0, 4), System.Globalization.CultureInfo.InvariantCulture)
                                IVA_CurrRow.Importo = r(col.ColumnName)

                                ' The compared row is fetched by (header ID, aliquota). A
                                ' difference is logged even when the stored Importo is 0, unlike
                                ' the CC branch below.
                                IVA_InUso = IVA_InfoCtrlIncassi.GetItem(IVA_CurrRow.IDInfoCtrlIncasso, IVA_CurrRow.Aliquota)
                                If IVA_InUso.Importo <> IVA_CurrRow.Importo Then
                                    If Not String.IsNullOrEmpty(LogModifiche) Then LogModifiche &= vbNewLine
                                    LogModifiche &= $"{Now:dd-MM-yyyy HH:mm:ss} - IVA {IVA_InUso.Aliquota:#0.##}% {IVA_InUso.Importo:#,##0.00} -> {IVA_CurrRow.Importo:#,##0.00}"
                                End If
                                ' AddItem is called for every AIVA column on every row, whether or
                                ' not the amount changed.
                                IVA_InfoCtrlIncassi.AddItem(IVA_CurrRow)
                            ElseIf col.ColumnName.StartsWith("CC") Then
                                CC_CurrRow.SetDefault()
                                CC_CurrRow.IDInfoCtrlIncasso = infoIncassi.ID
                                CC_CurrRow.IDCircuitoCassless = Integer.Parse(col.ColumnName.Remove(0, 2))
                                CC_CurrRow.Importo = r(col.ColumnName)

                                CC_InUso = CC_InfoCtrlIncassi.GetItem(CC_CurrRow.IDInfoCtrlIncasso, CC_CurrRow.IDCircuitoCassless)
                                ' A circuit change is logged only when the fetched Importo is
                                ' nonzero. The line is labelled with DescrCircuitoCashless from
                                ' the fetched row.
                                If CC_InUso.Importo <> 0 AndAlso CC_InUso.Importo <> CC_CurrRow.Importo Then
                                    If Not String.IsNullOrEmpty(LogModifiche) Then LogModifiche &= vbNewLine
                                    LogModifiche &= $"{Now:dd-MM-yyyy HH:mm:ss} - {CC_InUso.DescrCircuitoCashless} {CC_InUso.Importo:#,##0.00} -> {CC_CurrRow.Importo:#,##0.00}"
                                End If
                                ' As with the aliquota rows, AddItem runs for every CC column
                                ' regardless of change.
                                CC_InfoCtrlIncassi.AddItem(CC_CurrRow)
                            End If
                        Next

                        ' The log is written only if this row added text, so unchanged rows cause
                        ' no extra update.
                        If LogModifiche <> infoIncassi.LogModifiche Then InfoCtrlIncassi.UpdLogModifiche(infoIncassi.ID, LogModifiche)
                    Next
                End Using
            End Using
        End Using
    End Sub

#End Region

#Region "ARTICOLI GIACENZE"

    ''' <summary>
    ''' Counts distinct IDArt that have QtaGiacenza or QtaMisuraGiacenza above zero for the given
    ''' IDPV values, then turns the count into pages. IDsPV needs at least one element, because it
    ''' becomes the SQL IN list. Filter is applied through a subquery on viewArticolo.
    ''' </summary>
    <WebMethod()>
    Public Function ArticoliGiacenze_GetPageCount(ByVal Token As String, ByVal MaxPageRows As Integer, ByVal IDsPV As Collection(Of Integer), ByVal Filter As String) As Integer
        If Not CheckToken(Token) Then Return 0

        Using SQL As SqlConnection = New MSSqlServer().OpenDBConn(My.Settings.DBParams, 400, 120)

            Dim CountSQL = $"SELECT COUNT(DISTINCT {NameOf(ArticoloPuntoVendita.IDArt)}) FROM viewArticolo_PuntoVendita_Contatori " &
                           $" WHERE {NameOf(ArticoloPuntoVendita.IDPV)} IN ({String.Join(",", IDsPV)}) " &
                           $"AND ({NameOf(ArticoloPuntoVendita.QtaGiacenza)} > 0 OR {NameOf(ArticoloPuntoVendita.QtaMisuraGiacenza)} > 0)"
            If Not String.IsNullOrEmpty(Filter) Then
                ' The base query already contains WHERE, so this always appends " AND ".
                CountSQL &= If(CountSQL.Contains("WHERE"), " AND ", " WHERE ")
                CountSQL &= $"{NameOf(ArticoloPuntoVendita.IDArt)} IN (SELECT {NameOf(Articolo.IDArt)} FROM {NameOf(viewArticolo)} WHERE {Filter})"
            End If

            Dim Count As Integer = New MSSqlServer().ExecuteScalar(CountSQL, SQL)
            If Count > 0 Then
                ' Integer division plus one page for any remainder: 45 rows with 20 per page gives
                ' 2 remainder 5, so 3 pages; 40 rows gives exactly 2. A count of 0 returns 0
                ' without dividing. MaxPageRows = 0 with a nonzero count raises
                ' DivideByZeroException.
                Dim Pages As Integer = Count \ MaxPageRows
                If (Count Mod MaxPageRows) = 0 Then
                    Return Pages
                Else
                    Return Pages + 1
                End If
            Else
                Return 0
            End If
        End Using
    End Function

    ''' <summary>
    ''' Works in two steps. First, a ROW_NUMBER query picks the IDArt values of the requested page,
    ''' using the same quantity predicate as GetPageCount. Second, those IDs and the IDPV values are
    ''' passed to a stored procedure, which returns the result table. PageNumber is 1-based. Filter
    ''' and Sort are applied to Articolo directly, and Sort defaults to Descrizione.
    ''' </summary>
    <WebMethod()>
    Public Function ArticoliGiacenze_ItemListC(ByVal Token As String, ByVal IDsPV As Collection(Of Integer), ByVal Filter As String, ByVal Sort As String, ByVal PageNumber As Integer, ByVal MaxPageRows As Integer) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Dim MSSQL As New MSSqlServer()
            Using SQL As SqlConnection = MSSQL.OpenDBConn(My.Settings.DBParams, 400, 120)
                If String.IsNullOrEmpty(Sort) Then Sort = NameOf(Articolo.Descrizione)
                Dim cmd As String = $"SELECT {NameOf(Articolo.IDArt)}, ROW_NUMBER() OVER (ORDER BY {Sort}) AS RowNum FROM {NameOf(Articolo)}"
                If Not String.IsNullOrEmpty(Filter) Then cmd &= $" WHERE ({Filter})"
                cmd &= If(cmd.Contains("WHERE"), " AND ", " WHERE ")
                cmd &= $"{NameOf(Articolo.IDArt)} IN (SELECT {NameOf(ArticoloPuntoVendita.IDArt)} FROM viewArticolo_PuntoVendita_Contatori " &
                       $"WHERE {NameOf(ArticoloPuntoVendita.IDPV)} IN ({String.Join(",", IDsPV)}) " &
                       $"AND ({NameOf(ArticoloPuntoVendita.QtaGiacenza)} > 0 OR {NameOf(ArticoloPuntoVendita.QtaMisuraGiacenza)} > 0))"
                ' Page bounds are inclusive: page 3 with 20 rows per page gives RowNum 41 to 60.
                ' Page 0 or below gives a range that matches no rows.
                Dim minR As Integer = MaxPageRows * (PageNumber - 1) + 1
                Dim maxR As Integer = minR + MaxPageRows - 1
                ' Rows are numbered inside the CTE and then cut to the page, ordered by RowNum, so
                ' IDArts keeps the Sort order.
                cmd = $"WITH tmp AS ({cmd}) SELECT {NameOf(Articolo.IDArt)} FROM tmp WHERE RowNum BETWEEN {minR} AND {maxR} ORDER BY RowNum"

                Dim IDArts As New Collection(Of Integer)
                Using r As SqlDataReader = MSSQL.ExecuteReader(cmd, SQL, CommandBehavior.SingleResult, 360)
                    While r.Read
                        IDArts.Add(r(NameOf(Articolo.IDArt)))
                    End While
                End Using

                ' The procedure takes a fixed 30 IDPV slots. Unused slots get -1, and only the
                ' first 30 entries of IDsPV are sent. @IDs is the page's IDArt list joined with
                ' commas, e.g. "12,57,90", or empty when the page has no rows.
                Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspArticoliGiacenzePuntiVenditaWS", Nothing, Nothing)
                SQLSP.ParamNames = {"@IDPV1", "@IDPV2", "@IDPV3", "@IDPV4", "@IDPV5",
                                "@IDPV6", "@IDPV7", "@IDPV8", "@IDPV9", "@IDPV10",
                                "@IDPV11", "@IDPV12", "@IDPV13", "@IDPV14", "@IDPV15",
                                "@IDPV16", "@IDPV17", "@IDPV18", "@IDPV19", "@IDPV20",
                                "@IDPV21", "@IDPV22", "@IDPV23", "@IDPV24", "@IDPV25",
                                "@IDPV26", "@IDPV27", "@IDPV28", "@IDPV29", "@IDPV30",
                                "@IDs"}
                SQLSP.ParamValues = {If(IDsPV.Count >= 1, IDsPV(0), -1),
                                 If(IDsPV.Count >= 2, IDsPV(1), -1),
                                 If(IDsPV.Count >= 3, IDsPV(2), -1),
                                 If(IDsPV.Count >= 4, IDsPV(3), -1),
                                 If(IDsPV.Count >= 5, IDsPV(4), -1),
                                 If(IDsPV.Count >= 6, IDsPV(5), -1),
                                 If(IDsPV.Count >= 7, IDsPV(6), -1),
                                 If(IDsPV.Count >= 8, IDsPV(7), -1),
                                 If(IDsPV.Count >= 9, IDsPV(8), -1),
                                 If(IDsPV.Count >= 10, IDsPV(9), -1),
                                 If(IDsPV.Count >= 11, IDsPV(10), -1),
                                 If(IDsPV.Count >= 12, IDsPV(11), -1),
                                 If(IDsPV.Count >= 13, IDsPV(12), -1),
                                 If(IDsPV.Count >= 14, IDsPV(13), -1),
                                 If(IDsPV.Count >= 15, IDsPV(14), -1),
                                 If(IDsPV.Count >= 16, IDsPV(15), -1),
                                 If(IDsPV.Count >= 17, IDsPV(16), -1),
                                 If(IDsPV.Count >= 18, IDsPV(17), -1),
                                 If(IDsPV.Count >= 19, IDsPV(18), -1),
                                 If(IDsPV.Count >= 20, IDsPV(19), -1),
                                 If(IDsPV.Count >= 21, IDsPV(20), -1),
                                 If(IDsPV.Count >= 22, IDsPV(21), -1),
                                 If(IDsPV.Count >= 23, IDsPV(22), -1),
                                 If(IDsPV.Count >= 24, IDsPV(23), -1),
                                 If(IDsPV.Count >= 25, IDsPV(24), -1),
                                 If(IDsPV.Count >= 26, IDsPV(25), -1),
                                 If(IDsPV.Count >= 27, IDsPV(26), -1),
                                 If(IDsPV.Count >= 28, IDsPV(27), -1),
                                 If(IDsPV.Count >= 29, IDsPV(28), -1),
                                 If(IDsPV.Count >= 30, IDsPV(29), -1),
                              String.Join(",", IDArts)}

                dt = MSSQL.GetDataTable(SQLSP, SQL, "ArtsGiacenzePivot", Nothing, True, Nothing)
            End Using
            MSSQL = Nothing
        End If

        ' Uses the JSON compression, unlike most table methods in this class.
        Return New Crono.Shared.SevenZipCompress().CompressJSonDataTable(dt)
    End Function

    ''' <summary>
    ''' Stores the Valore flag for the article through Articoli.SetFLArtGiacPV_Preferito. A rejected
    ''' token does nothing and raises no error.
    ''' </summary>
    <WebMethod()>
    Public Sub ArticoliGiacenze_SetArtPreferito(ByVal Token As String, ByVal IDArt As Integer, ByVal Valore As Boolean)
        If CheckToken(Token) Then
            Using Articoli As New Crono.Anag.Articoli.Articoli(My.Settings.DBParams)
                Articoli.SetFLArtGiacPV_Preferito(IDArt, Valore)
            End Using
        End If
    End Sub

#End Region

#Region "EDRAWERS"

    ''' <summary>
    ''' Like EDrawerTrans_ItemListC, this passes NameOf(PuntoVendita) as the fifth ItemList argument
    ''' instead of setting TableName afterwards, and returns JSON-compressed data.
    ''' </summary>
    <WebMethod()>
    Public Function EDrawers_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing
        If CheckToken(Token) Then
            Using EDrawers As New EDrawers(My.Settings.DBParams)
                dt = EDrawers.ItemList(Fields, Filter, Sort, Nothing, NameOf(PuntoVendita))
            End Using
        End If
        Return New Crono.Shared.SevenZipCompress().CompressJSonDataTable(dt)
    End Function

    ''' <summary>
    ''' Same pattern as EDrawers_ItemListC, applied to EDrawerTransactions.
    ''' </summary>
    <WebMethod()>
    Public Function EDrawerTrans_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing
        If CheckToken(Token) Then
            Using DocEDrawerTrans As New EDrawerTransactions(My.Settings.DBParams)
                dt = DocEDrawerTrans.ItemList(Fields, Filter, Sort, Nothing, NameOf(PuntoVendita))
            End Using
        End If
        Return New Crono.Shared.SevenZipCompress().CompressJSonDataTable(dt)
    End Function

#End Region

#Region "ALIQUOTE IVA"

    ''' <summary>
    ''' Sets TableName to "AliquotaIVA" after loading, then returns plain DataTable compression. On
    ''' a rejected token dt stays Nothing.
    ''' </summary>
    <WebMethod()>
    Public Function AliquoteIVA_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using AliquoteIVA As New AliquoteIVA(My.Settings.DBParams)
                dt = AliquoteIVA.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                dt.TableName = "AliquotaIVA"
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "CIRCUITI CASHLESS"

    ''' <summary>
    ''' Returns the circuit list whose IDs InfoControlloIncassi_ItemListC turns into its CC* column
    ''' names. The table is named "CircuitoCashless".
    ''' </summary>
    <WebMethod()>
    Public Function CircuitiCashless_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using CC As New CircuitiCashless(My.Settings.DBParams)
                dt = CC.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                dt.TableName = "CircuitoCashless"
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "PUNTI VENDITA"

    ''' <summary>
    ''' Loads the PuntiVendita list, names the table "PuntoVendita", and returns it with plain
    ''' DataTable compression.
    ''' </summary>
    <WebMethod()>
    Public Function PuntiVendita_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using PV As New PuntiVendita(My.Settings.DBParams)
                dt = PV.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                dt.TableName = "PuntoVendita"
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

    ''' <summary>
    ''' A rejected token returns an empty collection, so callers cannot tell it apart from a filter
    ''' that matches nothing.
    ''' </summary>
    <WebMethod()>
    Public Function PuntiVendita_GetItemCodes(ByVal Token As String, ByVal Filter As String, ByVal Sort As String, ByVal TopN As Integer) As Collection(Of String)
        If CheckToken(Token) Then
            Using PV As New PuntiVendita(My.Settings.DBParams)
                Return PV.GetItemCodes(Filter, Sort, TopN, False)
            End Using
        Else
            Return New Collection(Of String)
        End If
    End Function

    ''' <summary>
    ''' Same contract as PuntiVendita_GetItemCodes, but returns IDs; TopN is passed through
    ''' unchanged.
    ''' </summary>
    <WebMethod()>
    Public Function PuntiVendita_GetItemIDs(ByVal Token As String, ByVal Filter As String, ByVal Sort As String, ByVal TopN As Integer) As Collection(Of Integer)
        If CheckToken(Token) Then
            Using PV As New PuntiVendita(My.Settings.DBParams)
                Return PV.GetItemIDs(Filter, Sort, TopN)
            End Using
        Else
            Return New Collection(Of Integer)
        End If
    End Function

#End Region

#Region "PRODUTTORI"

    ''' <summary>
    ''' Passes NameOf(Produttore) as the fifth ItemList argument and sets no TableName afterwards.
    ''' </summary>
    <WebMethod()>
    Public Function Produttori_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using Produttori As New Produttori(My.Settings.DBParams)
                dt = Produttori.ItemList(Fields, Filter, Sort, Nothing, NameOf(Produttore))
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "GRUPPI ARTICOLI"

    ''' <summary>
    ''' Names the table "GruppoArticoli" and returns plain DataTable compression.
    ''' </summary>
    <WebMethod()>
    Public Function GruppiArticoli_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using Gruppi As New GruppiArticoli(My.Settings.DBParams)
                dt = Gruppi.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                dt.TableName = "GruppoArticoli"
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "FORNITORI"

    ''' <summary>
    ''' Names the table "Fornitore" and returns plain DataTable compression.
    ''' </summary>
    <WebMethod()>
    Public Function Fornitori_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using Fornitori As New Fornitori(My.Settings.DBParams)
                dt = Fornitori.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                dt.TableName = "Fornitore"
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "REPARTI CASSA"

    ''' <summary>
    ''' Names the table "RepartiCassa" and returns plain DataTable compression.
    ''' </summary>
    <WebMethod()>
    Public Function RepartiCassa_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using RepartiCassa As New RepartiCassa(My.Settings.DBParams)
                dt = RepartiCassa.ItemList(Fields, Filter, Sort, Nothing, Nothing)
                dt.TableName = "RepartiCassa"
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "CATEGORIE"

    ''' <summary>
    ''' Passes NameOf(Categoria) as the fifth ItemList argument, like Produttori_ItemListC.
    ''' </summary>
    <WebMethod()>
    Public Function Categorie_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using Categorie As New Categorie(My.Settings.DBParams)
                dt = Categorie.ItemList(Fields, Filter, Sort, Nothing, NameOf(Categoria))
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

    ''' <summary>
    ''' Uses the ItemList overload that takes IDRepCassa and no Filter, then names the table
    ''' "Categoria".
    ''' </summary>
    <WebMethod()>
    Public Function Categorie_IDRepCassa_ItemListC(ByVal Token As String, ByVal IDRepCassa As Integer, ByVal Fields() As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using Categorie As New Categorie(My.Settings.DBParams)
                dt = Categorie.ItemList(IDRepCassa, Fields, Sort)
                dt.TableName = "Categoria"
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "CLASSI"

    ''' <summary>
    ''' Passes NameOf(Classe) as the fifth ItemList argument and sets no TableName.
    ''' </summary>
    <WebMethod()>
    Public Function Classi_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using Classi As New Classi(My.Settings.DBParams)
                dt = Classi.ItemList(Fields, Filter, Sort, Nothing, NameOf(Classe))
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "SOTTOCLASSI"

    ''' <summary>
    ''' Passes NameOf(SottoClasse) as the fifth ItemList argument and sets no TableName.
    ''' </summary>
    <WebMethod()>
    Public Function SottoClassi_ItemListC(ByVal Token As String, ByVal Fields() As String, ByVal Filter As String, ByVal Sort As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Using SottoClassi As New SottoClassi(My.Settings.DBParams)
                dt = SottoClassi.ItemList(Fields, Filter, Sort, Nothing, NameOf(SottoClasse))
            End Using
        End If

        Return New Crono.Shared.SevenZipCompress().CompressDataTable(dt)
    End Function

#End Region

#Region "EDRAWERS"

    ''' <summary>
    ''' Returns Collection(Of Integer) and forwards SortFields, TopN and Distinct to
    ''' EDrawers.GetItemCodes unchanged. A rejected token returns an empty collection.
    ''' </summary>
    <WebMethod()>
    Public Function EDrawers_GetItemCodes(ByVal Token As String, ByVal Filter As String, ByVal Sort As String, ByVal SortFields() As String, ByVal TopN As Integer, ByVal Distinct As Boolean) As Collection(Of Integer)
        If CheckToken(Token) Then
            Using EDrawers As New EDrawers(My.Settings.DBParams)
                Return EDrawers.GetItemCodes(Filter, Sort, SortFields, TopN, Distinct)
            End Using
        Else
            Return New Collection(Of Integer)
        End If
    End Function

#End Region

#Region "EXEC SP"

    ''' <summary>
    ''' Param1 is decoded with the same date-keyed scheme used for the token, so it must be encoded
    ''' for the server's current date. The decoded text and Param2 to Param4 go straight to
    ''' GetDataTable, and the result is returned with JSON compression.
    ''' </summary>
    <WebMethod()>
    Public Function DTC(ByVal Token As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As Integer, ByVal Param4 As String) As Byte()
        Dim dt As DataTable = Nothing

        If CheckToken(Token) Then
            Dim MSSQL As New MSSqlServer()
            Using SQL As SqlConnection = MSSQL.OpenDBConn(My.Settings.DBParams, 400, 120)
                dt = MSSQL.GetDataTable(Stringhe.Decode(Param1, $"<TOKEN_KEY>@{Now.Date:yyyyMMdd}!"), SQL, Param2, Param3, Param4)
            End Using
            MSSQL = Nothing
        End If

        Return New Crono.Shared.SevenZipCompress().CompressJSonDataTable(dt)
    End Function

#End Region

#Region "SUB CLASSES"

#End Region

End Class
