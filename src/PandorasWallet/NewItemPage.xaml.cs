/*
 * Page for creating a new secure item, or editing one, inside a folder of the current account's
 * store. OnNavigatedTo picks the working item: first one handed back by a sub-page through the
 * app-wide "edit_item" state, then the page's own saved state, then a clone of the base item, then
 * a new item from a template. Field, name and icon edits happen on other pages. Before leaving,
 * this page serialises the item into "edit_item" and reloads it on return. Saving trims empty
 * fields, replaces any same-named item after a prompt, maps a renamed path and saves the store.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using PandorasWallet.Security;
using PandorasWallet.Resources;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using Microsoft.Phone.Shell;
using Microsoft.Phone.Tasks;
using System.Xml.Linq;
using EvdaLor;

namespace PandorasWallet
{
    public partial class NewItemPage : Microsoft.Phone.Controls.PhoneApplicationPage
    {
        /// <summary>
        /// The folder from the "owner" query value; the saved item is added here.
        /// </summary>
        private SecureFolder _owner;
        /// <summary>
        /// The stored item being edited; null when a new item is being created.
        /// </summary>
        private SecureItem _baseItem;
        /// <summary>
        /// Restored from and saved to page State. No shown code changes it.
        /// </summary>
        private int _fieldCounter;
        /// <summary>
        /// Keeps a reference to the marketplace task opened from the trial prompt.
        /// </summary>
        private MarketplaceDetailTask _market;

        public NewItemPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Invoked when the page is navigated to. If no account is open, the page navigates back.
        /// </summary>
        /// <param name="e">The query string carries the owner folder path, the optional base item path and the optional template name.</param>
        protected override void OnNavigatedTo(System.Windows.Navigation.NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            // Without an open account there is no store to resolve paths in, so the page leaves at
            // once.
            if (Accounts.Current == null)
            {
                NavigationService.GoBack();
                return;
            }

            _owner = Accounts.Current.Store.Root.GetByPath<SecureFolder>(NavigationContext.QueryString["owner"]);
            _fieldCounter = State.TryGetValue("fcount", 0);

            string basePath = NavigationContext.QueryString.TryGetValue("base", null);
            if (basePath != null)
            {
                _baseItem = Accounts.Current.Store.Root.GetByPath<SecureItem>(basePath);
            }

            // Data from a sub-page in "edit_item" wins over the page's own "Item" state, because
            // it holds the latest changes.
            var editedItem = PhoneApplicationService.Current.State.TryGetValue<XElement>("edit_item", null);
            var itemElement = editedItem ?? State.TryGetValue<XElement>("Item", null);

            string templateName = NavigationContext.QueryString.TryGetValue("template", null);

            // Edit mode only changes the title; where the data comes from is decided below.
            if (_baseItem != null)
                SetEditMode();

            if (itemElement != null)
            {
                DataContext = new SecureItem(itemElement);
            }
            else if (_baseItem != null)
            {
                // A clone is edited, so the stored item stays unchanged until Save replaces it.
                DataContext = _baseItem.Clone();
            }
            else
            {
                var item = SecureItem.FromTemplate(templateName == null ? Template.GetDefault() : Accounts.Current.Templates.GetByName(templateName));

                // Name the default field
                if (item.Name == "<new>")
                    item.Fields.First().FieldName = AppResources.NewField;

                DataContext = item;
            }
            // Set here from the item; SetIconIfAny below may replace it with a newly picked icon.
            ItemImage.Content = new BitmapImage(((SecureItem)DataContext).ImageUrl);

            ParseFields();

            // Both hand-offs are consumed here, so a later visit does not reload stale data.
            PhoneApplicationService.Current.State.Remove("edit_item");
            PhoneApplicationService.Current.State.Remove("temp_template");

            ApplicationBar.GetButton(0).Text = AppResources.SaveButton;
            ApplicationBar.GetMenuButton(0).Text = AppResources.ExtractTemplateButton;

            SetIconIfAny();
        }

        private void SetIconIfAny()
        {
            DynamicIcon selectedIcon = IconsPage.GetSelectedIcon();

            if (selectedIcon == null)
                return;

            // The stored name drops the folder and extension. For example
            // "icons/<contrast>/key.png" is stored as "key".
            ItemImage.Content = new BitmapImage(new Uri(selectedIcon.File, UriKind.Relative));
            ((SecureItem)DataContext).ImageName = Path.GetFileNameWithoutExtension(selectedIcon.File);
        }

        private void SetEditMode()
        {
            PageTitle.Text = AppResources.EditItemPage;
        }

        // Load data
        private void ParseFields()
        {
            // The list shows EditableField copies for display only. Changes are made through
            // EditFieldPage and the item.
            FieldsList.ItemsSource = ((SecureItem)DataContext).Fields.Select(f => new EditableField(f));
        }

        /// <summary>
        /// Handles the navigating away event so that we may save any unsaved data.
        /// </summary>
        /// <param name="e">The e.</param>
        protected override void OnNavigatedFrom(System.Windows.Navigation.NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);
            // A page left before its item was set (no open wallet) has nothing to keep.
            if (DataContext == null) return;
            // Kept in page State so a page rebuilt from State restores the unsaved item and
            // counter.
            State["Item"] = ((SecureItem)DataContext).AsXmlElement();
            State["fcount"] = _fieldCounter;
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            NavigationService.GoBack();
        }

        // Save the item
        private void CreateButton_Click(object sender, EventArgs e)
        {
            var item = (SecureItem) DataContext;
            string oldBasePath = null;

            // Fields with an empty value are dropped before saving, even on a cancelled overwrite.
            TrimEmptyFields(item);

            // The base item is removed before the name check, so renaming nothing does not match
            // the item itself.
            if (_baseItem != null)
            {
                oldBasePath = _baseItem.RootPath;
                _baseItem.Remove();
            }

            // Check if an item with the same name already exists in this folder 
            // If so, remove it after confirmation.
            var existing = _owner.Items.OfType<SecureItem>()
                .Where(i => String.Compare(i.Name, item.Name, StringComparison.CurrentCultureIgnoreCase) == 0)
                .SingleOrDefault();
            
            // The name match ignores case. SingleOrDefault throws if the folder already holds more
            // than one match.
            if (existing != null)
            {
                // On Cancel the removed base item is put back and nothing is saved.
                if (MessageBox.Show(AppResources.OverwriteItemPromptMessage, AppResources.OverwritePromptTitle, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
                {
                    // Re-add the item
                    if (_baseItem != null)
                        _owner.Add(_baseItem);

                    return;
                }
                
                existing.Remove();
            }

            _owner.Add(item);

            // Map the old root path to the new one
            if (!String.IsNullOrEmpty(oldBasePath) && oldBasePath.ToLower() != item.RootPath.ToLower())
            {
                // The rename test ignores case, so a change of case alone adds no mapping. For
                // example "/Mail/Old" renamed to "New" maps "/Mail/Old" to "/Mail/New".
                Accounts.Current.Store.Root.AddPathMapping(oldBasePath, item.RootPath);
            }
            // The whole store is written only after the folder has reached its final state.
            Accounts.Current.Store.Save();
            
            NavigationService.GoBack();
        }

        private static void TrimEmptyFields(SecureItem item)
        {
            // ToList takes a copy first, because Remove changes the Fields collection while it is
            // being enumerated.
            foreach (var field in item.Fields.Where(field => String.IsNullOrEmpty(field.Value)).ToList())
            {
                field.Remove();
            }
        }

        private void CreateTemplate_Click(object sender, EventArgs e)
        {
            // The template is handed to NewTemplatePage through app-wide state under
            // "temp_template", which OnNavigatedTo removes on return.
            PhoneApplicationService.Current.State["temp_template"] = CreateTemplate(((SecureItem)DataContext).Name).AsXmlElement();
            NavigationService.Navigate(new Uri("/NewTemplatePage.xaml?extracted", UriKind.Relative));
        }

        private Template CreateTemplate(string name)
        {
            var item = (SecureItem)DataContext;
            var template = new Template(name, Path.GetFileNameWithoutExtension(item.ImageName));
            foreach (var fld in item.Fields)
            {
                // The template keeps only field names and secure flags, never values.
                template.Fields.Add(new Template.Field(fld.FieldName, fld.IsSecure));
            }
            return template;
        }

        private void FieldsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Changing the selection to nothing fires this handler too, and it is ignored.
            if (FieldsList.SelectedItem == null)
                return;

            // The current item is stored first, so OnNavigatedTo reloads it with the field edit
            // when the user comes back. FieldId is the list index.
            PhoneApplicationService.Current.State["edit_item"] = ((SecureItem)DataContext).AsXmlElement();
            NavigationService.Navigate(new Uri("/EditFieldPage.xaml?FieldId=" + FieldsList.SelectedIndex, UriKind.Relative));
        }

        private void NewFieldButton_Click(object sender, RoutedEventArgs e)
        {
            // A trial item may hold at most two fields. The third Add is refused, and OK opens the
            // marketplace page.
            if (App.IsTrial && ((SecureItem) DataContext).Fields.Count() >= 2)
            {
                if (MessageBox.Show(AppResources.TrialFieldsMessage, AppResources.TrialTitle, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                {
                    _market = new MarketplaceDetailTask();
                    _market.Show();
                }

                return;
            }

            ((SecureItem) DataContext).Add(new SecureItem.Field(AppResources.NewField, null, false));
            PhoneApplicationService.Current.State["edit_item"] = ((SecureItem)DataContext).AsXmlElement();
            // The new field was appended, so its index is Count - 1. With three fields the id is
            // 2.
            NavigationService.Navigate(new Uri("/EditFieldPage.xaml?FieldId=" + (((SecureItem)DataContext).Fields.Count() - 1), UriKind.Relative));
        }

        private void ItemNameButton_Click(object sender, RoutedEventArgs e)
        {
            PhoneApplicationService.Current.State["edit_item"] = ((SecureItem)DataContext).AsXmlElement();
            NavigationService.Navigate(new Uri("/EditItemNamePage.xaml", UriKind.Relative));
        }

        private void Image_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new Uri("/IconsPage.xaml", UriKind.Relative));
        }

        #region Nested type: EditableField
        /// <summary>
        /// Read-only view of a field for the list. It copies name, flag and value, so changes to it
        /// do not reach the item.
        /// </summary>
        public class EditableField
        {
            private string _value;

            public EditableField(SecureItem.Field field)
            {
                _value = field.Value;
                Name = field.FieldName;
                IsSecure = field.IsSecure;
            }

            public string Name { get; set; }
            public bool IsSecure { get; set; }

            public string Value
            {
                get
                {
                    // Emptiness is checked before secrecy, so an empty secure field shows the
                    // Empty text, not stars.
                    if (String.IsNullOrEmpty(_value))
                    {
                        return AppResources.Empty;
                    }

                    if (IsSecure)
                        return "********";

                    return _value;
                }
                // The setter stores the raw value. The getter still masks it or replaces it with
                // the Empty text.
                set { _value = value; }
            }
        }
        #endregion
    }
}
