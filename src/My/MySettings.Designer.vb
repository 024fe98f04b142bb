Option Strict On
Option Explicit On

Imports Crono.Anag
Imports Crono.Settings

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("LocalHost")>  _
        Public ReadOnly Property DBServer() As String
            Get
                Return CType(Me("DBServer"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("DB__TPPos")>  _
        Public ReadOnly Property DBName() As String
            Get
                Return CType(Me("DBName"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sa")>  _
        Public ReadOnly Property DBUserName() As String
            Get
                Return CType(Me("DBUserName"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ENCRYPTED_DB_PASSWORD")>  _
        Public ReadOnly Property DBUserPwd() As String
            Get
                Return CType(Me("DBUserPwd"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ENCRYPTED_DB_PASSWORD")>  _
        Public ReadOnly Property StringID() As String
            Get
                Return CType(Me("StringID"),String)
            End Get
        End Property
        
        Public ReadOnly Property DBParams() As Crono.DB.SqlServer.MSSqlServer.DBParams
            Get
                If (_DBParams Is Nothing) Then
                    _DBParams = New Crono.DB.SqlServer.MSSqlServer.DBParams() With {
                              .DBServer = My.Settings.DBServer,
                              .DBName = My.Settings.DBName,
                              .DBUserName = My.Settings.DBUserName,
                              .DBUserPwd = Crono.Shared.Stringhe.Decode(My.Settings.DBUserPwd, "YOUR_DECODE_KEY")
                          }
                End If
                    
                Return _DBParams
            End Get
        End Property

        Private _DBParams As Crono.DB.SqlServer.MSSqlServer.DBParams

        Public ReadOnly Property Nazioni() As Nazioni
            Get
                If (_Nazioni Is Nothing) Then
                    _Nazioni = New Nazioni(My.Settings.DBParams, Crono.Base.Enumerati.Lingua.Italiano, True)
                End If

                Return _Nazioni
            End Get
        End Property

        Private _Nazioni As Nazioni

        Public ReadOnly Property InfoComuni() As InfoComuni
            Get

                If (_InfoComuni Is Nothing) Then
                    _InfoComuni = New InfoComuni(My.Settings.DBParams, Crono.Base.Enumerati.Lingua.Italiano)
                End If

                Return _InfoComuni
            End Get
        End Property

        Private _InfoComuni As InfoComuni

        Public ReadOnly Property Configurazioni() As Crono.Settings.Configurazioni
            Get
                If (_Configurazioni Is Nothing) Then
                    _Configurazioni = New Configurazioni(My.Settings.DBParams)
                End If

                Return _Configurazioni
            End Get
        End Property

        Private _Configurazioni As Configurazioni
    End Class
    <Global.Microsoft.VisualBasic.HideModuleName(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.CronoWS.My.MySettings
            Get
                Return Global.CronoWS.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
