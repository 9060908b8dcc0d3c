' Yields characters barred from item names: five fixed symbols, then the platform's invalid path
' characters.
Imports System.IO

Partial Public MustInherit Class AbstractSecureItem

#Region " Protected Methods "

    Protected Shared Iterator Function GetInvalidNameChars() As IEnumerable(Of Char)
        Yield "\"c
        Yield "/"c
        Yield "?"c
        Yield "="c
        Yield "&"c

        ' Platform-dependent; re-read on each enumeration.
        For Each InvalidChar As Char In Path.GetInvalidPathChars()
            Yield InvalidChar
        Next
    End Function

#End Region

End Class
