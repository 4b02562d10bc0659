' Keeps the client's colour theme in brush fields, which one of the Set…Theme methods fills for
' the chosen style before SetThemeResources publishes them into Application.Current.Resources
' under fixed keys. Publishing goes through the Resource property, which swaps in a colour from
' the theme's custom XML setting when that text is non-empty. Most brush getters read the
' published resource back and so see those overrides, while a few return fields directly.
' SetThemeResources must run after a theme is chosen, because it also reloads the chat font and
' rebuilds the name colour list that ColorForUsername and ColorForNumber index into. The status
' colour functions combine these brushes with chat, visitor and operator state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WhosOnClientCore

''' <summary>
''' Each instance keeps its own brush fields, theme choice and override text. Publishing writes to
''' the one application-wide resource dictionary, so the last instance to call SetThemeResources
''' decides what every resource-backed getter returns.
''' </summary>
Public Class clsTheme
    ''' <summary>
    ''' Members take the values 0 to 5 in declaration order. A SelectedTheme that was never assigned
    ''' therefore reads as Light. PSL holds the same value as QUAROVIO, so a Select Case arm written
    ''' for either name matches both.
    ''' </summary>
    Enum ThemeStyle
        Light
        Dark
        Blue
        QUAROVIO
        Purple
        Green
        ' The name OptionsControl (another version) gives the QUAROVIO theme.
        PSL = QUAROVIO
    End Enum

    ''' <summary>
    ''' The public brushes are shared by every theme. Of these, only RedBrush is replaced by a theme
    ''' method (Dark and QUAROVIO), and later themes that don't assign it keep that replacement.
    ''' </summary>
    Public PurpleBrush As New SolidColorBrush(Colors.Purple)
    Public RedBrush As New SolidColorBrush(Color.FromArgb(255, 233, 0, 27))
    ''' <summary>
    ''' GreenBrush is published as the online status colour. It is also the source that
    ''' SetThemeResources darkens into DarkGreenBrush, so DarkGreenBrush's initial value further
    ''' down is replaced on every publish.
    ''' </summary>
    Public GreenBrush As New SolidColorBrush(Color.FromArgb(255, 125, 188, 0))

    Public YellowBrush As New SolidColorBrush(Color.FromArgb(255, 249, 206, 21))
    Public BlackBrush As New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
    Public BlueBrush As New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Public GrayBrush As New SolidColorBrush(Colors.Gray)
    ''' <summary>
    ''' RatingBrush is published as ThemeChatRating, which RatingTextBlock reads back through
    ''' ChatRating. The two sentiment brushes below start with these named colours but are
    ''' overwritten by every theme method.
    ''' </summary>
    Public RatingBrush As New SolidColorBrush(Colors.Goldenrod)
    Public SentimentNegativeBrush As New SolidColorBrush(Colors.IndianRed)
    Public SentimentPositiveBrush As New SolidColorBrush(Colors.LightGoldenrodYellow)

    Public DarkYellowBrush As New SolidColorBrush(Color.FromArgb(255, 255, 204, 0))
    Public LightYellowBrush As New SolidColorBrush(Color.FromArgb(255, 255, 223, 102))
    Public DarkGreenBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 125, 188, 0))

    ''' <summary>
    ''' The private brushes from here on start with Light-like values and then hold whatever the
    ''' last theme method assigned. A theme method that leaves one unassigned keeps the previous
    ''' theme's brush. For example, RoundButtonTextBrush stays white when Blue is followed by Dark.
    ''' </summary>
    Private SeparatorBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 192, 220, 230))
    Private SeparatorBrushLight As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 237, 239, 244))
    Private SeparatorBrushGrey As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 225, 225, 225))

    ''' <summary>
    ''' TitleBackgroundBrush is public, so other code can read the title colour directly. Reading
    ''' the field skips any custom override that the ThemeTitleBackground resource carries.
    ''' </summary>
    Public TitleBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Private TitleButtonHoverBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 56, 64, 112))

    ''' <summary>
    ''' The toolbar brushes feed the ThemeToolbar… keys. The two Lighter brushes are published as
    ''' ThemeToolbarChatBackground and ThemeToolbarChatHover, and Purple and Green never reassign
    ''' them.
    ''' </summary>
    Private ToolbarTextBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
    Private ToolbarBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
    Private ToolbarHoverBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
    Private ToolbarSelectedBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Private ToolbarLighterBackGroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 245, 250, 252))
    Private ToolbarLighterHoverBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
    Private ToolbarSelectedBorderBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))

    ''' <summary>
    ''' TextBrush is published under both TextColor and ThemeTextColor. TextLighterBrush is also
    ''' published under two keys and backs TextColorLighter, which several status functions return
    ''' as their neutral colour.
    ''' </summary>
    Private TextBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
    Private TextGrayBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
    Private TextLighterBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
    Private TextKeywordBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 143, 162, 133))
    Private TextTranslatedBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 181, 206, 168))
    Private TextSelectedBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
    Private TextColorInitials As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

    ''' <summary>
    ''' The chat header and chat text brushes are published as ThemeOperatorChatHeaderBackground and
    ''' ThemeChatText. Some themes point ChatTextBrush at the same object as TextBrush or
    ''' TextLighterBrush instead of a new brush.
    ''' </summary>
    Private OperatorChatHeaderBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
    Private ChatTextBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))

    ''' <summary>
    ''' ChatTabBorderBrush is published under four keys: ChatListBorder, ThemeChatTabBorder and both
    ''' combo box border keys. Changing it here therefore changes all four.
    ''' </summary>
    Private ChatTabTextBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
    Private ChatTabSelectedBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
    Private ChatTabHoverBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 146, 149, 203))
    Private ChatTabBorderBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

    ''' <summary>
    ''' The chat tool button brushes are set only by Dark, QUAROVIO, Light and Blue. Purple and
    ''' Green keep whatever the previous theme assigned.
    ''' </summary>
    Private ChatToolButtonHoverBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 220, 225, 226))
    Private ChatToolButtonBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
    Private ChatToolButtonBorderBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 177, 214, 240))
    Private ChatBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 238, 241, 245))
    Private ChatLineOperatorBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 221, 222, 239))
    Private ChatLineVisitorBackgroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
    Private ChatLineWhisperedBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 248, 241, 248))
    Private ChatSurveyBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 245, 245, 245))

    ''' <summary>
    ''' The message bar brush is not assigned by QUAROVIO or Blue. Those themes show the previous
    ''' theme's message bar colour.
    ''' </summary>
    Private MessageBarBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 209, 212, 219))

    Private ListViewBackgroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
    ''' <summary>
    ''' An alpha of 128 makes the waiting highlight about half transparent, so the list background
    ''' shows through. Dark, QUAROVIO, Light and Blue assign the same value again, and Purple and
    ''' Green leave it alone.
    ''' </summary>
    Private ListViewWaitingBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
    Private ListViewHighlightBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
    Private ListViewSelectedBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 229, 230, 243))
    Private ListViewTextHoverBrush As SolidColorBrush = New SolidColorBrush(Colors.White)

    ''' <summary>
    ''' The list item brushes feed the ThemeListItem… keys. The list view brushes above feed both
    ''' the ThemeListView… keys and the shorter List… keys.
    ''' </summary>
    Private ListItemBackgroundBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
    Private ListItemHoverBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
    Private ListItemBorderBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

    Private ListItemSelectedBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    Private ListItemTextHoverBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
    Private ListItemTextBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

    ''' <summary>
    ''' SideViewBackgroundBrush and the two non-ReadOnly notification brushes are reassigned by
    ''' every theme method. Each theme points NotificationChatBackgroundBrush at its title
    ''' background object.
    ''' </summary>
    Private SideViewBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 248, 249, 251))
    Private NotificationChatBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
    ''' <summary>
    ''' The ReadOnly brushes are fixed for the life of the instance, and no theme changes them.
    ''' NotificationMissedChatBackground and NotificationBackground return them directly, without
    ''' going through the resource dictionary.
    ''' </summary>
    Private ReadOnly NotificationMissedChatBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 51, 0, 102))
    Private NotificationMonitorBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 221, 222, 239))
    Private ReadOnly NotificationBackgroundBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))

    ''' <summary>
    ''' These are the 30 and 60 notification colours. SetThemeResources publishes them for the
    ''' NotChatting30 and NotChatting60 border keys, so those borders look the same in every theme
    ''' unless an override applies.
    ''' </summary>
    Private ReadOnly NotificationChatBackground30Brush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 87, 166, 74))
    Private ReadOnly NotificationChatBackground60Brush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 140, 47, 47))
    ''' <summary>
    ''' Field initializers run in declaration order, so NotificationChatBackground60Brush on the
    ''' line above already exists when it is lightened here. If this line moved above it,
    ''' LighterColorOf would receive Nothing and throw during construction.
    ''' </summary>
    Private ReadOnly MissedChatBackgroundBrush As SolidColorBrush = LighterColorOf(NotificationChatBackground60Brush)


    ''' <summary>
    ''' The round button brushes are all assigned per theme except RoundButtonTextBrush, which only
    ''' SetBlueTheme changes. Its white then stays for every later theme.
    ''' </summary>
    Private RoundButtonBorderBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
    Private RoundButtonTextBrush As SolidColorBrush = New SolidColorBrush(Colors.WhiteSmoke)
    Private RoundButtonFillBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
    Private RoundButtonHoverBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 105, 108, 185))
    Private RoundButtonPressedBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 225, 225, 225))
    Private RoundButtonHoverTextBrush As SolidColorBrush = New SolidColorBrush(Colors.White)

    ''' <summary>
    ''' The button brushes feed ThemeButtonFill, ThemeButtonHover, ThemeButtonText and
    ''' ThemeButtonTextHover. Every theme method assigns all four.
    ''' </summary>
    Private ButtonFillBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
    Private ButtonTextBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
    Private ButtonHoverBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
    Private ButtonTextHoverBrush As SolidColorBrush = New SolidColorBrush(Colors.White)

    ''' <summary>
    ''' The theme methods never reassign these public brushes. SetThemeResources publishes
    ''' WhiteBrush as ThemeTextColorWhite and LighterTextBrush as ThemeTextColorWhiteSmoke.
    ''' </summary>
    Public TransparentBrush As SolidColorBrush = New SolidColorBrush(Colors.Transparent)
    Public WhiteSmokeBrush As SolidColorBrush = New SolidColorBrush(Colors.WhiteSmoke)
    Public WhiteBrush As SolidColorBrush = New SolidColorBrush(Colors.White)
    Public LighterTextBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 197, 197, 199))

    ''' <summary>
    ''' TextFontFamily does not depend on the ChatFont setting. Only the chat font fields further
    ''' down follow the user's settings.
    ''' </summary>
    Public TextFontFamily As FontFamily = New FontFamily("Segoe UI")
    ''' <summary>
    ''' This starting size applies until SetChatFont reads the setting. SetChatFont then forces the
    ''' value into the range 1 to 100.
    ''' </summary>
    Public ChatFontSize As Integer = 13

    ''' <summary>
    ''' ChatFontWeight keeps its default until SetChatFont maps the setting's name to a FontWeights
    ''' value.
    ''' </summary>
    Public ChatFontWeight As FontWeight
    ''' <summary>
    ''' This player matches ChatSoundType 0. Assigning ChatSoundType replaces it or sets it to
    ''' Nothing.
    ''' </summary>
    Public ChatSound As System.Media.SoundPlayer = New System.Media.SoundPlayer(My.Resources.Windows_Notify_Messaging)
    ''' <summary>
    ''' NameColors is Nothing until SetThemeResources first runs. Each run builds a fresh list of 57
    ''' colour names and stores its size in NameColorsCount, which ColorForNumber uses to wrap
    ''' numbers.
    ''' </summary>
    Public NameColors As List(Of String)
    Public NameColorsCount As Integer

    ''' <summary>
    ''' This holds the override text for the current theme. While it is empty, Resource stores the
    ''' theme's own brushes unchanged. Purple and Green set it empty, and the other theme methods
    ''' load it from their own setting.
    ''' </summary>
    Private CustomThemeXML As String = ""

    ''' <summary>
    ''' SetChatFont keeps the name and family in step, and ChatFontFamily hands out the family
    ''' object.
    ''' </summary>
    Private CurrentChatFontName As String = "Segoe UI"
    Private CurrentChatFontFamiliy As FontFamily = New FontFamily(CurrentChatFontName)

    ''' <summary>
    ''' The value is published as the Transparent resource. SetThemeResources sets it back to False
    ''' for every theme except Purple.
    ''' </summary>
    Private intChatSound As Integer
    Private blnTransparent As Boolean = False
    ''' <summary>
    ''' 1.0 is fully opaque. Only SetPurpleTheme sets it below 1.0.
    ''' </summary>
    Private dblOpacity As Double = 1.0
    ''' <summary>
    ''' Each theme method writes this first. SetThemeResources, CornerRadius, CornerRadiusThickness,
    ''' HighlightForeground and ChattingVisitorBorderNotChatting read it to vary their results by
    ''' theme.
    ''' </summary>
    Public SelectedTheme As ThemeStyle

    Public Property ChatSoundType As Integer
        Get
            ChatSoundType = intChatSound
        End Get
        Set(value As Integer)
            ' Values 0 and 1 use built-in resources, and 3 plays the file path stored in the
            ' CustomSound setting. Any other value, including 2, leaves ChatSound as Nothing, so a
            ' caller must check it before playing.
            Try
                ' The value is stored before the player is built. If construction throws, the
                ' empty Catch leaves ChatSoundType reporting the new value while ChatSound still
                ' holds the previous player.
                intChatSound = value
                Select Case intChatSound
                    Case 0
                        ChatSound = New System.Media.SoundPlayer(My.Resources.Windows_Notify_Messaging)
                    Case 1
                        ChatSound = New System.Media.SoundPlayer(My.Resources.chatreq)
                    Case 3
                        ChatSound = New System.Media.SoundPlayer(My.Settings.CustomSound)
                    Case Else
                        ChatSound = Nothing
                End Select
            Catch
            End Try
        End Set
    End Property


    ReadOnly Property SymbolFontFamily As FontFamily
        Get
            ' The FontAwesome entry is read from application resources on every call. A missing
            ' key gives Nothing.
            SymbolFontFamily = CType(Application.Current.Resources("FontAwesome"), FontFamily)
        End Get
    End Property

    ReadOnly Property SymbolFontFamilyLight As FontFamily
        Get
            SymbolFontFamilyLight = CType(Application.Current.Resources("FontAwesomeLight"), FontFamily)
        End Get
    End Property

    ReadOnly Property ChatFontFamily As FontFamily
        Get
            ' This returns the family set by the last successful SetChatFont, which is Segoe UI
            ' before that method runs.
            ChatFontFamily = CurrentChatFontFamiliy
        End Get
    End Property


    Default ReadOnly Property RatingText(SurveyValue As String) As String
        Get
            ' This default property, reached as theme(value), counts only the number before the
            ' first comma. "4,Excellent" gives four copies of the star character and "12" gives
            ' twelve. ",4", "0", negative numbers, non-numeric text and Nothing all give an empty
            ' string; the last two get there through the Catch.
            Try
                ' The hex text F005 is parsed to the code point 61445 and turned into that single
                ' character.
                Dim StarSymbol As String = ChrW(Convert.ToInt32("f005", 16))
                Dim StarValue As Integer = 0
                Dim CommaIndex As Integer = SurveyValue.IndexOf(",")
                If CommaIndex <> -1 Then
                    ' Mid is 1-based. A comma in the first position leaves StarValue at 0.
                    ' Otherwise Mid takes exactly the CommaIndex characters before the comma; for
                    ' "4,Excellent", CommaIndex is 1 and the result is "4".
                    If Mid(SurveyValue, 1, 1) <> "," Then
                        ' The string to Integer conversion here is implicit. Text that isn't
                        ' numeric throws and ends in the Catch with an empty result.
                        StarValue = Mid(SurveyValue, 1, CommaIndex)
                    End If
                Else
                    StarValue = SurveyValue
                End If

                If StarValue > 0 Then
                    ' StrDup repeats the star character StarValue times, so a value of 3 yields a
                    ' three-character string.
                    Return StrDup(StarValue, StarSymbol)
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get

    End Property

    ''' <summary>
    ''' A simple Icon TextBlock of the Rating, using symbols from the FontAwesome character map.
    ''' </summary>
    ReadOnly Property RatingTextBlock(SurveyValue As String) As TextBlock
        Get
            Try
                ' The colour comes from the published ThemeChatRating resource through ChatRating.
                ' The size comes from MyTheme.ChatFontSize rather than this instance's field. A
                ' top margin of 2 lowers the stars slightly. Any failure yields an empty TextBlock
                ' instead of an exception.
                Return New TextBlock With {.Foreground = ChatRating, .FontFamily = SymbolFontFamily, .FontWeight = FontWeights.Bold, .FontSize = MyTheme.ChatFontSize, .Text = RatingText(SurveyValue), .Margin = New Thickness(0, 2, 0, 0)}
            Catch
                Return New TextBlock
            End Try
        End Get
    End Property


    ReadOnly Property SentimentIcon(Score As Integer) As String
        Get
            ' The ranges are inclusive. 50 to 59 is neutral and 60 to 100 is positive. Everything
            ' else, including negative scores and anything above 100, falls to the frown.
            Select Case Score
                Case 50 To 59
                    Return "Regular_Meh"
                Case 60 To 100
                    Return "Regular_Smile"
                Case Else
                    Return "Regular_Frown"
            End Select
        End Get
    End Property
    ReadOnly Property MoodIcon(Score As Integer) As String
        Get
            ' The bands are the same as in SentimentIcon: 59 gives the question mark, 60 the
            ' thumbs up, and 101 the thumbs down.
            Select Case Score
                Case 50 To 59
                    Return "Regular_Question"
                Case 60 To 100
                    Return "Regular_ThumbsUp"
                Case Else
                    Return "Regular_ThumbsDown"
            End Select
        End Get
    End Property


    Sub SetChatFont()
        ' SetChatFont is called at the end of every SetThemeResources. Any exception, such as a
        ' Nothing font name, skips the rest but keeps what was already assigned. In that case
        ' ChatFontSize can change while the family and weight stay as before.
        Try
            CurrentChatFontName = My.Settings.ChatFont
            ChatFontSize = My.Settings.ChatFontSize

            ' An empty font name falls back to Segoe UI. A size of 0 or below becomes 13, and a
            ' size above 100 becomes 96. So 100 stays 100, but 101 drops to 96.
            If CurrentChatFontName.Length = 0 Then CurrentChatFontName = "Segoe UI"
            If ChatFontSize <= 0 Then ChatFontSize = 13
            If ChatFontSize > 100 Then ChatFontSize = 96


            ' A new FontFamily object is made on each call, and ChatFontFamily returns this
            ' object.
            CurrentChatFontFamiliy = New FontFamily(CurrentChatFontName)

            ' Names outside this list fall to Medium, so Medium is both an explicit choice and the
            ' fallback.
            Select Case My.Settings.ChatFontWeight
                Case "Normal"
                    ChatFontWeight = FontWeights.Normal
                Case "Bold"
                    ChatFontWeight = FontWeights.Bold
                Case "ExtraBold"
                    ChatFontWeight = FontWeights.ExtraBold
                Case "Light"
                    ChatFontWeight = FontWeights.Light
                Case "ExtraLight"
                    ChatFontWeight = FontWeights.ExtraLight
                Case "Heavy"
                    ChatFontWeight = FontWeights.Heavy
                Case "Medium"
                    ChatFontWeight = FontWeights.Medium
                Case "DemiBold"
                    ChatFontWeight = FontWeights.DemiBold
                Case "SemiBold"
                    ChatFontWeight = FontWeights.SemiBold
                Case Else
                    ChatFontWeight = FontWeights.Medium
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Blue returns 0 here, but CornerRadiusThickness gives it 3. Themes other than Dark, QUAROVIO
    ''' and Blue use 2 in both.
    ''' </summary>
    ReadOnly Property CornerRadius As Integer
        Get
            Select Case SelectedTheme
                Case ThemeStyle.QUAROVIO, ThemeStyle.Dark
                    Return 3
                Case ThemeStyle.Blue
                    Return 0
                Case Else
                    Return 2
            End Select
        End Get
    End Property

    ReadOnly Property Opacity As Double
        Get
            ' Opacity returns the value that SetThemeResources last settled, which is 1.0 for
            ' every theme but Purple. The same value is published as the Opacity resource.
            Opacity = dblOpacity
        End Get
    End Property

    ReadOnly Property AllowTransparency As Boolean
        Get
            ' AllowTransparency is True only after SetPurpleTheme, because SetThemeResources
            ' resets it for every other theme.
            AllowTransparency = blnTransparent
        End Get
    End Property

    Public ReadOnly Property CornerRadiusThickness As Thickness
        Get
            ' The result is published as ThemeCornerRadius at the end of SetThemeResources. It is
            ' a uniform Thickness of 3 or 2 on all four sides.
            Select Case SelectedTheme
                Case ThemeStyle.QUAROVIO, ThemeStyle.Dark, ThemeStyle.Blue
                    Return New Thickness(3)
                Case Else
                    Return New Thickness(2)
            End Select
        End Get
    End Property

    Public Sub SetDarkTheme()
        ' On Error Resume Next lets every later line run even if one assignment fails, so
        ' SetThemeResources at the end is still reached. A failed line leaves that brush as the
        ' previous theme had it.
        On Error Resume Next

        SelectedTheme = ThemeStyle.Dark
        ' The override text is loaded before anything is published, so Resource can apply colours
        ' from the CustomThemeDark setting during SetThemeResources.
        CustomThemeXML = My.Settings.CustomThemeDark

        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 34, 34, 38))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))
        SeparatorBrushLight = New SolidColorBrush(Color.FromArgb(255, 48, 48, 53))

        ' The title colours are the same as in SetLightTheme, so only the bars below the title
        ' differ between Dark and Light.
        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 56, 64, 112))
        TitleBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))

        ToolbarTextBrush = New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 34, 34, 38))
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 75, 77, 148))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 59, 61, 106))
        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 164, 164, 166))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 203, 202, 204))
        TextTranslatedBrush = New SolidColorBrush(Color.FromArgb(255, 181, 206, 168))
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 147, 170, 130))
        ' TextSelectedBrush is assigned again further down with White. The later assignment is the
        ' one that gets published.
        TextSelectedBrush = New SolidColorBrush(Colors.WhiteSmoke)

        OperatorChatHeaderBrush = New SolidColorBrush(Color.FromArgb(255, 30, 30, 30))
        ChatTextBrush = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))

        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))
        ChatTabHoverBrush = New SolidColorBrush(Color.FromArgb(255, 112, 115, 171))
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 41))

        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 105, 108, 185))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        ChatBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 43, 43, 48))
        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 42, 42, 46))
        ChatLineOperatorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 60, 61, 99))
        ChatLineVisitorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 84, 54, 54))
        MessageBarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 53, 53, 58))

        ListViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 43, 43, 48))
        ListViewTextHoverBrush = New SolidColorBrush(Colors.White)

        ListItemBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 41))

        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 59, 61, 106))
        ListItemTextHoverBrush = New SolidColorBrush(Colors.White)
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 203, 202, 204))

        ' RoundButtonTextBrush is not assigned in this method. It keeps the previous theme's
        ' value, or WhiteSmoke if no theme has set it.
        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 81, 83, 154))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 38))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 75, 77, 148))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        TextSelectedBrush = New SolidColorBrush(Colors.White)
        TextColorInitials = New SolidColorBrush(Colors.White)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 38))
        ' RedBrush is public and is published for the waiting border and the busy status.
        ' ChattingVisitorStatusColor also returns it directly. This brighter red stays after a
        ' later switch to Light, Blue, Purple or Green, because those methods don't reset it.
        RedBrush = New SolidColorBrush(Color.FromArgb(255, 241, 60, 52))
        ' These two lines copy references to the brushes set above, so the fields share objects.
        ' They must stay after the TitleBackgroundBrush and ToolbarSelectedBrush assignments.
        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush
        SentimentPositiveBrush = New SolidColorBrush(Color.FromArgb(255, 100, 105, 91))
        SentimentNegativeBrush = New SolidColorBrush(Color.FromArgb(255, 148, 108, 108))

        ' Publishing comes last so that every brush above is final before resources and overrides
        ' are applied.
        SetThemeResources()
    End Sub

    ''' <summary>
    ''' The name OptionsControl uses for SetQUAROVIOTheme.
    ''' </summary>
    Public Sub SetPSLTheme()
        SetQUAROVIOTheme()
    End Sub

    ''' <summary>
    ''' Same pattern as SetDarkTheme, with overrides taken from the CustomThemeQuarovio setting.
    ''' </summary>
    Public Sub SetQUAROVIOTheme()
        ' As in SetDarkTheme, a failing line is skipped and publishing still happens at the end.
        On Error Resume Next

        SelectedTheme = ThemeStyle.QUAROVIO

        ' Overrides for this theme come from the CustomThemeQuarovio setting.
        ' MessageBarBackgroundBrush and RoundButtonTextBrush are never assigned here and keep the
        ' previous theme's values.
        CustomThemeXML = My.Settings.CustomThemeQuarovio
        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 34, 34, 38))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))
        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 113, 112, 110))

        TitleBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 103, 105, 107))

        ToolbarTextBrush = New SolidColorBrush(Color.FromArgb(255, 219, 220, 235))
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 28, 31, 34))
        ' The amber accent is repeated for the toolbar, chat tab, list, round button and button
        ' hovers, so changing the accent means editing each of those lines.
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 129, 0))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 44, 49, 54))
        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 64, 64, 69))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 164, 164, 166))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 240, 240, 240))
        TextTranslatedBrush = New SolidColorBrush(Colors.Magenta)
        TextSelectedBrush = New SolidColorBrush(Colors.WhiteSmoke)
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 210, 155, 102))

        OperatorChatHeaderBrush = New SolidColorBrush(Color.FromArgb(255, 43, 57, 66))
        ChatTextBrush = New SolidColorBrush(Colors.White)

        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 237, 182, 107))
        ChatTabHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 129, 0))
        ' This value is replaced further down by a lightened ChatBackgroundBrush, so it is never
        ' published.
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 255, 169, 21))

        ChatBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 28, 38, 44))


        ' The chat tool button values are the same as Dark's.
        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 105, 108, 185))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))

        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 103, 109, 116))
        ChatLineOperatorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 133, 53, 1))
        ChatLineVisitorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 44, 49, 54))
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 73, 73, 73))


        ListViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 53, 67, 75))
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))

        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 133, 109, 67))
        ListViewTextHoverBrush = New SolidColorBrush(Colors.White)

        ListItemBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 44, 49, 54))
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 37, 37, 41))
        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 133, 109, 67))
        ListItemTextHoverBrush = New SolidColorBrush(Colors.White)
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 240, 240, 240))

        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 228, 146, 34))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 237, 182, 107))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 70, 70, 70))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 28, 31, 34))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 129, 0))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        TextSelectedBrush = New SolidColorBrush(Colors.White)
        ' Initials are black in this theme. Dark and Blue use white, and Light, Purple and Green
        ' use the WhiteSmokeBrush field.
        TextColorInitials = New SolidColorBrush(Colors.Black)

        SeparatorBrushLight = New SolidColorBrush(Color.FromArgb(255, 73, 91, 101))

        ' This line must stay after the ChatBackgroundBrush assignment. LighterColorOf reads the
        ' brush as it is at that moment, and running earlier would lighten the previous theme's
        ' chat background.
        ChatTabBorderBrush = LighterColorOf(ChatBackgroundBrush)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 53, 69, 78))
        RedBrush = New SolidColorBrush(Color.FromArgb(255, 241, 60, 52))
        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush
        SentimentPositiveBrush = New SolidColorBrush(Color.FromArgb(255, 147, 175, 147))
        SentimentNegativeBrush = New SolidColorBrush(Color.FromArgb(255, 148, 108, 108))

        SetThemeResources()
    End Sub

    Public Sub SetLightTheme()
        ' Light restores values close to the field initial values, but not identical: for example,
        ' ToolbarTextBrush becomes pure white here.
        On Error Resume Next
        SelectedTheme = ThemeStyle.Light

        CustomThemeXML = My.Settings.CustomThemeLight

        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 228, 232, 237))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))
        SeparatorBrushLight = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 56, 64, 112))
        TitleBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))

        ToolbarTextBrush = New SolidColorBrush(Colors.White)
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 250, 252))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 159, 164, 254))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 130, 130, 144))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 81, 142, 180))
        ' TextColorInitials shares the public WhiteSmokeBrush object rather than getting a new
        ' brush.
        TextColorInitials = WhiteSmokeBrush
        TextTranslatedBrush = New SolidColorBrush(Color.FromArgb(255, 0, 102, 178))
        TextSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

        OperatorChatHeaderBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
        ' ChatTextBrush refers to the same object as TextLighterBrush, so chat text and lighter
        ' text always match in this theme.
        ChatTextBrush = TextLighterBrush

        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        ChatTabHoverBrush = New SolidColorBrush(Color.FromArgb(255, 146, 149, 203))
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 220, 225, 226))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 177, 214, 240))

        ChatBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 238, 241, 245))

        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 243, 245, 248))
        ChatLineOperatorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 221, 222, 239))
        ChatLineVisitorBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 248, 249, 251))
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 235, 219, 235))

        ' RoundButtonTextBrush and RedBrush are left as they are. After Blue or Dark, the round
        ' button text stays white and the red stays the brighter one.
        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 85, 88, 175))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 225, 225, 225))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 41, 56, 79))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 76, 81, 156))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 209, 212, 219))
        MessageBarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 209, 212, 219))
        ListViewBackgroundBrush = New SolidColorBrush(Colors.White)
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))

        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 229, 230, 243))
        ' ListViewTextHoverBrush shares the public WhiteSmokeBrush object.
        ListViewTextHoverBrush = WhiteSmokeBrush

        ListItemBackgroundBrush = New SolidColorBrush(Colors.White)
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 119, 121, 191))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 63, 72, 127))
        ListItemTextHoverBrush = New SolidColorBrush(Colors.White)
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush
        SentimentPositiveBrush = New SolidColorBrush(Color.FromArgb(255, 85, 107, 47))
        SentimentNegativeBrush = New SolidColorBrush(Color.FromArgb(255, 148, 108, 108))

        SetThemeResources()
    End Sub

    Public Sub SetBlueTheme()
        ' Overrides for this theme come from the CustomThemeBlue setting.
        ' MessageBarBackgroundBrush is not assigned here, so the message bar keeps the previous
        ' theme's colour.
        On Error Resume Next
        SelectedTheme = ThemeStyle.Blue

        CustomThemeXML = My.Settings.CustomThemeBlue

        SeparatorBrush = New SolidColorBrush(Color.FromArgb(255, 212, 212, 212))
        SeparatorBrushGrey = New SolidColorBrush(Color.FromArgb(255, 165, 172, 181))
        ' FromHex parses #AARRGGBB text through BrushConverter and returns Nothing if parsing
        ' fails. The other lines build the same kind of colour with FromArgb.
        SeparatorBrushLight = FromHex("#FFF0F1F3")

        TitleButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))
        ' NotificationChatBackgroundBrush later takes this same object, and so does
        ' OperatorChatHeaderBrush through a second FromHex call with the same text.
        TitleBackgroundBrush = FromHex("#FF6AA9DC")

        ToolbarTextBrush = New SolidColorBrush(Colors.White)
        ToolbarBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 16, 110, 190))
        ToolbarHoverBrush = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))
        ToolbarSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 0, 103, 176))
        ToolbarLighterBackGroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 250, 252))
        ToolbarLighterHoverBrush = New SolidColorBrush(Color.FromArgb(255, 205, 230, 247))
        ToolbarSelectedBorderBrush = New SolidColorBrush(Color.FromArgb(255, 166, 209, 245))

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 92, 92, 109))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextTranslatedBrush = New SolidColorBrush(Colors.Magenta)
        TextSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextKeywordBrush = New SolidColorBrush(Color.FromArgb(255, 81, 142, 180))

        OperatorChatHeaderBrush = FromHex("#FF6AA9DC")
        ' Chat text shares TextBrush here, whereas Light shares TextLighterBrush.
        ChatTextBrush = TextBrush

        ChatTabTextBrush = New SolidColorBrush(Color.FromArgb(255, 78, 89, 107))
        ChatTabSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 74, 125, 177))
        ChatTabHoverBrush = FromHex("#FFA7C4E2")
        ChatTabBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        ChatToolButtonHoverBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 0, 103, 176))
        ChatToolButtonBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 0, 114, 198))
        ChatToolButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 0, 114, 198))

        ChatBackgroundBrush = New SolidColorBrush(Colors.White)

        ChatSurveyBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 245, 245))
        ChatLineOperatorBackgroundBrush = FromHex("#FFB7E3F3")
        ChatLineVisitorBackgroundBrush = FromHex("#FFEBEDEE")
        ChatLineWhisperedBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 248, 241, 248))

        ListViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 249, 249, 249))
        ListViewWaitingBackgroundBrush = New SolidColorBrush(Color.FromArgb(128, 233, 0, 27))
        ListViewHighlightBrush = New SolidColorBrush(Color.FromArgb(255, 230, 242, 250))

        ListViewSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 184, 211, 236))
        ListViewTextHoverBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))

        ListItemBackgroundBrush = New SolidColorBrush(Colors.White)
        ListItemHoverBrush = New SolidColorBrush(Color.FromArgb(255, 230, 242, 250))
        ListItemBorderBrush = New SolidColorBrush(Color.FromArgb(255, 228, 231, 235))

        ListItemSelectedBrush = New SolidColorBrush(Color.FromArgb(255, 220, 242, 250))
        ListItemTextHoverBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        ListItemTextBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))

        RoundButtonBorderBrush = New SolidColorBrush(Color.FromArgb(255, 106, 169, 220))
        RoundButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 106, 169, 220))
        RoundButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 184, 211, 236))
        RoundButtonPressedBrush = New SolidColorBrush(Color.FromArgb(255, 166, 209, 245))
        RoundButtonHoverTextBrush = New SolidColorBrush(Colors.White)
        ' SetBlueTheme is the only theme method that sets RoundButtonTextBrush, so this white
        ' carries into any later theme.
        RoundButtonTextBrush = New SolidColorBrush(Colors.White)

        ButtonFillBrush = New SolidColorBrush(Color.FromArgb(255, 1, 115, 199))
        ButtonTextBrush = New SolidColorBrush(Colors.WhiteSmoke)
        ButtonHoverBrush = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))
        ButtonTextHoverBrush = New SolidColorBrush(Colors.White)

        SideViewBackgroundBrush = New SolidColorBrush(Color.FromArgb(255, 245, 245, 245))
        NotificationChatBackgroundBrush = TitleBackgroundBrush
        NotificationMonitorBackgroundBrush = ToolbarSelectedBrush
        SentimentPositiveBrush = New SolidColorBrush(Color.FromArgb(255, 85, 107, 47))
        SentimentNegativeBrush = New SolidColorBrush(Color.FromArgb(255, 148, 108, 108))
        TextColorInitials = New SolidColorBrush(Colors.White)

        SetThemeResources()
    End Sub

    Public Sub SetPurpleTheme()
        On Error Resume Next
        SelectedTheme = ThemeStyle.Purple
        ' Clearing the override text means Resource publishes this theme's brushes unchanged.
        CustomThemeXML = ""
        ' This is the only theme that turns transparency on. SetThemeResources skips its reset for
        ' Purple, so True and 0.9 reach the Transparent and Opacity resources.
        blnTransparent = True
        dblOpacity = 0.9

        ' Seven local shades drive nearly every brush below, and several fields end up sharing one
        ' object. For example, SeparatorBrush, SeparatorBrushGrey, ChatTabBorderBrush,
        ' ChatLineOperatorBackgroundBrush, ListItemHoverBrush and ListItemBorderBrush all hold
        ' PurpleWhisper.
        Dim PurpleDark As New SolidColorBrush(Color.FromArgb(255, 128, 57, 123))
        Dim PurpleMedium As New SolidColorBrush(Color.FromArgb(255, 108, 47, 104))
        Dim PurpleLight As New SolidColorBrush(Color.FromArgb(255, 158, 84, 153))
        Dim PurpleVeryLight As New SolidColorBrush(Color.FromArgb(255, 224, 191, 222))
        Dim PurpleWhisper As New SolidColorBrush(Color.FromArgb(255, 234, 212, 233))
        Dim PurplePastelLight As New SolidColorBrush(Color.FromArgb(255, 244, 233, 244))
        Dim PurplePastelDark As New SolidColorBrush(Color.FromArgb(255, 247, 240, 247))

        ' This local WhiteBrush hides the public field of the same name inside this method. The
        ' field is not changed, and SetThemeResources still publishes the field as
        ' ThemeTextColorWhite.
        Dim WhiteBrush As New SolidColorBrush(Colors.White)
        Dim BlackBrush As New SolidColorBrush(Colors.Black)

        SeparatorBrush = PurpleWhisper
        SeparatorBrushGrey = PurpleWhisper
        SeparatorBrushLight = PurplePastelLight
        TitleButtonHoverBrush = PurpleMedium
        TitleBackgroundBrush = PurpleLight
        ToolbarTextBrush = WhiteBrush
        ToolbarBackgroundBrush = PurpleDark
        ToolbarHoverBrush = PurpleLight
        ToolbarSelectedBrush = PurpleMedium
        ' The two Lighter toolbar brushes, the chat tool button brushes,
        ' ListViewWaitingBackgroundBrush and RoundButtonTextBrush are not assigned, so they keep
        ' the previous theme's values.
        ToolbarSelectedBorderBrush = PurpleVeryLight

        TextBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 130, 130, 144))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextKeywordBrush = PurpleLight
        TextColorInitials = WhiteSmokeBrush
        TextTranslatedBrush = New SolidColorBrush(Color.FromArgb(255, 0, 102, 178))
        ' TextSelectedBrush, ChatTextBrush, ChatTabTextBrush and both list item text brushes all
        ' point at this one TextLighterBrush object.
        TextSelectedBrush = TextLighterBrush
        OperatorChatHeaderBrush = PurpleVeryLight
        ChatTextBrush = TextLighterBrush
        ChatTabTextBrush = TextLighterBrush
        ChatTabSelectedBrush = PurpleMedium
        ChatTabHoverBrush = PurpleLight
        ChatTabBorderBrush = PurpleWhisper
        ChatBackgroundBrush = PurplePastelDark
        ChatSurveyBackgroundBrush = PurplePastelLight
        ChatLineOperatorBackgroundBrush = PurpleWhisper
        ChatLineVisitorBackgroundBrush = WhiteBrush
        ChatLineWhisperedBackgroundBrush = PurplePastelLight

        RoundButtonBorderBrush = PurpleDark
        RoundButtonFillBrush = PurpleDark
        RoundButtonHoverBrush = PurpleLight
        RoundButtonPressedBrush = PurpleMedium
        RoundButtonHoverTextBrush = WhiteBrush

        ButtonFillBrush = PurpleDark
        ButtonTextBrush = WhiteBrush
        ButtonHoverBrush = PurpleLight
        ButtonTextHoverBrush = WhiteBrush

        SideViewBackgroundBrush = PurplePastelLight
        MessageBarBackgroundBrush = PurpleVeryLight
        ListViewBackgroundBrush = WhiteBrush
        ListViewHighlightBrush = PurpleDark

        ListViewSelectedBrush = PurpleVeryLight
        ListViewTextHoverBrush = WhiteBrush
        ListItemBackgroundBrush = WhiteBrush
        ListItemHoverBrush = PurpleWhisper
        ListItemBorderBrush = PurpleWhisper
        ListItemSelectedBrush = PurpleVeryLight
        ListItemTextHoverBrush = TextLighterBrush
        ListItemTextBrush = TextLighterBrush
        NotificationChatBackgroundBrush = PurpleLight
        NotificationMonitorBackgroundBrush = PurpleMedium
        SentimentPositiveBrush = New SolidColorBrush(Color.FromArgb(255, 85, 107, 47))
        SentimentNegativeBrush = New SolidColorBrush(Color.FromArgb(255, 148, 108, 108))
        SetThemeResources()
    End Sub

    ''' <summary>
    ''' Same layout as SetPurpleTheme with green colours. Transparency and opacity are not set here;
    ''' SetThemeResources makes the window opaque again.
    ''' </summary>
    Public Sub SetGreenTheme()
        On Error Resume Next
        SelectedTheme = ThemeStyle.Green
        ' Empty override text means no custom colours apply to this theme.
        CustomThemeXML = ""

        Dim GreenDark As New SolidColorBrush(Color.FromArgb(255, 33, 115, 70))
        Dim GreenMedium As New SolidColorBrush(Color.FromArgb(255, 14, 92, 47))
        Dim GreenLight As New SolidColorBrush(Color.FromArgb(255, 63, 129, 89))
        Dim GreenVeryLight As New SolidColorBrush(Color.FromArgb(255, 191, 227, 207))
        Dim GreenWhisper As New SolidColorBrush(Color.FromArgb(255, 223, 241, 231))
        Dim GreenPastelLight As New SolidColorBrush(Color.FromArgb(255, 240, 245, 224))
        Dim GreenPastelDark As New SolidColorBrush(Color.FromArgb(255, 241, 241, 241))
        ' The local WhiteBrush hides the public field here, as it does in SetPurpleTheme.
        Dim WhiteBrush As New SolidColorBrush(Colors.White)
        Dim BlackBrush As New SolidColorBrush(Colors.Black)
        SeparatorBrush = GreenWhisper
        SeparatorBrushGrey = GreenWhisper
        SeparatorBrushLight = GreenPastelLight
        TitleButtonHoverBrush = GreenMedium
        TitleBackgroundBrush = GreenLight
        ToolbarTextBrush = WhiteBrush
        ToolbarBackgroundBrush = GreenDark
        ToolbarHoverBrush = GreenLight
        ToolbarSelectedBrush = GreenMedium
        ' As in SetPurpleTheme, the Lighter toolbar, chat tool button, waiting and round button
        ' text brushes carry over from the previous theme.
        ToolbarSelectedBorderBrush = GreenVeryLight
        TextBrush = New SolidColorBrush(Color.FromArgb(255, 22, 35, 58))
        TextGrayBrush = New SolidColorBrush(Color.FromArgb(255, 130, 130, 144))
        TextLighterBrush = New SolidColorBrush(Color.FromArgb(255, 82, 92, 109))
        TextKeywordBrush = GreenLight
        TextColorInitials = WhiteSmokeBrush
        TextTranslatedBrush = New SolidColorBrush(Color.FromArgb(255, 0, 102, 178))
        TextSelectedBrush = TextLighterBrush
        OperatorChatHeaderBrush = GreenVeryLight
        ChatTextBrush = TextLighterBrush
        ChatTabTextBrush = TextLighterBrush
        ChatTabSelectedBrush = GreenMedium
        ChatTabHoverBrush = GreenLight
        ChatTabBorderBrush = GreenWhisper
        ChatBackgroundBrush = GreenPastelDark
        ChatSurveyBackgroundBrush = GreenPastelLight
        ChatLineOperatorBackgroundBrush = GreenWhisper
        ChatLineVisitorBackgroundBrush = WhiteBrush
        ChatLineWhisperedBackgroundBrush = GreenPastelLight
        RoundButtonBorderBrush = GreenDark
        RoundButtonFillBrush = GreenDark
        RoundButtonHoverBrush = GreenLight
        RoundButtonPressedBrush = GreenMedium
        RoundButtonHoverTextBrush = WhiteBrush
        ButtonFillBrush = GreenDark
        ButtonTextBrush = WhiteBrush
        ButtonHoverBrush = GreenLight
        ButtonTextHoverBrush = WhiteBrush
        SideViewBackgroundBrush = GreenPastelLight
        MessageBarBackgroundBrush = GreenVeryLight
        ListViewBackgroundBrush = WhiteBrush
        ListViewHighlightBrush = GreenDark
        ListViewSelectedBrush = GreenVeryLight
        ListViewTextHoverBrush = WhiteBrush
        ListItemBackgroundBrush = WhiteBrush
        ListItemHoverBrush = GreenWhisper
        ListItemBorderBrush = GreenWhisper
        ListItemSelectedBrush = GreenVeryLight
        ListItemTextHoverBrush = TextLighterBrush
        ListItemTextBrush = TextLighterBrush
        NotificationChatBackgroundBrush = GreenLight
        NotificationMonitorBackgroundBrush = GreenMedium
        SentimentPositiveBrush = New SolidColorBrush(Color.FromArgb(255, 85, 107, 47))
        SentimentNegativeBrush = New SolidColorBrush(Color.FromArgb(255, 148, 108, 108))
        SetThemeResources()
    End Sub

    Public Sub SetThemeResources()
        ' Every theme method ends by calling this method. Calling it without a theme method first
        ' publishes the fields' initial values with SelectedTheme as Light. For any theme but
        ' Purple, this reset undoes a previous Purple selection.
        If SelectedTheme <> ThemeStyle.Purple Then
            blnTransparent = False
            dblOpacity = 1.0
        End If
        ' These four values go straight into the dictionary and bypass Resource, so custom
        ' overrides can't change them. MainWindowBackground stores a Color value, not a brush, so
        ' Resource("MainWindowBackground") would fail its cast and return Nothing.
        Application.Current.Resources("MainWindowBackground") = ChatBackgroundBrush.Color
        Application.Current.Resources("Opacity") = dblOpacity
        Application.Current.Resources("Transparent") = blnTransparent
        ' This publishes ChatFontSize as it stands now. SetChatFont near the end of this method
        ' may change the field, and that new size reaches this resource only on the next call.
        Application.Current.Resources("ThemeChatFontSize") = ChatFontSize

        ' Each Resource assignment passes through CustomThemeColor when the current theme has
        ' override text. The key written here is the x:Key the override text must use.
        Resource("TextColor") = TextBrush
        Resource("TextColorLighter") = TextLighterBrush
        Resource("TextColorGray") = TextGrayBrush
        Resource("ListSelectedColor") = ListViewSelectedBrush
        Resource("ListTextSelectedColor") = TextSelectedBrush
        Resource("ListTextHoverColor") = ListViewTextHoverBrush
        Resource("ListHoverColor") = ListViewHighlightBrush
        Resource("ChatListBackground") = ListViewBackgroundBrush
        ' ChatTabBorderBrush is published here and again under ThemeChatTabBorder and both combo
        ' box border keys. Changing all four through overrides needs one entry per key.
        Resource("ChatListBorder") = ChatTabBorderBrush

        Resource("ThemeTitleBackground") = TitleBackgroundBrush

        Resource("ThemeTitleButtonHover") = TitleButtonHoverBrush
        Resource("ThemeTextColor") = TextBrush
        Resource("ThemeTextColorSelected") = TextSelectedBrush
        Resource("ThemeTextColorLighter") = TextLighterBrush
        Resource("ThemeTextColorGray") = TextGrayBrush
        ' These are the public WhiteBrush and LighterTextBrush fields, which no theme changes.
        Resource("ThemeTextColorWhite") = WhiteBrush
        Resource("ThemeTextColorWhiteSmoke") = LighterTextBrush
        Resource("ThemeTextColorTranslated") = TextTranslatedBrush
        Resource("ThemeTextColorInitials") = TextColorInitials
        Resource("ThemeTextColorKeyword") = TextKeywordBrush
        Resource("ThemeToolbarText") = ToolbarTextBrush
        Resource("ThemeToolbarBackGround") = ToolbarBackgroundBrush
        Resource("ThemeToolbarSelected") = ToolbarSelectedBrush
        Resource("ThemeToolbarSelectedBorder") = ToolbarSelectedBorderBrush
        Resource("ThemeToolbarHover") = ToolbarHoverBrush
        Resource("ThemeToolbarChatBackground") = ToolbarLighterBackGroundBrush
        Resource("ThemeToolbarChatHover") = ToolbarLighterHoverBrush
        Resource("ThemeSideViewBackground") = SideViewBackgroundBrush

        Resource("ThemeListViewBackground") = ListViewBackgroundBrush

        Resource("ThemeListViewSeparator") = SeparatorBrushGrey
        Resource("ThemeChatViewSeparator") = SeparatorBrush
        Resource("ThemeListViewHighlight") = ListViewHighlightBrush
        Resource("ThemeListViewSelected") = ListViewSelectedBrush
        Resource("ThemeListViewTextHover") = ListViewTextHoverBrush
        Resource("ThemeListViewWaiting") = ListViewWaitingBackgroundBrush
        ' This fixed blue applies to every theme and is not held in any field.
        Resource("ThemeSideToolbarHover") = New SolidColorBrush(Color.FromArgb(255, 42, 138, 212))

        ' The not-chatting border uses NotificationChatBackgroundBrush, which every theme method
        ' points at its title background. The 30 and 60 keys get the ReadOnly notification
        ' colours, which are the same for all themes.
        Resource("ThemeChattingVisitorBorderNotChatting") = NotificationChatBackground
        Resource("ThemeChattingVisitorBorderClosed") = GrayBrush
        Resource("ThemeChattingVisitorBorderNotChatting30") = NotificationChat30Background
        Resource("ThemeChattingVisitorBorderNotChatting60") = NotificationChat60Background

        ' The chatting border reuses the toolbar background, so it follows each theme's toolbar
        ' colour.
        Resource("ThemeChattingVisitorBorderChatting") = ToolbarBackgroundBrush
        Resource("ThemeChattingVisitorBorderWaiting") = RedBrush
        ' Typing uses the public BlueBrush, which themes don't change.
        Resource("ThemeChattingVisitorBorderTyping") = BlueBrush

        Resource("ThemeChatRating") = RatingBrush

        ' The status colours come from public fields. Only RedBrush varies, and only after Dark or
        ' QUAROVIO has run.
        Resource("ThemeMyStatusOnline") = GreenBrush
        Resource("ThemeMyStatusBusy") = RedBrush
        Resource("ThemeMyStatusBeRightBack") = YellowBrush
        Resource("ThemeMyStatusAway") = GrayBrush

        Resource("ThemeChatTabSelected") = ChatTabSelectedBrush
        Resource("ThemeChatTabHover") = ChatTabHoverBrush
        Resource("ThemeChatTabText") = ChatTabTextBrush
        Resource("ThemeChatTabBorder") = ChatTabBorderBrush

        Resource("ThemeChatLineBackgroundOperator") = ChatLineOperatorBackgroundBrush
        Resource("ThemeChatLineBackgroundVisitor") = ChatLineVisitorBackgroundBrush
        Resource("ThemeChatLineBackgroundWhispered") = ChatLineWhisperedBackgroundBrush
        Resource("ThemeChatBackground") = ChatBackgroundBrush
        Resource("ThemeChatToolButtonBackground") = ChatToolButtonBackgroundBrush
        Resource("ThemeChatToolButtonHover") = ChatToolButtonHoverBackgroundBrush
        Resource("ThemeChatToolButtonBorder") = ChatToolButtonBorderBrush

        Resource("ThemeChatSurveyBackground") = ChatSurveyBackgroundBrush
        Resource("ThemeChatText") = ChatTextBrush

        Resource("ThemeOperatorChatHeaderBackground") = OperatorChatHeaderBrush

        Resource("ThemeMessageBarBackground") = MessageBarBackgroundBrush
        Resource("ThemeSeparatorLight") = SeparatorBrushLight

        Resource("ThemeRoundButtonBorder") = RoundButtonBorderBrush
        Resource("ThemeRoundButtonFill") = RoundButtonFillBrush
        Resource("ThemeRoundButtonText") = RoundButtonTextBrush
        Resource("ThemeRoundButtonHover") = RoundButtonHoverBrush
        Resource("ThemeRoundButtonHoverText") = RoundButtonHoverTextBrush
        Resource("ThemeRoundButtonPressed") = RoundButtonPressedBrush

        Resource("ThemeListItemBackground") = ListItemBackgroundBrush
        Resource("ThemeListItemHover") = ListItemHoverBrush
        Resource("ThemeListItemBorder") = ListItemBorderBrush
        Resource("ThemeListItemSelected") = ListItemSelectedBrush
        Resource("ThemeListItemTextHover") = ListItemTextHoverBrush
        Resource("ThemeListItemText") = ListItemTextBrush
        Resource("ThemeButtonFill") = ButtonFillBrush
        Resource("ThemeButtonHover") = ButtonHoverBrush
        Resource("ThemeButtonText") = ButtonTextBrush
        Resource("ThemeButtonTextHover") = ButtonTextHoverBrush

        ' The missed-chat colour is the ReadOnly lightened brush computed at construction, so it
        ' is the same in every theme unless an override applies.
        Resource("ThemeMissedChatBackground") = MissedChatBackgroundBrush

        Resource("ThemeNewsColor") = DarkYellowBrush
        Resource("ThemeNewsColorHover") = LightYellowBrush

        Resource("ThemeSentimentPositive") = SentimentPositiveBrush
        Resource("ThemeSentimentNegative") = SentimentNegativeBrush

        Resource("ComboBoxNormalBorderBrush") = ChatTabBorderBrush
        Resource("ComboBoxNormalBackgroundBrush") = ListViewBackgroundBrush
        Resource("ComboBoxDisabledForegroundBrush") = TextGrayBrush
        Resource("ComboBoxDisabledBackgroundBrush") = ListViewBackgroundBrush
        Resource("ComboBoxDisabledBorderBrush") = ChatTabBorderBrush

        ' This value is written directly as a Thickness, bypassing Resource and its overrides.
        Application.Current.Resources("ThemeCornerRadius") = CornerRadiusThickness

        ' SetChatFont runs after the brushes, so font settings are reread on every theme change.
        ' DarkGreenBrush is then rebuilt from GreenBrush through ControlPaint.Dark.
        SetChatFont()
        DarkGreenBrush = DarkerColorOf(GreenBrush)

        ' A new list is built on each call, with 57 names in a fixed order. That order is what
        ' maps a number to a colour, so inserting or reordering names changes the colour of every
        ' user name.
        NameColors = New List(Of String)
        With NameColors
            .Add("BurlyWood")
            .Add("Brown")
            .Add("CadetBlue")

            .Add("Chocolate")
            .Add("Coral")
            .Add("CornFlowerBlue")

            .Add("Crimson")
            .Add("DarkCyan")
            .Add("DarkGoldenRod")

            .Add("DarkKhaki")
            .Add("DarkMagenta")
            .Add("DarkOliveGreen")

            .Add("DarkOrange")
            .Add("DarkSalmon")
            .Add("DarkSeaGreen")

            .Add("DarkSlateBlue")
            .Add("DarkSlateGray")
            .Add("DarkTurquoise")

            .Add("DeepPink")
            .Add("DeepSkyBlue")
            .Add("DodgerBlue")

            .Add("Firebrick")
            .Add("ForestGreen")
            .Add("GoldenRod")

            .Add("HotPink")
            .Add("IndianRed")
            .Add("Indigo")

            .Add("LightCoral")
            .Add("LightSalmon")
            .Add("LightSeaGreen")

            .Add("LightSkyBlue")
            .Add("LightSlateGray")
            .Add("LightSteelBlue")

            .Add("LimeGreen")
            .Add("MediumAquamarine")
            .Add("MediumOrchid")

            .Add("MediumPurple")
            .Add("MediumSeaGreen")
            .Add("MediumSlateBlue")

            .Add("MediumVioletRed")
            .Add("Olive")
            .Add("OliveDrab")

            .Add("OrangeRed")
            .Add("Orchid")
            .Add("PaleVioletRed")

            .Add("Peru")
            .Add("Plum")
            .Add("RoyalBlue")

            .Add("RosyBrown")
            .Add("Salmon")
            .Add("SeaGreen")

            .Add("Sienna")
            .Add("SlateBlue")
            .Add("SlateGray")

            .Add("SteelBlue")
            .Add("Teal")
            .Add("Tomato")
        End With

        ' With this list, NameColorsCount is 57, and ColorForNumber wraps numbers against it.
        NameColorsCount = NameColors.Count
    End Sub

    Public Property Resource(ByVal ResourceName As String) As SolidColorBrush
        Get
            ' A missing key gives Nothing. A value of another type, such as the Color stored under
            ' MainWindowBackground, fails the cast and also returns Nothing.
            Try
                Resource = CType(Application.Current.Resources(ResourceName), SolidColorBrush)
            Catch
                Resource = Nothing
            End Try
        End Get
        Set(value As SolidColorBrush)
            Try
                ' Overrides apply only while CustomThemeXML is non-empty. Errors, such as having
                ' no current Application, are swallowed and leave the resource as it was.
                If CustomThemeXML.Length > 0 Then
                    value = CustomThemeColor(ResourceName, value)
                End If

                Application.Current.Resources(ResourceName) = value
            Catch
            End Try
        End Set
    End Property

    Private Function CustomThemeColor(ResourceName As String, ByVal DefaultColor As SolidColorBrush) As SolidColorBrush
        ' This scans the stored text rather than parsing XML. The search string includes the
        ' closing quote after the key, so a search for ThemeButtonText does not match the entry
        ' for ThemeButtonTextHover.
        Try
            'Get the customtheme XML for this resource name
            Dim XMLItem As String = "<SolidColorBrush x:Key=""" & ResourceName & """"

            Dim ResourceFoundIndex As Integer = CustomThemeXML.IndexOf(XMLItem)
            Dim ColorIndex As Integer
            Dim ColorValue As String

            If ResourceFoundIndex <> -1 Then
                ' The search for Color= starts at the found key, so the first Color= after that
                ' point supplies the value.
                ColorIndex = CustomThemeXML.IndexOf("Color=", ResourceFoundIndex)
                If ColorIndex > 0 Then
                    ' Mid is 1-based while IndexOf is 0-based. With Color= found at index i,
                    ' position i+8 is the first character after the opening quote, and 9
                    ' characters are taken. For Color="#FF112233" this gives #FF112233, so values
                    ' must be written in the nine-character #AARRGGBB form.
                    ColorValue = Mid(CustomThemeXML, ColorIndex + 8, 9)
                    If ColorValue.Length > 0 Then
                        Return FromHex(ColorValue)
                    End If
                End If
            End If
            ' If there is no matching key, or no Color= after it, the theme's own brush is kept.
            Return DefaultColor
        Catch
            Return DefaultColor
        End Try
    End Function

    Public ReadOnly Property ColorForNumber(Number As Integer) As SolidColorBrush
        Get
            ' NameColors is indexed from 1, so SetThemeResources must have filled the list first.
            ' Numbers above NameColorsCount have the count subtracted until they fit. With 57
            ' names, 130 becomes 73 and then 16, which is index 15, DarkSlateBlue.
            Try
                If Number = 0 Then
                    ColorForNumber = Nothing
                    ' Zero is what CalculateLRC gives for an empty or self-cancelling name.
                    ' Returning Nothing lets ColorForUsername use its fallback.
                    Exit Property
                End If

                ' Only numbers above the list size enter the loop; numbers from 1 to
                ' NameColorsCount index the list directly.
                If Number > NameColorsCount Then

                    Dim TimesTried As Integer

                    Do
                        If Number > NameColorsCount Then
                            Number = Number - NameColorsCount
                        Else
                            Number = Number + Number
                        End If
                        TimesTried = TimesTried + 1
                        ' This guard forces Number to 1 after more than ten passes through the
                        ' loop.
                        If TimesTried > 10 Then Number = 1
                    Loop Until (Number <= NameColorsCount) And Number > 0
                End If

                ' System.Drawing resolves the name, and its ARGB bytes are copied into a new WPF
                ' brush. A negative Number makes a negative index here, which throws, and the
                ' Catch returns Nothing.
                Dim ForColor As System.Drawing.Color = System.Drawing.Color.FromName(NameColors(Number - 1))
                ColorForNumber = New SolidColorBrush(Color.FromArgb(ForColor.A, ForColor.R, ForColor.G, ForColor.B))
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ColorForUsername(UserName As String) As SolidColorBrush
        Get
            ' A name hashes to 0 to 255 through CalculateLRC and then maps to a fixed colour, so
            ' the same name always gets the same colour while the list is unchanged. A hash of 0,
            ' an empty name or Nothing all end with the ChatTabHover resource.
            Try
                Dim ThisNumber As Integer
                Dim ThisColor As SolidColorBrush = Nothing

                If UserName.Length > 0 Then
                    ' For "Ab", 65 Xor 98 gives 35, which is index 34, MediumAquamarine. For "AA",
                    ' the hash cancels to 0, so the fallback is used.
                    ThisNumber = CalculateLRC(UserName)
                    ThisColor = ColorForNumber(ThisNumber)
                End If

                ' The fallback is read from the published ThemeChatTabHover resource, so it
                ' follows the current theme and any override.
                If ThisColor Is Nothing Then ThisColor = ChatTabHover
                Return ThisColor
            Catch
                Return ChatTabHover
            End Try
        End Get
    End Property

    Private Function CalculateLRC(toEncode As String) As Integer
        'Returns a single byte - the LRC of the toEncode string
        Try
            Dim sToEncode() As Byte = System.Text.Encoding.ASCII.GetBytes(toEncode)
            Dim result As Byte = 0
            For i As Integer = 0 To sToEncode.Length - 1
                result = result Xor CByte(sToEncode(i))
            Next
            Return result
        Catch
            Return 0
        End Try
    End Function
    Private Function FromHex(Hex As String) As SolidColorBrush

        Dim SelectedColour As SolidColorBrush

        ' BrushConverter accepts #AARRGGBB, #RRGGBB and named colours. Text it can't parse returns
        ' Nothing, and callers store that as the brush.
        Try
            SelectedColour = New SolidColorBrush
            SelectedColour = CType(New BrushConverter().ConvertFrom(Hex), SolidColorBrush)
            FromHex = SelectedColour
        Catch
            Return Nothing
        End Try

    End Function

    ReadOnly Property TextFont As FontFamily
        Get
            ' TextFont returns the fixed Segoe UI family, not the chat font from settings.
            TextFont = TextFontFamily
        End Get
    End Property

    Public ReadOnly Property TextColorLighter As SolidColorBrush
        Get
            ' The getters from here on read the published resource, so they reflect any custom
            ' override. They return Nothing if the key is missing or holds another type.
            TextColorLighter = Resource("ThemeTextColorLighter")
        End Get
    End Property

    Public ReadOnly Property TextColorGray As SolidColorBrush
        Get
            TextColorGray = Resource("ThemeTextColorGray")
        End Get
    End Property

    Public ReadOnly Property TextColorWhite As SolidColorBrush
        Get
            TextColorWhite = Resource("ThemeTextColorWhite")
        End Get
    End Property

    Public ReadOnly Property TextColorTranslated As SolidColorBrush
        Get
            TextColorTranslated = Resource("ThemeTextColorTranslated")
        End Get
    End Property

    Public ReadOnly Property ToolbarBackGround As SolidColorBrush
        Get
            ToolbarBackGround = Resource("ThemeToolbarBackGround")
        End Get
    End Property

    Public ReadOnly Property SideViewBackground As SolidColorBrush
        Get
            SideViewBackground = Resource("ThemeSideViewBackground")
        End Get
    End Property
#Region "Brushes"
    Public ReadOnly Property ListViewBackground As SolidColorBrush
        Get
            ListViewBackground = Resource("ThemeListViewBackground")
        End Get
    End Property

    Public ReadOnly Property ListViewSeparator As SolidColorBrush
        Get
            ListViewSeparator = Resource("ThemeListViewSeparator")
        End Get
    End Property

    Public ReadOnly Property ChatViewSeparator As SolidColorBrush
        Get
            ChatViewSeparator = Resource("ThemeChatViewSeparator")
        End Get
    End Property

    Public ReadOnly Property SeparatorLight As SolidColorBrush
        Get
            SeparatorLight = Resource("ThemeSeparatorLight")
        End Get
    End Property

    Public ReadOnly Property ListViewSelected As SolidColorBrush
        Get
            ListViewSelected = Resource("ThemeListViewSelected")
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderNotChatting As SolidColorBrush
        Get
            ' On Dark, this returns the ChatTabSelectedBrush field directly, ignoring the
            ' published resource and any override for ThemeChattingVisitorBorderNotChatting.
            If SelectedTheme = ThemeStyle.Dark Then
                Return ChatTabSelectedBrush
            Else
                ChattingVisitorBorderNotChatting = Resource("ThemeChattingVisitorBorderNotChatting")
            End If
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderClosed As SolidColorBrush
        Get
            ChattingVisitorBorderClosed = Resource("ThemeChattingVisitorBorderClosed")
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderNotChatting30 As SolidColorBrush
        Get
            ChattingVisitorBorderNotChatting30 = Resource("ThemeChattingVisitorBorderNotChatting30")
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderNotChatting60 As SolidColorBrush
        Get
            ChattingVisitorBorderNotChatting60 = Resource("ThemeChattingVisitorBorderNotChatting60")
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderChatting As SolidColorBrush
        Get
            ChattingVisitorBorderChatting = Resource("ThemeChattingVisitorBorderChatting")
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderWaiting As SolidColorBrush
        Get
            ChattingVisitorBorderWaiting = Resource("ThemeChattingVisitorBorderWaiting")
        End Get
    End Property

    Public ReadOnly Property ChattingVisitorBorderTyping As SolidColorBrush
        Get
            ChattingVisitorBorderTyping = Resource("ThemeChattingVisitorBorderTyping")
        End Get
    End Property

    Public ReadOnly Property MyStatusOnline As SolidColorBrush
        Get
            MyStatusOnline = Resource("ThemeMyStatusOnline")
        End Get
    End Property

    Public ReadOnly Property MyStatusBusy As SolidColorBrush
        Get
            MyStatusBusy = Resource("ThemeMyStatusBusy")
        End Get
    End Property

    Public ReadOnly Property MyStatusBeRightBack As SolidColorBrush
        Get
            MyStatusBeRightBack = Resource("ThemeMyStatusBeRightBack")
        End Get
    End Property

    Public ReadOnly Property MyStatusAway As SolidColorBrush
        Get
            MyStatusAway = Resource("ThemeMyStatusAway")
        End Get
    End Property

    Public ReadOnly Property ChatTabSelected As SolidColorBrush
        Get
            ChatTabSelected = Resource("ThemeChatTabSelected")
        End Get
    End Property

    Public ReadOnly Property ChatTabHover As SolidColorBrush
        Get
            ChatTabHover = Resource("ThemeChatTabHover")
        End Get
    End Property

    Public ReadOnly Property ChatText As SolidColorBrush
        Get
            ChatText = Resource("ThemeChatText")
        End Get
    End Property

    Public ReadOnly Property ChatRating As SolidColorBrush
        Get
            ChatRating = Resource("ThemeChatRating")
        End Get
    End Property

    Public ReadOnly Property SentimentPositive As SolidColorBrush
        Get
            SentimentPositive = Resource("ThemeSentimentPositive")
        End Get
    End Property

    Public ReadOnly Property SentimentNegative As SolidColorBrush
        Get
            SentimentNegative = Resource("ThemeSentimentNegative")
        End Get
    End Property

    Public ReadOnly Property ChatTabBorder As SolidColorBrush
        Get
            ChatTabBorder = Resource("ThemeChatTabBorder")
        End Get
    End Property

    Public ReadOnly Property ChatLineBackgroundOperator As SolidColorBrush
        Get
            ChatLineBackgroundOperator = Resource("ThemeChatLineBackgroundOperator")
        End Get
    End Property

    Public ReadOnly Property ChatLineBackgroundVisitor As SolidColorBrush
        Get
            ChatLineBackgroundVisitor = Resource("ThemeChatLineBackgroundVisitor")
        End Get
    End Property


    Public ReadOnly Property ChatLineBackgroundWhispered As SolidColorBrush
        Get
            ChatLineBackgroundWhispered = Resource("ThemeChatLineBackgroundWhispered")
        End Get
    End Property

    Public ReadOnly Property ChatBackground As SolidColorBrush
        Get
            ChatBackground = Resource("ThemeChatBackground")
        End Get
    End Property


    Public ReadOnly Property ChatSurveyBackground As SolidColorBrush
        Get
            ChatSurveyBackground = Resource("ThemeChatSurveyBackground")
        End Get
    End Property

    Public ReadOnly Property MainWindowBackground As SolidColorBrush
        Get
            ' This returns the ThemeChatBackground brush, because the MainWindowBackground
            ' resource itself holds a Color rather than a brush.
            MainWindowBackground = ChatBackground
        End Get
    End Property

    Public ReadOnly Property OperatorChatHeaderBackground As SolidColorBrush
        Get
            OperatorChatHeaderBackground = Resource("ThemeOperatorChatHeaderBackground")
        End Get
    End Property

    Public ReadOnly Property NotificationChatBackground As SolidColorBrush
        Get
            ' The notification getters return fields, not resources, so custom overrides never
            ' reach them.
            NotificationChatBackground = NotificationChatBackgroundBrush
        End Get
    End Property

    Public ReadOnly Property NotificationMissedChatBackground As SolidColorBrush
        Get
            NotificationMissedChatBackground = NotificationMissedChatBackgroundBrush
        End Get
    End Property


    Public ReadOnly Property NotificationChat30Background As SolidColorBrush
        Get
            NotificationChat30Background = NotificationChatBackground30Brush
        End Get
    End Property

    Public ReadOnly Property NotificationChat60Background As SolidColorBrush
        Get
            NotificationChat60Background = NotificationChatBackground60Brush
        End Get
    End Property

    Public ReadOnly Property NotificationChatMonitorOrTransferBackground As SolidColorBrush
        Get
            NotificationChatMonitorOrTransferBackground = NotificationMonitorBackgroundBrush
        End Get
    End Property

    Public ReadOnly Property NotificationBackground As SolidColorBrush
        Get
            NotificationBackground = NotificationBackgroundBrush
        End Get
    End Property

    Public ReadOnly Property MissedChatBackground As SolidColorBrush
        Get
            MissedChatBackground = Resource("ThemeMissedChatBackground")
        End Get
    End Property

    Public ReadOnly Property ListItemBorder As SolidColorBrush
        Get
            ListItemBorder = Resource("ThemeListItemBorder")
        End Get
    End Property

    Public ReadOnly Property HighlightBackground As SolidColorBrush
        Get
            ' This fixed yellow applies to every theme and is not read from resources.
            HighlightBackground = DarkYellowBrush
        End Get
    End Property

    ''' <summary>
    ''' On Dark and QUAROVIO, highlighted text uses the dark BlackBrush field on the DarkYellowBrush
    ''' background. Other themes use the lighter text colour.
    ''' </summary>
    Public ReadOnly Property HighlightForeground As SolidColorBrush
        Get
            If SelectedTheme = ThemeStyle.Dark Or SelectedTheme = ThemeStyle.QUAROVIO Then
                HighlightForeground = BlackBrush
            Else
                HighlightForeground = TextColorLighter
            End If
        End Get
    End Property

    Public ReadOnly Property Transparent As SolidColorBrush
        Get
            Transparent = TransparentBrush
        End Get
    End Property
#End Region

    ReadOnly Property LighterColorOf(ForColor As SolidColorBrush) As SolidColorBrush
        Get
            Dim ThisColor As System.Drawing.Color

            ' The colour is converted to System.Drawing.Color so ControlPaint.Light can brighten
            ' it, then turned into a new WPF brush, leaving the input brush as is. A Nothing brush
            ' throws out of the getter, because nothing here catches the exception.
            ThisColor = System.Drawing.Color.FromArgb(ForColor.Color.A, ForColor.Color.R, ForColor.Color.G, ForColor.Color.B)
            ThisColor = System.Windows.Forms.ControlPaint.Light(ThisColor)
            LighterColorOf = New SolidColorBrush(Color.FromArgb(ThisColor.A, ThisColor.R, ThisColor.G, ThisColor.B))
        End Get
    End Property


    ReadOnly Property DarkerColorOf(ForColor As SolidColorBrush) As SolidColorBrush
        Get
            Dim ThisColor As System.Drawing.Color

            ' This is the same round trip as LighterColorOf, but through ControlPaint.Dark.
            ' SetThemeResources uses it to rebuild DarkGreenBrush.
            ThisColor = System.Drawing.Color.FromArgb(ForColor.Color.A, ForColor.Color.R, ForColor.Color.G, ForColor.Color.B)
            ThisColor = System.Windows.Forms.ControlPaint.Dark(ThisColor)
            DarkerColorOf = New SolidColorBrush(Color.FromArgb(ThisColor.A, ThisColor.R, ThisColor.G, ThisColor.B))
        End Get
    End Property

    Public Function ChattingVisitorStatusColor(ThisChattingVisitor As clsChattingVisitor) As SolidColorBrush
        ' The checks run in this order: closed chat, then whether a connection is talking to the
        ' visitor, then finished by visitor, then waiting for a reply or past the SLA limits. A
        ' Nothing visitor or any exception gives the closed border colour.
        Try
            If ThisChattingVisitor IsNot Nothing Then

                ' Chat is read without a Nothing check, so a visitor whose Chat is Nothing throws
                ' and the Catch returns the closed colour.
                If ThisChattingVisitor.Chat.IsClosed Then Return TextColorLighter

                If ThisChattingVisitor.TalkingToConnection > 0 Then
                    ' ****** The Operator is talking to this visitor / visitor profile  **************************
                    If ThisChattingVisitor.Chat.IsFinishedByVisitor Then Return ChattingVisitorBorderClosed

                    ' The waiting colour applies only when this operator is talking in or
                    ' monitoring the chat and the visitor awaits a reply. Otherwise the result is
                    ' plain lighter text.
                    If (ThisChattingVisitor.TalkingToMe = True Or ThisChattingVisitor.Chat.IsMonitoredByMe = True) AndAlso ThisChattingVisitor.Chat.IsWaitingForResponse = True Then
                        Return ChattingVisitorBorderWaiting
                    Else
                        Return TextColorLighter
                    End If
                Else
                    ' ****** The Operator is NOT talking to this visitor / visitor profile  ***********************
                    If ThisChattingVisitor.Chat.IsFinishedByVisitor Then Return ChattingVisitorBorderClosed
                    ' Without a Site, no SLA limits apply and the not-chatting colour is used.
                    If ThisChattingVisitor.Site IsNot Nothing Then
                        ' The error threshold is tested first. With a warning of 60 and an error
                        ' of 120, 90 seconds gives the 30 colour and 130 seconds gives RedBrush.
                        ' This And evaluates both sides.
                        If ThisChattingVisitor.WaitedForSeconds > ThisChattingVisitor.Site.ChatSLAError And ThisChattingVisitor.Site.ChatSLAError > 0 Then
                            ' This returns the RedBrush field directly, so an override for
                            ' ThemeChattingVisitorBorderWaiting does not affect it. The warning
                            ' branch uses the published 30 resource instead.
                            Return RedBrush
                        ElseIf ThisChattingVisitor.WaitedForSeconds > ThisChattingVisitor.Site.ChatSLAWarning And ThisChattingVisitor.Site.ChatSLAWarning > 0 Then
                            Return ChattingVisitorBorderNotChatting30
                        Else
                            Return ChattingVisitorBorderNotChatting
                        End If
                    Else
                        Return ChattingVisitorBorderNotChatting
                    End If
                End If
            Else
                Return ChattingVisitorBorderClosed
            End If
        Catch
            Return ChattingVisitorBorderClosed
        End Try

    End Function

    Public Function ChattingVisitorBorderStatusColor(ThisChattingVisitor As clsChattingVisitor) As SolidColorBrush
        ' For border colours, a closed chat comes first. For visitors no connection is talking to,
        ' the Notified flags decide. For active chats, typing outranks waiting, which outranks
        ' plain chatting. Anything unmatched, Nothing or throwing ends with the not-chatting
        ' colour.
        Try
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.Chat.IsClosed Then Return ChattingVisitorBorderClosed

                If ThisChattingVisitor.TalkingToConnection = 0 Then
                    'Me.TalkingToConnection is a flag used to see if the Operator is talking to the visitor / visitor profile.
                    If ThisChattingVisitor.Notified60 Then
                        Return ChattingVisitorBorderNotChatting60
                    ElseIf ThisChattingVisitor.Notified30 Then
                        Return ChattingVisitorBorderNotChatting30
                    End If
                Else
                    If ThisChattingVisitor.Chat IsNot Nothing Then
                        If ThisChattingVisitor.Chat.IsFinishedByVisitor Then Return ChattingVisitorBorderClosed

                        ' Typing is tested before waiting, so a visitor who is typing while
                        ' awaiting a reply shows the typing colour.
                        If ThisChattingVisitor.Chat.IsVisitorTyping Then
                            Return ChattingVisitorBorderTyping
                        ElseIf ThisChattingVisitor.Chat.IsWaitingForResponse Then
                            Return ChattingVisitorBorderWaiting
                        ElseIf ThisChattingVisitor.Chat.IsFinishedByVisitor = False Then
                            Return ChattingVisitorBorderChatting
                        End If
                    End If
                End If
                Return ChattingVisitorBorderNotChatting

            Else
                Return ChattingVisitorBorderNotChatting
            End If
        Catch
            Return ChattingVisitorBorderNotChatting
        End Try
    End Function

    Public Function OperatorStatusColor(ThisOperator As clsConnectedUser) As SolidColorBrush
        ' Each status maps to its published status brush, and Offline uses lighter text. A Nothing
        ' operator, or any status not listed, returns the GrayBrush field.
        If ThisOperator IsNot Nothing Then
            Select Case ThisOperator.Status
                Case clsServer.opStatus.Online
                    Return MyStatusOnline
                Case clsServer.opStatus.Busy
                    Return MyStatusBusy
                Case clsServer.opStatus.BRB
                    Return MyStatusBeRightBack
                Case clsServer.opStatus.Away
                    Return MyStatusAway
                Case clsServer.opStatus.Offline
                    Return TextColorLighter
            End Select
        End If
        Return GrayBrush
    End Function


End Class
