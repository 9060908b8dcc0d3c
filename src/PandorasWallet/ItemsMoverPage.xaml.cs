/*
 * Moves a stored item into one of the subfolders of its owning folder. On arrival the page
 * resolves the owner folder and the item from the "owner", "item" and "type" query values and
 * lists the owner's subfolders as choices; picking one moves the item, saves the store off the UI
 * thread, then returns to the previous page.
 */
using System;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;
using PandorasWallet.Security;

namespace PandorasWallet
{
    public partial class ItemsMoverPage : PhoneApplicationPage
    {
        private SecureFolder _owner;
        private AbstractSecureItem _item;

        public ItemsMoverPage()
        {
            InitializeComponent();
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            _owner = Accounts.Current.Store.Root.GetByPath<SecureFolder>(NavigationContext.QueryString["owner"]);
            _item = Accounts.Current.Store.Root.GetByPath(NavigationContext.QueryString["item"], NavigationContext.QueryString["type"]);

            // Data items can go into any subfolder; for any other item, folders whose name equals
            // the item's are left out.
            DataContext = _owner.Folders.Where(f => _item is SecureDataItem || f.Name != _item.Name);
        }

        private async void ListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var folder = (SecureFolder)((ListBox)sender).SelectedItem;

            WaitBar.IsIndeterminate = true;
            WaitPopup.IsOpen = true;

            // Detach runs before Add so the item leaves its current folder first, then Save
            // persists the store, all while the wait popup is shown.
            await TaskEx.Run(() =>
                {
                    _item.Detach();
                    folder.Add(_item);
                    Accounts.Current.Store.Save();
                });

            WaitBar.IsIndeterminate = false;
            WaitPopup.IsOpen = false;

            NavigationService.GoBack();
        }
    }
}
