' Styles and labels group rows in a C1 FlexGrid. For group rows only, the cell factory sets border
' rounding and padding, the row height, the theme background and a bold font. It then always lets
' the base factory build the content. The converter takes a group row passed as the binding
' parameter and turns it into a heading with a field label, the group's value and its item count.
' In every other case it returns the value unchanged.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Data
Imports C1.WPF.FlexGrid
Imports WhosOnClientCore

Public Class clsFlexGridCellFactory
    Inherits CellFactory
    ' https://www.grapecity.com/en/help/wpf/controls/flexgrid/c1-wpf-flexgrid/conditional-formatting

    Public Sub New()


    End Sub


    ''' <summary>
    ''' Runs for every cell the grid renders. Non-group rows go straight to the base call in
    ''' Finally, so the styling here only adds to the default content and never replaces it.
    ''' </summary>
    Public Overrides Sub CreateCellContent(Grid As C1FlexGrid, bdr As Controls.Border, rng As CellRange)
        Try
            ' no need to call base class if bdr.Child is set here:
            Dim Row As Row = Grid.Rows(rng.Row)

            If TypeOf Row Is GroupRow Then

                Dim GroupRow As GroupRow = Nothing
                GroupRow = CType(Row, GroupRow)
                If GroupRow IsNot Nothing Then
                    ' The styling is applied again each time a cell of the row is created. The
                    ' height of 28 and the 3-unit padding are fixed here, while the radius and
                    ' background come from the theme.
                    bdr.CornerRadius = New CornerRadius(MyTheme.CornerRadius)
                    bdr.Padding = New Thickness(3, 3, 3, 3)
                    GroupRow.Height = 28
                    GroupRow.Background = MyTheme.SideViewBackground
                    GroupRow.CellStyle.FontWeight = FontWeights.Bold

                End If

            End If

        Catch
            ' do nothing;
        Finally
            ' if we didn't handle content, call base class:
            MyBase.CreateCellContent(Grid, bdr, rng)
        End Try

    End Sub


End Class

Public Class clsFlexGridGroupHeaderConverter
    Implements IValueConverter
    ' ------- flexgrid converter used in coverting heading to display for things like visits
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) _
        As Object Implements IValueConverter.Convert

        ' Any exception inside the block is swallowed, and the binding then falls back to the
        ' unchanged input value.
        Try
            Dim Row As GroupRow = TryCast(parameter, GroupRow)
            Dim Group As CollectionViewGroup = Row.Group

            If Group IsNot Nothing Then
                If Row IsNot Nothing AndAlso targetType = GetType(String) Then
                    ' The group description at the row's Level is the one this row was grouped by,
                    ' so nested group levels each get their own label.
                    Dim pgd As PropertyGroupDescription = TryCast(Row.Grid.CollectionView.GroupDescriptions(Row.Level), PropertyGroupDescription)
                    If pgd IsNot Nothing Then
                        ' get property name and convert to human readable text (remove Text from type)
                        Dim PropertyText As String = pgd.PropertyName
                        ' Known grouping properties map to short labels and unknown names are
                        ' shown as they are. GroupHeading maps to empty, so those headers carry no
                        ' label prefix.
                        Select Case PropertyText
                            Case "VisitorTypeText" : PropertyText = "Type"

                            Case "TimeOnSite" : PropertyText = "Mins"

                            Case "VisitStart" : PropertyText = "Time"

                            Case "Pages" : PropertyText = "Views"

                            Case "GeoIP" : PropertyText = "Location"

                            Case "SearchEngine" : PropertyText = "Referrer"

                            Case "GroupHeading" : PropertyText = ""

                        End Select

                        ' format header
                        Dim str As String = IIf(PropertyText.Length > 0, PropertyText & ": ", "").ToString() + Group.Name.ToString()
                        ' Grouping by VisitStart with group name 10:00 and 3 items gives "Time:
                        ' 10:00 (3 " followed by the plural item text and a closing bracket.
                        str &= " (" & Group.ItemCount.ToString() & " "
                        ' Counts of 0 or 1 use the singular text.
                        If Group.ItemCount > 1 Then
                            str &= TextStrings.Items
                        Else
                            str &= TextStrings.Item
                        End If

                        str &= ")"
                        ' done
                        Return str
                    End If
                End If

            End If

        Catch
            ' do nothing
        End Try

        ' Reached for non-string targets, a missing group or a grouping that is not by property.
        Return value
    End Function

    ''' <summary>
    ''' Headings are display-only, so the value is passed back unchanged.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        On Error Resume Next
        Return value
    End Function
End Class
