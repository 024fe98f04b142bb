' Stand-in for the maker's Crono.DB.SqlServer library: connections and commands on SQL Server.
Namespace DB.SqlServer

    Public Class MSSqlServer

        Public Class DBParams
            Public DBServer As String
            Public DBName As String
            Public DBUserName As String
            Public DBUserPwd As String
        End Class

        Public Class SqlDBStoredProc
            Public Name As String
            Public ParamNames As String()
            Public ParamValues As Object()

            Public Sub New(Name As String, ParamNames As String(), ParamValues As Object())
                Me.Name = Name
                Me.ParamNames = ParamNames
                Me.ParamValues = ParamValues
            End Sub
        End Class

        Private _CommandTimeout As Integer = 30

        Public Function OpenDBConn(Params As DBParams, CommandTimeout As Integer, ConnectTimeout As Integer) As SqlConnection
            _CommandTimeout = CommandTimeout
            Dim Conn As New SqlConnection($"Data Source={Params.DBServer};Initial Catalog={Params.DBName};User ID={Params.DBUserName};Password={Params.DBUserPwd};Connect Timeout={ConnectTimeout}")
            Conn.Open()
            Return Conn
        End Function

        Public Function GetDataTable(Proc As SqlDBStoredProc, Conn As SqlConnection, TableName As String, PrimaryKey As Object,
                                     FillSchema As Boolean, Transaction As Object) As DataTable
            Using Cmd As New SqlCommand(Proc.Name, Conn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = _CommandTimeout}
                For i As Integer = 0 To If(Proc.ParamNames Is Nothing, -1, Proc.ParamNames.Length - 1)
                    Cmd.Parameters.AddWithValue(Proc.ParamNames(i), If(Proc.ParamValues(i), DBNull.Value))
                Next
                Return Riempi(Cmd, TableName, PrimaryKey, Nothing)
            End Using
        End Function

        Public Function GetDataTable(SQL As String, Conn As SqlConnection, TableName As String, Timeout As Integer, PrimaryKey As String) As DataTable
            Using Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = If(Timeout > 0, Timeout, _CommandTimeout)}
                Return Riempi(Cmd, TableName, PrimaryKey, Nothing)
            End Using
        End Function

        Public Function ExecuteReader(SQL As String, Conn As SqlConnection, Behavior As CommandBehavior, Timeout As Integer) As SqlDataReader
            Using Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
                Return Cmd.ExecuteReader(Behavior)
            End Using
        End Function

        Public Function ExecuteScalar(SQL As String, Conn As SqlConnection) As Object
            Using Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = _CommandTimeout}
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Riempie una tabella dal comando; la chiave primaria è un nome di colonna o un elenco di nomi, altrimenti Chiavi se presenti.</summary>
        Friend Shared Function Riempi(Cmd As SqlCommand, TableName As String, PrimaryKey As Object, Chiavi As String()) As DataTable
            Dim Tabella As New DataTable(If(String.IsNullOrEmpty(TableName), "Table", TableName))
            Using Adapter As New SqlDataAdapter(Cmd)
                Adapter.Fill(Tabella)
            End Using
            Dim Nomi As String() = If(TypeOf PrimaryKey Is String, {CStr(PrimaryKey)}, If(TryCast(PrimaryKey, String()), Chiavi))
            If Nomi IsNot Nothing AndAlso Nomi.Length > 0 AndAlso Nomi.All(Function(n) Tabella.Columns.Contains(n)) Then
                Tabella.PrimaryKey = Nomi.Select(Function(n) Tabella.Columns(n)).ToArray()
            End If
            Return Tabella
        End Function

    End Class

End Namespace
