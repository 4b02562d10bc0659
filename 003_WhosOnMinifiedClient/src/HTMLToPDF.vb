Imports GemBox.Document

Public Class HTMLToPDF

    Const GemboxLicense As String = "YOUR-GEMBOX-DOCUMENT-LICENSE-KEY"

    ''' <summary>
    ''' Returns "OK" or a string starting with "Error" instead of throwing. A PageSize other than
    ''' A4, A5 or Letter keeps the loader's default paper.
    ''' </summary>
    Public Shared Function CreatePDFFromHTML(HTML As String, PDFFile As String, Optional HeaderHTML As String = "", Optional FooterHTML As String = "", Optional PageSize As String = "A4") As String
        Try
            ' Nothing in HTML or PDFFile throws here, which the Catch turns into an "Error:"
            ' result.
            If HTML.Length = 0 Then Return "Error: No HTML"
            If PDFFile.Length = 0 Then Return "Error: Not output file"
            If PageSize.Length = 0 Then PageSize = "A4"

            ComponentInfo.SetLicense(GemboxLicense)

            Dim Doc As DocumentModel

            Using HTMLStream As New IO.MemoryStream

                Dim buffer As New IO.StreamWriter(HTMLStream)

                buffer.Write(HTML)
                buffer.Flush()
                ' Rewinds the stream so Load reads the flushed HTML from the start.
                HTMLStream.Position = 0

                Doc = DocumentModel.Load(HTMLStream, New HtmlLoadOptions() With {.PreserveUnsupportedFeatures = True})

            End Using

            ' Only the first section gets the paper type and zero margins.
            Select Case PageSize

                Case "A4"
                    Doc.Sections(0).PageSetup.PaperType = PaperType.A4
                Case "A5"
                    Doc.Sections(0).PageSetup.PaperType = PaperType.A5
                Case "Letter"
                    Doc.Sections(0).PageSetup.PaperType = PaperType.Letter

            End Select

            Dim margins = Doc.Sections(0).PageSetup.PageMargins

            ' Set custom page margins.
            margins.Left = 0
            margins.Right = 0
            margins.Top = 0
            margins.Bottom = 0

            ' Save as PDF.

            If My.Computer.FileSystem.FileExists(PDFFile) Then My.Computer.FileSystem.DeleteFile(PDFFile)
            Doc.Save(PDFFile)

            If My.Computer.FileSystem.FileExists(PDFFile) Then
                Return "OK"
            Else
                Return "Error: Could not create"
            End If

        Catch
            Return "Error:" & Err.Description
        End Try

    End Function

End Class
