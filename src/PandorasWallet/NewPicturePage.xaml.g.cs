#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class NewPicturePage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.TextBlock PageTitle;
        
        internal System.Windows.Controls.Primitives.Popup WaitPopup;
        
        internal System.Windows.Controls.TextBlock EnglishMessage;
        
        internal System.Windows.Controls.TextBlock ItalianMessage;
        
        internal System.Windows.Controls.Image CurrentImage;
        
        internal System.Windows.Controls.TextBox PictureNameTextBox;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/NewPicturePage.xaml", System.UriKind.Relative));
            this.PageTitle = ((System.Windows.Controls.TextBlock)(this.FindName("PageTitle")));
            this.WaitPopup = ((System.Windows.Controls.Primitives.Popup)(this.FindName("WaitPopup")));
            this.EnglishMessage = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage")));
            this.ItalianMessage = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage")));
            this.CurrentImage = ((System.Windows.Controls.Image)(this.FindName("CurrentImage")));
            this.PictureNameTextBox = ((System.Windows.Controls.TextBox)(this.FindName("PictureNameTextBox")));
        }
    }
}

#pragma warning restore 1591
