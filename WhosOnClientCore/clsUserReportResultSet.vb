' The result of running a report for one site and period, with a cursor over its lines (SplitLine, then Line*Value).
Public Class clsUserReportResultSet
    ''' <summary>
    ''' Holds one column's header as read by the Data setter; Type is kept trimmed and lower-case so
    ''' that it can be matched exactly against the type lists below.
    ''' </summary>
    Private Class clsColumn
        Public Name As String = ""
        Public Type As String = ""
        Public Align As Integer
        Public Total As Boolean
        Public Average As Boolean
    End Class

    ''' <summary>
    ''' These three lists drive CreateDateResultSet: a column in IntegerTypes or DoubleTypes can be
    ''' picked as the value column, DoubleTypes also keeps fractional values, and DateTypes makes a
    ''' label column count as dates; a type in no list, such as bit or nvarchar, is never chosen as
    ''' the value column.
    ''' </summary>
    Private Shared ReadOnly IntegerTypes As String() = {"integer", "smallint", "int", "tinyint", "bigint"}
    Private Shared ReadOnly DoubleTypes As String() = {"smallmoney", "money", "decimal", "real", "numeric", "float"}
    Private Shared ReadOnly DateTypes As String() = {"smalldatetime", "datetime", "date"}

    ''' <summary>
    ''' Columns and Lines are replaced on each Data set; CurrentFields is the cursor that every
    ''' Line*Value accessor reads, and while it is empty they give "", 0, False or the parsed empty
    ''' date.
    ''' </summary>
    Private Columns As New List(Of clsColumn)
    Private Lines As New List(Of String)
    Private CurrentFields As String() = {}
    Private DataText As String = ""

    Public Property ThisReport As clsUserReport
    Public Property SiteKey As String = ""
    Public Property FromDate As Date
    Public Property ToDate As Date
    Public Property AlertNo As Integer
    Public Property LastError As String = ""

    ''' <summary>
    ''' The result as the server sends it, written with clsXML: one
    ''' &lt;Column&gt;&lt;Name/&gt;&lt;Type/&gt;&lt;Align/&gt;&lt;Total/&gt;&lt;Average/&gt;&lt;/Column&gt; per column, in order
    ''' (Type a SQL type name such as int, bigint, bit, money, float, datetime or nvarchar; Align 0 left, 1 right, 2 centre;
    ''' Total and Average -1 when the footer sums or averages the column), then one &lt;Line&gt; per row holding the
    ''' row's values separated by tabs. Values: numbers with "." as decimal point, bit as 1/0, dates as
    ''' yyyy-MM-dd HH:mm:ss. Setting it replaces columns and lines.
    ''' </summary>
    Public Property Data As String
        Get
            Return DataText
        End Get
        Set(value As String)
            ' Coalescing to "" means the getter never returns Nothing.
            DataText = If(value, "")
            Columns.Clear()
            ' Columns are added in record order, so a column's index is also the position of its
            ' value in each tab-separated line.
            For Each Rec In clsRecordText.Records(DataText, "Column")
                Columns.Add(New clsColumn With {
                    .Name = clsRecordText.Field(Rec, "Name"),
                    .Type = clsRecordText.Field(Rec, "Type").Trim.ToLowerInvariant,
                    .Align = CInt(Val(clsRecordText.Field(Rec, "Align"))),
                    .Total = Val(clsRecordText.Field(Rec, "Total")) <> 0,
                    .Average = Val(clsRecordText.Field(Rec, "Average")) <> 0})
            Next
            Lines = clsRecordText.Records(DataText, "Line", True)
            ' The old cursor is cleared because it may hold a line of the previous data, so
            ' callers must call SplitLine again before reading values.
            CurrentFields = {}
        End Set
    End Property

    Public ReadOnly Property HasData As Boolean
        Get
            Return Columns.Count > 0
        End Get
    End Property

    Public ReadOnly Property ColumnCount As Integer
        Get
            Return Columns.Count
        End Get
    End Property

    Public ReadOnly Property LinesCount As Integer
        Get
            Return Lines.Count
        End Get
    End Property

    ''' <summary>
    ''' An out-of-range index makes Column return Nothing, and the null-conditional then gives "", 0
    ''' or False instead of throwing.
    ''' </summary>
    Public Function ColumnNames(Col As Integer) As String
        Return If(Column(Col)?.Name, "")
    End Function

    Public Function ColumnTypes(Col As Integer) As String
        Return If(Column(Col)?.Type, "")
    End Function

    Public Function ColumnAlign(Col As Integer) As Integer
        Return If(Column(Col)?.Align, 0)
    End Function

    Public Function ColumnTotal(Col As Integer) As Boolean
        Return If(Column(Col)?.Total, False)
    End Function

    Public Function ColumnAverage(Col As Integer) As Boolean
        Return If(Column(Col)?.Average, False)
    End Function

    ''' <summary>Loads line Line (1-based) for the Line*Value accessors; False when there is no such line.</summary>
    Public Function SplitLine(Line As Integer) As Boolean
        ' Lines are 1-based: with three lines, SplitLine(3) loads Lines(2), while 0 or 4 clear the
        ' cursor and return False.
        If Line < 1 OrElse Line > Lines.Count Then
            CurrentFields = {}
            Return False
        End If
        CurrentFields = Lines(Line - 1).Split(ChrW(9))
        Return True
    End Function

    ''' <summary>Column Col of the loaded line; "" past its end.</summary>
    Public Function LineStringValue(Col As Integer) As String
        ' Short lines are allowed: for the line "a<tab>b", column 2 gives "".
        If Col < 0 OrElse Col >= CurrentFields.Length Then Return ""
        Return CurrentFields(Col)
    End Function

    Public Function LineIntegerValue(Col As Integer) As Integer
        ' The Long is clamped before CInt, so "3000000000" gives Integer.MaxValue rather than an
        ' overflow.
        Return CInt(Math.Max(Math.Min(LineLongValue(Col), Integer.MaxValue), Integer.MinValue))
    End Function

    Public Function LineLongValue(Col As Integer) As Long
        Dim L As Long
        ' Whole numbers are parsed as Long first to keep them exact; "12.6" fails here, is read as
        ' a Double and rounds to 13.
        If Long.TryParse(LineStringValue(Col), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, L) Then Return L
        Return CLng(Math.Round(LineDoubleValue(Col)))
    End Function

    Public Function LineDoubleValue(Col As Integer) As Double
        Dim D As Double
        ' Invariant culture reads "." as the decimal point whatever the machine's settings are;
        ' empty or unparseable text gives 0.
        If Double.TryParse(LineStringValue(Col), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, D) Then Return D
        Return 0
    End Function

    Public Function LineDateValue(Col As Integer) As Date
        Return clsRecordText.ParseDate(LineStringValue(Col))
    End Function

    Public Function LineBooleanValue(Col As Integer) As Boolean
        ' "true" or "yes" in any case, or any non-zero number such as "1" or "-1", give True; "0",
        ' "" and "no" give False.
        Dim S = LineStringValue(Col).Trim.ToLowerInvariant
        Return S = "true" OrElse S = "yes" OrElse (Val(S) <> 0)
    End Function

    ''' <summary>
    ''' The chart series: label column = the report's ChartLabelColumnName (else column 0), value column = the first
    ''' other numeric column. Date labels are summed per day (GroupBy 0), week starting Monday (1), month (2) or year (3)
    ''' over the whole period with empty periods as 0, leaving out Saturdays and Sundays unless IncludeWeekends;
    ''' other labels give one item per line.
    ''' </summary>
    Public Function CreateDateResultSet(GroupBy As Integer, IncludeWeekends As Boolean) As clsUserReportResultItems
        Dim Items As New clsUserReportResultItems
        ' With fewer than two columns there is no label and value pair, so the result is an empty
        ' list with zero totals and no extreme items.
        If Columns.Count < 2 Then Return Items

        Dim LabelCol As Integer = 0
        If ThisReport IsNot Nothing AndAlso ThisReport.ChartLabelColumnName.Length > 0 Then
            ' FindIndex gives -1 for an unknown name, and Math.Max turns that into column 0.
            LabelCol = Math.Max(0, Columns.FindIndex(Function(C) String.Equals(C.Name, ThisReport.ChartLabelColumnName, StringComparison.OrdinalIgnoreCase)))
        End If
        Dim ValueCol = Columns.FindIndex(Function(C) C IsNot Columns(LabelCol) AndAlso (IntegerTypes.Contains(C.Type) OrElse DoubleTypes.Contains(C.Type)))
        ' With no numeric column besides the label, the value column is 1, or 0 when the label is
        ' not column 0; its text then reads as 0 unless it parses as a number.
        If ValueCol < 0 Then ValueCol = If(LabelCol = 0, 1, 0)
        Items.ValueIsDouble = DoubleTypes.Contains(Columns(ValueCol).Type)
        Dim LabelIsDate = (ThisReport IsNot Nothing AndAlso ThisReport.ChartLabelIsDate) OrElse DateTypes.Contains(Columns(LabelCol).Type)

        If Not LabelIsDate Then
            For i = 1 To LinesCount
                SplitLine(i)
                Dim Text = LineStringValue(LabelCol)
                Items.List.Add(NewItem(Items, Text, Text, Date.MinValue, LineDoubleValue(ValueCol)))
                Items.List.Last.TextLabel = Text
            Next
        Else
            Dim Sums As New Dictionary(Of Date, Double)
            For i = 1 To LinesCount
                SplitLine(i)
                Dim D = LineDateValue(LabelCol)
                ' Rows whose date reads as Date.MinValue are dropped, and weekend rows are dropped
                ' before grouping, so weekly, monthly and yearly sums leave them out too.
                If D = Date.MinValue OrElse (Not IncludeWeekends AndAlso IsWeekend(D)) Then Continue For
                Dim Key = PeriodStart(D, GroupBy)
                ' With GroupBy 1, a Wednesday valued 4 and the Friday after it valued 6 share the
                ' same Monday key and sum to 10.
                Sums(Key) = If(Sums.ContainsKey(Key), Sums(Key), 0) + LineDoubleValue(ValueCol)
            Next
            ' The series spans the earliest and latest of the data periods and the FromDate and
            ' ToDate periods; with no data and no range both ends are Date.MinValue and the loop
            ' adds nothing.
            Dim First = Sums.Keys.Concat(If(FromDate = Date.MinValue, {}, {PeriodStart(FromDate, GroupBy)})).DefaultIfEmpty(Date.MinValue).Min
            Dim Last = Sums.Keys.Concat(If(ToDate < FromDate, {}, {PeriodStart(ToDate, GroupBy)})).DefaultIfEmpty(Date.MinValue).Max
            Dim P = First
            ' The bound stops a wild date range from producing an endless series.
            While P <> Date.MinValue AndAlso P <= Last AndAlso Items.List.Count < 5000
                ' Only daily series skip weekend days here; a week, month or year period is always
                ' listed, and a period with no rows gets 0.
                If IncludeWeekends OrElse GroupBy <> 0 OrElse Not IsWeekend(P) Then
                    Items.List.Add(NewItem(Items, PeriodLabel(P, GroupBy, False), PeriodLabel(P, GroupBy, True), P, If(Sums.ContainsKey(P), Sums(P), 0)))
                End If
                ' P always starts on a period start, so stepping from it, for example from day 1
                ' with AddMonths, stays on the keys PeriodStart produced for Sums.
                P = NextPeriod(P, GroupBy)
            End While
        End If

        ' The totals and extremes include zero-filled periods, and the strict comparisons keep the
        ' first of equal items.
        For Each Item In Items.List
            Items.TotalInteger += Item.Value
            Items.TotalDouble += Item.ValueDouble
            If Items.MinimumItemInteger Is Nothing OrElse Item.Value < Items.MinimumItemInteger.Value Then Items.MinimumItemInteger = Item
            If Items.MaximumItemInteger Is Nothing OrElse Item.Value > Items.MaximumItemInteger.Value Then Items.MaximumItemInteger = Item
            If Items.MinimumItemDouble Is Nothing OrElse Item.ValueDouble < Items.MinimumItemDouble.ValueDouble Then Items.MinimumItemDouble = Item
            If Items.MaximumItemDouble Is Nothing OrElse Item.ValueDouble > Items.MaximumItemDouble.ValueDouble Then Items.MaximumItemDouble = Item
        Next
        Return Items
    End Function

    Private Function Column(Col As Integer) As clsColumn
        If Col < 0 OrElse Col >= Columns.Count Then Return Nothing
        Return Columns(Col)
    End Function

    Private Shared Function NewItem(Items As clsUserReportResultItems, Label As String, FullLabel As String, Dated As Date, Value As Double) As clsUserReportResultItem
        ' For integer columns the value is rounded before storing, so ValueDouble and Value agree;
        ' Math.Round rounds halves to even, so 2.5 gives 2.
        If Not Items.ValueIsDouble Then Value = Math.Round(Value)
        Return New clsUserReportResultItem With {.Label = Label, .LabelFullDate = FullLabel, .Dated = Dated, .ValueDouble = Value, .Value = CLng(Math.Round(Value))}
    End Function

    Private Shared Function IsWeekend(D As Date) As Boolean
        Return D.DayOfWeek = DayOfWeek.Saturday OrElse D.DayOfWeek = DayOfWeek.Sunday
    End Function

    Private Shared Function PeriodStart(D As Date, GroupBy As Integer) As Date
        Select Case GroupBy
            ' (DayOfWeek + 6) Mod 7 counts the days back to Monday: Sunday (0) gives 6, Monday
            ' gives 0 and Wednesday gives 2.
            Case 1 : Return D.Date.AddDays(-((CInt(D.DayOfWeek) + 6) Mod 7))
            Case 2 : Return New Date(D.Year, D.Month, 1)
            Case 3 : Return New Date(D.Year, 1, 1)
            Case Else : Return D.Date
        End Select
    End Function

    Private Shared Function NextPeriod(D As Date, GroupBy As Integer) As Date
        Select Case GroupBy
            Case 1 : Return D.AddDays(7)
            Case 2 : Return D.AddMonths(1)
            Case 3 : Return D.AddYears(1)
            Case Else : Return D.AddDays(1)
        End Select
    End Function

    Private Shared Function PeriodLabel(D As Date, GroupBy As Integer, Full As Boolean) As String
        Select Case GroupBy
            ' A full weekly label spans Monday to the Sunday six days later; the month and day
            ' names follow the current culture.
            Case 1 : Return If(Full, D.ToString("d MMM yyyy") & " - " & D.AddDays(6).ToString("d MMM yyyy"), D.ToString("d MMM"))
            Case 2 : Return D.ToString(If(Full, "MMMM yyyy", "MMM yy"))
            Case 3 : Return D.ToString("yyyy")
            Case Else : Return D.ToString(If(Full, "ddd d MMM yyyy", "d MMM"))
        End Select
    End Function
End Class
