Option Compare Text

Imports System.Xml.Linq
Imports System.Windows

''' <summary>
''' Represents the methods and properties shared by all the items in the database 
''' except for the folders.
''' </summary>
Public MustInherit Class SecureDataItem : Inherits AbstractSecureItem
    Public Sub New()
        MyBase.New()
    End Sub

    Friend Sub New(ByVal Element As XElement)
        MyBase.New(Element)
        ' A missing or non-numeric views attribute makes Integer.Parse throw, so every stored
        ' data item must carry one.
        ViewsCount = Integer.Parse(Element.@views)
        ' The base constructor has just attached the node. Any override of
        ' InternalLoadDataFromAttachedNode runs here, before the derived class's own
        ' constructor body and field initializers.
        LoadDataFromAttachedNode()
    End Sub

    Public Sub New(ByVal Name As String, ByVal Image As String)
        MyBase.New(Name, Image)
    End Sub

    ''' <summary>
    ''' Makes a deep copy of the object.
    ''' </summary>
    Public MustOverride Function Clone() As SecureDataItem

    ''' <summary>
    ''' Gets o sets the numbers of times the item has been viewed by the user.
    ''' </summary>
    Public Property ViewsCount As Integer

    ''' <summary>
    ''' Increments the numbers of times the item has been viewed by the user.
    ''' </summary>
    Public Sub IncrementViewsCount()
        ViewsCount += 1
        ' This is called after the increment, so the root sees the new count.
        Root.InvalidateFavourites()
    End Sub

    ''' <summary>
    ''' Gets the name of the folder where the images are put.
    ''' </summary>
    Protected Overrides ReadOnly Property ImagesFolderName As String
        Get
            Return "items"
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the specified string is contained somewhere in
    ''' the item.
    ''' </summary>
    ''' <param name="Value">The string to search.</param>
    ''' <returns>True if the string is found, false otherwise.</returns>
    Friend Overridable Function Contains(ByVal Value As String) As Boolean
        ' Only the start of the name is matched. Value is not lowered here, so callers must
        ' pass it in lower case; an empty Value matches every item.
        Return Name.ToLower().StartsWith(Value)
    End Function

    ''' <summary>
    ''' Removes the item from the folder so that it no longer exists 
    ''' (but it's not removed from the cache database).
    ''' </summary>
    Public Overrides Sub Detach()
        ' Throws when the item has no owner.
        Owner.Remove(Me)
    End Sub
End Class
