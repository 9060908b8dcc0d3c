#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class EditTemplateFieldPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.TextBox NameTextBox;
        
        internal System.Windows.Controls.CheckBox SecureCheckBox;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/EditTemplateFieldPage.xaml", System.UriKind.Relative));
            this.NameTextBox = ((System.Windows.Controls.TextBox)(this.FindName("NameTextBox")));
            this.SecureCheckBox = ((System.Windows.Controls.CheckBox)(this.FindName("SecureCheckBox")));
        }
    }
}

#pragma warning restore 1591
