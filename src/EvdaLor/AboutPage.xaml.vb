' Shows an about page whose title and version come from the navigation query string, and lets the
' user start a support email or open a web link through the phone's launcher tasks. NavigateSelf
' builds that query string, so the page is meant to be reached through it. OnNavigatedTo then
' reads back the values it encoded.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class AboutPage
    Inherits Microsoft.Phone.Controls.PhoneApplicationPage

    ' Costruttore
    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnNavigatedTo(ByVal e As System.Windows.Navigation.NavigationEventArgs)
        MyBase.OnNavigatedTo(e)

        ' All three parameters that NavigateSelf supplies must be present and non-empty, or
        ' navigation to the page fails with an exception.
        If String.IsNullOrEmpty(Me.NavigationContext.QueryString("id")) Then
            Throw New InvalidOperationException("Id applicazione mancante")
        End If

        If String.IsNullOrEmpty(Me.NavigationContext.QueryString("assembly")) Then
            Throw New InvalidOperationException("Nome Assembly mancante")
        End If

        If String.IsNullOrEmpty(Me.NavigationContext.QueryString("name")) Then
            Throw New InvalidOperationException("Nome applicazione mancante")
        End If

        ' Undoes the EscapeDataString applied in NavigateSelf, so the title shows the upper-cased
        ' name.
        ApplicationTitle.Text = Uri.UnescapeDataString(Me.NavigationContext.QueryString("name"))
        VersionTextBlock.Text = New Version(Me.NavigationContext.QueryString("assembly").Split(","c)(1).Split("="c)(1)).ToString(2)
    End Sub


    Private Sub EmailLink_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Mail As New Microsoft.Phone.Tasks.EmailComposeTask()
        Mail.To = "support@company.example"
        ' Puts the application id from the query string in brackets at the start of the subject.
        Mail.Subject = "[" & Me.NavigationContext.QueryString("id") & "] support request"
        Mail.Show()
    End Sub

    Private browser As Microsoft.Phone.Tasks.WebBrowserTask

    Private Sub WebLink_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        browser = New Microsoft.Phone.Tasks.WebBrowserTask()
        ' The address is the link's displayed content, so that text must be a full URL.
        browser.URL = DirectCast(sender, HyperlinkButton).Content.ToString
        browser.Show()
    End Sub

    Public Shared Sub NavigateSelf(ApplicationID As String, ApplicationName As String)
        Dim RootFrame = DirectCast(Application.Current.RootVisual, Microsoft.Phone.Controls.PhoneApplicationFrame)

        ' GetCallingAssembly resolves to the assembly whose code called this method, so the
        ' version shown is the caller's, not this library's.
        RootFrame.Navigate(New Uri(String.Concat("/EvdaLor;component/AboutPage.xaml?id=", ApplicationID, "&assembly=", System.Reflection.Assembly.GetCallingAssembly.FullName, "&name=", Uri.EscapeDataString(ApplicationName.ToUpper)), UriKind.Relative))
    End Sub

End Class
