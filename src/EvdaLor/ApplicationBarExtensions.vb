' Extension methods that fetch an application bar button or menu item by position, already cast to
' its concrete type. DirectCast throws if the entry at that index is of another type.
Imports Microsoft.Phone.Shell

Public Module ApplicationBarExtensions

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetButton(bar As IApplicationBar, Index As Integer) As ApplicationBarIconButton
        Return DirectCast(bar.Buttons(Index), ApplicationBarIconButton)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetMenuButton(bar As IApplicationBar, Index As Integer) As ApplicationBarMenuItem
        Return DirectCast(bar.MenuItems(Index), ApplicationBarMenuItem)
    End Function

End Module
