/*
 * Lists the open wallet's templates and lets the user add, edit or delete them. Adding and editing
 * both go to NewTemplatePage; an edit passes the template name in the query string. Deleting works
 * from the application bar on the selected item or from an item's own command, and both paths
 * reload the list afterwards. The edit and delete buttons follow the list selection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using PandorasWallet.Resources;
using EvdaLor;
using Microsoft.Phone.Tasks;
using System.Windows.Media.Animation;
using PandorasWallet.Security;
using static PandorasWallet.Security.Template;
using System.Windows.Threading;
using EvdaLor.Phone.Controls;

namespace PandorasWallet
{
    public partial class TemplatesPage : PhoneApplicationPage
    {
        public TemplatesPage()
        {
            InitializeComponent();
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            // With no open wallet (locked while away) there are no templates to list, so leave at once.
            if (Accounts.Current == null)
            {
                base.OnNavigatedTo(e);
                NavigationService.GoBack();
                return;
            }

            // Application bar buttons are labelled from resources by position: 0 is new, 1 is edit
            // and 2 is delete.
            ApplicationBar.GetButton(0).Text = AppResources.TemplateButton;
            ApplicationBar.GetButton(1).Text = AppResources.EditButton;
            ApplicationBar.GetButton(2).Text = AppResources.DeleteButton;

            // Templates are bound before base.OnNavigatedTo runs.
            ReloadTemplates();
            base.OnNavigatedTo(e);
        }

        private void ReloadTemplates()
        {
            var count = Accounts.Current.Templates.Count();
            // With an empty store the method returns early, so any earlier ItemsSource is left as
            // it was.
            if (count == 0)
            {
                return;
            }

            // The store always ends with its two built-ins, "picture" and "new template", which
            // are not listed: with 12 user templates, the first 12 of 14 are shown.
            TemplatesListBox.ItemsSource = Accounts.Current.Templates.Take(count - 2);
        }

        private void TemplatesListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Edit and delete are enabled only while an item is selected. This also covers the
            // selection being cleared when ItemsSource is replaced.
            ApplicationBar.GetButton(1).IsEnabled = TemplatesListBox.SelectedItem != null;
            ApplicationBar.GetButton(2).IsEnabled = TemplatesListBox.SelectedItem != null;
        }

        private void DeleteTemplateIconButton_Click(object sender, EventArgs e)
        {
            // The delete button is disabled before any check. A confirmed removal then reloads the
            // list.
            ApplicationBar.GetButton(2).IsEnabled = false;

            if (TemplatesListBox.SelectedItem == null)
            {
                return;
            }

            if (MessageBox.Show(AppResources.TemplateDeletionPromptMessage, AppResources.AreYouSure, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
            {
                return;
            }

            Accounts.Current.Templates.Remove((TemplateDescriptor)TemplatesListBox.SelectedItem);

            ReloadTemplates();
        }

        private void NewTemplateIconButton_Click(object sender, EventArgs e)
        {
            NavigationService.Navigate(new Uri("/NewTemplatePage.xaml", UriKind.Relative));
        }

        private void EditTemplateIconButton_Click(object sender, EventArgs e)
        {
            // The edit button is enabled only with a selection, so SelectedItem is set here.
            // EscapeDataString keeps characters in the name from breaking the query string; for
            // example, "A&B" is sent as "A%26B".
            NavigationService.Navigate(new Uri("/NewTemplatePage.xaml?template=" + Uri.EscapeDataString(((TemplateDescriptor)TemplatesListBox.SelectedItem).Name), UriKind.Relative));
        }

        private void ItemEdit_Click(object sender, RoutedEventArgs e)
        {
            // This does the same as the edit button, but for the item whose element raised the
            // event rather than the selected one.
            NavigationService.Navigate(new Uri("/NewTemplatePage.xaml?template=" + Uri.EscapeDataString(((TemplateDescriptor)((FrameworkElement)sender).DataContext).Name), UriKind.Relative));
        }

        private void ItemDelete_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show(AppResources.TemplateDeletionPromptMessage, AppResources.AreYouSure, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
            {
                return;
            }

            Accounts.Current.Templates.Remove((TemplateDescriptor)((FrameworkElement)sender).DataContext);

            ReloadTemplates();
        }
    }
}
