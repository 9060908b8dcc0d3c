' Adds file and directory copying and recursive deletion inside a single IsolatedStorageFile.
' CopyDirectory recurses into subfolders, then copies each file through CopyFile. CopyFile streams
' the bytes with CopyToStream. DeleteDirectory empties folders from the innermost outward before
' removing each one.
Imports System.IO
Imports System.IO.IsolatedStorage

Namespace IO
Public Module IsolatedStoreExtensions

    ''' <summary>
    ''' Copia un file in un altro file all'interno dello stesso store
    ''' </summary>
    ''' <remarks>
    ''' Vedi http://msdn.microsoft.com/en-us/library/windowsphone/develop/ff967593(v=vs.92).aspx
    ''' </remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub CopyFile(store As IsolatedStorageFile, File As String, Destination As String)
        ' The source must exist. FileMode.Create overwrites any existing destination file.
        Using SourceStream As IsolatedStorageFileStream = store.OpenFile(File, FileMode.Open, FileAccess.Read),
              DestinationStream As IsolatedStorageFileStream = store.OpenFile(Destination, FileMode.Create, FileAccess.Write)

            CopyToStream(SourceStream, DestinationStream)

        End Using
    End Sub

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub CopyDirectory(store As IsolatedStorageFile, Directory As String, Destination As String)
        ' The destination folder is created first so that nested folders and files have a parent
        ' to be written into.
        store.CreateDirectory(Destination)

        Dim Folder As String
        For Each Folder In store.GetDirectoryNames(Path.Combine(Directory, "*"))
            CopyDirectory(store, Path.Combine(Directory, Folder), Path.Combine(Destination, Folder))
        Next

        Dim File As String
        For Each File In store.GetFileNames(Path.Combine(Directory, "*"))
            CopyFile(store, Path.Combine(Directory, File), Path.Combine(Destination, File))
        Next
    End Sub

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub DeleteDirectory(store As IsolatedStorageFile, Directory As String, Recursive As Boolean)
        If Not Recursive Then
            ' Without recursion, the platform call is used as is, and it only succeeds on an empty
            ' folder.
            store.DeleteDirectory(Directory)
            Return
        End If

        ' Elimina le cartelle startendo dalla più interna
        Dim Folder As String
        ' Children are removed first because a folder can only be deleted once it is empty.
        For Each Folder In store.GetDirectoryNames(Path.Combine(Directory, "*"))
            DeleteDirectory(store, Path.Combine(Directory, Folder), True)
        Next

        ' Elimina tutti i file
        Dim File As String
        For Each File In store.GetFileNames(Path.Combine(Directory, "*"))
            store.DeleteFile(Path.Combine(Directory, File))
        Next

        ' Elimina la cartella corrente
        store.DeleteDirectory(Directory)
    End Sub

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub CopyToStream(SourceStream As Stream, DestinationStream As Stream)
        ' A VB array bound of 1024 gives 1025 bytes. The loop ends when Read returns 0 at end of
        ' stream.
        Dim BUFFER(1024) As Byte

        Dim BytesCount As Integer = SourceStream.Read(BUFFER, 0, BUFFER.Length)
        Do While BytesCount > 0
            DestinationStream.Write(BUFFER, 0, BytesCount)
            BytesCount = SourceStream.Read(BUFFER, 0, BUFFER.Length)
        Loop
    End Sub

End Module
End Namespace
