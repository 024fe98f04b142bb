' Stand-in for the maker's Crono.Shared library: string encoding, log and compressed tables.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Newtonsoft.Json

Namespace [Shared]

    Public Class Stringhe

        ''' <summary>Codifica simmetrica: i byte UTF-8 del testo in XOR con l'impronta SHA-256 della chiave, poi Base64.</summary>
        Public Shared Function Encode(Text As String, Key As String) As String
            Return Convert.ToBase64String(Mescola(Encoding.UTF8.GetBytes(Text), Key))
        End Function

        Public Shared Function Decode(Text As String, Key As String) As String
            Return Encoding.UTF8.GetString(Mescola(Convert.FromBase64String(Text), Key))
        End Function

        Private Shared Function Mescola(Dati As Byte(), Key As String) As Byte()
            Dim Chiave As Byte()
            Using Impronta As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                Chiave = Impronta.ComputeHash(Encoding.UTF8.GetBytes(Key))
            End Using
            For i As Integer = 0 To Dati.Length - 1
                Dati(i) = Dati(i) Xor Chiave(i Mod Chiave.Length)
            Next
            Return Dati
        End Function

        Public Shared Function Base36Encode(Valore As Long) As String
            Const Cifre As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Dim Esito As String = String.Empty
            Do
                Esito = Cifre(CInt(Valore Mod 36)) & Esito
                Valore \= 36
            Loop While Valore > 0
            Return Esito
        End Function

    End Class

    Public Class Log

        Public Enum LevelType
            [Error]
            Info
            Debug
            DebugVerboseTrace
            ErrOperazThread
        End Enum

        Public Enum LoggerType
            File
            Eventlog
            LogFile
            LogFileEx
        End Enum

        <ThreadStatic> Private Shared _Contesto As Stack(Of String)

        Public Shared Sub WriteLog(Level As LevelType, Logger As LoggerType, Optional Message As String = Nothing,
                                   Optional ex As Exception = Nothing, Optional Extra As Object = Nothing)
            Dim Contesto As String = If(_Contesto Is Nothing, String.Empty, String.Join(" ", _Contesto.Reverse()))
            Console.Error.WriteLine($"{Now:yyyy-MM-dd HH:mm:ss.fff} {Level} [{Contesto}] {Message} {ex}")
        End Sub

        Public Shared Sub NDCPush(Contesto As String)
            If _Contesto Is Nothing Then _Contesto = New Stack(Of String)
            _Contesto.Push(Contesto)
        End Sub

        Public Shared Sub NDCPop()
            If _Contesto IsNot Nothing AndAlso _Contesto.Count > 0 Then _Contesto.Pop()
        End Sub

    End Class

    Public Class SevenZipCompress

        ''' <summary>La tabella in XML con il suo schema, compressa.</summary>
        Public Function CompressDataTable(Tabella As DataTable) As Byte()
            If Tabella Is Nothing Then Return Nothing
            Using Testo As New StringWriter()
                Tabella.WriteXml(Testo, XmlWriteMode.WriteSchema)
                Return Comprimi(Testo.ToString())
            End Using
        End Function

        ''' <summary>La tabella in JSON, compressa.</summary>
        Public Function CompressJSonDataTable(Tabella As DataTable) As Byte()
            If Tabella Is Nothing Then Return Nothing
            Return Comprimi(JsonConvert.SerializeObject(Tabella))
        End Function

        Public Function UncompressDatatable(Dati As Byte(), Schema As Object) As DataTable
            If Dati Is Nothing Then Return Nothing
            Dim Tabella As New DataTable()
            Using Flusso As New GZipStream(New MemoryStream(Dati), CompressionMode.Decompress)
                Tabella.ReadXml(Flusso)
            End Using
            Return Tabella
        End Function

        Private Shared Function Comprimi(Testo As String) As Byte()
            Using Uscita As New MemoryStream()
                Using Flusso As New GZipStream(Uscita, CompressionMode.Compress)
                    Dim Dati As Byte() = Encoding.UTF8.GetBytes(Testo)
                    Flusso.Write(Dati, 0, Dati.Length)
                End Using
                Return Uscita.ToArray()
            End Using
        End Function

    End Class

End Namespace
