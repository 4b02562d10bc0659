Imports System.Deployment.Application
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Web
Imports System.Net.Mail
Imports System.Windows.Media.Imaging
Imports WhosOnClientCore
Imports System.Windows
Imports Markdig
Imports Markdig.Wpf
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' All fields of this module are shared process-wide and are initialized together on first use of
''' any member.
''' </summary>
Module Globals

    Public Const BuildNumber As String = "19.2.116.900"

    Public WhosOnServer As String = ""
    Public WhosOnUser As String = ""
    Public WhosOnPass As String = ""
    Public WhosOnDept As String = ""
    Public WhosOnName As String = ""
    Public WhosOnAuthString As String = "PSLHOSTED"
    Public WhosOnPort As Integer = 8011
    Public WhosOnAutoLogin As Boolean = False
    Public WhosOnChatURL As String
    Public WhosOnIs18Server As Boolean
    Public WhosOnIs19Server As Boolean
    Public WhosOnServerRevision As Integer
    Public Office365Enabled As Boolean
    Public Office365Username As String = ""
    Public Office365Password As String = ""
    Public Office365URL As String = ""
    Public Office365SaveChats As Boolean
    Public Office365SaveChatsToFolderID As String = ""
    Public Office365CCSentTrancripts As String = ""

    Public MyTheme As New clsTheme

    'Shared
    Public SelectedSite As clsSite
    Public SelectedChat As clsChattingVisitor
    Public SelectedSkill As clsSkill
    Public SelectedMissedChat As clsChatMissed
    Public SelectedOperator As clsConnectedUser
    Public SelectedUser As clsUser
    Public SelectedUserGroup As clsUserGroup
    Public SelectedWorkPeriod As clsWorkPeriod
    Public CannedResponses As clsCannedResponses
    Public Skills As colUserSkills

    Public ListViewDefaultWidth As Integer = 290
    Public CannedResponsesDefaultWidth As Double = 300
    Public DefaultTextStrings As New clsDefaultTextStrings

    'Chat auto-start on selection storage
    Public LastSelectedOperatorChat As clsChattingVisitor
    Public LastSelectedChat As clsChattingVisitor
    Public LastSelectedSite As clsSite
    Public LastActiveForAutoAway As Date
    Public LastActiveForAutoLogout As Date

    Public CannedResponsesAlwaysOpen As Boolean

    Public ShowEmoji As Boolean = True
    Public ShowOtherUsersActiveChats As Boolean = True
    Public ShowOperatorStatusGroups As Boolean = False
    Public ShowOperatorsWhenOffline As Boolean = False
    Public ShowOperatorsForTransferOnlyOnline As Boolean = False
    Public ShowAllSkillsForTransfer As Boolean = False
    Public ShowSuggestions As Boolean = True
    Public AdjustTimeByMins As Integer = 0

    Public SystemErrorLast As String = ""
    Private SystemErrorSentCount As Integer
    Private SystemErrorSentLast As Date = [Now]

    Public UpdateInstalled As Boolean

    Public PSL As String = "Example Vendor"
    Public AppName As String = "WhosOn"
    Public AppTitle As String = "WhosOn 2018"
    Public AppDomain As String = "https://www.vendor.example"
    Public AppOrderPage As String = "https://www.vendor.example/pricing.aspx"
    Public AppSupportPage As String = "https://www.vendor.example/support.aspx"
    Public AppIsWhiteLabel As Boolean = False
    Public AppIsClickOnceInstalled As Boolean = False
    Public NoMessageBox As Boolean

    ''' <summary>
    ''' Set when the module is first used, not at process start. Error reports measure uptime from
    ''' it.
    ''' </summary>
    Public StartupDate As Date = [Now]

    'Chat window container
    Public SelectedChatView As ChatUserControl
    Public CobrowseWindows As Dictionary(Of String, CobrowseWindow)
    Public FollowBrowser As FollowPageWindow
    Public FollowBrowserPopout As Boolean
    Public TicketSubmitWindow As TicketWindow

    Public ApplicationMainWindow As MainWindow
    Public RemoteSessionProgress As RemoteSessionWindow
    Public IsShuttingDown As Boolean

    'Notifications
    Public ImageViewWindowTop As Double
    Public ImageViewWindowLeft As Double
    Public ImageViewWindowWidth As Double
    Public ImageViewWindowHeight As Double

    'Update checking and logging in
    Public RecentServers As List(Of clsRecentServer)
    Public WebChartsURL As String = ""

    Public MyConnectedUser As clsConnectedMyUser

    Public NotificationsActive As Integer
    Public NotificationsMax As Integer = 8
    Public NotificationsMaxNewVisitors As Integer = 4

    'Preset string encrypt
    Public StringEncrypt As New clsEncryptor

    ''' <summary>
    ''' All six styles are read from application resources when the module is first used.
    ''' FindResource throws for a missing key, so using Globals before those resources are loaded
    ''' makes the module's initialization fail, and none of its members can then be used.
    ''' </summary>
    Public HyperLinkStyle As Style = Application.Current.FindResource("ChatHyperlink")
    Public KeywordLinkStyle As Style = Application.Current.FindResource("ChatHyperlinkKeyword")
    Public CopyTextBoxStyle As Style = Application.Current.FindResource("ThemeTextboxChatCopy")
    Public LinkButtonStyle As Style = Application.Current.FindResource("ChatTextButton")
    Public MenuSeparatorStyle As Style = Application.Current.FindResource("VerticalSeparatorStyle")
    Public StandardCheckbox As Style = Application.Current.FindResource("ThemeStandardCheckbox")

    Public ListenModeActive As Boolean
    Public IsChangingPassword As Boolean
    Public IsChangingPasswordCancelled As Boolean
    Public IsSettingProxy As Boolean

    Public ChatTextboxHeight As Integer = 40
    Public MissedChatTextboxHeight As Integer = 80

    ' Site is selected from RefreshSiteSortOrder
    Public SiteSortOrder As Integer = 0

    Public Const GemBoxSpreadsheetLic As String = "YOUR-GEMBOX-SPREADSHEET-LICENSE"
    Public Const GemBoxDocumentLic As String = "YOUR-GEMBOX-DOCUMENT-LICENSE"

    Public IsolatedStorage As New clsIsolatedStorage

    Private MarkDigPL As MarkdownPipeline

    Public Property WebView2Missing As Boolean = False
    Public Property WebView2Environment As CoreWebView2Environment = Nothing

    Public Function TextString(Key As String, DefaultValue As String, Optional ReplaceValue As String = "", Optional ReplaceValue2 As String = "", Optional ReplaceValue3 As String = "") As String

        Try
            Dim St As String

            ' A missing key gives Nothing and an empty resource is treated the same, so
            ' DefaultValue is used in both cases.
            St = Application.Current.TryFindResource(Key)

            If St Is Nothing Then St = ""
            If St.Length = 0 Then St = DefaultValue

            ' %APPNAME% is replaced before the values, so an %APPNAME% inside a passed value stays
            ' as typed. A %VALUE2% or %VALUE3% inside ReplaceValue is still replaced by the later
            ' steps, and %VALUE% never matches inside %VALUE2%.
            St = St.Replace("%APPNAME%", AppName)

            St = St.Replace("%VALUE%", ReplaceValue)
            St = St.Replace("%VALUE2%", ReplaceValue2)
            St = St.Replace("%VALUE3%", ReplaceValue3)

            If St.IndexOf("%CRLF%") <> -1 Then
                St = St.Replace("%CRLF%", vbCrLf)
            End If

            Return St

        Catch
            ' On failure the default comes back with its placeholders unreplaced.
            Return DefaultValue
        End Try

    End Function

    Public Function TextStringNoReplace(Key As String, DefaultValue As String) As String

        Try
            ' FindResource throws for a missing key, which becomes DefaultValue. No placeholders
            ' are replaced.
            Return Application.Current.FindResource(Key)
        Catch
            Return DefaultValue
        End Try

    End Function

    Public Function RemoveInvalidFileNameChars(ByVal Data As String) As String

        On Error Resume Next

        ' Only these fourteen characters are replaced, each by "_", so the length never changes:
        ' "a/b:c" gives "a_b_c".
        Data = Data.Replace(":", "_")
        Data = Data.Replace("%", "_")
        Data = Data.Replace("~", "_")
        Data = Data.Replace("&", "_")
        Data = Data.Replace("*", "_")
        Data = Data.Replace("\", "_")
        Data = Data.Replace("(", "_")
        Data = Data.Replace("+", "_")
        Data = Data.Replace("?", "_")
        Data = Data.Replace("/", "_")
        Data = Data.Replace("""", "_")
        Data = Data.Replace("<", "_")
        Data = Data.Replace(">", "_")
        Data = Data.Replace("|", "_")

        Return Data

    End Function

    Public Sub SystemError(ByVal ProcName As String, Optional ByRef ErrDesc As String = "")
        Dim St As String
        Dim ErrDescription As String
        Dim Msg As String
        Dim Result As Boolean

        If ErrDesc.Length > 0 Then
            ErrDescription = ErrDesc
        Else
            ' Without ErrDesc, the description and the stack trace below come from the VB Err
            ' object. This must therefore be called while Err still holds the error being
            ' reported.
            ErrDescription = Err.Description
        End If

        Try
            ' Truncating to 300 characters and joining lines also fixes the text used for the
            ' duplicate check below.
            If ErrDescription.Length > 300 Then ErrDescription = Mid(ErrDescription, 1, 300)
            ErrDescription = Replace(ErrDescription, vbCrLf, " ")
            St = My.Application.Info.AssemblyName & " " & ErrDescription & " FROM " & ProcName
            ' A report is raised only when the text differs from the last one or more than 10
            ' minutes have passed. An error repeating in a loop therefore shows one dialog rather
            ' than one per pass.
            If St <> SystemErrorLast Or DateDiff(DateInterval.Minute, SystemErrorSentLast, [Now]) > 10 Then
                SystemErrorLast = St
                SystemErrorSentCount += 1
                SystemErrorSentLast = [Now]

                ' The counter rises with every report that passes the check above, so at most 49
                ' dialogs appear per run. Later errors are only recorded in SystemErrorLast.
                If SystemErrorSentCount < 50 Then

                    Msg = ErrDescription

                    If Msg.Length > 170 Then
                        Msg = Mid(Msg, 1, 170) & "..."
                    End If

                    Dim MsgWindow As New MessageBoxWindow
                    With MsgWindow
                        .MessageHeader = "A System Error Has Occurred"
                        .Message = Msg & " From " & ProcName & vbCrLf & vbCrLf & "Send this error report to " & PSL & "?"
                        .Owner = Application.Current.MainWindow
                        .WindowStartupLocation = WindowStartupLocation.CenterOwner
                        .ShowDialog()
                        Result = .Accepted
                    End With

                    If Result = True Then
                        Dim EmailBody As New StringBuilder()
                        Dim Duration As String

                        ' The Days, Hours, Minutes and Seconds parts are used. An uptime of 1 day,
                        ' 2 hours and 5 minutes reads "1 Days, 2 Hours, 5 Minutes, 0 Seconds".
                        With Now - StartupDate
                            Duration = .Days.ToString() & " Days, " & .Hours.ToString() & " Hours, " & .Minutes.ToString() & " Minutes, " & .Seconds.ToString() & " Seconds"
                        End With

                        EmailBody.AppendLine(AppName & " Modern Client Version: " & GetBuild())
                        ' If MyConnectedUser is Nothing, the exception is caught below and no
                        ' report is sent.
                        EmailBody.AppendLine("User:    " & vbTab & vbTab & MyConnectedUser.MyName & " Connected To Server: " & WhosOnServer)
                        EmailBody.AppendLine("Error:   " & vbTab & vbTab & ErrDescription)
                        EmailBody.AppendLine("From:    " & vbTab & vbTab & ProcName)
                        EmailBody.AppendLine("Up Time: " & vbTab & Duration)
                        EmailBody.AppendLine("OS:      " & vbTab & vbTab & Environment.OSVersion.ToString)
                        EmailBody.AppendLine("64Bit:   " & vbTab & vbTab & Environment.Is64BitOperatingSystem)
                        EmailBody.AppendLine("Memory:  " & vbTab & Environment.WorkingSet.ToString())
                        EmailBody.AppendLine("Closing: " & vbTab & vbTab & Environment.HasShutdownStarted)
                        EmailBody.AppendLine("PageSize:" & vbTab & Environment.SystemPageSize.ToString())
                        EmailBody.AppendLine("Stack Trace:")

                        If Not Err.GetException Is Nothing Then
                            EmailBody.AppendLine(Err.GetException.StackTrace)
                        Else
                            EmailBody.AppendLine(Environment.StackTrace)
                        End If

                        Dim Email As String
                        Email = MyConnectedUser.MyEmailAddress

                        ' The report goes out from the operator's own address. A failed send gives
                        ' no further message.
                        SendEmail(Email, "error-reporting@vendor.example", AppName & " Modern Client Error Report", EmailBody.ToString())
                    End If

                End If
            End If

        Catch
            ' Any failure while showing or sending the report is swallowed, so error handling
            ' cannot raise again. SystemErrorLast then holds that failure's text, so the next
            ' identical error is not treated as a duplicate.
            SystemErrorLast = Err.Description
        End Try

    End Sub

    Public Function SendEmail(FromAddress As String, ToAddress As String, Subject As String, Message As String) As Boolean

        Try
            Using SmtpClient As New SmtpClient("mail.vendor.example")
                SmtpClient.Credentials = New System.Net.NetworkCredential("SMTP_USERNAME", "SMTP_PASSWORD")

                Dim MailMsg As New MailMessage
                MailMsg.Body = Message
                MailMsg.Subject = Subject
                MailMsg.From = New MailAddress(FromAddress)
                MailMsg.To.Add(ToAddress)

                ' Send blocks the calling thread until the server answers or fails. Any exception,
                ' including an invalid From address, makes the function return False.
                SmtpClient.Send(MailMsg)
                Return True
            End Using

        Catch
            Return False
        End Try

    End Function

    Public Function GetBuild() As String

        Try

            ' CurrentDeployment throws when the application is not network deployed, so
            ' IsNetworkDeployed is checked first. Any other install reports BuildNumber.
            If ApplicationDeployment.IsNetworkDeployed = True Then
                Return ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString
            Else
                Return BuildNumber
            End If
        Catch
            Return BuildNumber
        End Try
    End Function

    Public Function CanAutoUpdate() As Boolean

        Try

            ' Only a ClickOnce network deployment can update itself.
            If ApplicationDeployment.IsNetworkDeployed = True Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function

    Public Function ImageFromBase64String(Base64String As String) As System.Windows.Controls.Image

        Try
            ' An empty string returns Nothing quietly, while invalid Base64 goes through
            ' SystemError, which can show a dialog.
            If Base64String.Length > 0 Then

                Dim BI As New System.Windows.Media.Imaging.BitmapImage

                Dim ImageBytes() As Byte
                ImageBytes = Convert.FromBase64String(Base64String)

                BI.BeginInit()
                BI.StreamSource = New IO.MemoryStream(ImageBytes)
                BI.EndInit()

                Return New System.Windows.Controls.Image() With {.Source = BI}
            Else
                Return Nothing
            End If

        Catch
            SystemError("ImageFromBase64String")
            Return Nothing
        End Try

    End Function

    Public Function FormatFileSize(Filesize As Integer) As String

        Try
            Dim St As String

            ' The thresholds are strict, so exactly 1048576 bytes reads "1024K". For example,
            ' 1572864 gives "1.50Mb" and 2048 gives "2K".
            If Filesize > 1048576 Then '1 Mb
                St = Format(CSng(Filesize / 1024 ^ 2), "###.00") & "Mb"
            ElseIf Filesize > 1024 Then
                St = Format(CSng(Filesize / 1024), "###") & "K"
            Else
                ' Str puts a leading space before non-negative numbers, which the Trim below
                ' removes: 500 gives "500Bytes".
                St = Str(Filesize) & "Bytes"
            End If

            Return St.Trim()
        Catch
            Return ""
        End Try

    End Function

    Public Function URLEncode(ByVal Data As String) As String
        'Prepares a string to be used correctly in a URL
        'Only Letters,Numbers (all unicode) and _.- are passed correctly
        'Spaces () are converted to plus (+)
        'Everything else is converted to %00 (2 digit hex)..for example & becomes %26

        Try
            Return WebUtility.UrlEncode(Data)
        Catch
            Return Data
        End Try

    End Function

    Public Function GoogleSearch(ByVal SearchFor As String) As String
        'Returns a URL for supplied search phrase
        'All spaces and unusual characters are converted with the URLEncode function
        'No need for wildcards "* or "* *" type inputs for word searches

        Try

            ' An empty phrase yields "" rather than a bare search URL.
            If SearchFor.Length > 0 Then
                Return "https://www.google.com/search?q=" & URLEncode(SearchFor)
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try

    End Function

    Public Function GoogleMapsSearch(ByVal City As String, ByVal Region As String, ByVal Country As String) As String
        'Returns a URL for City, Region, Country (Region Optional)
        'All spaces and unusual characters are converted with the URLEncode function

        Try

            If Country.Length > 0 And City.Length > 0 Then
                ' The parts are joined with "+", an encoded space, so Maps receives one free-text
                ' query: ("Leeds", "", "UK") gives query=Leeds+UK.
                Return "https://www.google.com/maps/search/?api=1&query=" & URLEncode(City) & "+" & IIf(Region.Length > 0, URLEncode(Region) & "+", "").ToString() & URLEncode(Country)
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try

    End Function

    Public Function IsImageFileType(FileName As String) As Boolean

        Try
            If FileName.Length > 0 Then

                Dim Pos As Integer = FileName.LastIndexOf(".")

                ' Rejects names with no dot and names whose only dot is the first character, such
                ' as ".png".
                If Pos > 0 Then

                    ' Pos is zero-based and Mid is one-based, so Pos + 2 is the first character
                    ' after the dot. "photo.JPG" gives Pos 5 and "jpg". A trailing dot leaves ""
                    ' and returns False.
                    Dim FileType As String = Mid(FileName, Pos + 2).Trim.ToLower

                    Select Case FileType

                        Case "jpg", "jpeg", "png", "gif", "tif", "tiff", "bmp", "ico", "jfif" : Return True

                    End Select

                End If

            End If

        Catch

        End Try

        Return False 'Anything else

    End Function

    Public Function ExtractTag(ByRef XML As String, ByVal TagName As String) As String
        'Return the content between the XML tags (<tagname>stuff</tagname>) from XML
        'Not suitable for data with subnodes
        'If TagName=Data then XML=<Data>hello here's the value</Data>
        '...output=hello here's the value

        Dim BeginTag As Integer
        Dim EndTag As Integer
        Dim Foundtag As Integer

        Try
            ' Matching ignores case and finds only the first plain "<TagName>"; an opening tag
            ' with attributes is not found. For "<Data>hi</Data>", BeginTag is 1, EndTag is 9 and
            ' the offset is 6, giving Mid(XML, 7, 2) = "hi".
            BeginTag = InStr(1, XML, "<" & TagName & ">", CompareMethod.Text)
            If BeginTag > 0 Then
                ' The closing search starts at the opening tag, so only a closer after it is used.
                ' "<Data></Data>" returns "".
                EndTag = InStr(BeginTag, XML, "</" & TagName & ">", CompareMethod.Text)
                If EndTag > BeginTag Then
                    Foundtag = TagName.Length + 2
                    Return Mid(XML, BeginTag + Foundtag, EndTag - (BeginTag + Foundtag))
                Else
                    Return "" 'Closing XML tag is missing
                End If
            Else
                Return "" 'Open XML tag does not exist
            End If

        Catch
            SystemError("ExtractTag")
            Return "" 'Too short
        End Try

    End Function

    Public Function MarkDigPipeline() As MarkdownPipeline

        Try
            ' Built once on first call with the extensions Markdig.Wpf supports, then reused. If
            ' building fails, Nothing is returned and the next call tries again.
            If MarkDigPL Is Nothing Then
                MarkDigPL = Wpf.MarkdownExtensions.UseSupportedExtensions(New MarkdownPipelineBuilder()).Build()
            End If

            Return MarkDigPL
        Catch
            Return Nothing
        End Try

    End Function

    Public Function ContainsMarkDown(Text As String) As Boolean

        'Check the message line by line
        '    A line with a leading # for header, ie.
        '    Multiple lines of "-" will create header on the previous line if one exists
        '    Multiple lines of "=" will create header on the previous line if one exists
        '    Line that starts "> " is a blockquote ``` must be on a separate line before and after
        '    Line that starts with ``` is a code block
        '    Line that starts with ~~~ is a code block
        '    A line with multiple parts with | and a later line with - separated by| creates a table
        '       ie. | A | B | as a start line and | - | -. creates a table, A, B, C, D as rows
        '           | A | B | C |
        '           |:--| --:|:-:|
        '           |left aligned|right aligned|centered|
        '   ![caption](url) creates an image at defined url
        '   thing _italic_  thing, thing __underline__  thing, thing *italic* thing, thing **bold** thing, thing `code` thing
        ' [caption](webaddress) is a hyperlink
        'Lines that start with 1. , - , *  , + are list items (ordered, unordered(-, *, +) respectively
        ' Need 3 spaces at start of sub list
        ' Need 2 blank lines before the table

        Try
            ' Lines are split on LF only. The CR of a CRLF ending stays on each line until
            ' MDLineIsMarkDown trims it, so CRLF and LF text are checked alike.
            Dim MarkStrings As List(Of String) = Text.Split(vbLf).ToList

            For Each Str As String In MarkStrings
                ' The length test is made before trimming, so a two-character line such as "==" is
                ' skipped even though it would otherwise match.
                If Str.Length > 2 Then
                    'At least 3 chars needed
                    If MDLineIsMarkDown(Str) Then Return True
                End If
            Next

            Return False

        Catch
            Return False
        End Try

    End Function

#Region "Markdown checking routines"

    Private Function MDLineIsMarkDown(Line As String) As Boolean

        Try

            Line = Line.Trim

            ' Each check returns True on its own and none depends on an earlier one, so reordering
            ' them changes only cost, not the result.
            If MDHeader(Line) Then Return True
            If MDRepeatedOnly(Line, "-") Then Return True
            If MDRepeatedOnly(Line, "=") Then Return True
            If Mid(Line, 1, 3) = "```" Or Mid(Line, 1, 3) = "~~~" Then Return True
            ' After trimming, a line can start with "> " only when text follows the space.
            If Mid(Line, 1, 2) = "> " And Line.Length > 2 Then Return True 'Beginning of blockquote
            If MDHorizontalRule(Line) Then Return True
            'Image link
            Dim BracketBegin As Integer = Line.IndexOf("[")
            If BracketBegin <> -1 Then
                ' Any "[" later followed by "](" counts, which covers both "see [docs](x)" and
                ' "![pic](x)".
                If Line.IndexOf("](", BracketBegin) > BracketBegin Then Return True 'image link
            End If
            If MDEnclosedWith(Line, "*") Then Return True
            If MDEnclosedWith(Line, "**") Then Return True
            If MDEnclosedWith(Line, "_", True) Then Return True
            If MDEnclosedWith(Line, "__", True) Then Return True
            If MDEnclosedWith(Line, "~") Then Return True
            If MDEnclosedWith(Line, "`") Then Return True
            If Line.Contains("|") Then
                'Check if the string is a table as it also includes |
                Dim Table As String = Line.Replace(" ", "")
                If Table.Contains("|-") Then Return True
                If Table.Contains("|:-") Then Return True
                If Table.Contains("-:|") Then Return True
            End If
            ' Only a line starting with "1. " counts as an ordered list.
            If Mid(Line, 1, 3) = "1. " And Line.Length > 3 Then Return True 'ordered list
            Select Case Mid(Line, 1, 2)
                Case "- ", "* ", "+ "
                    If Line.Length > 2 Then Return True 'unordered list or a list item
            End Select
            Return False
        Catch
            Return False
        End Try

    End Function

    Private Function MDHeader(Line As String) As Boolean
        'Is a "## This is a level 2 header" type heading

        Try
            If Not Line.Contains("#") Then Return False

            ' A header is one to six "#" followed by a space and at least one more character.
            ' "#tag" and seven hashes do not match.
            For I As Integer = 1 To 6
                Dim HDR As String = New String("#", I) & " "
                If Line.Length > HDR.Length Then
                    If Mid(Line, 1, HDR.Length) = HDR Then
                        Return True
                    End If
                End If
            Next

            Return False

        Catch
            Return False
        End Try

    End Function

    Private Function MDHorizontalRule(Line As String) As Boolean
        'Lines with at least 3 or more * _ - characters on them and no others are horizontal rules

        Try
            ' The line must be one character repeated. "---" is already caught by MDRepeatedOnly,
            ' so this adds "***" and "___".
            If Line.Length >= 3 Then
                If Line = New String("-", Line.Length) Then Return True
                If Line = New String("*", Line.Length) Then Return True
                If Line = New String("_", Line.Length) Then Return True
            End If
            Return False
        Catch
            Return False
        End Try

    End Function

    Private Function MDRepeatedOnly(Line As String, HeadingChar As String) As Boolean
        'Lines made up only of a repeating character - or = indicate the last line is a heading
        '1st level header is single line + underline
        '2nd level header is multiple lines + a line of repeating characters (one or more)
        'If this lines first 2 chars are HeadingChar then a header is indicated
        Try
            ' Needs at least two heading characters and nothing else on the line, e.g. "==" or
            ' "-----".
            If Mid(Line, 1, 2) = HeadingChar & HeadingChar Then
                If Line = New String(HeadingChar.First, Line.Length) Then Return True
            End If
            Return False
        Catch
            Return False
        End Try

    End Function

    Private Function MDEnclosedWith(Line As String, EncloseChars As String, Optional MustHaveSpacesBefore As Boolean = False) As Boolean
        'Look for bracketing characters _ * ~ ` ([caption])
        Dim Found As Boolean

        Try
            Dim StartFrom As Integer
            Dim Foundat As Integer
            Dim CharCount As Integer = EncloseChars.Length
            Dim MaxPos As Integer = Line.Length

            StartFrom = Line.IndexOf(EncloseChars)
            If StartFrom = (-1) Then Return False

            Do
                ' The closing search starts one character past the opener, so at least one
                ' character must sit between the pair. For "**" on "**bold**", StartFrom is 0 and
                ' Foundat is 6, and the content is Mid(Line, 3, 4) = "bold".
                Foundat = Line.IndexOf(EncloseChars, StartFrom + CharCount + 1)
                If Foundat <> (-1) Then
                    ' StartFrom and Foundat are zero-based IndexOf results while Mid is one-based,
                    ' hence the +1 on the start position.
                    Dim St = Mid(Line, StartFrom + CharCount + 1, Foundat - (StartFrom + CharCount))
                    If St.Length > 0 Then
                        Found = True
                        ' For underscores, the opener must follow a space or start the line, and
                        ' the closer must precede a space or end the line. So "snake_case_name" is
                        ' not taken as emphasis but "an _italic_ word" is.
                        If MustHaveSpacesBefore = True Then
                            If StartFrom > 0 Then
                                ' Because StartFrom is zero-based, Mid(Line, StartFrom, 1) is the
                                ' character just before the opener.
                                If Mid(Line, StartFrom, 1) <> " " Then
                                    Found = False
                                End If
                            End If

                            If Foundat + CharCount < MaxPos Then
                                If Mid(Line, Foundat + CharCount + 1, 1) <> " " Then
                                    Found = False
                                End If
                            End If
                        End If

                        If Found = True Then
                            'If the first or last character in the bracketed text is a space or matches the bracket
                            ' , ie __I can type _ here_without it being bracketed and ** here__
                            If Mid(St, 1, 1) = " " Or Mid(St, St.Length, 1) = " " Or Mid(St, 1, 1) = Mid(EncloseChars, 1, 1) Then
                                Found = False
                                StartFrom = Foundat + CharCount + 1
                                If StartFrom >= MaxPos Then
                                    StartFrom = (-1)
                                Else
                                    StartFrom = Line.IndexOf(EncloseChars, StartFrom)
                                End If
                            End If
                        Else
                            ' When the spacing rule rejects a pair, the loop ends and no later
                            ' pair on the line is tried.
                            StartFrom = (-1)
                        End If
                    End If

                End If
            Loop Until Found = True Or StartFrom = (-1) Or Foundat = (-1)

            Return Found

        Catch
            Return False
        End Try
    End Function

#End Region

End Module
