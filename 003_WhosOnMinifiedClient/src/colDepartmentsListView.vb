' Holds the rows of a chatting visitor's transfer list, merging skills, transfer queues and
' connected-user departments into one observable collection. Each update method looks up a row by
' name in a private dictionary and adds any missing row to both the dictionary and the list. It
' then refreshes that row's counts, status and visibility in place, so repeated refreshes update
' existing rows instead of duplicating them. A shared flag keeps the update methods from
' overlapping, and the two ShowAll properties decide whether rows that are not Online are hidden.
' Errors are passed to SystemError and otherwise swallowed.
Imports System.Collections.ObjectModel
Imports WhosOnClientCore
Imports System.Net.Http
Public Class colDepartmentsListView
    Inherits ObservableCollection(Of clsDepartmentListView)

    Private blnShowAllSkills As Boolean
    Private blnShowAllDepartments As Boolean
    ''' <summary>
    ''' Fixed at construction; its RequiredSkillIDs decide once whether skill rows can be marked
    ''' required.
    ''' </summary>
    Private ReadOnly ThisChattingVisitor As clsChattingVisitor
    Private ReadOnly blnChattingVisitorHasSkills As Boolean
    ''' <summary>
    ''' Keyed by each row's Department text, after the empty-name and %20 handling, and kept
    ''' alongside the list so lookups avoid scanning it.
    ''' </summary>
    Private ReadOnly Lookup As Dictionary(Of String, clsDepartmentListView)

    Public Sub New(ByVal ForChattingVisitor As WhosOnClientCore.clsChattingVisitor)
        Try
            ThisChattingVisitor = ForChattingVisitor
            ' A non-empty RequiredSkillIDs enables required marking in UpdateForSkills; otherwise
            ' IsRequired stays False on every row.
            If ThisChattingVisitor.RequiredSkillIDs.Length > 0 Then blnChattingVisitorHasSkills = True
            Lookup = New Dictionary(Of String, clsDepartmentListView)
        Catch ex As Exception
            SystemError("colDepartmentsListView.New", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown name instead of throwing.
    ''' </summary>
    Public Function ItemByName(ByVal Name As String) As clsDepartmentListView
        If Lookup.ContainsKey(Name) = False Then
            ItemByName = Nothing
        Else
            ItemByName = Lookup.Item(Name)
        End If
    End Function
    Public Property ShowAllSkills As Boolean
        Get
            ShowAllSkills = blnShowAllSkills
        End Get
        Set(value As Boolean)
            ' Only a real change reapplies visibility. Showing all makes every row visible;
            ' otherwise only Online rows stay visible. The loop covers every row in the
            ' collection, not just skill rows.
            If value <> blnShowAllSkills Then
                Try
                    blnShowAllSkills = value
                    For Each Skill In Me
                        If blnShowAllSkills = True Then
                            Skill.IsVisible = True
                        Else
                            Skill.IsVisible = Skill.Status = clsServer.opStatus.Online
                        End If
                    Next
                Catch ex As Exception
                    SystemError("colDepartmentListView.ShowAllSkills", "")
                End Try
            End If
        End Set
    End Property
    Public Property ShowAllDepartments As Boolean
        Get
            ShowAllDepartments = blnShowAllDepartments
        End Get
        Set(value As Boolean)
            Try
                If value <> blnShowAllDepartments Then
                    blnShowAllDepartments = value
                    ' This also walks every row, including skill, queue and transfer-to-all rows,
                    ' so turning it off hides any row whose status is not Online.
                    For Each Dept In Me
                        If blnShowAllDepartments = True Then
                            Dept.IsVisible = True
                        Else
                            Dept.IsVisible = Dept.Status = clsServer.opStatus.Online
                        End If
                    Next
                End If
            Catch ex As Exception
                SystemError("colDepartmentListView.ShowAllDepartments", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Set for the length of any update. An update called while another is running returns at once,
    ''' and Finally clears the flag so a failed update does not block later ones.
    ''' </summary>
    Private blnFilling As Boolean

    Public Sub UpdateForSkills(ByVal S As colUserSkills)
        Try
            If blnFilling = True Then Exit Sub
            blnFilling = True
            For Each Skill In S.Dictionary
                With Skill.Value
                    ' Root skills are skipped and get no row.
                    If .IsRoot = False Then
                        Dim X = FindDepartment(.Name)
                        If X Is Nothing Then
                            X = New clsDepartmentListView
                            X.Department = .Name
                            X.IsSkill = True
                            X.ID = .ID
                            If blnChattingVisitorHasSkills = True Then
                                ' A new row is required when the visitor's RequiredSkillsList
                                ' contains this skill's ID; this is decided only when the row is
                                ' first created.
                                X.IsRequired = ThisChattingVisitor.RequiredSkillsList.Contains(.ID)
                            End If
                            AddLookup(X)
                            Me.Add(X)
                        End If
                        X.OnlineCount = .UsersOnLine
                        X.ConnectedCount = .UsersConnected
                        ' A skill with at least one user online is Online, e.g. 2 online of 5
                        ' connected shows 2/5 with the online border. Zero online gives Offline,
                        ' and the row is hidden unless ShowAllSkills is set.
                        If .UsersOnLine > 0 Then
                            X.Status = clsServer.opStatus.Online
                        Else
                            X.Status = clsServer.opStatus.Offline
                        End If
                        If blnShowAllSkills = True Then
                            X.IsVisible = True
                        Else
                            X.IsVisible = X.Status = clsServer.opStatus.Online
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
            SystemError("colDepartmentsListView.UpdateForSkills", "")
        Finally
            blnFilling = False
        End Try
    End Sub
    ''' <summary>
    ''' Rows use the queue name as key and the queue number as ID. The counts hold the current queue
    ''' length over the maximum, e.g. 4 waiting with a maximum of 20 reads 4/20.
    ''' </summary>
    Public Sub UpdateForQueues()
        If blnFilling Then Exit Sub
        blnFilling = True

        Try
            For Each Queue In ThisChattingVisitor.Site.TransferQueues
                Dim D = FindDepartment(Queue.Name)
                If D Is Nothing Then
                    D = New clsDepartmentListView
                    D.Department = Queue.Name
                    D.ID = Queue.Number
                    AddLookup(D)
                    Me.Add(D)
                End If
                D.OnlineCount = Queue.CurrentQueueCount
                D.ConnectedCount = Queue.MaxInQueue
                ' Open and QueueDisabled both count as Online and NoOperator as Offline; any other
                ' status keeps the row's previous status. Visibility is not changed here.
                Select Case Queue.Status
                    Case TransferQueue.TransferQueueStatus.Open
                        D.Status = clsServer.opStatus.Online
                    Case TransferQueue.TransferQueueStatus.QueueDisabled
                        D.Status = clsServer.opStatus.Online
                    Case TransferQueue.TransferQueueStatus.NoOperator
                        D.Status = clsServer.opStatus.Offline
                End Select
            Next
        Catch ex As Exception
            SystemError("colDepartmentsListView.UpdateForQueues", "")
        Finally
            blnFilling = False
        End Try
    End Sub
    Public Sub Update(ByVal pListOfDepts As dctConnectedUserDepartments)
        Try
            If blnFilling = True Then Exit Sub
            blnFilling = True
            ' The transfer-to-all row is created on the first call and reused afterwards. It is
            ' Online when any department has someone online, otherwise Busy.
            Dim All = FindDepartment(DefaultTextStrings.TransferToAll)
            If All Is Nothing Then
                All = New clsDepartmentListView
                All.Department = DefaultTextStrings.TransferToAll
                All.All = True
                AddLookup(All)
                Me.Add(All)
            End If
            If pListOfDepts.SomeOnline = True Then
                All.Status = clsServer.opStatus.Online
            Else
                All.Status = clsServer.opStatus.Busy
            End If
            Dim Department As clsConnectedUserDepartment
            For Each D In pListOfDepts.Dictionary
                Department = D.Value
                Dim X = FindDepartment(Department.DepartmentName)
                If X Is Nothing Then
                    X = New clsDepartmentListView
                    X.Department = Department.DepartmentName
                    AddLookup(X)
                    Me.Add(X)
                End If
                ' Departments with nobody online become Busy rather than Offline, so they get the
                ' busy brush, and they are hidden unless ShowAllDepartments is set.
                If Department.SomeOnline = True Then
                    X.Status = clsServer.opStatus.Online
                Else
                    X.Status = clsServer.opStatus.Busy
                End If
                If blnShowAllDepartments = True Then
                    X.IsVisible = True
                Else
                    X.IsVisible = X.Status = clsServer.opStatus.Online
                End If
            Next
        Catch ex As Exception
            SystemError("colDepartmentsListView.Update", "")
        Finally
            blnFilling = False
        End Try
    End Sub
    ''' <summary>
    ''' Adds the row under its Department text unless that key already exists, in which case the
    ''' earlier row is kept. Returns False only if Add throws.
    ''' </summary>
    Private Function AddLookup(ByVal ThisDept As clsDepartmentListView) As Boolean
        Try
            If Lookup.ContainsKey(ThisDept.Department) = False Then
                Lookup.Add(ThisDept.Department, ThisDept)
                Return True
            End If
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when the name is absent or when the lookup throws, e.g. for a Nothing key.
    ''' </summary>
    Private Function FindDepartment(ByVal Department As String) As clsDepartmentListView
        Try
            Dim D As clsDepartmentListView = Nothing
            If Lookup.TryGetValue(Department, D) Then
                Return D
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it or observe its errors. It requests queue.js from the
    ''' licence gateway, passing the site's domain and the server auth string as query values; any
    ''' exception is passed to SystemError.
    ''' </summary>
    Public Async Sub UpdateQueueStats()
        Try
            Using HttpClient As HttpClient = New HttpClient 'first thing is we fire anther async and wait for that to return before caontinuing
                Await HttpClient.GetAsync(String.Format("{0}/queue.js?d={1}&a={2}", ThisServer.ServerLicence.GatewayAddress, ThisChattingVisitor.Site.Domain, ThisServer.WhosOnServerAuthString))
            End Using
        Catch ex As Exception
            SystemError("colDepartmentsListView.UpdateQueueStats", "")
        End Try
    End Sub
End Class
