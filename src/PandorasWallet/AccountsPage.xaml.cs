/*
 * Lists the saved wallets, opens the one the user taps and schedules wallets for deletion. Each
 * arrival on the page logs out any open account, clears Accounts.Current and reloads the list off
 * the UI thread, so the list is never shown with an account still open. Tapping a wallet makes it
 * Accounts.Current and prepares its store and templates on first use. It then goes to the main
 * page, passing on any "token" it was given. Scheduling a deletion reloads the list through the
 * same LoadWallets path.
 */
using System;
using System.Windows;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using EvdaLor;
using EvdaLor.Phone.Controls;
using PandorasWallet.Resources;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Windows.Documents;
using PandorasWallet.Security;
using System.Linq;

namespace PandorasWallet
{
    public partial class AccountsPage : PhoneApplicationPage
    {
        public AccountsPage()
        {
            InitializeComponent();
        }

        private void NewAccount_Click(object sender, EventArgs e)
        {
            NavigationService.Navigate(new Uri("/NewAccountPage.xaml", UriKind.Relative));
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            if (Accounts.Current != null)
            {
                Accounts.Current.Logout();
            }

            LoadWallets();

            this.ApplicationBar.GetButton(0).Text = AppResources.AddWalletButton;
            // The application bar is labelled in code from resources, by position: button 0 adds a
            // wallet, and menu items 0 and 1 are the deletions page and the about page.
            this.ApplicationBar.GetMenuButton(0).Text = AppResources.ManageDeletionsPage;
            this.ApplicationBar.GetMenuButton(1).Text = AppResources.About;

            if (LoginPage.HasResult)
            {
                // A result still pending from LoginPage is read here and its value is discarded.
                LoginPage.GetResult();
            }
        }

        private async void LoadWallets()
        {
            Accounts.Current = null;

            LoadingBar.Visibility = Visibility.Visible;
            LoadingBar.IsIndeterminate = true;

            // Reading the account list runs on a worker thread while the indeterminate bar shows.
            // The code after the await sets DataContext and other UI properties.
            var wallets = await TaskEx.Run(() => Accounts.Accounts);

            DataContext = wallets;
            ((ApplicationBarMenuItem)ApplicationBar.MenuItems[0]).IsEnabled = Accounts.ScheduledAccounts.Count() > 0;

            // Clearing the selection lets the same wallet be tapped again later. The
            // SelectionChanged this raises does nothing, because its handler ignores a null item.
            AccountsList.SelectedItem = null;

            LoadingBar.Visibility = Visibility.Collapsed;
            LoadingBar.IsIndeterminate = false;
        }

        private void ApplicationBarMenuItem_Click(object sender, EventArgs e)
        {
            EvdaLor.AboutPage.NavigateSelf("PWWP7", "Pandora's Wallet");
        }

        private async void AccountsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (AccountsList.SelectedItem != null)
            {
                Accounts.Current = (Account)AccountsList.SelectedItem;

                // A store that has not been created is filled with defaults first, then the
                // templates. The second await starts only after the first has finished.
                if (!Accounts.Current.Store.IsCreated)
                {
                    WaitBar.IsIndeterminate = true;
                    WaitPopup.IsOpen = true;
                    WaitMessage.Text = AppResources.Preparing;

                    await TaskEx.Run(() =>
                    {
                        Accounts.Current.Store.SetToDefault();
                    });

                    await TaskEx.Run(() =>
                    {
                        Accounts.Current.Templates.SetToDefault();
                    });

                    WaitBar.IsIndeterminate = false;
                    WaitPopup.IsOpen = false;
                }

                // A "token" in this page's query string is passed on to the main page unless the
                // "ignoretoken" state flag is set. Otherwise the main page opens without one.
                if (!NavigationContext.QueryString.ContainsKey("token") || Microsoft.Phone.Shell.PhoneApplicationService.Current.State.TryGetValue("ignoretoken", false))
                {
                    NavigationService.Navigate(new Uri("/MainPage.xaml", UriKind.Relative));
                }
                else
                {
                    NavigationService.Navigate(new Uri("/MainPage.xaml?token=" + NavigationContext.QueryString["token"], UriKind.Relative));
                }
            }
        }

        private async void ItemDelete_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show(AppResources.DeletionSchedulePromptMessage, AppResources.AreYouSure, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
            {
                return;
            }

            WaitBar.IsIndeterminate = true;
            WaitPopup.IsOpen = true;
            WaitMessage.Text = AppResources.Scheduling;

            // The account comes from the DataContext of the tapped element, so this handler works
            // for whichever list item raised it.
            var acc = ((Account)((FrameworkElement)sender).DataContext);

            try
            {
                await TaskEx.Run(() => acc.MarkForDeletion());
                MessageBox.Show(AppResources.DeletionScheduleOKMessage, AppResources.DeletionScheduleOKTitle, MessageBoxButton.OK);
            }
            catch (AccountAlreadyExistException)
            {
                // If MarkForDeletion throws AccountAlreadyExistException, an error box is shown
                // instead of the success box.
                MessageBox.Show(AppResources.DeletionScheduleErrorMessage, AppResources.DeletionScheduleErrorTitle, MessageBoxButton.OK);
            }

            WaitBar.IsIndeterminate = false;
            WaitPopup.IsOpen = false;

            // Accounts is invalidated before LoadWallets, so the list and the deletions menu item
            // are rebuilt after the change.
            Accounts.Invalidate();

            LoadWallets();
        }

        private void ManageDeletions_Click(object sender, EventArgs e)
        {
            NavigationService.Navigate(new Uri("/SupportPages/ManageDeletionsPage.xaml", UriKind.Relative));
        }
    }
}
