Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.IO.IsolatedStorage

''' <summary>
''' Extension helpers for isolated storage that copy and delete whole directory trees, built on a
''' buffered stream copy. CopyDirectory creates the destination, recurses into subfolders, then
''' copies each file through CopyFile, which streams bytes with CopyToStream. DeleteDirectory with
''' Recursive set empties the tree depth-first before removing the folder itself.
''' </summary>
Friend Module IsolatedStoreExtensions

    <Extension()> Public Sub CopyFile(store As IsolatedStorageFile, File As String, Destination As String)

        ' FileMode.Create truncates an existing destination, so copying onto a present file
        ' overwrites it, as when ChangeImage restores its backup.
        Using infile = store.OpenFile(File, FileMode.Open, FileAccess.Read),
            outfile = store.OpenFile(Destination, FileMode.Create, FileAccess.Write)
            CopyToStream(infile, outfile)
        End Using

    End Sub

    <Extension()> Public Sub CopyDirectory(store As IsolatedStorageFile, Directory As String, Destination As String)

        store.CreateDirectory(Destination)

        For Each dirname In store.GetDirectoryNames(Path.Combine(Directory, "*"))
            CopyDirectory(store, Path.Combine(Directory, dirname), Path.Combine(Destination, dirname))
        Next

        For Each filename In store.GetFileNames(Path.Combine(Directory, "*"))
            CopyFile(store, Path.Combine(Directory, filename), Path.Combine(Destination, filename))
        Next

    End Sub

    <Extension()> Public Sub DeleteDirectory(store As IsolatedStorageFile, Directory As String, Recursive As Boolean)

        If Not Recursive Then
            store.DeleteDirectory(Directory)
        Else
            ' Subfolders and files go first, so the last call meets an empty folder.
            For Each dirname In store.GetDirectoryNames(Path.Combine(Directory, "*"))
                DeleteDirectory(store, Path.Combine(Directory, dirname), True)
            Next
            For Each filename In store.GetFileNames(Path.Combine(Directory, "*"))
                store.DeleteFile(Path.Combine(Directory, filename))
            Next
            store.DeleteDirectory(Directory)
        End If

    End Sub

    <Extension()> Public Sub CopyToStream(SourceStream As Stream, DestinationStream As Stream)

        ' Buffer(1024) holds 1025 bytes, since the bound is the top index; each pass writes only
        ' the bytes read, ending when a read returns zero.
        Dim buffer(1024) As Byte
        Dim byteCount As Integer = SourceStream.Read(buffer, 0, buffer.Length)
        While byteCount > 0
            DestinationStream.Write(buffer, 0, byteCount)
            byteCount = SourceStream.Read(buffer, 0, buffer.Length)
        End While

    End Sub
End Module
