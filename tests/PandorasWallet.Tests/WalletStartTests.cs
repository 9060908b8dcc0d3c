/*
 * Checks wallet creation and the first-password page on a fresh phone. A new wallet appears on the
 * list, opens only after a password is set and then shows its default content. Text() reads a
 * box's current value straight from the control, for the password transforms whose results are
 * random.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using Xunit;

namespace PandorasWallet.Tests
{
    public class WalletStartTests
    {
        /// <summary>
        /// The cast throws if the named control is not a TextBox.
        /// </summary>
        static string Text(PhoneStandIn.Phone phone, string box) => ((TextBox)phone.Find(box)).Text;

        [Fact]
        public void NewWalletOpensWithDefaultContentAfterItsFirstPassword()
        {
            var phone = Phones.Fresh();
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());

            phone.CreateWallet("Mine");
            Assert.Contains("\"Mine\"", phone.Screen());

            phone.Tap("AccountsList[0]");
            Assert.Equal("PandorasWallet.NewPasswordPage", phone.PageOf());
            // "done" stays disabled until a phrase is typed.
            Assert.Contains("appbar 0 \"done\" disabled", phone.Screen());
            phone.Type("PasswordTextBox", "my secret phrase");
            var screen = phone.AppBar(0);

            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            Assert.Contains("\"Web\"", screen);
            Assert.Contains("\"Bank\"", screen);
            phone.Quit();
        }

        [Fact]
        public void NewWalletNeedsAFreeNameAndTakesThePickedAvatar()
        {
            var phone = Phones.Fresh();
            // AppBar 0 on the list opens the new wallet page with the name "new" prefilled.
            Assert.Contains("AccountName textbox \"new\"", phone.AppBar(0));
            Assert.Contains("appbar 0 \"create\" disabled", phone.Type("AccountName", ""));
            // Tapping the disabled "create" with an empty name leaves the page unchanged.
            phone.AppBar(0);
            Assert.Equal("PandorasWallet.NewAccountPage", phone.PageOf());

            phone.Tap("AccountImage");
            Assert.Contains("AccountImage image 40x30", phone.Photo(Phones.Image(40, 30)));
            phone.Type("AccountName", "Mine");
            // The chosen avatar is shown in the new wallet's list row.
            Assert.Contains("AccountsList[0] row image 40x30 \"Mine\"", phone.AppBar(0));

            phone.CreateWallet("Mine");
            Assert.Equal("wallet taken\nA wallet with this name already exists.", phone.MessageBoxText);
            phone.Ok();
            // After the taken-name message, the new wallet page stays for another name.
            Assert.Equal("PandorasWallet.NewAccountPage", phone.PageOf());
            phone.Quit();
        }

        [Fact]
        public void PasswordPageTransformsThePhraseAndCancelLeavesTheWalletClosed()
        {
            var phone = Phones.Fresh();
            phone.CreateWallet("Mine");
            phone.Tap("AccountsList[0]");
            phone.Type("PasswordTextBox", "one two six");

            phone.Tap("DigitsCheckBox");
            var seen = new HashSet<string>();
            // Each transform is random, so 30 taps collect the distinct results. Every result may
            // swap a word for its digit, and more than one distinct result shows the phrase really
            // changes.
            for (int i = 0; i < 30; i++) { phone.Tap("TransformButton"); seen.Add(Text(phone, "PasswordTextBox")); }
            Assert.All(seen, s => Assert.Matches("^(one|1) (two|2) (six|6)$", s));
            Assert.True(seen.Count > 1);

            phone.Tap("DigitsCheckBox");
            phone.Tap("UpperLowerCasingCheckBox");
            seen.Clear();
            // With only casing on, the letters change case but the words stay the same.
            for (int i = 0; i < 30; i++) { phone.Tap("TransformButton"); seen.Add(Text(phone, "PasswordTextBox")); }
            Assert.All(seen, s => Assert.Equal("one two six", s.ToLower()));
            Assert.True(seen.Count > 1);

            // AppBar 1 leaves the page. The emptiness message appears, and the wallet stays
            // closed, so tapping it asks for a new password again.
            phone.AppBar(1);
            Assert.Equal("we are sorry\nA wallet cannot be opened with an empty password.", phone.MessageBoxText);
            phone.Ok();
            Assert.Equal("PandorasWallet.AccountsPage", phone.PageOf());
            phone.Tap("AccountsList[0]");
            Assert.Equal("PandorasWallet.NewPasswordPage", phone.PageOf());
            phone.Quit();
        }
    }
}
