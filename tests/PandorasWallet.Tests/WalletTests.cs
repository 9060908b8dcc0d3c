/*
 * Covers the wallet list and an open wallet's settings: counting wrong logins and the action at
 * the maximum, scheduled deletion and restore, renaming, the avatar, settings surviving a restart,
 * password change, deletion from settings and the idle lock. LogIn and Settings are the shared
 * steps, and WithWalletDeletedAtMaximum leaves the list showing a wallet whose action is "delete
 * wallet". Lock fakes a long absence by backdating the "Timestamp" entry in the static
 * PhoneApplicationService state between Deactivate and Activate. The assembly runs tests one at a
 * time, so that state is not shared between tests running together.
 */
using System;
using Microsoft.Phone.Shell;
using PhoneStandIn;
using Xunit;

namespace PandorasWallet.Tests
{
    public class WalletTests
    {
        /// <summary>
        /// Tests append " disabled" or a newline to this fragment to tell a disabled menu entry
        /// from an enabled one.
        /// </summary>
        const string Deletions = "appmenu 0 \"deletions\"";

        /// <summary>From the wallet list: tap the wallet at row, type its password, confirm.</summary>
        static string LogIn(Phone phone, int row, string password)
        {
            phone.Tap($"AccountsList[{row}]");
            phone.Type("LoginPasswordBox", password);
            return phone.AppBar(0);
        }

        /// <summary>From the wallet content: menu "settings", then the pivot item given.</summary>
        static string Settings(Phone phone, int pivot)
        {
            // App menu entry 2 opens settings. Pivot 0 is general, 1 security and 2 backup in the
            // tests below.
            phone.AppMenu(2);
            return phone.Select("RootPivot", pivot);
        }

        /// <summary>A wallet "Mine" with password "pw" on the list, its security action "delete wallet"; the list shows.</summary>
        static Phone WithWalletDeletedAtMaximum()
        {
            var phone = Phones.WithOpenWallet("Mine", "pw");
            Settings(phone, 1);
            // Action index 1 is "delete wallet", as SecurityChoicesShownAgainAfterARestart checks.
            // The two Backs go from settings to the content and then to the list.
            phone.Select("SecurityActionsList", 1);
            phone.Back();
            phone.Back();
            return phone;
        }

        [Fact]
        public void LoginCountsWrongTriesAndTheMaximumGoesBack()
        {
            var phone = Phones.WithOpenWallet("Mine", "pw");
            // After the first wrong try, the login page stays, so retyping the box and confirming
            // is enough.
            phone.Back();
            LogIn(phone, 0, "wrong");
            Assert.Equal("login failed\nThe password is wrong.", phone.MessageBoxText);
            phone.Ok();
            phone.Type("LoginPasswordBox", "pw");
            Assert.Contains("\"Bank\"", phone.AppBar(0));

            // Three wrong tries in a row with the action "nothing": the message, back to the list; the tries stay counted.
            phone.Back();
            LogIn(phone, 0, "wrong");
            phone.Ok();
            // The box keeps "wrong", so each AppBar 0 is another wrong try.
            phone.AppBar(0);
            phone.Ok();
            phone.AppBar(0);
            Assert.Equal("maximum tries reached\nToo many wrong passwords. Try again later.", phone.MessageBoxText);
            phone.Ok();
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
            phone.Tap("AccountsList[0]");
            // Tapping the wallet again shows the maximum message at once, with no login, so the
            // counted tries persist.
            Assert.StartsWith("maximum tries reached", phone.MessageBoxText);
            phone.Ok();
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
            phone.Quit();
        }

        [Fact]
        public void WalletDeletedAtTheMaximumAfterAWarningAndTheListGoesOn()
        {
            var phone = WithWalletDeletedAtMaximum();
            phone.CreateWallet("Other");
            // "Mine" sorts before "Other", so row 0 is the wallet set to delete.
            LogIn(phone, 0, "wrong");
            phone.Ok();
            phone.AppBar(0);
            // The warning comes with the second wrong try; the third deletes the wallet.
            Assert.Equal("warning\nWrong password. One more wrong try will delete this wallet.", phone.MessageBoxText);
            phone.Ok();
            phone.AppBar(0);
            Assert.Equal("maximum tries reached\nToo many wrong passwords: the wallet has been deleted.", phone.MessageBoxText);
            var screen = phone.Ok();
            Assert.Contains("AccountsList list (1 row)", screen);
            Assert.Contains("\"Other\"", screen);
            // Only "Other" remains, and no further message follows the deletion.
            Assert.Null(phone.MessageBoxText);
            phone.Quit();
        }

        [Fact]
        public void ScheduledWalletLeavesTheListAndEnablesDeletions()
        {
            var phone = Phones.Fresh();
            phone.CreateWallet("Old");
            // With nothing scheduled, the deletions menu entry starts disabled.
            Assert.Contains(Deletions + " disabled", phone.Screen());
            phone.Menu("AccountsList[0]", "delete");
            Assert.StartsWith("are you sure?", phone.MessageBoxText);
            phone.Ok();
            // The delete asks first, then tells that the deletion was scheduled.
            Assert.StartsWith("deletion scheduled", phone.MessageBoxText);
            var screen = phone.Ok();
            Assert.Contains("AccountsList list (0 rows)", screen);
            // The wallet leaves the list, and the newline check shows the deletions entry is now
            // enabled.
            Assert.Contains(Deletions + "\n", screen);
            phone.Quit();
        }

        [Fact]
        public void RestoredWalletTakesAFreeName()
        {
            var phone = Phones.Fresh();
            phone.CreateWallet("Old");
            phone.Menu("AccountsList[0]", "delete");
            phone.Ok();
            phone.Ok();
            phone.CreateWallet("Old");

            // A second "Old" cannot be scheduled while the first one is.
            phone.Menu("AccountsList[0]", "delete");
            phone.Ok();
            // A second "Old" is refused scheduling while the first "Old" is still scheduled.
            Assert.StartsWith("not scheduled", phone.MessageBoxText);
            phone.Ok();

            // App menu entry 0 opens the deletions list, where the scheduled "Old" waits.
            Assert.Contains("AccountsList[0] row \"Old\"", phone.AppMenu(0));
            phone.Tap("AccountsList[0]");
            Assert.Equal("are you sure?\nThe wallet Old will be restored.", phone.MessageBoxText);
            // Cancelled, then the page is left and shown again: its reloaded list asks nothing.
            phone.Cancel();
            phone.Deactivate();
            phone.Activate();
            Assert.Null(phone.MessageBoxText);
            phone.Tap("AccountsList[0]");
            var screen = phone.Ok();
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
            Assert.Contains("\"Old\"", screen);
            // The restored wallet cannot take "Old" again, so it becomes "Old (2)". With nothing
            // left scheduled, deletions is disabled once more.
            Assert.Contains("\"Old (2)\"", screen);
            Assert.Contains(Deletions + " disabled", screen);
            phone.Quit();
        }

        [Fact]
        public void AboutShowsNameVersionAndLinks()
        {
            var phone = Phones.Fresh();
            var screen = phone.AppMenu(1);
            Assert.Equal("EvdaLor.AboutPage", phone.PageOf());
            Assert.Contains("\"PANDORA'S WALLET\"", screen);
            Assert.Contains($"VersionTextBlock text \"{typeof(App).Assembly.GetName().Version.ToString(2)}\"", screen);
            Assert.Contains("email: to support@company.example, subject \"[PWWP7] support request\"", phone.Tap("EmailLink"));
            Assert.Contains("browser: http://www.example.com\n", phone.Tap("WebLink"));
            phone.Quit();
        }

        [Fact]
        public void RenameAppliedWhenTheBoxIsLeft()
        {
            var phone = Phones.Fresh();
            phone.CreateWallet("Other");
            phone.CreateWallet("Mine");
            phone.Tap("AccountsList[0]");
            phone.Type("PasswordTextBox", "pw");
            phone.AppBar(0);
            Settings(phone, 1);
            // Tries index 1 is "4 tries", the value that is checked after the rename below.
            phone.Select("TriesListPicker", 1);
            phone.Select("RootPivot", 0);

            phone.Type("AccountName", "Other");
            // Tapping another control takes focus from the box and applies the name. A taken name
            // brings the message and puts back "Mine".
            phone.Tap("EnglishMessage1");
            Assert.StartsWith("wallet taken", phone.MessageBoxText);
            Assert.Contains("AccountName textbox \"Mine\"", phone.Ok());
            phone.Type("AccountName", "mINE");
            // A name equal to the current one apart from case leaves the box showing "Mine".
            Assert.Contains("AccountName textbox \"Mine\"", phone.Tap("EnglishMessage1"));
            // Back first closes the keyboard: the box is left (the name applied), the page stays.
            phone.Type("AccountName", "Yours");
            Assert.Contains("AccountName textbox \"Yours\"\n", phone.Back());
            // Leaving the box by Back kept the earlier tries choice.
            Assert.Contains("[1 \"4 tries\"]", phone.Select("RootPivot", 1));

            phone.Back();
            var screen = phone.Back();
            Assert.Contains("\"Yours\"", screen);
            Assert.DoesNotContain("\"Mine\"", screen);
            phone.Quit();
        }

        [Fact]
        public void AvatarPickedInSettingsIsShown()
        {
            var file = Phones.Image(40, 30);
            var phone = Phones.WithOpenWallet();
            Settings(phone, 0);
            phone.Tap("AccountImage");
            Assert.True(phone.PhotoChooserOpen);
            Assert.Contains("AccountImage image 40x30", phone.Photo(file));
            phone.Back();
            // The avatar picked in settings also shows in the wallet's list row after two Backs.
            Assert.Contains("row image 40x30 \"Mine\"", phone.Back());
            phone.Quit();
        }

        [Fact]
        public void SecurityChoicesShownAgainAfterARestart()
        {
            var phone = Phones.WithOpenWallet("Mine", "pw");
            Settings(phone, 1);
            phone.Select("TriesListPicker", 3);
            phone.Select("SecurityActionsList", 1);
            phone.Tap("SecurityIdleSwitch");
            phone.Select("IdleListPicker", 3);
            phone.Quit();

            // Starting without fresh reuses the same store folder, so the wallet and its settings
            // are still there.
            phone = Phone.Start(typeof(App).Assembly);
            LogIn(phone, 0, "pw");
            var screen = Settings(phone, 1);
            // Index 3 of the tries picker is "6 tries", and index 3 of the idle picker is "10
            // minutes".
            Assert.Contains("[3 \"6 tries\"]", screen);
            Assert.Contains("[1 \"delete wallet\"]", screen);
            Assert.Contains("\"auto close\" on", screen);
            Assert.Contains("[3 \"10 minutes\"]", screen);
            phone.Quit();
        }

        [Fact]
        public void ChangedPasswordIsTheOnlyOneThatOpens()
        {
            var phone = Phones.WithOpenWallet("Mine", "old");
            Settings(phone, 1);

            // A wrong current password changes nothing.
            phone.Tap("Button#1");
            // Button#1 asks for the current password on the login page first.
            Assert.Equal("PandorasWallet.LoginPage", phone.PageOf());
            phone.Type("LoginPasswordBox", "wrong");
            phone.AppBar(0);
            Assert.StartsWith("login failed", phone.MessageBoxText);
            phone.Ok();
            Assert.Equal("PandorasWallet.SettingsPage", phone.PageOf());
            // A wrong current password returns to settings, with nothing changed and no further
            // message.
            Assert.Null(phone.MessageBoxText);

            phone.Tap("Button#1");
            phone.Type("LoginPasswordBox", "old");
            phone.AppBar(0);
            Assert.Equal("PandorasWallet.NewPasswordPage", phone.PageOf());
            phone.Type("PasswordTextBox", "new");
            phone.AppBar(0);
            Assert.Equal("password changed\nThe wallet password has been changed.", phone.MessageBoxText);
            phone.Ok();

            phone.Back();
            phone.Back();
            LogIn(phone, 0, "old");
            // After the change, the old password fails and only the new one opens the wallet.
            Assert.StartsWith("login failed", phone.MessageBoxText);
            phone.Ok();
            phone.Type("LoginPasswordBox", "new");
            phone.AppBar(0);
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            phone.Quit();
        }

        [Fact]
        public void WalletDeletedFromSettingsOnlyWithItsPassword()
        {
            var phone = Phones.Fresh();
            phone.CreateWallet("Kept");
            phone.CreateWallet("Mine");
            // "Kept" sorts before "Mine", so "Mine" is at row 1.
            phone.Tap("AccountsList[1]");
            phone.Type("PasswordTextBox", "pw");
            phone.AppBar(0);
            Settings(phone, 1);

            phone.Tap("Button#2");
            Assert.StartsWith("are you sure?", phone.MessageBoxText);
            phone.Cancel();
            Assert.Equal("PandorasWallet.SettingsPage", phone.PageOf());

            phone.Tap("Button#2");
            phone.Ok();
            phone.Type("LoginPasswordBox", "wrong");
            phone.AppBar(0);
            Assert.StartsWith("login failed", phone.MessageBoxText);
            phone.Ok();
            // Without the right password, nothing is deleted and settings stay open.
            Assert.Equal("PandorasWallet.SettingsPage", phone.PageOf());

            phone.Tap("Button#2");
            phone.Ok();
            phone.Type("LoginPasswordBox", "pw");
            var screen = phone.AppBar(0);
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
            // The correct password deletes the wallet and returns to the list, where only "Kept"
            // remains.
            Assert.Contains("AccountsList list (1 row)", screen);
            Assert.Contains("\"Kept\"", screen);
            phone.Quit();
        }

        [Fact]
        public void BackupSwitchTurnsItselfOff()
        {
            var phone = Phones.WithOpenWallet();
            Settings(phone, 2);
            phone.Tap("SkyDriveSwitch");
            Assert.Equal("feature not available\nThis feature is not available yet.", phone.MessageBoxText);
            // After Ok, the switch is shown off again.
            Assert.Contains("SkyDriveSwitch switch \"cloud backup\" off", phone.Ok());
            phone.Quit();
        }

        [Fact]
        public void ComingBackKeepsTheWalletOpenUntilTheIdleLock()
        {
            var phone = Phones.WithOpenWallet();
            phone.Deactivate();
            // Leaving and returning at once keeps the wallet content open.
            Assert.Contains("\"Bank\"", phone.Activate());

            Settings(phone, 1);
            // This turns on the idle lock, which the steps below trip through Lock.
            phone.Tap("SecurityIdleSwitch");
            phone.Back();
            phone.Deactivate();
            Assert.Contains("\"Bank\"", phone.Activate());

            // Away longer than the idle minute: locked.
            Lock(phone);
            Assert.StartsWith("session expired", phone.MessageBoxText);
            phone.Ok();
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
            // Locked means logged out: the wallet asks for its password again.
            phone.Tap("AccountsList[0]");
            Assert.Equal("PandorasWallet.LoginPage", phone.PageOf());

            // Locked on the view, templates or new picture page: the same way back to the list.
            foreach (var open in new Action[] { () => { phone.Tap("StoreList[0]"); phone.Tap("StoreList[0]"); },
                                                () => phone.AppMenu(1), () => { phone.AppBar(0); phone.Tap("PickerBoxList[12]"); phone.PhotoCancel(); } })
            {
                phone.Type("LoginPasswordBox", "my secret phrase");
                phone.AppBar(0);
                open();
                Lock(phone);
                Assert.StartsWith("session expired", phone.MessageBoxText);
                phone.Ok();
                Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
                phone.Tap("AccountsList[0]");
            }
            phone.Quit();
        }

        /// <summary>Away from the app longer than the idle minute.</summary>
        static void Lock(Phone phone)
        {
            phone.Deactivate();
            // Two minutes back is longer than the idle minute. It is set between Deactivate and
            // Activate, so Activate finds the stamp already old.
            PhoneApplicationService.Current.State["Timestamp"] = DateTime.Now.AddMinutes(-2);
            phone.Activate();
        }

        [Fact]
        public void ErrorEscapingTheAppIsToldOnceAndEndsIt()
        {
            // The move page, shown again after the wallet was locked, reads the store of no wallet.
            var phone = Phones.WithOpenWallet();
            Settings(phone, 1);
            phone.Tap("SecurityIdleSwitch");
            phone.Back();
            // The move page stays open while the lock happens.
            phone.Menu("StoreList[0]", "move to...");
            Lock(phone);
            Assert.Equal("we are sorry\nAn unexpected error occurred and the application will close.", phone.MessageBoxText);
            phone.Ok();
            // After Ok the app has ended without a second message, and the phone keeps the escaped
            // NullReferenceException. The phone has already ended, so the test does not call Quit.
            Assert.True(phone.Ended);
            Assert.Null(phone.MessageBoxText);
            Assert.IsType<NullReferenceException>(phone.Error);
        }
    }
}
