''' <summary>
''' Declares a public class with no members or state.
''' </summary>
Public Class clsViewModels

End Class
