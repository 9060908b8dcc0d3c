Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Phone.Controls

Namespace Phone.Controls
''' <summary>
''' Shows the items by name in a list over the current page. A tap selects an item and closes the
''' dialog; the back key closes it with nothing selected. Closed is raised either way.
''' </summary>
Public Class PickerBoxDialog

    Public Event Closed As EventHandler

    Private vPopup As New Popup
    Private vList As ListBox
    Private vPage As PhoneApplicationPage

    Public Property Title As String

    Public Property ItemSource As IEnumerable

    Public Property SelectedIndex As Integer = -1

    Public ReadOnly Property SelectedItem As Object
        Get
            If SelectedIndex < 0 Then Return Nothing
            Return ItemSource.Cast(Of Object)().ElementAt(SelectedIndex)
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return vPopup.IsOpen
        End Get
    End Property

    Public Sub Show()
        Dim Panel As New StackPanel
        Panel.Children.Add(New TextBlock With {.Text = Title})

        vList = New ListBox With {.Name = "PickerBoxList"}
        ' Each item is listed by its Name, late bound since the items may be of any type.
        For Each Item In ItemSource
            vList.Items.Add(Item.Name)
        Next
        AddHandler vList.SelectionChanged, AddressOf List_SelectionChanged
        Panel.Children.Add(vList)
        vPopup.Child = Panel

        ' The page's BackKeyPress runs after its OnBackKeyPress, so the dialog has the last word.
        vPage = DirectCast(DirectCast(Application.Current.RootVisual, PhoneApplicationFrame).Content, PhoneApplicationPage)
        AddHandler vPage.BackKeyPress, AddressOf Page_BackKeyPress
        ' The dialog covers the page: its app bar and the system tray are hidden while it is open.
        vPage.ApplicationBar.IsVisible = False
        Microsoft.Phone.Shell.SystemTray.IsVisible = False
        vPopup.IsOpen = True
    End Sub

    Private Sub List_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If vList.SelectedIndex < 0 Then Return
        SelectedIndex = vList.SelectedIndex
        Close()
    End Sub

    Private Sub Page_BackKeyPress(sender As Object, e As CancelEventArgs)
        e.Cancel = True
        SelectedIndex = -1
        ' Nothing was chosen: the page shows as before. After a choice the page decides.
        vPage.ApplicationBar.IsVisible = True
        Microsoft.Phone.Shell.SystemTray.IsVisible = True
        Close()
    End Sub

    Private Sub Close()
        RemoveHandler vPage.BackKeyPress, AddressOf Page_BackKeyPress
        vPopup.IsOpen = False
        RaiseEvent Closed(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
