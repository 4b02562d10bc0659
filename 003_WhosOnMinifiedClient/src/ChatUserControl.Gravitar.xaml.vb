' Downloads the chatting visitor's avatar image from its URL, saves it to the visitor's file path
' and raises a change for the visitor icon. A shared in-progress flag and a per-visitor requested
' flag together stop the download from running more than once.
Imports System.Printing
Imports System.Windows.Media.Animation
Imports Markdig
Imports FontAwesome5
Imports GemBox.Document
Imports GemBox.Spreadsheet
Imports Microsoft.Win32
Imports Lorlaro.WhosOn.Core
Imports Lorlaro.WhosOn.Module
Imports Lorlaro.WhosOn.Office365
Imports WhosOn.Common
Imports WhosOn.Common.Constants.JsonKey
Imports WhosOnFastviewer.MSRDPInterop
Imports WhosOnMinifiedClient.ChatTagPickerPopup


Imports System.Web
Imports System.Net
Imports System.Net.Http
Imports System.IO
Partial Public Class ChatUserControl

    Async Sub GetGravitar()
        Try
            ' This flag blocks a second call while an earlier download is still waiting at an
            ' Await.
            If blnGettingGravitar Then Return

            If ThisChattingVisitor Is Nothing Then Return
            If ThisChattingVisitor.ContactGravitarRequested Then Return

            ' The requested flag is set before any network call, so a failed or non-OK download is
            ' never retried for this visitor.
            ThisChattingVisitor.ContactGravitarRequested = True
            blnGettingGravitar = True

            Using httpClient As HttpClient = New HttpClient()

                Dim gavatarFilePath As String = ThisChattingVisitor.ContactGravitarFileName

                Dim gravatarUrl As String = ThisChattingVisitor.ContactGravitarURL

                Using responseMessage As HttpResponseMessage = Await httpClient.GetAsync(gravatarUrl)

                    ' Any status other than OK leaves the file and ContactGravitarExists
                    ' unchanged.
                    If responseMessage.StatusCode = HttpStatusCode.OK Then

                        Using content As HttpContent = responseMessage.Content

                            Dim stream As Byte() = Await content.ReadAsByteArrayAsync()
                            If stream IsNot Nothing Then

                                Try

                                    ' Any existing file is removed first, and the new bytes are
                                    ' then written with append set to False.
                                    If My.Computer.FileSystem.FileExists(gavatarFilePath) Then
                                        My.Computer.FileSystem.DeleteFile(gavatarFilePath)
                                    End If

                                    My.Computer.FileSystem.WriteAllBytes(gavatarFilePath, stream, False)
                                    ' This is reached only after the write succeeds. A file error
                                    ' falls into the empty Catch, so the flag keeps its old value.
                                    ThisChattingVisitor.ContactGravitarExists = True

                                    ' for operator chat, the visitor image doesn't refresh in the operator chat lines by itself,
                                    ' so the timer is started to force that refresh.

                                    FirePropertyChanged("VisitorIcon")
                                    If ThisChattingVisitor.IsOtherOperator Then
                                        GravitarGotTimer.Start()
                                    End If

                                Catch
                                End Try
                            End If

                        End Using
                    End If
                End Using
            End Using

            ' Both this path and the outer Catch clear the flag, so later calls for other visitors
            ' can proceed.
            blnGettingGravitar = False
        Catch
            blnGettingGravitar = False
        End Try
    End Sub

End Class
