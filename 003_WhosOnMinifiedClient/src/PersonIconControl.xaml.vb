' A WPF user control that shows a person's avatar image, or their initials when no image is
' cached, with a background brush chosen by whether the person is an operator. Setting
' EmailAddress normalizes it, checks for a cached image file named after the address and, if none
' exists, starts an asynchronous download from the Gravatar service keyed by the MD5 hex of the
' address. Every display property is derived from a few private fields. Refresh raises change
' notifications for them so the XAML bindings re-read them after any field changes.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text

Public Class PersonIconControl
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Held lowercased and trimmed; an empty value disables both the cache file name and the
    ''' download URL.
    ''' </summary>
    Private strEmailAddress As String = ""
    ''' <summary>
    ''' Drives Icon, IconExists and NotIconExists together, so those three always agree.
    ''' </summary>
    Private blnIconExists As Boolean
    Private strInitials As String = ""
    Private blnIsOperator As Boolean = False
    ''' <summary>
    ''' Set on the first GetGravitar call and never cleared, so each control instance attempts at
    ''' most one download, even if EmailAddress changes later.
    ''' </summary>
    Private blnGravitarRequested As Boolean
    Private intHeight As Integer = 35
    Private intWidth As Integer = 35
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.DataContext = Me

    End Sub

    ''' <summary>
    ''' Re-notifies every value derived from the email, operator flag and initials; IconHeight and
    ''' IconWidth are not included because their setters notify for themselves.
    ''' </summary>
    Public Sub Refresh()
        FirePropertyChanged("Icon")
        FirePropertyChanged("IconFill")
        FirePropertyChanged("IconExists")
        FirePropertyChanged("NotIconExists")
        FirePropertyChanged("Initials")
    End Sub

    Public Property IconHeight() As Integer
        Get
            Return intHeight
        End Get
        Set(value As Integer)
            If Not value = intHeight Then
                intHeight = value
                FirePropertyChanged("IconHeight")
            End If
        End Set
    End Property


    Public Property IconWidth() As Integer
        Get
            Return intWidth
        End Get
        Set(value As Integer)
            If Not value = intWidth Then
                intWidth = value
                FirePropertyChanged("IconWidth")
            End If
        End Set
    End Property


    Public Property EmailAddress As String
        Get
            Return strEmailAddress
        End Get
        Set(value As String)

            If Not value = strEmailAddress Then
                strEmailAddress = value.ToLower.Trim
                ' Checked before Refresh so the first notification already points Icon at a cached
                ' file when there is one.
                blnIconExists = My.Computer.FileSystem.FileExists(GravitarFileName)

                Me.Refresh()
                If Not blnIconExists Then
                    GetGravitar()
                End If

            End If

        End Set
    End Property

    Public Property IsOperator As Boolean
        Get
            Return blnIsOperator
        End Get
        Set(value As Boolean)
            If Not value = blnIsOperator Then
                blnIsOperator = value
                Me.Refresh()
            End If
        End Set
    End Property


    Public ReadOnly Property Icon As Uri
        Get
            If blnIconExists Then
                ' Absolute path to the locally cached image written by GetGravitar.
                Return New Uri(GravitarFileName, UriKind.Absolute)
            Else
                Return New Uri("resources/defaultAvatar.png", UriKind.Relative)
            End If
        End Get
    End Property

    Public ReadOnly Property IconFill As Windows.Media.SolidColorBrush
        Get
            If blnIsOperator Then
                Return MyTheme.ChatTabHover
            Else
                Return MyTheme.ChatTabSelected
            End If

        End Get
    End Property


    Public ReadOnly Property IconExists As Windows.Visibility
        Get
            ' IconExists and NotIconExists are exact opposites, so the image and the initials view
            ' are never visible together.
            If blnIconExists Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property


    Public ReadOnly Property NotIconExists As Windows.Visibility
        Get
            If Not blnIconExists Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property Initials As String
        Get
            Return strInitials
        End Get
        Set(value As String)
            If Not strInitials = value Then
                strInitials = value
                Me.Refresh()
            End If

        End Set
    End Property


    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            ' Any exception thrown by a handler is swallowed, so a failing binding cannot break a
            ' setter.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public ReadOnly Property GravitarURL As String
        Get
            ' d=404 makes the service answer 404 when it has no avatar, and GetGravitar then
            ' writes nothing, so the initials stay visible; s=50 requests a 50-pixel image.
            If strEmailAddress.Length > 0 Then
                Return "https://s.gravatar.com/avatar/" & MD5Hash(strEmailAddress.ToLower.Trim).ToLower & ".jpg?s=50&d=404"
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property GravitarFileName As String
        Get
            If strEmailAddress.Length > 0 Then
                Dim strFileName As String = strEmailAddress.ToLower.Trim & ".jpg"
                ' An address with characters that are invalid in a file name yields "", which
                ' stops any cache lookup or write.
                If strFileName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
                    Return ""
                End If
                Return My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & strFileName
            Else
                Return ""
            End If
        End Get
    End Property

    Public Function MD5Hash(ByVal Data As String) As String
        Try

            Dim hash As MD5

            hash = MD5.Create


            Data = GetMd5Hash(hash, Data)


            ' The value is lowercase hex, which UrlEncode leaves unchanged.
            Dim base64String = System.Net.WebUtility.UrlEncode(Data)

            Return base64String

        Catch
            ' Any failure passes this method's name to SystemError and returns "".
            SystemError("PersonIconControl.MD5Hash", "")
            Return ""
        End Try

    End Function

    Private Function GetMd5Hash(ByVal md5Hash As MD5, ByVal input As String) As String
        Try

            ' Convert the input string to a byte array and compute the hash. 
            Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))

            ' Create a new Stringbuilder to collect the bytes 
            ' and create a string.
            Dim sBuilder As StringBuilder = New StringBuilder()

            ' Loop through each byte of the hashed data  
            ' and format each one as a hexadecimal string. 
            Dim i As Integer
            ' The 16 MD5 bytes become 32 characters; "x2" pads each byte to two lowercase digits,
            ' so 10 becomes "0a".
            For i = 0 To data.Length - 1
                sBuilder.Append(data(i).ToString("x2"))
            Next i

            Return sBuilder.ToString()

        Catch
            SystemError("PersonIconControl.GetMD5Hash", "")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Async Sub, so callers never wait on it; every exception must be caught inside, as the Try
    ''' does.
    ''' </summary>
    Public Async Sub GetGravitar()
        Try
            If Not blnGravitarRequested Then
                ' Set before the first Await so a second call made while the download is pending
                ' returns immediately.
                blnGravitarRequested = True

                If strEmailAddress.Length > 0 Then
                    ' Captured before the Await so the bytes go to the file of the address that
                    ' was requested, even if EmailAddress changes meanwhile.
                    Dim strCacheFile As String = GravitarFileName
                    Dim objHTTPClient As Http.HttpClient

                    objHTTPClient = New Http.HttpClient
                    Using objHTTPClient
                        Dim objResponse As HttpResponseMessage = Await objHTTPClient.GetAsync(GravitarURL)
                        Using objResponse
                            If objResponse.StatusCode = HttpStatusCode.OK Then
                                Dim objContent As HttpContent = objResponse.Content
                                Using objContent
                                    Dim bytData As Byte() = Await objContent.ReadAsByteArrayAsync()

                                    If bytData IsNot Nothing AndAlso strCacheFile.Length > 0 Then
                                        ' Deleted first, then written with append False, so the
                                        ' file holds only the new image.
                                        If My.Computer.FileSystem.FileExists(strCacheFile) Then
                                            My.Computer.FileSystem.DeleteFile(strCacheFile)
                                        End If

                                        My.Computer.FileSystem.WriteAllBytes(strCacheFile, bytData, False)
                                        ' Marks the icon as present only if the control still
                                        ' shows the same address it downloaded for.
                                        If strCacheFile = GravitarFileName Then
                                            blnIconExists = True
                                        End If
                                        Me.Refresh()
                                    End If
                                End Using
                            End If
                        End Using
                    End Using
                End If
            End If
        Catch
            SystemError("PersonIconControl.GetGravitar", "")
        End Try
    End Sub


End Class
