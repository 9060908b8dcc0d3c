/*
 * Shows one item of a secure folder, picked by the folder path and item index from the query
 * string, and lets the user step to the previous or next item with slide animations, delete it,
 * edit it or export a picture to the phone's media library. Viewer controls are created lazily,
 * one per index, and the cache is rebuilt on each arrival. Before editing, the item's path and
 * type go into page state so that, on return, the edited item can be found again and its index
 * recomputed. The store is saved whenever the page is left.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;

using System.Windows.Media.Animation;
using System.Windows.Resources;
using PandorasWallet.Resources;
using PandorasWallet.Security;
using PandorasWallet.Viewers;
using Microsoft.Xna.Framework.Media;
using System.IO;
using EvdaLor;

namespace PandorasWallet
{
    public partial class ViewItemPage : PhoneApplicationPage
    {
        /// <summary>
        /// _owner is the folder being browsed and _index the position of the shown item in its
        /// Items sequence.
        /// </summary>
        private SecureFolder _owner;
        private int _index;

        private UserControl _currentViewer;
        /// <summary>
        /// Holds one viewer for each item index, created the first time that item is shown.
        /// </summary>
        UserControl[] _viewers;

        /// <summary>
        /// Kept as a field because LoadItem removes it from the menu and puts it back only for
        /// pictures.
        /// </summary>
        private Microsoft.Phone.Shell.ApplicationBarMenuItem _exportButton;

        public ViewItemPage()
        {
            InitializeComponent();

            _exportButton = (Microsoft.Phone.Shell.ApplicationBarMenuItem)ApplicationBar.MenuItems[0];
            _exportButton.Text = AppResources.ExportToPhotoHub;
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);

            // Saved so that a later arrival without an edit returns to the same item rather than
            // the query-string index.
            State["index"] = _index;
            // A wallet locked while away is gone already; there is nothing left to save.
            if (Accounts.Current != null) Accounts.Current.Store.Save();
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            if (Accounts.Current == null) 
            {
                NavigationService.GoBack();
                return;
            }

            _owner = Accounts.Current.Store.Root.GetByPath<SecureFolder>(NavigationContext.QueryString["owner"]);

            // Returning from the edit page: the edited item is found again by its saved path and
            // type.
            if (State.ContainsKey("editedpath"))
            {
                SecureDataItem record;
                Type t = Type.GetType(State["editedtype"] as String);

                // Any exception from the first lookup, including the type check, falls through to
                // a second lookup as a picture; a mismatch there propagates.
                try
                {
                    record = Accounts.Current.Store.Root.GetByPath<SecureItem>(State["editedpath"] as String);
                    if (record.GetType() != t) throw new InvalidCastException();
                }
                catch (Exception)
                {
                    record = Accounts.Current.Store.Root.GetByPath<SecurePicture>(State["editedpath"] as String);
                    if (record.GetType() != t) throw new InvalidCastException();
                }
                
                // The index is recomputed because the edited item's position in the folder may
                // have changed.
                _index = _owner.Items.ToList().IndexOf(record);

                State.Remove("editedpath");
                State.Remove("editedtype");
            }
            else
            {
                _index = State.TryGetValue<int>("index", int.Parse(NavigationContext.QueryString["index"]));
            }
            // Clearing first makes the bindings refresh even when the same item is assigned again.
            DataContext = null;
            DataContext = _owner.Items.ElementAt(_index);

            this.ApplicationBar.GetButton(0).Text = AppResources.EditButton;
            this.ApplicationBar.GetButton(1).Text = AppResources.DeleteButton;
            this.ApplicationBar.GetButton(2).Text = AppResources.BackButton;
            this.ApplicationBar.GetButton(3).Text = AppResources.NextButton;
            
            // Sized to the current item count on every arrival, so the cached viewers are dropped
            // after each navigation.
            _viewers = new UserControl[_owner.Items.Count()];
            LoadItem();
        }

        private void LoadItem()
        {
            SecureDataItem item = _owner.Items.ElementAt(_index);

            // Showing an item counts as one view, including each previous or next step.
            item.IncrementViewsCount();

            if (_currentViewer != null) LayoutRoot.Children.Remove(_currentViewer);

            // The export entry is taken off for every item and added back below only for pictures.
            if (ApplicationBar.MenuItems.Count > 0) ApplicationBar.MenuItems.RemoveAt(0);

            if (_viewers[_index] == null)
            {
                if (item is SecureItem) _viewers[_index] = new ItemViewer();
                else if (item is SecurePicture) _viewers[_index] = new PictureViewer();
                else throw new NotSupportedException("Tipo di elemento non supportato");
            }
            _currentViewer = _viewers[_index];

            LayoutRoot.Children.Add(_currentViewer);
            Grid.SetRow(_currentViewer, 1);

            DataContext = null;
            DataContext = item;

            // Fields are parsed only after DataContext points at the new item, so the viewer reads
            // the right data.
            if (item is SecureItem)
            {
                ((ItemViewer)_currentViewer).ParseFields();                
            }
            else if (item is SecurePicture)
            {
                ApplicationBar.MenuItems.Add(_exportButton);
            }
        }

        private void DeleteButton_Click(object sender, EventArgs e)
        {
            // Cancel leaves the item untouched; otherwise it is removed and the store saved at
            // once.
            if (MessageBox.Show(AppResources.DeleteItemMessage, AppResources.AreYouSure, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel) return;

            try
            {
                ((SecureDataItem)DataContext).Remove();
                Accounts.Current.Store.Save();
            }
            catch
            {
                MessageBox.Show(AppResources.ItemDeletionErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
                return;
            }
            
            // The deletion animation runs only after removal and save have both succeeded.
            DeleteItem();
        }

        private async void DeleteItem()
        {
            // After a brief pause the deletion animation plays, and its end takes the user back.
            await TaskEx.Delay(80);
            

            Storyboard story = Resources["ItemDeletion"] as Storyboard;
            story.Completed += (s, ev) => NavigationService.GoBack();

            story.Begin();
        }
        
        private void EditButton_Click(object sender, EventArgs e)
        {
            String uriToCall;

            if (DataContext is SecureItem)
            {
                uriToCall = "NewItemPage";
            }
            else if (DataContext is SecurePicture)
            {
                uriToCall = "NewPicturePage";
            }
            else throw new NotSupportedException();

            // The assembly-qualified name is stored because OnNavigatedTo resolves it with
            // Type.GetType.
            State["editedpath"] = ((AbstractSecureItem)DataContext).RootPath;
            State["editedtype"] = ((AbstractSecureItem)DataContext).GetType().AssemblyQualifiedName;

            NavigationService.Navigate(new Uri("/" + uriToCall + ".xaml?owner=" + _owner.RootPath + "&base=" + ((AbstractSecureItem)DataContext).RootPath, UriKind.Relative));
        }

        private void PreviousButton_Click(object sender, EventArgs e)
        {
            Storyboard story = Resources["SlideRightOut"] as Storyboard;
            story.Completed += SlideRightOut_Completed;
            story.Begin();
        }

        private void NextButton_Click(object sender, EventArgs e)
        {
            Storyboard story = Resources["SlideLeftOut"] as Storyboard;
            story.Completed += SlideLeftOut_Completed;
            story.Begin();
        }

        /// <summary>
        /// Moving before the first item goes back instead; otherwise the storyboard is stopped and
        /// its handler detached, because each click attaches it again and handlers would pile up.
        /// </summary>
        private void SlideRightOut_Completed(object sender, EventArgs e)
        {
            _index--;
            if (_index < 0) { NavigationService.GoBack(); return; }

            (sender as Storyboard).Stop();
            (sender as Storyboard).Completed -= SlideRightOut_Completed;

            LoadItem();

            Storyboard story = Resources["SlideLeftIn"] as Storyboard;
            story.Completed += Slide_Completed;
            story.Begin();
        }

        private void SlideLeftOut_Completed(object sender, EventArgs e)
        {
            _index++;
            // Moving past the last item, e.g. index 5 in a folder of 5 items, leaves the page
            // instead of loading.
            if (_index > _owner.Items.Count() - 1) { NavigationService.GoBack(); return; }

            (sender as Storyboard).Stop();
            (sender as Storyboard).Completed -= SlideLeftOut_Completed;

            LoadItem();

            Storyboard story = Resources["SlideRightIn"] as Storyboard;
            story.Completed += Slide_Completed;
            story.Begin();
        }

        /// <summary>
        /// Detaches itself so the slide-in storyboards gain no extra handlers on the next step.
        /// </summary>
        private void Slide_Completed(object sender, EventArgs e)
        {
            (sender as Storyboard).Stop();
            (sender as Storyboard).Completed -= Slide_Completed;
        }

        private async void ExportToPhotoHub_Click(object sender, EventArgs e)
        {
            // The wait popup stays open while the picture is written on a background task.
            WaitMessage.Text = AppResources.Saving;
            WaitBar.IsIndeterminate = true;
            WaitPopup.IsOpen = true;

            SecurePicture item = (SecurePicture)DataContext;
            MediaLibrary library = new MediaLibrary();
            try
            {
                await TaskEx.Run(() =>
                {
                    using (Stream pic = item.GetStream())
                        library.SavePicture(item.Name + "_" + DateTime.Now.Ticks, pic);
                });
            }
            catch (Exception)
            {
                MessageBox.Show(AppResources.PictureExportErrorMessage, AppResources.PictureExportErrorTitle, MessageBoxButton.OK);
            }
            // The library is disposed and the popup closed whether or not the save failed.
            library.Dispose();
            WaitBar.IsIndeterminate = false;
            WaitPopup.IsOpen = false;
        }
    }
}
