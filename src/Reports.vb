Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports Crono
Imports Crono.DB.SqlServer
Imports System.Globalization


''' <summary>
''' Web Service per Reports
''' </summary>
<WebService(Namespace:="http://services.example/Service/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class Reports
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The reference identifier is decoded once per service instance from the StringID setting, and
    ''' CheckToken compares decoded tokens with it.
    ''' </summary>
    Private ReadOnly _StringID As String = [Shared].Stringhe.Decode(My.Settings.StringID, "TOKEN_KEY_PLACEHOLDER")
    ''' <summary>
    ''' The token decoding key is built from the date at which the instance is created: "System@",
    ''' the eight-digit yyyyMMdd date and "!". A token encoded under one day's key therefore does
    ''' not decode to the same text on another day.
    ''' </summary>
    Private ReadOnly _EncodeString As String = String.Format("System@{0:yyyyMMdd}!", Now.Date)

    ''' <summary>
    ''' After decoding with the daily key, two token shapes are accepted. Text starting with "#"
    ''' must split on "|" into exactly three parts (system identifier, expiry as yyyyMMddHHmm,
    ''' identifier), with an unexpired date and a third part equal to _StringID. Any other text must
    ''' equal _StringID in full. Any exception gives False, and each rejection writes "Token non
    ''' valido." to the file log.
    ''' </summary>
    Private Function CheckToken(ByVal Token As String) As Boolean
        'Controlla validità StringID
        [Shared].Log.WriteLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.File, "CheckToken.", Nothing, Nothing)
        Dim ris As Boolean

        Try
            Dim str As String = [Shared].Stringhe.Decode(Token, _EncodeString)

            If str.StartsWith("#") = True Then
                Dim items() As String = str.Split("|"c)

                'si attende tre elementi: 
                '#SystemID
                '#Data/Ora scadenza
                '#StringID
                If items.Length = 3 Then
                    Dim ExpDate As Date
                    ' Now is compared with ExpDate here, so a token is already rejected at its
                    ' exact expiry minute. An unparsable expiry is treated the same as an expired
                    ' one.
                    If Date.TryParseExact(items(1), "yyyyMMddHHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, ExpDate) = False OrElse Date.Compare(Now, ExpDate) >= 0 Then
                        'troppo vecchio...
                        ris = False
                    Else
                        ' The first part, including its leading "#", is not examined; only the
                        ' expiry and the identifier decide.
                        If items(2).Equals(_StringID) Then
                            ris = True
                        Else
                            ris = False
                        End If
                    End If
                Else
                    ris = False
                End If
            Else
                ' Without the "#" prefix, the whole decoded text must match _StringID, and no
                ' expiry applies.
                ris = (_StringID.Equals(str) = True)
            End If

        Catch ex As Exception
            [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.File, "Errore Check Token.", Nothing, Nothing)
            [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Eventlog, Nothing, ex, Nothing)
            ris = False
        End Try

        If ris = False Then [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.File, "Token non valido.", Nothing, Nothing)
        Return ris
    End Function

    ''' <summary>
    ''' verifica lo stato del web-service
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function IsAlive() As Boolean
        Return True
    End Function

    <WebMethod()> _
    Public Function Magazzino_ArticoliOrdinati(ByVal Token As String, ByVal IDRepartiProd As String, ByVal DataConsInizio As String, ByVal DataConsFine As String) As Byte()
        ' Nothing is returned when the token is rejected; otherwise the result of the stored
        ' procedure is returned compressed.
        Dim ris As Byte() = Nothing

        If CheckToken(Token) = True Then
            Dim MSSqlServer As New MSSqlServer

            ' The connection is disposed by the Using block only after the table has been read and
            ' compressed.
            Using cn As SqlClient.SqlConnection = MSSqlServer.OpenDBConn(My.Settings.DBParams, 400, 120)
                Dim cmd As New MSSqlServer.SqlDBStoredProc("uspRptArticoliOrdinati", Nothing, Nothing)
                ' ParamNames and ParamValues are parallel arrays matched by position, so any
                ' change to the order of one must be made to the other. The date and department
                ' strings are passed on exactly as received.
                cmd.ParamNames = {"@DataConsInizio", "@DataConsFine", "@IDRepartiProd"}
                cmd.ParamValues = {DataConsInizio, DataConsFine, IDRepartiProd}

                Dim dt As DataTable = MSSqlServer.GetDataTable(cmd, cn, "Report", Nothing, True, Nothing)

                Dim compress As New [Shared].SevenZipCompress
                ' CompressDataTable turns the whole table into the byte array returned to the
                ' caller; the Fidelity methods call CompressJSonDataTable instead.
                ris = compress.CompressDataTable(dt)
            End Using
            MSSqlServer = Nothing


        End If

        Return ris
    End Function

    <WebMethod()> _
    Public Function Magazzino_ArticoliOrdinatiPV(ByVal Token As String, ByVal CodiciPV() As String, ByVal DataConsInizio As String, ByVal DataConsFine As String, ByVal CodStato As String) As Byte()
        Dim ris As Byte() = Nothing

        If CheckToken(Token) = True Then
            ' IDsPV stays Nothing when no codes are given, and the procedure then receives an
            ' empty string for @IDPuntiVendita.
            Dim IDsPV As Collections.ObjectModel.Collection(Of Integer) = Nothing
            If CodiciPV IsNot Nothing AndAlso CodiciPV.Length > 0 Then
                Using PV As New Anag.PuntiVendita(My.Settings.DBParams)
                    ' The codes become a filter of the form Codice IN ('...'). Null codes become
                    ' empty strings and single quotes are doubled, so codes A01 and B'2 give
                    ' Codice IN ('A01','B''2'). The matching IDs are fetched ordered by Codice.
                    IDsPV = PV.GetItemIDs(String.Format("{0} IN ('{1}')", "Codice", String.Join("','", CodiciPV.Select(Function(c) If(c, String.Empty).Replace("'", "''")))), "Codice", 0)
                End Using
            End If

            Dim MSSqlServer As New MSSqlServer

            Using cn As SqlClient.SqlConnection = MSSqlServer.OpenDBConn(My.Settings.DBParams, 400, 120)
                Dim cmd As New MSSqlServer.SqlDBStoredProc("uspRptArticoliOrdinatiPV", Nothing, Nothing)
                cmd.ParamNames = {"@IDPuntiVendita", "@DataConsInizio", "@DataConsFine", "@CodStato"}
                ' The IDs are joined with commas, so IDs 3 and 7 are sent as "3,7".
                cmd.ParamValues = {If(IDsPV Is Nothing = True, String.Empty, String.Join(",", IDsPV)), DataConsInizio, DataConsFine, CodStato}

                Dim dt As DataTable = MSSqlServer.GetDataTable(cmd, cn, "Report", Nothing, True, Nothing)

                Dim compress As New [Shared].SevenZipCompress
                ris = compress.CompressDataTable(dt)
            End Using
            MSSqlServer = Nothing


        End If

        Return ris
    End Function

    <WebMethod()> _
    Public Function Magazzino_ArticoliOrdinatiPVCliente(ByVal Token As String, ByVal CodiciPV() As String, ByVal DataConsInizio As String, ByVal DataConsFine As String, ByVal CodStato As String) As Byte()
        ' Same flow and parameters as Magazzino_ArticoliOrdinatiPV; only the stored procedure
        ' differs.
        Dim ris As Byte() = Nothing

        If CheckToken(Token) = True Then
            Dim IDsPV As Collections.ObjectModel.Collection(Of Integer) = Nothing
            If CodiciPV IsNot Nothing AndAlso CodiciPV.Length > 0 Then
                Using PV As New Anag.PuntiVendita(My.Settings.DBParams)
                    IDsPV = PV.GetItemIDs(String.Format("{0} IN ('{1}')", "Codice", String.Join("','", CodiciPV.Select(Function(c) If(c, String.Empty).Replace("'", "''")))), "Codice", 0)
                End Using
            End If

            Dim MSSqlServer As New MSSqlServer

            Using cn As SqlClient.SqlConnection = MSSqlServer.OpenDBConn(My.Settings.DBParams, 400, 120)
                Dim cmd As New MSSqlServer.SqlDBStoredProc("uspRptArticoliOrdinatiPVCliente", Nothing, Nothing)
                cmd.ParamNames = {"@IDPuntiVendita", "@DataConsInizio", "@DataConsFine", "@CodStato"}
                cmd.ParamValues = {If(IDsPV Is Nothing = True, String.Empty, String.Join(",", IDsPV)), DataConsInizio, DataConsFine, CodStato}

                Dim dt As DataTable = MSSqlServer.GetDataTable(cmd, cn, "Report", Nothing, True, Nothing)

                Dim compress As New [Shared].SevenZipCompress
                ris = compress.CompressDataTable(dt)
            End Using
            MSSqlServer = Nothing


        End If

        Return ris
    End Function

    <WebMethod()> _
    Public Function Magazzino_ArticoliOrdinatiPVRepProdCliente(ByVal Token As String, ByVal CodiciPV() As String, ByVal IDRepartiProd As String, ByVal DataConsInizio As String, ByVal DataConsFine As String, ByVal CodStato As String) As Byte()
        ' Points of sale are resolved the same way as in the other PV reports, and the department
        ' IDs string is passed unchanged as the second parameter.
        Dim ris As Byte() = Nothing

        If CheckToken(Token) = True Then
            Dim IDsPV As Collections.ObjectModel.Collection(Of Integer) = Nothing
            If CodiciPV IsNot Nothing AndAlso CodiciPV.Length > 0 Then
                Using PV As New Anag.PuntiVendita(My.Settings.DBParams)
                    IDsPV = PV.GetItemIDs(String.Format("{0} IN ('{1}')", "Codice", String.Join("','", CodiciPV.Select(Function(c) If(c, String.Empty).Replace("'", "''")))), "Codice", 0)
                End Using
            End If

            Dim MSSqlServer As New MSSqlServer

            Using cn As SqlClient.SqlConnection = MSSqlServer.OpenDBConn(My.Settings.DBParams, 400, 120)
                Dim cmd As New MSSqlServer.SqlDBStoredProc("uspRptArticoliOrdinatiPVRepProdCliente", Nothing, Nothing)
                cmd.ParamNames = {"@IDPuntiVendita", "@IDRepartiProd", "@DataConsInizio", "@DataConsFine", "@CodStato"}
                cmd.ParamValues = {If(IDsPV Is Nothing = True, String.Empty, String.Join(",", IDsPV)), IDRepartiProd, DataConsInizio, DataConsFine, CodStato}

                Dim dt As DataTable = MSSqlServer.GetDataTable(cmd, cn, "Report", Nothing, True, Nothing)

                Dim compress As New [Shared].SevenZipCompress
                ris = compress.CompressDataTable(dt)
            End Using
            MSSqlServer = Nothing


        End If

        Return ris
    End Function


    <WebMethod()> _
    Public Function Fidelity_EstrattoContoTesseraRaccolta(ByVal Token As String, ByVal PassPhrase As String, ByVal CodTessFid As String, ByVal IDRaccoltaFid As Integer) As Byte()
        ' Nothing is returned for a rejected token. The card code and collection ID are passed as
        ' received, while the passphrase is decoded with the fixed key first. The table is
        ' compressed in its JSON form.
        Dim ris As Byte() = Nothing

        If CheckToken(Token) = True Then
            Dim MSSqlServer As New MSSqlServer

            Using cn As SqlClient.SqlConnection = MSSqlServer.OpenDBConn(My.Settings.DBParams, 400, 120)
                Dim cmd As New MSSqlServer.SqlDBStoredProc("uspRptEstrattoContoTesseraRaccolta", Nothing, Nothing)
                cmd.ParamNames = {"@CodTessera", "@IDRaccoltaFid", "@PassPhrase"}
                cmd.ParamValues = {CodTessFid, IDRaccoltaFid, [Shared].Stringhe.Decode(PassPhrase, "TOKEN_KEY_PLACEHOLDER")}

                Dim dt As DataTable = MSSqlServer.GetDataTable(cmd, cn, "Report", Nothing, True, Nothing)

                Dim compress As New [Shared].SevenZipCompress
                ris = compress.CompressJSonDataTable(dt)
            End Using
            MSSqlServer = Nothing


        End If

        Return ris
    End Function

    <WebMethod()> _
    Public Function Fidelity_ClientiCrescitaFlessione(ByVal Token As String, ByVal PassPhrase As String, ByVal CodiciPV() As String, ByVal DataInizio1 As Date, ByVal DataFine1 As Date, ByVal DataInizio2 As Date, ByVal DataFine2 As Date) As Byte()
        Dim ris As Byte() = Nothing

        If CheckToken(Token) = True Then
            Dim IDsPV As Collections.ObjectModel.Collection(Of Integer) = Nothing
            Using PV As New Anag.PuntiVendita(My.Settings.DBParams)
                Dim Filtro As String
                ' With no codes, the filter selects every point of sale whose FLMagEsterno is 0
                ' and whose DataDisattivazione equals '19000101'. A lookup therefore always runs
                ' in this method, unlike in the Magazzino reports.
                If CodiciPV Is Nothing OrElse CodiciPV.Length = 0 Then
                    Filtro = String.Format("{0} = 0 AND {1} = '19000101'", "FLMagEsterno", "DataDisattivazione")
                Else
                    Filtro = String.Format("{0} IN ('{1}')", "Codice", String.Join("','", CodiciPV.Select(Function(c) If(c, String.Empty).Replace("'", "''"))))
                End If

                IDsPV = PV.GetItemIDs(Filtro, "Codice", 0)
            End Using

            Dim MSSqlServer As New MSSqlServer

            Using cn As SqlClient.SqlConnection = MSSqlServer.OpenDBConn(My.Settings.DBParams, 400, 120)
                Dim cmd As New MSSqlServer.SqlDBStoredProc("uspRptFidelityClientiCrescitaFlessione ", Nothing, Nothing)
                cmd.ParamNames = {"@IDPuntiVendita", "@DataInizio1", "@DataFine1", "@DataInizio2", "@DataFine2", "@PassPhrase"}
                ' The four dates are formatted as yyyyMMdd strings and sent as two separate start
                ' and end pairs. The passphrase is decoded with the fixed key before it is passed.
                cmd.ParamValues = {String.Join(",", IDsPV), DataInizio1.ToString("yyyyMMdd"), DataFine1.ToString("yyyyMMdd"), DataInizio2.ToString("yyyyMMdd"), DataFine2.ToString("yyyyMMdd"), [Shared].Stringhe.Decode(PassPhrase, "TOKEN_KEY_PLACEHOLDER")}

                Dim dt As DataTable = MSSqlServer.GetDataTable(cmd, cn, "Report", Nothing, True, Nothing)

                Dim compress As New [Shared].SevenZipCompress
                ris = compress.CompressJSonDataTable(dt)
            End Using
            MSSqlServer = Nothing


        End If

        Return ris
    End Function


    ''' <summary>
    ''' Uses the same point-of-sale selection as Fidelity_ClientiCrescitaFlessione, with a single
    ''' date range plus the two spending bounds.
    ''' </summary>
    <WebMethod()> _
    Public Function Fidelity_ClientiAttiviPeriodo(ByVal Token As String, ByVal PassPhrase As String, ByVal CodiciPV() As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal ValSpesaMin As Decimal, ByVal ValSpesaMax As Decimal) As Byte()
        Dim ris As Byte() = Nothing

        If CheckToken(Token) = True Then
            Dim IDsPV As Collections.ObjectModel.Collection(Of Integer) = Nothing
            Using PV As New Anag.PuntiVendita(My.Settings.DBParams)
                Dim Filtro As String
                If CodiciPV Is Nothing OrElse CodiciPV.Length = 0 Then
                    Filtro = String.Format("{0} = 0 AND {1} = '19000101'", "FLMagEsterno", "DataDisattivazione")
                Else
                    Filtro = String.Format("{0} IN ('{1}')", "Codice", String.Join("','", CodiciPV.Select(Function(c) If(c, String.Empty).Replace("'", "''"))))
                End If

                IDsPV = PV.GetItemIDs(Filtro, "Codice", 0)
            End Using

            Dim MSSqlServer As New MSSqlServer

            Using cn As SqlClient.SqlConnection = MSSqlServer.OpenDBConn(My.Settings.DBParams, 400, 120)
                Dim cmd As New MSSqlServer.SqlDBStoredProc("uspRptFidelityClientiAttiviPeriodo ", Nothing, Nothing)
                cmd.ParamNames = {"@IDPuntiVendita", "@DataInizio", "@DataFine", "@ValSpesaMin", "@ValSpesaMax", "@PassPhrase"}
                ' The spending bounds are passed as Decimal values, not converted to strings like
                ' the dates, and the passphrase is decoded as in the other Fidelity reports.
                cmd.ParamValues = {String.Join(",", IDsPV), DataInizio.ToString("yyyyMMdd"), DataFine.ToString("yyyyMMdd"), ValSpesaMin, ValSpesaMax, [Shared].Stringhe.Decode(PassPhrase, "TOKEN_KEY_PLACEHOLDER")}

                Dim dt As DataTable = MSSqlServer.GetDataTable(cmd, cn, "Report", Nothing, True, Nothing)

                Dim compress As New [Shared].SevenZipCompress
                ris = compress.CompressJSonDataTable(dt)
            End Using
            MSSqlServer = Nothing


        End If

        Return ris
    End Function

End Class
