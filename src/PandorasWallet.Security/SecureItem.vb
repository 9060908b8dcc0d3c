''' <summary>
''' Represents an Item to be inserted inside a Folder
''' </summary>
''' <remarks></remarks>
Public Class SecureItem
	Inherits SecureDataItem

	''' <summary>
	''' Builds the item from a stored element. Its fields are read later, when Fields asks the base
	''' class to load the attached node.
	''' </summary>
	Sub New(ByVal Element As Xml.Linq.XElement)
		MyBase.New(Element)
	End Sub

	Sub New(ByVal Name As String)
		' A new item starts with an empty field list and the "item" image.
		MyBase.New(Name, "item")
		vFields = New List(Of Field)
	End Sub

	Public Overrides Function Clone() As SecureDataItem
		' MemberwiseClone would share the fields list, so the clone gets its own list of cloned
		' fields, each owned by the clone.
		Dim c As SecureItem = DirectCast(MyBase.MemberwiseClone, SecureItem)
		c.vFields = New List(Of Field)
		' Reading Fields first loads the original from its XML node if needed, so a not-yet-loaded
		' item is still copied in full.
		For Each field In Fields
			c.Add(field.Clone)
		Next
		Return c
	End Function

	Public Overrides Sub Add(ByVal Item As PandorasWallet.Security.AbstractSecureItem)
		' An item holds fields, not other secure items. Use the Add(Field) overload instead.
		Throw New NotSupportedException
	End Sub

	Public Overloads Sub Add(ByVal Field As Field)
		vFields.Add(Field)
		' Setting Owner lets Field.Remove reach this item's list later.
		Field.Owner = Me
	End Sub

	Public Shared Function FromTemplate(ByVal Template As Template) As SecureItem
		Dim item As New SecureItem(Template.Name) With {.ImageName = Template.ImageName}

		For Each templateField In Template.Fields
			' Template fields become empty fields. A Nothing value is not stored, so Value stays
			' Nothing until it is set.
			item.Add(New Field(templateField.Name, Nothing, templateField.IsSecure))
		Next

		Return item
	End Function

	Private vFields As List(Of Field)
	''' <summary>
	''' Shared by every SecureItem and filled once, on the first ImageName read.
	''' </summary>
	Private Shared vImageMappings As List(Of String)

	Public ReadOnly Property Fields() As IEnumerable(Of Field)
		Get
			' Loads from the attached node before the list is returned, so callers see parsed
			' fields.
			LoadDataFromAttachedNode()
			Return vFields
		End Get
	End Property

	Protected Overrides ReadOnly Property ImagesFolderName As String
		Get
			Return "items"
		End Get
	End Property

	<Obsolete("Questo metodo sarà rimosso nella versione 1.9")>
	Private Shared Sub LoadMappings()
		vImageMappings = New List(Of String)
		vImageMappings.Add("bank")
		vImageMappings.Add("bomb")
		vImageMappings.Add("bone")
		vImageMappings.Add("book 2")
		vImageMappings.Add("book")
		vImageMappings.Add("butterfly")
		vImageMappings.Add("clouds")
		vImageMappings.Add("coffee")
		vImageMappings.Add("credit card")
		vImageMappings.Add("diamond")
		vImageMappings.Add("disk")
		vImageMappings.Add("duck")
		vImageMappings.Add("facebook")
		vImageMappings.Add("gmail")
		vImageMappings.Add("google")
		vImageMappings.Add("home")
		vImageMappings.Add("item")
		vImageMappings.Add("mail")
		vImageMappings.Add("mail2")
		vImageMappings.Add("money")
		vImageMappings.Add("msn")
		vImageMappings.Add("myspace")
		vImageMappings.Add("notes")
		vImageMappings.Add("paperclip")
		vImageMappings.Add("pc")
		vImageMappings.Add("phone")
		vImageMappings.Add("picture")
		vImageMappings.Add("plane")
		vImageMappings.Add("poison")
		vImageMappings.Add("radiation")
		vImageMappings.Add("reddit")
		vImageMappings.Add("sim")
		vImageMappings.Add("snowflake")
		vImageMappings.Add("software")
		vImageMappings.Add("stop")
		vImageMappings.Add("tag")
		vImageMappings.Add("twitter 2")
		vImageMappings.Add("twitter")
		vImageMappings.Add("vault")
		vImageMappings.Add("web 2")
		vImageMappings.Add("web")
		vImageMappings.Add("wifi")
		vImageMappings.Add("yahoo")
		vImageMappings.Add("yield")
	End Sub

	Public Overrides Property ImageName() As String
		Get
			If vImageMappings Is Nothing Then
				LoadMappings()
			End If

			' The check uses List.Contains, so a name must match an entry exactly, case included.
			' Any other name is stored back as "item", which makes this getter change the item.
			' AsXmlElement therefore always writes a known name.
			If vImageMappings.Contains(MyBase.ImageName) = False Then
				MyBase.ImageName = "item"
			End If

			Return MyBase.ImageName
		End Get
		Set(ByVal value As String)
			MyBase.ImageName = value
		End Set
	End Property

	Public Overrides ReadOnly Property Description() As String
		Get
			Dim s As String = String.Empty
			For Each field In Fields
				' Names are joined with ", " and the final separator is trimmed. For fields "user"
				' and "pin" this gives "user, pin". With no fields the result is an empty string.
				s &= field.FieldName & ", "
			Next
			If s.Length > 0 Then
				s = s.Remove(s.Length - 2, 2)
			End If
			Return s
		End Get
	End Property

	Public Overrides Sub Remove()
		' The owning folder unlinks the item and also drops it from the root's flat list of items.
		Owner.Remove(Me)
	End Sub

	Protected Friend Overrides Sub InternalLoadDataFromAttachedNode()
		vFields = New List(Of Field)

		For Each item In AttachedNode.Elements
			' Each child element becomes a Field through Add, so every field gets this item as its
			' Owner.
			Add(New Field(item))
		Next
	End Sub

	Public Overrides Function AsXmlElement() As System.Xml.Linq.XElement
		Dim ItemElement As New Xml.Linq.XElement("item")
		ItemElement.@name = Name
		ItemElement.@image = ImageName
		ItemElement.@views = CStr(ViewsCount)

		For Each field In Fields
			ItemElement.Add(field.AsXmlElement)
		Next

		Return ItemElement
	End Function

	Friend Overrides Function Contains(ByVal Value As String) As Boolean
		If MyBase.Contains(Value) Then
			Return True
		End If

		If Fields Is Nothing Then
			' The test is a lowercase prefix check, so Value must already be lowercase, as Search
			' passes it. "us" matches a field named "Username". This branch reads the names
			' straight from the raw <field> elements.
			Return AttachedNode.<field>.Where(Function(f) f.@name.ToLower.StartsWith(Value)).FirstOrDefault IsNot Nothing

		Else
			Return Fields.Where(Function(f) f.FieldName.ToLower.StartsWith(Value)).FirstOrDefault IsNot Nothing

		End If
	End Function

	Public Class Field

		Private _Owner As SecureItem
		Friend Sub New(ByVal Element As Xml.Linq.XElement)
			FieldName = Element.@name
			' Boolean.Parse throws when the secure attribute is missing or is not "True" or
			' "False" in any letter case. The "True"/"False" text that AsXmlElement writes reads
			' back correctly.
			IsSecure = Boolean.Parse(Element.@secure)
			Value = Element.Value
		End Sub

		Public Sub New(ByVal Name As String, ByVal Value As String, ByVal IsSecure As Boolean)
			FieldName = Name
			' Null and empty values both leave Value as Nothing.
			If String.IsNullOrEmpty(Value) = False Then
				Me.Value = Value
			End If
			Me.IsSecure = IsSecure
		End Sub

		Public Function Clone() As Field
			' The copy keeps the same Owner until SecureItem.Add reassigns it.
			Return DirectCast(MyBase.MemberwiseClone, Field)
		End Function

		Friend Property Owner As SecureItem
			Get
				Return _Owner
			End Get
			Set(value As SecureItem)
				_Owner = value
			End Set
		End Property
		Public Property FieldName As String
		Public Property IsSecure As Boolean
		Public Property Value As String

		Friend Function AsXmlElement() As Xml.Linq.XElement
			Dim FieldElement As New Xml.Linq.XElement("field")
			FieldElement.@name = FieldName
			FieldElement.@secure = CStr(IsSecure)
			' A Nothing value is written as an empty element and reads back as an empty string.
			FieldElement.Value = If(Value, String.Empty)

			Return FieldElement
		End Function

		Public Sub Remove()
			' The field is taken out of its owner's list, and its Owner is then cleared.
			Owner.vFields.Remove(Me)
			Owner = Nothing
		End Sub
	End Class

End Class
