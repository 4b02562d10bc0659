' Rebuilds the keyword list from the given clsChatKeyword list, one clsKeywordListView row per
' keyword in order. Nothing leaves the list empty, and exceptions go to SystemError.
Imports System.Collections.ObjectModel
Imports WhosOnClientCore

Public Class colKeywordsListView
    Inherits ObservableCollection(Of clsKeywordListView)

    Public Sub Update(Keywords As List(Of clsChatKeyword))
        Try
            Me.Clear()

            If Keywords Is Nothing Then Exit Sub

            For Each KW In Keywords
                Dim lvi As New clsKeywordListView

                lvi.Keyword = KW.Word
                lvi.HasCanned = KW.HasCannedResponse

                Me.Add(lvi)
            Next

        Catch ex As Exception
            SystemError("colCannedListView.Update", "")
        End Try
    End Sub
End Class
