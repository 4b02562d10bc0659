// Stand-in for ComponentOne's C1 FlexGrid for WPF, which can't be had here: the grid's enumerations, with the values the client uses.
namespace C1.WPF.FlexGrid
{
    public enum AllowDragging
    {
        None,
        Columns,
    }

    public enum AllowResizing
    {
        None,
        Columns,
    }

    public enum AllowMerging
    {
        None,
        ColumnHeaders,
    }

    /// <summary>Cell selects one cell; CellRange a block of cells.</summary>
    public enum SelectionMode
    {
        Cell,
        CellRange,
    }

    public enum GroupRowPosition
    {
        None,
        AboveData,
    }

    /// <summary>The client's XAML writes both All and Both.</summary>
    public enum GridLinesVisibility
    {
        None,
        All,
        Both = All,
    }

    public enum KeyAction
    {
        None,
        MoveDown,
    }

    public enum CommitEditing
    {
        LostFocus,
    }

    public enum ScaleMode
    {
        PageWidth,
    }
}
