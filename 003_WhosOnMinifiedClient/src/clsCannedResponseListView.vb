' Holds one canned response as a bindable row for a WPF list. colCannedListView.Update creates one
' per matching response and copies the stored fields in through the setters. Subject, Response,
' SkillID and Attachment raise PropertyChanged only when the new value differs, while ID,
' SentCount and SentLast are plain stores. Attachment also drives the derived
' AttachmentVisibility, and SortOrder and TagValue are read-only views computed from the stored
' fields.
Imports System.ComponentModel
Imports System.Windows

Public Class clsCannedResponseListView
    Implements INotifyPropertyChanged
    Private strID As String = ""
    Private strResponse As String = ""
    Private strSkillID As String = ""
    Private strSubject As String = ""
    Private strAttachment As String = ""

    Private intSentCount As Integer
    Private dteSentLast As DateTime
    Private blnHasAttachment As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for the given property name. Any exception thrown by a handler is
    ''' swallowed, so a failing binding cannot break the setter that called this.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public Property ID As String
        Get
            Return strID
        End Get
        Set(value As String)
            strID = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a string that sorts by send count and then by last send time. A count of 7 becomes
    ''' 0007, followed by the 14-digit yyyyMMddHHmmss timestamp, so plain string order matches
    ''' numeric order while counts fit in four digits.
    ''' </summary>
    Public ReadOnly Property SortOrder As String
        Get
            Return intSentCount.ToString("0000") & dteSentLast.ToString("yyyyMMddHHmmss")
        End Get
    End Property

    ''' <summary>
    ''' SentCount and SentLast raise no notification, so bindings only see the values present when
    ''' they read them.
    ''' </summary>
    Public Property SentCount As Integer
        Get
            Return intSentCount
        End Get
        Set(value As Integer)
            intSentCount = value
        End Set
    End Property

    Public Property SentLast As DateTime
        Get
            Return dteSentLast
        End Get
        Set(value As DateTime)
            dteSentLast = value
        End Set
    End Property

    Public Property Subject As String
        Get
            Return strSubject
        End Get
        Set(value As String)
            If value <> strSubject Then
                strSubject = value
                FirePropertyChanged("Subject")
            End If
        End Set
    End Property

    Public ReadOnly Property TagValue As String
        Get
            Return strID
        End Get
    End Property

    Public Property Response As String
        Get
            Return strResponse
        End Get
        Set(value As String)
            If value <> strResponse Then
                strResponse = value
                FirePropertyChanged("Response")
            End If
        End Set
    End Property

    Public Property Attachment As String
        Get
            Return strAttachment
        End Get
        Set(value As String)
            ' The notification names AttachmentVisibility rather than Attachment, because the
            ' visibility is derived from this value. An empty string counts as no attachment.
            If value <> strAttachment Then
                strAttachment = value
                If value.Length > 0 Then
                    blnHasAttachment = True
                Else
                    blnHasAttachment = False
                End If
                FirePropertyChanged("AttachmentVisibility")
            End If
        End Set
    End Property

    Public ReadOnly Property AttachmentVisibility() As Visibility
        Get
            If blnHasAttachment Then
                Return Visibility.Visible
            Else

                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property SkillID() As String
        Get
            Return strSkillID
        End Get
        Set(value As String)
            If value <> strSkillID Then
                strSkillID = value
                FirePropertyChanged("SkillID")
            End If
        End Set
    End Property

End Class
