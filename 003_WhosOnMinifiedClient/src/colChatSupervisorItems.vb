Imports System.Collections.ObjectModel
Imports WhosOnClientCore

''' <summary>
''' Holds one of the two supervisor lists. With OnlyWaiting set it keeps chats whose
''' TalkingToConnection is 0 (waiting), otherwise chats whose TalkingToConnection is above 0
''' (active), so a chat belongs to at most one of the two lists.
''' </summary>
Public Class colChatSupervisorItems
    Inherits ObservableCollection(Of ChatSupervisorControl)
    '**************************************************************************
    '* Inherits the base collection functionality of the observable collection.
    '* Add items are added, removed or updated in collection for listing
    '* on the Real Time Screen UI
    '**************************************************************************
    Public OnlyWaiting As Boolean
    Public WhosOn As clsServer
    ''' <summary>
    ''' Caps the list at 100 controls. When the list is full, new chats are not added, but chats
    ''' already listed keep being updated and removed.
    ''' </summary>
    Private ReadOnly intMaxInView As Integer = 100
    '**************************************************************************
    '* Changes the list of the control to full grid view
    '**************************************************************************
    Public Sub SetGridView(UsingGrid As Boolean)
        On Error Resume Next
        Dim ThisRealTime As ChatSupervisorControl
        For Each ThisRealTime In Me
            ThisRealTime.UsingGrid = UsingGrid
        Next
    End Sub

    '**************************************************************************
    '* Goes through all the chatting visitor classes and sees if it needs to be
    '* added or updated. 
    '**************************************************************************
    Public Sub Update(UsingGrid As Boolean)
        Try
            ' While listen mode is off nothing is added or refreshed. The RemoveItems call at the
            ' end is skipped too, so ended chats stay listed until Remove is called.
            If ListenModeActive = False Then
                Exit Sub
            End If
            If WhosOn Is Nothing Then
                Exit Sub
            End If
            For Each kvp In WhosOn.ChattingVisitors.Dictionary

                ' The same TalkingToConnection test is used in UpdateSingleChattingVisitor and
                ' RemoveItems. Change all three together or chats will be added and removed on
                ' alternate passes.
                If OnlyWaiting Then
                    If kvp.Value.TalkingToConnection = 0 Then
                        UpdateSingleChattingVisitor(kvp.Value, UsingGrid)
                    End If
                Else
                    If kvp.Value.TalkingToConnection > 0 Then
                        UpdateSingleChattingVisitor(kvp.Value, UsingGrid)
                    End If
                End If
            Next
            ' The loop above only adds and updates, so chats that have left the server dictionary
            ' are dropped here.
            RemoveItems()
        Catch ex As System.Exception
            Globals.SystemError("ChatSupervisorViewControl.Update", "")
        End Try
    End Sub

    '**************************************************************************
    '* Goes through it's own list of Realtimes compares them to those of 
    '* ChattingVisitor objects and marks any that are in the list but have
    '* chats that have ended, or that are no longer asking for chats for removal
    '* Then Removes them
    '**************************************************************************
    Public Sub RemoveItems()
        Try
            If WhosOn Is Nothing Then
                Exit Sub
            End If
            Dim blnRemoved As Boolean
            ' Items are only flagged inside this loop because the For bounds are fixed at the
            ' start, and removing items mid-loop would shift the indexes past the end.
            For intIndex = 0 To Me.Count - 1
                Dim ThisListenChat As ChatSupervisorControl
                ThisListenChat = Me(intIndex)
                Dim ThisChattingVisitor As clsChattingVisitor
                ThisChattingVisitor = ThisListenChat.ThisChattingVisitor
                If ThisChattingVisitor Is Nothing Then
                    ThisListenChat.Removed = True
                    blnRemoved = True
                Else

                    ' Drops the control once its ChatUID is no longer known to the server, even if
                    ' the visitor object is still referenced.
                    If WhosOn.ChattingVisitors.ChattingVisitorFromChatUID(ThisChattingVisitor.ChatUID) Is Nothing Then
                        ThisListenChat.Removed = True
                        blnRemoved = True
                    Else
                        If OnlyWaiting Then
                            ' When a chat is answered it leaves the waiting list here, and the
                            ' active list picks it up on its next update. The reverse happens for
                            ' an active chat whose operator drops.
                            If ThisChattingVisitor.TalkingToConnection > 0 Or ThisChattingVisitor.IsRemoved Then
                                ThisListenChat.Removed = True
                                blnRemoved = True
                            End If
                        Else
                            If ThisChattingVisitor.TalkingToConnection = 0 Or ThisChattingVisitor.IsRemoved Then
                                ThisListenChat.Removed = True
                                blnRemoved = True
                            End If
                        End If
                    End If
                End If
            Next
            'This code removes it physically from the collection
            If blnRemoved Then
                RemoveMarkedForRemove()
            End If
        Catch ex As Exception
            Globals.SystemError("ChatSupervisorViewControl.RemoveItems", "")
        End Try
    End Sub

    '**************************************************************************
    '* Physically removes items that have been marked for removal because 
    '* they are no longer needed in the collection
    '**************************************************************************
    Private Sub RemoveMarkedForRemove()
        Try
            Dim blnMoreToRemove As Boolean
            ' The scan restarts after every RemoveAt because indexes shift. That is quadratic, but
            ' the list never grows past the cap of 100.
            Do
                blnMoreToRemove = False
                For intIndex = 0 To Me.Count - 1
                    Dim ThisChattingVisitor As ChatSupervisorControl
                    ThisChattingVisitor = Me(intIndex)
                    If ThisChattingVisitor.Removed Then
                        Me.RemoveAt(intIndex)
                        blnMoreToRemove = True
                        Exit For
                    End If
                Next
            Loop Until blnMoreToRemove = False
        Catch ex As Exception
            Globals.SystemError("ChatSupervisorViewControl.RemoveMarkedForRemove", "")
        End Try
    End Sub

    '**************************************************************************
    '* Finds the control in the list that belongs to the chatting visitor,
    '* or Nothing if there isn't one yet.
    '**************************************************************************
    Private Function FindControl(ThisChattingVisitor As clsChattingVisitor) As ChatSupervisorControl
        Try
            For Each ThisListenChat In Me
                ' Matches by object reference, not ChatUID. A different visitor object with the
                ' same ChatUID is not found and would get its own control.
                If ThisListenChat.ThisChattingVisitor Is ThisChattingVisitor Then
                    Return ThisListenChat
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Globals.SystemError("ChatSupervisorViewControl.UpdateSingleChattingVisitor", "")
            Return Nothing
        End Try
    End Function

    '**************************************************************************
    '* Finds where the chatting visitor is in the list of chatting visitors
    '* and then updates it or adds it if it doesn't exist yet.
    '**************************************************************************
    Public Sub UpdateSingleChattingVisitor(ThisChattingVisitor As clsChattingVisitor, UsingGrid As Boolean)
        Try
            ' Chats belonging to other operators are never listed.
            If ThisChattingVisitor.IsOtherOperator Then Exit Sub
            Dim ThisListenChat As ChatSupervisorControl
            ThisListenChat = FindControl(ThisChattingVisitor)
            If OnlyWaiting Then
                If ThisChattingVisitor.TalkingToConnection > 0 Then
                    ' In a single-line If the part after the colon is also conditional, so
                    ' RemoveMarkedForRemove only runs when a control was flagged.
                    If Not ThisListenChat Is Nothing Then ThisListenChat.Removed = True : RemoveMarkedForRemove()
                    Exit Sub
                End If
            Else
                If ThisChattingVisitor.TalkingToConnection = 0 Then
                    If Not ThisListenChat Is Nothing Then ThisListenChat.Removed = True : RemoveMarkedForRemove()
                    Exit Sub
                End If
            End If
            If ThisListenChat Is Nothing Then
                ' CanMonitor is only checked when a control is added. RemoveItems does not test
                ' it, so a listed chat stays listed even if it later cannot be monitored.
                If Me.Count < intMaxInView Then
                    If ThisChattingVisitor.CanMonitor Then
                        ThisListenChat = New ChatSupervisorControl
                        ThisListenChat.WhosOn = WhosOn
                        ThisListenChat.ThisChattingVisitor = ThisChattingVisitor
                        ' New controls take the current view mode so they match the controls
                        ' already listed.
                        ThisListenChat.UsingGrid = UsingGrid
                        Me.Add(ThisListenChat)
                    End If
                End If
            End If
            If Not ThisListenChat Is Nothing Then
                ThisListenChat.Update()
            End If
        Catch ex As Exception
            Globals.SystemError("ChatSupervisorViewControl.UpdateSingleChattingVisitor", "")
        End Try
    End Sub

End Class
