Imports System.IO
Imports System.IO.IsolatedStorage
Imports SkiaSharp
Imports Xunit

''' <summary>
''' Tests a wallet's encrypted store: saving and loading under a password, the folder tree, path
''' lookups, search, favourites, pictures and templates.
''' </summary>
Public Class StoreTests : Inherits PhoneTest

    ''' <summary>
    ''' Every store call here is given this hash, never the plain word.
    ''' </summary>
    Private Shared ReadOnly Password As String = Cipher.Hash("secret")

    ''' <summary>
    ''' A new wallet with the default content, given its first password as the new password page
    ''' does.
    ''' </summary>
    Private Shared Function NewWallet() As Account
        Dim Wallet = Account.Create("alpha", Nothing)
        Wallet.Store.SetToDefault()
        ' Moves from the password the fresh store holds to the test's own, so every later Load
        ' uses Password.
        Wallet.Store.ChangePassword(Wallet.Store.Password, Password)
        Return Wallet
    End Function

    Private Shared Function NamesOf(Items As IEnumerable(Of Object)) As String()
        ' Name is late bound, so folders, items, fields and templates can all be listed by this
        ' one helper.
        Return Items.Select(Function(i) CStr(i.Name)).ToArray()
    End Function

    <Fact>
    Public Sub DefaultStoreSavedAndLoadedWithItsPassword()
        Dim Wallet = NewWallet()
        Wallet.Logout()
        ' After Logout the store must be loaded again, and a wrong hash is refused.
        Assert.Throws(Of InvalidPasswordException)(Sub() Wallet.Store.Load(Cipher.Hash("wrong")))
        Wallet.Store.Load(Password)
        Dim Root = Wallet.Store.Root
        ' The default tree has Bank and Web at the root, with Web holding Mail and Social
        ' Networks.
        Assert.Equal({"Bank", "Web"}, NamesOf(Root.FoldersAndItems))
        Assert.Equal({"Mail", "Social Networks"}, NamesOf(Root.GetByPath(Of SecureFolder)("\Web").Folders))
        Assert.Equal({"facebook"}, NamesOf(Root.GetByPath(Of SecureFolder)("\Web\Social Networks").Items))
        Assert.Equal({"IBAN", "website", "username", "password"},
                     Root.GetByPath(Of SecureItem)("\Bank\my bank").Fields.Select(Function(f) f.FieldName))

        ' Only the current password changes it, however the file's end decrypts under a wrong one (one
        ' key in about 256 ends in what passes for padding); from then on only the new one opens the store.
        For i = 1 To 2000
            ' If about one key in 256 passes a padding check, 2000 tries would let some seven or
            ' eight through (2000 / 256 ≈ 7.8), so every try must still throw.
            Dim Wrong = Cipher.Hash("wrong" & i)
            Assert.Throws(Of InvalidPasswordException)(Sub() Wallet.Store.ChangePassword(Wrong, Password))
        Next
        Wallet.Store.ChangePassword(Password, Cipher.Hash("other"))
        Wallet.Logout()
        Assert.Throws(Of InvalidPasswordException)(Sub() Wallet.Store.Load(Password))
        Wallet.Store.Load(Cipher.Hash("other"))
        ' Loading with the new password logs the wallet in.
        Assert.True(Wallet.IsAuthenticated)
    End Sub

    <Fact>
    Public Sub FoldersAndItemsByPathSearchAndFavourites()
        Dim Wallet = NewWallet()
        Dim Root = Wallet.Store.Root
        Dim Cards As New SecureFolder("Cards", "folder")
        Root.Add(Cards)
        Dim Visa As New SecureItem("visa")
        Visa.Add(New SecureItem.Field("number", "4111", True))
        Cards.Add(Visa)
        ' Cards is expected between Bank and Web.
        Assert.Equal({"Bank", "Cards", "Web"}, NamesOf(Root.FoldersAndItems))
        ' A copy's field is removed from the copy alone.
        Dim Copy = DirectCast(Visa.Clone(), SecureItem)
        Copy.Fields.Single().Remove()
        Assert.Empty(Copy.Fields)
        Assert.Single(Visa.Fields)
        ' Path lookup ignores case: "\CARDS\Visa" finds the item named "visa" in "Cards".
        Assert.Same(Visa, Root.GetByPath(Of SecureItem)("\CARDS\Visa"))
        ' A path to nothing throws rather than returning Nothing.
        Assert.Throws(Of InvalidPathException)(Function() Root.GetByPath(Of SecureItem)("\Cards\none"))

        ' An edited item keeps answering to its old path.
        Dim OldPath = Visa.RootPath
        Visa.Name = "blue visa"
        ' OldPath is "\Cards\visa" and the new one is "\Cards\blue visa", since RootPath is built
        ' from the names.
        Root.AddPathMapping(OldPath, Visa.RootPath)
        Assert.Same(Visa, Root.GetByPath(Of SecureItem)(OldPath))
        ' A path mapped to itself is still looked up.
        Root.AddPathMapping(Visa.RootPath, Visa.RootPath)
        Assert.Same(Visa, Root.GetByPath(Of SecureItem)(Visa.RootPath))

        ' Only the card has a field with "numb" in its name, so "numb" finds it alone.
        Assert.Equal({"blue visa"}, NamesOf(Root.Search("numb", 20)))
        ' An empty query lists every item but no folder.
        Assert.Equal({"blue visa", "facebook", "my bank"}, NamesOf(Root.Search("", 20)))

        ' Nothing has been viewed yet in the new wallet.
        Assert.False(Root.HasFavourites)
        Visa.IncrementViewsCount()
        Visa.IncrementViewsCount()
        Root.GetByPath(Of SecureItem)("\Bank\my bank").IncrementViewsCount()
        ' Only viewed items count; facebook was never viewed.
        Assert.Equal({"blue visa", "my bank"}, NamesOf(Root.GetFavourites()))

        ' A moved folder keeps its items findable; a removed one takes them with it.
        Cards.Detach()
        ' Cards and its card now sit under \Bank.
        Root.GetByPath(Of SecureFolder)("\Bank").Add(Cards)
        Assert.Equal({"blue visa", "facebook", "my bank"}, NamesOf(Root.Search("", 20)))
        ' Removing Cards also takes the viewed card out of the favourites.
        Cards.Remove()
        Assert.Equal({"my bank"}, NamesOf(Root.GetFavourites()))
        Assert.Equal({"Bank", "Web"}, NamesOf(Root.FoldersAndItems))

        ' After saving, logging out and loading, what follows is read back from the stored file.
        Wallet.Store.Save()
        Wallet.Logout()
        Wallet.Store.Load(Password)
        ' A folder opened before the first search leaves the other folders' items in it.
        Assert.Single(Wallet.Store.Root.GetByPath(Of SecureFolder)("\Bank").Items)
        ' After the reload, the card removed with Cards is still gone from search.
        Assert.Equal({"facebook", "my bank"}, NamesOf(Wallet.Store.Root.Search("", 20)))
        Assert.Equal({"my bank"}, NamesOf(Wallet.Store.Root.GetFavourites()))
    End Sub

    <Fact>
    Public Sub PictureStoredAndLoadedWithItsSize()
        Dim Wallet = NewWallet()
        ' The wallet made current here is the one whose pictures folder is checked at the end.
        Accounts.Current = Wallet
        Dim Picture As New SecurePicture("photo")
        Using Bitmap As New SKBitmap(30, 20), Png = Bitmap.Encode(SKEncodedImageFormat.Png, 100)
            ' SetPictureStream copies the PNG into the pictures folder and then takes the size
            ' from the decoded image, giving 30 by 20.
            Picture.SetPictureStream(Png.AsStream())
        End Using
        Assert.Equal("30x20", Picture.Description)
        Wallet.Store.Root.Add(Picture)
        Wallet.Store.Save()
        Wallet.Logout()
        Wallet.Store.Load(Password)

        Dim Loaded = Wallet.Store.Root.GetByPath(Of SecurePicture)("\photo")
        ' After the reload the size comes from the stored w and h attributes, not from the image
        ' file.
        Assert.Equal("30x20", Loaded.Description)
        ' The image itself is decoded again from the stored file.
        Assert.Equal(20, Loaded.Picture.PixelHeight)
        Assert.Equal({"photo"}, NamesOf(Wallet.Store.Root.Search("25", 20)))
        Assert.Empty(Wallet.Store.Root.Search("40", 20))

        ' An edited picture takes the stored bytes before the old one and its file go.
        Dim Edited As New SecurePicture("renamed")
        ' The copy comes before Remove, which drops the old picture's file.
        Loaded.CopyPictureTo(Edited)
        Loaded.Remove()
        Assert.Equal("30x20", Edited.Description)
        Using Store = IsolatedStorageFile.GetUserStoreForApplication()
            ' Exactly one file is left in the wallet's pictures folder.
            Assert.Single(Store.GetFileNames(Path.Combine(Wallet.Folder, "pictures", "*")))
        End Using
    End Sub

    <Fact>
    Public Sub TemplatesDefaultsTakenNameAndRemoval()
        Dim Templates = Account.Create("alpha", Nothing).Templates
        ' There are fourteen default templates, listed in this order.
        Templates.SetToDefault()
        Assert.Equal({"Bank account", "Contact", "Credit card", "Email", "Frequent flyer", "Note", "Online service",
                      "PC", "SIM", "Software license", "Website", "Wi-Fi network", "picture", "new template"}, NamesOf(Templates))
        ' A template with the same name as an existing one is refused.
        Assert.Throws(Of TemplateAlreadyExistException)(Sub() Templates.Add(New Template("Email", "mail")))

        Dim PC = Templates.GetByName("PC")
        Assert.Equal({"Workgroup", "Username", "Password"}, NamesOf(PC.Fields))
        ' The third field, Password, is the secure one.
        Assert.True(PC.Fields(2).IsSecure)
        Assert.Equal({"new field"}, NamesOf(Templates.GetByName("picture").Fields))

        Templates.Remove("Note")
        ' The picture template cannot be removed.
        Assert.Throws(Of InvalidOperationException)(Sub() Templates.Remove("picture"))
        Accounts.Invalidate()
        Dim Again = Accounts.Find("alpha").Templates
        ' Read back from storage after Invalidate, 14 defaults less Note gives 13.
        Assert.Equal(13, Again.Count())
        Assert.DoesNotContain("Note", NamesOf(Again))
    End Sub

End Class
