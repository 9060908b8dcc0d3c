Imports System.IO.IsolatedStorage
Imports System.IO

Public Class Accounts

    Friend Shared ReadOnly Version As New Version(1, 1)

    Private Shared vCurrent As Account
    Private Shared vAccounts As List(Of Account)
    Private Shared vIsUpdated As Boolean

    Public Shared Function Find(Name As String) As Account
        Return (From acc In Accounts Where acc.Name = Name).Single()
    End Function

    ''' <summary>
    ''' Indicates if this class version can read the account store (the store is not newer)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsUpdated As Boolean
        Get
            Return vIsUpdated
        End Get
    End Property

    Private Shared Sub Refresh()

        vAccounts = New List(Of Account)

        Using store = IsolatedStorageFile.GetUserStoreForApplication()
            'check file version first
            If store.FileExists("version") Then
                Try
                    vIsUpdated = CheckVersion(store) ' class version is the same as or newer than the isolated store
                Catch
                    vIsUpdated = True
                End Try
            End If

            If store.FileExists("version") AndAlso Not IsUpdated Then Return

            'save version info
            Using vfile = store.OpenFile("version", FileMode.Create),
                binary = New BinaryWriter(vfile)
                binary.Write(Version.ToString)
            End Using

            'invalidate legacy accounts
            vAccounts.Clear()

            'create a path for accounts
            store.CreateDirectory(Account.AccountsFolder)

            'reload accounts
            For Each folderName In (From name In store.GetDirectoryNames(Path.Combine(Account.AccountsFolder, "*")) Order By name Ascending)
                Dim acc As New Account(Path.Combine(Account.AccountsFolder, folderName), store)

                'check if the current account can be deleted and do it immediatly
                If acc.IsEligibleForDeletion Then
                    acc.Delete()
                Else
                    vAccounts.Add(acc)
                End If
            Next
        End Using

    End Sub

    Public Shared Sub Invalidate()
        vAccounts = Nothing
    End Sub

    ''' <summary>
    ''' Delete all accounts
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Clear()
        Using store = IsolatedStorageFile.GetUserStoreForApplication()
            If store.FileExists("version") Then store.DeleteFile("version")
            If store.DirectoryExists(Account.AccountsFolder) Then store.DeleteDirectory(Account.AccountsFolder, True)
        End Using
    End Sub

    Private Shared Function CheckVersion(store As IsolatedStorageFile)
        Dim isoversion As Version
        Using vFile = store.OpenFile("version", FileMode.Open),
            binary = New BinaryReader(vFile)
            isoversion = New Version(binary.ReadString)
        End Using
        Return isoversion <= Version
    End Function

    Public Shared ReadOnly Property Accounts As IEnumerable(Of Account)
        Get
            If vAccounts Is Nothing Then Refresh()
            Return From acc In vAccounts Where Not acc.IsDeletionScheduled
        End Get
    End Property

    Public Shared ReadOnly Property ScheduledAccounts As IEnumerable(Of Account)
        Get
            If vAccounts Is Nothing Then Refresh()
            Return From acc In vAccounts Where acc.IsDeletionScheduled
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the current authenticated and active account
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Current As Account
        Get
            Return vCurrent
        End Get
        Set(value As Account)
            vCurrent = value
        End Set
    End Property
End Class
