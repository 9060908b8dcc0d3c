#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    
    
    public partial class FieldView : System.Windows.Controls.UserControl {
        
        internal System.Windows.Media.Animation.Storyboard ForwardFlip;
        
        internal System.Windows.Media.Animation.Storyboard BackwardFlip;
        
        internal System.Windows.Media.Animation.Storyboard SmartDirectBackwardFlip;
        
        internal System.Windows.Media.Animation.Storyboard SmartBackwardFlip;
        
        internal System.Windows.Controls.StackPanel MainPanel;
        
        internal System.Windows.Controls.TextBlock FieldValue;
        
        internal System.Windows.Controls.TextBlock HiddenValue;
        
        internal System.Windows.Controls.Grid DragTriggerArea;
        
        internal System.Windows.Controls.Image LockedIcon;
        
        internal System.Windows.Controls.Image QuickAction;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/FieldView.xaml", System.UriKind.Relative));
            this.ForwardFlip = ((System.Windows.Media.Animation.Storyboard)(this.FindName("ForwardFlip")));
            this.BackwardFlip = ((System.Windows.Media.Animation.Storyboard)(this.FindName("BackwardFlip")));
            this.SmartDirectBackwardFlip = ((System.Windows.Media.Animation.Storyboard)(this.FindName("SmartDirectBackwardFlip")));
            this.SmartBackwardFlip = ((System.Windows.Media.Animation.Storyboard)(this.FindName("SmartBackwardFlip")));
            this.MainPanel = ((System.Windows.Controls.StackPanel)(this.FindName("MainPanel")));
            this.FieldValue = ((System.Windows.Controls.TextBlock)(this.FindName("FieldValue")));
            this.HiddenValue = ((System.Windows.Controls.TextBlock)(this.FindName("HiddenValue")));
            this.DragTriggerArea = ((System.Windows.Controls.Grid)(this.FindName("DragTriggerArea")));
            this.LockedIcon = ((System.Windows.Controls.Image)(this.FindName("LockedIcon")));
            this.QuickAction = ((System.Windows.Controls.Image)(this.FindName("QuickAction")));
        }
    }
}

#pragma warning restore 1591
