#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class LoginPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.PasswordBox LoginPasswordBox;
        
        internal System.Windows.Controls.Primitives.Popup WaitPopup;
        
        internal Microsoft.Phone.Controls.PerformanceProgressBar WaitBar;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/LoginPage.xaml", System.UriKind.Relative));
            this.LoginPasswordBox = ((System.Windows.Controls.PasswordBox)(this.FindName("LoginPasswordBox")));
            this.WaitPopup = ((System.Windows.Controls.Primitives.Popup)(this.FindName("WaitPopup")));
            this.WaitBar = ((Microsoft.Phone.Controls.PerformanceProgressBar)(this.FindName("WaitBar")));
        }
    }
}

#pragma warning restore 1591
