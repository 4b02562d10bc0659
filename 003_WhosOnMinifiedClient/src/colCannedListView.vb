' Rebuilds an observable list of canned-response rows for one chatting visitor from the shared
' CannedResponses store. When the visitor has search terms, every response available to the
' visitor's site that matches them is copied in store order. With no search terms, it shows the
' most used responses instead, most sent first. Each match becomes a new
' clsCannedResponseListView, and any exception is reported through SystemError.
Imports System.Collections.ObjectModel
Imports WhosOnClientCore

Public Class colCannedListView
    Inherits ObservableCollection(Of clsCannedResponseListView)

    Public Sub Update(ThisChattingVisitor As clsChattingVisitor, HasAllKeywords As Boolean)
        Try
            ' Clearing first means an early exit leaves an empty list rather than stale rows.
            Me.Clear()

            If ThisChattingVisitor Is Nothing Then Exit Sub
            If CannedResponses Is Nothing Then Exit Sub

            Dim blnAllResponses As Boolean
            ' No search text, whether Nothing or an empty collection, switches to the most-used
            ' listing.
            If ThisChattingVisitor.CannedSearchText Is Nothing Then blnAllResponses = True
            If ThisChattingVisitor.CannedSearchText IsNot Nothing AndAlso ThisChattingVisitor.CannedSearchText.Count = 0 Then blnAllResponses = True
            Dim cre As clsCannedResponseListView
            Dim CR As clsCannedResponse

            Dim ThisSiteKey As String = ""
            If ThisChattingVisitor.Site IsNot Nothing Then ThisSiteKey = ThisChattingVisitor.Site.SiteKey

            Dim i As Integer
            If Not blnAllResponses Then

                Dim blnFound As Boolean
                For i = 0 To CannedResponses.Responses.Count - 1
                    CR = CannedResponses.Responses(i)
                    ' An empty site key means the visitor has no site, and then every response
                    ' passes the site filter.
                    If CR.AvailableForSite(ThisSiteKey) Or ThisSiteKey.Length = 0 Then
                        ' HasAllKeywords chooses between ContainsAllKeywords and ContainsKeywords
                        ' on the same search text. This branch puts no limit on the number of
                        ' rows.
                        If Not HasAllKeywords Then
                            blnFound = CR.ContainsKeywords(ThisChattingVisitor.CannedSearchText)
                        Else
                            blnFound = CR.ContainsAllKeywords(ThisChattingVisitor.CannedSearchText)
                        End If
                        If blnFound Then
                            cre = New clsCannedResponseListView
                            cre.ID = CR.ID
                            cre.Response = CR.Response
                            cre.SkillID = CR.SkillID
                            cre.Subject = CR.Subject

                            cre.Attachment = CR.Attachments
                            cre.SentCount = CR.SentCount
                            cre.SentLast = CR.SentLast

                            Me.Add(cre)
                        End If
                    End If
                Next
            Else

                Dim lstCRs As New List(Of String)
                For i = 0 To CannedResponses.Responses.Count - 1
                    CR = CannedResponses.Responses(i)
                    If CR.AvailableForSite(ThisSiteKey) Or ThisSiteKey.Length = 0 Then
                        If CR.Response.Length > 0 Then
                            ' Only responses sent at least once are ranked, so unsent ones never
                            ' appear in this listing.
                            If CR.SentCount > 0 Then

                                lstCRs.Add(CR.SentCount.ToString("0000") & CR.SentLast.ToString("yyyyMMddHHmmss") & ":" & CR.ID)

                            End If
                        End If 'response at all
                    End If 'site
                Next

                If lstCRs.Count > 0 Then

                    lstCRs.Sort()
                    Dim strID As String

                    ' Walking the ascending sort backwards yields the highest count first, and for
                    ' equal counts the latest send first. Each key is a four-digit count, a
                    ' 14-digit timestamp and a colon, 19 characters in all, so Mid from position
                    ' 20 recovers the ID.
                    For i = lstCRs.Count - 1 To 0 Step -1
                        strID = Mid(lstCRs(i), 20)
                        CR = CannedResponses.ResponseFromID(strID)
                        If CR IsNot Nothing Then
                            cre = New clsCannedResponseListView
                            cre.ID = CR.ID
                            cre.Response = CR.Response
                            cre.SkillID = CR.SkillID
                            cre.Subject = CR.Subject

                            cre.Attachment = CR.Attachments
                            cre.SentCount = CR.SentCount
                            cre.SentLast = CR.SentLast

                            Me.Add(cre)
                        End If

                        ' The cap of 20 rows is checked after every key, including keys whose ID
                        ' no longer resolves.
                        If Me.Count >= 20 Then Exit For

                    Next

                End If

            End If

        Catch ex As Exception
            SystemError("colCannedListView.Update", "")
        End Try
    End Sub

End Class
