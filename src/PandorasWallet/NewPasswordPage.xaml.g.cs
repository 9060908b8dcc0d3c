#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class NewPasswordPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.TextBox PasswordTextBox;
        
        internal System.Windows.Controls.TextBlock EnglishMessage1;
        
        internal System.Windows.Controls.TextBlock ItalianMessage1;
        
        internal System.Windows.Controls.CheckBox UpperLowerCasingCheckBox;
        
        internal System.Windows.Controls.CheckBox SymbolsCheckBox;
        
        internal System.Windows.Controls.CheckBox DigitsCheckBox;
        
        internal System.Windows.Controls.TextBlock EnglishMessage2;
        
        internal System.Windows.Controls.TextBlock ItalianMessage2;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/NewPasswordPage.xaml", System.UriKind.Relative));
            this.PasswordTextBox = ((System.Windows.Controls.TextBox)(this.FindName("PasswordTextBox")));
            this.EnglishMessage1 = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage1")));
            this.ItalianMessage1 = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage1")));
            this.UpperLowerCasingCheckBox = ((System.Windows.Controls.CheckBox)(this.FindName("UpperLowerCasingCheckBox")));
            this.SymbolsCheckBox = ((System.Windows.Controls.CheckBox)(this.FindName("SymbolsCheckBox")));
            this.DigitsCheckBox = ((System.Windows.Controls.CheckBox)(this.FindName("DigitsCheckBox")));
            this.EnglishMessage2 = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage2")));
            this.ItalianMessage2 = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage2")));
        }
    }
}

#pragma warning restore 1591
