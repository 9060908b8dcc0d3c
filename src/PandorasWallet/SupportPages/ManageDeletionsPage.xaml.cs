/*
 * Lists wallets scheduled for deletion and restores the one tapped once the user confirms. The
 * restore runs on a background task behind a wait popup, and the page goes back when it ends.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;
using PandorasWallet.Resources;
using PandorasWallet.Security;

namespace PandorasWallet.SupportPages
{
    public partial class ManageDeletionsPage : PhoneApplicationPage
    {
        public ManageDeletionsPage()
        {
            InitializeComponent();
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);
            // The list is reloaded each time the page is shown.
            AccountsList.ItemsSource = Accounts.ScheduledAccounts;
        }

        private async void AccountsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Account acc = (Account)AccountsList.SelectedItem;
            // A cleared selection (the list reloaded) has no wallet to restore.
            if (acc == null) return;

            if (MessageBox.Show(string.Format(AppResources.ScheduledDeletionAbortPromptMessage,
                acc.Name.Replace("_[scheduled_deletion]", string.Empty)), AppResources.AreYouSure,
                MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
                return;
            
            WaitBar.IsIndeterminate = true;
            WaitPopup.IsOpen = true;
            // The marker is stripped; while an account with that name exists the attempt repeats
            // with a counter, so "Home_[scheduled_deletion]" tries "Home", then "Home (2)", "Home
            // (3)" until CancelDeletion succeeds.
            await TaskEx.Run(() =>
            {
                int tries = 1;
                while (true)
                    try
                    {
                        acc.CancelDeletion(acc.Name.Replace("_[scheduled_deletion]", string.Empty) +
                            (tries == 1 ? string.Empty : " (" + tries + ")"));
                        break;
                    }
                    catch (AccountAlreadyExistException) { tries++; }
            });
            NavigationService.GoBack();
        }
    }
}
