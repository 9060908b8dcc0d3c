/*
 * Lets the user view and edit the current account's settings, name, picture and password. On
 * arrival the page returns to the previous page if there is no live account; otherwise it fills
 * the three pickers, restores the pivot, binds to the account and copies saved settings into the
 * controls. The picker and switch handlers then write each change straight back into the account's
 * settings, mapping picker indexes to values. A password change is detected by storing the old
 * password in app-wide state before leaving and comparing it when the page is shown again.
 */
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using Microsoft.Phone.Tasks;
using Microsoft.Xna.Framework.Media;
using PandorasWallet.Resources;
using PandorasWallet.Security;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;

namespace PandorasWallet
{
	public partial class SettingsPage : PhoneApplicationPage
	{
		public SettingsPage ()
		{
			InitializeComponent ();
		}

		/// <summary>
		/// Created anew on every arrival at the page and shown when the account image is tapped.
		/// </summary>
		PhotoChooserTask _chooser;

		/// <summary>
		/// Photos are cropped to 300 by 300 and the camera option is hidden; results arrive in
		/// PhotoChooser_Completed.
		/// </summary>
		void CreatePhotoChooser ()
		{
			_chooser = new PhotoChooserTask ();
			_chooser.ShowCamera = false;
			_chooser.PixelHeight = 300;
			_chooser.PixelWidth = 300;
			_chooser.Completed += new EventHandler <PhotoResult> (PhotoChooser_Completed);
		}

		/// <summary>
		/// Maps idle picker indexes to minutes, so its order must match the idle item list in
		/// SetUpListPickers; index 2 gives 5 minutes.
		/// </summary>
		int [] _idleMinutes = new int [] { 1, 3, 5, 10 };

		protected override void OnNavigatedTo (System.Windows.Navigation.NavigationEventArgs e)
		{
			base.OnNavigatedTo (e);

			// Leaves before anything below reads Accounts.Current.
			if (Accounts.Current == null)
			{
				NavigationService.GoBack ();
				return;
			}
			if (Accounts.Current.IsDisposed)
			{
				NavigationService.GoBack ();
				return;
			}
			SetUpListPickers ();
			// Uses the pivot index saved in OnNavigatedFrom, falling back to 0.
			RootPivot.SelectedItem = RootPivot.Items [State.TryGetValue ("CurrentPivot", 0)];
			DataContext = Accounts.Current;
			LoadSettings ();

			// Set by ChangePasswordButton_Click; it is removed whatever the outcome, so the
			// message shows at most once per change.
			var oldPassword = PhoneApplicationService.Current.State.TryGetValue <string> ("OldPassword", null);
			if (oldPassword != null && oldPassword != Accounts.Current.Store.Password)
			{
				MessageBox.Show (AppResources.PasswordChangedMessage, AppResources.PasswordChangedTitle, MessageBoxButton.OK);
			}
			PhoneApplicationService.Current.State.Remove ("OldPassword");

			CreatePhotoChooser ();

			// Italian shows the Italian help texts; every other language shows the English ones.
			switch (Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName)
			{
				case "it":
					ItalianMessage1.Visibility = Visibility.Visible;
					ItalianMessage2.Visibility = Visibility.Visible;
					ItalianMessage3.Visibility = Visibility.Visible;
					ItalianMessage4.Visibility = Visibility.Visible;
					ItalianMessage5.Visibility = Visibility.Visible;
					break;
				default:
					EnglishMessage1.Visibility = Visibility.Visible;
					EnglishMessage2.Visibility = Visibility.Visible;
					EnglishMessage3.Visibility = Visibility.Visible;
					EnglishMessage4.Visibility = Visibility.Visible;
					EnglishMessage5.Visibility = Visibility.Visible;
					break;
			}
		}

		/// <summary>
		/// Handlers are detached while the item lists are replaced, so that any selection change
		/// this causes does not write back to the saved settings.
		/// </summary>
		void SetUpListPickers ()
		{
			TriesListPicker.SelectionChanged -= TriesListPicker_SelectionChanged;
			SecurityActionsList.SelectionChanged -= SecurityActionsList_SelectionChanged;
			IdleListPicker.SelectionChanged -= IdleListPicker_SelectionChanged;

			TriesListPicker.ItemsSource = new List <string> { AppResources.ThreeTries, AppResources.FourTries, AppResources.FiveTries, AppResources.SixTries };
			SecurityActionsList.ItemsSource = new List <string> { AppResources.SecurityActionNothing, AppResources.SecurityActionDeleteWallet };
			IdleListPicker.ItemsSource = new List <string> { AppResources.OneMinute, AppResources.ThreeMinutes, AppResources.FiveMinutes, AppResources.TenMinutes };

			TriesListPicker.SelectionChanged += TriesListPicker_SelectionChanged;
			SecurityActionsList.SelectionChanged += SecurityActionsList_SelectionChanged;
			IdleListPicker.SelectionChanged += IdleListPicker_SelectionChanged;
		}

		protected override void OnNavigatedFrom (System.Windows.Navigation.NavigationEventArgs e)
		{
			base.OnNavigatedFrom (e);
			State ["CurrentPivot"] = RootPivot.Items.IndexOf (RootPivot.SelectedItem);
		}

		/// <summary>
		/// Each SelectedIndex assignment runs its handler, which writes the same value back; for
		/// example, 5 tries becomes index 2.
		/// </summary>
		void LoadSettings ()
		{
			try
			{
				TriesListPicker.SelectedIndex = Accounts.Current.Settings.MaximumTriesPerLogin - 3;
				// A value not in _idleMinutes gives index -1.
				IdleListPicker.SelectedIndex = Array.IndexOf (_idleMinutes, Accounts.Current.Settings.IdleMinutes);
				SecurityIdleSwitch.IsChecked = Accounts.Current.Settings.AutoClose;
				// Any other action value leaves that picker unchanged.
				switch (Accounts.Current.Settings.SecurityAction)
				{
					case Settings.SecurityActionType.CloseApplication:
						SecurityActionsList.SelectedIndex = 0;
						break;
					case Settings.SecurityActionType.DeleteEverything:
						SecurityActionsList.SelectedIndex = 1;
						break;
				}
			}
			catch (Exception)
			{
				// Any picker still unset falls back to its first item, and its handler then saves
				// 3 tries, 1 minute or CloseApplication.
				if (TriesListPicker.SelectedIndex == -1)
				{
					TriesListPicker.SelectedIndex = 0;
				}
				if (IdleListPicker.SelectedIndex == -1)
				{
					IdleListPicker.SelectedIndex = 0;
				}
				if (SecurityActionsList.SelectedIndex == -1)
				{
					SecurityActionsList.SelectedIndex = 0;
				}
			}
		}

		private void DeleteAccountButton_Click (object sender, RoutedEventArgs e)
		{
			// Deletion itself happens on DeletePage, reached only after OK.
			var result = MessageBox.Show (
				AppResources.WalletDeletionPromptMessage,
				AppResources.AreYouSure,
				MessageBoxButton.OKCancel);
			if (result == MessageBoxResult.OK)
			{
				NavigationService.Navigate (new Uri ("/SupportPages/DeletePage.xaml", UriKind.Relative));
			}
		}

		private void AccountImage_MouseLeftButtonUp (object sender, MouseButtonEventArgs e)
		{
			_chooser.Show ();
		}

		void PhotoChooser_Completed (object sender, PhotoResult e)
		{
			// Cancelled, or failed with no photo.
			if (e.TaskResult != TaskResult.OK)
			{
				return;
			}

			// The bitmap is decoded first for the preview; the stream is then rewound so
			// ChangeImage reads the photo from its start.
			BitmapImage image = new BitmapImage ();
			image.SetSource (e.ChosenPhoto);
			e.ChosenPhoto.Seek (0, SeekOrigin.Begin);

			try
			{
				Accounts.Current.ChangeImage (e.ChosenPhoto);
			}
			catch
			{
				// On failure the old image stays on screen, since the preview is assigned only
				// after a successful save.
				MessageBox.Show (
					AppResources.PictureHubErrorMessage,
					AppResources.WeAreSorry,
					MessageBoxButton.OK);
				return;
			}

			AccountImage.Source = image;
		}

		private async void AccountName_LostFocus (object sender, RoutedEventArgs e)
		{
			// An unchanged name does nothing, and a change in letter case only restores the stored
			// spelling without renaming.
			if (AccountName.Text == Accounts.Current.Name)
			{
				return;
			}
			else if (AccountName.Text.ToLower () == Accounts.Current.Name.ToLower ())
			{
				AccountName.Text = Accounts.Current.Name;
			}
			else
			{
				try
				{
					WaitBar.IsIndeterminate = true;
					WaitPopup.IsOpen = true;
					// The text is read on the UI thread before the rename runs on a background
					// thread.
					var name = AccountName.Text;
					await TaskEx.Run (
						() =>
						{
							Accounts.Current.Rename (name);
						});
				}
				catch
				{
					// Any rename failure is reported as a taken name and the box reverts.
					MessageBox.Show (
						AppResources.WalletTakenMessage,
						AppResources.WalletTakenTitle,
						MessageBoxButton.OK);
					AccountName.Text = Accounts.Current.Name;
				}
				finally
				{
					WaitBar.IsIndeterminate = false;
					WaitPopup.IsOpen = false;
				}
			}
		}

		private void SecurityActionsList_SelectionChanged (object sender, SelectionChangedEventArgs e)
		{
			switch (SecurityActionsList.SelectedIndex)
			{
				// Index 0 saves CloseApplication and index 1 saves DeleteEverything; other indexes
				// change nothing.
				case 0:
					Accounts.Current.Settings.SecurityAction = Settings.SecurityActionType.CloseApplication;
					break;
				case 1:
					Accounts.Current.Settings.SecurityAction = Settings.SecurityActionType.DeleteEverything;
					break;
			}
		}

		private void TriesListPicker_SelectionChanged (object sender, SelectionChangedEventArgs e)
		{
			// Index 0 means 3 tries and index 3 means 6.
			Accounts.Current.Settings.MaximumTriesPerLogin = TriesListPicker.SelectedIndex + 3;
		}

		private void ChangePasswordButton_Click (object sender, RoutedEventArgs e)
		{
			// Saved before leaving so OnNavigatedTo can compare it on return.
			PhoneApplicationService.Current.State ["OldPassword"] = Accounts.Current.Store.Password;
			NavigationService.Navigate (new Uri ("/NewPasswordPage.xaml", UriKind.Relative));
		}

		private void IdleListPicker_SelectionChanged (object sender, SelectionChangedEventArgs e)
		{
			// The selected index picks from _idleMinutes, so index 3 saves 10.
			Accounts.Current.Settings.IdleMinutes = _idleMinutes [IdleListPicker.SelectedIndex];
		}

		private void SecurityIdleSwitch_Checked (object sender, RoutedEventArgs e)
		{
			// A null state is saved as false.
			Accounts.Current.Settings.AutoClose = SecurityIdleSwitch.IsChecked.GetValueOrDefault ();
		}

		private void SkyDriveSwitch_Checked (object sender, RoutedEventArgs e)
		{
			// The switch is turned back off and the not-available message is shown.
			SkyDriveSwitch.IsChecked = false;
			MessageBox.Show (AppResources.FeatureNotAvailableMessage, AppResources.FeatureNotAvailableTitle, MessageBoxButton.OK);
		}
	}
}
