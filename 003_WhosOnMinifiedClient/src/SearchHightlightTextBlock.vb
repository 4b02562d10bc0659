' Highlights the first case-insensitive occurrence of SearchText inside the block's text by
' rebuilding its Inlines as plain, highlighted and plain runs whenever SearchText changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Public Class SearchHightlightTextBlock
    Inherits TextBlock

    ''' <summary>
    ''' Each change of SearchText calls OnDataChanged, which receives the new value through
    ''' e.NewValue.
    ''' </summary>
    Public Shared ReadOnly SearchTextProperty As DependencyProperty = DependencyProperty.Register("SearchText", GetType(String), GetType(SearchHightlightTextBlock), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnDataChanged)))

    Public Property SearchText As String
        Get
            Return DirectCast(Me.GetValue(SearchTextProperty), String)
        End Get
        Set(value As String)
            Me.SetValue(SearchTextProperty, value)
        End Set
    End Property

    Private Shared Sub OnDataChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim uit As TextBlock = DirectCast(source, TextBlock)
            If uit.Text.Length = 0 Then Exit Sub 'prevents the "null" match

            Dim upperText As String = uit.Text.ToUpper
            ' A null search becomes empty; an empty search finds index 0, so every character lands
            ' in the third run and nothing shows highlighted.
            Dim findText As String = If(DirectCast(e.NewValue, String), "").ToUpper
            ' Example: Text "Hello" and search "LL" give index 2, producing runs "He", "ll"
            ' highlighted, and "o".
            Dim index As Integer = upperText.IndexOf(findText)

            If index <> -1 Then
                Dim txt1 = uit.Text.Substring(0, index)
                Dim txt2 = uit.Text.Substring(index, findText.Length)
                Dim txt3 = uit.Text.Substring(index + findText.Length, uit.Text.Length - (index + findText.Length))

                uit.Inlines.Clear()

                Dim run As New Run
                run.Text = txt1
                uit.Inlines.Add(run)

                run = New Run
                run.Background = MyTheme.HighlightBackground
                run.Foreground = MyTheme.HighlightForeground
                run.Text = txt2
                uit.Inlines.Add(run)

                run = New Run
                run.Text = txt3
                uit.Inlines.Add(run)
            Else
                ' Text is copied before clearing because Clear removes the inlines that Text is
                ' built from; this also drops any earlier highlight.
                Dim plain As String = uit.Text
                uit.Inlines.Clear()
                uit.Inlines.Add(New Run(plain))
            End If
        Catch
        End Try
    End Sub
End Class
