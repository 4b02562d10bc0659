Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports WhosOnFastviewer

Partial Public Class ChatUserControl
    Inherits UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "   Chat Window Buttons "

#End Region

#Region "   Chat Window Tabs    "

#End Region

End Class
