/*
 * Creates a wallet from a typed name and an optional photo. The photo chooser is built once per
 * page instance, on the first navigation to the page, and a flag stops it being shown twice. The
 * chosen photo stream is kept until Account.Create copies it, then disposed. The typed name is
 * saved in the page State when leaving, for example while the chooser is shown, and restored on
 * return, falling back to the default name.
 */
using EvdaLor;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using Microsoft.Phone.Tasks;
using PandorasWallet.Resources;
using PandorasWallet.Security;
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Navigation;

namespace PandorasWallet
{
    public partial class NewAccountPage : PhoneApplicationPage
    {
        private PhotoChooserTask _chooser;
        private Stream _imageStream;
        private Boolean _choosing;

        public NewAccountPage()
        {
            InitializeComponent();

            // set default avatar
            string color = ((Visibility)Application.Current.Resources["PhoneDarkThemeVisibility"] == Visibility.Visible) ? "white" : "black";
            // The avatar is white when PhoneDarkThemeVisibility is Visible and black otherwise.
            AccountImage.Source = new BitmapImage(new Uri("images/default_avatar_" + color + ".png", UriKind.Relative));
        }

        /// <summary>
        /// The camera is turned off and a 300 by 300 pixel result is requested; results arrive in
        /// PhotoChooser_Completed.
        /// </summary>
        private void CreatePhotoChooser()
        {
            _chooser = new PhotoChooserTask();
            _chooser.ShowCamera = false;
            _chooser.PixelHeight = 300;
            _chooser.PixelWidth = 300;
            _chooser.Completed += PhotoChooser_Completed;
        }

        private void CreateButton_Click(object sender, EventArgs e)
        {
            // An empty name is ignored silently. The Enter key reaches this method even while the
            // button is disabled, so this check is what blocks it.
            if (String.IsNullOrEmpty(AccountName.Text))
                return;

            try
            {
                // _imageStream is null when no photo was picked.
                Account.Create(AccountName.Text, _imageStream);
                // The wallet holds its own copy of the photo now.
                if (_imageStream != null) _imageStream.Dispose();

                // Runs only after a successful create; on any exception the page stays open and
                // keeps the name and photo.
                Accounts.Invalidate();

                NavigationService.GoBack();
            }
            catch (AccountAlreadyExistException)
            {
                MessageBox.Show(AppResources.WalletTakenMessage, AppResources.WalletTakenTitle, MessageBoxButton.OK);
            }
            catch
            {
                MessageBox.Show(AppResources.WalletCreationErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
            }
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            NavigationService.GoBack();
        }

        private void AccountImage_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // The flag stays set until Completed fires, so taps while the chooser is pending do
            // nothing.
            if (_choosing)
                return;

            _choosing = true;
            _chooser.Show();
        }

        void PhotoChooser_Completed(object sender, PhotoResult e)
        {
            // Cleared before the result check, so after a cancel the photo can be picked again.
            _choosing = false;

            // Cancelled, or failed with no photo.
            if (e.TaskResult != TaskResult.OK)
                return;

            BitmapImage image = new BitmapImage();
            image.SetSource(e.ChosenPhoto);
            AccountImage.Source = image;
            // SetSource has read the stream, so it is rewound so that Account.Create reads the
            // photo from the start.
            e.ChosenPhoto.Seek(0, SeekOrigin.Begin);
            // A photo picked before is let go for the new one.
            if (_imageStream != null) _imageStream.Dispose();
            _imageStream = e.ChosenPhoto;
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);

            State["accName"] = AccountName.Text;
        }

        private void AccountName_GotFocus(object sender, RoutedEventArgs e)
        {
            AccountName.SelectAll();
        }

        private void AccountName_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                CreateButton_Click(null, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Enables or disables the create button.
        /// </summary>
        private void AccountName_TextChanged(object sender, TextChangedEventArgs e)
        {
            (ApplicationBar.Buttons[0] as ApplicationBarIconButton).IsEnabled = !String.IsNullOrEmpty(AccountName.Text);
        }

        protected override void OnOrientationChanged(OrientationChangedEventArgs e)
        {
            base.OnOrientationChanged(e);

            // The flag test matches both landscape directions, since each includes the Landscape
            // bit.
            if ((e.Orientation & PageOrientation.Landscape) == PageOrientation.Landscape)
            {
                ContentPanel.Orientation = System.Windows.Controls.Orientation.Horizontal;
                AccountImage.Width = 260;
                AccountImage.Height = 260;
                AccountName.Margin = new Thickness(0);
                AccountName.Width = 300;
            }
            else
            {
                ContentPanel.Orientation = System.Windows.Controls.Orientation.Vertical;
                AccountImage.Width = 300;
                AccountImage.Height = 300;
                AccountName.Margin = new Thickness(88, 24, 88, 0);
                // NaN leaves the width automatic, so the name box stretches between its margins in
                // portrait.
                AccountName.Width = Double.NaN;
            }
        }

        protected override async void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            // Guarded so that returning from the chooser does not replace the task and its
            // Completed handler.
            if (_chooser == null)
                CreatePhotoChooser();

            ApplicationBar.GetButton(0).Text = AppResources.CreateWalletButton;
            // Restores the name typed before the page was left, or the default name on first
            // arrival.
            AccountName.Text = State.TryGetValue<String>("accName", AppResources.NewName);

            await TaskEx.Delay(300);
            AccountName.Focus();
        }
    }
}
