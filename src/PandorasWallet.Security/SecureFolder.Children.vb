' Lazily lists a folder's children: when enumeration starts it loads attached-node data, then
' yields subfolders before items.
Partial Public Class SecureFolder
    Inherits AbstractSecureItem

#Region " Methods "

    Public Iterator Function GetChildren() As IEnumerable(Of AbstractSecureItem)
        Me.LoadDataFromAttachedNode()

        For Each Folder In Me.vSubFolder
            Yield Folder
        Next

        For Each Item In Me.vItems
            Yield Item
        Next
    End Function

#End Region

End Class
