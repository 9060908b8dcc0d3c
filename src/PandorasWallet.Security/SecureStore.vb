' Keeps one account's password store as a tree of SecureFolder nodes and saves it to a single file
' in the application's isolated storage, under the owner's folder. The tree is written as an XML
' document through Cipher.Encrypt with the current password and read back through Cipher.Decrypt.
' Any failure while reading is reported as InvalidPasswordException. Before Save, either Load must
' succeed or SetToDefault must build a tree, because Save serializes vRoot with vPassword. Save
' copies the old file to a .bak beside it first.
Imports System.IO.IsolatedStorage
Imports System.Security.Cryptography
Imports System.Xml.Linq
Public Class SecureStore
	Private vOwner As Account
	Private vRoot As SecureFolder
	Private vPassword As String

	Friend Sub New(ByVal Account As Account)
		vOwner = Account
	End Sub

	Public Sub SetToDefault()
		' Throws only when no file exists yet and a tree is already in memory. If a saved file
		' exists, or if there is no tree, the current tree is replaced by the sample data below.
		If Not IsCreated AndAlso Not vRoot Is Nothing Then Throw New InvalidOperationException("Lo store non è vuoto")

		vRoot = New SecureFolder("root", Nothing)

		'Web
		Dim web As New SecureFolder(My.Resources.StoreResources.Web, "folder")
		vRoot.Add(web)

		web.Add(New SecureFolder(My.Resources.StoreResources.Mail, "folder"))

		'Social Networks
		Dim social As New SecureFolder(My.Resources.StoreResources.SocialNetworks, "folder")
		web.Add(social)
		Dim item As New SecureItem("facebook") With {.ImageName = "facebook"}
		item.Add(New SecureItem.Field(My.Resources.StoreResources.Username, "myusername@facebook.com", False))
		item.Add(New SecureItem.Field("password", My.Resources.StoreResources.MyPassword, True))
		social.Add(item)

		'Banks
		Dim bank As New SecureFolder(My.Resources.StoreResources.Bank, "folder")
		vRoot.Add(bank)
		item = New SecureItem(My.Resources.StoreResources.MyBank) With {.ImageName = "bank"}
		item.Add(New SecureItem.Field("IBAN", "A2389024AS82435", True))
		item.Add(New SecureItem.Field(My.Resources.StoreResources.Website, "www.nationalbank.com", False))
		item.Add(New SecureItem.Field(My.Resources.StoreResources.Username, My.Resources.StoreResources.Example, False))
		item.Add(New SecureItem.Field("password", My.Resources.StoreResources.ComplexPassword, True))
		bank.Add(item)

	End Sub

	Public ReadOnly Property IsCreated() As Boolean
		Get
			Using dir As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
				Return dir.FileExists(File)
			End Using
		End Get
	End Property

	Friend Sub VerifyPassword(ByVal Password As String)
		Load(Password, True)
	End Sub

	''' <summary>
	''' Load and VerifyPassword both use this, so they decrypt and parse the file the same way. A
	''' missing file returns without error and leaves vRoot as it was.
	''' </summary>
	Private Sub Load(ByVal Password As String, ByVal PasswordTestOnly As Boolean)
		Using isoStore As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
			If Not isoStore.FileExists(File) Then Return
			Using isoFileStream As IsolatedStorageFileStream = isoStore.OpenFile(File, IO.FileMode.Open)
				Try
					Using stream As CryptoStream = Cipher.Decrypt(isoFileStream, Password)
						If Not PasswordTestOnly Then
							vRoot = New SecureFolder(XDocument.Load(stream).Root) : Return
						Else
							' The file is read as the store's XML, as a real load does: a wrong key may
							' still end in a block that passes for padding, but not in that XML.
							XDocument.Load(stream)
						End If
					End Using
				Catch ex As Exception
					' Every exception from opening the file, the cipher stream or parsing the XML
					' becomes InvalidPasswordException, whatever its cause.
					Throw New InvalidPasswordException
				End Try
			End Using
		End Using
	End Sub

	Public Sub Load(ByVal Password As String)
		' The password is kept only after the inner Load returns, so a wrong password throws first
		' and leaves the previous one. When no file exists, the password is still kept.
		Load(Password, False) : vPassword = Password
	End Sub
	Public ReadOnly Property Password() As String
		Get
			Return vPassword
		End Get
	End Property

	Public Sub ChangePassword(ByVal OldPassword As String, ByVal NewPassword As String)
		' The old password is checked only if one is given and a file exists, so an empty
		' OldPassword lets a first password be set. A failed check throws before anything changes.
		If Not String.IsNullOrEmpty(OldPassword) AndAlso IsCreated Then VerifyPassword(OldPassword)
		vPassword = NewPassword
		Save()
	End Sub

	Public Sub Save()
		Using isoStore As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
			Try
				' The copy is taken before FileMode.Create truncates the file. If the write fails,
				' the Catch restores it, and Finally deletes it.
				If isoStore.FileExists(File) Then isoStore.CopyFile(File, BackupFile)
				Using isoFileStream As IsolatedStorageFileStream = isoStore.OpenFile(File, IO.FileMode.Create)
					Using stream As CryptoStream = Cipher.Encrypt(isoFileStream, vPassword)
						Dim root As New XDocument(New XDeclaration("1.0", "utf-8", "yes"), vRoot.AsXmlElement)
						root.Save(stream)
					End Using
				End Using
			Catch
				If isoStore.FileExists(BackupFile) Then isoStore.CopyFile(BackupFile, File)
				Throw
			Finally
				If isoStore.FileExists(BackupFile) Then isoStore.DeleteFile(BackupFile)
			End Try
		End Using
	End Sub

	Private ReadOnly Property BackupFile As String
		Get
			' Keeps the same folder and base name and swaps the extension, so ...\store.dat
			' becomes ...\store.bak.
			Return IO.Path.ChangeExtension(File, ".bak")
		End Get
	End Property

	Public ReadOnly Property File() As String
		Get
			' Path of the store inside isolated storage, relative to the owner account's folder.
			Return IO.Path.Combine(vOwner.Folder, "store.dat")
		End Get
	End Property

	Public Property Root() As SecureFolder
		Get
			Return vRoot
		End Get
		Friend Set(ByVal value As SecureFolder)
			vRoot = value
		End Set
	End Property

End Class
