' Collects contact and ticket details for one chat in an editable window, then hands them to the
' server object as a ticket. The caller sets WhosOn and either ThisChattingVisitor for a live chat
' or ThisPreviousChat for an earlier one, then calls Fill. Fill builds whichever of the pair is
' missing, fills the department and category lists from the server and the site, and loads the
' fields. It also points the embedded PreviousChatControl at the same chat, and a short timer then
' moves focus to the first empty field. Save validates and confirms, copies the edits and a new
' ticket object into ThisPreviousChat, and calls WhosOn.SendTicket. Save, cancel and close only
' hide the window, so the same instance can be filled again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WhosOnClientCore

Public Class TicketWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Set by the caller for a live chat. When it is Nothing at Fill, Fill builds a minimal visitor
    ''' that holds only the name and site taken from ThisPreviousChat.
    ''' </summary>
    Public ThisChattingVisitor As clsChattingVisitor
    ''' <summary>
    ''' Every field is loaded from this object and saved back into it, and it is the object passed
    ''' to WhosOn.SendTicket. For a live chat, Fill replaces it with a new object copied from the
    ''' visitor.
    ''' </summary>
    Public ThisPreviousChat As clsPreviousChat

    Public WhosOn As clsServer
    ''' <summary>
    ''' Created once with the window and placed in ContentPreviousChat by the constructor. Each Fill
    ''' reassigns its chat references and refills it.
    ''' </summary>
    Private PreviousChatView As New PreviousChatControl
    ''' <summary>
    ''' True when Fill took the live-chat branch. SendTicket copies IP, username and visit number
    ''' only when this is True, and save and cancel use it to decide whether to clear
    ''' ThisChattingVisitor.
    ''' </summary>
    Private CurrentChat As Boolean
    ''' <summary>
    ''' Backing field for IsImportant. SendTicket reads this field directly when it builds the
    ''' ticket.
    ''' </summary>
    Private blnImportant As Boolean
    ''' <summary>
    ''' One-shot timer. Fill starts it and the tick stops it again before moving focus.
    ''' </summary>
    Private FocusTimer As Windows.Threading.DispatcherTimer

    Public Sub New()
        InitializeComponent()
        ' Bindings in the window's markup resolve against the window's own properties, such as
        ' IsImportant, whose changes are announced through PropertyChanged.
        Me.DataContext = Me
        ContentPreviousChat.Content = PreviousChatView
        ' The country list is built once here. Fill only sets the combo's text, so it never
        ' refills the list.
        FillCountryCombo()

        FocusTimer = New Windows.Threading.DispatcherTimer
        AddHandler FocusTimer.Tick, AddressOf FocusTimer_Tick
        FocusTimer.Interval = TimeSpan.FromMilliseconds(200)
        ' Left stopped until Fill has loaded the fields that the tick handler inspects.
        FocusTimer.Stop()
    End Sub

    ''' <summary>
    ''' Which branch runs depends only on ThisChattingVisitor. When it is Nothing, ThisPreviousChat
    ''' must already be set or the first read throws and is logged. Save and cancel clear the stand-in
    ''' visitor made here for an earlier chat, so the next Fill takes the earlier-chat branch again.
    ''' </summary>
    Public Sub Fill()
        Try
            If ThisChattingVisitor Is Nothing Then
                ' The name is copied before the proper-casing further down, so this visitor object
                ' keeps the name's original case while the text box shows the converted form.
                ThisChattingVisitor = New clsChattingVisitor(WhosOn)
                ThisChattingVisitor.VisitorName = ThisPreviousChat.VisitorName
                ThisChattingVisitor.Site = ThisPreviousChat.Site
                CurrentChat = False
            Else
                ThisPreviousChat = New clsPreviousChat
                ThisPreviousChat.Site = ThisChattingVisitor.Site
                ThisPreviousChat.StartDate = ThisChattingVisitor.StartDate
                ThisPreviousChat.EndDate = ThisChattingVisitor.Chat.DateFinished
                ThisPreviousChat.IsActive = ThisChattingVisitor.Chat.IsActive
                ThisPreviousChat.VisitorName = ThisChattingVisitor.VisitorName
                ThisPreviousChat.ContactCompany = ThisChattingVisitor.ContactCompany
                ' An empty contact company falls back to the organisation found from the visitor's
                ' location.
                If ThisPreviousChat.ContactCompany.Length = 0 Then
                    ThisPreviousChat.ContactCompany = ThisChattingVisitor.LocationOrganization
                End If
                ThisPreviousChat.ContactEmail = ThisChattingVisitor.ContactEmail
                ThisPreviousChat.ContactTelephone = ThisChattingVisitor.ContactTelephone
                ThisPreviousChat.CountryName = ThisChattingVisitor.LocationCountry
                ThisPreviousChat.TakenByUser = ThisChattingVisitor.TalkingToName
                ' The department comes from the connected user who is talking to the visitor,
                ' looked up by name.
                Dim ThisUser = WhosOn.ConnectedUsers.ConnectedUserFromName(ThisChattingVisitor.TalkingToName)
                If ThisUser IsNot Nothing Then
                    ThisPreviousChat.TakenByDept = ThisUser.Department
                Else
                    ' If no connected user has that name, the signed-in user's own department is
                    ' used, so TakenByDept is filled on this branch whenever either source gives a
                    ' value.
                    ThisPreviousChat.TakenByDept = MyConnectedUser.MyDepartment
                End If
                ThisPreviousChat.Chat = ThisChattingVisitor.Chat
                CurrentChat = True
            End If
            ' Runs for both branches. For example, "jane DOE" becomes "Jane Doe" before it reaches
            ' txtName.
            ThisPreviousChat.VisitorName = StrConv(ThisPreviousChat.VisitorName, vbProperCase)

            ' Both combos read TakenByDept, Skills and Site from ThisPreviousChat, so they must be
            ' filled after the branch above. The department list must also exist before
            ' cmboDept.Text is set below.
            FillDepartmentsCombo()
            FillCategoriesCombo()

            txtName.Text = ThisPreviousChat.VisitorName
            txtCompany.Text = ThisPreviousChat.ContactCompany
            txtEmail.Text = ThisPreviousChat.ContactEmail
            txtTelephone.Text = ThisPreviousChat.ContactTelephone
            txtSubject.Text = ThisPreviousChat.TranscriptSubject
            ' Topic, notes and the important flag are cleared on every Fill, so a refilled window
            ' never carries them over from the previous ticket.
            txtTopic.Text = ""
            txtNotes.Text = ""
            IsImportant = False
            cmboCountry.Text = ThisPreviousChat.CountryName
            ' If neither a department nor skills are present, cmboDept.Text is not assigned here.
            If ThisPreviousChat.TakenByDept.Length > 0 Then           'Select the users department by default...
                cmboDept.Text = ThisPreviousChat.TakenByDept
            ElseIf ThisPreviousChat.Skills.Length > 0 Then         'Or the visitor skills...
                cmboDept.Text = ThisPreviousChat.Skills
            End If
            ' All properties are assigned before FillChat is called, so the embedded view fills
            ' from this chat's objects.
            PreviousChatView.ThisChattingVisitor = ThisChattingVisitor
            PreviousChatView.ThisPreviousChat = ThisPreviousChat
            PreviousChatView.SiteControl = Nothing
            PreviousChatView.WhosOn = WhosOn
            PreviousChatView.FromTicketForm = True
            PreviousChatView.FillChat()

            ' Focus is set from the timer tick, 200 ms after this point, rather than inside Fill.
            FocusTimer.Start()
        Catch ex As Exception
            ' Any failure above is logged and the remaining steps are skipped, including starting
            ' the focus timer.
            SystemError("TicketWindow.Fill", "")
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the timer first makes the tick run once per Fill. For example, with company "Acme"
    ''' and an empty email field, focus goes to txtEmail.
    ''' </summary>
    Public Sub FocusTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next
        FocusTimer.Stop()

        If txtCompany.Text.Length = 0 Then
            txtCompany.Focus()
        ElseIf txtEmail.Text.Length = 0 Then
            txtEmail.Focus()
        ElseIf txtTopic.Text.Length = 0 Then
            txtTopic.Focus()
        Else
            Me.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Exceptions from any handler are swallowed, so a failing subscriber cannot break the property
    ''' setter that called this.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The setter raises PropertyChanged on every assignment, even when the value is unchanged, so
    ''' the reset in Fill always refreshes the bound control.
    ''' </summary>
    Public Property IsImportant() As Boolean
        Get
            Return blnImportant
        End Get
        Set(value As Boolean)
            blnImportant = value
            FirePropertyChanged("IsImportant")
        End Set
    End Property

    ''' <summary>
    ''' Builds the category list from the site's semicolon-separated TicketCategories. Each entry
    ''' must be a number, a dot and then text; empty entries and entries without a dot are skipped.
    ''' </summary>
    Private Sub FillCategoriesCombo()
        Try
            Dim Categories() As String
            Dim NewItem As ComboBoxItem
            Dim Number, Text As String
            Dim DotPos As Integer

            cmboCategory.Items.Clear()
            'Fill Category combo from TicketCategories field of site.

            Categories = ThisPreviousChat.Site.TicketCategories.Split(";")
            ' Trailing or doubled semicolons produce empty strings, which the length check skips.
            For i = 0 To Categories.Count - 1
                If Categories(i).Length > 0 Then
                    NewItem = New ComboBoxItem
                    ' Only the first dot splits the entry, so "2. Misc. items" gives the number
                    ' "2" and the text "Misc. items".
                    DotPos = Categories(i).IndexOf(".")
                    If DotPos <> -1 Then
                        ' For "12. Refund", DotPos is 2, so Mid(…,1,2) gives "12". Mid from
                        ' position 4 skips the dot and the character after it and gives "Refund"
                        ' once trimmed.
                        Number = Mid(Categories(i), 1, DotPos)       'Get the number part of the listing
                        Text = Mid(Categories(i), DotPos + 2).Trim  'Get just the text part of the listing. Example: 1. Maintenance Request returns 1 as number, Maintenance Request as text
                        NewItem.Content = Text                      'All the rest is just to display the valid categories and put the number in its tag.
                        ' The number is kept as a string in Tag. SendTicket turns it into an
                        ' Integer with CInt.
                        NewItem.Tag = Number
                        cmboCategory.Items.Add(NewItem)
                    End If
                End If
            Next
            ' The first category is preselected. With no valid entries, SelectedItem stays Nothing
            ' and SendTicket leaves the ticket's category unset.
            If cmboCategory.Items.Count > 0 Then cmboCategory.SelectedIndex = 0
        Catch ex As Exception
            SystemError("TicketWindow.FillCategoriesCombo", "")
        End Try
    End Sub

    ''' <summary>
    ''' Lists every named department in the server's shared department collection. Before listing,
    ''' it adds the chat's TakenByDept and Skills to that collection if they are missing, so Fill's
    ''' default selection names an item in the list.
    ''' </summary>
    Private Sub FillDepartmentsCombo()
        Try
            cmboDept.Items.Clear()

            Dim NextDepartment As clsConnectedUserDepartment

            'Seems that a user can belong to a department that the admin hasn't setup in the server yet. Therefore create it here!

            If ThisPreviousChat.TakenByDept.Length > 0 AndAlso WhosOn.ConnectedUserDepartments.DepartmentForName(ThisPreviousChat.TakenByDept) Is Nothing Then
                ' Reached only when TakenByDept names no existing department. The entry is added
                ' to the shared WhosOn collection, so it remains for later Fills, and those Fills
                ' find it instead of adding it again.
                Dim IU As New clsConnectedUserDepartment
                IU.DepartmentName = ThisPreviousChat.TakenByDept
                WhosOn.ConnectedUserDepartments.Add(IU)
            End If
            ' The same rule applies to Skills, which Fill uses as the default department when
            ' TakenByDept is empty.
            If ThisPreviousChat.Skills.Length > 0 AndAlso WhosOn.ConnectedUserDepartments.DepartmentForName(ThisPreviousChat.Skills) Is Nothing Then
                Dim IU As New clsConnectedUserDepartment
                IU.DepartmentName = ThisPreviousChat.Skills
                WhosOn.ConnectedUserDepartments.Add(IU)
            End If

            ' The items were cleared at the start, so a second Fill does not duplicate names.
            ' Departments with empty names are left out.
            For Each ThisItem In WhosOn.ConnectedUserDepartments.Dictionary
                NextDepartment = ThisItem.Value
                If NextDepartment.DepartmentName.Length > 0 Then
                    cmboDept.Items.Add(NextDepartment.DepartmentName)
                End If
            Next

        Catch ex As Exception
            SystemError("TicketWindow.FillDepartmentCombo", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a fixed list of country names. Fill then sets cmboCountry.Text to the chat's country,
    ''' whether or not that text is in the list.
    ''' </summary>
    Private Sub FillCountryCombo()
        On Error Resume Next
        cmboCategory.Items.Clear()
        ' The first nine names are repeated later in the alphabetical run, so they appear both at
        ' the top and in their place.
        cmboCountry.Items.Add("United States")
        cmboCountry.Items.Add("United Kingdom")
        cmboCountry.Items.Add("France")
        cmboCountry.Items.Add("Germany")
        cmboCountry.Items.Add("Spain")
        cmboCountry.Items.Add("Italy")
        cmboCountry.Items.Add("Netherlands")
        cmboCountry.Items.Add("Canada")
        cmboCountry.Items.Add("Australia")
        cmboCountry.Items.Add("Afghanistan")
        cmboCountry.Items.Add("Albania")
        cmboCountry.Items.Add("Algeria")
        cmboCountry.Items.Add("American Samoa")
        cmboCountry.Items.Add("Andorra")
        cmboCountry.Items.Add("Anguilla")
        cmboCountry.Items.Add("Antarctica")
        cmboCountry.Items.Add("Antigua and Barbuda")
        cmboCountry.Items.Add("Argentina")
        cmboCountry.Items.Add("Armenia")
        cmboCountry.Items.Add("Aruba")
        cmboCountry.Items.Add("Austria")
        cmboCountry.Items.Add("Australia")
        cmboCountry.Items.Add("Azerbaijan")
        cmboCountry.Items.Add("Bahamas")
        cmboCountry.Items.Add("Bahrain")
        cmboCountry.Items.Add("Bangladesh")
        cmboCountry.Items.Add("Barbados")
        cmboCountry.Items.Add("Belarus")
        cmboCountry.Items.Add("Belgium")
        cmboCountry.Items.Add("Belize")
        cmboCountry.Items.Add("Benin")
        cmboCountry.Items.Add("Bermuda")
        cmboCountry.Items.Add("Bhutan")
        cmboCountry.Items.Add("Bolivia")
        cmboCountry.Items.Add("Botswana")
        cmboCountry.Items.Add("Bouvet Island")
        cmboCountry.Items.Add("Brazil")
        cmboCountry.Items.Add("British Indian Ocean Territory")
        cmboCountry.Items.Add("Brunei Darussalam")
        cmboCountry.Items.Add("Bulgaria")
        cmboCountry.Items.Add("Burkina Faso")
        cmboCountry.Items.Add("Burundi")
        cmboCountry.Items.Add("Cambodia")
        cmboCountry.Items.Add("Cameroon")
        cmboCountry.Items.Add("Canada")
        cmboCountry.Items.Add("Cape Verde")
        cmboCountry.Items.Add("Cayman Islands")
        cmboCountry.Items.Add("Central African Republic")
        cmboCountry.Items.Add("Chad")
        cmboCountry.Items.Add("Chile")
        cmboCountry.Items.Add("China")
        cmboCountry.Items.Add("Christmas Island")
        cmboCountry.Items.Add("Cocos (Keeling) Islands")
        cmboCountry.Items.Add("Colombia")
        cmboCountry.Items.Add("Comoros")
        cmboCountry.Items.Add("Congo")
        cmboCountry.Items.Add("Cook Islands")
        cmboCountry.Items.Add("Costa Rica")
        cmboCountry.Items.Add("Cote D'Ivoire")
        cmboCountry.Items.Add("Croatia (local name: Hrvatska)")
        cmboCountry.Items.Add("Cyprus")
        cmboCountry.Items.Add("Czech Republic")
        cmboCountry.Items.Add("Denmark")
        cmboCountry.Items.Add("Djibouti")
        cmboCountry.Items.Add("Dominica")
        cmboCountry.Items.Add("Dominican Republic")
        cmboCountry.Items.Add("East Timor")
        cmboCountry.Items.Add("Ecuador")
        cmboCountry.Items.Add("Egypt")
        cmboCountry.Items.Add("El Salvador")
        cmboCountry.Items.Add("Equatorial Guinea")
        cmboCountry.Items.Add("Eritrea")
        cmboCountry.Items.Add("Estonia")
        cmboCountry.Items.Add("Ethiopia")
        cmboCountry.Items.Add("Falkland Islands (Malvinas)")
        cmboCountry.Items.Add("Faroe Islands")
        cmboCountry.Items.Add("Fiji")
        cmboCountry.Items.Add("Finland")
        cmboCountry.Items.Add("France")
        cmboCountry.Items.Add("France - Metropolitan")
        cmboCountry.Items.Add("French Guiana")
        cmboCountry.Items.Add("French Polynesia")
        cmboCountry.Items.Add("French Southern Territories")
        cmboCountry.Items.Add("Gabon")
        cmboCountry.Items.Add("Gambia")
        cmboCountry.Items.Add("Georgia")
        cmboCountry.Items.Add("Germany")
        cmboCountry.Items.Add("Ghana")
        cmboCountry.Items.Add("Gibraltar")
        cmboCountry.Items.Add("Greece")
        cmboCountry.Items.Add("Greenland")
        cmboCountry.Items.Add("Grenada")
        cmboCountry.Items.Add("Guadeloupe")
        cmboCountry.Items.Add("Guam")
        cmboCountry.Items.Add("Guatemala")
        cmboCountry.Items.Add("Guinea")
        cmboCountry.Items.Add("Guinea-Bissau")
        cmboCountry.Items.Add("Guyana")
        cmboCountry.Items.Add("Haiti")
        cmboCountry.Items.Add("Heard and Mc Donald Islands")
        cmboCountry.Items.Add("Honduras")
        cmboCountry.Items.Add("Hong Kong")
        cmboCountry.Items.Add("Hungary")
        cmboCountry.Items.Add("Iceland")
        cmboCountry.Items.Add("India")
        cmboCountry.Items.Add("Indonesia")
        cmboCountry.Items.Add("Ireland")
        cmboCountry.Items.Add("Israel")
        cmboCountry.Items.Add("Italy")
        cmboCountry.Items.Add("Jamaica")
        cmboCountry.Items.Add("Japan")
        cmboCountry.Items.Add("Jordan")
        cmboCountry.Items.Add("Kazakhstan")
        cmboCountry.Items.Add("Kenya")
        cmboCountry.Items.Add("Kiribati")
        cmboCountry.Items.Add("Korea - Republic of")
        cmboCountry.Items.Add("Kuwait")
        cmboCountry.Items.Add("Kyrgyzstan")
        cmboCountry.Items.Add("Lao People's Democratic Republic")
        cmboCountry.Items.Add("Latvia")
        cmboCountry.Items.Add("Lebanon")
        cmboCountry.Items.Add("Lesotho")
        cmboCountry.Items.Add("Liberia")
        cmboCountry.Items.Add("Liechtenstein")
        cmboCountry.Items.Add("Lithuania")
        cmboCountry.Items.Add("Luxembourg")
        cmboCountry.Items.Add("Macau")
        cmboCountry.Items.Add("Macedonia - the former Yugoslav Republic of")
        cmboCountry.Items.Add("Madagascar")
        cmboCountry.Items.Add("Malawi")
        cmboCountry.Items.Add("Malaysia")
        cmboCountry.Items.Add("Maldives")
        cmboCountry.Items.Add("Mali")
        cmboCountry.Items.Add("Malta")
        cmboCountry.Items.Add("Marshall Islands")
        cmboCountry.Items.Add("Martinique")
        cmboCountry.Items.Add("Mauritania")
        cmboCountry.Items.Add("Mauritius")
        cmboCountry.Items.Add("Mayotte")
        cmboCountry.Items.Add("Mexico")
        cmboCountry.Items.Add("Micronesia - Federated States of")
        cmboCountry.Items.Add("Moldova - Republic of")
        cmboCountry.Items.Add("Monaco")
        cmboCountry.Items.Add("Mongolia")
        cmboCountry.Items.Add("Montserrat")
        cmboCountry.Items.Add("Morocco")
        cmboCountry.Items.Add("Mozambique")
        cmboCountry.Items.Add("Myanmar")
        cmboCountry.Items.Add("Namibia")
        cmboCountry.Items.Add("Nauru")
        cmboCountry.Items.Add("Nepal")
        cmboCountry.Items.Add("Netherlands")
        cmboCountry.Items.Add("Netherlands Antilles")
        cmboCountry.Items.Add("New Caledonia")
        cmboCountry.Items.Add("New Zealand")
        cmboCountry.Items.Add("Nicaragua")
        cmboCountry.Items.Add("Niger")
        cmboCountry.Items.Add("Nigeria")
        cmboCountry.Items.Add("Niue")
        cmboCountry.Items.Add("Norfolk Island")
        cmboCountry.Items.Add("Northern Mariana Islands")
        cmboCountry.Items.Add("Norway")
        cmboCountry.Items.Add("Oman")
        cmboCountry.Items.Add("Pakistan")
        cmboCountry.Items.Add("Palau")
        cmboCountry.Items.Add("Panama")
        cmboCountry.Items.Add("Papua New Guinea")
        cmboCountry.Items.Add("Paraguay")
        cmboCountry.Items.Add("Peru")
        cmboCountry.Items.Add("Philippines")
        cmboCountry.Items.Add("Pitcairn")
        cmboCountry.Items.Add("Poland")
        cmboCountry.Items.Add("Portugal")
        cmboCountry.Items.Add("Puerto Rico")
        cmboCountry.Items.Add("Qatar")
        cmboCountry.Items.Add("Reunion")
        cmboCountry.Items.Add("Romania")
        cmboCountry.Items.Add("Russian Federation")
        cmboCountry.Items.Add("Rwanda")
        cmboCountry.Items.Add("Saint Kitts and Nevis")
        cmboCountry.Items.Add("Saint Lucia")
        cmboCountry.Items.Add("Saint Vincent and the Grenadines")
        cmboCountry.Items.Add("Samoa")
        cmboCountry.Items.Add("San Marino")
        cmboCountry.Items.Add("Sao Tome and Principe")
        cmboCountry.Items.Add("Saudi Arabia")
        cmboCountry.Items.Add("Senegal")
        cmboCountry.Items.Add("Seychelles")
        cmboCountry.Items.Add("Sierra Leone")
        cmboCountry.Items.Add("Singapore")
        cmboCountry.Items.Add("Slovakia (Slovak Republic)")
        cmboCountry.Items.Add("Slovenia")
        cmboCountry.Items.Add("Solomon Islands")
        cmboCountry.Items.Add("Somalia")
        cmboCountry.Items.Add("South Africa")
        cmboCountry.Items.Add("Spain")
        cmboCountry.Items.Add("Sri Lanka")
        cmboCountry.Items.Add("St. Helena")
        cmboCountry.Items.Add("St. Pierre and Miquelon")
        cmboCountry.Items.Add("Sudan")
        cmboCountry.Items.Add("Suriname")
        cmboCountry.Items.Add("Svalbard and Jan Mayen Islands")
        cmboCountry.Items.Add("Swaziland")
        cmboCountry.Items.Add("Sweden")
        cmboCountry.Items.Add("Switzerland")
        cmboCountry.Items.Add("Taiwan")
        cmboCountry.Items.Add("Tajikistan")
        cmboCountry.Items.Add("Tanzania - United Republic of")
        cmboCountry.Items.Add("Thailand")
        cmboCountry.Items.Add("Togo")
        cmboCountry.Items.Add("Tokelau")
        cmboCountry.Items.Add("Tonga")
        cmboCountry.Items.Add("Trinidad and Tobago")
        cmboCountry.Items.Add("Tunisia")
        cmboCountry.Items.Add("Turkey")
        cmboCountry.Items.Add("Turkmenistan")
        cmboCountry.Items.Add("Turks and Caicos Islands")
        cmboCountry.Items.Add("Tuvalu")
        cmboCountry.Items.Add("Uganda")
        cmboCountry.Items.Add("Ukraine")
        cmboCountry.Items.Add("United Arab Emirates")
        cmboCountry.Items.Add("United Kingdom")
        cmboCountry.Items.Add("United States")
        cmboCountry.Items.Add("United States Minor Outlying Islands")
        cmboCountry.Items.Add("Uruguay")
        cmboCountry.Items.Add("Uzbekistan")
        cmboCountry.Items.Add("Vanuatu")
        cmboCountry.Items.Add("Vatican City State (Holy See)")
        cmboCountry.Items.Add("Venezuela")
        cmboCountry.Items.Add("Viet Nam")
        cmboCountry.Items.Add("Virgin Islands (British)")
        cmboCountry.Items.Add("Virgin Islands (U.S.)")
        cmboCountry.Items.Add("Wallis And Futuna Islands")
        cmboCountry.Items.Add("Western Sahara")
        cmboCountry.Items.Add("Yemen")
        cmboCountry.Items.Add("Yugoslavia")
        cmboCountry.Items.Add("Zaire")
        cmboCountry.Items.Add("Zambia")
        cmboCountry.Items.Add("Zimbabwe")

    End Sub

    ''' <summary>
    ''' Requires a name, subject and email, asks for confirmation, then sends the ticket and hides
    ''' the window.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            ' All three fields must be non-empty. A blank in any one of them shows the message and
            ' leaves the window open with the entered text.
            If txtName.Text.Length = 0 Or txtSubject.Text.Length = 0 Or txtEmail.Text.Length = 0 Then
                ' An OK-only box makes AskForConfirmation return False. The result is ignored here
                ' because nothing follows in this branch.
                AskForConfirmation(TextString("lblCreateTicket", "Create Ticket", "", "", ""), TextString("lblCreateTicketNoName", "You must enter a name, email address and subject.", "", "", ""), False)
            Else
                If AskForConfirmation(TextString("lblCreateTicket", "Create Ticket", "", "", ""), TextString("lblCreateTicketSubmit", "Submit this ticket?", "", "", ""), True) = True Then
                    ' SendTicket catches and logs its own errors, so the lines after it still run
                    ' even if sending failed.
                    SendTicket()
                    ' SendTicket reads ThisChattingVisitor only when CurrentChat is True, so
                    ' clearing the earlier-chat visitor after the send does not affect the ticket.
                    If Not CurrentChat Then ThisChattingVisitor = Nothing
                    Me.Hide()
                End If
            End If

        Catch ex As Exception
            SystemError("TicketWindow.btnSave", "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows a message box and returns True only for a Yes or Cancel result. With ShowYesNo False
    ''' it shows a single OK button, so it returns False. Any exception also returns False.
    ''' </summary>
    Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowYesNo As Boolean = True) As Boolean
        Try
            Dim Result As MessageBoxResult
            Dim ButtonStyle As MessageBoxButton
            Dim ButtonIcon As MessageBoxImage
            Dim blnPopup As Boolean = False
            Dim AnswerRequired As MessageBoxResult

            If ShowYesNo = False Then
                ButtonIcon = MessageBoxImage.Information
                ButtonStyle = MessageBoxButton.OK
                AnswerRequired = MessageBoxResult.OK
            Else
                ButtonIcon = MessageBoxImage.Question
                ButtonStyle = MessageBoxButton.YesNo
                AnswerRequired = MessageBoxResult.Yes
            End If

            ' The fifth argument is the default result, which makes OK or Yes the button that
            ' Enter presses.
            Result = MessageBox.Show(Message, Heading, ButtonStyle, ButtonIcon, AnswerRequired)
            If Result = MessageBoxResult.Cancel Or Result = MessageBoxResult.Yes Then blnPopup = True

            Return blnPopup

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new ticket on ThisPreviousChat from the form, writes the edited contact fields and
    ''' notes back into the same object, and passes it to WhosOn.SendTicket.
    ''' </summary>
    Private Sub SendTicket()
        Try
            ' A fresh ticket object replaces any ticket left on ThisPreviousChat, so no values
            ' from an earlier send carry over.
            ThisPreviousChat.Ticket = New clsPreviousChatTicket
            With ThisPreviousChat.Ticket
                .Important = blnImportant
                If cmboCategory.SelectedItem IsNot Nothing Then
                    Dim SelectedItem = TryCast(cmboCategory.SelectedItem, ComboBoxItem)
                    If SelectedItem IsNot Nothing Then
                        ' The Tag holds the number parsed by FillCategoriesCombo, so "12" becomes
                        ' 12. A Tag that is not numeric throws, and the outer handler logs it
                        ' without sending.
                        .CategoryNumber = CInt(SelectedItem.Tag.ToString)
                        .Category = SelectedItem.Content.ToString
                    End If
                End If
                .Topic = txtTopic.Text
                .Subject = txtSubject.Text
                ' These three values exist only on a live visitor. The visitor that Fill builds
                ' for an earlier chat has just a name and site, so they are left unset for earlier
                ' chats.
                If CurrentChat = True Then
                    If ThisChattingVisitor.IPAddress.Length > 0 Then .VisitorIP = ThisChattingVisitor.IPAddress
                    If ThisChattingVisitor.VisitorUsername.Length > 0 Then .VisitorUsername = ThisChattingVisitor.VisitorUsername
                    ' The visit number is copied only when the chat has a visitor object and its
                    ' number is above zero.
                    If ThisChattingVisitor.Chat.Visitor IsNot Nothing AndAlso ThisChattingVisitor.Chat.Visitor.VisitNumber > 0 Then .VisitorVisitNumber = ThisChattingVisitor.Chat.Visitor.VisitNumber
                End If
                ' Taken from the combo's text, so the ticket gets whatever department is currently
                ' shown.
                .Dept = cmboDept.Text
            End With

            ' The edited name goes into ContactName, while VisitorName keeps the value that Fill
            ' loaded.
            With ThisPreviousChat
                .ContactCompany = txtCompany.Text
                .ContactName = txtName.Text
                .ContactCountry = cmboCountry.Text
                .ContactEmail = txtEmail.Text
                .ContactTelephone = txtTelephone.Text
                .Chat.Notes = txtNotes.Text
            End With

            ' The whole ThisPreviousChat, carrying the new Ticket and the edited contact fields,
            ' is what the server object receives.
            WhosOn.SendTicket(ThisPreviousChat)
            Me.Hide()

        Catch ex As Exception
            SystemError("TicketWindow.SendTicket", "")
        End Try
    End Sub

    ''' <summary>
    ''' Besides hiding, this clears both chat references. The caller must set WhosOn and one of
    ''' ThisChattingVisitor or ThisPreviousChat again before the next Fill.
    ''' </summary>
    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Turns the BrowserPopout setting and FollowBrowserPopout off and refreshes
            ' SelectedChatView when one exists. Any exception in this handler is swallowed without
            ' logging.
            My.Settings.BrowserPopout = False
            FollowBrowserPopout = False
            If SelectedChatView IsNot Nothing Then SelectedChatView.Refresh()
            ThisChattingVisitor = Nothing
            ThisPreviousChat = Nothing
            Me.Hide()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Toggles between maximised and normal. Any other state, such as minimised, goes to maximised.
    ''' </summary>
    Private Sub btnWindowMaximize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
    End Sub

    Private Sub btnWindowMinimize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    ''' <summary>
    ''' A left double-click toggles maximised and normal. A single left press starts a drag, and
    ''' DragMove is only called while the left button is down.
    ''' </summary>
    Private Sub WindowTitle_MouseDown(sender As Object, e As MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                If Me.WindowState = Windows.WindowState.Maximized Then
                    Me.WindowState = Windows.WindowState.Normal
                Else
                    Me.WindowState = Windows.WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same logic as WindowTitle_MouseDown, for the title-bar element.
    ''' </summary>
    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                If Me.WindowState = Windows.WindowState.Maximized Then
                    Me.WindowState = Windows.WindowState.Normal
                Else
                    Me.WindowState = Windows.WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only hides the window. ThisPreviousChat and a live ThisChattingVisitor stay set, unlike the
    ''' title-bar close button; a stand-in visitor made by Fill for an earlier chat is cleared.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If Not CurrentChat Then ThisChattingVisitor = Nothing
        Me.Hide()
    End Sub

End Class
