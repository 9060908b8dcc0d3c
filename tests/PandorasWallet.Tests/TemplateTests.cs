/*
 * Checks the template list reached from an open wallet: the defaults, creating, editing, renaming,
 * deleting and refused names. Templates() opens that list at the start of each test. Rename()
 * drives the separate name page and returns the screen after saving it, which is the template
 * editor again. The expected row indexes follow alphabetical order. "Locker" lands at index 5
 * behind Bank account, Contact, Credit card, Email and Frequent flyer. Renaming "Email" (index 3)
 * to "Mail" moves it to index 4, after Frequent flyer.
 */
using PhoneStandIn;
using Xunit;

namespace PandorasWallet.Tests
{
    public class TemplateTests
    {
        static Phone Templates()
        {
            var phone = Phones.WithOpenWallet();
            // App menu entry 1 on the wallet content opens the templates page; the page check
            // fails fast if the menu order changes.
            phone.AppMenu(1);
            Assert.Equal("PandorasWallet.TemplatesPage", phone.PageOf());
            return phone;
        }

        /// <summary>On the template page: the name page, type the name, save.</summary>
        static string Rename(Phone phone, string name)
        {
            phone.Tap("NameButton");
            phone.Type("ValueTextBox", name);
            return phone.AppBar(0);
        }

        [Fact]
        public void ListShowsTheDefaultTemplatesByName()
        {
            var screen = Templates().Screen();
            // There are 12 rows: "Bank account" at index 0 plus the eleven names in the loop. No
            // "picture" template is listed.
            Assert.Contains("TemplatesListBox list (12 rows)", screen);
            Assert.Contains("TemplatesListBox[0] row \"Bank account\"", screen);
            foreach (var name in new[] { "Email", "PC", "Credit card", "Contact", "Software license", "Note",
                                         "Wi-Fi network", "Online service", "SIM", "Website", "Frequent flyer" })
                Assert.Contains("row \"" + name + "\"", screen);
            Assert.DoesNotContain("\"picture\"", screen);
            // Edit stays disabled until a row is selected, which TemplateIsEdited relies on when
            // it calls Select before AppBar 1.
            Assert.Contains("appbar 1 \"edit\" disabled", screen);
        }

        [Fact]
        public void NewTemplateIsSavedWithItsNameFieldsAndIcon()
        {
            var phone = Templates();
            phone.AppBar(0);
            // After the name page saves, the editor's name button shows the new name.
            Assert.Contains("NameButton button \"Locker\"", Rename(phone, "Locker"));

            // Tapping a field opens its editor. Checking the secure box shows as "protected" in
            // the field list, while an untouched field shows "normal".
            phone.Tap("FieldsList[0]");
            phone.Type("NameTextBox", "Code");
            phone.Tap("SecureCheckBox");
            phone.AppBar(0);
            phone.Tap("NewFieldButton");
            phone.Type("NameTextBox", "Place");
            var screen = phone.AppBar(0);
            Assert.Contains("FieldsList[0] row \"Code\" \"protected\"", screen);
            Assert.Contains("FieldsList[1] row \"Place\" \"normal\"", screen);

            phone.Tap("NewFieldButton");
            // A third field is refused with the trial notice once two fields exist. After Ok, the
            // log records that the store page of this app was opened.
            Assert.StartsWith("trial version\nThe trial version allows at most 2 fields.", phone.MessageBoxText);
            phone.Ok();
            Assert.Contains("store: page of this app", phone.Log);

            phone.Tap("ItemImage");
            Assert.Contains("IconsListBox[38] row \"vault\"", phone.Screen());
            // Icon row 38 is "vault", and choosing it sets the button to that icon's image path.
            Assert.Contains("ItemImage button images/items/white/vault.png", phone.Tap("IconsListBox[38]"));
            screen = phone.AppBar(0);
            Assert.Equal("PandorasWallet.TemplatesPage", phone.PageOf());
            Assert.Contains("TemplatesListBox[5] row \"Locker\"", screen);

            screen = phone.Menu("TemplatesListBox[5]", "edit");
            // Reopening the saved template shows that both fields and the icon were kept.
            Assert.Contains("FieldsList list (2 rows)", screen);
            Assert.Contains("ItemImage button images/items/white/vault.png", screen);
            phone.Quit();
        }

        [Fact]
        public void TemplateIsEditedAndDeletedFromTheAppBarOrItsRow()
        {
            var phone = Templates();
            phone.Select("TemplatesListBox", 3);
            // With row 3 selected, AppBar 1 edits it. The fourth field of this template is a
            // protected "Password".
            var screen = phone.AppBar(1);
            Assert.Contains("PageTitle text \"edit template\"", screen);
            Assert.Contains("FieldsList[3] row \"Password\" \"protected\"", screen);
            Rename(phone, "Mail");
            screen = phone.AppBar(0);
            Assert.Contains("TemplatesListBox[4] row \"Mail\"", screen);
            Assert.DoesNotContain("\"Email\"", screen);

            Assert.Contains("NameButton button \"Mail\"", phone.Menu("TemplatesListBox[4]", "edit"));
            // AppBar 1 leaves the edit page; the Select on the list that follows relies on being
            // back there.
            phone.AppBar(1);
            phone.Select("TemplatesListBox", 4);
            phone.AppBar(2);
            Assert.Equal("are you sure?\nThis template will be deleted.", phone.MessageBoxText);
            // Cancel on the delete question leaves the row in place.
            Assert.Contains("TemplatesListBox[4] row \"Mail\"", phone.Cancel());

            phone.Menu("TemplatesListBox[4]", "delete");
            screen = phone.Ok();
            // Deleting from the row menu and confirming leaves 11 of the 12 rows.
            Assert.Contains("TemplatesListBox list (11 rows)", screen);
            Assert.DoesNotContain("\"Mail\"", screen);
            phone.Quit();
        }

        [Fact]
        public void TakenTemplateNameAsksToOverwrite()
        {
            var phone = Templates();
            phone.AppBar(0);
            Rename(phone, "Email");
            phone.AppBar(0);
            Assert.StartsWith("overwrite?\n", phone.MessageBoxText);
            phone.Cancel();
            // Cancelling the overwrite question keeps the unsaved new template open.
            Assert.Equal("PandorasWallet.NewTemplatePage", phone.PageOf());

            phone.AppBar(0);
            var screen = phone.Ok();
            Assert.Contains("TemplatesListBox list (12 rows)", screen);
            // Confirming replaces Email at index 3 rather than adding a row, so the count stays
            // 12. The replacement holds only the new template's default "new field".
            Assert.Contains("FieldsList[0] row \"new field\" \"normal\"", phone.Menu("TemplatesListBox[3]", "edit"));
            phone.Quit();
        }

        [Fact]
        public void TemplateNameWithAnInvalidPathCharacterIsRefused()
        {
            var phone = Templates();
            phone.AppBar(0);
            Rename(phone, "Bad\0name");
            // The refusal message names the offending character itself.
            Assert.Equal("invalid name\nThe name cannot contain the character '\0'.", phone.MessageBoxText);
            phone.Ok();
            // After Ok the name page stays, so the name can be corrected.
            Assert.Equal("PandorasWallet.EditTemplateNamePage", phone.PageOf());
            phone.Quit();
        }
    }
}
