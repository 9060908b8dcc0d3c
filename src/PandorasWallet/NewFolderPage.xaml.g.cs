#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class NewFolderPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.TextBlock PageTitle;
        
        internal System.Windows.Controls.TextBox FolderNameTextBox;
        
        internal System.Windows.Controls.TextBlock NameTakenEnglish;
        
        internal System.Windows.Controls.TextBlock NameTakenItalian;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/NewFolderPage.xaml", System.UriKind.Relative));
            this.PageTitle = ((System.Windows.Controls.TextBlock)(this.FindName("PageTitle")));
            this.FolderNameTextBox = ((System.Windows.Controls.TextBox)(this.FindName("FolderNameTextBox")));
            this.NameTakenEnglish = ((System.Windows.Controls.TextBlock)(this.FindName("NameTakenEnglish")));
            this.NameTakenItalian = ((System.Windows.Controls.TextBlock)(this.FindName("NameTakenItalian")));
        }
    }
}

#pragma warning restore 1591
