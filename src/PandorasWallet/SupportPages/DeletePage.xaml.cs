/*
 * Deletes the current wallet after the user confirms its password. On the first arrival no login
 * result exists, so the page opens LoginPage in verify mode. On return it consumes that result,
 * deletes only when it is "ok", and then goes back in every case, including a failed deletion.
 */
using Microsoft.Phone.Controls;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using PandorasWallet.Security;
using PandorasWallet.Resources;

namespace PandorasWallet.SupportPages
{
    public partial class DeletePage : PhoneApplicationPage
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DeletePage"/> class.
        /// </summary>
        public DeletePage()
        {
            InitializeComponent();
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            if (LoginPage.HasResult)
            {
                string result = LoginPage.GetResult();

                if (result == LoginPage.OkResult)
                {
                    try
                    {
                        Accounts.Current.Delete();

                        Accounts.Invalidate();
                    }
                    catch
                    {
                        MessageBox.Show(AppResources.WalletDeletionErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
                    }
                }

                NavigationService.GoBack();
            }
            else
            {
                NavigationService.Navigate(new Uri("/LoginPage.xaml?IdVerify=yes", UriKind.Relative));
            }
        }
    }
}
