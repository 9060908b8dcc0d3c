/*
 * Edits a template's name. The template arrives as XML in application state under "edit_item", and
 * an accepted new name is written back there as XML before the page goes back. Leaving the page
 * keeps the unsaved text in page state, which is read back on return. The back key removes
 * "edit_item", so the calling page gets no result.
 */
using System;
using Microsoft.Phone.Controls;
using System.Windows;
using PandorasWallet.Resources;
using System.Linq;
using System.Windows.Controls;
using PandorasWallet.Security;
using System.Xml.Linq;
using Microsoft.Phone.Shell;
using System.IO;
using EvdaLor;
using System.Windows.Navigation;

namespace PandorasWallet
{
    public partial class EditTemplateNamePage : PhoneApplicationPage
    {
        private Template _item;

        public EditTemplateNamePage()
        {
            InitializeComponent();
        }

        protected async override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);
            
            _item = new Template((XElement) PhoneApplicationService.Current.State["edit_item"]);

            // Text saved in OnNavigatedFrom is passed in first, with the template's current name
            // as the fallback argument.
            ValueTextBox.Text = State.TryGetValue("name", _item.Name);
    
            ApplicationBar.GetButton(0).Text = AppResources.SaveButton;
            
            await TaskEx.Delay(200);
            
            ValueTextBox.Focus();
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);

            State["name"] = ValueTextBox.Text;
        }

        private void ValueTextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            ((TextBox) sender).SelectAll();
        }

        private void SaveIconButton_Click(object sender, EventArgs e)
        {
            // Characters are checked in the order Path.GetInvalidPathChars returns them, and only
            // the first match is reported. When a match is found, nothing is saved and the page
            // stays open.
            foreach (var c in System.IO.Path.GetInvalidPathChars())
            {
                if (ValueTextBox.Text.Contains(c))
                {
                    MessageBox.Show(string.Format(AppResources.InvalidCharsMessage, c), AppResources.InvalidCharsTitle, MessageBoxButton.OK);
                    return;
                }
            }

            _item.Name = ValueTextBox.Text;
            PhoneApplicationService.Current.State["edit_item"] = _item.AsXmlElement();
            NavigationService.GoBack();
        }

        private void ValueTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Save is disabled while the text is empty.
            ApplicationBar.GetButton(0).IsEnabled = !string.IsNullOrEmpty(ValueTextBox.Text);
        }

        protected override void OnBackKeyPress(System.ComponentModel.CancelEventArgs e)
        {
            base.OnBackKeyPress(e);

            // With the shared XML gone, the calling page falls back to its own saved copy of the
            // template.
            PhoneApplicationService.Current.State.Remove("edit_item");
        }
    }
}
