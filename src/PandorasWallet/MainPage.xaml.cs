/*
 * Runs the wallet's main page. On arrival it checks the account session and redirects to password
 * creation or login as needed, then restores the saved pivot and folder. StoreList shows the
 * current folder, and moving between folders plays a two-half storyboard flip: the first half's
 * Completed handler rebinds the list, then the ending half plays. _currentFolder and the
 * _animatingFwd/_animatingBwd flags are shared by these handlers. Back presses made during a
 * backward flip are queued in _backStoryboards and replayed one level at a time. Favourites and
 * search results are computed on a background task and bound when the await resumes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;
using PandorasWallet.Resources;
using PandorasWallet.Security;
using Microsoft.Phone.Shell;
using EvdaLor;
using EvdaLor.Phone.Controls;
using Microsoft.Phone.Tasks;
using System.Threading;

namespace PandorasWallet
{
    public partial class MainPage : PhoneApplicationPage
    {
        // Constructor
        public MainPage()
        {
            InitializeComponent();

            // Each entry is one queued step up the folder tree, pushed by a back press made while
            // a backward flip was already running.
            _backStoryboards = new Stack<Storyboard>();
        }

        private void SettingsButton_Click(object sender, System.EventArgs e)
        {
            NavigationService.Navigate(new Uri("/SettingsPage.xaml", UriKind.Relative));
        }
        #region "Animation"
        /// <summary>
        /// Each flag is set when its flip begins and cleared in the matching ending handler. While
        /// either is set, list selections are ignored and back presses are queued instead of
        /// starting a new flip.
        /// </summary>
        private bool _animatingBwd = false;
        private bool _animatingFwd = false;
        /// <summary>
        /// Runs after the first half of a forward flip. StoreList_SelectionChanged has already put
        /// the chosen folder in _currentFolder, so NavigateTo here rebinds the list to it. The
        /// handler detaches itself before stopping because the storyboard is a shared resource that
        /// is started again on later flips.
        /// </summary>
        private void sbFwdFlipIn_Completed(object sender, System.EventArgs e)
        {
            Storyboard sb = (Storyboard)sender;
            sb.Completed -= sbFwdFlipIn_Completed;
            sb.Stop();

            NavigateTo(_currentFolder);
            UpdateNavigationMap();

            sb = (Storyboard)Resources["ForwardEndingFlip"];
            sb.Completed += sbFwdFlipEnd_Completed;
            sb.Begin();
        }
        private void sbFwdFlipEnd_Completed(object sender, System.EventArgs e)
        {
            Storyboard sb = (Storyboard)sender;
            sb.Completed -= sbFwdFlipEnd_Completed;
            sb.Stop();
            _animatingFwd = false;
        }
        #endregion

        /// <summary>
        /// Back handling only acts on the first pivot item, the folder list. An open templates
        /// picker makes this return without touching e.Cancel.
        /// </summary>
        protected override void OnBackKeyPress(CancelEventArgs e)
        {
            base.OnBackKeyPress(e);

            if (_templatesBox != null && _templatesBox.IsOpen)
                return;

            if (RootPivot.SelectedItem == RootPivot.Items[0])
            {
                // The assignments inside the conditions set e.Cancel. A running backward flip
                // cancels the page navigation and queues one more step. Otherwise navigation is
                // cancelled only below root, and a flip starts. At root Cancel stays false, so the
                // page itself goes back. Example: three quick presses three levels deep start one
                // flip and push two entries; each flip end pops one and goes up again.
                if (e.Cancel = _animatingBwd)
                    _backStoryboards.Push((Storyboard)Resources["BackwardInitialFlip"]);
                else if (e.Cancel = !_currentFolder.IsRoot)
                    BeginBackwardFlip(sbBwdFlipIn_Completed);
            }
        }

        #region "More backward animation"
        private Stack<Storyboard> _backStoryboards;
        /// <summary>
        /// The initial storyboard is shared by back presses and breadcrumb jumps. The callback
        /// decides what happens at the midpoint, and it must detach itself.
        /// </summary>
        private void BeginBackwardFlip(EventHandler completedCallback)
        {
            var sb = Resources["BackwardInitialFlip"] as Storyboard;
            sb.Completed += completedCallback;
            _animatingBwd = true;
            sb.Begin();
        }

        /// <summary>
        /// At the midpoint, moves the list to the owner of the current folder, then plays the
        /// ending half.
        /// </summary>
        private void sbBwdFlipIn_Completed(object sender, System.EventArgs e)
        {
            var sb = (Storyboard)sender;
            sb.Completed -= sbBwdFlipIn_Completed;
            sb.Stop();

            NavigateTo(_currentFolder.Owner);
            UpdateNavigationMap();

            sb = (Storyboard)Resources["BackwardEndingFlip"];
            sb.Completed += sbBwdFlipEnd_Completed;
            sb.Begin();
        }

        /// <summary>
        /// Also ends breadcrumb jumps. If flips are queued and root is not yet reached, the next
        /// one is popped and the in/end cycle runs again. Reaching root drops the remaining
        /// entries, because there is nothing above it.
        /// </summary>
        private void sbBwdFlipEnd_Completed(object sender, System.EventArgs e)
        {
            var sb = (Storyboard)sender;
            sb.Completed -= sbBwdFlipEnd_Completed;
            sb.Stop();

            if (_backStoryboards.Count > 0)
            {
                if (_currentFolder.IsRoot)
                {
                    _backStoryboards.Clear();
                    _animatingBwd = false;
                }
                else
                {
                    sb = _backStoryboards.Pop();
                    sb.Completed += sbBwdFlipIn_Completed;
                    sb.Begin();
                }
            }
            else
            {
                _animatingBwd = false;
            }
        }
        #endregion

        // Handles click on app bar item
        private void NewFolderButton_Click(object sender, System.EventArgs e)
        {
            // The new folder page receives the current folder's path as its owner.
            NavigationService.Navigate(new Uri("/NewFolderPage.xaml?owner=" + _currentFolder.RootPath, UriKind.Relative));
        }

        // Handles click
        private void DeleteFolderButton_Click(object sender, System.EventArgs e)
        {
            if (MessageBox.Show(string.Format(AppResources.DeleteFolderMessage, _currentFolder.Name), AppResources.AreYouSure, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
                return;

            // Reuses the back-press path to animate up to the owner. The removal and save below
            // run right after the flip starts, not after it finishes.
            OnBackKeyPress(new CancelEventArgs());
            _currentFolder.Remove();
            Accounts.Current.Store.Save();
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);

            // Saves state only with a live, authenticated session and a known folder. The saved
            // pivot index and folder path are what OnNavigatedTo reads back.
            if (Accounts.Current == null || Accounts.Current.IsDisposed || !Accounts.Current.IsAuthenticated || _currentFolder == null)
                return;

            State["CurrentPivot"] = RootPivot.Items.IndexOf(RootPivot.SelectedItem);
            State["CurrentFolder"] = _currentFolder.RootPath;
        }

        /// <summary>
        /// The order of these checks matters. A failed result from NewPasswordPage or LoginPage,
        /// both reached through the redirects further down, sends the user back before those
        /// redirects can open the same page again.
        /// </summary>
        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            if (Accounts.Current == null)
            {
                MessageBox.Show(AppResources.SessionExpiredMessage, AppResources.SessionExpiredTitle, MessageBoxButton.OK);
                NavigationService.GoBack();
                return;
            }

            if (Accounts.Current.IsDisposed)
            {
                NavigationService.GoBack();
                return;
            }

            if (NewPasswordPage.HasResult && NewPasswordPage.GetResult() == NewPasswordPage.FailureResult)
            {
                NavigationService.GoBack();
                return;
            }

            if (LoginPage.HasResult && LoginPage.GetResult() == LoginPage.FailureResult)
            {
                NavigationService.GoBack();
                return;
            }

            if (!Accounts.Current.Store.IsCreated)
            {
                NavigationService.Navigate(new Uri("/NewPasswordPage.xaml", UriKind.Relative));
                return;
            }

            if (!Accounts.Current.IsAuthenticated)
            {
                NavigationService.Navigate(new Uri("/LoginPage.xaml", UriKind.Relative));
                return;
            }

            // A "token" query parameter, unless the app-wide "ignoretoken" state flag is set, goes
            // straight to NewPicturePage with the root folder as owner and passes the token on.
            if (NavigationContext.QueryString.ContainsKey("token")
                && !PhoneApplicationService.Current.State.TryGetValue("ignoretoken", false))
            {
                NavigationService.Navigate(new Uri("/NewPicturePage.xaml?owner=" + Accounts.Current.Store.Root.RootPath + "&token=" + NavigationContext.QueryString["token"], UriKind.Relative));
            }
            else
            {
                // Refreshes favourites when that pivot is the selected one on arrival.
                if (RootPivot.SelectedItem == FavouritesPivot)
                    PopulateFavourites();

                // -1 means no saved pivot. In that case pivot 1 opens when the root has
                // favourites, otherwise pivot 0. With no saved folder, the path "\\" is looked up.
                int pivotIndex = State.TryGetValue("CurrentPivot", -1);
                if (pivotIndex != -1)
                    RootPivot.SelectedItem = RootPivot.Items[pivotIndex];
                else
                    RootPivot.SelectedItem = RootPivot.Items[Accounts.Current.Store.Root.HasFavourites ? 1 : 0];

                Accounts.Current.Store.Root.ClearMappings();
                NavigateTo(State.TryGetValue("CurrentFolder", "\\"));
            }

            // Button and menu captions are set from resources by index on each visit: two buttons
            // and three menu items.
            ApplicationBar.GetButton(0).Text = AppResources.AddItemButton;
            ApplicationBar.GetButton(1).Text = AppResources.SearchPage;

            ApplicationBar.GetMenuButton(0).Text = AppResources.AddFolderButton;
            ApplicationBar.GetMenuButton(1).Text = AppResources.TemplatesPage;
            ApplicationBar.GetMenuButton(2).Text = AppResources.SettingsButton;

            if (!SystemTray.IsVisible)
                SystemTray.IsVisible = true;
        }

        /// <summary>
        /// Binds the folder's contents and hides the list when it is empty. The matching pair of
        /// empty messages is shown: Italian when the UI language is "it", English for any other
        /// language. It then records the folder as current and refreshes the breadcrumb.
        /// </summary>
        private void NavigateTo(SecureFolder folder)
        {
            StoreList.ItemsSource = folder.FoldersAndItems;
            StoreList.Visibility = StoreList.Items.Count == 0 ? Visibility.Collapsed : Visibility.Visible;

            switch (System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName)
            {
                case "it":
                    NoItemsMessage1Italian.Visibility = StoreList.Visibility == Visibility.Visible ? Visibility.Collapsed : Visibility.Visible;
                    NoItemsMessage2Italian.Visibility = NoItemsMessage1Italian.Visibility;
                    break;
                default:
                    NoItemsMessage1English.Visibility = StoreList.Visibility == Visibility.Visible ? Visibility.Collapsed : Visibility.Visible;
                    NoItemsMessage2English.Visibility = NoItemsMessage1English.Visibility;
                    break;
            }

            _currentFolder = folder;
            UpdateNavigationMap();
        }

        /// <summary>
        /// The clicked element's DataContext is the item. Rebinding to the same folder after
        /// removing and saving refreshes the list.
        /// </summary>
        private void ItemDelete_Click(object sender, System.EventArgs e)
        {
            if (MessageBox.Show(AppResources.DeleteItemMessage, AppResources.AreYouSure, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
                return;
            var secureItem = ((FrameworkElement)sender).DataContext as AbstractSecureItem;
            secureItem.Remove();
            Accounts.Current.Store.Save();
            NavigateTo(_currentFolder);
        }
        /// <summary>
        /// Picks the editor by runtime type: SecureItem, then SecurePicture, and anything else is
        /// cast to SecureFolder. "base" carries the path of the entity being edited.
        /// </summary>
        private void ItemEdit_Click(object sender, System.EventArgs e)
        {
            var secureItem = ((FrameworkElement)sender).DataContext;
            SecureItem item = secureItem as SecureItem;
            if (item != null)
            {
                NavigationService.Navigate(new Uri("/NewItemPage.xaml?owner=" + item.Owner.RootPath + "&base=" + item.RootPath, UriKind.Relative));
            }
            else
            {
                SecurePicture picture = secureItem as SecurePicture;
                if (picture != null)
                {
                    NavigationService.Navigate(new Uri("/NewPicturePage.xaml?owner=" + picture.Owner.RootPath + "&base=" + picture.RootPath, UriKind.Relative));
                }
                else
                {
                    SecureFolder folder = secureItem as SecureFolder;
                    NavigationService.Navigate(new Uri("/NewFolderPage.xaml?owner=" + folder.Owner.RootPath + "&base=" + folder.RootPath, UriKind.Relative));
                }
            }
        }

        /// <summary>
        /// Moves the item into the parent of the current folder. Detach, add and save run on a
        /// background task while the wait popup is shown. The current folder is then rebound, so
        /// the item disappears from it.
        /// </summary>
        private async void ItemMoveUp_Click(object sender, System.EventArgs e)
        {
            var selected = (AbstractSecureItem)((FrameworkElement)sender).DataContext;
            WaitBar.IsIndeterminate = true;
            WaitPopup.IsOpen = true;
            await TaskEx.Run(() =>
            {
                selected.Detach();
                _currentFolder.Owner.Add(selected);
                Accounts.Current.Store.Save();
            });
            WaitBar.IsIndeterminate = false;
            WaitPopup.IsOpen = false;
            NavigateTo(_currentFolder);
        }

        private void ItemMoveDown_Click(object sender, System.EventArgs e)
        {
            var item = (AbstractSecureItem)((FrameworkElement)sender).DataContext;
            // The mover page gets the owner path, the item path and the item's full type name.
            NavigationService.Navigate(new Uri("/ItemsMoverPage.xaml?owner=" + _currentFolder.RootPath + "&item=" + item.RootPath + "&type=" + item.GetType().FullName, UriKind.Relative));
        }

        private void NavigateTo(string path)
        {
            NavigateTo(Accounts.Current.Store.Root.GetByPath<SecureFolder>(path));
        }

        /// <summary>
        /// A new dialog is built for every use, and its Closed handler removes itself.
        /// </summary>
        private void SetUpTemplatesBox()
        {
            _templatesBox = new PickerBoxDialog();
            _templatesBox.ItemSource = Accounts.Current.Templates.Templates;
            _templatesBox.Closed += templatesBox_Closed;
            _templatesBox.Title = AppResources.Templates;
        }

        private void templatesBox_Closed(object sender, System.EventArgs e)
        {
            _templatesBox.Closed -= templatesBox_Closed;

            // The second-to-last template entry counts as the picture choice. Any other selection
            // is a TemplateDescriptor whose Name is passed to NewItemPage. Closing with nothing
            // selected does nothing.
            if(_templatesBox.SelectedItem != null && _templatesBox.SelectedItem == Accounts.Current.Templates.ElementAt(Accounts.Current.Templates.Count() - 2))
            { 
                //New picture address
                NavigationService.Navigate(new Uri("/NewPicturePage.xaml?owner=" + _currentFolder.RootPath, UriKind.Relative));
                ApplicationBar.IsVisible = true;
                SystemTray.IsVisible = true;
            }
            else
                if(_templatesBox.SelectedItem != null)
                {
                    NavigationService.Navigate(new Uri("/NewItemPage.xaml?owner=" + _currentFolder.RootPath + "&template=" + ((PandorasWallet.Security.Template.TemplateDescriptor)_templatesBox.SelectedItem).Name, UriKind.Relative));
                    ApplicationBar.IsVisible = true;
                    SystemTray.IsVisible = true;
                }
        }

        /// <summary>
        /// Updates the breadcrumb. UpdateLayout makes ScrollableWidth reflect the new path, so the
        /// scroll lands at the right end, where the deepest segment is.
        /// </summary>
        private void UpdateNavigationMap()
        {
            FolderMap.SetPath(_currentFolder.RootPath);
            FoldersMapScroller.UpdateLayout();
            FoldersMapScroller.ScrollToHorizontalOffset(FoldersMapScroller.ScrollableWidth);
        }

        SecureFolder _currentFolder;

        PickerBoxDialog _templatesBox;
        MarketplaceDetailTask _market;

        private void NewItemsButton_Click(object sender, EventArgs e)
        {
            // In trial mode the limit is reached once the root holds three or more items in total.
            // For example, with 3 items the marketplace offer appears instead, and with 2 a new
            // item is still allowed.
            if(App.IsTrial && Accounts.Current.Store.Root.AllItems.Count() >= 3)
            {
                if(MessageBox.Show(AppResources.TrialItemsMessage, AppResources.TrialTitle, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                {
                    _market = new MarketplaceDetailTask();
                    _market.Show();
                }
            }
            else
            {
                // With a single template the picker is skipped. Otherwise SelectedIndex -1 clears
                // any earlier selection before the picker is shown.
                if(Accounts.Current.Templates.Count() == 1)
                {
                    NavigationService.Navigate(new Uri("/NewItemPage.xaml?owner=" + _currentFolder.RootPath + "&template=" + Accounts.Current.Templates.Single().Name, UriKind.Relative));
                }
                else
                {
                    SetUpTemplatesBox();
                    _templatesBox.SelectedIndex = -1;
                    _templatesBox.Show();
                }
            }            
        }

        private void SearchButton_Click(object sender, EventArgs e)
        {
            RootPivot.SelectedItem = SearchPivot;
            SearchTextBox.Focus();
        }

        /// <summary>
        /// A breadcrumb tap stores the target path and plays the backward flip. The target is
        /// applied at the midpoint.
        /// </summary>
        private void FolderMap_FragmentNavigating(object sender, FolderNavigator.FragmentNavigatingEventArgs e)
        {
            _currentFragment = e.FragmentPath;
            BeginBackwardFlip(FragmentNavigationBackwardFlip_Completed);
        }

        private string _currentFragment;
        /// <summary>
        /// Navigates to the stored path, then plays the shared ending half. sbBwdFlipEnd_Completed
        /// clears _animatingBwd or runs queued back presses.
        /// </summary>
        private void FragmentNavigationBackwardFlip_Completed(object sender, System.EventArgs e)
        {
            var sb = (Storyboard)sender;
            sb.Completed -= FragmentNavigationBackwardFlip_Completed;
            sb.Stop();

            NavigateTo(_currentFragment);
            _currentFragment = null;

            sb = Resources["BackwardEndingFlip"] as Storyboard;
            sb.Completed += sbBwdFlipEnd_Completed;
            sb.Begin();
        }

        /// <summary>
        /// The search grid shows only on the search pivot, where the title is cleared. On other
        /// pivots an empty title is set back to the fixed text.
        /// </summary>
        private void RootPivot_LoadingPivotItem(object sender, PivotItemEventArgs e)
        {
            SearchGrid.Visibility = e.Item != SearchPivot ? Visibility.Collapsed : Visibility.Visible;
            if(SearchGrid.Visibility == Visibility.Visible)
            {
                SearchTextBox.Focus();
                this.RootPivot.Title = null;
            }
            else
            {
                if (string.IsNullOrEmpty((string)this.RootPivot.Title))
                    this.RootPivot.Title = "PANDORA'S WALLET";
            }
            if (e.Item == FavouritesPivot)
                PopulateFavourites();
        }

        /// <summary>
        /// GetFavourites runs on a background task. After the await, the list and the
        /// language-specific empty message are updated the same way as in NavigateTo.
        /// </summary>
        private async void PopulateFavourites()
        {
            IEnumerable<SecureDataItem> items = await TaskEx.Run(() => Accounts.Current.Store.Root.GetFavourites());
            FavouritesList.ItemsSource = items;
            FavouritesList.Visibility = FavouritesList.Items.Count == 0 ? Visibility.Collapsed : Visibility.Visible;

            switch (System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName)
            {
                case "it":
                    NoFavouritesItalian.Visibility = FavouritesList.Visibility == Visibility.Visible ? Visibility.Collapsed : Visibility.Visible;
                    break;
                default:
                    NoFavouritesEnglish.Visibility = FavouritesList.Visibility == Visibility.Visible ? Visibility.Collapsed : Visibility.Visible;
                    break;
            }
        }

        private void SearchTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Tag stays null while the placeholder is shown. LostFocus clears Tag before writing
            // the placeholder, and GotFocus clears the placeholder before setting Tag, so neither
            // change starts a search.
            if (SearchTextBox.Tag == null) // Tag is used to indicate whether the user has typed text or not
                return;

            Search(SearchTextBox.Text);
        }

        /// <summary>
        /// Empty text clears the results without searching. Otherwise the store search runs on a
        /// background task while the progress bar is indeterminate.
        /// </summary>
        private async void Search(string text)
        {
            SearchProgressBar.IsIndeterminate = true;
            if (string.IsNullOrEmpty(text))
            {
                SearchList.ItemsSource = null;
            }
            else
            {
                var items = await TaskEx.Run(() => Accounts.Current.Store.Root.Search(text, 20));
                SearchList.ItemsSource = items;
            }
            SearchProgressBar.IsIndeterminate = false;
        }

        private void SearchTextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            SearchTextBox.Foreground = (System.Windows.Media.Brush)Application.Current.Resources["PhoneTextBoxForegroundBrush"];
            if(SearchTextBox.Tag == null)
            {
                // Only the placeholder text is cleared on focus, so text the user typed is kept
                // and then selected.
                if (SearchTextBox.Text == "quick search...")
                    SearchTextBox.Text = string.Empty;
                SearchTextBox.Tag = new object();
            }
            SearchTextBox.SelectAll();
        }

        private void SearchTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if(string.IsNullOrEmpty(SearchTextBox.Text))
            {
                SearchTextBox.Foreground = (System.Windows.Media.Brush)Application.Current.Resources["PhoneTextBoxReadOnlyBrush"];
                SearchTextBox.Tag = null;
                SearchTextBox.Text = "quick search...";
            }
        }

        private void TemplatesMenuItem_Click(object sender, EventArgs e)
        {
            NavigationService.Navigate(new Uri("/templatespage.xaml", UriKind.Relative));
        }

        /// <summary>
        /// Data items open the viewer. A folder is written to _currentFolder at once, then the
        /// forward flip starts and its first-half handler navigates into it. A selection that is
        /// neither a data item nor a folder leaves _currentFolder null and plays no flip.
        /// </summary>
        private void StoreList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (_animatingFwd || _animatingBwd)
                return;

            if (StoreList.SelectedItem == null)
                return;

            var item = StoreList.SelectedItem as SecureDataItem;
            if (item != null)
            {
                StoreItem_Clicked(item);
            }
            else
            {
                _currentFolder = StoreList.SelectedItem as SecureFolder;
                if (_currentFolder == null || _animatingFwd)
                    return;

                Storyboard sb = (Storyboard)Resources["ForwardInitialFlip"];
                sb.Completed += sbFwdFlipIn_Completed;
                _animatingFwd = true;
                sb.Begin();
            }
        }

        private void FavouritesList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Null selections are skipped. Any other selection is cast to SecureDataItem and
            // opened in the viewer.
            Selector selector = (Selector)sender;
            if (selector.SelectedItem == null)
                return;
            StoreItem_Clicked((SecureDataItem)selector.SelectedItem);
        }

        private void StoreItem_Clicked(SecureDataItem item)
        {
            // The viewer addresses the item by its owner's path and its position in the owner's
            // Items list.
            NavigationService.Navigate(new Uri("/ViewItemPage.xaml?owner=" + item.Owner.RootPath + "&index=" + (item.Owner.Items.ToList().IndexOf(item)), UriKind.Relative));
        }
    }
}
