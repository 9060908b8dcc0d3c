Imports System.IO.IsolatedStorage
Imports System.IO
Imports System.Windows

Partial Public Class SecurePicture

	Friend Sub New(ByVal Element As Xml.Linq.XElement)
		MyBase.New(Element)
		' The vTimeStamp initializer runs after the base constructor has loaded the node, so the
		' stored ticks are read again here.
		vTimeStamp = CLng(Element.@timestamp)
	End Sub

	Protected Friend Overrides Sub InternalLoadDataFromAttachedNode()
		vSize = New Size(CDbl(AttachedNode.@w), CDbl(AttachedNode.@h))
	End Sub

	Public Overrides Function Clone() As SecureDataItem
		Return DirectCast(MyBase.MemberwiseClone, SecurePicture)
	End Function

	''' <summary>
	''' Stores the stream's bytes as this picture's file and takes the size from the decoded image.
	''' </summary>
	Public Sub SetPictureStream(ByVal Stream As Stream)
		Using AppStorage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication
			If Not AppStorage.DirectoryExists(PicturesFolder) Then AppStorage.CreateDirectory(PicturesFolder)
			Using fi As IsolatedStorageFileStream = AppStorage.OpenFile(Path.Combine(PicturesFolder, Name & "_" & vTimeStamp), FileMode.Create)
				Stream.CopyTo(fi)
			End Using
		End Using

		LoadPictureStream()
		vSize = New Size(vImage.PixelWidth, vImage.PixelHeight)
	End Sub

End Class
