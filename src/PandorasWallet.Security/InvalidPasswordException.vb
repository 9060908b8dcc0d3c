''' <summary>
''' Raised when a password is not correct
''' </summary>
''' <remarks></remarks>
Public Class InvalidPasswordException
    Inherits Exception

    Public Sub New()
        MyBase.New("Password non valida")
    End Sub

    Public Sub New(Message As String)
        MyBase.New(Message)
    End Sub
End Class
