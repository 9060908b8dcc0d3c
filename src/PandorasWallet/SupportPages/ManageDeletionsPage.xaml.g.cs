#pragma warning disable 1591

namespace PandorasWallet.SupportPages {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class ManageDeletionsPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.Primitives.Popup WaitPopup;
        
        internal Microsoft.Phone.Controls.PerformanceProgressBar WaitBar;
        
        internal System.Windows.Controls.ListBox AccountsList;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/SupportPages/ManageDeletionsPage.xaml", System.UriKind.Relative));
            this.WaitPopup = ((System.Windows.Controls.Primitives.Popup)(this.FindName("WaitPopup")));
            this.WaitBar = ((Microsoft.Phone.Controls.PerformanceProgressBar)(this.FindName("WaitBar")));
            this.AccountsList = ((System.Windows.Controls.ListBox)(this.FindName("AccountsList")));
        }
    }
}

#pragma warning restore 1591
