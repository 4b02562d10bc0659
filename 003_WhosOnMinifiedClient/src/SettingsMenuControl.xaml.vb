' Builds the settings menu as a list of icon entries chosen by the connected user's rights and the
' server kind, and passes each pick to the main window. SettingsMenuControl fills one
' colSettingsListView in Create, binds it as the list's source, and reports the chosen ID from
' both selection changes and mouse presses, keeping it in SelectedID. clsSettingsMenuItem holds
' one entry's ID, name, glyph and visibility. Its setters raise no change events, so bound views
' show new values only after Refresh fires a blank-name PropertyChanged for each item.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Public Class SettingsMenuControl
    Inherits UserControl

    ''' <summary>
    ''' The same collection instance is reused across rebuilds; Create clears and refills it rather
    ''' than replacing it.
    ''' </summary>
    Private ReadOnly SettingsMenu As New colSettingsListView
    Public SelectedID As String = ""


    Public Sub New()
        Try
            Me.InitializeComponent()
            ' Binding paths in the markup resolve against the control itself.
            Me.DataContext = Me
        Catch
            SystemError("SettingsMenuControl.New", "")
        End Try
    End Sub
    Public Sub Create()
        Try
            ' Clearing comes before the login check, so calling Create while still logging in
            ' leaves the menu empty.
            SettingsMenu.Clear()  ' Clear for rebuild

            If MyConnectedUser Is Nothing Then Exit Sub  ' Still logging in


            ' These three entries need admin rights and WhosOnIs18Server being False; the two
            ' server branches exclude each other, so with the flag True an admin sees only the
            ' entries below.
            If MyConnectedUser.Rights.Admin Then ' Admin Only Settings Icons
                If Not WhosOnIs18Server Then
                    ' Each icon's hex text is parsed to an Integer and turned into one character,
                    ' e.g. "f0c0" becomes the character U+F0C0.
                    SettingsMenu.AddItem(TextString("mnuUsers", "Users", "", "", ""), "users", ChrW(Convert.ToInt32("f0c0", 16)))
                    SettingsMenu.AddItem(TextString("mnuUserGroups", "User Groups", "", "", ""), "usergroups", ChrW(Convert.ToInt32("f07b", 16)))
                    SettingsMenu.AddItem(TextString("mnuWorkPeriods", "Work Periods", "", "", ""), "workperiods", ChrW(Convert.ToInt32("f017", 16)))
                End If
            End If

            If WhosOnIs18Server Then
                ' Any one of admin, supervisor or edit-properties rights is enough, combined with
                ' a non-short-circuit Or.
                If (MyConnectedUser.Rights.Admin Or MyConnectedUser.Rights.Supervisor Or MyConnectedUser.Rights.CanEditProperties) Then SettingsMenu.AddItem(TextString("mnuCanned", "Canned Responses", "", "", ""), "cannedresponses", ChrW(Convert.ToInt32("f4ad", 16)))
                If MyConnectedUser.Rights.SuperAdmin Then SettingsMenu.AddItem(TextString("mnuServer", "Server Status", "", "", ""), "server", ChrW(Convert.ToInt32("f233", 16)))
            End If

            Me.ListSettings.ItemsSource = SettingsMenu

        Catch
            SystemError("SettingsMenuControl.Create", "")
        End Try
    End Sub

    Public Sub SelectFirstItem()
        ' A non-empty SelectedID from an earlier pick skips this default; setting SelectedItem
        ' raises SelectionChanged, which opens that entry.
        If SelectedID.Length = 0 Then  ' Select first item
            Me.ListSettings.SelectedItem = Me.ListSettings.Items(0)
        End If
    End Sub

    Public Sub Refresh()
        SettingsMenu.Refresh()
    End Sub

    Private Sub ListSettings_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListSettings.SelectionChanged
        Try
            ' An empty selection, such as after the menu is cleared, is ignored.
            If Me.ListSettings.SelectedItem Is Nothing = False Then
                Dim settingItem = TryCast(Me.ListSettings.SelectedItem, clsSettingsMenuItem)
                If settingItem Is Nothing = False Then
                    Me.SelectedID = settingItem.ItemID
                    ApplicationMainWindow.SettingsMenuClicked(settingItem.ItemID)
                End If
            End If
        Catch
            SystemError("SettingsMenuControl.SelectionChanged", "")
        End Try
    End Sub

    ''' <summary>
    ''' This preview press fires even on the already-selected entry, which raises no
    ''' SelectionChanged, so re-clicking an entry still opens it; a click on a different entry can
    ''' reach SettingsMenuClicked from both handlers.
    ''' </summary>
    Private Sub ListSettings_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ListSettings.PreviewMouseLeftButtonDown
        Try
            ' Walks up from the clicked visual element, such as the glyph or text, to its
            ' ListBoxItem container; a press outside any entry gives Nothing.
            Dim item = TryCast(ItemsControl.ContainerFromElement(TryCast(sender, ListBox), TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)
            If item Is Nothing = False Then
                ' The ID is read from the container's Tag; any error here, such as a missing Tag,
                ' is dropped by the empty Catch.
                Dim strID As String = item.Tag.ToString
                Me.SelectedID = strID
                ApplicationMainWindow.SettingsMenuClicked(strID)
            End If
        Catch
        End Try
    End Sub


End Class

Public Class colSettingsListView
    Inherits ObservableCollection(Of clsSettingsMenuItem)

    Public Sub New()
    End Sub

    Public Sub AddItem(ItemName As String, ID As String, Icon As String)
        Try
            Dim SettingItem As New clsSettingsMenuItem
            SettingItem.ItemID = ID
            SettingItem.ItemName = ItemName
            SettingItem.ItemIcon = Icon
            Me.Add(SettingItem)
        Catch
            SystemError("colSettingsListView.Update", "")
        End Try
    End Sub

    Public Sub Refresh()
        ' A failure on one entry does not stop the remaining entries from refreshing.
        On Error Resume Next
        For Each item As clsSettingsMenuItem In Me
            item.Refresh()
        Next
    End Sub


End Class
Public Class clsSettingsMenuItem
    Implements INotifyPropertyChanged

    Private strID As String = ""
    Private strName As String = ""
    Private strIcon As String = ""
    Private blnSelected As Boolean
    Private blnVisible As Boolean = True

#Region "INotifyPropertyChanged Interface"
    '------------------------------------------------------------------------------------------
    'Notes:         Happens automatically for    <Property> X As y
    '               Use this interface if you have Properties that will need to raise a 
    '               PropertyChanged event
    '               To Use this interface:
    '                       Implements INotifyPropertyChanged
    ' 
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub FirePropertyChanged(name As String)
        Try
            ' Errors thrown by handlers are swallowed.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public Sub Refresh()  ' Add name of variable to force refresh - "" refreshes all

        ' An empty property name tells bindings that every property changed, including the
        ' computed Foreground and Visibility.
        FirePropertyChanged("")

    End Sub

    ''' <summary>
    ''' Returns the same value as ItemID under a second name.
    ''' </summary>
    Public ReadOnly Property TagValue As String
        Get
            Return strID
        End Get
    End Property

    Public Property ItemID As String
        Get
            Return strID
        End Get
        Set(value As String)
            strID = value
        End Set
    End Property

    Public Property ItemName As String
        Get
            Return strName
        End Get
        Set(value As String)
            strName = value
        End Set
    End Property

    Public Property ItemIcon As String
        Get
            Return strIcon
        End Get
        Set(value As String)
            strIcon = value
        End Set
    End Property

    Public Property IsSelected() As Boolean
        Get
            Return blnSelected
        End Get
        Set(ByVal value As Boolean)
            ' The change is stored without notification and shows only after Refresh.
            If value <> blnSelected Then
                blnSelected = value
            End If
        End Set
    End Property

    Public Property IsVisible() As Boolean
        Get
            Return blnVisible
        End Get
        Set(ByVal value As Boolean)
            If value <> blnVisible Then
                blnVisible = value
            End If
        End Set
    End Property


    Public ReadOnly Property Foreground As SolidColorBrush
        Get
            ' The theme brush is read on each get, so a Refresh after a theme change picks up the
            ' new color.
            Return MyTheme.TextColorLighter
        End Get
    End Property

    Public ReadOnly Property Visibility As Visibility
        Get
            ' A hidden entry is collapsed, taking no space in the list.
            Return If(blnVisible, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

#End Region

End Class
