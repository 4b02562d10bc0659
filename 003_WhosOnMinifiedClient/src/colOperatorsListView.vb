' The operator list of the Team tab (OperatorsControl) and of the transfer panel (ChatTransferControl).
Imports System.Collections.ObjectModel
Imports WhosOnClientCore

''' <summary>
''' One clsOperatorListView per operator other than me, kept in step with WhosOn.ConnectedUsers by
''' user name. A connected row has its connection number; an offline row has 0 and status
''' Offline. Offline rows come from operators who left, from the accounts in WhosOn.Users that are
''' not connected, and from the XML saved at the last session; they are kept only while
''' ShowOfflineOperators is set. The filters and the search only hide rows (IsVisible).
''' </summary>
Public Class colOperatorsListView
    Inherits ObservableCollection(Of clsOperatorListView)

    Private ReadOnly WhosOn As clsServer
    Private strSearchText As String = ""
    ''' <summary>Set by the transfer panel's calls: its search also matches department and skills.</summary>
    Private blnForTransfer As Boolean
    Private blnShowOfflineOperators As Boolean
    Private blnShowOnlyMyGroup As Boolean
    Private blnShowOnlineOperatorsOnly As Boolean

    Public Sub New(ByVal ForServer As clsServer)
        MyBase.New()
        WhosOn = ForServer
    End Sub

    Public Property ShowOfflineOperators As Boolean
        Get
            Return blnShowOfflineOperators
        End Get
        Set(value As Boolean)
            blnShowOfflineOperators = value
            SetVisibility()
        End Set
    End Property

    ''' <summary>Only operators of my user group; no effect while I am in no group.</summary>
    Public Property ShowOnlyMyGroup As Boolean
        Get
            Return blnShowOnlyMyGroup
        End Get
        Set(value As Boolean)
            blnShowOnlyMyGroup = value
            SetVisibility()
        End Set
    End Property

    Public Property ShowOnlineOperatorsOnly As Boolean
        Get
            Return blnShowOnlineOperatorsOnly
        End Get
        Set(value As Boolean)
            blnShowOnlineOperatorsOnly = value
            SetVisibility()
        End Set
    End Property

    ''' <summary>
    ''' The connected operators only, as the list title counts them; the offline rows are not
    ''' counted.
    ''' </summary>
    Public Shadows ReadOnly Property Count As Integer
        Get
            Return Me.Where(Function(O) O.Connection <> 0).Count
        End Get
    End Property

    ''' <summary>
    ''' Adds or refreshes a row for every connected operator, then turns the rows of those no
    ''' longer connected offline (or drops them), then adds the accounts not connected when offline
    ''' operators are shown.
    ''' </summary>
    Public Sub Update(ByVal ForTransfer As Boolean)
        Try
            blnForTransfer = ForTransfer
            If WhosOn Is Nothing OrElse WhosOn.ConnectedUsers Is Nothing Then Exit Sub

            For Each U As clsConnectedUser In WhosOn.ConnectedUsers.Dictionary.Values
                If Not IsMe(U.UserName) Then SetOperator(U)
            Next

            ' ToList, because SetOffline may remove rows from the collection being walked.
            For Each O As clsOperatorListView In Me.ToList
                If O.Connection <> 0 AndAlso WhosOn.ConnectedUsers.ConnectedUserFromUserName(O.UserName) Is Nothing Then SetOffline(O)
            Next

            If blnShowOfflineOperators AndAlso WhosOn.Users IsNot Nothing Then
                For Each A As clsUser In WhosOn.Users.Dictionary.Values
                    If Not IsMe(A.UserName) AndAlso FindOperator(A.UserName) Is Nothing Then
                        Dim O As New clsOperatorListView
                        O.UserName = A.UserName
                        O.FullName = A.FullName
                        O.Status = clsServer.opStatus.Offline
                        SetVisible(O)
                        Me.Add(O)
                    End If
                Next
            End If
        Catch ex As Exception
            SystemError("colOperatorsListView.Update", "")
        End Try
    End Sub

    Public Sub UpdateForSearch(ByVal Text As String, ByVal ForTransfer As Boolean)
        strSearchText = If(Text, "")
        blnForTransfer = ForTransfer
        SetVisibility()
    End Sub

    ''' <summary>
    ''' True when the operator was added or changed status or department, so that the caller
    ''' regroups its view.
    ''' </summary>
    Public Function UpdateSingleOperator(ByVal ThisConnectedUser As clsConnectedUser, ByVal ForTransfer As Boolean) As Boolean
        Try
            blnForTransfer = ForTransfer
            If ThisConnectedUser Is Nothing OrElse IsMe(ThisConnectedUser.UserName) Then Return False
            Return SetOperator(ThisConnectedUser)
        Catch ex As Exception
            SystemError("colOperatorsListView.UpdateSingleOperator", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' UserName is the login name. True when the list changed. An operator still connected on
    ''' another connection keeps the row.
    ''' </summary>
    Public Function RemoveSingleOperator(ByVal UserName As String) As Boolean
        Try
            Dim O As clsOperatorListView = FindOperator(UserName)
            If O Is Nothing Then Return False
            Dim StillConnected As clsConnectedUser = WhosOn.ConnectedUsers.ConnectedUserFromUserName(UserName)
            If StillConnected IsNot Nothing Then Return SetOperator(StillConnected)
            SetOffline(O)
            Return True
        Catch ex As Exception
            SystemError("colOperatorsListView.RemoveSingleOperator", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All rows as &lt;Operators&gt;&lt;Operator&gt;… (clsOperatorListView.XML), saved by MainWindow
    ''' between sessions. Loading adds the operators not yet listed as offline rows.
    ''' </summary>
    Public Property XML As String
        Get
            Dim oXML As New clsXML
            oXML.XMLSectionStart("Operators")
            For Each O As clsOperatorListView In Me
                ' A local copy: AppendXML takes its text ByRef, which would write O.XML back.
                Dim OperatorXML As String = O.XML
                oXML.AppendXML(OperatorXML)
            Next
            oXML.XMLSectionEnd("Operators")
            Return oXML.GetXML
        End Get
        Set(value As String)
            Try
                If String.IsNullOrEmpty(value) Then Exit Property
                Dim oXML As New clsXML
                oXML.XML = value
                Dim OperatorXML As String = ""
                Do While oXML.Extract(OperatorXML, "Operator", True)
                    Dim O As New clsOperatorListView
                    O.XML = OperatorXML
                    If O.UserName.Length > 0 AndAlso Not IsMe(O.UserName) AndAlso FindOperator(O.UserName) Is Nothing Then
                        SetVisible(O)
                        Me.Add(O)
                    End If
                Loop
            Catch ex As Exception
                SystemError("colOperatorsListView.XML", "")
            End Try
        End Set
    End Property

    ''' <summary>Fills the row of this operator, adding one if none; True when added or its status or department changed.</summary>
    Private Function SetOperator(ByVal U As clsConnectedUser) As Boolean
        Dim O As clsOperatorListView = FindOperator(U.UserName)
        Dim blnNew As Boolean = O Is Nothing
        If blnNew Then
            O = New clsOperatorListView
            O.UserName = U.UserName
        End If
        Dim Changed As Boolean = blnNew OrElse O.Status <> U.Status OrElse O.Department <> U.Department

        O.Connection = U.Connection
        O.Removed = False
        O.FullName = U.FullName
        O.Status = U.Status
        O.StatusDescription = U.StatusDescription
        O.Department = U.Department
        O.Skills = U.DepartmentAndSkills
        O.GroupName = U.UserGroup
        O.CurrentChats = U.CurrentChatsCount
        O.IsTyping = U.IsTyping

        ' A chat with another operator is kept under "^" and that operator's connection.
        Dim CV As clsChattingVisitor = If(WhosOn.ChattingVisitors Is Nothing, Nothing, WhosOn.ChattingVisitors("^" & U.Connection.ToString))
        O.IsChattingToMe = CV IsNot Nothing
        O.IsWaitingForMe = CV IsNot Nothing AndAlso CV.Chat.IsWaitingForResponse

        SetVisible(O)
        ' Filled before it is added, so the row enters the collection complete.
        If blnNew Then Me.Add(O)
        Return Changed
    End Function

    ''' <summary>The operator left: the row stays as offline while offline operators are shown, else it goes.</summary>
    Private Sub SetOffline(ByVal O As clsOperatorListView)
        If Not blnShowOfflineOperators Then
            Me.Remove(O)
            Exit Sub
        End If
        O.Connection = 0
        O.Status = clsServer.opStatus.Offline
        O.CurrentChats = 0
        O.IsTyping = False
        O.IsChattingToMe = False
        O.IsWaitingForMe = False
        ' Stamps LastSeen.
        O.Removed = True
        SetVisible(O)
    End Sub

    Private Sub SetVisibility()
        Try
            For Each O As clsOperatorListView In Me
                SetVisible(O)
            Next
        Catch ex As Exception
            SystemError("colOperatorsListView.SetVisibility", "")
        End Try
    End Sub

    Private Sub SetVisible(ByVal O As clsOperatorListView)
        Dim Show As Boolean = True
        If O.Connection = 0 AndAlso Not blnShowOfflineOperators Then Show = False
        If blnShowOnlineOperatorsOnly AndAlso O.Status <> clsServer.opStatus.Online Then Show = False
        If blnShowOnlyMyGroup AndAlso WhosOn IsNot Nothing Then
            Dim MyGroup As String = WhosOn.MyConnectedUser.GroupName
            If MyGroup.Length > 0 AndAlso Not String.Equals(O.GroupName, MyGroup, StringComparison.OrdinalIgnoreCase) Then Show = False
        End If
        If strSearchText.Length > 0 Then
            If Not (HasText(O.FullName) OrElse HasText(O.UserName) OrElse (blnForTransfer AndAlso HasText(O.Skills))) Then Show = False
        End If
        O.IsVisible = Show
    End Sub

    Private Function HasText(ByVal Text As String) As Boolean
        Return Text IsNot Nothing AndAlso Text.IndexOf(strSearchText, StringComparison.CurrentCultureIgnoreCase) >= 0
    End Function

    Private Function IsMe(ByVal UserName As String) As Boolean
        Return WhosOn IsNot Nothing AndAlso String.Equals(UserName, WhosOn.MyConnectedUser.UserName, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function FindOperator(ByVal UserName As String) As clsOperatorListView
        For Each O As clsOperatorListView In Me
            If String.Equals(O.UserName, UserName, StringComparison.OrdinalIgnoreCase) Then Return O
        Next
        Return Nothing
    End Function

End Class
