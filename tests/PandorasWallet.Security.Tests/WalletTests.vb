Imports System.IO
Imports System.IO.IsolatedStorage
Imports Xunit

''' <summary>
''' Tests creating, renaming and deleting wallets, scheduling and cancelling deletion, counting
''' login tries and keeping settings per wallet.
''' </summary>
Public Class WalletTests : Inherits PhoneTest

    ''' <summary>
    ''' The wallet list as the list page reads it after a change.
    ''' </summary>
    Private Shared Function Names() As String()
        ' Invalidate makes the list read the store again, so each call sees what was saved.
        Accounts.Invalidate()
        Return Accounts.Accounts.Select(Function(a) a.Name).ToArray()
    End Function

    ''' <summary>
    ''' Writes a raw file the way BinaryWriter lays it out, replacing any file of that name: an
    ''' Int64 of ticks, then each count as an Int32.
    ''' </summary>
    Private Shared Sub WriteFile(Name As String, Ticks As Long, ParamArray Counts As Integer())
        Using Store = IsolatedStorageFile.GetUserStoreForApplication(),
              Writer As New BinaryWriter(Store.OpenFile(Name, FileMode.Create))
            Writer.Write(Ticks)
            For Each Count In Counts
                Writer.Write(Count)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CreateRenameAndDeleteWallets()
        ' This wallet is made with an image stream, which is why ImagePath is checked below.
        Dim Wallet = Account.Create("alpha", New MemoryStream({1, 2, 3}))
        Account.Create("beta", Nothing)
        Assert.Equal({"alpha", "beta"}, Names())
        ' A second wallet with a taken name is refused.
        Assert.Throws(Of AccountAlreadyExistException)(Function() Account.Create("alpha", Nothing))

        ' A store left by an older version keeps its wallets.
        Using Store = IsolatedStorageFile.GetUserStoreForApplication(),
              Writer As New BinaryWriter(Store.OpenFile("version", FileMode.Create))
            ' The file holds the length-prefixed string "1.0".
            Writer.Write("1.0")
        End Using
        Assert.Equal({"alpha", "beta"}, Names())

        ' A rename takes the wallet's files and settings along; a taken name is refused.
        Wallet.Settings.MaximumTriesPerLogin = 5
        Assert.Throws(Of AccountAlreadyExistException)(Sub() Wallet.Rename("beta"))
        Wallet.Rename("gamma")
        Assert.Equal({"beta", "gamma"}, Names())
        ' The setting made before the rename is read back under the new name.
        Assert.Equal(5, Accounts.Find("gamma").Settings.MaximumTriesPerLogin)
        Assert.Equal(Path.Combine(Accounts.Find("gamma").Folder, "avatar"), Accounts.Find("gamma").ImagePath)
        ' No settings key is left under the old name.
        Assert.DoesNotContain(IsolatedStorageSettings.ApplicationSettings.Keys, Function(k) k.StartsWith("alpha"))

        Wallet.Delete()
        ' The deleted wallet object reports itself disposed.
        Assert.True(Wallet.IsDisposed)
        Assert.Equal({"beta"}, Names())
        Assert.DoesNotContain(IsolatedStorageSettings.ApplicationSettings.Keys, Function(k) k.StartsWith("gamma"))
    End Sub

    <Fact>
    Public Sub ScheduleAndCancelDeletion()
        Dim Wallet = Account.Create("alpha", Nothing)
        ' A marked wallet drops out of the list at once but is not yet old enough to be deleted.
        Wallet.MarkForDeletion()
        Assert.Empty(Names())
        Assert.False(Accounts.ScheduledAccounts.Single().IsEligibleForDeletion())

        ' Cancelling brings the wallet back and empties the schedule.
        Wallet.CancelDeletion("alpha")
        Assert.Equal({"alpha"}, Names())
        Assert.Empty(Accounts.ScheduledAccounts)

        ' Scheduled more than an hour ago: deleted when the list loads.
        Wallet.MarkForDeletion()
        ' The schedule file is rewritten with a time two hours back, past the one-hour limit.
        WriteFile(Path.Combine(Wallet.Folder, "schedule_deletion"), Date.Now.AddHours(-2).Ticks)
        Assert.Empty(Names())
        Assert.Empty(Accounts.ScheduledAccounts)
        Using Store = IsolatedStorageFile.GetUserStoreForApplication()
            ' The wallet's folder is removed along with it.
            Assert.False(Store.DirectoryExists(Wallet.Folder))
        End Using
    End Sub

    <Fact>
    Public Sub LoginTriesCountedAndReset()
        Dim Wallet = Account.Create("alpha", Nothing)
        ' Tries add up until they are set back to 0.
        Wallet.LoginTries += 1
        Wallet.LoginTries += 1
        Assert.Equal(2, Wallet.LoginTries)
        Wallet.LoginTries = 0
        Assert.Equal(0, Wallet.LoginTries)

        ' Tries made more than 30 seconds ago no longer count.
        WriteFile(Path.Combine(Wallet.Folder, "tries"), Date.Now.AddSeconds(-31).Ticks, 2)
        Assert.Equal(0, Wallet.LoginTries)
    End Sub

    <Fact>
    Public Sub SettingsKeptPerWalletByName()
        Dim Wallet = Account.Create("alpha", Nothing)
        Account.Create("beta", Nothing)
        Wallet.Settings.MaximumTriesPerLogin = 6
        Wallet.Settings.SecurityAction = Settings.SecurityActionType.DeleteEverything
        Wallet.Settings.AutoClose = True
        Wallet.Settings.IdleMinutes = 10
        ' An idle time of 0 minutes is out of range.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Wallet.Settings.IdleMinutes = 0)

        Dim Again = Accounts.Find("alpha").Settings, Other = Accounts.Find("beta").Settings
        ' Settings are read back through a fresh Find, and DeleteEverything comes back as 2.
        Assert.Equal({6, 2, 10}, {Again.MaximumTriesPerLogin, Again.SecurityAction, Again.IdleMinutes})
        Assert.True(Again.AutoClose)
        ' The untouched wallet shows the defaults: 3 tries, action 0, 1 idle minute and no auto
        ' close.
        Assert.Equal({3, 0, 1}, {Other.MaximumTriesPerLogin, Other.SecurityAction, Other.IdleMinutes})
        Assert.False(Other.AutoClose)
    End Sub

End Class
