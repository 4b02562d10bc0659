<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FollowPageWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''TitleBar Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents TitleBar As System.Windows.Controls.DockPanel
    
    '''<summary>
    '''btnWindowClose Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnWindowClose As System.Windows.Controls.Button
    
    '''<summary>
    '''btnWindowMaximize Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnWindowMaximize As System.Windows.Controls.Button
    
    '''<summary>
    '''btnWindowMinimize Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnWindowMinimize As System.Windows.Controls.Button
    
    '''<summary>
    '''WindowTitle Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents WindowTitle As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''BrowserFollow Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents BrowserFollow As Microsoft.Web.WebView2.Wpf.WebView2
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/WhosOnClient2018;component/followpagewindow.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.TitleBar = CType(target, System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 2) Then
            Me.btnWindowClose = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnWindowClose.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnWindowClose_Click)
            Return
        End If
        If (connectionId = 3) Then
            Me.btnWindowMaximize = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnWindowMaximize.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnWindowMaximize_Click)
            Return
        End If
        If (connectionId = 4) Then
            Me.btnWindowMinimize = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnWindowMinimize.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnWindowMinimize_Click)
            Return
        End If
        If (connectionId = 5) Then
            Me.WindowTitle = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 6) Then
            Me.BrowserFollow = CType(target, Microsoft.Web.WebView2.Wpf.WebView2)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
