' One card of MissedChatsControl's list; the item template places it, with a clsMissedChatsListView as DataContext.
''' <summary>
''' Despite its name, the card itself rather than a template selector: MissedChatsControl.xaml puts
''' it inside the item template's Border.
''' </summary>
Public Class AlternatingDataTemplateSelector

    Private strBaseColor As String = ""

    ''' <summary>
    ''' The resource key of the card's background brush. A resource reference, so the brush
    ''' follows the theme and is found once the card is in the tree.
    ''' </summary>
    Public Property BaseColor As String
        Get
            Return strBaseColor
        End Get
        Set(value As String)
            strBaseColor = value
            SetResourceReference(BackgroundProperty, value)
        End Set
    End Property

End Class
