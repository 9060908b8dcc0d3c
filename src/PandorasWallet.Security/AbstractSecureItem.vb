Option Compare Text

Imports System.Xml.Linq
Imports System.Windows

''' <summary>
''' Represents a class that is included in the database.
''' </summary>
''' <remarks>This is the equivalente to the secure data item. 
''' It can be a folder or an item.</remarks>
Partial Public MustInherit Class AbstractSecureItem
    ''' <summary>
    ''' Gets the sequence of characters that this data base does not admit.
    ''' </summary>
    Public Shared ReadOnly Property InvalidChars As IEnumerable(Of Char)
        Get
            ' The backslash is the RootPath separator, so a name containing one would appear
            ' as extra levels in the path.
            Return "\/:*?<>|"
        End Get
    End Property

    ''' <summary>
    ''' Strip the sequence of invalid characters from a given string.
    ''' </summary>
    ''' <param name="Value">The string to be stripped.</param>
    Public Shared Function StripInvalidChars(ByVal Value As String) As String
        If Not String.IsNullOrEmpty(Value) Then
            For Each C As Char In InvalidChars
                ' Each listed character is dropped, e.g. "a/b:c" becomes "abc". Null or empty
                ' input is returned unchanged.
                Value = Value.Replace(CStr(C), String.Empty)
            Next
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Creates a secure item based on a loaded Xml element..
    ''' </summary>
    Friend Shared Function CreateFrom(ByVal Element As XElement) As AbstractSecureItem
        Select Case Element.Name
            Case "folder" : Return New SecureFolder(Element)
            Case "item" : Return New SecureItem(Element)
            Case "picture" : Return New SecurePicture(Element)
            ' Any other element name is rejected.
            Case Else : Throw New ArgumentException()
        End Select
    End Function

    Private vOwner As SecureFolder
    Private vAttachedNode As XElement
    ''' <summary>
    ''' This counter stops a nested call from loading again while a load is in progress.
    ''' </summary>
    Private vRecursiveLoading As Integer
    ''' <summary>
    ''' This is shared by every item and set only once, so a theme change is not picked up while
    ''' the process runs.
    ''' </summary>
    Private Shared vContrastColor As String
    Protected Friend MustOverride Sub InternalLoadDataFromAttachedNode()
    Public MustOverride Sub Detach()
    Public MustOverride Sub Remove()
    Protected MustOverride ReadOnly Property ImagesFolderName As String

    ''' <summary>
    ''' Gets a brief description of the item.
    ''' </summary>
    ''' <value>The definition of item description its overriden in
    ''' classes derived from this one. When the item has no 
    ''' description, will be returned an empty string.</value>
    ''' <remarks>Dont confuse this property with the name of the item.
    ''' It can be equal to its name or not.</remarks>
    Public MustOverride ReadOnly Property Description As String

    ''' <summary>
    ''' Returns a xml element with the whole information about the item,
    ''' included data fields, views account, files, ...
    ''' </summary>
    ''' <returns>A <see cref="Xml.Linq.XElement"/> object.</returns>
    Public MustOverride Function AsXmlElement() As XElement

    Friend Sub New(ByVal Element As XElement)
        Me.New()
        vAttachedNode = Element
        Name = Element.@name
        ' A missing attribute leaves the property as Nothing.
        ImageName = Element.@image
    End Sub

    Public Sub New()
    End Sub

    Protected Sub New(ByVal Name As String, ByVal Image As String)
        Me.Name = Name
        Me.ImageName = Image
    End Sub

    ''' <summary>
    ''' Loads the metadata of the item from the xml element.
    ''' </summary>
    Protected Sub LoadDataFromAttachedNode()
        If vRecursiveLoading <= 0 Then
            ' The node is cleared after a successful load, so later calls return here and the
            ' data is loaded at most once.
            If vAttachedNode Is Nothing Then Return
            vRecursiveLoading += 1
            ' If this throws, the counter is lowered again and the node is kept, so a later call
            ' loads again.
            Try
                InternalLoadDataFromAttachedNode()
            Finally
                vRecursiveLoading -= 1
            End Try
            vAttachedNode = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Gets the xml node attached where this element stores information.
    ''' </summary>
    Friend ReadOnly Property AttachedNode As XElement
        Get
            Return vAttachedNode
        End Get
    End Property

    ''' <summary>
    ''' Sets the specified item as a new child for this element.
    ''' </summary>
    Public Overridable Sub Add(ByVal Item As AbstractSecureItem)
        ' Only the owner link is set here. The item is not taken out of any previous owner.
        Item.vOwner = Me
    End Sub

    Public ReadOnly Property CanSink As Boolean
        Get
            ' Throws for an item with no owner.
            Return Owner.Folders.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanBubble As Boolean
        Get
            ' Throws for an item with no owner.
            Return Not Owner.IsRoot
        End Get
    End Property

    ''' <summary>
    ''' Gets of sets the <see cref="SecureFolder">folder</see>
    ''' that contains this item.
    ''' </summary>
    ''' <value>A <see cref="SecureFolder">folder</see>.</value>
    Public Property Owner As SecureFolder
        Get
            Return vOwner
        End Get
        Friend Set(ByVal value As SecureFolder)
            vOwner = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the root object of the item, indicating what's the database
    ''' where this item belongs (and, of course, what's the account owner
    ''' of that database).
    ''' </summary>
    Public ReadOnly Property Root As SecureFolder
        Get
            Return If(Owner Is Nothing, Me, Owner.Root)
        End Get
    End Property

    ''' <summary>
    ''' Gets a string with the absolute location of the item inside
    ''' the vault.
    ''' </summary>
    ''' <value>String with the absolute path in the vault.</value>
    ''' <remarks>
    ''' The character used as separator will be '\'. the vault itself
    ''' will be '\'.
    ''' </remarks>
    Public ReadOnly Property RootPath As String
        Get
            If vOwner Is Nothing Then
                Return "\"
            Else
                Dim Path As String
                Path = Owner.RootPath
                ' The check avoids doubling the separator under the root. For example, the
                ' root gives "\", "Bank" under it gives "\Bank", and "Card" under that gives
                ' "\Bank\Card".
                Path &= If(Path.EndsWith("\"), Name, "\" & Name)
                Return Path
            End If
        End Get
    End Property

    Private Shared Function GetContrastColorName() As String
        If String.IsNullOrEmpty(vContrastColor) Then
            vContrastColor = If(
                CType(Application.Current.Resources("PhoneDarkThemeVisibility"), Visibility) = Visibility.Visible,
                "white",
                "black")
        End If
        Return vContrastColor
    End Function

    ''' <summary>
    ''' Gets the URI  of the image of the safe item. This image will be built according the
    ''' theme in use.
    ''' </summary>
    ''' <value>An <see cref="Uri">URI</see> pointing to a PNG file which
    ''' contains the image of the safe.</value>
    Public ReadOnly Property ImageUrl As Uri
        Get
            Dim Contrast As String = GetContrastColorName()
            ' For example, ImagesFolderName "items", a dark theme and image "card" give
            ' "images/items/white/card.png".
            Return New Uri("images/" & ImagesFolderName & "/" & Contrast & "/" & Me.ImageName & ".png",
                UriKind.Relative)
        End Get
    End Property

    ''' <summary>
    ''' Gets if sets the name of the graphic associated to the item.
    ''' </summary>
    Public Overridable Property ImageName As String

    ''' <summary>
    ''' Gets if sets the item name.
    ''' </summary>
    Public Property Name As String

    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        ' Only items of exactly the same runtime type can be equal.
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False
        ' Option Compare Text makes this comparison case-insensitive, so "\Bank" and "\bank"
        ' count as the same item. All unowned items of one type share the path "\".
        If DirectCast(obj, AbstractSecureItem).RootPath <> Me.RootPath Then Return False
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
