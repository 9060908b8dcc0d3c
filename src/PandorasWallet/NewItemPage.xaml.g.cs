#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class NewItemPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal Microsoft.Phone.Shell.ApplicationBarMenuItem CreateTemplateButton;
        
        internal System.Windows.Controls.Grid LayoutRoot;
        
        internal System.Windows.Controls.StackPanel TitlePanel;
        
        internal System.Windows.Controls.TextBlock ApplicationTitle;
        
        internal System.Windows.Controls.TextBlock PageTitle;
        
        internal System.Windows.Controls.StackPanel ContentPanel;
        
        internal System.Windows.Controls.Button ItemImage;
        
        internal System.Windows.Controls.TextBlock textBlock;
        
        internal System.Windows.Controls.Button ItemNameButton;
        
        internal System.Windows.Controls.ListBox FieldsList;
        
        internal System.Windows.Controls.Button NewFieldButton;

        private bool _contentLoaded;

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void InitializeComponent() {
            if (_contentLoaded) {
                return;
            }
            _contentLoaded = true;
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/NewItemPage.xaml", System.UriKind.Relative));
            this.CreateTemplateButton = ((Microsoft.Phone.Shell.ApplicationBarMenuItem)(this.FindName("CreateTemplateButton")));
            this.LayoutRoot = ((System.Windows.Controls.Grid)(this.FindName("LayoutRoot")));
            this.TitlePanel = ((System.Windows.Controls.StackPanel)(this.FindName("TitlePanel")));
            this.ApplicationTitle = ((System.Windows.Controls.TextBlock)(this.FindName("ApplicationTitle")));
            this.PageTitle = ((System.Windows.Controls.TextBlock)(this.FindName("PageTitle")));
            this.ContentPanel = ((System.Windows.Controls.StackPanel)(this.FindName("ContentPanel")));
            this.ItemImage = ((System.Windows.Controls.Button)(this.FindName("ItemImage")));
            this.textBlock = ((System.Windows.Controls.TextBlock)(this.FindName("textBlock")));
            this.ItemNameButton = ((System.Windows.Controls.Button)(this.FindName("ItemNameButton")));
            this.FieldsList = ((System.Windows.Controls.ListBox)(this.FindName("FieldsList")));
            this.NewFieldButton = ((System.Windows.Controls.Button)(this.FindName("NewFieldButton")));
        }
    }
}

#pragma warning restore 1591
