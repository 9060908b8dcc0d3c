Imports System.IO.IsolatedStorage
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports EvdaLor.IO.StreamExtensions

''' <summary>
''' Defines an account
''' </summary>
''' <remarks></remarks>
Public Class Account

    Public vName As String
    Public vImage As String
    Private vBmp As BitmapImage
    Private vStore As SecureStore
    Private vSettings As Settings

    Private vTemplates As TemplatesStore

    Public Sub New(Folder As String, Storage As IsolatedStorageFile)

        If Not Storage.DirectoryExists(Folder) Then Throw New DirectoryNotFoundException(Folder & " not found")

        vName = Path.GetFileName(Folder)
        vImage = Path.Combine(Folder, "avatar")
        If Not Storage.FileExists(vImage) Then vImage = Nothing

    End Sub

    ''' <summary>
    ''' Create an account
    ''' </summary>
    ''' <param name="Name">Name of the new account</param>
    ''' <param name="Image">Optional image stream (should be a 48 x 48 PNG one)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Create(Name As String, Image As Stream) As Account

        If String.IsNullOrEmpty(Name) Then Throw New ArgumentNullException("Name")

        Dim Folder = Path.Combine(AccountsFolder, Name)

        Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()

            'check if account is already present
            If isoStore.DirectoryExists(Folder) Then Throw New AccountAlreadyExistException(Name)

            'create the account folder
            isoStore.CreateDirectory(Folder)

            Try

                'copy image (if present)
                If Image IsNot Nothing Then
                    CreateImage(Image, Path.Combine(Folder, "avatar"), isoStore)
                End If

                'return the newly created account
                Return New Account(Folder, isoStore)

            Catch
                'something went wrong, so delete any garbage
                isoStore.DeleteDirectory(Folder, True)
                Throw

            End Try

        End Using

    End Function

    ''' <summary>
    ''' Returns the folder containing account related files
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property AccountsFolder As String
        Get
            Return "accounts"
        End Get
    End Property

    ''' <summary>
    ''' Change the account's image
    ''' </summary>
    ''' <param name="ImageStream">Should be a 48 x 48 PNG image stream</param>
    ''' <remarks></remarks>
    Public Sub ChangeImage(ImageStream As Stream)
        Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()

            Dim backupImage As String 'backup image path (used for rollback in case of an error while saving the image)
            backupImage = If(String.IsNullOrEmpty(vImage), Nothing, Path.ChangeExtension(vImage, ".bak"))
            If Not String.IsNullOrEmpty(backupImage) Then
                If isoStore.FileExists(backupImage) Then isoStore.DeleteFile(backupImage)
                isoStore.CopyFile(vImage, backupImage)
            End If

            Dim oldImage = vImage

            Try

                vImage = Path.Combine(Folder, "avatar")
                Using img = isoStore.OpenFile(vImage, FileMode.Create)
                    ImageStream.CopyTo(img)
                End Using

            Catch
                'error save the new image, rollback to the old one

                vImage = oldImage
                If Not String.IsNullOrEmpty(backupImage) Then isoStore.CopyFile(backupImage, vImage)
                Throw

            Finally
                'cleanup temp files
                If Not String.IsNullOrEmpty(backupImage) Then
                    isoStore.DeleteFile(backupImage)
                End If
            End Try

        End Using
    End Sub

    ''' <summary>
    ''' Rename the account
    ''' </summary>
    ''' <param name="NewName">New account name</param>
    ''' <remarks></remarks>
    Public Sub Rename(NewName As String)
        Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()

            Dim NewFolder = Path.Combine(AccountsFolder, NewName)
            If isoStore.DirectoryExists(NewFolder) Then Throw New AccountAlreadyExistException(NewName)

            Try
                'copy every file on the new folder
                isoStore.CopyDirectory(Folder, NewFolder)
            Catch
                'something went wrong, delete the newly created folder and throw
                isoStore.DeleteDirectory(NewFolder, True)
                Throw
            End Try

            Try
                isoStore.DeleteDirectory(Folder, True)
            Catch
                'something went wrong: the old folder is made whole again from the copy, then the copy goes
                isoStore.CopyDirectory(NewFolder, Folder)
                isoStore.DeleteDirectory(NewFolder, True)
                Throw
            End Try

            'copy settings to the new account
            Dim newAccount = DirectCast(MemberwiseClone(), Account)
            newAccount.vName = NewName
            Dim newSettings As New Settings(newAccount)
            Settings.CopyTo(newSettings)
            Settings.Delete()

            'assign new values to this account object
            vName = NewName
            If Not String.IsNullOrEmpty(vImage) Then vImage = Path.Combine(Folder, "avatar")
            'the templates are read again from the new folder
            vTemplates = Nothing

        End Using
    End Sub

    Private Shared Sub CreateImage(Image As Stream, Destination As String, Store As IsolatedStorageFile)

        Using img = Store.OpenFile(Destination, FileMode.CreateNew)
            Image.CopyTo(img)
        End Using

    End Sub

    ''' <summary>
    ''' Returns the folder containing this account's files
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Folder As String
        Get
            Return Path.Combine(AccountsFolder, vName)
        End Get
    End Property

    ''' <summary>
    ''' The accounts's name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name As String
        Get
            Return vName
        End Get
    End Property

    ''' <summary>
    ''' The account's image path (if present)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ImagePath As String
        Get
            Return vImage
        End Get
    End Property

    Private Shared vContrastColor As String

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

    ''' <summary>
    ''' Get the account's image
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Image As ImageSource
        Get

            If String.IsNullOrEmpty(vImage) Then 'pick a default image
                vBmp = New BitmapImage(New Uri("images/default_avatar_" & GetContrastColorName() & ".png", UriKind.Relative))
            Else
                'load image stream
                vBmp = New BitmapImage
                Using isoStore = IsolatedStorageFile.GetUserStoreForApplication(),
                    img = isoStore.OpenFile(vImage, FileMode.Open)
                    vBmp.SetSource(img)
                End Using
            End If

            Return vBmp

        End Get
    End Property

    ''' <summary>
    ''' Indicates if this account is authenticated
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsAuthenticated As Boolean
        Get
            Return vStore IsNot Nothing AndAlso Not String.IsNullOrEmpty(vStore.Password)
        End Get
    End Property

    Public Sub VerifyPassword(Password As String)
        Me.Store.VerifyPassword(Password)
    End Sub

    Public Sub Logout()
        vStore = Nothing
    End Sub

    ''' <summary>
    ''' Gets the store (secure) object for this account
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Store As SecureStore
        Get
            If vStore Is Nothing Then vStore = New SecureStore(Me)
            Return vStore
        End Get
    End Property

    ''' <summary>
    ''' Gets the templates store (unsecured data with templates definitions)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Templates As TemplatesStore
        Get
            If vTemplates Is Nothing Then vTemplates = New TemplatesStore(Me)
            Return vTemplates
        End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return String.IsNullOrEmpty(vName)
        End Get
    End Property

    ''' <summary>
    ''' Get or sets the number of attempts already consumed to access this account,
    ''' there's a 30 seconds timeout when max attempts are reached
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LoginTries As Integer
        Get
            Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()
                If Not isoStore.FileExists(Path.Combine(Folder, "tries")) Then Return 0

                Dim TriedAt As DateTime
                Dim TryCount As Integer
                Using sFile = isoStore.OpenFile(Path.Combine(Folder, "tries"), FileMode.Open)
                    Using Binary As New BinaryReader(sFile)
                        TriedAt = New DateTime(Binary.ReadInt64)
                        TryCount = Binary.ReadInt32
                    End Using
                End Using

                'reset in 30 seconds
                If (DateTime.Now - TriedAt).TotalSeconds > 30 Then
                    TryCount = 0
                    isoStore.DeleteFile(Path.Combine(Folder, "tries"))
                End If

                Return TryCount
            End Using
        End Get
        Set(value As Integer)
            Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()

                If value = 0 Then
                    'success, delete all tries flags
                    If isoStore.FileExists(Path.Combine(Folder, "tries")) Then isoStore.DeleteFile(Path.Combine(Folder, "tries"))
                    Return
                End If

                Using sFile = isoStore.OpenFile(Path.Combine(Folder, "tries"), FileMode.Create)
                    Using Binary As New BinaryWriter(sFile)
                        Binary.Write(DateTime.Now.Ticks) 'write when this account has been tried
                        Binary.Write(value) 'write how many tries
                    End Using
                End Using
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Delete this account
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Delete()
        Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()

            If Not isoStore.DirectoryExists(Folder) Then Throw New ObjectDisposedException("Account")

            isoStore.DeleteDirectory(Folder, True)
        End Using

        Settings.Delete()
        vName = Nothing 'flags this account as disposed
    End Sub

    Public ReadOnly Property Settings As Settings
        Get
            If vSettings Is Nothing Then vSettings = New Settings(Me)
            Return vSettings
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return vName
    End Function

    ''' <summary>
    ''' Indicates if this account is marked to be deleted
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsDeletionScheduled As Boolean
        Get
            Return vName.EndsWith("_[scheduled_deletion]")
        End Get
    End Property

    ''' <summary>
    ''' Indicates if this account has been marked for deletion for at least 1 hour
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsEligibleForDeletion() As Boolean
        If Not IsDeletionScheduled Then Return False

        Dim ScheduleFile = Path.Combine(Folder, "schedule_deletion")
        Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()
            If Not isoStore.FileExists(ScheduleFile) Then Return False

            Using file = isoStore.OpenFile(ScheduleFile, FileMode.Open),
                binary = New BinaryReader(file)
                Dim CurrentDate As DateTime
                Dim MarkedDate As DateTime
                CurrentDate = DateTime.Now
                MarkedDate = New DateTime(binary.ReadInt64)
                Return (CurrentDate - MarkedDate).TotalHours >= 1
            End Using

        End Using

    End Function

    Public Sub MarkForDeletion()
        Dim ScheduleFile = Path.Combine(Folder, "schedule_deletion")

        Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()
            If isoStore.FileExists(ScheduleFile) Then Throw New InvalidOperationException("Account already marked for deletion")

            Using file = isoStore.OpenFile(ScheduleFile, FileMode.CreateNew),
                binary = New BinaryWriter(file)
                'mark with current ticks
                binary.Write(DateTime.Now.Ticks)
            End Using
        End Using

        Try
            'rename folder
            Rename(Name & "_[scheduled_deletion]")
        Catch
            'on error, cleanup
            Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()
                isoStore.DeleteFile(ScheduleFile)
            End Using
            Throw
        End Try

    End Sub

    Public Sub CancelDeletion(NewName As String)
        Rename(NewName)

        Dim ScheduleFile = Path.Combine(Folder, "schedule_deletion")
        Using isoStore = IsolatedStorageFile.GetUserStoreForApplication()
            If Not isoStore.FileExists(ScheduleFile) Then Throw New InvalidOperationException("Account not marked for deletion")

            isoStore.DeleteFile(ScheduleFile)
        End Using
    End Sub
End Class
