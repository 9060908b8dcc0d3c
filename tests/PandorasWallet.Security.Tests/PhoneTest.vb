Imports System.IO.IsolatedStorage
Imports System.Windows
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test starts and ends with no wallets and no settings in the phone's isolated store. The
''' phone's Application is made once, as the app makes it, for the theme resources.
''' </summary>
Public MustInherit Class PhoneTest
    Implements IDisposable

    Shared Sub New()
        ' The phone's isolated store lies in an empty folder of this test run's own.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", IO.Directory.CreateTempSubdirectory().FullName)
        If Application.Current Is Nothing Then
            Dim App As New Application()
        End If
    End Sub

    Protected Sub New()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Accounts.Current = Nothing
        Accounts.Clear() : Accounts.Invalidate()
        IsolatedStorageSettings.ApplicationSettings.Clear()
    End Sub

End Class
