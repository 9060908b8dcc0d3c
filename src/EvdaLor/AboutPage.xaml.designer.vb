Option Strict On
Option Explicit On


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class AboutPage
    Inherits Microsoft.Phone.Controls.PhoneApplicationPage
    
    '''<summary>
    '''LayoutRoot Grid.
    '''</summary>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''TitlePanel StackPanel.
    '''</summary>
    Friend WithEvents TitlePanel As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''ApplicationTitle controllo TextBlock.
    '''</summary>
    Friend WithEvents ApplicationTitle As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''PageTitle controllo TextBlock.
    '''</summary>
    Friend WithEvents PageTitle As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''VersionTextBlock controllo TextBlock.
    '''</summary>
    Friend WithEvents VersionTextBlock As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''WebLink controllo HyperlinkButton.
    '''</summary>
    Friend WithEvents WebLink As Global.System.Windows.Controls.HyperlinkButton
    
    '''<summary>
    '''EmailLink controllo HyperlinkButton.
    '''</summary>
    Friend WithEvents EmailLink As Global.System.Windows.Controls.HyperlinkButton
    
    '''<summary>
    '''FacebookLink controllo HyperlinkButton.
    '''</summary>
    Friend WithEvents FacebookLink As Global.System.Windows.Controls.HyperlinkButton
    
    '''<summary>
    '''TwitterLink controllo HyperlinkButton.
    '''</summary>
    Friend WithEvents TwitterLink As Global.System.Windows.Controls.HyperlinkButton
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Global.System.Windows.Application.LoadComponent(Me, New Global.System.Uri("/EvdaLor;component/AboutPage.xaml", Global.System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"),Global.System.Windows.Controls.Grid)
        Me.TitlePanel = CType(Me.FindName("TitlePanel"),Global.System.Windows.Controls.StackPanel)
        Me.ApplicationTitle = CType(Me.FindName("ApplicationTitle"),Global.System.Windows.Controls.TextBlock)
        Me.PageTitle = CType(Me.FindName("PageTitle"),Global.System.Windows.Controls.TextBlock)
        Me.VersionTextBlock = CType(Me.FindName("VersionTextBlock"),Global.System.Windows.Controls.TextBlock)
        Me.WebLink = CType(Me.FindName("WebLink"),Global.System.Windows.Controls.HyperlinkButton)
        Me.EmailLink = CType(Me.FindName("EmailLink"),Global.System.Windows.Controls.HyperlinkButton)
        Me.FacebookLink = CType(Me.FindName("FacebookLink"),Global.System.Windows.Controls.HyperlinkButton)
        Me.TwitterLink = CType(Me.FindName("TwitterLink"),Global.System.Windows.Controls.HyperlinkButton)
    End Sub
End Class
