/*
 * Drives the wallet app through the Phone that Phones gives, across folders, items, templates,
 * trial limits, favourites and search. Each test starts from Phones.WithOpenWallet() and acts
 * through Tap, Type, AppBar, AppMenu, Menu, Select and Back, which return the screen as text. It
 * then asserts on substrings of that text, where "List[i]" names row i of a list and
 * "List[i]/Name" names an element inside that row. Message boxes are read from MessageBoxText and
 * answered with Ok or Cancel, while email, call and store requests show up in Log. Each test calls
 * Quit at its end.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Phone.Shell;
using PhoneStandIn;
using Xunit;

namespace PandorasWallet.Tests
{
    /// <summary>The wallet content jobs, each from a new wallet holding the default store
    /// (Bank: "my bank"; Web: Mail, Social Networks: "facebook").</summary>
    public class ContentTests
    {
        /// <summary>+, the Note template (two empty fields), save: one more item in the current folder.</summary>
        static string AddNote(Phone phone)
        {
            phone.AppBar(0);
            phone.Tap("PickerBoxList[5]");
            return phone.AppBar(0);
        }

        /// <summary>
        /// From the root (Bank, Web), opening Web and then its Mail folder adds path-bar entries at
        /// FolderMap[2] and FolderMap[4], and tapping FolderMap[2] cuts the bar back to Web.
        /// </summary>
        [Fact]
        public void BrowseFoldersByTapPathBarAndBack()
        {
            var phone = Phones.WithOpenWallet();
            var s = phone.Tap("StoreList[1]");
            Assert.Contains("FolderMap[2] text \"Web\"", s);
            Assert.Contains("StoreList[0] row \"Mail\"", s);
            s = phone.Tap("StoreList[0]");
            Assert.Contains("FolderMap[4] text \"Mail\"", s);
            Assert.Contains("NoItemsMessage1English text \"This folder is empty.\"", s);
            s = phone.Tap("FolderMap[2]");
            Assert.DoesNotContain("FolderMap[4]", s);
            Assert.Contains("StoreList[1] row \"Social Networks\"", s);
            // One Back from Web lands on the root, not on Mail, so the path-bar jump left no Mail
            // entry to return to; the next Back leaves the wallet for the accounts page.
            s = phone.Back();
            Assert.Contains("StoreList[0] row \"Bank\"", s);
            phone.Back();
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
            phone.Quit();
        }

        [Fact]
        public void AddFolderDropsInvalidCharsAndRefusesTakenName()
        {
            var phone = Phones.WithOpenWallet();
            phone.AppMenu(0);
            // "WEB" clashes with the existing "Web" although its case differs, so names are
            // compared without case and save stays disabled.
            var s = phone.Type("FolderNameTextBox", "WEB");
            Assert.Contains("NameTakenEnglish text \"A folder with this name already exists.\"", s);
            Assert.Contains("appbar 0 \"save\" disabled", s);
            // The slash, colon and asterisk are dropped as they are typed, leaving "Cards", which
            // is free, so the warning goes.
            s = phone.Type("FolderNameTextBox", "Ca/r:d*s");
            Assert.Contains("FolderNameTextBox textbox \"Cards\"", s);
            Assert.DoesNotContain("NameTakenEnglish", s);
            // The icon picked for it is taken here and not by the next new item.
            phone.Tap("FolderImage");
            phone.Tap("IconsListBox[4]");
            s = phone.AppBar(0);
            Assert.Contains("StoreList[1] row \"Cards\"", s);
            phone.AppBar(0);
            Assert.Contains("ItemImage button images/items/white/notes.png", phone.Tap("PickerBoxList[5]"));
            phone.Quit();
        }

        [Fact]
        public void RenamedFolderKeepsItsContent()
        {
            var phone = Phones.WithOpenWallet();
            var s = phone.Menu("StoreList[1]", "edit");
            Assert.Contains("PageTitle text \"edit folder\"", s);
            phone.Type("FolderNameTextBox", "Internet");
            s = phone.AppBar(0);
            Assert.Contains("StoreList[1] row \"Internet\"", s);
            // Opening the renamed folder still lists Social Networks second, after Mail, so the
            // rename kept the folder's children.
            s = phone.Tap("StoreList[1]");
            Assert.Contains("StoreList[1] row \"Social Networks\"", s);
            phone.Quit();
        }

        [Fact]
        public void DeleteAsksFirst()
        {
            var phone = Phones.WithOpenWallet();
            phone.Menu("StoreList[1]", "delete");
            Assert.Equal("are you sure?\nThis item will be deleted.", phone.MessageBoxText);
            var s = phone.Cancel();
            Assert.Contains("row \"Web\"", s);
            phone.Menu("StoreList[1]", "delete");
            s = phone.Ok();
            Assert.DoesNotContain("\"Web\"", s);
            // Its items (facebook, two levels down) went with it.
            phone.AppBar(1);
            Assert.Contains("SearchList list (0 rows)", phone.Type("SearchTextBox", "face"));
            // Back on the first pivot page, deleting the only item of Bank leaves that folder
            // empty, which brings up its empty message.
            phone.Select("RootPivot", 0);
            phone.Tap("StoreList[0]");
            phone.Menu("StoreList[0]", "delete");
            s = phone.Ok();
            Assert.Contains("This folder is empty.", s);
            phone.Quit();
        }

        [Fact]
        public void PickerListsTemplatesBackClosesItATemplateOpensTheItemPage()
        {
            var phone = Phones.WithOpenWallet();
            var s = phone.AppBar(0);
            Assert.Contains("PickerBoxList[3] row \"Email\"", s);
            Assert.Contains("PickerBoxList[12] row \"picture\"", s);
            Assert.Contains("PickerBoxList[13] row \"new template\"", s);
            // The picker covers the page: no app bar, no system tray under it.
            Assert.DoesNotContain("appbar 0", s);
            Assert.False(SystemTray.IsVisible);
            // Back only closes the picker: the main page stays, with its app bar and system tray
            // restored.
            s = phone.Back();
            Assert.DoesNotContain("PickerBoxList", s);
            Assert.Contains("StoreList[0] row \"Bank\"", s);
            Assert.Contains("appbar 0", s);
            Assert.True(SystemTray.IsVisible);
            phone.AppBar(0);
            // A template row opens NewItemPage already named after the template.
            s = phone.Tap("PickerBoxList[3]");
            Assert.Equal("PandorasWallet.NewItemPage", phone.PageOf());
            Assert.Contains("ItemNameButton button \"Email\"", s);
            Assert.Contains("FieldsList[0] row \"Address\" \"empty\"", s);
            Assert.Contains("appbar 0", phone.Back());
            phone.Quit();
        }

        [Fact]
        public void ThirdItemIsTheTrialLimitAndOkOpensTheStore()
        {
            var phone = Phones.WithOpenWallet();
            // The default store holds two items, my bank and facebook, so the Note added here is
            // the third, listed after the two root folders at StoreList[2].
            Assert.Contains("StoreList[2] row \"Note\"", AddNote(phone));
            // A fourth + is refused at once with the trial message; its Ok opens the store, logged
            // as a "store:" line, and the main page stays.
            phone.AppBar(0);
            Assert.StartsWith("trial version\nThe trial version allows at most 3 items", phone.MessageBoxText);
            phone.Ok();
            Assert.Contains(phone.Log, l => l.StartsWith("store:"));
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            phone.Quit();
        }

        [Fact]
        public void NewItemNameFieldsIconAndSave()
        {
            var phone = Phones.WithOpenWallet();
            phone.AppBar(0);
            phone.Tap("PickerBoxList[5]");
            phone.Tap("ItemNameButton");
            // The name holds a NUL character, so saving gives the invalid-name message and Ok
            // returns to the name page to retype it.
            phone.Type("ValueTextBox", "Di\0ary");
            phone.AppBar(0);
            Assert.StartsWith("invalid name\n", phone.MessageBoxText);
            phone.Ok();
            Assert.Equal("PandorasWallet.EditItemNamePage", phone.PageOf());
            phone.Type("ValueTextBox", "Diary");
            Assert.Contains("ItemNameButton button \"Diary\"", phone.AppBar(0));

            phone.Tap("FieldsList[0]");
            phone.Type("ValueTextBox", "dear diary");
            phone.Type("NameTextBox", "Text");
            // Marked secure, the value is masked in the list as eight asterisks, though "dear
            // diary" has ten characters.
            phone.Tap("SecureCheckBox");
            Assert.Contains("FieldsList[0] row \"Text\" \"********\"", phone.AppBar(0));
            // The Note template already has two fields, the trial's limit, so a new field is
            // refused until one is removed.
            phone.Tap("NewFieldButton");
            Assert.StartsWith("trial version\nThe trial version allows at most 2 fields", phone.MessageBoxText);
            phone.Cancel();
            // AppBar(1) on the field page removes the second field and brings the list to one row,
            // so the next NewFieldButton succeeds.
            phone.Tap("FieldsList[1]");
            Assert.Contains("FieldsList list (1 row)", phone.AppBar(1));
            phone.Tap("NewFieldButton");
            Assert.Contains("FieldsList[1] row \"new field\" \"empty\"", phone.AppBar(0));
            phone.Tap("ItemImage");
            Assert.Contains("ItemImage button images/items/white/book.png", phone.Tap("IconsListBox[4]"));

            // Saved, the item is third in the root after Bank and Web; its view masks the secure
            // field and leaves out the empty "new field".
            Assert.Contains("StoreList[2] row \"Diary\"", phone.AppBar(0));
            var s = phone.Tap("StoreList[2]");
            Assert.Contains("PageTitle text \"Diary\"", s);
            Assert.Contains("FieldsList[0]/FieldValue text \"*******\"", s);
            Assert.DoesNotContain("FieldsList[1]", s);
            phone.Quit();
        }

        [Fact]
        public void TakenNameAsksToOverwriteCancelKeepsBoth()
        {
            var phone = Phones.WithOpenWallet();
            // Inside Bank, a Note is added next to my bank and then renamed "MY BANK", which
            // differs from it only in case.
            phone.Tap("StoreList[0]");
            AddNote(phone);
            phone.Menu("StoreList[1]", "edit");
            phone.Tap("ItemNameButton");
            phone.Type("ValueTextBox", "MY BANK");
            // The first AppBar(0) returns from the name page and the second saves the item, which
            // is where the clash is found.
            phone.AppBar(0);
            phone.AppBar(0);
            Assert.Equal("overwrite?\nAn item with this name already exists in this folder. Overwrite it?", phone.MessageBoxText);
            phone.Cancel();
            Assert.Equal("PandorasWallet.NewItemPage", phone.PageOf());
            // Cancel leaves the edit page open, and AppBar(1) leaves it without the rename, so
            // both items keep their names.
            var s = phone.AppBar(1);
            Assert.Contains("StoreList[0] row \"my bank\"", s);
            Assert.Contains("StoreList[1] row \"Note\"", s);

            phone.Menu("StoreList[1]", "edit");
            phone.Tap("ItemNameButton");
            phone.Type("ValueTextBox", "MY BANK");
            phone.AppBar(0);
            phone.AppBar(0);
            s = phone.Ok();
            Assert.Contains("StoreList list (1 row)", s);
            Assert.Contains("StoreList[0] row \"MY BANK\"", s);
            phone.Quit();
        }

        [Fact]
        public void ExtractTemplateFillsTheNewTemplatePage()
        {
            var phone = Phones.WithOpenWallet();
            phone.Tap("StoreList[0]");
            phone.Menu("StoreList[0]", "edit");
            // AppMenu(0) on my bank's edit page makes a template from it: NewTemplatePage opens
            // with the item's name and its fields, each marked protected or normal.
            var s = phone.AppMenu(0);
            Assert.Equal("PandorasWallet.NewTemplatePage", phone.PageOf());
            Assert.Contains("NameButton button \"my bank\"", s);
            Assert.Contains("FieldsList[0] row \"IBAN\" \"protected\"", s);
            Assert.Contains("FieldsList[1] row \"website\" \"normal\"", s);
            phone.Quit();
        }

        [Fact]
        public void EditedItemIsFoundUnderItsNewName()
        {
            var phone = Phones.WithOpenWallet();
            phone.Tap("StoreList[0]");
            phone.Tap("StoreList[0]");
            Assert.Contains("PageTitle text \"edit item\"", phone.AppBar(0));
            phone.Tap("ItemNameButton");
            phone.Type("ValueTextBox", "Savings");
            // The first AppBar(0) leaves the name page, and the second saves and returns to the
            // view, now titled Savings.
            phone.AppBar(0);
            var s = phone.AppBar(0);
            Assert.Equal("PandorasWallet.ViewItemPage", phone.PageOf());
            Assert.Contains("PageTitle text \"Savings\"", s);
            // Renamed back from the view page: found again under its first name.
            phone.AppBar(0);
            phone.Tap("ItemNameButton");
            phone.Type("ValueTextBox", "my bank");
            phone.AppBar(0);
            Assert.Contains("PageTitle text \"my bank\"", phone.AppBar(0));
            Assert.Contains("StoreList[0] row \"my bank\"", phone.Back());
            phone.Quit();
        }

        [Fact]
        public void ViewMasksRevealsWalksActsAndDeletes()
        {
            var phone = Phones.WithOpenWallet();
            // In Web, Social Networks gets a Note whose first field holds a phone number, so it
            // sits after facebook in that folder.
            phone.Tap("StoreList[1]");
            phone.Tap("StoreList[1]");
            phone.AppBar(0);
            phone.Tap("PickerBoxList[5]");
            phone.Tap("FieldsList[0]");
            phone.Type("ValueTextBox", "+391234567");
            phone.AppBar(0);
            phone.AppBar(0);

            var s = phone.Tap("StoreList[0]");
            Assert.Contains("PageTitle text \"facebook\"", s);
            Assert.Contains("FieldsList[1]/FieldValue text \"*******\"", s);
            // A drag of -100 on the lock leaves the password masked, while -200 reveals it in
            // HiddenValue.
            Assert.Contains("FieldsList[1]/FieldValue text \"*******\"", phone.Drag("FieldsList[1]/LockedIcon", -100));
            Assert.Contains("FieldsList[1]/HiddenValue text \"mypassword\"", phone.Drag("FieldsList[1]/LockedIcon", -200));
            phone.Tap("FieldsList[0]/QuickAction");
            Assert.Contains("email: to myusername@facebook.com, subject \"\"", phone.Log);

            // AppBar(3) steps to the next item in the folder, the Note, whose phone field's quick
            // action logs a call with the item's name; from that last item AppBar(3) goes back to
            // the list.
            Assert.Contains("PageTitle text \"Note\"", phone.AppBar(3));
            phone.Tap("FieldsList[0]/QuickAction");
            Assert.Contains("call: +391234567 (Note)", phone.Log);
            phone.AppBar(3);
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            phone.Tap("StoreList[0]");
            phone.AppBar(2);
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());

            phone.Tap("StoreList[1]");
            // AppBar(1) deletes from the view after the usual confirmation, leaving facebook as
            // the folder's one row.
            phone.AppBar(1);
            Assert.Equal("are you sure?\nThis item will be deleted.", phone.MessageBoxText);
            s = phone.Ok();
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            Assert.Contains("StoreList list (1 row)", s);
            phone.Quit();
        }

        [Fact]
        public void MoveUpAndMoveToASiblingFolder()
        {
            var phone = Phones.WithOpenWallet();
            Assert.Contains("StoreList[0] row \"Bank\" \"my bank\"; menu disabled: move up\n", phone.Screen());
            Assert.Equal("move up is disabled.", Assert.ThrowsAny<InvalidOperationException>(() => phone.Menu("StoreList[0]", "move up")).Message);
            phone.Tap("StoreList[0]");
            // Moving my bank up out of Bank empties Bank; back at the root the item follows the
            // two folders at StoreList[2].
            Assert.Contains("This folder is empty.", phone.Menu("StoreList[0]", "move up"));
            var s = phone.Back();
            Assert.Contains("StoreList[2] row \"my bank\"", s);

            // The move-to list offers only Web, the one other folder there, and picking it moves
            // Bank into Web.
            s = phone.Menu("StoreList[0]", "move to...");
            Assert.Contains("ListBox list (1 row)", s);
            Assert.Contains("ListBox[0] row \"Web\"", s);
            s = phone.Tap("ListBox[0]");
            Assert.Contains("StoreList[0] row \"Web\"", s);
            Assert.Contains("StoreList[1] row \"my bank\"", s);
            Assert.Contains("StoreList[0] row \"Bank\"", phone.Tap("StoreList[0]"));
            phone.Quit();
        }

        [Fact]
        public void FavouritesListViewedItems()
        {
            var phone = Phones.WithOpenWallet();
            Assert.Contains("NoFavouritesEnglish text \"There are no favourites yet.\"", phone.Select("RootPivot", 1));
            phone.Select("RootPivot", 0);
            phone.Tap("StoreList[0]");
            // Opening my bank's view is enough to add it to the favourites pivot.
            phone.Tap("StoreList[0]");
            phone.Back();
            var s = phone.Select("RootPivot", 1);
            Assert.Contains("FavouritesList[0] row \"my bank\"", s);
            Assert.DoesNotContain("NoFavouritesEnglish", s);
            Assert.Contains("PageTitle text \"my bank\"", phone.Tap("FavouritesList[0]"));
            phone.Quit();
        }

        [Fact]
        public void SearchByNameFieldNameAndPictureSize()
        {
            // Phones.Image gives a 40 by 30 picture file, which is stored as the Snap item from
            // the picture template and deleted at the end.
            string file = Phones.Image(40, 30);
            var phone = Phones.WithOpenWallet();
            phone.AppBar(0);
            phone.Tap("PickerBoxList[12]");
            phone.Photo(file);
            phone.Type("PictureNameTextBox", "Snap");
            phone.AppBar(0);

            var s = phone.AppBar(1);
            Assert.Contains("SearchTextBox textbox \"\" focused", s);
            Assert.Contains("SearchList[0] row \"facebook\"", phone.Type("SearchTextBox", "Fa"));
            // "pass" matches no item name yet finds two rows, my bank among them, so field names
            // are searched too.
            s = phone.Type("SearchTextBox", "pass");
            Assert.Contains("SearchList list (2 rows)", s);
            Assert.Contains("SearchList[1] row \"my bank\"", s);
            // 35, between the picture's 30 and 40, finds Snap; 45, above both, finds nothing.
            Assert.Contains("SearchList[0] row \"Snap\"", phone.Type("SearchTextBox", "35"));
            Assert.Contains("SearchList list (0 rows)", phone.Type("SearchTextBox", "45"));
            phone.Type("SearchTextBox", "");
            Assert.Contains("SearchTextBox textbox \"quick search...\"", phone.Tap("SearchList"));

            phone.Type("SearchTextBox", "my");
            Assert.Contains("PageTitle text \"my bank\"", phone.Tap("SearchList[0]"));
            phone.Quit();
            File.Delete(file);
        }
    }
}
