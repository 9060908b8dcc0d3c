Option Compare Text
Option Infer On
Option Explicit On

Imports System.Threading

''' <summary>
''' A folder node of the item tree. The node with no Owner is the root, and only the root holds the
''' flat list of every item, the favourites and the path mappings.
''' </summary>
Partial Public Class SecureFolder
	Inherits AbstractSecureItem

#Region " Constructors "

	Friend Sub New(ByVal Element As Xml.Linq.XElement)
		MyBase.New(Element)
	End Sub

	Public Sub New()
		Me.New("Root", "folder")
	End Sub

	Public Sub New(ByVal Name As String, ByVal Image As String)
		MyBase.New(Name, Image)
		vSubFolder = New List(Of SecureFolder)
		' Only this constructor creates the lists. A folder built from an XElement has none until
		' LoadDataFromAttachedNode fills them, so Clear returns early for such a folder.
		vItems = New List(Of SecureDataItem)
	End Sub

#End Region


	Private vFavourites As List(Of SecureDataItem)
	Private vAllItems As List(Of SecureDataItem)
	Private vIsTreeLoaded As Boolean
	Private Shared FoldersComparer As New Comparison(Of SecureFolder)(Function(f1, f2) String.Compare(f1.Name, f2.Name))
	Private Shared ItemsComparer As New Comparison(Of SecureDataItem)(Function(i1, i2) String.Compare(i1.Name, i2.Name))
	Private vSubFolder As List(Of SecureFolder)
	Private vItems As List(Of SecureDataItem)

	Public Sub Clear()
		If vSubFolder Is Nothing Then
			Return
		End If
		vSubFolder.Clear()
		vItems.Clear()
	End Sub


	''' <summary>
	''' Determines whether the object is root ot not
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property IsRoot() As Boolean
		Get
			Return Owner Is Nothing
		End Get
	End Property

	''' <summary>
	''' Retrieves all items starting from Root as a IEnumerable(Of SecureDataItem)
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property AllItems() As IEnumerable(Of SecureDataItem)
		Get
			If IsRoot = False Then
				Throw New InvalidOperationException("Il nodo deve essere Root")
			End If

			' Items of the folders loaded so far are already listed, so the flag and not the list
			' tells whether the whole tree has been loaded.
			If Not vIsTreeLoaded Then
				FullTreeLoad()
				vIsTreeLoaded = True
			End If

			Return vAllItems
		End Get

	End Property

	''' <summary>
	''' Each load calls Add once per child element, and Add passes every item to the root's flat
	''' list. After this recursion, vAllItems holds every item in the tree.
	''' </summary>
	Private Sub FullTreeLoad()
		LoadDataFromAttachedNode()
		For Each folder In vSubFolder
			folder.FullTreeLoad()
		Next

		' A tree without items never reaches AddToLeaves, so without this AllItems would return
		' Nothing.
		If IsRoot = True AndAlso vAllItems Is Nothing Then
			vAllItems = New List(Of SecureDataItem)
		End If
	End Sub

	Public Function Search(ByVal SearchValue As String, ByVal MaxResults As Integer) As IEnumerable(Of SecureDataItem)
		' Sorting by Name comes before Take, so the first MaxResults matches are chosen
		' alphabetically. MaxResults 0 gives no results.
		Return From item In AllItems.OrderBy(Function(item) item.Name) Where item.Contains(SearchValue.ToLower()) Take MaxResults
	End Function

	Public Function GetFavourites() As IEnumerable(Of SecureDataItem)
		If vFavourites Is Nothing Then
			CalculateFavourites()
		End If
		Return vFavourites
	End Function

	Public ReadOnly Property HasFavourites As Boolean
		Get
			If vFavourites Is Nothing Then
				CalculateFavourites()
			End If
			Return vFavourites.Count > 0
		End Get
	End Property

	Private Sub CalculateFavourites()
		If IsRoot = False Then
			Throw New InvalidOperationException("Il nodo deve essere Root")
		End If
		' Every recalculation blocks the calling thread for 400 ms, including the first read of
		' HasFavourites after InvalidateFavourites.
		Thread.Sleep(400)

		' The list is sorted by views in descending order, so Take While stops at the first
		' unviewed item. Views of 5, 3, 0, 0 give two favourites. There are never more than 10.
		vFavourites = New List(Of SecureDataItem)(From item In AllItems.OrderByDescending(Function(item) item.ViewsCount) Take While item.ViewsCount > 0 Take 10)
	End Sub

	Friend Sub InvalidateFavourites()
		vFavourites = Nothing
	End Sub


	Public ReadOnly Property FoldersAndItems As IEnumerable(Of AbstractSecureItem)
		Get
			LoadDataFromAttachedNode()

			Dim SortedFolders As IEnumerable(Of AbstractSecureItem) = vSubFolder.OrderBy(Function(f) f.Name).OfType(Of AbstractSecureItem)()
			Dim SortedItems As IEnumerable(Of AbstractSecureItem) = vItems.OrderBy(Function(i) i.Name).OfType(Of AbstractSecureItem)()

			' Union keeps its first sequence before the second, so all folders come before all
			' items, each group sorted by name.
			Return SortedFolders.Union(SortedItems)
		End Get
	End Property

	Public ReadOnly Property Folders() As IEnumerable(Of SecureFolder)
		Get
			LoadDataFromAttachedNode()
			Return vSubFolder
		End Get
	End Property

	Public ReadOnly Property Items() As IEnumerable(Of SecureDataItem)
		Get
			LoadDataFromAttachedNode()
			Return vItems
		End Get
	End Property

	Protected Friend Overrides Sub InternalLoadDataFromAttachedNode()
		vSubFolder = New List(Of SecureFolder)
		vItems = New List(Of SecureDataItem)

		For Each item In AttachedNode.Elements
			Dim Child As AbstractSecureItem = AbstractSecureItem.CreateFrom(item)
			Add(Child)
		Next
	End Sub

	Public Overrides Function ToString() As String
		Return Name
	End Function

	Protected Overrides ReadOnly Property ImagesFolderName As String
		Get
			Return "items"
		End Get
	End Property

	'necessario per il fullsearch
	Public Overrides Property ImageName As String
		Get
			Return "folder"
		End Get
		Set(value As String)
			'do nothing
		End Set
	End Property

	Private vMappings As Dictionary(Of String, String)

	Public Sub AddPathMapping(ByVal Path As String, ByVal MappedPath As String)
		If IsRoot = False Then
			Throw New InvalidOperationException("Il nodo deve essere Root")
		End If

		If vMappings Is Nothing Then
			vMappings = New Dictionary(Of String, String)
		End If

		' A second mapping for the same Path replaces the first.
		If vMappings.ContainsKey(Path) Then
			vMappings.Remove(Path)
		End If
		' MappedPath is in use again, so a mapping away from it goes, and a path is never mapped to
		' itself: no chain comes back to where it started.
		vMappings.Remove(MappedPath)

		If Path <> MappedPath Then vMappings.Add(Path, MappedPath)
	End Sub

	Public Sub ClearMappings()
		If IsRoot = False Then
			Throw New InvalidOperationException("Il nodo deve essere Root")
		End If

		If vMappings Is Nothing Then
			Return
		End If

		vMappings = Nothing
	End Sub

	Public Function GetByPath(Of T As AbstractSecureItem)(ByVal Path As String) As T
		Return GetByPath(Path, GetType(T))
	End Function

	Public Function GetByPath(ByVal Path As String, ByVal Type As String) As AbstractSecureItem
		' Type must be a name that Type.GetType can resolve.
		Return GetByPath(Path, System.Type.GetType(Type))
	End Function

	Private Function GetByPath(ByVal Path As String, ByVal Type As Type) As AbstractSecureItem
		If Type.IsAbstract Then
			Throw New ArgumentException("Type non può essere abstract")
		End If

		' Only the root answers "\" with itself.
		If Path = "\" AndAlso IsRoot = True Then
			Return Me
		End If

		If vMappings IsNot Nothing AndAlso vMappings.ContainsKey(Path) Then
			Dim mappedPath As String = Nothing
			' Mappings are followed in a chain: with a->b and b->c, a resolves to c. AddPathMapping
			' makes each chain end at a path that is not itself a key.
			While vMappings.TryGetValue(Path, mappedPath)
				Path = mappedPath
			End While
		End If

		' Paths start with "\", so element 0 is empty and the walk starts at 1. "\Bank\Card" gives
		' {"", "Bank", "Card"}.
		Return GetByPath(Path.Split("\"c), 1, Type)
	End Function

	''' <summary>
	''' Retrieves the item starting from this node that is at the Path expressed as an array of strings
	''' </summary>
	''' <param name="Path"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetByPath(ByVal Path As String(), ByVal Index As Integer, ByVal Type As Type) As AbstractSecureItem
		' This happens for a path without a leading "\". For example, "Bank" splits to {"Bank"}.
		If Index > Path.Length - 1 Then
			Throw New InvalidPathException
		End If
		' Option Compare Text makes this match case-insensitive, so sibling folders "Bank" and
		' "bank" make SingleOrDefault throw.
		Dim Folder As SecureFolder = Folders.Where(Function(f) f.Name = Path(Index)).SingleOrDefault
		If Folder Is Nothing AndAlso Index < Path.Length - 1 Then
			Throw New InvalidPathException
		End If
		If Folder IsNot Nothing Then
			' The runtime type must be exactly Type, so a folder that is not a match falls through
			' to the items. A folder and an item may therefore share a name.
			If Index = Path.Length - 1 AndAlso Folder.GetType Is Type Then
				Return Folder
			End If
			If Index < Path.Length - 1 Then
				Return Folder.GetByPath(Path, Index + 1, Type)
			End If
		End If
		' Two items of the same type whose names differ only in case make SingleOrDefault throw.
		Dim Item As SecureDataItem = Items.Where(Function(i) i.GetType Is Type AndAlso i.Name = Path(Index)).SingleOrDefault
		If Item Is Nothing Then
			Throw New InvalidPathException
		End If
		Return Item
	End Function

	''' <summary>
	''' Move the content of the current node to the object Folder
	''' </summary>
	''' <param name="Folder"></param>
	''' <remarks></remarks>
	Public Sub MoveContentTo(ByVal Folder As SecureFolder)
		' The target takes these same list instances, so both folders share them from here on. The
		' root's flat list does not change.
		Folder.vItems = vItems
		Folder.vSubFolder = vSubFolder

		For Each f In Folder.vSubFolder
			f.Owner = Folder
		Next

		For Each item In Folder.vItems
			item.Owner = Folder
		Next
	End Sub

	Public Overrides ReadOnly Property Description() As String
		Get
			Dim s As String = String.Empty
			' At most the first four children are listed. For example, three children give "A, B,
			' C" once the trailing ", " is removed.
			For Each item In FoldersAndItems.Take(4)
				s &= item.Name & ", "
			Next
			If s.Length > 0 Then
				s = s.Remove(s.Length - 2, 2)
			End If
			Return s
		End Get
	End Property

	Private Sub AddToLeaves(ByVal Item As SecureDataItem)
		If Not IsRoot Then
			Throw New InvalidOperationException
		End If
		If vAllItems Is Nothing Then
			vAllItems = New List(Of SecureDataItem)
		End If
		vAllItems.Add(Item)
	End Sub

	Private Sub RemoveFromLeaves(ByVal Item As SecureDataItem)
		If Not IsRoot Then
			Throw New InvalidOperationException
		End If
		If vAllItems Is Nothing Then
			vAllItems = New List(Of SecureDataItem)
		End If
		' An item missing from the root's list is an error.
		If Not vAllItems.Remove(Item) Then
			Throw New ArgumentException("Non appartiene a questo folder", "Item")
		End If

		'Se è un Item, invalidare la lista Favourites
		InvalidateFavourites()
	End Sub

	''' <summary>
	''' Actually does node swap in the tree
	''' </summary>
	''' <param name="Item"></param>
	''' <remarks></remarks>
	Public Overrides Sub Add(ByVal Item As PandorasWallet.Security.AbstractSecureItem)
		' Items reach the root's flat list through Item.Root, which must resolve to this tree's
		' root.
		MyBase.Add(Item)
		LoadDataFromAttachedNode()

		If TypeOf Item Is SecureFolder Then
			vSubFolder.Add(DirectCast(Item, SecureFolder))
			' Both lists are kept sorted by name after every single Add.
			vSubFolder.Sort(FoldersComparer)
		Else
			vItems.Add(DirectCast(Item, SecureDataItem))
			Item.Root.AddToLeaves(DirectCast(Item, SecureDataItem))
			vItems.Sort(ItemsComparer)
		End If
	End Sub

	Public Overrides Sub Remove()
		' The content goes with the folder: items below it, at any depth, also leave the root's
		' flat list.
		For Each Child In GetChildren().ToList()
			Child.Remove()
		Next
		Detach()
	End Sub

	Friend Overloads Sub Remove(ByVal Item As SecureDataItem)
		vItems.Remove(Item)
		Item.Root.RemoveFromLeaves(Item)
	End Sub

	Public Overrides Sub Detach()
		' Only the sub-folder link is removed. Items below this folder stay in the root's flat
		' list, so a moved folder keeps them findable.
		Owner.vSubFolder.Remove(Me)
	End Sub

	''' <summary>
	''' Sub-folders are written before items, each in list order.
	''' </summary>
	Public Overrides Function AsXmlElement() As System.Xml.Linq.XElement
		Dim FolderElement As New Xml.Linq.XElement("folder")
		FolderElement.@name = Name
		FolderElement.@image = ImageName

		For Each subfolder In Folders
			FolderElement.Add(subfolder.AsXmlElement)
		Next

		For Each item In Items
			FolderElement.Add(item.AsXmlElement)
		Next

		Return FolderElement
	End Function

End Class
