' Implements the options panel. The constructor copies My.Settings and the connected user's server
' overrides into the controls, and Button_Click writes them back, applies the theme, saves and
' notifies the main window. The public Visibility, width and font properties feed bindings through
' DataContext = Me, and are re-read when PropertyChanged is raised, as Refresh does for all of
' them. The personal canned-response editor keeps its state in SelectedMyCannedResponse and talks
' to the server through the WhosOn field, which must be assigned before Refresh. Theme colour
' edits replace application resources at once and are recorded as XAML snippets in one
' custom-theme setting per theme.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Imports System.Deployment.Application
Imports System.Windows.Threading
Imports WhosOnClientCore
Imports System.Windows.Controls.Primitives
Imports WhosOnClientCore.clsCall

Partial Public Class OptionsControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through FirePropertyChanged. Refresh passes an empty name, which WPF treats as
    ''' every property changed, so all the bound properties below are read again.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Server connection, assigned by the owner after construction. The constructor never reads it,
    ''' and the property getters check it for Nothing so bindings can evaluate before it is set.
    ''' </summary>
    Public WhosOn As clsServer
    ''' <summary>
    ''' True while SetColorPicker pushes a colour into ColorPicker, so that ColorPicker_Closed, if
    ''' raised during that assignment, exits without storing anything as a customization.
    ''' </summary>
    Dim blnWhileFilling As Boolean
    ''' <summary>
    ''' Resource key of the colour being edited, built as "Theme" plus the combo caption with its
    ''' spaces removed. For example "Title Background" becomes "ThemeTitleBackground".
    ''' ColorPicker_Closed writes to this key.
    ''' </summary>
    Dim SelectedColour As String
    ''' <summary>
    ''' Entry shown in the personal canned-response editor. Nothing means the text boxes describe a
    ''' new entry, which btnMyCannedUpdate_Click adds instead of updating. FillMyCannedResponses
    ''' uses its ID to keep the same row selected after a reload.
    ''' </summary>
    Dim SelectedMyCannedResponse As clsCannedResponse

    Public Sub New()
        InitializeComponent()
        ' Making the control its own DataContext lets bindings read the public properties below
        ' and listen to PropertyChanged.
        Me.DataContext = Me
        ' The build text comes from GetBuild once and does not change while the control lives.
        txtBuild.Text = GetBuild()
        ' The update button is offered only where CanAutoUpdate allows it; otherwise a label takes
        ' its place.
        If Not CanAutoUpdate() Then
            btnUpdates.Visibility = Visibility.Collapsed
            lblNoAutoUpdate.Visibility = Visibility.Visible
        Else
            btnUpdates.Visibility = Visibility.Visible
            lblNoAutoUpdate.Visibility = Visibility.Collapsed
        End If
        ' Setting the index here can raise cmboTheme_SelectionChanged, which refreshes
        ' ThemeCustomizeVisibility.
        cmboTheme.SelectedIndex = Globals.MyTheme.SelectedTheme
        chkNotifications.IsChecked = My.Settings.ShowNotifications
        chkNotificationsVisitor.IsChecked = My.Settings.ShowVisitorNotifications
        chkSpelling.IsChecked = My.Settings.SpellCheckEnabled
        txtDefaultMessage.Text = My.Settings.DefaultMessage
        txtDefaultTransferMessage.Text = My.Settings.DefaultTransferMessage
        ' When the server overrides auto-away for this user, the server's value is shown and the
        ' box is disabled; otherwise the local setting is shown and can be edited. Button_Click
        ' checks the same override flags when saving. For example, an override with AutoAway True
        ' shows a ticked, greyed-out box.
        chkAutoAway.IsChecked = If(MyConnectedUser.AutoAwayOverride, MyConnectedUser.AutoAway, My.Settings.AutoAway)
        chkAutoAway.IsEnabled = Not MyConnectedUser.AutoAwayOverride
        chkAutoLogout.IsChecked = If(MyConnectedUser.AutoLogOffOverride, MyConnectedUser.AutoLogOff, My.Settings.AutoLogout)
        chkAutoLogout.IsEnabled = Not MyConnectedUser.AutoLogOffOverride
        chkAutoAwayOnStart.IsChecked = My.Settings.AutoAwayOnStart
        chkLogoutOnLock.IsChecked = My.Settings.LogoutOnLock
        chkShowCanned.IsChecked = My.Settings.CannedResponsesVisible
        chkListenMode.IsChecked = My.Settings.SupervisorMode
        chkKeepRunning.IsChecked = My.Settings.KeepRunningOnClose
        chkMinimizeToolbar.IsChecked = My.Settings.ToolbarSmall
        chkLoadAll.IsChecked = My.Settings.ShowAllVisitorsOnStart
        chkEmoji.IsChecked = My.Settings.ShowEmoji
        chkShowOtherUsersChats.IsChecked = My.Settings.ShowOtherUsersActiveChats
        chkOpGroups.IsChecked = My.Settings.GroupOperators
        ' The minutes boxes follow the same override rule, and each label is greyed out together
        ' with its box.
        txtAutoAwayMins.Text = If(MyConnectedUser.AutoAwayMinsOverride, MyConnectedUser.AutoAwayMins.ToString, My.Settings.AutoAwayMins.ToString)
        txtAutoAwayMins.IsEnabled = Not MyConnectedUser.AutoAwayMinsOverride
        lblAutoAwayMins.IsEnabled = txtAutoAwayMins.IsEnabled
        txtAutoLogoutMins.Text = If(MyConnectedUser.AutoLogOffMinsOverride, MyConnectedUser.AutoLogOffMins.ToString, My.Settings.AutoLogoutMins.ToString)
        txtAutoLogoutMins.IsEnabled = Not MyConnectedUser.AutoLogOffMinsOverride
        lblAutoLogoutMins.IsEnabled = txtAutoLogoutMins.IsEnabled
        ' A stored value of 0 days means the chat cache is off. The box then shows 7, so ticking
        ' the check box starts from a usable value, the same default chkOpChatCache_Checked
        ' restores.
        If My.Settings.OperatorChatCacheDays > 0 Then
            txtOpChatCacheDays.Text = My.Settings.OperatorChatCacheDays.ToString
            chkOpChatCache.IsChecked = True
        Else
            txtOpChatCacheDays.Text = "7"
            chkOpChatCache.IsChecked = False
        End If
        cmboLanguage.Text = My.Settings.UILanguage
        ' The sound setting is a combo position, and Button_Click stores SelectedIndex back the
        ' same way.
        cmboSound.SelectedIndex = My.Settings.ChatSound
        txtOffice365User.Text = My.Settings.Office365UserName
        ' The setting holds encrypted text. Decryption is only attempted when it is non-empty, and
        ' Button_Click encrypts the box's content again on save.
        If My.Settings.Office365Password.Length > 0 Then
            txtOffice365Password.Password = StringEncrypt.DecryptString(My.Settings.Office365Password)
        Else
            txtOffice365Password.Password = ""
        End If
        chkOffice365Enabled.IsChecked = My.Settings.Office365Enabled
        chkOffice365SaveChats.IsChecked = My.Settings.Office365SaveChats
        txtOffice365CC.Text = My.Settings.Office365CCSentTranscripts
        ' The Office 365 URL is shown but not edited here; Office365Login reads it from
        ' My.Settings.
        lblOffice365URL.Text = My.Settings.Office365URL
        ' FillColorCombo also primes the colour picker with the first colour resource, and
        ' FillTranslateLanguageCombo selects the saved translation language.
        FillColorCombo()
        FillTranslateLanguageCombo()
    End Sub
    ''' <summary>
    ''' Fills the translation language list. Item 0 is a localized "Use System" entry meaning no
    ''' explicit language. Every other item has the form "(code) Name", and both the selection loop
    ''' below and Button_Click take the code from between the brackets, so new entries must keep
    ''' that form.
    ''' </summary>
    Private Sub FillTranslateLanguageCombo()
        With cmboLanguageTranslate
            .Items.Clear()
            .Items.Add(TextString("lblOptionsUserLanguageSystem", "Use System", "", "", ""))
            .Items.Add("(en) English")
            .Items.Add("(de) German")
            .Items.Add("(es) Spanish")
            .Items.Add("(fr) French")
            .Items.Add("(it) Italian")
            .Items.Add("(pt) Portuguese")
            .Items.Add("(ru) Russian")
            .Items.Add("(ca) Catalan")
            .Items.Add("(el) Greek")
            .Items.Add("(nl) Dutch")
            .Items.Add("(bg) Bulgarian")
            .Items.Add("(cs) Czech")
            .Items.Add("(et) Estonian")
            .Items.Add("(hu) Hungarian")
            .Items.Add("(lt) Lithuanian")
            .Items.Add("(lv) Latvian")
            .Items.Add("(pl) Polish")
            .Items.Add("(ro) Romanian")
            .Items.Add("(sl) Slovenian")
            .Items.Add("(sk) Slovak")
            .Items.Add("(uk) Ukrainian")
            .Items.Add("(da) Danish")
            .Items.Add("(fi) Finnish")
            .Items.Add("(sv) Swedish")
            .Items.Add("(no) Norwegian")
            .Items.Add("(he) Hebrew")
            .Items.Add("(ar) Arabic")
            .Items.Add("(fa) Farsi")
            .Items.Add("(tr) Turkish")
            .Items.Add("(hi) Hindi")
            .Items.Add("(ur) Urdu")
            .Items.Add("(id) Indonesian")
            .Items.Add("(ja) Japanese")
            .Items.Add("(ko) Korean")
            .Items.Add("(ms) Malay")
            .Items.Add("(th) Thai")
            .Items.Add("(vi) Vietnamese")
            .Items.Add("(zh-CHS) Chinese (Simplified)")
            .Items.Add("(zh-CHT) Chinese (Traditional)")
            ' An empty saved code selects "Use System". If no item matches a non-empty code, the
            ' loop ends and the selection is left unset.
            If My.Settings.MyLanguage.Length = 0 Then
                .SelectedIndex = 0
            Else
                For i As Integer = 1 To .Items.Count - 1
                    ' Mid takes as many characters after "(" as the saved code has, so "zh-CHT"
                    ' selects Chinese (Traditional) and a plain "zh" from the system language
                    ' the first Chinese entry. The loop starts at 1 to skip "Use System".
                    If Mid(.Items(i).ToString, 2, My.Settings.MyLanguage.Length) = My.Settings.MyLanguage Then
                        .SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' The personal canned-response editor is shown only with a server that has the Version18
    ''' capability and a connected user holding the CanEditMyCannedResponses right. A WhosOn of
    ''' Nothing collapses it.
    ''' </summary>
    Public ReadOnly Property MyCannedResponseVisibility As Visibility
        Get
            If WhosOn IsNot Nothing Then
                If WhosOn.Capabilities.Version18 AndAlso WhosOn.MyConnectedUser IsNot Nothing AndAlso WhosOn.MyConnectedUser.Rights.CanEditMyCannedResponses Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Custom colours are offered only for the first four theme entries. ColorPicker_Closed and the
    ''' theme reset, export and load handlers have branches only for the Light, Dark, Blue and PSL
    ''' styles.
    ''' </summary>
    Public ReadOnly Property ThemeCustomizeVisibility As Visibility
        Get
            If cmboTheme.SelectedIndex < 4 Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the personal list from WhosOn.CannedResponses, taking entries flagged IsMyCanned
    ''' except the one whose ID is "9999". Each row's Tag holds the ID so the selection handler can
    ''' look the entry up. The previous selection is restored by matching IDs; when nothing is
    ''' selected afterwards, the first row is chosen, which raises ListMyCanned_SelectionChanged and
    ''' fills the editor. Delete and Update start disabled and are enabled again by that fill or by
    ''' typing.
    ''' </summary>
    Sub FillMyCannedResponses()
        Dim Response As clsCannedResponse
        Dim Item As ListBoxItem
        Try
            If WhosOn Is Nothing Then
                Exit Sub
            End If
            btnMyCannedDelete.IsEnabled = False
            btnMyCannedUpdate.IsEnabled = False
            ListMyCanned.Items.Clear()
            For Each Response In WhosOn.CannedResponses.Responses
                ' The same "9999" value is the ParentID given to new personal entries in
                ' btnMyCannedUpdate_Click.
                If Response.IsMyCanned And Response.ID <> "9999" Then
                    Item = New ListBoxItem
                    Item.Tag = Response.ID
                    Item.Content = Response.SubjectOrResponse
                    If SelectedMyCannedResponse IsNot Nothing Then
                        If Response.ID = SelectedMyCannedResponse.ID Then
                            Item.IsSelected = True
                        End If
                    End If
                    ListMyCanned.Items.Add(Item)
                End If
            Next
            ' With an empty list nothing is selected, so the editor keeps whatever text it held
            ' and SelectedMyCannedResponse is not changed here.
            If ListMyCanned.Items.Count > 0 And ListMyCanned.SelectedItem Is Nothing Then
                ListMyCanned.SelectedItem = ListMyCanned.Items(0)
            End If
            btnMyCannedAdd.IsEnabled = True
        Catch
            SystemError("OptionsControl.FillMyCannedResponses", "")
        End Try
    End Sub
    ''' <summary>
    ''' The Tag set in FillMyCannedResponses carries the entry ID. Failures are ignored, so a
    ''' selection change never shows an error.
    ''' </summary>
    Private Sub ListMyCanned_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListMyCanned.SelectionChanged
        Try
            Dim Item As ListBoxItem = TryCast(ListMyCanned.SelectedItem, ListBoxItem)
            If Item IsNot Nothing Then
                FillMyCannedCurrent(Item.Tag.ToString)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Loads the entry with the given ID into the editor. If the ID is not found, the selection
    ''' becomes Nothing and Add is enabled.
    ''' </summary>
    Private Sub FillMyCannedCurrent(ByVal ID As String)
        Try
            btnMyCannedCancel.IsEnabled = False
            btnMyCannedUpdate.IsEnabled = False
            SelectedMyCannedResponse = WhosOn.CannedResponses.ResponseFromID(ID)
            If SelectedMyCannedResponse IsNot Nothing Then
                txtMyCannedSubject.Text = SelectedMyCannedResponse.Subject
                txtMyCannedResponse.Text = SelectedMyCannedResponse.Response
                btnMyCannedDelete.IsEnabled = True
                ' Reset after the text assignments above, because setting the text raised
                ' TextChanged, which enabled both buttons. A freshly loaded entry therefore offers
                ' only Delete.
                btnMyCannedCancel.IsEnabled = False
                btnMyCannedUpdate.IsEnabled = False
            Else
                btnMyCannedDelete.IsEnabled = False
                btnMyCannedAdd.IsEnabled = True
            End If
        Catch
            btnMyCannedDelete.IsEnabled = False
        End Try
    End Sub
    ''' <summary>
    ''' Any change to the text marks the editor as edited by enabling Update and Cancel.
    ''' FillMyCannedCurrent undoes this after its own text changes.
    ''' </summary>
    Private Sub txtMyCannedResponse_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtMyCannedResponse.TextChanged
        btnMyCannedUpdate.IsEnabled = True
        btnMyCannedCancel.IsEnabled = True
    End Sub
    Private Sub txtMyCannedSubject_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtMyCannedSubject.TextChanged
        btnMyCannedUpdate.IsEnabled = True
        btnMyCannedCancel.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Deletes on the server first and changes the local list only when the server call returns 0.
    ''' Any other value leaves everything as it was and shows no message. Clearing the selection
    ''' before the refill makes the list select its first row. The main window's canned tree, when
    ''' it exists, is refilled so both views match.
    ''' </summary>
    Private Sub btnMyCannedDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnMyCannedDelete.Click
        Try
            If SelectedMyCannedResponse Is Nothing Then
                Exit Sub
            End If
            If WhosOn.CannedResponseDeleteOnServer(SelectedMyCannedResponse.ID) = 0 Then
                WhosOn.CannedResponses.DeleteForID(SelectedMyCannedResponse.ID)
                SelectedMyCannedResponse = Nothing
                FillMyCannedResponses()
                If Globals.ApplicationMainWindow.CannedResponsesEditView IsNot Nothing Then
                    Globals.ApplicationMainWindow.CannedResponsesEditView.FillCannedTree()
                End If
            End If
        Catch
            SystemError("OptionsControl.btnMyCannedDelete", "")
        End Try
    End Sub
    ''' <summary>
    ''' Puts the editor into new-entry mode: with no selection, btnMyCannedUpdate_Click creates an
    ''' entry instead of updating one. Clearing the text boxes raises TextChanged, which also
    ''' enables Cancel.
    ''' </summary>
    Private Sub btnMyCannedAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnMyCannedAdd.Click
        SelectedMyCannedResponse = Nothing
        txtMyCannedResponse.Text = ""
        txtMyCannedSubject.Text = ""
        txtMyCannedSubject.Focus()
        btnMyCannedUpdate.IsEnabled = True
        btnMyCannedAdd.IsEnabled = False
        btnMyCannedDelete.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Saves the editor. A blank subject is refused with an OK-only notice. New entries go to the
    ''' server through CannedResponseAddOnServer, and a result of 0 or below is reported and stops
    ''' before the list changes. Existing entries are edited in place and sent through
    ''' CannedResponseUpdateOnServer, whose result is not checked. Both paths then reload this list
    ''' and the main window's tree.
    ''' </summary>
    Private Sub btnMyCannedUpdate_Click(sender As Object, e As RoutedEventArgs) Handles btnMyCannedUpdate.Click
        Dim Response As clsCannedResponse
        Dim intReturn As Integer
        Try
            If txtMyCannedSubject.Text.Length = 0 Then
                AskForConfirmation(TextString("txtCannedResponse", "Canned Response", "", "", ""), TextString("txtNoSubject", "You must enter the subject.", "", "", ""), False)
                Exit Sub
            End If
            ' The duplicate-text check runs only when adding, and looks in
            ' Globals.CannedResponses. Answering No at the Yes/No prompt cancels the add. Editing
            ' an existing entry so it matches another's text is not checked.
            If SelectedMyCannedResponse Is Nothing AndAlso Globals.CannedResponses.ResponseForText(txtMyCannedResponse.Text, True) IsNot Nothing Then
                If Not AskForConfirmation(DefaultTextStrings.CannedResponse, _
                    "A Canned Response already exists with this text. Are you sure you want to add another?") Then
                    Exit Sub
                End If
            End If
            If SelectedMyCannedResponse Is Nothing Then
                Response = New clsCannedResponse
                Response.Subject = txtMyCannedSubject.Text
                Response.Response = txtMyCannedResponse.Text
                ' New entries are filed under parent "9999" and flagged IsMyCanned, so
                ' FillMyCannedResponses lists them. SiteKeys receives all the site keys of
                ' WhosOn.Sites as one comma-separated string.
                Response.ParentID = "9999"
                Response.IsMyCanned = True
                Response.SiteKeys = WhosOn.Sites.SiteKeysCommaSeparated
                intReturn = WhosOn.CannedResponseAddOnServer(Response)
                If intReturn <= 0 Then
                    SystemError("OptionsControl.btnMyCannedUpdate", String.Format("Failed to create Canned Response. Response code was {0}", intReturn))
                    Exit Sub
                End If
                ' Keeping the new object as the selection lets the reload below try to select its
                ' row again by ID.
                SelectedMyCannedResponse = Response
            Else
                SelectedMyCannedResponse.Subject = txtMyCannedSubject.Text
                SelectedMyCannedResponse.Response = txtMyCannedResponse.Text
                WhosOn.CannedResponseUpdateOnServer(SelectedMyCannedResponse)
            End If
            FillMyCannedResponses()
            If Globals.ApplicationMainWindow.CannedResponsesEditView IsNot Nothing Then
                Globals.ApplicationMainWindow.CannedResponsesEditView.FillCannedTree()
            End If
        Catch
            SystemError("OptionsControl.btnMyCannedUpdate", "")
        End Try
    End Sub
    ''' <summary>
    ''' Discards edits: clearing the selection makes the reload select the first row and load its
    ''' saved text into the editor.
    ''' </summary>
    Private Sub btnMyCannedCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnMyCannedCancel.Click
        On Error Resume Next
        SelectedMyCannedResponse = Nothing
        FillMyCannedResponses()
    End Sub
    ''' <summary>
    ''' Shows a message box and reports the answer. With ShowYesNo False it is an OK-only
    ''' information box whose OK result maps to False, so callers use it as a plain notice. With the
    ''' default True it asks Yes/No with Yes preselected, and True means Yes. A Cancel result would
    ''' also count as True, and any failure to show the box returns False.
    ''' </summary>
    Private Function AskForConfirmation(ByVal Heading As String, ByVal Message As String, Optional ByVal ShowYesNo As Boolean = True) As Boolean
        Dim Result As MessageBoxResult
        Dim Buttons As MessageBoxButton
        Dim Icon As MessageBoxImage
        Dim blnReturn As Boolean = False
        Dim [Default] As MessageBoxResult

        Try

            If Not ShowYesNo Then
                Icon = MessageBoxImage.Information
                Buttons = MessageBoxButton.OK
                [Default] = MessageBoxResult.OK
            Else
                Icon = MessageBoxImage.Question
                Buttons = MessageBoxButton.YesNo
                [Default] = MessageBoxResult.Yes
            End If

            Result = MessageBox.Show(Message, Heading, Buttons, Icon, [Default])
            If Result = MessageBoxResult.Cancel Or Result = MessageBoxResult.Yes Then
                blnReturn = True
            End If

            Return blnReturn

        Catch
            Return False
        End Try

    End Function
    Public ReadOnly Property ApplicationName As String
        Get
            ' The name shown in the panel is AppName followed by " Client".
            Return AppName & " Client"
        End Get
    End Property
    ''' <summary>
    ''' Gives a fixed name in the standard build and AppName in a white-label build.
    ''' </summary>
    Public ReadOnly Property LorlaRowareThemeName As String
        Get
            If Not AppIsWhiteLabel Then
                Return "Seldelio Software"
            Else
                Return AppName
            End If
        End Get
    End Property
    ''' <summary>
    ''' Visible only in the standard build; white-label builds collapse whatever binds to it.
    ''' </summary>
    Public ReadOnly Property IfWhitelabelNotVisible As Visibility
        Get
            If Not AppIsWhiteLabel Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' In the standard build this logo shows on the Dark and PSL themes, and DarkLogoVisible shows
    ''' the other logo on every other theme, so exactly one of them is visible. White-label builds
    ''' hide both.
    ''' </summary>
    Public ReadOnly Property WhiteLogoVisible As Visibility
        Get
            If Not AppIsWhiteLabel Then
                Select Case Globals.MyTheme.SelectedTheme
                    Case clsTheme.ThemeStyle.Dark, clsTheme.ThemeStyle.PSL
                        Return Visibility.Visible
                End Select
                Return Visibility.Collapsed
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property DarkLogoVisible As Visibility
        Get
            If Not AppIsWhiteLabel Then
                Select Case Globals.MyTheme.SelectedTheme
                    Case clsTheme.ThemeStyle.Dark, clsTheme.ThemeStyle.PSL
                        Return Visibility.Collapsed
                End Select
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property ServerBuild As String
        Get
            ' Gives the server build only while connected, otherwise the localized not-connected
            ' text.
            If WhosOn IsNot Nothing AndAlso WhosOn.IsConnected Then
                Return WhosOn.ServerBuild
            End If
            Return DefaultTextStrings.NotConnected
        End Get
    End Property
    Public ReadOnly Property RegisteredUser As String
        Get
            If WhosOn IsNot Nothing AndAlso WhosOn.IsConnected Then
                ' IIf returns Object, so ToString is needed before concatenation. An evaluation
                ' licence gives, for example, "Name (Evaluation)".
                Return WhosOn.ServerLicence.RegisteredUser & IIf(WhosOn.ServerLicence.EvaluationVersion, " (Evaluation)", "").ToString
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Widths grow for UI languages with longer captions: 90 for German, 100 for Spanish or
    ''' Italian, and 75 for anything else or on error. PortalButtonWidth uses 140, 160 and 115 in
    ''' the same pattern.
    ''' </summary>
    Public ReadOnly Property LogoutButtonWidth As Integer
        Get
            Try
                Select Case My.Settings.UILanguage
                    Case "German"
                        Return 90
                    Case "Spanish", "Italian"
                        Return 100
                    Case Else
                        Return 75
                End Select
            Catch
                Return 75
            End Try
        End Get
    End Property
    Public ReadOnly Property PortalButtonWidth As Integer
        Get
            Try
                Select Case My.Settings.UILanguage
                    Case "German"
                        Return 140
                    Case "Spanish", "Italian"
                        Return 160
                    Case Else
                        Return 115
                End Select
            Catch
                Return 115
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The chat font properties pass the theme's current values to bindings; they are read again
    ''' whenever PropertyChanged is raised.
    ''' </summary>
    Public ReadOnly Property ChatFont As FontFamily
        Get
            Return Globals.MyTheme.ChatFontFamily
        End Get
    End Property
    Public ReadOnly Property ChatFontWeight As FontWeight
        Get
            Return Globals.MyTheme.ChatFontWeight
        End Get
    End Property
    Public ReadOnly Property ChatFontSize As Integer
        Get
            Return Globals.MyTheme.ChatFontSize
        End Get
    End Property
    ''' <summary>
    ''' The local settings section needs a connected user with the CanEditLocalSettings right.
    ''' </summary>
    Public ReadOnly Property CanEdit As Visibility
        Get
            If WhosOn IsNot Nothing AndAlso WhosOn.MyConnectedUser IsNot Nothing AndAlso WhosOn.MyConnectedUser.Rights.CanEditLocalSettings Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' The settings portal button needs a connected user, a server with the Version18 capability, a
    ''' non-empty portal URL in the licence, and an Admin or Supervisor user. The inner And and Or
    ''' do not short-circuit, so the licence URL is read even when Version18 is False.
    ''' </summary>
    Public ReadOnly Property PortalButtonVisibility As Visibility
        Get
            If WhosOn IsNot Nothing AndAlso WhosOn.MyConnectedUser IsNot Nothing AndAlso
            (WhosOn.Capabilities.Version18 And WhosOn.ServerLicence.SettingsPortalURL.Length > 0) AndAlso
            (WhosOn.MyConnectedUser.Rights.Admin Or WhosOn.MyConnectedUser.Rights.Supervisor) Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' The reports entry follows the CanViewReports right of the connected user.
    ''' </summary>
    Public ReadOnly Property CanViewReports As Visibility
        Get
            If WhosOn IsNot Nothing AndAlso WhosOn.MyConnectedUser IsNot Nothing AndAlso WhosOn.MyConnectedUser.Rights.CanViewReports Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' The password section appears only when the connected user's AllowChangePassword is set.
    ''' </summary>
    Public ReadOnly Property CanChangePassword As Visibility
        Get
            If WhosOn IsNot Nothing AndAlso WhosOn.MyConnectedUser IsNot Nothing AndAlso WhosOn.MyConnectedUser.AllowChangePassword Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Returns Collapsed when the server has the Version19 capability and Visible otherwise,
    ''' including when WhosOn is Nothing.
    ''' </summary>
    Public ReadOnly Property Version18Visibility As Visibility
        Get
            If WhosOn IsNot Nothing AndAlso WhosOn.Capabilities.Version19 Then
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get
    End Property
    ''' <summary>
    ''' Saves the whole panel. Each control is copied into My.Settings and the chosen theme is
    ''' applied; then My.Settings.Save persists everything and the main window is told through
    ''' OptionsUpdated. A nullable IsChecked of Nothing counts as False in these If tests. An error
    ''' at any step stops the save and is reported through SystemError, so values assigned before it
    ''' stay in memory without being saved here.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            If chkNotifications.IsChecked Then
                My.Settings.ShowNotifications = True
            Else
                My.Settings.ShowNotifications = False
            End If
            If chkNotificationsVisitor.IsChecked Then
                My.Settings.ShowVisitorNotifications = True
            Else
                My.Settings.ShowVisitorNotifications = False
            End If
            If chkSpelling.IsChecked Then
                My.Settings.SpellCheckEnabled = True
            Else
                My.Settings.SpellCheckEnabled = False
            End If
            ' Stores True only when the box is ticked and the server does not override auto-away.
            ' An indeterminate box (no value), a tick under an override, or an empty box all store
            ' False. For example, an override with a ticked box stores False and the server value
            ' still applies.
            If Not chkAutoAway.IsChecked.HasValue OrElse chkAutoAway.IsChecked.Value Then
                If Not MyConnectedUser.AutoAwayOverride AndAlso chkAutoAway.IsChecked.HasValue Then
                    My.Settings.AutoAway = True
                Else
                    My.Settings.AutoAway = False
                End If
            Else
                My.Settings.AutoAway = False
            End If
            ' The same rule applies to AutoLogout with AutoLogOffOverride.
            If Not chkAutoLogout.IsChecked.HasValue OrElse chkAutoLogout.IsChecked.Value Then
                If Not MyConnectedUser.AutoLogOffOverride AndAlso chkAutoLogout.IsChecked.HasValue Then
                    My.Settings.AutoLogout = True
                Else
                    My.Settings.AutoLogout = False
                End If
            Else
                My.Settings.AutoLogout = False
            End If
            If chkLogoutOnLock.IsChecked Then
                My.Settings.LogoutOnLock = True
            Else
                My.Settings.LogoutOnLock = False
            End If
            If chkAutoAwayOnStart.IsChecked Then
                My.Settings.AutoAwayOnStart = True
            Else
                My.Settings.AutoAwayOnStart = False
            End If
            If chkShowCanned.IsChecked Then
                My.Settings.CannedResponsesVisible = True
            Else
                My.Settings.CannedResponsesVisible = False
            End If
            If chkListenMode.IsChecked Then
                My.Settings.SupervisorMode = True
            Else
                My.Settings.SupervisorMode = False
            End If
            If chkKeepRunning.IsChecked Then
                My.Settings.KeepRunningOnClose = True
            Else
                My.Settings.KeepRunningOnClose = False
            End If
            If chkMinimizeToolbar.IsChecked Then
                My.Settings.ToolbarSmall = True
            Else
                My.Settings.ToolbarSmall = False
            End If
            If chkLoadAll.IsChecked Then
                My.Settings.ShowAllVisitorsOnStart = True
            Else
                My.Settings.ShowAllVisitorsOnStart = False
            End If
            If chkEmoji.IsChecked Then
                My.Settings.ShowEmoji = True
            Else
                My.Settings.ShowEmoji = False
            End If
            If chkShowOtherUsersChats.IsChecked Then
                My.Settings.ShowOtherUsersActiveChats = True
            Else
                My.Settings.ShowOtherUsersActiveChats = False
            End If
            If chkOpChatCache.IsChecked Then
                ' Val reads empty text as 0, which turns the cache off.
                My.Settings.OperatorChatCacheDays = CInt(Val(txtOpChatCacheDays.Text))
            Else
                My.Settings.OperatorChatCacheDays = 0
            End If
            If chkOpGroups.IsChecked Then
                My.Settings.GroupOperators = True
            Else
                My.Settings.GroupOperators = False
            End If
            ' Minutes are saved only when the text reads as more than 0 and the server does not
            ' override them. An entry of "0" or an empty box keeps the previous value. Val reads
            ' the leading digits, so "15" gives 15.
            If Val(txtAutoAwayMins.Text) > 0 AndAlso Not MyConnectedUser.AutoAwayMinsOverride Then
                My.Settings.AutoAwayMins = CInt(Val(txtAutoAwayMins.Text))
            End If
            If Val(txtAutoLogoutMins.Text) > 0 AndAlso Not MyConnectedUser.AutoLogOffMinsOverride Then
                My.Settings.AutoLogoutMins = CInt(Val(txtAutoLogoutMins.Text))
            End If

            My.Settings.ChatSound = cmboSound.SelectedIndex

            ' The index is stored and applied at once through the matching Set*Theme method. An
            ' index that matches none of the listed styles is stored but not applied here.
            My.Settings.Theme = cmboTheme.SelectedIndex
            Select Case My.Settings.Theme
                Case clsTheme.ThemeStyle.Light
                    Globals.MyTheme.SetLightTheme()
                Case clsTheme.ThemeStyle.Dark
                    Globals.MyTheme.SetDarkTheme()
                Case clsTheme.ThemeStyle.Blue
                    Globals.MyTheme.SetBlueTheme()
                Case clsTheme.ThemeStyle.PSL
                    Globals.MyTheme.SetPSLTheme()
                Case clsTheme.ThemeStyle.Purple
                    Globals.MyTheme.SetPurpleTheme()
                Case clsTheme.ThemeStyle.Green
                    Globals.MyTheme.SetGreenTheme()
            End Select
            ' Copying the sound index into the theme lets the new sound take effect without a
            ' restart.
            Globals.MyTheme.ChatSoundType = My.Settings.ChatSound
            My.Settings.DefaultMessage = txtDefaultMessage.Text
            My.Settings.DefaultTransferMessage = txtDefaultTransferMessage.Text
            ' A new UI language takes effect only after a restart, so the user is told once for
            ' each change.
            If My.Settings.UILanguage <> cmboLanguage.Text Then
                My.Settings.UILanguage = cmboLanguage.Text
                AskForConfirmation("Language Change", "Please restart the " & AppName & " Client to change the UI Language.", False)
            End If
            ' Missing Office 365 credentials only produce a notice at this point, and the values
            ' are still stored. Office365Login below shows the same notice and returns False,
            ' which ends the save.
            If chkOffice365Enabled.IsChecked AndAlso (txtOffice365User.Text.Length = 0 Or txtOffice365Password.Password.Length = 0) Then
                AskForConfirmation(TextString("lblOffice365", "Office 365", "", "", ""), TextString("txtOptionsOffice365NoUser", "You must enter your Office 365 user name & password if Office 365 integration is enabled.", "", "", ""), False)
            End If
            My.Settings.Office365UserName = txtOffice365User.Text
            ' Stored encrypted; the constructor decrypts it when the panel is built.
            My.Settings.Office365Password = StringEncrypt.EncryptString(txtOffice365Password.Password)
            My.Settings.Office365CCSentTranscripts = txtOffice365CC.Text
            If chkOffice365Enabled.IsChecked Then
                My.Settings.Office365Enabled = True
            Else
                My.Settings.Office365Enabled = False
            End If
            If chkOffice365SaveChats.IsChecked Then
                My.Settings.Office365SaveChats = True
            Else
                My.Settings.Office365SaveChats = False
            End If
            ' When Office 365 is enabled the credentials are tested by logging in. On failure the
            ' handler returns before the translation language, Save and OptionsUpdated, so the
            ' user can correct them and save again.
            If chkOffice365Enabled.IsChecked AndAlso Not Office365Login() Then
                Exit Sub
            End If
            If cmboLanguageTranslate.SelectedIndex > 0 Then
                ' Items are plain strings, so SelectedValue is the item text. The code is what
                ' stands in brackets, for example "(de) German" gives "de" and
                ' "(zh-CHT) Chinese (Traditional)" gives "zh-CHT".
                My.Settings.MyLanguage = Mid(cmboLanguageTranslate.SelectedValue.ToString, 2, InStr(cmboLanguageTranslate.SelectedValue.ToString, ")") - 2)
            Else
                My.Settings.MyLanguage = ""
            End If
            ' Apart from btnLogout_Click, this is the only place this control saves My.Settings to
            ' disk. The custom sound, font and theme colour changes made by other handlers are
            ' therefore persisted here as well.
            My.Settings.Save()
            Globals.ApplicationMainWindow.OptionsUpdated()
        Catch
            SystemError("OptionsControl.Click", "")
        End Try
    End Sub
    ''' <summary>
    ''' Tests the Office 365 credentials with a login through WhosOnOffice365.clsWhosOnOffice365,
    ''' using the stored Office365URL. Only the exact reply "OK" counts as success. Each failure
    ''' path shows an OK-only notice and returns False, and an exception is reported through
    ''' SystemError.
    ''' </summary>
    Private Function Office365Login() As Boolean
        Try
            Dim blnReturn As Boolean

            If txtOffice365User.Text.Length = 0 Or txtOffice365Password.Password.Length = 0 Then
                AskForConfirmation(TextString("lblOffice365", "Office 365", "", "", ""), TextString("txtOptionsOffice365NoUser", "You must enter your Office 365 user name & password if Office 365 integration is enabled.", "", "", ""), False)
                Return False
            End If

            Dim Office365 As New WhosOnOffice365.clsWhosOnOffice365
            If My.Settings.Office365URL.Length > 0 OrElse txtOffice365User.Text.Length > 0 Then
                If Office365.Login(My.Settings.Office365URL, txtOffice365User.Text, txtOffice365Password.Password) = "OK" Then
                    blnReturn = True
                End If
                If Not blnReturn Then
                    AskForConfirmation(TextString("lblOffice365", "Office 365", "", "", ""), TextString("txtOptionsOffice365Error", "Could not connect to Office 365. Please check credentials.", "", "", ""), False)
                End If
            Else
                AskForConfirmation(TextString("lblOffice365", "Office 365", "", "", ""), TextString("txtOptionsOffice365URL", "Could not get Office 365 URL.", "", "", ""), False)
            End If
            Office365 = Nothing

            Return blnReturn
        Catch
            SystemError("OptionsControl.Office365Login", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' AutoLogin is turned off and saved before logging out, so the next start does not sign in
    ''' again automatically.
    ''' </summary>
    Private Sub btnLogout_Click(sender As Object, e As RoutedEventArgs) Handles btnLogout.Click
        Try
            My.Settings.AutoLogin = False
            My.Settings.Save()
            Globals.ApplicationMainWindow.Logout(False)
        Catch
            SystemError("OptionsControl.btnLogout", "")
        End Try
    End Sub
    ''' <summary>
    ''' Hands control back to the main window without running the save in Button_Click.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Try
            Globals.ApplicationMainWindow.OptionsCancelled()
        Catch
            SystemError("OptionsControl.btnCancel", "")
        End Try
    End Sub
    ''' <summary>
    ''' Rejects any typed text that IsNumeric refuses, such as a letter, by marking the input
    ''' handled.
    ''' </summary>
    Private Sub txtAutoAwayMins_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtAutoAwayMins.PreviewTextInput
        On Error Resume Next
        ' This filters typed characters only. The save converts the whole text with Val.
        If Not IsNumeric(e.Text) Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Uses the same typed-input filter as the auto-away box, applied to the logout minutes.
    ''' </summary>
    Private Sub txtAutoLogoutMins_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtAutoLogoutMins.PreviewTextInput
        On Error Resume Next
        If Not IsNumeric(e.Text) Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Uses the same typed-input filter, applied to the chat cache day count.
    ''' </summary>
    Private Sub txtOpChatCacheDays_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtOpChatCacheDays.PreviewTextInput
        On Error Resume Next
        If Not IsNumeric(e.Text) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Checks for and installs an update through the ClickOnce ApplicationDeployment API, reporting
    ''' each outcome in lblUpdates. Only network-deployed installs can update. A download failure or
    ''' InvalidOperationException during the check ends with a message. When an update exists the
    ''' user must confirm with OK. After Update succeeds, UpdateInstalled is set and the user is
    ''' asked to restart. Any other exception shows its description.
    ''' </summary>
    Private Sub InstallUpdate()
        Try
            Dim info As UpdateCheckInfo = Nothing

            lblUpdates.Text = ""
            If (ApplicationDeployment.IsNetworkDeployed) Then
                Dim ad As ApplicationDeployment = ApplicationDeployment.CurrentDeployment
                Try

                    ' CheckForDetailedUpdate supplies the available version used in the prompt and
                    ' in the status text.
                    info = ad.CheckForDetailedUpdate()

                Catch dde As DeploymentDownloadException
                    lblUpdates.Text = "The new version of the application cannot be downloaded at this time. " & vbNewLine & "Please check your network connection, or try again later. Error: " & dde.Message
                    Return

                Catch ioe As InvalidOperationException
                    lblUpdates.Text = "This application cannot be updated. It is likely not a ClickOnce application. Error: " & ioe.Message
                    Return
                End Try

                If (info.UpdateAvailable) Then
                    Dim doUpdate As Boolean = True

                    If MessageBox.Show("An update is available (" & info.AvailableVersion.ToString & "). Would you like to update " & AppTitle & " now?", "Update Available", MessageBoxButton.OKCancel) <> Windows.MessageBoxResult.OK Then
                        doUpdate = False
                    End If

                    If (doUpdate) Then
                        Try
                            lblUpdates.Text = "Updating to " & info.AvailableVersion.ToString
                            ad.Update()
                            lblUpdates.Text = AppTitle & " has been updated, please close and restart " & AppTitle & "."
                            UpdateInstalled = True
                        Catch dde As DeploymentDownloadException
                            lblUpdates.Text = "Cannot install the latest version of " & AppTitle & ". Please check your network connection, or try again later."
                            Return
                        End Try
                    End If
                Else
                    lblUpdates.Text = "You have the latest version of " & AppTitle & "."
                End If
            Else
                lblUpdates.Text = "Cannot be updated."

            End If
        Catch
            lblUpdates.Text = "Cannot update: " & Err.Description
        End Try
    End Sub
    ''' <summary>
    ''' After the update check, the canned responses are requested from the server again. Exceptions
    ''' from either call are ignored.
    ''' </summary>
    Private Sub btnUpdates_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdates.Click
        Try
            InstallUpdate()
            WhosOn.GetCannedResponses()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Opens Globals.AppDomain with the shell's default handler; failures are ignored.
    ''' </summary>
    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        Try
            Process.Start(Globals.AppDomain)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Opens the settings portal URL from the licence, unless NeedToSetPublic has already shown its
    ''' warning.
    ''' </summary>
    Private Sub btnSettingsPortal_Click(sender As Object, e As RoutedEventArgs) Handles btnSettingsPortal.Click
        Try
            If NeedToSetPublic() Then
                Exit Sub
            End If
            If WhosOn.ServerLicence.SettingsPortalURL.Length > 0 Then
                Process.Start(WhosOn.ServerLicence.SettingsPortalURL)
            End If
        Catch
            SystemError("OptionsControl.btnSettingsPortal", "")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the data portal URL from the licence, behind the same NeedToSetPublic check.
    ''' </summary>
    Private Sub btnWebCharts_Click(sender As Object, e As RoutedEventArgs) Handles btnWebCharts.Click
        Try
            If NeedToSetPublic() Then
                Exit Sub
            End If
            If WhosOn.ServerLicence.DataPortalURL.Length > 0 Then
                Process.Start(WhosOn.ServerLicence.DataPortalURL)
            End If
        Catch
            SystemError("OptionsControl.btnWebCharts", "")
        End Try
    End Sub
    Private Function NeedToSetPublic() As Boolean
        Try
            If WhosOnServer <> "127.0.0.1" And WhosOnServer <> "localhost" Then
                If WhosOn.ServerLicence.SettingsPortalURL.Contains("127.0.0.1") Or WhosOn.ServerLicence.SettingsPortalURL.Contains("localhost") Then
                    AskForConfirmation("Settings Portal/Web Charts", "You need to configure the " & AppName & " Server Public IP/DNS name before accessing the Settings Portal or Web Charts remotely. Use the Public IP Setup Wizard option in the " & AppName & " Service Manager to configure the external address and then restart the Client.", False)
                    Return True
                End If
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' After a Yes, deletes the suggestions file from isolated storage. The in-memory list is
    ''' cleared and a confirmation shown only if that delete returns True; otherwise nothing changes
    ''' and no message appears.
    ''' </summary>
    Private Sub btnClearSuggestions_Click(sender As Object, e As RoutedEventArgs)
        Try
            If AskForConfirmation(TextString("lblOptionsSuggestionsClear", "Clear", "", "", ""), TextString("txtOptionsClearMessage", "Clear the current suggestions list?", "", "", "")) Then
                If Globals.IsolatedStorage.DeleteFile("suggestions.enc") Then
                    WhosOn.ChatSuggestions.Clear()
                    AskForConfirmation(TextString("lblOptionsSuggestionsClear", "Clear", "", "", ""), TextString("txtOptionsCleared", "Suggestions list cleared.", "", "", ""), False)
                End If
            End If
        Catch
            SystemError("OptionsControl.btnClearSuggestions", "")
        End Try
    End Sub
    ''' <summary>
    ''' Visible for Admin, SuperAdmin, Supervisor or TeamLeader users; Collapsed when no user is
    ''' connected or on any error.
    ''' </summary>
    Public ReadOnly Property AutoMonitorVisibility As Visibility
        Get
            Try
                If WhosOn IsNot Nothing AndAlso WhosOn.MyConnectedUser IsNot Nothing Then
                    If WhosOn.MyConnectedUser.Rights.Admin Or WhosOn.MyConnectedUser.Rights.SuperAdmin Or WhosOn.MyConnectedUser.Rights.Supervisor Or WhosOn.MyConnectedUser.Rights.TeamLeader Then
                        Return Visibility.Visible
                    End If
                End If
                Return Visibility.Collapsed
            Catch
                Return Visibility.Collapsed
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Opens help in the default browser: a fixed support page in the standard build, or AppDomain
    ''' followed by "/help/" in a white-label build. Failures are ignored.
    ''' </summary>
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim HelpURL As String
            If Not AppIsWhiteLabel Then
                HelpURL = "https://supportwiki.vendor.example/modern_client"
            Else
                HelpURL = Globals.AppDomain & "/help/"
            End If
            Process.Start(HelpURL)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Shows or hides the colour customization panel.
    ''' </summary>
    Private Sub btnTheme_Click(sender As Object, e As RoutedEventArgs)
        If StackPanelColors.Visibility = Visibility.Collapsed Then
            StackPanelColors.Visibility = Windows.Visibility.Visible
        Else
            StackPanelColors.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Lists the customizable colours. Each caption must become an existing application resource
    ''' key once SetColorPicker prefixes "Theme" and removes the spaces; for example "Chat Tab
    ''' Hover" becomes "ThemeChatTabHover". The first entry is selected and its key set before
    ''' SetColorPicker reads the combo.
    ''' </summary>
    Private Sub FillColorCombo()
        On Error Resume Next
        cmboColor.Items.Clear()
        cmboColor.Items.Add("Title Background")
        cmboColor.Items.Add("Title Button Hover")
        cmboColor.Items.Add("Text Color")
        cmboColor.Items.Add("Text Color Selected")
        cmboColor.Items.Add("Text Color Lighter")
        cmboColor.Items.Add("Text Color Gray")
        cmboColor.Items.Add("Text Color White")
        cmboColor.Items.Add("Text Color WhiteSmoke")
        cmboColor.Items.Add("Text Color Translated")
        cmboColor.Items.Add("Text Color Initials")
        cmboColor.Items.Add("Text Color Keyword")
        cmboColor.Items.Add("Toolbar Text")
        cmboColor.Items.Add("Toolbar BackGround")
        cmboColor.Items.Add("Toolbar Selected")
        cmboColor.Items.Add("Toolbar Selected Border")
        cmboColor.Items.Add("Toolbar Hover")
        cmboColor.Items.Add("Toolbar Chat Background")
        cmboColor.Items.Add("Toolbar Chat Hover")
        cmboColor.Items.Add("SideView Background")
        cmboColor.Items.Add("ListView Background")
        cmboColor.Items.Add("ListView Separator")
        cmboColor.Items.Add("ListView Highlight")
        cmboColor.Items.Add("ListView Selected")
        cmboColor.Items.Add("ListView Text Hover")
        cmboColor.Items.Add("ListView Waiting")
        cmboColor.Items.Add("Side Toolbar Hover")
        cmboColor.Items.Add("Chatting Visitor Border Not Chatting")
        cmboColor.Items.Add("Chatting Visitor Border Closed")
        cmboColor.Items.Add("Chatting Visitor Border Not Chatting 30")
        cmboColor.Items.Add("Chatting Visitor Border Not Chatting 60")
        cmboColor.Items.Add("Chatting Visitor Border Chatting")
        cmboColor.Items.Add("Chatting Visitor Border Waiting")
        cmboColor.Items.Add("Chatting Visitor Border Typing")
        cmboColor.Items.Add("My Status Online")
        cmboColor.Items.Add("My Status Busy")
        cmboColor.Items.Add("My Status BeRightBack")
        cmboColor.Items.Add("My Status Away")
        cmboColor.Items.Add("Chat Tab Selected")
        cmboColor.Items.Add("Chat Tab Hover")
        cmboColor.Items.Add("Chat Tab Text")
        cmboColor.Items.Add("Chat Tab Border")
        cmboColor.Items.Add("Chat Line Background Operator")
        cmboColor.Items.Add("Chat Line Background Visitor")
        cmboColor.Items.Add("Chat Line Background Whispered")
        cmboColor.Items.Add("Chat Background")
        cmboColor.Items.Add("Chat ToolButton Background")
        cmboColor.Items.Add("Chat ToolButton Hover")
        cmboColor.Items.Add("Chat ToolButton Border")
        cmboColor.Items.Add("Chat Survey Background")
        cmboColor.Items.Add("Chat Text")
        cmboColor.Items.Add("Chat Rating")
        cmboColor.Items.Add("Chat View Separator")
        cmboColor.Items.Add("Operator Chat Header Background")
        cmboColor.Items.Add("MessageBar Background")
        cmboColor.Items.Add("Separator Light")
        cmboColor.Items.Add("Round Button Border")
        cmboColor.Items.Add("Round Button Fill")
        cmboColor.Items.Add("Round Button Text")
        cmboColor.Items.Add("Round Button Hover")
        cmboColor.Items.Add("Round Button HoverText")
        cmboColor.Items.Add("Round Button Pressed")
        cmboColor.Items.Add("ListItem Background")
        cmboColor.Items.Add("ListItem Hover")
        cmboColor.Items.Add("ListItem Border")
        cmboColor.Items.Add("ListItem Selected")
        cmboColor.Items.Add("ListItem TextHover")
        cmboColor.Items.Add("ListItem Text")
        cmboColor.Items.Add("Button Fill")
        cmboColor.Items.Add("Button Hover")
        cmboColor.Items.Add("Button Text")
        cmboColor.Items.Add("Button Text Hover")
        cmboColor.Items.Add("Missed Chat Background")
        cmboColor.Items.Add("News Color")
        cmboColor.Items.Add("News Color Hover")
        cmboColor.Items.Add("Sentiment Positive")
        cmboColor.Items.Add("Sentiment Negative")
        cmboColor.SelectedIndex = 0
        SelectedColour = "ThemeTitleBackground"
        SetColorPicker()
    End Sub
    ''' <summary>
    ''' The caption is read once the drop-down has closed, when cmboColor.Text holds the chosen
    ''' item.
    ''' </summary>
    Private Sub cmboColor_DropDownClosed(sender As Object, e As EventArgs) Handles cmboColor.DropDownClosed
        Try
            SetColorPicker()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Loads the colour of the selected resource into the picker. A caption without a matching
    ''' resource raises an exception that is swallowed, leaving the picker as it was.
    ''' </summary>
    Private Sub SetColorPicker()
        Try
            SelectedColour = cmboColor.Text
            SelectedColour = "Theme" + SelectedColour.Replace(" ", "")
            Dim Brush As SolidColorBrush = Application.Current.Resources.Item(SelectedColour)
            blnWhileFilling = True
            ColorPicker.SelectedColor = Brush.Color
            blnWhileFilling = False
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Applies the picked colour at once by replacing the application resource. It then records the
    ''' colour in the selected theme's custom string as a XAML line of the form &lt;SolidColorBrush
    ''' x:Key="KEY" Color="#AARRGGBB"/&gt;, replacing an existing line for the key or appending a
    ''' new one. An empty saved string first gets a header comment starting "&lt;!--WhosOn Client ",
    ''' which btnThemeLoad_Click requires in loaded files.
    ''' </summary>
    Private Sub ColorPicker_Closed(sender As Object, e As RoutedEventArgs) Handles ColorPicker.Closed
        Dim NewColor As SolidColorBrush
        Dim Color As System.Windows.Media.Color
        Dim Parameter As String
        Dim ResourceString As String
        Dim Existing As String
        Dim Start As Integer
        Dim Finish As Integer
        Dim Theme As String
        Try
            If blnWhileFilling Then
                Exit Sub
            End If
            Color = ColorPicker.SelectedColor.Value
            NewColor = New SolidColorBrush(System.Windows.Media.Color.FromArgb(Color.A, Color.R, Color.G, Color.B))
            Application.Current.Resources.Item(SelectedColour) = NewColor
            ' Color.ToString gives the "#AARRGGBB" hex form, which XAML reads back as a colour.
            Parameter = "Color=""" & Color.ToString & """"
            ' The closing quote is part of the search text, so the key "ThemeTextColor" does not
            ' match the line for "ThemeTextColorSelected".
            ResourceString = "<SolidColorBrush x:Key=""" & SelectedColour & """"
            Existing = ""
            Theme = ""
            ' For theme indexes outside these four cases Theme starts empty, so the resource
            ' changes for this session but no setting is written below.
            Select Case cmboTheme.SelectedIndex
                Case clsTheme.ThemeStyle.Light
                    Theme = My.Settings.CustomThemeLight
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client Light Theme Customizations-->" & vbNewLine
                    End If
                Case clsTheme.ThemeStyle.Dark
                    Theme = My.Settings.CustomThemeDark
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client Dark Theme Customizations-->" & vbNewLine
                    End If
                Case clsTheme.ThemeStyle.Blue
                    Theme = My.Settings.CustomThemeBlue
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client Blue Theme Customizations-->" & vbNewLine
                    End If
                Case clsTheme.ThemeStyle.PSL
                    Theme = My.Settings.CustomThemeQuarovio
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client PSL Theme Customizations-->" & vbNewLine
                    End If
            End Select
            ' Worked example: if the key's line starts at index 50 and its ">" is at index 110,
            ' Mid (1-based) takes 61 characters from position 51. That is the old line from "<" to
            ' ">" inclusive, which Replace then swaps for the new line.
            Start = Theme.IndexOf(ResourceString)
            If Start <> -1 Then
                Finish = Theme.IndexOf(">", Start)
                If Finish > 0 Then
                    Existing = Mid(Theme, Start + 1, (Finish - Start) + 1)
                End If
            End If
            ResourceString = ResourceString & " " & Parameter & "/>"
            If Existing.Length > 0 Then
                Theme = Theme.Replace(Existing, ResourceString)
            Else
                Theme = Theme & ResourceString & vbNewLine
            End If
            Select Case cmboTheme.SelectedIndex
                Case clsTheme.ThemeStyle.Light
                    My.Settings.CustomThemeLight = Theme
                Case clsTheme.ThemeStyle.Dark
                    My.Settings.CustomThemeDark = Theme
                Case clsTheme.ThemeStyle.Blue
                    My.Settings.CustomThemeBlue = Theme
                Case clsTheme.ThemeStyle.PSL
                    My.Settings.CustomThemeQuarovio = Theme
            End Select
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' After a Yes, empties the selected theme's custom string and applies that theme again, then
    ''' reloads the picker so it shows the colour now in the resources.
    ''' </summary>
    Private Sub btnThemeReset_Click(sender As Object, e As RoutedEventArgs)
        Try
            If AskForConfirmation("Theme", "Reset current theme to default?") Then
                Select Case cmboTheme.SelectedIndex
                    Case clsTheme.ThemeStyle.Light
                        My.Settings.CustomThemeLight = ""
                        Globals.MyTheme.SetLightTheme()
                    Case clsTheme.ThemeStyle.Dark
                        My.Settings.CustomThemeDark = ""
                        Globals.MyTheme.SetDarkTheme()
                    Case clsTheme.ThemeStyle.Blue
                        My.Settings.CustomThemeBlue = ""
                        Globals.MyTheme.SetBlueTheme()
                    Case clsTheme.ThemeStyle.PSL
                        My.Settings.CustomThemeQuarovio = ""
                        Globals.MyTheme.SetPSLTheme()
                End Select
                SetColorPicker()
            End If
        Catch
            SystemError("OptionsControl.ThemeReset", "")
        End Try
    End Sub
    ''' <summary>
    ''' Exports the selected theme's custom string to a .xaml file chosen by the user, suggesting a
    ''' name per theme and starting in Documents. An empty customization still writes the header
    ''' comment, so the file can be loaded back.
    ''' </summary>
    Private Sub btnThemeCopy_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim Theme As String = ""
            Dim SaveThemeDialog As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog()
            SaveThemeDialog.Filter = "XAML File (*.xaml)|*.xaml"
            Select Case cmboTheme.SelectedIndex
                Case clsTheme.ThemeStyle.Light
                    SaveThemeDialog.FileName = "WhosOnLightTheme"
                    Theme = My.Settings.CustomThemeLight
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client Light Theme Customizations-->" & vbNewLine
                    End If
                Case clsTheme.ThemeStyle.Dark
                    SaveThemeDialog.FileName = "WhosOnDarkTheme"
                    Theme = My.Settings.CustomThemeDark
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client Dark Theme Customizations-->" & vbNewLine
                    End If
                Case clsTheme.ThemeStyle.Blue
                    SaveThemeDialog.FileName = "WhosOnBlueTheme"
                    Theme = My.Settings.CustomThemeBlue
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client Blue Theme Customizations-->" & vbNewLine
                    End If
                Case clsTheme.ThemeStyle.PSL
                    SaveThemeDialog.FileName = "WhosOnPSLTheme"
                    Theme = My.Settings.CustomThemeQuarovio
                    If Theme.Length = 0 Then
                        Theme = "<!--WhosOn Client PSL Theme Customizations-->" & vbNewLine
                    End If
            End Select
            SaveThemeDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            If SaveThemeDialog.ShowDialog() Then
                ' Passing False for append overwrites an existing file.
                My.Computer.FileSystem.WriteAllText(SaveThemeDialog.FileName, Theme, False)
            End If
        Catch
            SystemError("OptionsControl.ThemeSave", "")
        End Try
    End Sub

    ''' <summary>
    ''' Imports a customization file into the selected theme's setting and applies that theme again.
    ''' The file is accepted only if it contains the "&lt;!--WhosOn Client " header written by this
    ''' control, found by a plain substring search anywhere in the text; other files are ignored
    ''' silently. Which theme the header names is not compared with the selected theme.
    ''' </summary>
    Private Sub btnThemeLoad_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim LoadThemeDialog As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog()
            Dim Theme As String
            LoadThemeDialog.Filter = "XAML File (*.xaml)|*.xaml"
            LoadThemeDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            LoadThemeDialog.CheckFileExists = True
            LoadThemeDialog.CheckPathExists = True
            If LoadThemeDialog.ShowDialog() Then
                If My.Computer.FileSystem.FileExists(LoadThemeDialog.FileName) Then
                    Theme = My.Computer.FileSystem.ReadAllText(LoadThemeDialog.FileName)
                    If Theme.IndexOf("<!--WhosOn Client ") <> -1 Then
                        Select Case cmboTheme.SelectedIndex
                            Case clsTheme.ThemeStyle.Light
                                My.Settings.CustomThemeLight = Theme
                                Globals.MyTheme.SetLightTheme()
                            Case clsTheme.ThemeStyle.Dark
                                My.Settings.CustomThemeDark = Theme
                                Globals.MyTheme.SetDarkTheme()
                            Case clsTheme.ThemeStyle.Blue
                                My.Settings.CustomThemeBlue = Theme
                                Globals.MyTheme.SetBlueTheme()
                            Case clsTheme.ThemeStyle.PSL
                                My.Settings.CustomThemeQuarovio = Theme
                                Globals.MyTheme.SetPSLTheme()
                        End Select
                    End If
                End If
            End If
        Catch
            SystemError("OptionsControl.ThemeLoad", "")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the path of the chosen .wav file in CustomSound; it is persisted when My.Settings is
    ''' saved. This Windows Forms dialog reports confirmation as DialogResult.OK.
    ''' </summary>
    Private Sub btnCustomSound_Click(sender As Object, e As RoutedEventArgs)
        Dim fd As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Dim strFileName As String

        fd.Title = "Select custom sound file"
        fd.InitialDirectory = "C:\"
        fd.Filter = "Wav Files Only (*.wav)|*.wav"

        If fd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            strFileName = fd.FileName
            My.Settings.CustomSound = strFileName
        End If

    End Sub

    ''' <summary>
    ''' Opens the font dialog seeded with the font on the hidden text box. On OK the family, size
    ''' and weight go into My.Settings, SetChatFont rebuilds the theme's chat font, and both sample
    ''' boxes take the new font, so the hidden one seeds the dialog next time.
    ''' </summary>
    Private Sub btnFont_Click(sender As Object, e As RoutedEventArgs)
        Try

            Dim font As WpfColorFontDialog.FontInfo = New WpfColorFontDialog.FontInfo()
            Dim ffd As WpfColorFontDialog.ColorFontDialog = New WpfColorFontDialog.ColorFontDialog(True, False, False)
            font.Family = Globals.MyTheme.ChatFontFamily

            ffd.Font = WpfColorFontDialog.FontInfo.GetControlFont(txtFontHidden)

            ffd.Owner = Application.Current.MainWindow

            ' Only these sizes are listed in the dialog.
            ffd.FontSizes = New Integer() {9, 10, 11, 12, 13, 14, 16, 18, 20, 24, 28}

            ' GetValueOrDefault treats a dialog closed without a result as cancelled.
            If ffd.ShowDialog().GetValueOrDefault() Then
                My.Settings.ChatFont = ffd.Font.Family.ToString
                ' Math.Round uses banker's rounding by default, so a size of 10.5 is stored as 10
                ' and 11.5 as 12.
                My.Settings.ChatFontSize = Math.Round(ffd.Font.Size)
                My.Settings.ChatFontWeight = ffd.FontWeight.ToString
                Globals.MyTheme.SetChatFont()
                WpfColorFontDialog.FontInfo.ApplyFont(txtFont, ffd.Font)
                WpfColorFontDialog.FontInfo.ApplyFont(txtFontHidden, ffd.Font)
                txtFont.Foreground = Globals.MyTheme.TextColorLighter
            End If
        Catch
            SystemError("OptionsControl.btnFont", "")
        End Try

    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for one property name, or for all properties when the name is empty.
    ''' Exceptions from handlers are swallowed.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Re-evaluates every bound property and reloads the personal canned list. Calling it after
    ''' WhosOn is assigned makes the rights-based visibility reflect the connected user.
    ''' </summary>
    Public Sub Refresh()
        FirePropertyChanged("")
        FillMyCannedResponses()
    End Sub

    ''' <summary>
    ''' The checks before a password change goes to the server, shared with LoginChangePasswordWindow:
    ''' the message for the first that fails, "" when all pass.
    ''' </summary>
    Friend Shared Function PasswordChangeProblem(ByVal CurrentPassword As String, ByVal NewPassword As String, ByVal NewPassword2 As String, ByVal SessionPassword As String) As String
        ' Checks run in this order and the first failure wins. For example, a correct current
        ' password with new values "abc" and "abd" gives the no-match message.
        If CurrentPassword <> SessionPassword Then
            Return TextString("lblOptionsPasswordInvalid", "Invalid current password", "", "", "")
        End If
        If NewPassword <> NewPassword2 Then
            Return TextString("lblOptionsPasswordNoMatch", "New passwords do not match", "", "", "")
        End If
        ' Trim is used only for this test, so "   " is rejected, but a password with leading or
        ' trailing spaces passes and is sent as typed.
        If NewPassword.Trim.Length = 0 Then
            Return TextString("lblOptionsPasswordBlank", "New password cannot be blank", "", "", "")
        End If
        ' Colons and tabs are refused; "pass:word" entered twice gives the invalid-characters
        ' message.
        If NewPassword.Contains(":") Or NewPassword.Contains(vbTab) Then
            Return TextString("lblOptionsPasswordInvalidChar", "Password contains invalid characters", "", "", "")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Validates with PasswordChangeProblem against the password of the current session, showing
    ''' the first problem in an OK-only notice. If every check passes, the change is sent through
    ''' OperatorChangePassword, whose outcome is not checked here.
    ''' </summary>
    Private Sub btnChangePassword_Click(sender As Object, e As RoutedEventArgs)
        Try

            Dim Problem As String = PasswordChangeProblem(txtCurrentPassword.Password, txtNewPassword.Password, txtNewPassword2.Password, WhosOn.WhosOnServerPassword)
            If Problem.Length > 0 Then
                AskForConfirmation(TextString("lblTabOptionsChangePassword", "Change Password", "", "", ""), Problem, False)
                Exit Sub
            End If
            WhosOn.OperatorChangePassword(txtCurrentPassword.Password, txtNewPassword.Password)
        Catch
            SystemError("OptionsControl.ChangePassword", "")
        End Try
    End Sub

    Private Sub btnQuickHelp_Click(sender As Object, e As RoutedEventArgs)
        ' The shortcuts popup opens and closes with this button and also closes with its own Close
        ' button.
        PopupShortCuts.IsOpen = Not PopupShortCuts.IsOpen
    End Sub

    Private Sub btnShortCutsClose_Click(sender As Object, e As RoutedEventArgs)
        PopupShortCuts.IsOpen = False
    End Sub

    ''' <summary>
    ''' A theme past the first four hides the customize panel, matching ThemeCustomizeVisibility,
    ''' which the PropertyChanged call evaluates again.
    ''' </summary>
    Private Sub cmboTheme_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmboTheme.SelectionChanged
        On Error Resume Next
        FirePropertyChanged("ThemeCustomizeVisibility")
        If cmboTheme.SelectedIndex > 3 Then
            StackPanelColors.Visibility = Visibility.Collapsed

        End If
    End Sub

    ''' <summary>
    ''' Ticking the cache box with an empty day count restores 7, the same default the constructor
    ''' shows.
    ''' </summary>
    Private Sub chkOpChatCache_Checked(sender As Object, e As RoutedEventArgs) Handles chkOpChatCache.Checked
        On Error Resume Next
        If txtOpChatCacheDays.Text.Length = 0 Then
            txtOpChatCacheDays.Text = "7"
        End If
    End Sub

    ''' <summary>
    ''' Enter in the confirmation box runs the change-password handler as if the button were
    ''' pressed. Marking the key handled keeps it from reaching other handlers.
    ''' </summary>
    Private Sub txtNewPassword2_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            btnChangePassword_Click(sender, Nothing)
        End If
    End Sub
End Class
