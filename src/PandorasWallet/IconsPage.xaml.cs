using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using PandorasWallet.Resources;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Windows.Navigation;

namespace PandorasWallet
{
    /// <summary>
    /// Contains the list of dinamic icons included in the application.
    /// </summary>
    public partial class IconsPage : PhoneApplicationPage
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="IconsPage"/> class.
        /// </summary>
        public IconsPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Raises the <see cref="E:System.Windows.Navigation.Navigated"/> event.
        /// </summary>
        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);
            PhoneApplicationService.Current.State.Remove("selected_icon");

            IconsListBox.ItemsSource = App.GetDynamicIcons();
        }

        /// <summary>
        /// Sets the selected icon in state dictionary and finishes the selection page.
        /// </summary>
        private void IconsListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            PhoneApplicationService.Current.State["selected_icon"] = (IconsListBox.SelectedItem as DynamicIcon).BaseFile;
            NavigationService.GoBack();
        }

        /// <summary>
        /// Gets last selection page selected item.
        /// </summary>
        public static DynamicIcon GetSelectedIcon()
        {
            if (!PhoneApplicationService.Current.State.ContainsKey("selected_icon")) return null;

            string iconFile = (string)PhoneApplicationService.Current.State["selected_icon"];
            PhoneApplicationService.Current.State.Remove("selected_icon");
            return new DynamicIcon(iconFile);
        }
    }
}
