Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports C1.WPF.FlexGrid
Imports C1.WPF.FlexGrid.Cells
Imports GemBox.Spreadsheet
Imports LiveCharts.Wpf
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports WhosOnClientCore
Imports WhosOnMinifiedClient.Helpers
Imports WhosOnMinifiedClient.ViewModels
Imports Lorlaro.WhosOn.Office365
Imports System.Net.Mail
Imports GemBox.Document
Imports System.Security.Permissions
Imports System.Web
Imports WpfColorFontDialog
Imports System.Speech.Recognition
Imports System.Windows.Markup
Imports System.Xaml
Imports FontAwesome5
Imports WhosOnClientCore.Data
Imports WhosOnFastviewer.ViewModels

Partial Public Class ChatUserControl
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "Sidebar Tabs Contents"

#End Region

#Region "Operator InLine Chat"

#End Region

#Region "Visit Detail Page (include Pages Seen and Form Completes)"


#End Region

#Region "Following Visitor Browser"

#End Region

#Region "VisitorContact Tab"

    ''' <summary>
    ''' Both names take the TextBox type, because in a single declaration the As clause covers every
    ''' name listed before it.
    ''' </summary>
    Friend WithEvents txtEmailTo, txtEmailFrom As TextBox


#End Region

End Class
