#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class AccountsPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal Microsoft.Phone.Controls.PerformanceProgressBar LoadingBar;
        
        internal System.Windows.Controls.ListBox AccountsList;
        
        internal System.Windows.Controls.Primitives.Popup WaitPopup;
        
        internal Microsoft.Phone.Controls.PerformanceProgressBar WaitBar;
        
        internal System.Windows.Controls.TextBlock WaitMessage;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/AccountsPage.xaml", System.UriKind.Relative));
            this.LoadingBar = ((Microsoft.Phone.Controls.PerformanceProgressBar)(this.FindName("LoadingBar")));
            this.AccountsList = ((System.Windows.Controls.ListBox)(this.FindName("AccountsList")));
            this.WaitPopup = ((System.Windows.Controls.Primitives.Popup)(this.FindName("WaitPopup")));
            this.WaitBar = ((Microsoft.Phone.Controls.PerformanceProgressBar)(this.FindName("WaitBar")));
            this.WaitMessage = ((System.Windows.Controls.TextBlock)(this.FindName("WaitMessage")));
        }
    }
}

#pragma warning restore 1591
