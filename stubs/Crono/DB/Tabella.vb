' Stand-in for the maker's Crono libraries: the shared base of the table classes.
Imports System.Globalization
Imports System.Reflection

Namespace DB.SqlServer

    ''' <summary>
    ''' Una tabella (o la vista da cui si legge): elenchi e conteggi, una connessione per chiamata.
    ''' </summary>
    Public Class Tabella
        Implements IDisposable

        Protected ReadOnly DBParams As MSSqlServer.DBParams
        ''' <summary>La tabella su cui si scrive.</summary>
        Protected ReadOnly NomeTabella As String
        ''' <summary>La tabella o la vista da cui si legge.</summary>
        Protected Vista As String
        Protected ReadOnly Chiavi As String()

        Private Shared ReadOnly _Colonne As New Concurrent.ConcurrentDictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(DBParams As MSSqlServer.DBParams, NomeTabella As String, ParamArray Chiavi As String())
            Me.DBParams = DBParams
            Me.NomeTabella = NomeTabella
            Me.Vista = NomeTabella
            Me.Chiavi = Chiavi
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Protected Function Connetti() As SqlConnection
            Return New MSSqlServer().OpenDBConn(DBParams, 400, 120)
        End Function

        Private Shared Function Comando(Conn As SqlConnection, SQL As String, Valori As Object()) As SqlCommand
            Dim Cmd As New SqlCommand(SQL, Conn)
            For i As Integer = 0 To Valori.Length - 1
                Dim Valore As Object = Valori(i)
                If Valore Is Nothing Then
                    Valore = DBNull.Value
                ElseIf Valore.GetType().IsEnum Then
                    Valore = Convert.ChangeType(Valore, [Enum].GetUnderlyingType(Valore.GetType()))
                End If
                Cmd.Parameters.AddWithValue($"@p{i}", Valore)
            Next
            Return Cmd
        End Function

        ''' <summary>Esegue una SELECT con i valori come parametri @p0, @p1, …</summary>
        Protected Function Leggi(SQL As String, ParamArray Valori As Object()) As DataTable
            Return Leggi(SQL, Nothing, Nothing, Valori)
        End Function

        Protected Function Leggi(SQL As String, TableName As String, PrimaryKey As Object, Valori As Object()) As DataTable
            Using Conn As SqlConnection = Connetti(), Cmd As SqlCommand = Comando(Conn, SQL, Valori)
                Return MSSqlServer.Riempi(Cmd, If(TableName, NomeTabella), PrimaryKey, Chiavi)
            End Using
        End Function

        ''' <summary>Il primo valore della prima riga, Nothing se non c'è.</summary>
        Protected Function Scalare(SQL As String, ParamArray Valori As Object()) As Object
            Using Conn As SqlConnection = Connetti(), Cmd As SqlCommand = Comando(Conn, SQL, Valori)
                Dim Valore As Object = Cmd.ExecuteScalar()
                Return If(IsDBNull(Valore), Nothing, Valore)
            End Using
        End Function

        Protected Function Esegui(SQL As String, ParamArray Valori As Object()) As Integer
            Using Conn As SqlConnection = Connetti(), Cmd As SqlCommand = Comando(Conn, SQL, Valori)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        Protected Shared Function Dove(Filter As String) As String
            Return If(String.IsNullOrEmpty(Filter), String.Empty, $" WHERE {Filter}")
        End Function

        Protected Shared Function Ordina(Sort As String) As String
            Return If(String.IsNullOrEmpty(Sort), String.Empty, $" ORDER BY {Sort}")
        End Function

        Public Function ItemList(Optional Fields As String() = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing,
                                 Optional PrimaryKey As Object = Nothing, Optional TableName As String = Nothing) As DataTable
            Dim Campi As String = If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(", ", Fields))
            Return Leggi($"SELECT {Campi} FROM {Vista}{Dove(Filter)}{Ordina(Sort)}", If(TableName, Vista), PrimaryKey, {})
        End Function

        Public Function Count(Optional Filter As String = Nothing) As Integer
            Return CInt(Scalare($"SELECT COUNT(*) FROM {Vista}{Dove(Filter)}"))
        End Function

        ''' <summary>Le colonne di una tabella o vista, lette una volta.</summary>
        Protected Function Colonne(Nome As String) As HashSet(Of String)
            Return _Colonne.GetOrAdd(Nome, Function(n) New HashSet(Of String)(
                Leggi($"SELECT * FROM {n} WHERE 1 = 0").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), StringComparer.OrdinalIgnoreCase))
        End Function

    End Class

    ''' <summary>Una tabella con una chiave di tipo K: elenchi di ID e pagine.</summary>
    Public Class Tabella(Of K)
        Inherits Tabella

        Public Sub New(DBParams As MSSqlServer.DBParams, NomeTabella As String, ParamArray Chiavi As String())
            MyBase.New(DBParams, NomeTabella, Chiavi)
        End Sub

        Protected Function Elenco(SQL As String, ParamArray Valori As Object()) As Collection(Of K)
            Dim IDs As New Collection(Of K)
            For Each Riga As DataRow In Leggi(SQL, Valori).Rows
                IDs.Add(CType(Convert.ChangeType(Riga(0), GetType(K)), K))
            Next
            Return IDs
        End Function

        Public Function GetItemIDs(Filter As String, Sort As String, Optional TopN As Integer = 0) As Collection(Of K)
            Return Elenco($"SELECT {Chiavi(0)} FROM {Vista}{Dove(Filter)}{Ordina(If(Sort, Chiavi(0)))}{If(TopN > 0, " LIMIT @p0", String.Empty)}", TopN)
        End Function

        Public Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Filter As String, Sort As String) As Collection(Of K)
            Return Elenco($"SELECT {Chiavi(0)} FROM {Vista}{Dove(Filter)}{Ordina(If(Sort, Chiavi(0)))} LIMIT @p0 OFFSET @p1",
                          MaxPageRows, (PageNumber - 1) * MaxPageRows)
        End Function

        Public Function GetPageCount(MaxPageRows As Integer, Filter As String) As Integer
            Return CInt(Math.Ceiling(Count(Filter) / MaxPageRows))
        End Function

    End Class

    ''' <summary>
    ''' Una tabella i cui record sono strutture T: il campo ID è la prima colonna chiave, TimeStamp è TimeStampCol,
    ''' gli altri campi sono le colonne con lo stesso nome.
    ''' </summary>
    Public Class Tabella(Of T As Structure, K)
        Inherits Tabella(Of K)

        Private Shared ReadOnly Campi As FieldInfo() = GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Instance)

        Public Sub New(DBParams As MSSqlServer.DBParams, NomeTabella As String, ParamArray Chiavi As String())
            MyBase.New(DBParams, NomeTabella, Chiavi)
        End Sub

        ''' <summary>La colonna di un campo.</summary>
        Protected Overridable Function Colonna(Campo As String) As String
            Select Case Campo
                Case "ID" : Return Chiavi(0)
                Case "TimeStamp" : Return "TimeStampCol"
                Case Else : Return Campo
            End Select
        End Function

        ''' <summary>Un record con i valori di SetDefault.</summary>
        Public Shared Function Predefinito() As T
            Dim Item As ValueType = New T()
            GetType(T).GetMethod("SetDefault").Invoke(Item, Nothing)
            Return CType(Item, T)
        End Function

        ''' <summary>Il record dalla riga: i campi che non sono colonne restano come SetDefault li lascia.</summary>
        Protected Function DaRiga(Riga As DataRow) As T
            Dim Item As ValueType = Predefinito()
            If Riga IsNot Nothing Then
                For Each Campo As FieldInfo In Campi
                    Dim Nome As String = Colonna(Campo.Name)
                    If Riga.Table.Columns.Contains(Nome) AndAlso Not IsDBNull(Riga(Nome)) Then
                        Campo.SetValue(Item, Converti(Riga(Nome), Campo.FieldType))
                    End If
                Next
            End If
            Return CType(Item, T)
        End Function

        Protected Shared Function Converti(Valore As Object, Tipo As Type) As Object
            If Tipo.IsEnum Then Return [Enum].ToObject(Tipo, Convert.ChangeType(Valore, [Enum].GetUnderlyingType(Tipo)))
            If Tipo.IsInstanceOfType(Valore) Then Return Valore
            Return Convert.ChangeType(Valore, Tipo, CultureInfo.InvariantCulture)
        End Function

        Public Function GetItem(ID As K) As T
            Return DaRiga(Leggi($"SELECT * FROM {Vista} WHERE {Chiavi(0)} = @p0", ID).Rows.Cast(Of DataRow).FirstOrDefault())
        End Function

        ''' <summary>I campi di Item che sono colonne della tabella (TimeStamp escluso), con i loro valori.</summary>
        Private Function Valori(Item As T) As Dictionary(Of String, Object)
            Dim Esito As New Dictionary(Of String, Object)
            Dim Scrivibili As HashSet(Of String) = Colonne(NomeTabella)
            For Each Campo As FieldInfo In Campi
                Dim Nome As String = Colonna(Campo.Name)
                If Campo.Name <> "TimeStamp" AndAlso Scrivibili.Contains(Nome) Then Esito(Nome) = Campo.GetValue(Item)
            Next
            Return Esito
        End Function

        ''' <summary>La condizione sulle colonne chiave, con i parametri da @p{Inizio}.</summary>
        Private Function Condizione(Inizio As Integer) As String
            Return String.Join(" AND ", Chiavi.Select(Function(c, i) $"{c} = @p{Inizio + i}"))
        End Function

        ''' <summary>Inserisce il record; con una sola chiave e un campo ID, la chiave è data dal database e torna in Item.ID.</summary>
        Public Overridable Sub AddItem(ByRef Item As T)
            Dim Dati As Dictionary(Of String, Object) = Valori(Item)
            Dim CampoID As FieldInfo = Campi.FirstOrDefault(Function(c) c.Name = "ID")
            Dim Automatico As Boolean = Chiavi.Length = 1 AndAlso CampoID IsNot Nothing
            If Automatico Then Dati.Remove(Chiavi(0))
            Dim SQL As String = $"INSERT INTO {NomeTabella} ({String.Join(", ", Dati.Keys)}) VALUES ({String.Join(", ", Dati.Keys.Select(Function(c, i) $"@p{i}"))})"
            If Automatico Then
                Dim Box As ValueType = Item
                CampoID.SetValue(Box, Converti(Scalare(SQL & "; SELECT LAST_INSERT_ID()", Dati.Values.ToArray()), CampoID.FieldType))
                Item = CType(Box, T)
            Else
                Esegui(SQL, Dati.Values.ToArray())
            End If
        End Sub

        Public Overridable Sub UpdItem(Item As T)
            Dim Dati As Dictionary(Of String, Object) = Valori(Item)
            Dim Chiave As Object() = Chiavi.Select(Function(c) Dati(c)).ToArray()
            For Each c As String In Chiavi
                Dati.Remove(c)
            Next
            Esegui($"UPDATE {NomeTabella} SET {String.Join(", ", Dati.Keys.Select(Function(c, i) $"{c} = @p{i}"))} WHERE {Condizione(Dati.Count)}",
                   Dati.Values.Concat(Chiave).ToArray())
        End Sub

        Public Overridable Sub DelItem(Item As T)
            Dim Dati As Dictionary(Of String, Object) = Valori(Item)
            Esegui($"DELETE FROM {NomeTabella} WHERE {Condizione(0)}", Chiavi.Select(Function(c) Dati(c)).ToArray())
        End Sub

        Public Overridable Sub DelItem(ID As K)
            Esegui($"DELETE FROM {NomeTabella} WHERE {Chiavi(0)} = @p0", ID)
        End Sub

    End Class

End Namespace
