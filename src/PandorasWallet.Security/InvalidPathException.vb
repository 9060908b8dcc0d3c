''' <summary>
''' Indicates that the specified path is incorrect.
''' </summary>
Public Class InvalidPathException : Inherits Exception
    ''' <summary>
    ''' Creates a new instance of InvalidPathException
    ''' </summary>
    Public Sub New()
        ' This carries no message; the exception type alone signals the error.
        MyBase.New()
    End Sub
End Class
