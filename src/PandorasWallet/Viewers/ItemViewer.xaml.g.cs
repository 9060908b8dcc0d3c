#pragma warning disable 1591

namespace PandorasWallet.Viewers {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    
    
    public partial class ItemViewer : System.Windows.Controls.UserControl {
        
        internal System.Windows.Controls.StackPanel FieldsList;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/Viewers/ItemViewer.xaml", System.UriKind.Relative));
            this.FieldsList = ((System.Windows.Controls.StackPanel)(this.FindName("FieldsList")));
        }
    }
}

#pragma warning restore 1591
