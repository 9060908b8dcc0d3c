/*
 * Lets the user rename a secure item that another page passes as XML in the application-wide state
 * under "edit_item". On arrival the page rebuilds the item and fills the text box. Leaving the
 * page keeps the typed text as a draft in page state. Save rejects names with invalid path
 * characters, writes the renamed item back under the same key and goes back. The back key removes
 * that key instead.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Xml.Linq;
using System.IO;

using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;

using EvdaLor;

using PandorasWallet.Security;
using PandorasWallet.Resources;

namespace PandorasWallet
{
	public partial class EditItemNamePage : PhoneApplicationPage
	{
		private SecureItem _item;

		public EditItemNamePage()
		{
			InitializeComponent();
		}

		protected override async void OnNavigatedTo(NavigationEventArgs e)
		{
			base.OnNavigatedTo(e);

			_item = new SecureItem((XElement)PhoneApplicationService.Current.State["edit_item"]);
			// A draft kept by OnNavigatedFrom takes precedence over the item's stored name, so
			// typed text survives a return to the page.
			ValueTextBox.Text = State.TryGetValue("name", _item.Name);
			ApplicationBar.GetButton(0).Text = AppResources.SaveButton;

			// Focus is set after a 200 ms delay rather than at once, and GotFocus then selects the
			// whole name.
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
			((TextBox)sender).SelectAll();
		}

		private void SaveIconButton_Click(object sender, System.EventArgs e)
		{
			// Only the first invalid character found, in the order GetInvalidPathChars returns
			// them, is reported.
			foreach (char invalidChar in Path.GetInvalidPathChars())
			{
				if (ValueTextBox.Text.Contains(invalidChar))
				{
					MessageBox.Show(string.Format(AppResources.InvalidCharsMessage, invalidChar), AppResources.InvalidCharsTitle, MessageBoxButton.OK);
					return;
				}
			}
			_item.Name = ValueTextBox.Text;
			PhoneApplicationService.Current.State["edit_item"] = _item.AsXmlElement();
			NavigationService.GoBack();
		}

		private void ValueTextBox_TextChanged(object sender, TextChangedEventArgs e)
		{
			((ApplicationBarIconButton)ApplicationBar.Buttons[0]).IsEnabled = !string.IsNullOrEmpty(ValueTextBox.Text);
		}
		protected override void OnBackKeyPress(System.ComponentModel.CancelEventArgs e)
		{
			base.OnBackKeyPress(e);

			PhoneApplicationService.Current.State.Remove("edit_item");
		}
	}
}
