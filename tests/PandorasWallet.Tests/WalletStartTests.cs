using Xunit;

namespace PandorasWallet.Tests
{
    public class WalletStartTests
    {
        [Fact]
        public void NewWalletOpensWithDefaultContentAfterItsFirstPassword()
        {
            var phone = Phones.Fresh();
            Assert.Equal("PandorasWallet.AccountsPage", phone.Page.GetType().FullName);

            phone.CreateWallet("Mine");
            Assert.Contains("\"Mine\"", phone.Screen());

            phone.Tap("AccountsList[0]");
            Assert.Equal("PandorasWallet.NewPasswordPage", phone.Page.GetType().FullName);
            Assert.Contains("appbar 0 \"done\" disabled", phone.Screen());
            phone.Type("PasswordTextBox", "my secret phrase");
            var screen = phone.AppBar(0);

            Assert.Equal("PandorasWallet.MainPage", phone.Page.GetType().FullName);
            Assert.Contains("\"Web\"", screen);
            Assert.Contains("\"Bank\"", screen);
            phone.Quit();
        }
    }
}
