' Keeps a picture's bytes in an isolated-storage file for the current account, under a "pictures"
' folder, named from the item's Name, "_" and a creation timestamp. The XML element records only
' the name, image, view count, size and timestamp, so the file path can be rebuilt from it.
' Picture decodes the file on first access and caches the bitmap. Remove deletes the file and
' clears that cache before the owning folder unlinks the item. Search matching also accepts a
' number compared against the picture's size.
Imports System.IO.IsolatedStorage
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging

Partial Public Class SecurePicture
    Inherits SecureDataItem

    ''' <summary>
    ''' Ticks taken when the object is built. The file name depends on this value, so the same Name
    ''' at a different tick gets its own file. AsXmlElement saves it so the same file can be found
    ''' again.
    ''' </summary>
    Private vTimeStamp As Long = Date.Now.Ticks
	Private vSize As Size
	Private vImage As BitmapSource

    Sub New(ByVal Name As String)
        MyBase.New(Name, "picture")
    End Sub


    Public Overrides ReadOnly Property Description() As String
        Get
            ' Each side is rounded with Convert.ToInt32, so an 800x600 picture reads "800x600".
            ' Before any size is set, or after Remove, it reads "0x0".
            Return Convert.ToInt32(vSize.Width) & "x" & Convert.ToInt32(vSize.Height)
        End Get
    End Property

    Protected Overrides ReadOnly Property ImagesFolderName As String
        Get
            Return "items"
        End Get
    End Property

    Public Overrides Sub Remove()
		Using AppStorage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication

            ' The path is rebuilt from the current Name on every access. Deletion is skipped when
            ' no file exists there.
            If AppStorage.FileExists(Path.Combine(PicturesFolder, Name & "_" & vTimeStamp)) Then
                AppStorage.DeleteFile(Path.Combine(PicturesFolder, Name & "_" & vTimeStamp))
            End If

            'Ciò che rimane in memoria
			vImage = Nothing
			' Setting the Size structure to Nothing resets it to 0 by 0.
			vSize = Nothing
        End Using

        Owner.Remove(Me)
    End Sub

	Private Sub LoadPictureStream()
		Using AppStorage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication
			' FileMode.Open throws when the file is missing, so Picture fails rather than
			' returning Nothing.
			Using fi As IsolatedStorageFileStream = AppStorage.OpenFile(Path.Combine(PicturesFolder, Name & "_" & vTimeStamp), FileMode.Open)
				vImage = New BitmapImage()
				vImage.SetSource(fi)

			End Using
		End Using
	End Sub

    Public ReadOnly Property Picture As BitmapSource
        Get
			'se vImage è nothing devo caricare i dati da isolated
			If vImage Is Nothing Then
				LoadPictureStream()
			End If

			Return vImage
        End Get
    End Property

    ''' <summary>
    ''' Restituisce uno stream
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Function GetStream() As Stream
		Dim AppStorage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication

		' The stream is read-only, and the caller must dispose it.
		Return AppStorage.OpenFile(Path.Combine(PicturesFolder, Name & "_" & vTimeStamp), FileMode.Open, FileAccess.Read)

	End Function

	Public Sub CopyPictureTo(ByVal SecurePicture As SecurePicture)
		Using AppStorage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication
			Using image As IsolatedStorageFileStream = AppStorage.OpenFile(Path.Combine(PicturesFolder, Name & "_" & vTimeStamp), FileMode.Open)
				' The target receives an open stream on this picture's file, which is closed once
				' SetPictureStream returns.
				SecurePicture.SetPictureStream(image)
			End Using
		End Using
	End Sub

	Private ReadOnly Property PicturesFolder As String
		Get
			Return Path.Combine(Accounts.Current.Folder, "pictures")
		End Get
	End Property

	Public Overrides Sub Add(ByVal Item As PandorasWallet.Security.AbstractSecureItem)
		Throw New NotSupportedException
	End Sub

	Public Overrides Function AsXmlElement() As System.Xml.Linq.XElement
		Dim PictureElement As New Xml.Linq.XElement("picture")
		PictureElement.@name = Name
		PictureElement.@image = ImageName
		PictureElement.@views = CStr(ViewsCount)
		PictureElement.@w = CStr(vSize.Width)
		PictureElement.@h = CStr(vSize.Height)
		PictureElement.@timestamp = CStr(vTimeStamp)

		Return PictureElement
	End Function

	Friend Overrides Function Contains(ByVal Value As String) As Boolean
		Dim MatchDimensions As Boolean
		Dim Dimension As Integer
		If Integer.TryParse(Value, Dimension) Then
			' A numeric value matches when it is below the width or below the height. On an
			' 800x600 picture, "700" matches because 700 < 800, while "900" does not because it
			' reaches both sides.
			MatchDimensions = If(Dimension >= Convert.ToInt32(vSize.Width) AndAlso Dimension >= Convert.ToInt32(vSize.Height), False, True)
		End If
		Return MyBase.Contains(Value) Or MatchDimensions
	End Function

End Class
