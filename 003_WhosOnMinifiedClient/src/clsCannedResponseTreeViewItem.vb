' Plain data node for a WPF tree of canned responses. Each item carries an ID, header text,
' tooltip, child items and selection and expansion flags, with properties that simply wrap public
' fields. No change notification is raised, so edits made after the view reads a node are not
' pushed to it. AttachmentVisibility turns the Attachments flag into a WPF visibility.
Imports System.Windows

Public Class clsCannedResponseTreeViewItem

    Public strID As String = ""
    Public strHeader As String = ""
    Public strToolTip As String = ""
    ''' <summary>
    ''' Starts as an empty list, so a leaf has zero children rather than Nothing unless Children is
    ''' later set to Nothing.
    ''' </summary>
    Public lstChildren As New List(Of clsCannedResponseTreeViewItem)

    Public blnAttachments As Boolean
    Public blnIsExpanded As Boolean
    Public blnIsSelected As Boolean

    Public Property ID() As String
        Get
            Return strID
        End Get
        Set(value As String)
            strID = value
        End Set
    End Property

    Public Property Header As String
        Get
            Return strHeader
        End Get
        Set(value As String)
            strHeader = value
        End Set
    End Property

    Public Property ToolTip() As String
        Get
            Return strToolTip
        End Get
        Set(value As String)
            strToolTip = value
        End Set
    End Property

    Public Property Children As List(Of clsCannedResponseTreeViewItem)
        Get
            Return lstChildren
        End Get
        Set(value As List(Of clsCannedResponseTreeViewItem))
            lstChildren = value
        End Set
    End Property

    Public Property Attachments() As Boolean
        Get
            Return blnAttachments
        End Get
        Set(value As Boolean)
            blnAttachments = value
        End Set
    End Property

    Public Property IsExpanded() As Boolean
        Get
            Return blnIsExpanded
        End Get
        Set(value As Boolean)
            blnIsExpanded = value
        End Set
    End Property

    Public Property IsSelected() As Boolean
        Get
            Return blnIsSelected
        End Get
        Set(value As Boolean)
            blnIsSelected = value
        End Set
    End Property

    ''' <summary>
    ''' Collapsed rather than Hidden, so a node without attachments gives up the space an attachment
    ''' marker would take.
    ''' </summary>
    Public ReadOnly Property AttachmentVisibility() As Visibility
        Get
            If blnAttachments Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

End Class
