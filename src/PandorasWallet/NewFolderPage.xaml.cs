/*
 * Creates a folder inside an owner folder or, when a "base" path is given, replaces an existing
 * folder with a renamed or re-iconed one. Both folders are looked up by path in the current
 * account's store, and the name and icon are kept in page state so they survive a trip to the
 * icons page. Saving stays enabled only while no sibling has the same name, ignoring case.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using EvdaLor;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using PandorasWallet.Resources;
using PandorasWallet.Security;

namespace PandorasWallet
{
	public partial class NewFolderPage : PhoneApplicationPage
	{
        private SecureFolder _owner;
        private SecureFolder _baseFolder;
        /// <summary>
        /// Image path such as "images/folders/folder.png"; only its file name without extension
        /// reaches the new folder.
        /// </summary>
        private string _imageUrl;

		public NewFolderPage()
		{
			InitializeComponent();
		}

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);
            State["FolderName"] = FolderNameTextBox.Text;
            State["FolderImage"] = _imageUrl;
        }

        protected async override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            // Without a current account there is no store to look folders up in, so the page
            // leaves at once.
            if (PandorasWallet.Security.Accounts.Current == null)
            {
                NavigationService.GoBack();
                return;
            }

            _owner = Accounts.Current.Store.Root.GetByPath<SecureFolder>(NavigationContext.QueryString["owner"]);
            string basePath = NavigationContext.QueryString.TryGetValue("base", null);

            if (basePath != null)
            {
                PageTitle.Text = AppResources.EditFolderPage;
                _baseFolder = Accounts.Current.Store.Root.GetByPath<SecureFolder>(basePath);
                _imageUrl = State.TryGetValue("FolderImage", _baseFolder.ImageUrl.OriginalString);
                FolderNameTextBox.Text = State.TryGetValue("FolderName", _baseFolder.Name);
            }
            else
            {
                _imageUrl = State.TryGetValue("FolderImage", "images/folders/folder.png");
                FolderNameTextBox.Text = State.TryGetValue("FolderName", AppResources.NewName);
            }
            // Runs after the state is read, so an icon just picked on the icons page replaces the
            // restored one.
            SetIconIfAny();

            ApplicationBar.GetButton(0).Text = AppResources.SaveButton;
            await TaskEx.Delay(300);

            // Any exception from setting focus is swallowed.
            try
            {
                FolderNameTextBox.Focus();
            }
            catch (Exception) { }
        }

        private void SetIconIfAny()
        {
            DynamicIcon icon = IconsPage.GetSelectedIcon();

            if (icon == null)
                return;

            _imageUrl = icon.BaseFile;
        }

        #region UI Events

        private void CancelButton_Click(object sender, EventArgs e)
        {
            NavigationService.GoBack();
        }

        private void FolderNameTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            FolderNameTextBox.Text = AbstractSecureItem.StripInvalidChars(FolderNameTextBox.Text);

            ApplicationBarIconButton create = (ApplicationBarIconButton)ApplicationBar.Buttons[0];

            if (string.IsNullOrEmpty(FolderNameTextBox.Text))
                create.IsEnabled = false;
            else
            {
                string name = FolderNameTextBox.Text.ToLower();
                // Names are compared in lower case, so with a sibling "Bank" the entry "BANK"
                // finds it and disables saving.
                SecureFolder folderExists = _owner.Folders.Where(f => f.Name.ToLower() == name)
                    .SingleOrDefault();

                // check if same name as before
                if (_baseFolder != null)
                {
                    // Keeping the edited folder's own name is not a clash.
                    if (_baseFolder.Name.ToLower() == name)
                        folderExists = null;
                }

                // enable button only if no other folder has the same name
                create.IsEnabled = folderExists == null ||
                    folderExists.Name.ToLower() != name;
            }

            // The warning shows only when a non-empty name is rejected.
            bool showWarning = !create.IsEnabled && !string.IsNullOrEmpty(FolderNameTextBox.Text);
            Visibility warningVisibility = showWarning ? Visibility.Visible : Visibility.Collapsed;

            // Only Italian has its own warning label; every other language uses the English one.
            string lang = Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName;
            switch (lang)
            {
                case "it":
                    NameTakenItalian.Visibility = warningVisibility;
                    break;
                default:
                    NameTakenEnglish.Visibility = warningVisibility;
                    break;
            }
        }

        private void CreateButton_Click(object sender, EventArgs e)
        {
            SecureFolder folder = new SecureFolder(FolderNameTextBox.Text,
                Path.GetFileNameWithoutExtension(_imageUrl));
            if (_baseFolder != null)
            {
                // When editing, the old folder is detached and its content moved into the new one,
                // which then takes its place under the owner.
                _baseFolder.Detach();
                _baseFolder.MoveContentTo(folder);
            }
            _owner.Add(folder);
            // The store is written only here; cancelling just goes back.
            Accounts.Current.Store.Save();
            NavigationService.GoBack();
        }

        #endregion

        private void FolderNameTextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            FolderNameTextBox.SelectAll();
        }

        private void FolderImage_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // The chosen icon is read back through SetIconIfAny when this page is shown again.
            NavigationService.Navigate(new Uri("/IconsPage.xaml", UriKind.Relative));
        }
    }
}
