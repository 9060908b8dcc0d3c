#pragma warning disable 1591

namespace PandorasWallet.Viewers {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    
    
    public partial class PictureViewer : System.Windows.Controls.UserControl {
        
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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/Viewers/PictureViewer.xaml", System.UriKind.Relative));
        }
    }
}

#pragma warning restore 1591
