' Stand-in for the maker's Crono.Doc library: the daily cash-control records of stores and tills, with their details.
Namespace Doc
    Public Class InfoCtrlIncassi
        Inherits Tabella(Of InfoCtrlIncassi.InfoCtrlIncasso, Long)

        Public Structure InfoCtrlIncasso
            Public ID As Long
            Public IDPV As Integer
            Public IDRegCassa As Integer
            Public Data As Date
            Public Corrispettivo As Decimal
            Public SaldoCassaIniziale As Decimal
            Public VersamentiBanca As Decimal
            Public UsciteCassa As Decimal
            Public InfoVerificate As Boolean
            Public LogModifiche As String
            Public Nota As String

            Public Sub SetDefault()
                ID = -1 : IDPV = -1 : IDRegCassa = -1 : Data = #1900-01-01# : Corrispettivo = 0 : SaldoCassaIniziale = 0 : VersamentiBanca = 0
                UsciteCassa = 0 : InfoVerificate = False : LogModifiche = String.Empty : Nota = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "InfoCtrlIncasso", "IDInfoCtrlIncasso")
        End Sub

        Protected Overrides Function Colonna(Campo As String) As String
            Return If(Campo = "InfoVerificate", "FLInfoVerificate", MyBase.Colonna(Campo))
        End Function

        Public Function GetItemID(IDPV As Integer, IDRegCassa As Integer, Data As Date) As Long
            Return CLng(If(Scalare("SELECT IDInfoCtrlIncasso FROM InfoCtrlIncasso WHERE IDPV = @p0 AND IDRegCassa = @p1 AND Data = @p2", IDPV, IDRegCassa, Data), -1L))
        End Function

        Public Sub UpdLogModifiche(ID As Long, Text As String)
            Esegui("UPDATE InfoCtrlIncasso SET LogModifiche = @p0 WHERE IDInfoCtrlIncasso = @p1", Text, ID)
        End Sub
    End Class

    ''' <summary>Gli importi per aliquota IVA di un controllo incassi; si leggono dalla vista con le colonne del controllo.</summary>
    Public Class InfoCtrlIncassi_AliquoteIVA
        Inherits Tabella(Of InfoCtrlIncassi_AliquoteIVA.InfoCtrlIncasso_AliquoteIVA, Long)

        Public Structure InfoCtrlIncasso_AliquoteIVA
            Public IDInfoCtrlIncasso As Long
            Public Aliquota As Decimal
            Public Importo As Decimal

            Public Sub SetDefault()
                IDInfoCtrlIncasso = -1 : Aliquota = 0 : Importo = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "InfoCtrlIncasso_AliquoteIVA", "IDInfoCtrlIncasso", "Aliquota")
            Vista = "viewInfoCtrlIncasso_AliquoteIVA"
        End Sub

        Public Overloads Function GetItem(ID As Long, Aliquota As Decimal) As InfoCtrlIncasso_AliquoteIVA
            Dim Riga As DataRow = Leggi($"SELECT * FROM {Vista} WHERE IDInfoCtrlIncasso = @p0 AND Aliquota = @p1", ID, Aliquota).Rows.Cast(Of DataRow).FirstOrDefault()
            Dim Item As InfoCtrlIncasso_AliquoteIVA = DaRiga(Riga)
            If Riga Is Nothing Then Item.Aliquota = Aliquota
            Return Item
        End Function

        Public Overrides Sub AddItem(ByRef Item As InfoCtrlIncasso_AliquoteIVA)
            Esegui("REPLACE INTO InfoCtrlIncasso_AliquoteIVA (IDInfoCtrlIncasso, Aliquota, Importo) VALUES (@p0, @p1, @p2)", Item.IDInfoCtrlIncasso, Item.Aliquota, Item.Importo)
        End Sub
    End Class

    ''' <summary>Gli importi per circuito cashless di un controllo incassi; si leggono dalla vista con le colonne del controllo.</summary>
    Public Class InfoCtrlIncassi_CircuitiCashless
        Inherits Tabella(Of InfoCtrlIncassi_CircuitiCashless.InfoCtrlIncasso_CircuitiCashless, Long)

        Public Structure InfoCtrlIncasso_CircuitiCashless
            Public IDInfoCtrlIncasso As Long
            Public IDCircuitoCassless As Integer
            Public Importo As Decimal
            Public DescrCircuitoCashless As String

            Public Sub SetDefault()
                IDInfoCtrlIncasso = -1 : IDCircuitoCassless = -1 : Importo = 0 : DescrCircuitoCashless = String.Empty
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "InfoCtrlIncasso_CircuitiCashless", "IDInfoCtrlIncasso", "IDCircuitoCashless")
            Vista = "viewInfoCtrlIncasso_CircuitiCashless"
        End Sub

        Protected Overrides Function Colonna(Campo As String) As String
            Return If(Campo = "IDCircuitoCassless", "IDCircuitoCashless", MyBase.Colonna(Campo))
        End Function

        Public Overloads Function GetItem(ID As Long, IDCircuitoCashless As Integer) As InfoCtrlIncasso_CircuitiCashless
            Dim Riga As DataRow = Leggi($"SELECT * FROM {Vista} WHERE IDInfoCtrlIncasso = @p0 AND IDCircuitoCashless = @p1", ID, IDCircuitoCashless).Rows.Cast(Of DataRow).FirstOrDefault()
            Dim Item As InfoCtrlIncasso_CircuitiCashless = DaRiga(Riga)
            If Riga Is Nothing Then Item.IDCircuitoCassless = IDCircuitoCashless
            Return Item
        End Function

        Public Overrides Sub AddItem(ByRef Item As InfoCtrlIncasso_CircuitiCashless)
            Esegui("REPLACE INTO InfoCtrlIncasso_CircuitiCashless (IDInfoCtrlIncasso, IDCircuitoCashless, Importo) VALUES (@p0, @p1, @p2)", Item.IDInfoCtrlIncasso, Item.IDCircuitoCassless, Item.Importo)
        End Sub
    End Class

    ''' <summary>Per controllo incassi e aliquota, le fatture fatte da scontrini: importo e numeri minimo e massimo.</summary>
    Public Class InfoCtrlIncassi_AliquotaIVAFattScontrino
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "viewInfoCtrlIncasso_AliquotaIVAFattScontrino", "IDInfoCtrlIncasso", "Aliquota")
        End Sub
    End Class
End Namespace
