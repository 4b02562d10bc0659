''' <summary>
''' Holds one clsUserSettings per operator name and reads or writes them all as a single
''' UserSettings XML block.
''' </summary>
Public Class clsUsersSettings
    ''' <summary>
    ''' Shared store for the XML getter, the XML setter and SettingsForUser. The lookup adds a name
    ''' only when no entry matches, but the XML setter adds every Settings section it finds without
    ''' checking names. A load can therefore leave two entries with the same name: SettingsForUser
    ''' then returns the first, and the XML getter writes both.
    ''' </summary>
    Private SettingsList As New List(Of clsUserSettings)

    ''' <summary>
    ''' On failure the getter returns an empty string rather than partial XML, and the setter
    ''' reports the error.
    ''' </summary>
    Public Property XML As String
        Get
            Try
                Dim xml As New WhosOnClientCore.clsXML
                ' The per-user builder in clsUserSettings.XML sets the same two output options, so
                ' the outer wrapper and each nested Settings section are emitted with matching
                ' options.
                xml.EmitSmall = True
                xml.EmitBlankTags = False

                ' Sections are written in list order: the loaded entries first, then entries added
                ' through SettingsForUser in the order they were first requested.
                xml.XMLSectionStart("UserSettings")
                For Each s As clsUserSettings In SettingsList
                    ' Entries without a user name are left out, so a settings object created for a
                    ' blank name does not survive a save and reload.
                    If s.ForUserName.Length > 0 Then
                        ' Each entry serializes itself. If an entry's own getter fails it returns
                        ' an empty string, so that operator is missing from this output while the
                        ' others are still written.
                        xml.AppendXML(s.XML, "")
                    End If
                Next
                xml.XMLSectionEnd("UserSettings")

                Return xml.GetXML
            Catch ex As Exception
                ' Only the method name and an empty detail string reach SystemError; the exception
                ' object itself is not passed on.
                SystemError("clsUsersSettings.XML.Get", "")
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                ' The list is emptied before parsing, so a failure part-way leaves only the
                ' entries read so far and earlier settings are gone.
                SettingsList.Clear()
                Dim xml As New WhosOnClientCore.clsXML
                ' The same variable is reused for every section, and each Extract call replaces
                ' its contents before the Length check reads it.
                Dim s As String = ""
                xml.XML = value
                ' Each repeated call must yield the next Settings section; an empty result ends
                ' the loop, so input with no Settings section leaves the list empty.
                xml.Extract(s, "Settings", True, False)
                ' This check is needed because Do...Loop While runs its body once before testing.
                ' Without it, an empty first result would create one entry from an empty string,
                ' and that entry's setter would fill it from My.Settings.
                If s.Length > 0 Then
                    Do
                        ' Each loaded entry starts from the field initializers rather than from
                        ' My.Settings as SettingsForUser entries do. Because s is non-empty here,
                        ' the entry's setter takes its parsing branch.
                        Dim c As New clsUserSettings
                        c.XML = s
                        SettingsList.Add(c)
                        ' Fetches the following section. For input with three Settings sections,
                        ' the body runs three times and the fourth call ends the loop.
                        xml.Extract(s, "Settings", True, False)
                    Loop While s.Length > 0
                End If
            Catch ex As Exception
                ' The list was cleared first, so a failure here can leave fewer operators than the
                ' input held, and the next XML get writes only those.
                SystemError("clsUsersSettings.XML.Set", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Matching ignores case, e.g. "Op1" and "OP1" share one entry. Reading this has a side effect:
    ''' an unknown name gets a new entry seeded from My.Settings and added to the list, so it is
    ''' written on the next save. Returns Nothing if the lookup raises, so callers must check.
    ''' </summary>
    Default Public ReadOnly Property SettingsForUser(UserName As String) As clsUserSettings
        Get
            Try
                ' A linear scan over every entry. The first match wins, which matters only when a
                ' load produced duplicate names.
                For Each s As clsUserSettings In SettingsList
                    ' Both sides are lowered with the current culture before comparing. A Nothing
                    ' UserName throws here once the list has any entry, and the Catch turns that
                    ' into a Nothing result.
                    If s.ForUserName.ToLower = UserName.ToLower Then
                        ' The list's own object is returned, so any change a caller makes to it is
                        ' what the next XML get writes, with no further call needed.
                        Return s
                    End If
                Next

                ' Reached only when no entry matched. A blank name also gets an entry here, but
                ' the XML getter leaves it out of every save.
                Dim c As New clsUserSettings
                ' The name is set before seeding because SetFromMySettings never touches
                ' ForUserName.
                c.ForUserName = UserName
                c.SetFromMySettings()

                ' Once it is added, later lookups of the same name in any letter case return this
                ' object instead of seeding another.
                SettingsList.Add(c)
                Return c
            Catch ex As Exception
                SystemError("clsUsersSettings.SettingsForUser", "")
                ' This Catch is the only place that returns Nothing; both normal paths return an
                ' entry.
                Return Nothing
            End Try
        End Get
    End Property


End Class

''' <summary>
''' Per-operator settings. The field initializers are the defaults for a fresh object until
''' SetFromMySettings or the XML setter replaces them. Adding a setting means touching four places:
''' the field, SetFromMySettings, the XML getter and the XML setter, using the same tag name in both
''' XML blocks.
''' </summary>
Public Class clsUserSettings
    ''' <summary>
    ''' The key that SettingsForUser matches case-insensitively, written first in each Settings
    ''' section. SetFromMySettings never assigns it.
    ''' </summary>
    Public ForUserName As String = ""
    ''' <summary>
    ''' Window position and size are Doubles. A fresh object starts at 100,100 with 1200 by 800, but
    ''' entries made by SettingsForUser replace these at once from My.Settings.
    ''' </summary>
    Public WindowTop As Double = 100
    Public WindowLeft As Double = 100
    Public WindowHeight As Double = 800
    Public WindowWidth As Double = 1200
    Public LastUserName As String = ""
    Public WhosOnServer As String = "localhost"
    Public WhosOnAuthString As String = "PSLHOSTED"
    ''' <summary>
    ''' Written with plain Append and read with the last Extract argument False, unlike the two
    ''' fields that use AppendPassword. This class stores the text exactly as it receives it.
    ''' </summary>
    Public LastPasswordEncrypted As String = ""
    Public MyName As String = ""
    Public MyDepartment As String = ""
    ''' <summary>
    ''' Fields without an initializer take the type default. Theme, ChatSound, SiteSortOrder,
    ''' ProxyServerType and ProxyServerPort start at 0, and Booleans without one start False.
    ''' </summary>
    Public Theme As Integer
    Public ShowNotifications As Boolean
    ''' <summary>
    ''' Stored with its %...% placeholders intact; nothing in this class replaces them.
    ''' </summary>
    Public DefaultMessage As String = "Good %TimeOfDay% %Name%. My name is %MyName% how can I help you?"
    Public DefaultTransferMessage As String = "Please pick up the chat session for visitor %Name%."
    Public AutoLogon As Boolean
    Public AutoAway As Boolean
    ''' <summary>
    ''' A minute count. A fresh object uses 5 here and 30 for AutoLogoutMins.
    ''' </summary>
    Public AutoAwayMins As Integer = 5
    Public AutoAwayOnStart As Boolean
    Public AutoLogout As Boolean
    Public AutoLogoutMins As Integer = 30
    Public LogoutOnLock As Boolean
    Public SpellCheckEnabled As Boolean = True
    Public CannedResponsesVisible As Boolean
    Public MyLanguage As String = ""
    Public SupervisorMode As Boolean
    Public SystemTrayRunningTipShown As Boolean
    Public KeepRunningOnClose As Boolean
    Public BrowserPopout As Boolean
    ''' <summary>
    ''' The four follow-window values start at 0 on a fresh object, as Double fields without an
    ''' initializer do.
    ''' </summary>
    Public WindowFollowTop As Double
    Public WindowFollowLeft As Double
    Public WindowFollowWidth As Double
    Public WindowFollowHeight As Double
    Public PDFTranscript As Boolean
    Public Office365UserName As String = ""
    ''' <summary>
    ''' Copied from My.Settings as is and passed through AppendPassword only when the XML is built.
    ''' The object itself holds whatever text it was given.
    ''' </summary>
    Public Office365Password As String = ""
    Public Office365URL As String = ""
    Public Office365SaveChats As Boolean
    Public Office365SaveChatsToFolderID As String = ""
    Public Office365CCSentTranscripts As String = ""
    Public Office365Enabled As Boolean
    ''' <summary>
    ''' Held as one string; any structure inside it is not parsed here.
    ''' </summary>
    Public RecentServers As String = ""
    Public CustomThemeLight As String = ""
    Public CustomThemeDark As String = ""
    Public CustomThemeQuarovio As String = ""
    Public CustomThemeBlue As String = ""
    Public ToolbarSmall As Boolean
    Public UILanguage As String = "English"
    Public ChatFont As String = "Segoe UI"
    Public ChatFontSize As Integer = 13
    Public ChatFontWeight As String = "Medium"
    Public ChatSound As Integer
    Public ChatTextBoxHeight As Integer = 40
    Public ProxyServerType As Integer
    Public ProxyServerHost As String = ""
    Public ProxyServerPort As Integer
    Public ProxyServerUser As String = ""
    Public ProxyServerPass As String = ""
    Public ShowAllVisitorsOnStart As Boolean = True
    Public ShowEmoji As Boolean = True
    ''' <summary>
    ''' Holds the Date type's default value until it is copied from My.Settings or read from XML.
    ''' Both XML blocks handle it through the overloads chosen by its Date type.
    ''' </summary>
    Public NewsFeedLastChecked As Date
    Public MissedChatTextBoxHeight As Integer = 80
    Public ShowOtherUsersActiveChats As Boolean = True
    Public SiteSortOrder As Integer
    ''' <summary>
    ''' Kept as a single string and passed through unchanged; no counting happens in this class.
    ''' </summary>
    Public CannedResponsesSentCount As String = ""
    Public ShowOffLineTeam As Boolean
    ''' <summary>
    ''' A day count, 7 on a fresh object.
    ''' </summary>
    Public OperatorChatCacheDays As Integer = 7
    Public HideTrackingPopup As Boolean

    ''' <summary>
    ''' Unlike the other strings it has no initializer, so a fresh object holds Nothing here until
    ''' SetFromMySettings or the XML setter assigns it. In both XML blocks its tag sits right after
    ''' ChatSound rather than in field order.
    ''' </summary>
    Public CustomSound As String

    ''' <summary>
    ''' Copies the application settings into this object, overwriting values already held, but
    ''' leaves ForUserName as it is. On an error, fields copied before the failure keep their new
    ''' values.
    ''' </summary>
    Public Sub SetFromMySettings()
        ' My.Settings holds one set of application values, so every entry seeded here gets the
        ' same values whatever its ForUserName. Per-operator differences come only from later
        ' changes or from XML.
        Try
            With My.Settings
                ' Each line reads a strongly typed My.Settings property. Removing or renaming a
                ' setting therefore breaks the build here rather than failing at run time.
                WindowTop = .WindowTop
                WindowLeft = .WindowLeft
                WindowHeight = .WindowHeight
                WindowWidth = .WindowWidth
                LastUserName = .LastUserName
                WhosOnServer = .WhosOnServer
                WhosOnAuthString = .WhosOnAuthString
                LastPasswordEncrypted = .LastPasswordEncrypted
                MyName = .MyName
                MyDepartment = .MyDepartment
                Theme = .Theme
                ShowNotifications = .ShowNotifications
                DefaultMessage = .DefaultMessage
                DefaultTransferMessage = .DefaultTransferMessage
                ' The application setting is named AutoLogin while the field and the XML tag are
                ' AutoLogon.
                AutoLogon = .AutoLogin
                AutoAway = .AutoAway
                AutoAwayMins = .AutoAwayMins
                AutoAwayOnStart = .AutoAwayOnStart
                AutoLogout = .AutoLogout
                AutoLogoutMins = .AutoLogoutMins
                LogoutOnLock = .LogoutOnLock
                SpellCheckEnabled = .SpellCheckEnabled
                CannedResponsesVisible = .CannedResponsesVisible
                MyLanguage = .MyLanguage
                SupervisorMode = .SupervisorMode
                SystemTrayRunningTipShown = .SystemTrayRunningTipShown
                KeepRunningOnClose = .KeepRunningOnClose
                BrowserPopout = .BrowserPopout
                WindowFollowTop = .WindowFollowTop
                WindowFollowLeft = .WindowFollowLeft
                WindowFollowWidth = .WindowFollowWidth
                WindowFollowHeight = .WindowFollowHeight
                PDFTranscript = .PDFTranscript
                Office365UserName = .Office365UserName
                Office365Password = .Office365Password
                Office365URL = .Office365URL
                Office365SaveChats = .Office365SaveChats
                Office365SaveChatsToFolderID = .Office365SaveChatsToFolderID
                Office365CCSentTranscripts = .Office365CCSentTranscripts
                Office365Enabled = .Office365Enabled
                RecentServers = .RecentServers
                CustomThemeLight = .CustomThemeLight
                CustomThemeDark = .CustomThemeDark
                CustomThemeQuarovio = .CustomThemeQuarovio
                CustomThemeBlue = .CustomThemeBlue
                ToolbarSmall = .ToolbarSmall
                UILanguage = .UILanguage
                ChatFont = .ChatFont
                ChatFontSize = .ChatFontSize
                ChatFontWeight = .ChatFontWeight
                ChatSound = .ChatSound
                ChatTextBoxHeight = .ChatTextBoxHeight
                ProxyServerType = .ProxyServerType
                ProxyServerHost = .ProxyServerHost
                ProxyServerPort = .ProxyServerPort
                ProxyServerUser = .ProxyServerUser
                ProxyServerPass = .ProxyServerPass
                ShowAllVisitorsOnStart = .ShowAllVisitorsOnStart
                ShowEmoji = .ShowEmoji
                NewsFeedLastChecked = .NewsFeedLastChecked
                MissedChatTextBoxHeight = .MissedChatTextBoxHeight
                ShowOtherUsersActiveChats = .ShowOtherUsersActiveChats
                SiteSortOrder = .SiteSortOrder
                CannedResponsesSentCount = .CannedResponsesSentCount
                ShowOffLineTeam = .ShowOffLineTeam
                OperatorChatCacheDays = .OperatorChatCacheDays
                HideTrackingPopup = .HideTrackingPopup
                ' Copied last here even though both XML blocks place it after ChatSound; the order
                ' of these assignments has no effect on the result.
                CustomSound = .CustomSound
            End With
        Catch ex As Exception
            ' Only the method name is reported, not which setting was being copied when the
            ' failure happened.
            SystemError("clsUserSettings.SetFromMySettings", "")
        End Try
    End Sub

    ''' <summary>
    ''' Produces one Settings section. These tag names are the keys the setter reads, so renaming
    ''' one stops that value loading from XML already saved.
    ''' </summary>
    Public Property XML As String
        Get
            Try
                Dim xml As New WhosOnClientCore.clsXML
                xml.EmitSmall = True
                xml.EmitBlankTags = False

                ' Each operator becomes one Settings section. clsUsersSettings.XML nests these
                ' inside its UserSettings block, and its setter splits them back out by this tag
                ' name.
                xml.XMLSectionStart("Settings")
                ' Written like any other value; the outer getter has already skipped entries whose
                ' name is empty.
                xml.Append(ForUserName, "ForUserName")
                ' Non-string fields go through the Append overload chosen by the field's type and
                ' are matched in the setter by two-argument Extract calls on the same field.
                xml.Append(WindowTop, "WindowTop")
                xml.Append(WindowLeft, "WindowLeft")
                xml.Append(WindowHeight, "WindowHeight")
                xml.Append(WindowWidth, "WindowWidth")
                xml.Append(LastUserName, "LastUserName")
                xml.Append(WhosOnServer, "WhosOnServer")
                xml.Append(WhosOnAuthString, "WhosOnAuthString")
                xml.Append(LastPasswordEncrypted, "LastPasswordEncrypted")
                xml.Append(MyName, "MyName")
                xml.Append(MyDepartment, "MyDepartment")
                xml.Append(Theme, "Theme")
                xml.Append(ShowNotifications, "ShowNotifications")
                xml.Append(DefaultMessage, "DefaultMessage")
                xml.Append(DefaultTransferMessage, "DefaultTransferMessage")
                xml.Append(AutoLogon, "AutoLogon")
                xml.Append(AutoAway, "AutoAway")
                xml.Append(AutoAwayMins, "AutoAwayMins")
                xml.Append(AutoAwayOnStart, "AutoAwayOnStart")
                xml.Append(AutoLogout, "AutoLogout")
                xml.Append(AutoLogoutMins, "AutoLogoutMins")
                xml.Append(LogoutOnLock, "LogoutOnLock")
                xml.Append(SpellCheckEnabled, "SpellCheckEnabled")
                xml.Append(CannedResponsesVisible, "CannedResponsesVisible")
                xml.Append(MyLanguage, "MyLanguage")
                xml.Append(SupervisorMode, "SupervisorMode")
                xml.Append(SystemTrayRunningTipShown, "SystemTrayRunningTipShown")
                xml.Append(KeepRunningOnClose, "KeepRunningOnClose")
                xml.Append(BrowserPopout, "BrowserPopout")
                xml.Append(WindowFollowTop, "WindowFollowTop")
                xml.Append(WindowFollowLeft, "WindowFollowLeft")
                xml.Append(WindowFollowWidth, "WindowFollowWidth")
                xml.Append(WindowFollowHeight, "WindowFollowHeight")
                xml.Append(PDFTranscript, "PDFTranscript")
                xml.Append(Office365UserName, "Office365UserName")
                ' Both password fields are written with AppendPassword and read back with the last
                ' Extract argument set to True; the two sides must stay paired.
                xml.AppendPassword(Office365Password, "Office365Password")
                xml.Append(Office365URL, "Office365URL")
                xml.Append(Office365SaveChats, "Office365SaveChats")
                xml.Append(Office365SaveChatsToFolderID, "Office365SaveChatsToFolderID")
                xml.Append(Office365CCSentTranscripts, "Office365CCSentTranscripts")
                xml.Append(Office365Enabled, "Office365Enabled")
                xml.Append(RecentServers, "RecentServers")
                xml.Append(CustomThemeLight, "CustomThemeLight")
                xml.Append(CustomThemeDark, "CustomThemeDark")
                xml.Append(CustomThemeQuarovio, "CustomThemeQuarovio")
                xml.Append(CustomThemeBlue, "CustomThemeBlue")
                xml.Append(ToolbarSmall, "ToolbarSmall")
                xml.Append(UILanguage, "UILanguage")
                xml.Append(ChatFont, "ChatFont")
                xml.Append(ChatFontSize, "ChatFontSize")
                xml.Append(ChatFontWeight, "ChatFontWeight")
                xml.Append(ChatSound, "ChatSound")
                ' Tag order here follows the setter's Extract order, including CustomSound placed
                ' after ChatSound.
                xml.Append(CustomSound, "CustomSound")
                xml.Append(ChatTextBoxHeight, "ChatTextBoxHeight")
                xml.Append(ProxyServerType, "ProxyServerType")
                xml.Append(ProxyServerHost, "ProxyServerHost")
                xml.Append(ProxyServerPort, "ProxyServerPort")
                xml.Append(ProxyServerUser, "ProxyServerUser")
                xml.AppendPassword(ProxyServerPass, "ProxyServerPass")
                xml.Append(ShowAllVisitorsOnStart, "ShowAllVisitorsOnStart")
                xml.Append(ShowEmoji, "ShowEmoji")
                xml.Append(NewsFeedLastChecked, "NewsFeedLastChecked")
                xml.Append(MissedChatTextBoxHeight, "MissedChatTextBoxHeight")
                xml.Append(ShowOtherUsersActiveChats, "ShowOtherUsersActiveChats")
                xml.Append(SiteSortOrder, "SiteSortOrder")
                xml.Append(CannedResponsesSentCount, "CannedResponsesSentCount")
                xml.Append(ShowOffLineTeam, "ShowOffLineTeam")
                xml.Append(OperatorChatCacheDays, "OperatorChatCacheDays")
                xml.Append(HideTrackingPopup, "HideTrackingPopup")

                xml.XMLSectionEnd("Settings")

                Return xml.GetXML
            Catch ex As Exception
                ' An empty result makes the outer getter write nothing for this operator while the
                ' others are still saved.
                SystemError("clsUserSettings.XML.Get", "")
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                ' An empty string resets every field except ForUserName from My.Settings instead
                ' of keeping the current values.
                If value.Length > 0 Then
                    Dim xml As New WhosOnClientCore.clsXML
                    ' The whole section is loaded once, and each Extract below then looks up its
                    ' own tag within it.
                    xml.XML = value
                    ' The name comes from the section itself, so the tag's value, not the name
                    ' that led to this object, becomes the lookup key.
                    xml.Extract(ForUserName, "ForUserName", False, False)
                    ' Non-string fields use the two-argument form. String fields pass two extra
                    ' Booleans: False, False everywhere except the two password fields.
                    xml.Extract(WindowTop, "WindowTop")
                    xml.Extract(WindowLeft, "WindowLeft")
                    xml.Extract(WindowHeight, "WindowHeight")
                    xml.Extract(WindowWidth, "WindowWidth")
                    xml.Extract(LastUserName, "LastUserName", False, False)
                    xml.Extract(WhosOnServer, "WhosOnServer", False, False)
                    xml.Extract(WhosOnAuthString, "WhosOnAuthString", False, False)
                    xml.Extract(LastPasswordEncrypted, "LastPasswordEncrypted", False, False)
                    xml.Extract(MyName, "MyName", False, False)
                    xml.Extract(MyDepartment, "MyDepartment", False, False)
                    xml.Extract(Theme, "Theme")
                    xml.Extract(ShowNotifications, "ShowNotifications")
                    xml.Extract(DefaultMessage, "DefaultMessage", False, False)
                    xml.Extract(DefaultTransferMessage, "DefaultTransferMessage", False, False)
                    xml.Extract(AutoLogon, "AutoLogon")
                    xml.Extract(AutoAway, "AutoAway")
                    xml.Extract(AutoAwayMins, "AutoAwayMins")
                    xml.Extract(AutoAwayOnStart, "AutoAwayOnStart")
                    xml.Extract(AutoLogout, "AutoLogout")
                    xml.Extract(AutoLogoutMins, "AutoLogoutMins")
                    xml.Extract(LogoutOnLock, "LogoutOnLock")
                    xml.Extract(SpellCheckEnabled, "SpellCheckEnabled")
                    xml.Extract(CannedResponsesVisible, "CannedResponsesVisible")
                    xml.Extract(MyLanguage, "MyLanguage", False, False)
                    xml.Extract(SupervisorMode, "SupervisorMode")
                    xml.Extract(SystemTrayRunningTipShown, "SystemTrayRunningTipShown")
                    xml.Extract(KeepRunningOnClose, "KeepRunningOnClose")
                    xml.Extract(BrowserPopout, "BrowserPopout")
                    xml.Extract(WindowFollowTop, "WindowFollowTop")
                    xml.Extract(WindowFollowLeft, "WindowFollowLeft")
                    xml.Extract(WindowFollowWidth, "WindowFollowWidth")
                    xml.Extract(WindowFollowHeight, "WindowFollowHeight")
                    xml.Extract(PDFTranscript, "PDFTranscript")
                    xml.Extract(Office365UserName, "Office365UserName", False, False)
                    ' The last argument True matches AppendPassword in the getter; ProxyServerPass
                    ' follows the same pairing.
                    xml.Extract(Office365Password, "Office365Password", False, True)
                    xml.Extract(Office365URL, "Office365URL", False, False)
                    xml.Extract(Office365SaveChats, "Office365SaveChats")
                    xml.Extract(Office365SaveChatsToFolderID, "Office365SaveChatsToFolderID", False, False)
                    xml.Extract(Office365CCSentTranscripts, "Office365CCSentTranscripts", False, False)
                    xml.Extract(Office365Enabled, "Office365Enabled")
                    xml.Extract(RecentServers, "RecentServers", False, False)
                    xml.Extract(CustomThemeLight, "CustomThemeLight", False, False)
                    xml.Extract(CustomThemeDark, "CustomThemeDark", False, False)
                    xml.Extract(CustomThemeQuarovio, "CustomThemeQuarovio", False, False)
                    xml.Extract(CustomThemeBlue, "CustomThemeBlue", False, False)
                    xml.Extract(ToolbarSmall, "ToolbarSmall")
                    xml.Extract(UILanguage, "UILanguage", False, False)
                    xml.Extract(ChatFont, "ChatFont", False, False)
                    xml.Extract(ChatFontSize, "ChatFontSize")
                    xml.Extract(ChatFontWeight, "ChatFontWeight", False, False)
                    xml.Extract(ChatSound, "ChatSound")
                    xml.Extract(CustomSound, "CustomSound", False, False)
                    xml.Extract(ChatTextBoxHeight, "ChatTextBoxHeight")
                    xml.Extract(ProxyServerType, "ProxyServerType")
                    xml.Extract(ProxyServerHost, "ProxyServerHost", False, False)
                    xml.Extract(ProxyServerPort, "ProxyServerPort")
                    xml.Extract(ProxyServerUser, "ProxyServerUser", False, False)
                    xml.Extract(ProxyServerPass, "ProxyServerPass", False, True)
                    xml.Extract(ShowAllVisitorsOnStart, "ShowAllVisitorsOnStart")
                    xml.Extract(ShowEmoji, "ShowEmoji")
                    ' Read back through the Extract overload chosen by the field's Date type,
                    ' pairing with the Append call in the getter.
                    xml.Extract(NewsFeedLastChecked, "NewsFeedLastChecked")
                    xml.Extract(MissedChatTextBoxHeight, "MissedChatTextBoxHeight")
                    xml.Extract(ShowOtherUsersActiveChats, "ShowOtherUsersActiveChats")
                    xml.Extract(SiteSortOrder, "SiteSortOrder")
                    xml.Extract(CannedResponsesSentCount, "CannedResponsesSentCount", False, False)
                    xml.Extract(ShowOffLineTeam, "ShowOffLineTeam")
                    xml.Extract(OperatorChatCacheDays, "OperatorChatCacheDays")
                    ' A field appended in the getter but not extracted here is written on every
                    ' save. For entries rebuilt by clsUsersSettings.XML, it then comes back at its
                    ' initializer value.
                    xml.Extract(HideTrackingPopup, "HideTrackingPopup")
                Else
                    'use default values
                    SetFromMySettings()
                End If

            Catch ex As Exception
                ' A failure part-way leaves the fields read so far updated and the rest as they
                ' were.
                SystemError("clsUserSettings.XML.Set", "")
            End Try
        End Set
    End Property

End Class
