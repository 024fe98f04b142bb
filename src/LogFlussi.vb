Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports Crono
Imports Crono.DB.SqlServer
Imports System.Globalization

''' <summary>
''' Web Service per LogFlussi
''' </summary>
<WebService(Namespace:="http://services.example/Service/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class LogFlussi
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Validates a token made by Login. The token is decoded with the fixed key and split on "|".
    ''' It must give exactly three parts: user name, password and an expiry in yyyyMMddHHmm. The
    ''' result is True only when the expiry parses and is not past, both credentials are non-empty,
    ''' and the user lookup finds a record.
    ''' </summary>
    Private Function CheckTocken(ByVal Tocken As String) As Boolean
        Dim ris As Boolean = False

        If String.IsNullOrEmpty(Tocken) = False Then
            Dim items() As String = [Shared].Stringhe.Decode(Tocken, "TOKEN_KEY_PLACEHOLDER").Split("|"c)

            'si attende tre elementi: 
            '#UserName
            '#Password
            '#Data/Ora scadenza
            If items.Length.Equals(3) = True Then
                Dim ExpDate As Date
                ' Because the test is Date.Compare(ExpDate, Now) >= 0, a token whose expiry equals
                ' the current minute still passes. A timestamp that does not parse is rejected
                ' before any database access.
                If Date.TryParseExact(items(2), "yyyyMMddHHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, ExpDate) = True AndAlso
                                Date.Compare(ExpDate, Now) >= 0 AndAlso
                                String.IsNullOrEmpty(items(0)) = False AndAlso String.IsNullOrEmpty(items(1)) = False Then
                    Try
                        Using UtentiApp As New Settings.Utenti(My.Settings.DBParams)
                            ' GetItemID returns -1 when no user matches the pair, so any other
                            ' value counts as valid credentials.
                            ris = (UtentiApp.GetItemID(items(0), items(1)) <> -1)
                        End Using
                    Catch ex As Exception
                        ' Database errors go to the file log as the message only and to the event
                        ' log as the full exception, and the token is then treated as invalid.
                        [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.File, ex.Message, Nothing, Nothing)
                        [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Eventlog, Nothing, ex, Nothing)
                        ris = False
                    End Try
                End If
            End If
        End If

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

    ''' <summary>
    ''' Login di un utente
    ''' </summary>
    ''' <param name="UserName">Codice utente</param>
    ''' <param name="UserPwd">Password utente</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function Login(ByVal UserName As String, ByVal UserPwd As String) As String
        Dim ris As String = String.Empty
        If String.IsNullOrEmpty(UserName) = False AndAlso String.IsNullOrEmpty(UserPwd) = False Then
            Using UtentiApp As New Settings.Utenti(My.Settings.DBParams)
                If UtentiApp.GetItemID(UserName, UserPwd) <> -1 Then
                    [Shared].Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.File, "Login Utente: " & UserName, Nothing, Nothing)
                    ' The token is user|password|expiry, where expiry is the current time plus 12
                    ' hours as yyyyMMddHHmm. It is encoded with the same key CheckTocken decodes
                    ' with. An empty string is returned when a credential is empty or the lookup
                    ' gives -1.
                    ris = [Shared].Stringhe.Encode(String.Concat({UserName, "|", UserPwd, "|", Now.AddHours(12).ToString("yyyyMMddHHmm")}), "TOKEN_KEY_PLACEHOLDER")
                End If
            End Using
        End If

        Return ris
    End Function

    <WebMethod()> _
    Public Function GetIDPV(ByVal Codice As String, ByVal Tocken As String) As Integer
        ' -1 is returned for a rejected token, for a lookup error and for an unknown code alike.
        Dim ris As Integer = -1

        If CheckTocken(Tocken) = True Then
            Try
                Using PV As New Anag.PuntiVendita(My.Settings.DBParams)
                    ris = PV.GetItemID(Codice)
                End Using

            Catch ex As Exception
                [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.File, ex.Message, Nothing, Nothing)
                [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Eventlog, Nothing, ex, Nothing)
                ris = -1
            End Try
        End If
        Return ris
    End Function

    <WebMethod()> _
    Public Function AddLog(ByVal Log As Settings.LogFlussi.LogFlusso, ByVal Tocken As String) As Boolean
        Dim ris As Boolean = False

        If CheckTocken(Tocken) = True Then
            Try
                Using LF As New Settings.LogFlussi(My.Settings.DBParams)

                    ' A CodTipo equal to minus one of the four listed Tipo values is a deletion:
                    ' the entry for that point of sale, positive type and date is looked up and
                    ' removed if found. Any other code inserts the entry only if none exists with
                    ' the same key, so repeated calls add no duplicates.
                    Select Case Log.CodTipo
                        Case -Settings.LogFlussi.Tipo.Cards
                            Log.ID = LF.GetItemID(Log.IDPV, Settings.LogFlussi.Tipo.Cards, Log.Data)
                            If Log.ID.Equals(-1L) = False Then LF.DelItem(Log.ID)

                        Case -Settings.LogFlussi.Tipo.Cats
                            Log.ID = LF.GetItemID(Log.IDPV, Settings.LogFlussi.Tipo.Cats, Log.Data)
                            If Log.ID.Equals(-1L) = False Then LF.DelItem(Log.ID)


                        Case -Settings.LogFlussi.Tipo.Gapos
                            Log.ID = LF.GetItemID(Log.IDPV, Settings.LogFlussi.Tipo.Gapos, Log.Data)
                            If Log.ID.Equals(-1L) = False Then LF.DelItem(Log.ID)

                        Case -Settings.LogFlussi.Tipo.Skip
                            Log.ID = LF.GetItemID(Log.IDPV, Settings.LogFlussi.Tipo.Skip, Log.Data)
                            If Log.ID.Equals(-1L) = False Then LF.DelItem(Log.ID)

                        Case Else
                            Log.ID = LF.GetItemID(Log.IDPV, Log.CodTipo, Log.Data)
                            ' An existing entry is left unchanged, and the call still returns
                            ' True.
                            If Log.ID.Equals(-1L) = True Then LF.AddItem(Log)

                    End Select


                End Using

                ' True means the request ran without an exception, even when nothing was added or
                ' deleted.
                ris = True
            Catch ex As Exception
                ' The point-of-sale ID is pushed as log context around both error writes and
                ' popped after them, so it does not reach later log entries.
                [Shared].Log.NDCPush(Log.IDPV.ToString())
                [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.File, ex.Message, Nothing, Nothing)
                [Shared].Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Eventlog, Nothing, ex, Nothing)
                [Shared].Log.NDCPop()
                ris = False
            End Try

        End If

        Return ris
    End Function

End Class
