/*
 * Lets the user add a picture to a folder of the open wallet, or edit a picture already there.
 * OnNavigatedTo reads the query string. "owner" names the target folder, and "base" names a
 * picture to edit. "token" loads an image from the media library. With neither, the photo chooser
 * opens on the first arrival only. The photo's data is kept in _stream. The name box's handler
 * decides whether Save is enabled. Saving builds a new picture item, replaces a same-named item or
 * the edited one, saves the store and goes back. A small converter that lower-cases bound strings
 * sits alongside.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;
using System.Windows.Data;
using System.Globalization;
using Microsoft.Phone.Tasks;
using System.IO;
using System.Windows.Media.Imaging;
using PandorasWallet.Security;
using PandorasWallet.Resources;
using Microsoft.Xna.Framework.Media;
using Microsoft.Phone.Shell;
using EvdaLor;

namespace PandorasWallet
{
    public partial class NewPicturePage : PhoneApplicationPage
    {
        /// <summary>
        /// Folder the saved picture is added to, looked up from the "owner" path.
        /// </summary>
        SecureFolder _owner;
        /// <summary>
        /// Picture being edited; null when a new picture is being made.
        /// </summary>
        SecurePicture _baseItem;
        /// <summary>
        /// Photo data from the chooser or media library. It stays null while editing until a new
        /// photo is picked, and saving then copies the image from _baseItem instead.
        /// </summary>
        Stream _stream;
        PhotoChooserTask _chooser;

        public NewPicturePage()
        {
            InitializeComponent();
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);
            // With no open wallet (locked while away) there is no folder to save into, so leave at once.
            if (Accounts.Current == null)
            {
                NavigationService.GoBack();
                return;
            }
            _owner = Accounts.Current.Store.Root.GetByPath<SecureFolder>(NavigationContext.QueryString["owner"]);
            _chooser = new PhotoChooserTask();
            _chooser.Completed += new EventHandler<PhotoResult>(PhotoChooser_Completed);
            _chooser.ShowCamera = true;


            string basePath = NavigationContext.QueryString.TryGetValue<string>("base", null);
            if (basePath != null)
            {
                _baseItem = Accounts.Current.Store.Root.GetByPath<SecurePicture>(basePath);
                SetEditMode();
                // Fills the image and name from the edited item only if no image is shown yet, so
                // an image already shown, such as one just picked, is not overwritten on a later
                // visit.
                if (CurrentImage.Source == null)
                {
                    CurrentImage.Source = _baseItem.Picture;
                    PictureNameTextBox.Text = _baseItem.Name;
                }
            }
            else if (NavigationContext.QueryString.ContainsKey("token"))
            {
                // An image handed in by token cannot be swapped by tapping it.
                CurrentImage.MouseLeftButtonUp -= new MouseButtonEventHandler(CurrentImage_MouseLeftButtonUp);
                MediaLibrary ml = new MediaLibrary();
                var picture = ml.GetPictureFromToken(NavigationContext.QueryString["token"]);
                // Runs the name handler by hand to clean the name and recompute whether Save is
                // enabled.
                PictureNameTextBox_TextChanged(PictureNameTextBox, null);
                try
                {
                    
                    _stream = picture.GetImage();
                    BitmapImage image = new BitmapImage();
                    image.SetSource(_stream);
                    CurrentImage.Source = image;
                    FocusTextBox();
                }
                catch (Exception)
                {
                    MessageBox.Show(AppResources.PictureProcessErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
                    return;
                }
            }
            else
            {
                if (!State.ContainsKey("first"))
                    _chooser.Show();
            }

            State["first"] = true;
            ApplicationBar.GetButton(0).Text = AppResources.SaveButton;

            // Italian UI culture shows the Italian message; every other language gets the English
            // one.
            switch (System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName)
            {
                case "it":
                    ItalianMessage.Visibility = Visibility.Visible;
                    break;
                default:
                    EnglishMessage.Visibility = Visibility.Visible;
                    break;
            }
        }

        /// <summary>
        /// Returns at once and focuses the name box about 100 ms later.
        /// </summary>
        async void FocusTextBox()
        {
            await TaskEx.Delay(100);
            PictureNameTextBox.Focus();
        }

        private void SetEditMode()
        {
            PageTitle.Text = AppResources.EditPicturePage;
        }

        void PhotoChooser_Completed(object sender, PhotoResult e)
        {
            // A cancelled chooser leaves the current image and stream as they were.
            if (e.TaskResult != TaskResult.OK)
                return;
            try
            {
                // A photo picked before is let go for the new one.
                if (_stream != null) _stream.Dispose();
                _stream = e.ChosenPhoto;

                BitmapImage image = new BitmapImage();
                image.SetSource(e.ChosenPhoto);
                CurrentImage.Source = image;
                PictureNameTextBox_TextChanged(PictureNameTextBox, null);
                FocusTextBox();
            }
            catch (Exception)
            {
                MessageBox.Show(AppResources.PictureProcessErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
            }
        }

        async void ApplicationBarIconButton_Click(object sender, EventArgs e)
        {
            // Locks the name and shows the wait popup, then yields 100 ms so the popup can appear
            // before the work below runs on the UI thread.
            PictureNameTextBox.IsReadOnly = true;
            WaitPopup.IsOpen = true;
            await TaskEx.Delay(100);
            string oldPath = null;
            try
            {
                var picture = new SecurePicture(PictureNameTextBox.Text);
                // Finds a same-named picture in the folder, ignoring case under the current
                // culture. When editing with an unchanged name, nothing is matched: editing
                // "Beach" and saving as "beach" gives no prompt, while renaming it to "Sunset"
                // beside an existing "sunset" does. More than one match throws and ends in the
                // error message below.
                var existing = (from item in _owner.Items.OfType<SecurePicture>() where 
                                    String.Compare(item.Name, picture.Name, StringComparison.CurrentCultureIgnoreCase) == 0
                                    &&  (_baseItem == null || String.Compare(_baseItem.Name, picture.Name, StringComparison.CurrentCultureIgnoreCase) != 0) select item).SingleOrDefault();
                if (existing != null)
                {
                    // Cancel returns without saving; the finally block still unlocks the UI.
                    if (MessageBox.Show(AppResources.OverwriteItemPromptMessage, AppResources.OverwritePromptTitle, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                        existing.Remove();
                    else return;
                }

                if (_stream != null)
                {
                    // The stream was already read to show the image, so it is rewound before being
                    // stored.
                    _stream.Seek(0, SeekOrigin.Begin);
                    picture.SetPictureStream(_stream);
                }
                else
                    _baseItem.CopyPictureTo(picture);

                // Runs after the copy above, so the edited item's image is read before that item
                // is removed.
                if (_baseItem != null)
                {
                    oldPath = _baseItem.RootPath;
                    _baseItem.Remove();
                }
                _owner.Add(picture);
                // A mapping from the old path to the new one is added only when the two differ by
                // more than letter case.
                if (!string.IsNullOrEmpty(oldPath) &&
                    oldPath.ToLower() != picture.RootPath.ToLower())
                    Accounts.Current.Store.Root.AddPathMapping(oldPath, picture.RootPath);
            }
            catch (Exception)
            {
                MessageBox.Show(AppResources.PictureProcessErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
                return;
            }
            finally
            {
                PictureNameTextBox.IsReadOnly = false;
                WaitPopup.IsOpen = false;
            }

            // Reached only when the steps above succeed, since the catch returns first.
            Accounts.Current.Store.Save();
            // The picture holds its own copy of the photo now.
            if (_stream != null) _stream.Dispose();
            // Sets the app-wide "ignoretoken" flag only when this page was opened with a token.
            if (this.NavigationContext.QueryString.ContainsKey("token"))
                PhoneApplicationService.Current.State["ignoretoken"] = true;
            this.NavigationService.GoBack();
        }

        /// <summary>
        /// Tapping the image opens the chooser again; a failure to show it is reported to the user.
        /// </summary>
        private void CurrentImage_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            try
            {
                _chooser.Show();
            }
            catch (Exception)
            {
                MessageBox.Show(AppResources.PictureHubErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
            }
        }

        private void PictureNameTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Save is enabled only when an image is shown and the name, once invalid characters
            // are removed, is not empty.
            PictureNameTextBox.Text = AbstractSecureItem.StripInvalidChars(PictureNameTextBox.Text);
            (ApplicationBar.Buttons[0] as ApplicationBarIconButton).IsEnabled = CurrentImage.Source != null &&  
                !string.IsNullOrEmpty(PictureNameTextBox.Text);
        }

        private void PictureNameTextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                // Selecting all lets typing replace the whole name; any exception here is ignored.
                PictureNameTextBox.SelectAll();
            }
            catch (Exception)
            {
            }
        }
    }

    /// <summary>
    /// One-way converter that lower-cases a bound string; converting back is not supported.
    /// </summary>
    public class StringToLowerConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string str = (string)value;
            return str.ToLower();
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
