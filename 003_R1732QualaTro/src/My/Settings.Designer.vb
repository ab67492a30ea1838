Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sqlserver01.example")>  _
        Public Property DBServerName() As String
            Get
                Return CType(Me("DBServerName"),String)
            End Get
            Set(ByVal value As String)
                Me("DBServerName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ToolSaver")>  _
        Public Property DBName() As String
            Get
                Return CType(Me("DBName"),String)
            End Get
            Set(ByVal value As String)
                Me("DBName") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("RFID_SVC")>  _
        Public Property DBUserID() As String
            Get
                Return CType(Me("DBUserID"),String)
            End Get
            Set(ByVal value As String)
                Me("DBUserID") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("YOUR_DB_PASSWORD")>  _
        Public Property DBPassWord() As String
            Get
                Return CType(Me("DBPassWord"),String)
            End Get
            Set(ByVal value As String)
                Me("DBPassWord") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=sqlserver01.example;Initial Catalog=ToolSaver;Persist Security Info=True;User"& _ 
            " ID=RFID_SVC;Password=YOUR_DB_PASSWORD <mailto:YOUR_DB_PASSWORD>"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10))>  _
        Public Property SQLConnectionString() As String
            Get
                Return CType(Me("SQLConnectionString"),String)
            End Get
            Set(ByVal value As String)
                Me("SQLConnectionString") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("L400")>  _
        Public Property ReaderType() As String
            Get
                Return CType(Me("ReaderType"),String)
            End Get
            Set(ByVal value As String)
                Me("ReaderType") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1000")>  _
        Public Property Antenna1Power() As Integer
            Get
                Return CType(Me("Antenna1Power"),Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Antenna1Power") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1000")>  _
        Public Property Antenna2Power() As Integer
            Get
                Return CType(Me("Antenna2Power"),Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Antenna2Power") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("192.168.0.66")>  _
        Public Property L400IPAddress() As String
            Get
                Return CType(Me("L400IPAddress"),String)
            End Get
            Set(ByVal value As String)
                Me("L400IPAddress") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Com2")>  _
        Public Property S002ComPort() As String
            Get
                Return CType(Me("S002ComPort"),String)
            End Get
            Set(ByVal value As String)
                Me("S002ComPort") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property L400UseUSB() As Boolean
            Get
                Return CType(Me("L400UseUSB"),Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("L400UseUSB") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://ws-prod.example:5656/soap/rpc")>  _
        Public Property WS_URL() As String
            Get
                Return CType(Me("WS_URL"),String)
            End Get
            Set(ByVal value As String)
                Me("WS_URL") = value
            End Set
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://ws-dev.example:5555/soap/rpc")>  _
        Public ReadOnly Property ToolSaver_Smart_Cart_webM_NIMS_RFID_services_pubService() As String
            Get
                Return CType(Me("ToolSaver_Smart_Cart_webM_NIMS_RFID_services_pubService"),String)
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DemoMode() As Boolean
            Get
                Return CType(Me("DemoMode"),Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("DemoMode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property WS_UserID() As String
            Get
                Return CType(Me("WS_UserID"),String)
            End Get
            Set(ByVal value As String)
                Me("WS_UserID") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property WS_PassWord() As String
            Get
                Return CType(Me("WS_PassWord"),String)
            End Get
            Set(ByVal value As String)
                Me("WS_PassWord") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("BARCODE")>  _
        Public Property EmployeeIDType() As String
            Get
                Return CType(Me("EmployeeIDType"),String)
            End Get
            Set(ByVal value As String)
                Me("EmployeeIDType") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property WebServiceSecurity() As Boolean
            Get
                Return CType(Me("WebServiceSecurity"),Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("WebServiceSecurity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property L400Antennas() As Integer
            Get
                Return CType(Me("L400Antennas"),Integer)
            End Get
            Set(ByVal value As Integer)
                Me("L400Antennas") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("FENROZA Location 1")>  _
        Public Property CartID() As String
            Get
                Return CType(Me("CartID"),String)
            End Get
            Set(ByVal value As String)
                Me("CartID") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property FullScreen() As Boolean
            Get
                Return CType(Me("FullScreen"),Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("FullScreen") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastZone() As String
            Get
                Return CType(Me("LastZone"),String)
            End Get
            Set(ByVal value As String)
                Me("LastZone") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastWorkGroup() As String
            Get
                Return CType(Me("LastWorkGroup"),String)
            End Get
            Set(ByVal value As String)
                Me("LastWorkGroup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("C:\temp\photos")>  _
        Public Property PhotoStorageLocation() As String
            Get
                Return CType(Me("PhotoStorageLocation"),String)
            End Get
            Set(ByVal value As String)
                Me("PhotoStorageLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("15")>  _
        Public Property MessageTimeOutSeconds() As Integer
            Get
                Return CType(Me("MessageTimeOutSeconds"),Integer)
            End Get
            Set(ByVal value As Integer)
                Me("MessageTimeOutSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property PhotoTimeOutSeconds() As String
            Get
                Return CType(Me("PhotoTimeOutSeconds"),String)
            End Get
            Set(ByVal value As String)
                Me("PhotoTimeOutSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1983-01-01")>  _
        Public Property BeginDate() As Date
            Get
                Return CType(Me("BeginDate"),Date)
            End Get
            Set(ByVal value As Date)
                Me("BeginDate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2010-12-31")>  _
        Public Property EndDate() As Date
            Get
                Return CType(Me("EndDate"),Date)
            End Get
            Set(ByVal value As Date)
                Me("EndDate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SettingsUpgraded() As Boolean
            Get
                Return CType(Me("SettingsUpgraded"),Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("SettingsUpgraded") = value
            End Set
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost/TestNameWebService/GetName.asmx")>  _
        Public ReadOnly Property QualaTro_WebM_NIMS_RFID_services_pubService() As String
            Get
                Return CType(Me("QualaTro_WebM_NIMS_RFID_services_pubService"),String)
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1983-01-01")>  _
        Public Property ReportDateFrom() As Date
            Get
                Return CType(Me("ReportDateFrom"),Date)
            End Get
            Set(ByVal value As Date)
                Me("ReportDateFrom") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2020-12-31")>  _
        Public Property ReportDateTo() As Date
            Get
                Return CType(Me("ReportDateTo"),Date)
            End Get
            Set(ByVal value As Date)
                Me("ReportDateTo") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property UseCamera() As Boolean
            Get
                Return CType(Me("UseCamera"),Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("UseCamera") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sqlserver01.example")>  _
        Public Property dbservername1() As String
            Get
                Return CType(Me("dbservername1"),String)
            End Get
            Set(ByVal value As String)
                Me("dbservername1") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.R1732___QualaTro.My.MySettings
            Get
                Return Global.R1732___QualaTro.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
