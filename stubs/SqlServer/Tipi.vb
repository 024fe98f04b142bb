' Stand-in for Microsoft SQL Server: TDS data types, i.e. result columns and rows from MariaDB values
' and RPC parameter values read into .NET values.
Imports System.Data.Common
Imports System.Globalization
Imports System.Numerics

''' <summary>
''' Maps MariaDB result columns to SQL Server TDS column types, writes the COLMETADATA, TABNAME,
''' COLINFO and ROW tokens for them, and reads RPC parameter values into .NET values. Colonne builds
''' one column list from the reader's schema. ScriviMetadati and then ScriviRiga, once per row, both
''' take that same list in that order, so list index i matches reader ordinal i.
''' </summary>
Class Colonna
    Public Nome As String, Tipo As Byte, Lung As Integer, Prec As Byte, Scala As Byte
    Public Tabella As String, ColBase As String, Chiave As Boolean, Nullable As Boolean, Identity As Boolean
    Public ReadOnly Property Plp As Boolean
        Get
            Return Lung = &HFFFF
        End Get
    End Property
    ' NOT NULL numbers and dates go as fixed-length types (INT1/2/4/8, BIT, FLT4/8, DATETIME), without a length byte.
    Public ReadOnly Property Fisso As Byte
        Get
            If Nullable Then Return 0
            Select Case Tipo
                Case &H26 : Return CByte(If(Lung = 1, &H30, If(Lung = 2, &H34, If(Lung = 4, &H38, &H7F))))
                Case &H68 : Return &H32
                Case &H6D : Return CByte(If(Lung = 4, &H3B, &H3E))
                Case &H6F : Return &H3D
            End Select
            Return 0
        End Get
    End Property
End Class

Module Tipi
    Private ReadOnly Base1900 As New DateTime(1900, 1, 1), Minimo As New DateTime(1753, 1, 1)
    ''' <summary>
    ''' Every NVARCHAR column is sent with these same collation bytes, whereas SQL Server sends each
    ''' column's own collation.
    ''' </summary>
    Public ReadOnly Collazione As Byte() = {9, 4, &HD0, 0, &H34}

    ' SQL Server type for each MariaDB column: INTN 26, BITN 68, FLTN 6D, DECIMALN 6A, DATETIMEN 6F,
    ' GUID 24, BIGVARBINARY A5 and NVARCHAR E7 (Lung &HFFFF = max, sent as PLP).
    Public Function Colonne(rd As MySqlDataReader) As List(Of Colonna)
        Dim lista As New List(Of Colonna)
        For Each c In rd.GetColumnSchema()
            Dim k As New Colonna With {.Nome = c.ColumnName, .Tipo = &H26, .Tabella = c.BaseTableName, .ColBase = c.BaseColumnName, .Chiave = If(c.IsKey, False), .Nullable = If(c.AllowDBNull, True), .Identity = If(c.IsAutoIncrement, False)}
            If k.Nome.Length > 128 Then k.Nome = k.Nome.Substring(0, 128)
            Dim t = c.DataType, dim1 = If(c.ColumnSize, 0)
            Dim mc = TryCast(c, MySqlDbColumn)
            If t Is GetType(Boolean) OrElse (mc IsNot Nothing AndAlso mc.ProviderType = MySqlDbType.Bit AndAlso dim1 = 1) Then
                k.Tipo = &H68 : k.Lung = 1
            ElseIf t Is GetType(Byte) Then
                k.Lung = 1
            ElseIf t Is GetType(SByte) OrElse t Is GetType(Short) Then
                k.Lung = 2
            ElseIf t Is GetType(UShort) OrElse t Is GetType(Integer) Then
                k.Lung = 4
            ElseIf t Is GetType(UInteger) OrElse t Is GetType(Long) OrElse t Is GetType(ULong) Then
                k.Lung = 8
            ElseIf t Is GetType(Single) OrElse t Is GetType(Double) Then
                k.Tipo = &H6D : k.Lung = If(t Is GetType(Single), 4, 8)
            ElseIf t Is GetType(Decimal) Then
                k.Tipo = &H6A : k.Lung = 17
                k.Scala = CByte(Math.Min(28, If(c.NumericScale, 0)))
                k.Prec = CByte(Math.Max(k.Scala + 1, Math.Min(38, If(c.NumericPrecision, 38))))
            ElseIf t Is GetType(DateTime) Then
                k.Tipo = &H6F : k.Lung = 8
            ElseIf t Is GetType(Guid) Then
                k.Tipo = &H24 : k.Lung = 16
            ElseIf t Is GetType(Byte()) Then
                k.Tipo = &HA5 : k.Lung = If(dim1 > 0 AndAlso dim1 <= 8000, dim1, &HFFFF)
            Else
                k.Tipo = &HE7 : k.Lung = If(dim1 <= 0, 8000, If(dim1 <= 4000, dim1 * 2, &HFFFF))
            End If
            lista.Add(k)
        Next
        Return lista
    End Function

    Public Sub ScriviMetadati(w As BinaryWriter, colonne As List(Of Colonna), chiavi As Boolean)
        w.Write(CByte(&H81)) : w.Write(CUShort(colonne.Count))
        For Each k In colonne
            w.Write(0) : w.Write(CUShort(If(k.Nullable, 1, 0) Or If(k.Identity, &H10, 0)))
            Select Case If(k.Fisso <> 0, -1, CInt(k.Tipo))
                Case -1 : w.Write(k.Fisso)
                Case &H6A : w.Write(k.Tipo) : w.Write(CByte(17)) : w.Write(k.Prec) : w.Write(k.Scala)
                Case &HE7 : w.Write(k.Tipo) : w.Write(CUShort(k.Lung)) : w.Write(Collazione)
                Case &HA5 : w.Write(k.Tipo) : w.Write(CUShort(k.Lung))
                Case Else : w.Write(k.Tipo) : w.Write(CByte(k.Lung))
            End Select
            w.Write(CByte(k.Nome.Length)) : w.Write(k.Nome.ToCharArray())
        Next
        If chiavi Then ScriviChiavi(w, colonne)
    End Sub

    ' After SET NO_BROWSETABLE ON: TABNAME and COLINFO tokens tell base tables and key columns (for MissingSchemaAction.AddWithKey).
    Private Sub ScriviChiavi(w As BinaryWriter, colonne As List(Of Colonna))
        Dim tabelle = colonne.Where(Function(k) Not String.IsNullOrEmpty(k.Tabella)).Select(Function(k) k.Tabella).Distinct().ToList()
        w.Write(CByte(&HA4)) : w.Write(CUShort(tabelle.Sum(Function(t) 3 + 2 * t.Length)))
        For Each t In tabelle : w.Write(CByte(1)) : w.Write(CUShort(t.Length)) : w.Write(t.ToCharArray()) : Next
        Dim info As New MemoryStream, b As New BinaryWriter(info, Encoding.Unicode)
        For i = 0 To colonne.Count - 1
            Dim k = colonne(i), n = tabelle.IndexOf(k.Tabella) + 1, diverso = n > 0 AndAlso k.ColBase <> k.Nome AndAlso Not String.IsNullOrEmpty(k.ColBase)
            b.Write(CByte(i + 1)) : b.Write(CByte(n)) : b.Write(CByte(If(n = 0, 4, 0) Or If(k.Chiave, 8, 0) Or If(diverso, &H20, 0)))
            If diverso Then b.Write(CByte(k.ColBase.Length)) : b.Write(k.ColBase.ToCharArray())
        Next
        w.Write(CByte(&HA5)) : w.Write(CUShort(info.Length)) : w.Write(info.ToArray())
    End Sub

    Public Sub ScriviRiga(w As BinaryWriter, rd As MySqlDataReader, colonne As List(Of Colonna))
        w.Write(CByte(&HD1))
        For i = 0 To colonne.Count - 1
            Dim k = colonne(i), v = rd.GetValue(i), fisso = k.Fisso <> 0
            If fisso AndAlso v Is DBNull.Value Then v = If(k.Tipo = &H6F, CObj(Minimo), 0)
            If v Is DBNull.Value Then
                If k.Plp Then
                    w.Write(ULong.MaxValue)
                ElseIf k.Tipo = &HE7 OrElse k.Tipo = &HA5 Then
                    w.Write(UShort.MaxValue)
                Else
                    w.Write(CByte(0))
                End If
                Continue For
            End If
            Select Case k.Tipo
                Case &H26
                    If Not fisso Then w.Write(CByte(k.Lung))
                    Select Case k.Lung
                        Case 1 : w.Write(Convert.ToByte(v))
                        Case 2 : w.Write(Convert.ToInt16(v))
                        Case 4 : w.Write(Convert.ToInt32(v))
                        Case Else : w.Write(Convert.ToInt64(v))
                    End Select
                Case &H68
                    If Not fisso Then w.Write(CByte(1))
                    w.Write(Convert.ToBoolean(v))
                Case &H6D
                    If Not fisso Then w.Write(CByte(k.Lung))
                    If k.Lung = 4 Then w.Write(Convert.ToSingle(v)) Else w.Write(Convert.ToDouble(v))
                Case &H6A : ScriviDecimale(w, Convert.ToDecimal(v), k.Scala)
                Case &H6F : ScriviDataOra(w, DirectCast(v, DateTime), fisso)
                Case &H24 : w.Write(CByte(16)) : w.Write(DirectCast(v, Guid).ToByteArray())
                Case Else
                    Dim b As Byte()
                    If k.Tipo = &HA5 Then
                        b = DirectCast(v, Byte())
                    Else
                        Dim s = If(TypeOf v Is IFormattable, DirectCast(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture), v.ToString())
                        If Not k.Plp AndAlso s.Length > 4000 Then s = s.Substring(0, 4000)
                        b = Encoding.Unicode.GetBytes(s)
                    End If
                    If k.Plp Then
                        w.Write(CULng(b.Length))
                        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                        w.Write(0)
                    Else
                        If b.Length > 8000 Then Array.Resize(b, 8000)
                        w.Write(CUShort(b.Length)) : w.Write(b)
                    End If
            End Select
        Next
    End Sub

    ' DECIMALN value: length 17, sign (1 = positive), 16-byte magnitude scaled to the column's scale.
    Private Sub ScriviDecimale(w As BinaryWriter, d As Decimal, scala As Integer)
        d = Decimal.Round(d, scala)
        Dim bits = Decimal.GetBits(d), s = (bits(3) >> 16) And 255
        Dim grezzo(11) As Byte
        For i = 0 To 2 : BitConverter.GetBytes(bits(i)).CopyTo(grezzo, i * 4) : Next
        Dim mag = New BigInteger(grezzo, isUnsigned:=True) * BigInteger.Pow(10, scala - s)
        Dim b = mag.ToByteArray(isUnsigned:=True)
        Array.Resize(b, 16)
        w.Write(CByte(17)) : w.Write(CByte(If(bits(3) < 0, 0, 1))) : w.Write(b)
    End Sub

    ' DATETIMEN value: days since 1900-01-01 and 1/300 seconds since midnight (dates before 1753 become 1753-01-01).
    Private Sub ScriviDataOra(w As BinaryWriter, d As DateTime, fisso As Boolean)
        ' Earlier dates are moved to 1753-01-01 instead of being refused.
        If d < Minimo Then d = Minimo
        Dim giorni = (d.Date - Base1900).Days, tick = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
        If tick >= 25920000 Then giorni += 1 : tick = 0
        If Not fisso Then w.Write(CByte(8))
        w.Write(giorni) : w.Write(CUInt(tick))
    End Sub

    Private Function DataOra(giorni As Integer, tick As UInteger) As DateTime
        Return Base1900.AddDays(giorni).AddMilliseconds(Math.Floor(tick / 0.3 + 0.5))
    End Function

    Private Function Denaro(r As BinaryReader, n As Integer) As Decimal
        If n = 4 Then Return r.ReadInt32() / 10000D
        Dim alto As Long = r.ReadInt32()
        Return ((alto << 32) Or r.ReadUInt32()) / 10000D
    End Function

    Private Function Giorni3(r As BinaryReader) As DateTime
        Dim b = r.ReadBytes(3)
        Return DateTime.MinValue.AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
    End Function

    Private Function LeggiPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = CInt(r.ReadUInt32())
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    ' Reads TYPE_INFO and the value of one RPC parameter.
    Public Function LeggiValore(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H30 : Return r.ReadByte()
            Case &H32 : Return r.ReadByte() <> 0
            Case &H34 : Return r.ReadInt16()
            Case &H38 : Return r.ReadInt32()
            Case &H7F : Return r.ReadInt64()
            Case &H3B : Return r.ReadSingle()
            Case &H3E : Return r.ReadDouble()
            Case &H3D : Return DataOra(r.ReadInt32(), r.ReadUInt32())
            Case &H3A : Return Base1900.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
            Case &H3C : Return Denaro(r, 8)
            Case &H7A : Return Denaro(r, 4)
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Select Case t
                    Case &H26 : Return If(n = 1, CObj(r.ReadByte()), If(n = 2, CObj(r.ReadInt16()), If(n = 4, CObj(r.ReadInt32()), CObj(r.ReadInt64()))))
                    Case &H68 : Return r.ReadByte() <> 0
                    Case &H6D : Return If(n = 4, CObj(r.ReadSingle()), CObj(r.ReadDouble()))
                    Case &H6F : Return If(n = 4, Base1900.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16()), DataOra(r.ReadInt32(), r.ReadUInt32()))
                    Case &H6E : Return Denaro(r, n)
                    Case Else : Return New Guid(r.ReadBytes(16))
                End Select
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim scala = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim negativo = r.ReadByte() = 0, b = r.ReadBytes(n - 1)
                Array.Resize(b, 16)
                ' Decimal parameters are limited to the 96 bits of a .NET Decimal and larger ones
                ' throw, while SQL Server accepts up to 38 digits.
                If BitConverter.ToInt32(b, 12) <> 0 Then Throw New NotSupportedException("Decimal parameter out of range")
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), negativo, scala)
            Case &H28
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return Giorni3(r)
            Case &H29, &H2A, &H2B
                Dim scala = r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Dim lt = If(scala <= 2, 3, If(scala <= 4, 4, 5)), tb = r.ReadBytes(lt), unita As Long = 0
                For i = lt - 1 To 0 Step -1 : unita = unita * 256 + tb(i) : Next
                Dim tempo = TimeSpan.FromTicks(unita * CLng(10 ^ (7 - scala)))
                If t = &H29 Then Return tempo
                Dim data = Giorni3(r) + tempo
                Return If(t = &H2A, data, data.AddMinutes(r.ReadInt16()))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim max = r.ReadUInt16(), testo = t <> &HA5 AndAlso t <> &HAD
                If testo Then r.ReadBytes(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    b = LeggiPlp(r)
                Else
                    Dim n = r.ReadUInt16()
                    b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If Not testo Then Return b
                ' Non-Unicode text is always decoded as Latin-1, and the five collation bytes
                ' skipped above are ignored; SQL Server uses the code page of that collation.
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
            Case &H23, &H63, &H22
                r.ReadInt32()
                If t <> &H22 Then r.ReadBytes(5)
                Dim n = r.ReadInt32()
                If n = -1 Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                Return If(t = &H22, CObj(b), If(t = &H63, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b)))
            Case &HF1 ' XML: optional schema names, then UTF-16 text as PLP
                If r.ReadByte() = 1 Then r.ReadBytes(r.ReadByte() * 2) : r.ReadBytes(r.ReadByte() * 2) : r.ReadBytes(r.ReadUInt16() * 2)
                Dim b = LeggiPlp(r)
                Return If(b Is Nothing, CObj(DBNull.Value), Encoding.Unicode.GetString(b).TrimStart(ChrW(&HFEFF)))
            Case Else
                ' Other parameter types, such as sql_variant or table-valued parameters, throw
                ' here, though SQL Server accepts them.
                Throw New NotSupportedException($"parameter type 0x{t:X2} is not supported")
        End Select
    End Function
End Module
