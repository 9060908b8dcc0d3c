/*
 * Creates a new template, or edits one named in the query string, for the current account. On
 * arrival it picks what to show in this order: a result written back by a sub-page, then its own
 * saved copy, then a clone of the template being edited, then a default. Name and field editing
 * happen on sub-pages, which receive the whole template as XML under the application-state key
 * "edit_item" and write it back there. The Save button validates the name, drops unnamed fields,
 * replaces the edited original, asks before overwriting a template with the same name, and saves
 * the store.
 */
using System;
using Microsoft.Phone.Controls;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using PandorasWallet.Security;
using System.Windows.Media.Imaging;
using Microsoft.Phone.Tasks;
using System.Linq;
using PandorasWallet.Resources;
using Microsoft.Phone.Shell;
using System.Xml.Linq;
using Microsoft.Phone.Controls.Primitives;
using System.IO;
using EvdaLor;
using System.Windows.Navigation;
using Microsoft.Xna.Framework;

namespace PandorasWallet
{
    public partial class NewTemplatePage : PhoneApplicationPage
    {
        /// <summary>
        /// The stored template being edited; it is set only when a "template" query value is given
        /// and stays null when a template is being created.
        /// </summary>
        private Template _baseItem;
        
        private int _fieldCounter;
        /// <summary>
        /// Holds the marketplace task opened from the trial field-limit prompt.
        /// </summary>
        private MarketplaceDetailTask _market;
        
        public NewTemplatePage()
        {
            InitializeComponent();
        }
        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            // Without a current account there are no templates to read or save, so the page leaves
            // at once and DataContext stays unset.
            if (Accounts.Current == null)
            {
                NavigationService.GoBack();
                return;
            }

            _fieldCounter = State.TryGetValue("fcount", 0);

            var template = NavigationContext.QueryString.TryGetValue("template", null);
            if (template != null)
            {
                    // The name comes escaped in the URI and is unescaped before the lookup by
                    // name.
                    template = Uri.UnescapeDataString(template);
                _baseItem = Accounts.Current.Templates.GetByName(template);
                SetEditMode();
            }
            else if(NavigationContext.QueryString.ContainsKey("extracted") && 
                !State.ContainsKey("current"))
                State["current"] = PhoneApplicationService.Current.State["temp_template"];


            // A sub-page result is used only when this page also has a saved copy. OnNavigatedFrom
            // writes that copy whenever the page is left with a template, which covers every visit
            // to a sub-page. The "extracted" branch above seeds the saved copy from
            // "temp_template" only once, so returning later doesn't overwrite edits.
            var editedItem = PhoneApplicationService.Current.State.TryGetValue("edit_item", (XElement)null);
            var savedItem = State.TryGetValue("current", (XElement)null);
            if (savedItem != null)
            {
                
                DataContext = editedItem != null
                                  ? new Template(editedItem)
                                  : new Template(savedItem);
            }
            else if (_baseItem != null)
            {
                // Edits go to what Clone returns, and _baseItem stays the object that the Save
                // button removes from the account.
                DataContext = _baseItem.Clone();
            }
            else if (DataContext == null)
            {
                DataContext = Template.GetDefault();
            }

            ParseFields();
            ItemImage.Content = new BitmapImage(((Template)DataContext).ImageUrl);
            ApplicationBar.GetButton(0).Text = AppResources.SaveButton;
            // Removed once it has been read, so a later arrival can't apply the same sub-page
            // result again.
            PhoneApplicationService.Current.State.Remove("edit_item");

            // Runs after ItemImage is set from the template, so an icon chosen on IconsPage
            // replaces that image.
            SetIconIfAny();


        }
        private void SetIconIfAny()
        {
            var icon = IconsPage.GetSelectedIcon();
            if (icon == null) return;

            // ImageName keeps only the file name, e.g. "Icons/card.png" gives "card".
            ItemImage.Content = new BitmapImage(new Uri(icon.File, UriKind.Relative));
            ((Template) DataContext).ImageName = Path.GetFileNameWithoutExtension(icon.File);
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);
            // A page left before its template was set (no open wallet) has nothing to keep.
            if (DataContext == null) return;

            State["current"] = ((Template) DataContext).AsXmlElement();
    
            State["fcount"] = _fieldCounter;
        }
        private void SetEditMode()
        {
            PageTitle.Text = AppResources.EditTemplatePage;
        }

        private void ParseFields()
        {
            // Each EditableField is a display copy built from the field at the same position, so a
            // list index equals the Fields index that the field page expects as FieldId.
            FieldsList.ItemsSource = ((Template)DataContext).Fields.Select(f => new EditableField(f));
        }
        private void CancelButton_Click(object sender, EventArgs e)
        {
            NavigationService.GoBack();
        }

        private void CreateButton_Click(object sender, EventArgs e)
        {
            var item = (Template)DataContext;
            foreach(char invalidChar  in Path.GetInvalidPathChars())
            {
                if(item.Name.Contains(invalidChar))
                {
                    MessageBox.Show(
                        string.Format(AppResources.InvalidCharsMessage, invalidChar),
                        AppResources.InvalidCharsTitle,
                        MessageBoxButton.OK
                    );
                    return;
                }
                
            }

            // Fields with no name are dropped before saving.
            TrimEmptyFields(item);

            // The original is removed first, so saving under an unchanged name doesn't collide
            // with the template's own stored copy.
            if (_baseItem != null)
            {
                
                    Accounts.Current.Templates.Remove(_baseItem);
            }

            try
            {
                Accounts.Current.Templates.Add(item);
            }
            catch (TemplateAlreadyExistException)
            {
                // Cancel puts the removed original back, so declining the overwrite leaves the
                // account as it was. OK removes the template with the clashing name and adds this
                // one.
                if (MessageBox.Show(AppResources.OverwriteTemplatePromptMessage,
                                AppResources.OverwritePromptTitle,
                                MessageBoxButton.OKCancel) == MessageBoxResult.Cancel) 
                {
                    if (_baseItem != null) Accounts.Current.Templates.Add(_baseItem);
                    return;
                }
    
                Accounts.Current.Templates.Remove(item.Name);
    
                Accounts.Current.Templates.Add(item);
            }

            // The account store is written to storage only here, after the template list has
            // changed.
            Accounts.Current.Store.Save();
            NavigationService.GoBack();
        }

        private static void TrimEmptyFields(Template item)
        {
            var emptyFields = item.Fields.Where(field => string.IsNullOrEmpty(field.Name)).ToList();
            foreach (var f in emptyFields)
                item.Fields.Remove(f);
        }

        private void NewFieldButton_Click(object sender, RoutedEventArgs e)
        {
            // Trial mode allows at most two fields: with two already present, adding is refused,
            // and OK opens the marketplace page.
            if (App.IsTrial && ((Template)DataContext).Fields.Count() >= 2)
            {
                if (MessageBox.Show(AppResources.TrialFieldsMessage, AppResources.TrialTitle, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                {
                    _market = new MarketplaceDetailTask();

                    _market.Show();
                }
                return;
            }
    
            ((Template)DataContext).Fields.Add(new Template.Field("new field", false));
    
            // The template, now including the new field, goes to the field page with the last
            // index, e.g. three fields give FieldId=2.
            PhoneApplicationService.Current.State["edit_item"] = ((Template)DataContext).AsXmlElement();
    
            NavigationService.Navigate(new Uri("/EditTemplateFieldPage.xaml?FieldId=" + (((Template) DataContext).Fields.Count() - 1), UriKind.Relative));
        }
        private void FieldsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectionChanged also fires when the selection is cleared, and then there is no
            // field to open.
            if (FieldsList.SelectedItem == null) return;
    
            PhoneApplicationService.Current.State["edit_item"] = ((Template)DataContext).AsXmlElement();
    
            NavigationService.Navigate(new Uri("/EditTemplateFieldPage.xaml?FieldId=" + FieldsList.SelectedIndex, UriKind.Relative));
        }

        private void NameButton_Click(object sender, RoutedEventArgs e)
        {
            PhoneApplicationService.Current.State["edit_item"] = ((Template)DataContext).AsXmlElement();
    
            NavigationService.Navigate(new Uri("/EditTemplateNamePage.xaml", UriKind.Relative));
        }

        private void ItemImage_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new Uri("/IconsPage.xaml", UriKind.Relative));
        }
        /// <summary>
        /// Read-only view of a field for the list. Setting its properties doesn't change the
        /// Template.Field it was built from, and DescriptiveSecurity turns IsSecure into the
        /// Protected or Normal resource text.
        /// </summary>
        public class EditableField
        {
            public EditableField(Template.Field field)
            {
                Name = field.Name;
                IsSecure = field.IsSecure;
            }

            public string Name { get; set; }

            public string DescriptiveSecurity
            {
                get { return IsSecure ? AppResources.Protected : AppResources.Normal; }
            }

            public bool IsSecure { get; set; }
        }
    }
}
