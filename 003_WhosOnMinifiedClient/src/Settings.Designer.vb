Option Strict On
Option Explicit On


<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Partial Friend NotInheritable Class Settings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings()),Settings)
    
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
    
    Public Shared ReadOnly Property [Default]() As Settings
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
     Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
    Public Property WindowTop() As Double
        Get
            Return CType(Me("WindowTop"),Double)
        End Get
        Set
            Me("WindowTop") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
    Public Property WindowLeft() As Double
        Get
            Return CType(Me("WindowLeft"),Double)
        End Get
        Set
            Me("WindowLeft") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("800")>  _
    Public Property WindowHeight() As Double
        Get
            Return CType(Me("WindowHeight"),Double)
        End Get
        Set
            Me("WindowHeight") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1200")>  _
    Public Property WindowWidth() As Double
        Get
            Return CType(Me("WindowWidth"),Double)
        End Get
        Set
            Me("WindowWidth") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Normal")>  _
    Public Property WindowState() As Global.System.Windows.WindowState
        Get
            Return CType(Me("WindowState"),Global.System.Windows.WindowState)
        End Get
        Set
            Me("WindowState") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("500")>  _
    Public Property WindowChatWidth() As Double
        Get
            Return CType(Me("WindowChatWidth"),Double)
        End Get
        Set
            Me("WindowChatWidth") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUserName() As String
        Get
            Return CType(Me("LastUserName"),String)
        End Get
        Set
            Me("LastUserName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property AutoLogin() As Boolean
        Get
            Return CType(Me("AutoLogin"),Boolean)
        End Get
        Set
            Me("AutoLogin") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property WhosOnServer() As String
        Get
            Return CType(Me("WhosOnServer"),String)
        End Get
        Set
            Me("WhosOnServer") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("PSLHOSTED")>  _
    Public Property WhosOnAuthString() As String
        Get
            Return CType(Me("WhosOnAuthString"),String)
        End Get
        Set
            Me("WhosOnAuthString") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastPasswordEncrypted() As String
        Get
            Return CType(Me("LastPasswordEncrypted"),String)
        End Get
        Set
            Me("LastPasswordEncrypted") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property MyName() As String
        Get
            Return CType(Me("MyName"),String)
        End Get
        Set
            Me("MyName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property MyDepartment() As String
        Get
            Return CType(Me("MyDepartment"),String)
        End Get
        Set
            Me("MyDepartment") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property Theme() As Integer
        Get
            Return CType(Me("Theme"),Integer)
        End Get
        Set
            Me("Theme") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowNotifications() As Boolean
        Get
            Return CType(Me("ShowNotifications"),Boolean)
        End Get
        Set
            Me("ShowNotifications") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Good %TimeOfDay% %Name%. My name is %MyName% how can I help you?")>  _
    Public Property DefaultMessage() As String
        Get
            Return CType(Me("DefaultMessage"),String)
        End Get
        Set
            Me("DefaultMessage") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property AutoAway() As Boolean
        Get
            Return CType(Me("AutoAway"),Boolean)
        End Get
        Set
            Me("AutoAway") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("5")>  _
    Public Property AutoAwayMins() As Integer
        Get
            Return CType(Me("AutoAwayMins"),Integer)
        End Get
        Set
            Me("AutoAwayMins") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Please pick up the chat session for visitor %Name%.")>  _
    Public Property DefaultTransferMessage() As String
        Get
            Return CType(Me("DefaultTransferMessage"),String)
        End Get
        Set
            Me("DefaultTransferMessage") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property SpellCheckEnabled() As Boolean
        Get
            Return CType(Me("SpellCheckEnabled"),Boolean)
        End Get
        Set
            Me("SpellCheckEnabled") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property AutoAwayOnStart() As Boolean
        Get
            Return CType(Me("AutoAwayOnStart"),Boolean)
        End Get
        Set
            Me("AutoAwayOnStart") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property CannedResponsesVisible() As Boolean
        Get
            Return CType(Me("CannedResponsesVisible"),Boolean)
        End Get
        Set
            Me("CannedResponsesVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property MyLanguage() As String
        Get
            Return CType(Me("MyLanguage"),String)
        End Get
        Set
            Me("MyLanguage") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property SupervisorMode() As Boolean
        Get
            Return CType(Me("SupervisorMode"),Boolean)
        End Get
        Set
            Me("SupervisorMode") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property SystemTrayRunningTipShown() As Boolean
        Get
            Return CType(Me("SystemTrayRunningTipShown"),Boolean)
        End Get
        Set
            Me("SystemTrayRunningTipShown") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property KeepRunningOnClose() As Boolean
        Get
            Return CType(Me("KeepRunningOnClose"),Boolean)
        End Get
        Set
            Me("KeepRunningOnClose") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property BrowserPopout() As Boolean
        Get
            Return CType(Me("BrowserPopout"),Boolean)
        End Get
        Set
            Me("BrowserPopout") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property WindowFollowTop() As Double
        Get
            Return CType(Me("WindowFollowTop"),Double)
        End Get
        Set
            Me("WindowFollowTop") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property WindowFollowLeft() As Double
        Get
            Return CType(Me("WindowFollowLeft"),Double)
        End Get
        Set
            Me("WindowFollowLeft") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property WindowFollowHeight() As Double
        Get
            Return CType(Me("WindowFollowHeight"),Double)
        End Get
        Set
            Me("WindowFollowHeight") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property WindowFollowWidth() As Double
        Get
            Return CType(Me("WindowFollowWidth"),Double)
        End Get
        Set
            Me("WindowFollowWidth") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property PDFTranscript() As Boolean
        Get
            Return CType(Me("PDFTranscript"),Boolean)
        End Get
        Set
            Me("PDFTranscript") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property Office365UserName() As String
        Get
            Return CType(Me("Office365UserName"),String)
        End Get
        Set
            Me("Office365UserName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property Office365Password() As String
        Get
            Return CType(Me("Office365Password"),String)
        End Get
        Set
            Me("Office365Password") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property Office365URL() As String
        Get
            Return CType(Me("Office365URL"),String)
        End Get
        Set
            Me("Office365URL") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property Office365SaveChats() As Boolean
        Get
            Return CType(Me("Office365SaveChats"),Boolean)
        End Get
        Set
            Me("Office365SaveChats") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property Office365SaveChatsToFolderID() As String
        Get
            Return CType(Me("Office365SaveChatsToFolderID"),String)
        End Get
        Set
            Me("Office365SaveChatsToFolderID") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property Office365Enabled() As Boolean
        Get
            Return CType(Me("Office365Enabled"),Boolean)
        End Get
        Set
            Me("Office365Enabled") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property Office365CCSentTranscripts() As String
        Get
            Return CType(Me("Office365CCSentTranscripts"),String)
        End Get
        Set
            Me("Office365CCSentTranscripts") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property AutoLogout() As Boolean
        Get
            Return CType(Me("AutoLogout"),Boolean)
        End Get
        Set
            Me("AutoLogout") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
    Public Property AutoLogoutMins() As Integer
        Get
            Return CType(Me("AutoLogoutMins"),Integer)
        End Get
        Set
            Me("AutoLogoutMins") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property LogoutOnLock() As Boolean
        Get
            Return CType(Me("LogoutOnLock"),Boolean)
        End Get
        Set
            Me("LogoutOnLock") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property RecentServers() As String
        Get
            Return CType(Me("RecentServers"),String)
        End Get
        Set
            Me("RecentServers") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property NewsFeedXML() As String
        Get
            Return CType(Me("NewsFeedXML"),String)
        End Get
        Set
            Me("NewsFeedXML") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CustomThemeLight() As String
        Get
            Return CType(Me("CustomThemeLight"),String)
        End Get
        Set
            Me("CustomThemeLight") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CustomThemeDark() As String
        Get
            Return CType(Me("CustomThemeDark"),String)
        End Get
        Set
            Me("CustomThemeDark") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CustomThemeQuarovio() As String
        Get
            Return CType(Me("CustomThemeQuarovio"),String)
        End Get
        Set
            Me("CustomThemeQuarovio") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CustomThemeBlue() As String
        Get
            Return CType(Me("CustomThemeBlue"),String)
        End Get
        Set
            Me("CustomThemeBlue") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ToolbarSmall() As Boolean
        Get
            Return CType(Me("ToolbarSmall"),Boolean)
        End Get
        Set
            Me("ToolbarSmall") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property UILanguage() As String
        Get
            Return CType(Me("UILanguage"),String)
        End Get
        Set
            Me("UILanguage") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Segoe UI")>  _
    Public Property ChatFont() As String
        Get
            Return CType(Me("ChatFont"),String)
        End Get
        Set
            Me("ChatFont") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("13")>  _
    Public Property ChatFontSize() As Integer
        Get
            Return CType(Me("ChatFontSize"),Integer)
        End Get
        Set
            Me("ChatFontSize") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Medium")>  _
    Public Property ChatFontWeight() As String
        Get
            Return CType(Me("ChatFontWeight"),String)
        End Get
        Set
            Me("ChatFontWeight") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property UpgradeRequired() As Boolean
        Get
            Return CType(Me("UpgradeRequired"),Boolean)
        End Get
        Set
            Me("UpgradeRequired") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property ProxyServerType() As Integer
        Get
            Return CType(Me("ProxyServerType"),Integer)
        End Get
        Set
            Me("ProxyServerType") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property ProxyServerHost() As String
        Get
            Return CType(Me("ProxyServerHost"),String)
        End Get
        Set
            Me("ProxyServerHost") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property ProxyServerPort() As Integer
        Get
            Return CType(Me("ProxyServerPort"),Integer)
        End Get
        Set
            Me("ProxyServerPort") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property ProxyServerUser() As String
        Get
            Return CType(Me("ProxyServerUser"),String)
        End Get
        Set
            Me("ProxyServerUser") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property ProxyServerPass() As String
        Get
            Return CType(Me("ProxyServerPass"),String)
        End Get
        Set
            Me("ProxyServerPass") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowAllVisitorsOnStart() As Boolean
        Get
            Return CType(Me("ShowAllVisitorsOnStart"),Boolean)
        End Get
        Set
            Me("ShowAllVisitorsOnStart") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("40")>  _
    Public Property ChatTextBoxHeight() As Integer
        Get
            Return CType(Me("ChatTextBoxHeight"),Integer)
        End Get
        Set
            Me("ChatTextBoxHeight") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowEmoji() As Boolean
        Get
            Return CType(Me("ShowEmoji"),Boolean)
        End Get
        Set
            Me("ShowEmoji") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Property NewsFeedLastChecked() As Date
        Get
            Return CType(Me("NewsFeedLastChecked"),Date)
        End Get
        Set
            Me("NewsFeedLastChecked") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("80")>  _
    Public Property MissedChatTextBoxHeight() As Integer
        Get
            Return CType(Me("MissedChatTextBoxHeight"),Integer)
        End Get
        Set
            Me("MissedChatTextBoxHeight") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowOtherUsersActiveChats() As Boolean
        Get
            Return CType(Me("ShowOtherUsersActiveChats"),Boolean)
        End Get
        Set
            Me("ShowOtherUsersActiveChats") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property SiteSortOrder() As Integer
        Get
            Return CType(Me("SiteSortOrder"),Integer)
        End Get
        Set
            Me("SiteSortOrder") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CannedResponsesSentCount() As String
        Get
            Return CType(Me("CannedResponsesSentCount"),String)
        End Get
        Set
            Me("CannedResponsesSentCount") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ShowOffLineTeam() As Boolean
        Get
            Return CType(Me("ShowOffLineTeam"),Boolean)
        End Get
        Set
            Me("ShowOffLineTeam") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property ChatSound() As Integer
        Get
            Return CType(Me("ChatSound"),Integer)
        End Get
        Set
            Me("ChatSound") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("7")>  _
    Public Property OperatorChatCacheDays() As Integer
        Get
            Return CType(Me("OperatorChatCacheDays"),Integer)
        End Get
        Set
            Me("OperatorChatCacheDays") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property HideTrackingPopup() As Boolean
        Get
            Return CType(Me("HideTrackingPopup"),Boolean)
        End Get
        Set
            Me("HideTrackingPopup") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property UsersSettingsXML() As String
        Get
            Return CType(Me("UsersSettingsXML"),String)
        End Get
        Set
            Me("UsersSettingsXML") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ChatTransferSkillSelected() As Boolean
        Get
            Return CType(Me("ChatTransferSkillSelected"),Boolean)
        End Get
        Set
            Me("ChatTransferSkillSelected") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DebugLog() As Boolean
        Get
            Return CType(Me("DebugLog"),Boolean)
        End Get
        Set
            Me("DebugLog") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastDisplay() As String
        Get
            Return CType(Me("LastDisplay"),String)
        End Get
        Set
            Me("LastDisplay") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property GroupOperators() As Boolean
        Get
            Return CType(Me("GroupOperators"),Boolean)
        End Get
        Set
            Me("GroupOperators") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ShowOperatorsForTransferOnlyOnline() As Boolean
        Get
            Return CType(Me("ShowOperatorsForTransferOnlyOnline"),Boolean)
        End Get
        Set
            Me("ShowOperatorsForTransferOnlyOnline") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ShowAllSkillsForTransfer() As Boolean
        Get
            Return CType(Me("ShowAllSkillsForTransfer"),Boolean)
        End Get
        Set
            Me("ShowAllSkillsForTransfer") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("300")>  _
    Public Property CannedResponsesWidth() As Double
        Get
            Return CType(Me("CannedResponsesWidth"),Double)
        End Get
        Set
            Me("CannedResponsesWidth") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ShowVisitorNotifications() As Boolean
        Get
            Return CType(Me("ShowVisitorNotifications"),Boolean)
        End Get
        Set
            Me("ShowVisitorNotifications") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowSuggestions() As String
        Get
            Return CType(Me("ShowSuggestions"),String)
        End Get
        Set
            Me("ShowSuggestions") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("https://crm.example/api/")>  _
    Public Property CRMEndpoint() As String
        Get
            Return CType(Me("CRMEndpoint"),String)
        End Get
        Set
            Me("CRMEndpoint") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property HideQueuePopup() As Boolean
        Get
            Return CType(Me("HideQueuePopup"),Boolean)
        End Get
        Set
            Me("HideQueuePopup") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ChatListGroupBySkill() As Boolean
        Get
            Return CType(Me("ChatListGroupBySkill"),Boolean)
        End Get
        Set
            Me("ChatListGroupBySkill") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CustomSound() As String
        Get
            Return CType(Me("CustomSound"),String)
        End Get
        Set
            Me("CustomSound") = value
        End Set
    End Property
End Class

' My.Settings: the class above sits at the root namespace, so the accessor hands on to its Default.
Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.WhosOnMinifiedClient.Settings
            Get
                Return Global.WhosOnMinifiedClient.Settings.Default
            End Get
        End Property
    End Module
End Namespace
