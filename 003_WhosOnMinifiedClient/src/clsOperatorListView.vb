' Holds one operator's row for a WPF list: the raw details, plus read-only values that bindings
' use, such as visibilities, brushes, font weight and status text. Most setters compare before
' storing, then raise PropertyChanged for the derived property names that read that field, so
' dependent bindings refresh. The XML property saves and reloads a subset of the fields through
' clsXML. Photo display is driven by RefreshPhoto, which is run by the Email and HasGotPhoto
' setters and reads IsGettingImages and PhotoAssigned. Those two must therefore be set before
' Email or HasGotPhoto changes for the photo check to see them.
Imports WhosOnClientCore
Imports System.ComponentModel
Imports System.Windows

Public Class clsOperatorListView
    Implements INotifyPropertyChanged

    Private strUserName As String = ""
    Private strFullName As String = ""
    Private strDept As String = ""
    Private strSkills As String = ""
    Private strStatusDescription As String = ""
    Private strEmail As String = ""
    Private strPhone As String = ""
    Private strInitials As String = ""
    Private strClientVersion As String = ""
    ''' <summary>
    ''' Colour derived from the user name via MyTheme.ColorForUsername; IconFill and
    ''' StatusCircleBorder fall back to ChatTabHover while it is Nothing.
    ''' </summary>
    Private scbIconFill As System.Windows.Media.SolidColorBrush
    Private intConnection As Integer
    Private intStatus As Integer
    Private intCurrentChats As Integer
    Private blnIsTyping As Boolean
    Private blnIsBot As Boolean
    Private blnRemoved As Boolean
    Private blnSelected As Boolean
    Private blnInChatWithMe As Boolean
    Private blnIsWaitingForMe As Boolean
    ''' <summary>
    ''' Starts True so a new row is shown until IsVisible is cleared.
    ''' </summary>
    Private blnVisible As Boolean = True
    ''' <summary>
    ''' Written only by RefreshPhoto; read by Icon, IconExists, NotIconExists and
    ''' StatusCircleBorder.
    ''' </summary>
    Private blnIconExists As Boolean = False
    Private blnGettingImages As Boolean = False
    Private strCustomGroup As String = ""
    ''' <summary>
    ''' Stamped with the construction time, then overwritten by the XML setter, LastSeen or Removed
    ''' = True.
    ''' </summary>
    Private dteLastSeen As DateTime = Now
    Private blnFavorite As Boolean
    Private blnPhotoAssigned As Boolean
    Private blnHasGotPhoto As Boolean


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Any exception thrown by a subscribed handler is swallowed here, so setters that raise
    ''' several notices in a row always finish storing their value.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public Property XML As String
        Get
            ' Writes eleven values inside an Operator section, including Status; Skills, IsBot,
            ' Connection, GroupName and the photo flags are not saved.
            Dim oXML As New clsXML
            oXML.XMLSectionStart("Operator")
            oXML.Append(strUserName, "UserName")
            oXML.Append(strFullName, "Name")
            oXML.Append(strInitials, "Initials")
            oXML.Append(strDept, "Dept")
            oXML.Append(strEmail, "Email")
            oXML.Append(strPhone, "Phone")
            oXML.Append(intStatus, "Status")
            oXML.Append(strClientVersion, "ClientVersion")
            oXML.Append(strCustomGroup, "Group")
            oXML.Append(blnFavorite, "Favorite")
            oXML.Append(dteLastSeen, "LastSeen")
            oXML.XMLSectionEnd("Operator")
            Return oXML.GetXML
        End Get
        Set(value As String)
            Dim oXML As New clsXML
            ' Fields are filled directly rather than through their setters, so RefreshPhoto is not
            ' run and IconExists keeps its earlier value until Email or HasGotPhoto next changes.
            oXML.XML = value
            ' Status is written by the getter but never extracted here, so a loaded operator
            ' always starts at Offline, which StatusText and BorderStatus both show as offline. These
            ' fields are assigned directly, so no change notice is raised.
            intStatus = clsServer.opStatus.Offline 'default to offline
            oXML.Extract(strUserName, "UserName")
            oXML.Extract(strFullName, "Name")
            oXML.Extract(strInitials, "Initials")
            oXML.Extract(strDept, "Dept")
            oXML.Extract(strEmail, "Email")
            oXML.Extract(strPhone, "Phone")
            oXML.Extract(strClientVersion, "ClientVersion")
            oXML.Extract(strCustomGroup, "Group")
            oXML.Extract(blnFavorite, "Favorite")
            oXML.Extract(dteLastSeen, "LastSeen")
            ' Needed because strUserName was assigned directly, bypassing the UserName setter that
            ' normally recomputes the fill colour.
            scbIconFill = MyTheme.ColorForUsername(strUserName)
        End Set
    End Property

    Public Property UserName As String
        Get
            Return strUserName
        End Get
        Set(ByVal value As String)
            ' Only the cached fill brush is recomputed; no notice is raised, so a bound IconFill
            ' picks up the new colour on the next RefreshPhoto.
            If value <> strUserName Then
                strUserName = value
                scbIconFill = MyTheme.ColorForUsername(strUserName)
            End If
        End Set
    End Property

    Public Property IsTyping As Boolean
        Get
            Return blnIsTyping
        End Get
        Set(value As Boolean)
            ' Both visibility names are raised so the typing and not-typing indicators swap
            ' together.
            If value <> blnIsTyping Then
                blnIsTyping = value
                FirePropertyChanged("TypingVisibility")
                FirePropertyChanged("NotTypingVisibility")
                FirePropertyChanged("IsTyping")
            End If
        End Set
    End Property

    Public Property IsGettingImages As Boolean
        Get
            Return blnGettingImages
        End Get
        Set(value As Boolean)
            ' No notice and no photo refresh; RefreshPhoto reads this flag the next time it runs.
            If value <> blnGettingImages Then
                blnGettingImages = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hidden rather than Collapsed, so the indicator keeps its layout space and the row does not
    ''' shift as typing starts and stops.
    ''' </summary>
    Public ReadOnly Property TypingVisibility As Visibility
        Get
            If blnIsTyping Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
    End Property

    Public ReadOnly Property NotTypingVisibility As Visibility
        Get
            If Not blnIsTyping Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
    End Property

    Public Property IsSelected As Boolean
        Get
            Return blnSelected
        End Get
        Set(ByVal value As Boolean)
            ' Stored without a change notice.
            If value <> blnSelected Then
                blnSelected = value
            End If
        End Set
    End Property

    Public Property IsVisible As Boolean
        Get
            Return blnVisible
        End Get
        Set(ByVal value As Boolean)
            If value <> blnVisible Then
                blnVisible = value
                ' Announces the Visibility property below, which turns this flag into Visible or
                ' Collapsed.
                FirePropertyChanged("Visibility")
            End If
        End Set
    End Property

    Public Property IsBot As Boolean
        Get
            Return blnIsBot
        End Get
        Set(value As Boolean)
            ' No notice is raised, so the " (Bot)" suffix in FullName only appears once FullName
            ' is next announced.
            blnIsBot = value
        End Set
    End Property

    Public ReadOnly Property Visibility As Visibility
        Get
            If blnVisible Then
                Return Visibility.Visible
            Else
                ' Collapsed removes the row from layout entirely, unlike the Hidden used for
                ' typing.
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property IsChattingToMe As Boolean
        Get
            Return blnInChatWithMe
        End Get
        Set(ByVal value As Boolean)
            If value <> blnInChatWithMe Then
                blnInChatWithMe = value
                FirePropertyChanged("IsChattingToMeVisibility")
            End If
        End Set
    End Property

    Public Property PhotoAssigned As Boolean
        Get
            Return blnPhotoAssigned
        End Get
        Set(value As Boolean)
            ' Takes effect only on the next RefreshPhoto, which this setter does not call.
            blnPhotoAssigned = value
        End Set
    End Property

    Public Property IsWaitingForMe As Boolean
        Get
            Return blnIsWaitingForMe
        End Get
        Set(ByVal value As Boolean)
            ' FullNameBold and IsWaitingColor both read this flag, so both are announced.
            If value <> blnIsWaitingForMe Then
                blnIsWaitingForMe = value
                FirePropertyChanged("IsWaitingColor")
                FirePropertyChanged("FullNameBold")
            End If
        End Set
    End Property

    Public ReadOnly Property TagValue As String
        Get
            ' The connection number as text, for example 42 gives "42".
            Return intConnection.ToString
        End Get
    End Property

    Public Property Connection As Integer
        Get
            Return intConnection
        End Get
        Set(value As Integer)
            ' No notice is raised here, for TagValue either.
            intConnection = value
        End Set
    End Property

    Public Property FullName As String
        Get
            ' The suffix is added on read only, so "Ann" with IsBot set reads back as "Ann (Bot)".
            ' The setter compares against the unsuffixed stored name.
            Return strFullName & IIf(blnIsBot, " (Bot)", "").ToString
        End Get
        Set(ByVal value As String)
            If value <> strFullName Then
                strFullName = value
                FirePropertyChanged("FullName")
            End If
        End Set
    End Property

    Public ReadOnly Property Foreground As System.Windows.Media.SolidColorBrush
        Get
            If Not blnInChatWithMe Then
                Return MyTheme.TextColorLighter
            Else
                Return MyTheme.ChatText
            End If
        End Get
    End Property

    Public Property CurrentChats As Integer
        Get
            Return intCurrentChats
        End Get
        Set(value As Integer)
            ' StatusDescription and StatusCircleBorder both read the chat count, so both are
            ' refreshed.
            If value <> intCurrentChats Then
                intCurrentChats = value
                FirePropertyChanged("StatusDescription")
                FirePropertyChanged("StatusCircleBorder")
            End If
        End Set
    End Property

    Public Property Phone As String
        Get
            Return strPhone
        End Get
        Set(value As String)
            If value <> strPhone Then
                strPhone = value
                FirePropertyChanged("Phone")
                FirePropertyChanged("PhoneVisibility")
            End If
        End Set
    End Property

    Public ReadOnly Property PhoneVisibility As Visibility
        Get
            ' An empty phone collapses the line.
            If strPhone.Length > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property HasGotPhoto As Boolean
        Get
            Return blnHasGotPhoto
        End Get
        Set(value As Boolean)
            ' The flag's value is not read by RefreshPhoto; a change here serves only to re-run
            ' the photo check.
            If blnHasGotPhoto <> value Then
                blnHasGotPhoto = value
                RefreshPhoto()
            End If
        End Set
    End Property

    Public Property Email As String
        Get
            Return strEmail
        End Get
        Set(value As String)
            If value <> strEmail Then
                strEmail = value
                ' The photo file name is built from the email, so the check runs again before the
                ' email notices are raised.
                RefreshPhoto()
                FirePropertyChanged("Email")
                FirePropertyChanged("EmailVisibility")
            End If
        End Set
    End Property

    Private Sub RefreshPhoto()
        Try
            Try
                ' All three conditions must hold. The file is looked up in the user's application
                ' data folder as the lowercased email plus ".jpg", so an Email of "JSmith" looks
                ' for "jsmith.jpg".
                If blnGettingImages = False And strEmail.Length > 0 And blnPhotoAssigned Then
                    blnIconExists = My.Computer.FileSystem.FileExists(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & strEmail.ToLower & ".jpg")
                Else
                    blnIconExists = False
                End If
            Catch
                ' Any file-system error counts as no photo, so the default avatar is shown.
                blnIconExists = False
            End Try
            ' Raised even when the result is unchanged; IconFill is included so a colour
            ' recomputed from a new user name also reaches the view here.
            FirePropertyChanged("IconFill")
            FirePropertyChanged("IconExists")
            FirePropertyChanged("NotIconExists")
            FirePropertyChanged("Icon")
        Catch
        End Try

    End Sub
    Public ReadOnly Property EmailVisibility As Visibility
        Get
            If strEmail.Length > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property Icon As Uri
        Get
            Try
                If blnIconExists = True Then
                    ' Must build the same path as RefreshPhoto, or a photo found there would not
                    ' be the one loaded.
                    Return New Uri(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & strEmail.ToLower & ".jpg",
                                        UriKind.Absolute)
                Else
                    ' The relative URI is resolved by the consuming binding against the
                    ' application's own resources.
                    Return New Uri("resources/defaultAvatar.png", UriKind.Relative)
                End If
            Catch
                Return New Uri("resources/defaultAvatar.png", UriKind.Relative)
            End Try
        End Get
    End Property

    Public ReadOnly Property IconFill As System.Windows.Media.SolidColorBrush
        Get
            If scbIconFill IsNot Nothing Then
                Return scbIconFill
            Else
                Return MyTheme.ChatTabHover
            End If
        End Get
    End Property

    Public ReadOnly Property IconExists As Visibility
        Get
            ' IconExists and NotIconExists are exact complements, so the view shows either the
            ' photo or the placeholder, never both.
            If blnIconExists Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property NotIconExists As Visibility
        Get
            If blnIconExists = False Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property Initials As String
        Get
            Return strInitials
        End Get
        Set(value As String)
            If strInitials <> value Then
                ' Initials, Department and Skills are stored without change notices.
                strInitials = value
            End If
        End Set
    End Property

    Public ReadOnly Property FullNameBold As FontWeight
        Get
            If IsWaitingForMe Then
                Return FontWeights.Bold
            Else
                ' Rows not waiting on this user use Medium weight rather than Normal.
                Return FontWeights.Medium
            End If
        End Get
    End Property

    Public Property Department As String
        Get
            Return strDept
        End Get
        Set(value As String)
            If strDept <> value Then
                strDept = value
            End If
        End Set
    End Property

    Public Property Skills As String
        Get
            Return strSkills
        End Get
        Set(value As String)
            If strSkills <> value Then
                strSkills = value
            End If
        End Set
    End Property

    Public Property ClientVersion As String
        Get
            Return strClientVersion
        End Get
        Set(value As String)
            strClientVersion = value
        End Set
    End Property

    Public Property Status As Integer
        Get
            Return intStatus
        End Get
        Set(value As Integer)
            ' Five dependent names are raised because status feeds the circle, text, description
            ' and border bindings.
            If intStatus <> value Then
                intStatus = value
                FirePropertyChanged("Status")
                FirePropertyChanged("StatusCircleBorder")
                FirePropertyChanged("StatusText")
                FirePropertyChanged("StatusDescription")
                FirePropertyChanged("BorderStatus")
            End If

        End Set
    End Property

    Public Property StatusDescription As String
        Get
            Dim strDesc As String = ""
            If intCurrentChats > 0 Then
                ' Singular or plural chat text is chosen by count. For example, 3 chats and a
                ' description "Lunch" give "(3 " + Chats text + ") (Lunch)", one chat uses the
                ' Chat text, and 0 chats with no description gives "".
                strDesc = "(" & intCurrentChats.ToString & " " & IIf(intCurrentChats > 1, DefaultTextStrings.Chats, DefaultTextStrings.Chat).ToString & ")"
            End If
            If strStatusDescription.Length > 0 Then
                If strDesc.Length > 0 Then strDesc = strDesc & " "
                strDesc = strDesc & "(" & strStatusDescription & ")"
            End If
            Return strDesc
        End Get
        Set(value As String)
            If value <> strStatusDescription Then
                ' The raw text is stored while the getter returns the composed string, so writing
                ' a read value back would wrap it in brackets again.
                strStatusDescription = value
                FirePropertyChanged("StatusDescription")
            End If
        End Set
    End Property

    Public ReadOnly Property StatusCircleBorder As System.Windows.Media.SolidColorBrush
        Get
            ' With no chats, or when a photo is shown, the circle blends into the list background;
            ' otherwise it takes the operator's icon colour.
            If intCurrentChats = 0 Or blnIconExists Then
                Return MyTheme.ListViewBackground
            Else
                If scbIconFill IsNot Nothing Then
                    Return scbIconFill
                Else
                    Return MyTheme.ChatTabHover
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property IsWaitingColor As System.Windows.Media.SolidColorBrush
        Get
            ' The non-waiting case returns a transparent brush so the border keeps its size
            ' without showing.
            If IsWaitingForMe Then
                Return MyTheme.ChattingVisitorBorderWaiting
            Else
                Return MyTheme.Transparent
            End If
        End Get
    End Property

    Public ReadOnly Property IsChattingToMeVisibility As Visibility
        Get
            If IsChattingToMe Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            ' A favourite always shows the Favorites label whatever its status. blnFavorite is set
            ' only by the XML setter.
            If blnFavorite Then
                Return DefaultTextStrings.Favorites
            Else
                Select Case intStatus
                    Case clsServer.opStatus.Online
                        Return DefaultTextStrings.OnLine
                    Case clsServer.opStatus.Busy
                        Return DefaultTextStrings.Busy
                    Case clsServer.opStatus.BRB
                        Return DefaultTextStrings.BeRightBack
                    Case clsServer.opStatus.Away
                        Return DefaultTextStrings.Away
                    ' Offline and any value not matched above both show the offline text.
                    Case Else
                        Return DefaultTextStrings.OffLine
                End Select
            End If
        End Get
    End Property

    Public ReadOnly Property BorderStatus As System.Windows.Media.SolidColorBrush
        Get
            Select Case intStatus
                Case clsServer.opStatus.Online
                    Return MyTheme.MyStatusOnline
                Case clsServer.opStatus.Busy
                    Return MyTheme.MyStatusBusy
                Case clsServer.opStatus.BRB
                    Return MyTheme.MyStatusBeRightBack
                Case clsServer.opStatus.Away
                    Return MyTheme.MyStatusAway
                ' Unmatched status values share the lighter text colour with offline.
                Case Else
                    Return MyTheme.TextColorLighter
            End Select
        End Get
    End Property

    Public Property Removed As Boolean
        Get
            Return blnRemoved
        End Get
        Set(value As Boolean)
            blnRemoved = value
            ' Setting True re-stamps LastSeen with the current time on every assignment; setting
            ' False leaves it as it was.
            If blnRemoved Then
                dteLastSeen = Now
            End If
        End Set
    End Property

    Public Property LastSeen As DateTime
        Get
            Return dteLastSeen
        End Get
        Set(value As DateTime)
            ' Stored directly without a notice.
            dteLastSeen = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented with its own backing store, separate from strCustomGroup, so the XML Group
    ''' value neither fills nor reads it.
    ''' </summary>
    Public Property GroupName As String

End Class
