#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class EditTemplateNamePage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.TextBox ValueTextBox;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/EditTemplateNamePage.xaml", System.UriKind.Relative));
            this.ValueTextBox = ((System.Windows.Controls.TextBox)(this.FindName("ValueTextBox")));
        }
    }
}

#pragma warning restore 1591
