''' <summary>
''' Raised when an account already exists
''' </summary>
''' <remarks></remarks>
Public Class AccountAlreadyExistException
    Inherits Exception

    Public Sub New(Name As String)
        MyBase.New("'" + Name + "' already exist")
    End Sub

End Class
