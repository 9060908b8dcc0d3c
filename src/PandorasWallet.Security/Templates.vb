' Describes item templates and keeps one account's templates as .pt files in a templates folder of
' isolated storage. Each template is a name, an image name and an ordered list of fields, each
' flagged secure or not. TemplatesStore holds a sorted list of TemplateDescriptor entries; each
' reads only the image name from its file and takes its name from the file name. Two built-in
' descriptors with no file are appended at the end of that list, and a full Template is read only
' on request, through GetByName and FromDescriptor. Every change to the list removes the two
' built-ins, edits and sorts the list, then appends them again.
Imports System.IO.IsolatedStorage
Imports System.Windows
Imports System.Xml.Linq

''' <summary>
''' Raised by TemplatesStore.Add when a file for the template's name already exists; the message
''' quotes the name.
''' </summary>
Public Class TemplateAlreadyExistException
	Inherits Exception

	Public Sub New(ByVal Name As String)
		MyBase.New(String.Concat("'", Name, "' already exist"))
	End Sub

End Class

Public Class Template
	Private vImage As String
	Private vName As String
	''' <summary>
	''' Field order is kept as is by Save, AsXmlElement and both readers.
	''' </summary>
	Private vFields As List(Of Field) = New List(Of Field)
	Private Shared vContrastColor As String

	Public Sub New()
		vName = "new template" : vImage = "item"
	End Sub

	''' <summary>
	''' A blank template named "new template" with image "item" and one non-secure field.
	''' FromDescriptor returns a fresh one for both built-in descriptors.
	''' </summary>
	Public Shared Function GetDefault() As Template
		Dim ret As Template = New Template
		ret.Fields.Add(New Field("new field", False))
		Return ret
	End Function

	Friend Shared Function FromDescriptor(ByVal Descriptor As TemplateDescriptor) As Template
		If Descriptor.IsDefault Then Return GetDefault()

		' The name comes from the descriptor, which takes it from the file name. The file supplies
		' the image and fields in the order Save wrote them.
		Dim ret As New Template With {.vName = Descriptor.Name}
		Using storage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
			Using stream As IsolatedStorageFileStream = storage.OpenFile(Descriptor.File, IO.FileMode.Open)
				Using reader As New IO.BinaryReader(stream)
					ret.vImage = reader.ReadString()
					' The count is a single byte, so a count of 0 reads no fields and at most 255
					' can be listed.
					For i As Integer = 1 To reader.ReadByte
						ret.vFields.Add(New Field(reader))
					Next
				End Using
			End Using
		End Using
		Return ret
	End Function

	Public Sub New(ByVal Name As String, ByVal Image As String)
		vName = Name : vImage = Image
	End Sub

	Public Sub New(ByVal Element As XElement)
		' ImageName is set through its setter, so an element without an image attribute throws
		' ArgumentNullException. The name is taken as it stands, even if the attribute is absent.
		Name = Element.@name
		ImageName = Element.@image
		' Every child element is read as a field, whatever its tag.
		For Each c As XElement In Element.Elements
			vFields.Add(New Field(c))
		Next
	End Sub

	Public ReadOnly Property Fields() As List(Of Field)
		Get
			Return vFields
		End Get
	End Property

	Public Property ImageName() As String
		Get
			Return vImage
		End Get
		Set(ByVal value As String)
			' A null or empty name throws, so ImageUrl always has a file name to put in the path.
			If String.IsNullOrEmpty(value) Then Throw New ArgumentNullException("Image")
			vImage = value
		End Set
	End Property

	''' <summary>
	''' The colour is chosen once per process from the phone theme resource and cached in the shared
	''' field. A theme change after the first call is therefore not picked up.
	''' </summary>
	Private Shared Function GetContrastColorName() As String
		If String.IsNullOrEmpty(vContrastColor) Then
			If CType(Application.Current.Resources("PhoneDarkThemeVisibility"), Visibility) = Visibility.Visible Then
				vContrastColor = "white"
			Else
				vContrastColor = "black"
			End If
		End If

		Return vContrastColor
	End Function
	Public ReadOnly Property ImageUrl() As Uri
		Get
			' For example, a dark theme with image "mail" gives images/items/white/mail.png.
			Return New Uri(String.Concat("images/items/", GetContrastColorName(), "/", ImageName, ".png"), UriKind.Relative)
		End Get
	End Property

	Public Property Name() As String
		Get
			Return vName
		End Get
		Set(ByVal value As String)
			vName = value
		End Set
	End Property

	Public Function Clone() As Template
		' MemberwiseClone would share vFields with the original, so a new list of field copies is
		' built. Editing the clone's fields then leaves this template untouched.
		Dim ret As Template = MemberwiseClone()
		ret.vFields = New List(Of Field)
		For Each f As Field In vFields
			ret.vFields.Add(f.Clone)
		Next

		Return ret
	End Function

	Friend Sub Save(ByVal Stream As IO.Stream)
		' Disposing the writer also closes the stream passed in. Layout: a length-prefixed image
		' string, one count byte, then each field's name string and Boolean.
		Using writer As New IO.BinaryWriter(Stream)
			writer.Write(vImage)
			' CByte throws OverflowException above 255 fields, after the image string has already
			' been written.
			Stream.WriteByte(CByte(vFields.Count))
			For Each f As Field In vFields
				f.Save(writer)
			Next
		End Using
	End Sub

	''' <summary>
	''' Inverse of the XElement constructor: writes the name and image attributes, then one field
	''' child per field in list order.
	''' </summary>
	Public Function AsXmlElement() As XElement
		Dim ret As New XElement("item")
		ret.@name = Name
		ret.@image = ImageName
		For Each f As Field In Fields
			ret.Add(f.AsXmlElement)
		Next
		Return ret
	End Function

	''' <summary>
	''' A light list entry. A file-backed entry reads only the leading image string of a .pt file; a
	''' built-in entry has no file and keeps the name and image it was given.
	''' </summary>
	Public Class TemplateDescriptor
		Private vImage As String
		Private vName As String
		Private vFile As String

		Friend Sub New(ByVal Name As String, ByVal Image As String)
			vImage = Image : vName = Name
		End Sub

		Friend Sub New(ByVal File As String, ByVal Stream As IO.Stream)
			vFile = File
			' Disposing the reader also closes the stream, so the caller's own Using block only
			' repeats the close.
			Using reader As New IO.BinaryReader(Stream)
				vImage = reader.ReadString()
			End Using
		End Sub

		Friend ReadOnly Property IsDefault() As Boolean
			Get
				' Built-in entries are exactly those created without a file.
				Return String.IsNullOrEmpty(vFile)
			End Get
		End Property

		Public ReadOnly Property Name() As String
			Get
				If IsDefault Then Return vName

				' For example, ...\templates\Email.pt gives the name Email.
				Return IO.Path.GetFileNameWithoutExtension(vFile)
			End Get
		End Property

		Public ReadOnly Property ImageName() As String
			Get
				Return vImage
			End Get
		End Property
		Public ReadOnly Property ImageUrl() As Uri
			Get
				Return New Uri(String.Concat("images/items/", GetContrastColorName(), "/", ImageName, ".png"), UriKind.Relative)
			End Get
		End Property

		Friend ReadOnly Property File() As String
			Get
				Return vFile
			End Get
		End Property

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			' Entries compare by file path alone, so List.Remove finds a descriptor by its file.
			' Two built-ins, both without a file, compare equal.
			If obj Is Nothing OrElse CType(obj, TemplateDescriptor).File <> vFile Then Return False
			Return True
		End Function
	End Class

	Public Class Field
		Private vName As String
		Private vIsSecure As Boolean

		Public Sub New(ByVal Name As String, ByVal IsSecure As Boolean)
			vName = Name : vIsSecure = IsSecure
		End Sub

		Friend Sub New(ByVal Element As XElement)
			vName = Element.@name
			' The secure attribute must hold text that Boolean.Parse accepts, such as the "True"
			' or "False" that AsXmlElement writes.
			vIsSecure = Boolean.Parse(Element.@secure)
		End Sub

		''' <summary>
		''' Reads the layout Field.Save writes: the name string, then one Boolean.
		''' </summary>
		Public Sub New(ByVal Stream As IO.BinaryReader)
			vName = Stream.ReadString()
			vIsSecure = Stream.ReadBoolean()
		End Sub

		Public Property Name() As String
			Get
				Return vName
			End Get
			Set(ByVal value As String)
				If String.IsNullOrEmpty(value) Then Throw New ArgumentNullException("FieldName")
				vName = value
			End Set
		End Property

		Public Function Clone() As Field
			' A shallow copy is enough because both members are a string and a Boolean.
			Return MemberwiseClone()
		End Function

		Public Property IsSecure() As Boolean
			Get
				Return vIsSecure
			End Get
			Set(ByVal value As Boolean)
				vIsSecure = value
			End Set
		End Property

		Friend Sub Save(ByVal Stream As IO.BinaryWriter)
			Stream.Write(vName) : Stream.Write(vIsSecure)
		End Sub

		Public Function AsXmlElement() As XElement
			Dim ret As New XElement("field")
			ret.@name = Name
			' CStr gives "True" or "False", which the XElement constructor parses back.
			ret.@secure = CStr(IsSecure)
			Return ret
		End Function

	End Class

End Class

Public Class TemplatesStore
	Implements IEnumerable(Of Template.TemplateDescriptor)

	''' <summary>
	''' Once each operation completes, the last two entries are the built-ins appended by
	''' AddDefaults; the entries before them are sorted by name.
	''' </summary>
	Private vTemplates As List(Of Template.TemplateDescriptor)

	Private vAccount As Account

	''' <summary>
	''' Orders entries by Name using String.Compare, which is culture-sensitive.
	''' </summary>
	Private Shared TemplatesComparer As Comparison(Of Template.TemplateDescriptor) = AddressOf CompareTemplates

	Friend Sub New(ByVal Account As Account)
		vAccount = Account
		vTemplates = New List(Of Template.TemplateDescriptor)
		' The list is filled from storage straight away.
		Refresh()
	End Sub

	Public Sub SetToDefault()
		Dim newTemplate As Template
		' ToList takes a copy because each Remove edits vTemplates while the loop runs. Each
		' Remove also deletes that template's file and appends the built-ins again, so afterwards
		' only those two remain.
		For Each t As Template.TemplateDescriptor In vTemplates.ToList()
			If Not t.IsDefault Then Remove(t)
		Next

		' Count is 0 only if the list was empty on entry. The built-ins are then appended here,
		' because each Add below starts by removing the last two entries.
		If vTemplates.Count = 0 Then AddDefaults()

		' Each Add writes a .pt file. With the old files deleted above, a clash happens only if
		' two resource names below are equal, and it throws TemplateAlreadyExistException.
		newTemplate = New Template(My.Resources.TemplatesResources.Email, "mail")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Address, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.ServerAddress, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.ServerPOP3, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.ServerSMTP, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.PC, "pc")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Workgroup, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.CreditCard, "credit card")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.SecurityCode, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Bank, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Number, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Website, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.PIN, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.ExpirationDate, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.BankAccount, "bank")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Agency, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.AgencyAddress, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Bank, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.ABI, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.CAB, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.CIN, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.BBAN, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.IBAN, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.AccountNumber, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.SWIFT, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.AgencyPhoneNumber, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.Contact, "phone")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Company, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.MobilePhone, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Email, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Address, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Website, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.WorkPhone, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Phone, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.SoftwareLicense, "software")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.LicenseNumber, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Product, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Website, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.SoftwareHouse, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.Note, "notes")
		newTemplate.Fields.Add(New Template.Field(My.Resources.TemplatesResources.Note, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.ExpirationDate, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.WifiNetwork, "wifi")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.RouterAddress, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.RouterPassword, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.RouterUsername, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Proxy, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.SSID, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.NetworkKey, True))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.OnlineService, "clouds")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Id, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Expiration, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Website, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.SIM, "sim")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.PhoneNumber, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.PIN, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.PUK, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Website, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.Website, "web")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Url, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		Add(newTemplate)

		newTemplate = New Template(My.Resources.TemplatesResources.FrequentFlyer, "plane")
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Alliance, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Company, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Level, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Username, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Password, True))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Number, False))
		newTemplate.Fields.Add(New Template.Field(My.Resources.FieldsResources.Website, False))
		Add(newTemplate)

	End Sub

	Public Sub Refresh()
		vTemplates.Clear()
		Using store As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
			' The folder is created on first use so that GetFileNames has a directory to list.
			If Not store.DirectoryExists(Folder) Then store.CreateDirectory(Folder)
			Dim fn As String, ff As String
			' GetFileNames returns bare names, so each is joined to the folder before opening.
			' Each file's stream is closed before the next is opened.
			For Each fn In store.GetFileNames(IO.Path.Combine(Folder, "*.pt"))
				ff = IO.Path.Combine(Folder, fn)
				Using stream As IsolatedStorageFileStream = store.OpenFile(ff, IO.FileMode.Open)
					vTemplates.Add(New Template.TemplateDescriptor(ff, stream))
				End Using
			Next
		End Using
		' Sorting before AddDefaults keeps the built-ins at the end instead of mixed in by name.
		vTemplates.Sort(TemplatesComparer)
		AddDefaults()
	End Sub

	Private Shared Function CompareTemplates(ByVal t1 As Template.TemplateDescriptor, ByVal t2 As Template.TemplateDescriptor) As Integer
		Return String.Compare(t1.Name, t2.Name)
	End Function

	Private Sub AddDefaults()
		vTemplates.Add(New Template.TemplateDescriptor(My.Resources.TemplatesResources.Picture, "picture"))
		vTemplates.Add(New Template.TemplateDescriptor(My.Resources.TemplatesResources.NewTemplate, "item"))
	End Sub
	Private Sub RemoveDefaults()
		' Drops the last two entries, which must be the built-ins. With fewer than two entries,
		' RemoveRange throws ArgumentException.
		vTemplates.RemoveRange(vTemplates.Count - 2, 2)
	End Sub

	Public Sub Add(ByVal Template As Template)
		Using store As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
			' The template's name becomes the file name, so names are unique within the folder.
			Dim fn As String = IO.Path.Combine(Folder, Template.Name & ".pt")
			If store.FileExists(fn) Then Throw New TemplateAlreadyExistException(Template.Name)

			Using stream As IsolatedStorageFileStream = store.OpenFile(fn, IO.FileMode.Create)
				Template.Save(stream)
			End Using
			' The built-ins come off only after the file is written, so a failed write leaves the
			' list unchanged. The new entry then goes in, and the list is sorted before the
			' built-ins are appended again.
			RemoveDefaults()

			' The descriptor is built by reading the file back, as Refresh does, so its image is
			' what was stored.
			Using stream As IsolatedStorageFileStream = store.OpenFile(fn, IO.FileMode.Open)
				vTemplates.Add(New Template.TemplateDescriptor(fn, stream))
			End Using
		End Using

		vTemplates.Sort(TemplatesComparer) : AddDefaults()
	End Sub

	Public Sub Remove(ByVal Template As Template)
		Remove(Template.Name)
	End Sub
	Public Sub Remove(ByVal Name As String)
		' Single throws InvalidOperationException when no entry or more than one has that name. A
		' built-in's name reaches the descriptor overload, which throws.
		Remove(vTemplates.Where(Function(t As Template.TemplateDescriptor) t.Name = Name).Single)
	End Sub

	Public Sub Remove(ByVal Template As Template.TemplateDescriptor)
		' Built-ins have no file, so they cannot be removed.
		If Template.IsDefault Then Throw New InvalidOperationException("Impossibile eliminare un template di default")
		Using store As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
			If Not store.FileExists(Template.File) Then Throw New IO.FileNotFoundException()
			store.DeleteFile(Template.File)
			' The file is deleted before the entry leaves the list. vTemplates.Remove finds the
			' entry by file path through Equals.
			vTemplates.Remove(Template) : RemoveDefaults()
		End Using

		vTemplates.Sort(TemplatesComparer) : AddDefaults()
	End Sub

	Public Function GetByName(ByVal Name As String) As Template
		' Loads the full template from its file, or a fresh default for a built-in name. Single
		' throws if the name is absent or shared.
		Return Template.FromDescriptor(vTemplates.Where(Function(t As Template.TemplateDescriptor) t.Name = Name).Single)
	End Function

	Public ReadOnly Property Templates() As IEnumerable(Of Template.TemplateDescriptor)
		Get
			' Returns the live list, so callers see later changes without calling Refresh.
			Return vTemplates
		End Get
	End Property

	Private ReadOnly Property Folder() As String
		Get
			' For example, an account folder X gives X\templates; every .pt file sits directly in
			' it.
			Return IO.Path.Combine(vAccount.Folder, "templates")
		End Get
	End Property

	''' <summary>
	''' Both enumerators walk the same list that Templates returns.
	''' </summary>
	Private Function GetEnumerator() As IEnumerator(Of Template.TemplateDescriptor) Implements IEnumerable(Of Template.TemplateDescriptor).GetEnumerator
		Return vTemplates.GetEnumerator()
	End Function

	Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return vTemplates.GetEnumerator()
	End Function
End Class
