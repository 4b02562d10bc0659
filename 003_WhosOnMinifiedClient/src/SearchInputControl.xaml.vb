' A WPF search box whose XAML binds to the control itself, with changes reported through
' PropertyChanged. Text in txtSearch is trimmed and raised as SearchRequested when Enter is
' pressed, from the search and clear click handlers, or on each key release when key-press
' searching is on. The watermark shows only while the box is blank and unfocused, so each text,
' mouse and focus event re-raises its visibility for the bindings to re-read. A toggle switches
' between all and any matching, kept in blnAll and signalled by AllAnyChanged.
Imports System.ComponentModel

Public Class SearchInputControl
    Implements INotifyPropertyChanged

    Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Event SearchRequested(Text As String)
    Event AllAnyChanged()

    Dim strSearchText As String = ""
    Dim strToolTip As String = DefaultTextStrings.Search
    Dim blnSearchOnKeyPress As Boolean
    Dim HasFocus As Boolean
    Dim intMargin As Integer = 5
    Dim blnAllAny As Boolean
    Dim blnAll As Boolean
    Public Property ClearTooltipText As String = TextString("Clear", "Clear", "", "", "")

    Public Sub New()
        InitializeComponent()
        ' Setting the DataContext to the control lets its own XAML bindings resolve against these
        ' properties.
        Me.DataContext = Me
    End Sub

    ReadOnly Property BorderMargin As Thickness
        Get
            Return New Thickness(intMargin)
        End Get
    End Property


    ReadOnly Property AllEnabled As Boolean
        Get
            Return blnAll
        End Get
    End Property

    Property AllAnyButtonEnabled As Boolean
        Get
            Return blnAllAny
        End Get
        Set(value As Boolean)
            blnAllAny = value
            ' The notification names the derived visibility property, since bindings read that
            ' rather than the flag itself.
            FirePropertyChanged("AllAnyButtonVisibility")
        End Set
    End Property
    ReadOnly Property AllAnyButtonVisibility As Visibility
        Get
            If blnAllAny Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ReadOnly Property CornerRadius As Integer
        Get
            Return Globals.MyTheme.CornerRadius
        End Get
    End Property

    Property SearchMargin As Integer
        Get
            Return intMargin
        End Get
        Set(value As Integer)
            ' An equal value raises nothing; a new value such as 8 makes BorderMargin a Thickness
            ' of 8 on all four sides.
            If value <> intMargin Then
                intMargin = value
                FirePropertyChanged("BorderMargin")
            End If
        End Set
    End Property

    Property SearchText As String
        Get
            ' Only the getter trims, so "  abc " reads back as "abc", while the setter compares
            ' against the untrimmed stored value.
            Return strSearchText.Trim
        End Get
        Set(value As String)
            If strSearchText <> value Then
                strSearchText = value
                txtSearch.Text = strSearchText
            End If
        End Set
    End Property

    Property ToolTipText As String
        Get
            Return strToolTip
        End Get
        Set(value As String)
            strToolTip = value
        End Set
    End Property

    ReadOnly Property WaterMarkVisibility As Visibility
        Get
            ' Whitespace-only text counts as empty, so "   " still shows the watermark once focus
            ' leaves.
            If txtSearch.Text.Trim.Length = 0 And HasFocus = False Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Property KeyPressSearchEnabled As Boolean
        Get
            Return blnSearchOnKeyPress
        End Get
        Set(value As Boolean)
            blnSearchOnKeyPress = value
        End Set
    End Property

#Region "Private Methods"
#Region "Search"
    Private Sub DoSearch()
        Try
            FirePropertyChanged("WaterMarkVisibility")
            ' The trimmed text is stored so btnClear_Click can tell whether a non-empty search was
            ' last raised.
            strSearchText = txtSearch.Text.Trim
            RaiseEvent SearchRequested(strSearchText)
        Catch ex As Exception
            ' An exception thrown by a SearchRequested handler also lands here and is passed to
            ' SystemError with this method's name.
            SystemError("SearchInputControl.DoSearch", "")
        End Try
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        FirePropertyChanged("WaterMarkVisibility")

    End Sub

    Private Sub txtSearch_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles txtSearch.MouseDown
        FirePropertyChanged("WaterMarkVisibility")
    End Sub

    Private Sub txtSearch_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtSearch.GotFocus
        HasFocus = True
        FirePropertyChanged("WaterMarkVisibility")
    End Sub

    Private Sub txtSearch_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSearch.LostFocus
        HasFocus = False
        FirePropertyChanged("WaterMarkVisibility")
    End Sub

    Private Sub BtnSearch_Click(sender As Object, e As RoutedEventArgs)
        DoSearch()
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyDown
        ' Both comparisons test the same key, so only Enter starts a search here.
        If e.Key = System.Windows.Input.Key.Enter Or e.Key = Windows.Input.Key.Enter Then
            DoSearch()
        End If
    End Sub

    ''' <summary>
    ''' Enter is excluded because KeyDown has already searched on it, which avoids a second search
    ''' per press.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyUp
        ' On KeyUp the typed character is already in the box.
        If blnSearchOnKeyPress = True And e.Key <> System.Windows.Input.Key.Enter Then
            DoSearch()
        End If
    End Sub
#End Region

    Sub FirePropertyChanged(name As String)
        Try
            ' Exceptions from PropertyChanged subscribers are swallowed so a binding failure
            ' cannot break the caller.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub BtnAllAny_Click(sender As Object, e As RoutedEventArgs)
        ' IsChecked is a nullable Boolean, and a null value falls into the "Any" branch.
        If btnAllAny.IsChecked Then
            blnAll = True
            btnAllAny.Content = DefaultTextStrings.All
        Else
            blnAll = False
            btnAllAny.Content = "Any"
        End If
        RaiseEvent AllAnyChanged()
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs)
        txtSearch.Clear()
        ' After searching "abc", clearing raises SearchRequested(""), while clearing a box that
        ' was never searched raises nothing.
        If Not String.IsNullOrEmpty(strSearchText) Then
            DoSearch()
        End If
    End Sub
#End Region

End Class
