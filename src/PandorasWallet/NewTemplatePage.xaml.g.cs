#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class NewTemplatePage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.TextBlock PageTitle;
        
        internal System.Windows.Controls.Button ItemImage;
        
        internal System.Windows.Controls.ListBox FieldsList;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/NewTemplatePage.xaml", System.UriKind.Relative));
            this.PageTitle = ((System.Windows.Controls.TextBlock)(this.FindName("PageTitle")));
            this.ItemImage = ((System.Windows.Controls.Button)(this.FindName("ItemImage")));
            this.FieldsList = ((System.Windows.Controls.ListBox)(this.FindName("FieldsList")));
        }
    }
}

#pragma warning restore 1591
