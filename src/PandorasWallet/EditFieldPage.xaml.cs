/*
 * Edits or deletes one field of a secure item, which travels between pages as XML under the
 * "edit_item" key of the app-wide state. The field is chosen by position from the FieldId query
 * value, and the inputs start from saved page state before falling back to the field. Saving or
 * deleting writes the item's XML back into "edit_item" before going back, while the hardware back
 * key removes that key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using EvdaLor;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using PandorasWallet.Security;
using System.Xml.Linq;
using PandorasWallet.Resources;

namespace PandorasWallet
{
    public partial class EditFieldPage : PhoneApplicationPage
    {
        private SecureItem _item;
        private SecureItem.Field _field;

        public EditFieldPage()
        {
            InitializeComponent();
        }

        protected async override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            _item = new SecureItem((XElement)PhoneApplicationService.Current.State["edit_item"]);
            // FieldId is a zero-based index into Fields, so "2" selects the third field.
            _field = _item.Fields.ElementAt(int.Parse(NavigationContext.QueryString["FieldId"]));
            NameTextBox.Text = State.TryGetValue("name", _field.FieldName);
            ValueTextBox.Text = State.TryGetValue("value", _field.Value);
            SecureCheckBox.IsChecked = State.TryGetValue("secure", _field.IsSecure);
            ApplicationBar.GetButton(0).Text = AppResources.SaveButton;
            ApplicationBar.GetButton(1).Text = AppResources.DeleteButton;
            await TaskEx.Delay(200);
            ValueTextBox.Focus();
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);
            // Unsaved edits are kept in page state; OnNavigatedTo reads them before the field's
            // own values when the page is shown again.
            State["name"] = NameTextBox.Text;
            State["value"] = ValueTextBox.Text;
            State["secure"] = SecureCheckBox.IsChecked;
        }

        private void SaveIconButton_Click(object sender, EventArgs e)
        {
            _field.FieldName = NameTextBox.Text;
            _field.Value = ValueTextBox.Text;
            // A null check state counts as not secure.
            _field.IsSecure = SecureCheckBox.IsChecked.HasValue ?
                SecureCheckBox.IsChecked.Value : false;
            // The item is serialized only after the field has been changed, so the stored XML
            // carries the new values.
            PhoneApplicationService.Current.State["edit_item"] = _item.AsXmlElement();
            NavigationService.GoBack();
        }

        private void DeleteIconButton_Click(object sender, EventArgs e)
        {
            _field.Remove();
            PhoneApplicationService.Current.State["edit_item"] = _item.AsXmlElement();
            NavigationService.GoBack();
        }

        private void NameTextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }

        private void NameTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            ((ApplicationBarIconButton)ApplicationBar.Buttons[0]).IsEnabled =
                !string.IsNullOrEmpty(NameTextBox.Text);
        }

        protected override void OnBackKeyPress(System.ComponentModel.CancelEventArgs e)
        {
            base.OnBackKeyPress(e);
            // With the key gone, leaving by the back key leaves none of this page's edits in the
            // shared state.
            PhoneApplicationService.Current.State.Remove("edit_item");
        }
    }
}
