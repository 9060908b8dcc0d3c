Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Phone.Shell
Imports EvdaLor
Imports IsoExt = EvdaLor.IO.IsolatedStoreExtensions
Imports Xunit

''' <summary>
''' Tests the helper library's settings, stream and store copies, state lookups, theming and app bar
''' helpers; PhoneTest's constructor empties the phone settings before each test, so every key
''' checked here starts absent.
''' </summary>
Public Class EvdaLorTests : Inherits PhoneTest

    ''' <summary>
    ''' These settings are written to the phone store as soon as they are set, and each user's
    ''' colour has its own key, as the "User-1-Color" assert below shows.
    ''' </summary>
    Private Class AutoSettings : Inherits AutomaticApplicationSettings
        Default Public Property Color(User As String) As Integer
            Get
                ' A user with no stored colour reads 7.
                Return GetValue("Color", 7, "User", User)
            End Get
            Set(value As Integer)
                SetValue("Color", value, "User", User)
            End Set
        End Property

        Public Sub DeleteUser(User As String)
            ' Removes the keys of this user's group and leaves other users' keys alone.
            Delete("User", User)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the same indexed colour as AutoSettings, but values wait in the instance until Save.
    ''' </summary>
    Private Class ManualSettings : Inherits ManualApplicationSettings
        Default Public Property Color(User As String) As Integer
            Get
                Return GetValue("Color", 7, "User", User)
            End Get
            Set(value As Integer)
                SetValue("Color", value, "User", User)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This is the phone's raw settings dictionary, read directly to see which keys the settings
    ''' classes really wrote.
    ''' </summary>
    Private ReadOnly Phone As IDictionary(Of String, Object) = IsolatedStorageSettings.ApplicationSettings

    <Fact>
    Public Sub AutomaticSettingsWriteThroughAndDeleteByGroup()
        Dim Settings = ApplicationSettings.GetInstance(Of AutoSettings)()
        Assert.Equal(7, Settings("1"))
        ' Users "1" and "10" are used because one key prefix begins the other.
        Settings("1") = 3 : Settings("10") = 4
        Assert.Equal(3, CInt(Phone("User-1-Color")))

        ' "User-1-" must not take "User-10-Color" with it.
        Settings.DeleteUser("1")
        Assert.False(Phone.ContainsKey("User-1-Color"))
        ' With the key gone the default of 7 comes back, while user "10" keeps its 4.
        Assert.Equal(7, Settings("1"))
        Assert.Equal(4, Settings("10"))
    End Sub

    <Fact>
    Public Sub ManualSettingsKeptUntilSave()
        ' This unrelated key lets the test check below that Save leaves keys it does not own in
        ' place.
        Phone("Other") = 1
        Dim Settings As New ManualSettings
        Settings("1") = 5
        Assert.False(Phone.ContainsKey("User-1-Color"))
        ' Before Save the instance still returns its own pending value.
        Assert.Equal(5, Settings("1"))

        Settings.Save()
        Assert.Equal(5, CInt(Phone("User-1-Color")))
        Assert.Equal(1, CInt(Phone("Other")))
    End Sub

    <Fact>
    Public Sub StreamAndStoreCopies()
        ' The data is 3000 bytes cycling through 0 to 250.
        Dim Data = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim Copy As New MemoryStream
        ' The last argument is 7, which leaves a remainder on 3000 (428 × 7 + 4), and the copy
        ' must still equal the source byte for byte.
        EvdaLor.IO.StreamExtensions.CopyTo(New MemoryStream(Data), Copy, 7)
        Assert.Equal(Data, Copy.ToArray())

        Using Store = IsolatedStorageFile.GetUserStoreForApplication()
            Store.CreateDirectory("l2/a/b")
            Using File = Store.CreateFile("l2/a/b/f")
                File.Write(Data, 0, Data.Length)
            End Using
            ' A file one level up means the directory copy below has both a file and a subfolder
            ' to carry.
            IsoExt.CopyFile(Store, "l2/a/b/f", "l2/a/g")
            ' Copying l2/a to l2/c must bring l2/a/b/f along as l2/c/b/f and l2/a/g as l2/c/g.
            IsoExt.CopyDirectory(Store, "l2/a", "l2/c")
            Copy = New MemoryStream
            Using File = Store.OpenFile("l2/c/b/f", FileMode.Open)
                IsoExt.CopyToStream(File, Copy)
            End Using
            Assert.Equal(Data, Copy.ToArray())
            Assert.True(Store.FileExists("l2/c/g"))

            ' With False, deleting a non-empty directory is expected to throw; with True the whole
            ' tree goes.
            Assert.ThrowsAny(Of Exception)(Sub() IsoExt.DeleteDirectory(Store, "l2", False))
            IsoExt.DeleteDirectory(Store, "l2", True)
            Assert.False(Store.DirectoryExists("l2"))
        End Using
    End Sub

    <Fact>
    Public Sub StateTryGetValue()
        ' A key whose value is Nothing counts as missing, so "none" gives the default 9 just as
        ' "missing" does.
        Dim State As New Dictionary(Of String, Object) From {{"n", 5}, {"none", Nothing}}
        Assert.Equal(5, StateExtensions.TryGetValue(State, "n", 0))
        Assert.Equal(9, StateExtensions.TryGetValue(State, "none", 9))
        Assert.Equal(9, StateExtensions.TryGetValue(State, "missing", 9))

        ' The same lookup runs on a dictionary of strings.
        Dim Names As New Dictionary(Of String, String) From {{"a", "x"}}
        Assert.Equal("x", StateExtensions.TryGetValue(Names, "a", "d"))
        Assert.Equal("d", StateExtensions.TryGetValue(Names, "b", "d"))
    End Sub

    <Fact>
    Public Sub ContrastColourAndAppBarButtons()
        ' This needs the Application made in PhoneTest's shared constructor for its theme
        ' resources.
        Dim Contrast = DirectCast(Application.Current.Resources("PhoneContrastBackgroundColor"), Color)
        Dim Bmp As New WriteableBitmap(2, 1)
        ' Pixel 0 is all zero; pixel 1 has alpha 0x80 and some colour.
        Bmp.Pixels(0) = 0 : Bmp.Pixels(1) = &H80123456
        ThemeHelper.ColorizeAsContrast(Bmp)
        Assert.Equal(0, Bmp.Pixels(0))
        ' The alpha byte is kept and the colour bits become the theme's contrast colour, while the
        ' zero pixel stays zero.
        Assert.Equal(&H80000000 Or (CInt(Contrast.R) << 16) Or (CInt(Contrast.G) << 8) Or Contrast.B, Bmp.Pixels(1))

        Dim Bar As New ApplicationBar
        Dim Button As New ApplicationBarIconButton, Item As New ApplicationBarMenuItem
        Bar.Buttons.Add(Button) : Bar.MenuItems.Add(Item)
        ' Both lookups return, by index, the very instances that were added.
        Assert.Same(Button, Bar.GetButton(0))
        Assert.Same(Item, Bar.GetMenuButton(0))
    End Sub

End Class
