/*
 * Edits one field of a template that another page passes in as XML under the application-state key
 * "edit_item", choosing the field by the zero-based FieldId query index. Save or Delete writes the
 * whole changed template back under that same key and then goes back. The back key removes the
 * key, so the calling page gets no result. Unsaved text and checkbox values go into page state
 * when the page is left and are read back on return.
 */
using System;
using Microsoft.Phone.Controls;
using System.Windows;
using System.Windows.Controls;
using PandorasWallet.Resources;
using PandorasWallet.Security;
using System.Xml.Linq;
using Microsoft.Phone.Shell;
using System.Linq;
using EvdaLor;
using System.Windows.Navigation;

namespace PandorasWallet
{
    public partial class EditTemplateFieldPage : PhoneApplicationPage
    {
        /// <summary>
        /// Rebuilt from the XML on every arrival; _field is the element of its Fields at FieldId,
        /// so changes made to _field appear when _item is serialized again.
        /// </summary>
        private Template _item;
        private Template.Field _field;
        
        public EditTemplateFieldPage()
        {
            InitializeComponent();
        }
    
        protected async override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            _item = new Template((XElement)PhoneApplicationService.Current.State["edit_item"]);
            _field = _item.Fields.ElementAt(int.Parse(NavigationContext.QueryString["FieldId"]));

            // Values saved in OnNavigatedFrom are passed in first, with the field's stored values
            // as the fallback argument, so edits in progress survive leaving and returning.
            NameTextBox.Text = State.TryGetValue("name", _field.Name);
            SecureCheckBox.IsChecked = State.TryGetValue("secure", _field.IsSecure);
    
            ApplicationBar.GetButton(0).Text = AppResources.SaveButton;
            ApplicationBar.GetButton(1).Text = AppResources.DeleteButton;
            
            await TaskEx.Delay(200);
            
            NameTextBox.Focus();
        }
        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);
    
            State["name"] = NameTextBox.Text;
            State["secure"] = SecureCheckBox.IsChecked;
    
        }

        private void SaveIconButton_Click(object sender, EventArgs e)
        {
            _field.Name = NameTextBox.Text;
            // A null (indeterminate) checkbox state saves as not secure.
            _field.IsSecure = SecureCheckBox.IsChecked ?? false;
            
            PhoneApplicationService.Current.State["edit_item"] = _item.AsXmlElement();

            NavigationService.GoBack();
        }

        private void DeleteIconButton_Click(object sender, EventArgs e)
        {
            // The whole template, minus this field, goes back to the caller, which then rebuilds
            // its field list from it.
            _item.Fields.Remove(_field);
            PhoneApplicationService.Current.State["edit_item"] = _item.AsXmlElement();

            NavigationService.GoBack();
        }

        private void NameTextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }

        private void NameTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Save, application bar button 0, is disabled while the name is empty.
            ApplicationBar.GetButton(0).IsEnabled = !string.IsNullOrEmpty(NameTextBox.Text);
        }

        protected override void OnBackKeyPress(System.ComponentModel.CancelEventArgs e)
        {
            base.OnBackKeyPress(e);

            PhoneApplicationService.Current.State.Remove("edit_item");
        }
    }
}
