#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class SettingsPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.Primitives.Popup WaitPopup;
        
        internal Microsoft.Phone.Controls.PerformanceProgressBar WaitBar;
        
        internal Microsoft.Phone.Controls.Pivot RootPivot;
        
        internal System.Windows.Controls.Image AccountImage;
        
        internal System.Windows.Controls.TextBox AccountName;
        
        internal System.Windows.Controls.TextBlock EnglishMessage1;
        
        internal System.Windows.Controls.TextBlock ItalianMessage1;
        
        internal Microsoft.Phone.Controls.ListPicker TriesListPicker;
        
        internal Microsoft.Phone.Controls.ListPicker SecurityActionsList;
        
        internal System.Windows.Controls.TextBlock EnglishMessage2;
        
        internal System.Windows.Controls.TextBlock ItalianMessage2;
        
        internal Microsoft.Phone.Controls.ToggleSwitch SecurityIdleSwitch;
        
        internal Microsoft.Phone.Controls.ListPicker IdleListPicker;
        
        internal System.Windows.Controls.TextBlock EnglishMessage3;
        
        internal System.Windows.Controls.TextBlock ItalianMessage3;
        
        internal System.Windows.Controls.TextBlock EnglishMessage4;
        
        internal System.Windows.Controls.TextBlock ItalianMessage4;
        
        internal Microsoft.Phone.Controls.ToggleSwitch SkyDriveSwitch;
        
        internal System.Windows.Controls.TextBlock EnglishMessage5;
        
        internal System.Windows.Controls.TextBlock ItalianMessage5;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/SettingsPage.xaml", System.UriKind.Relative));
            this.WaitPopup = ((System.Windows.Controls.Primitives.Popup)(this.FindName("WaitPopup")));
            this.WaitBar = ((Microsoft.Phone.Controls.PerformanceProgressBar)(this.FindName("WaitBar")));
            this.RootPivot = ((Microsoft.Phone.Controls.Pivot)(this.FindName("RootPivot")));
            this.AccountImage = ((System.Windows.Controls.Image)(this.FindName("AccountImage")));
            this.AccountName = ((System.Windows.Controls.TextBox)(this.FindName("AccountName")));
            this.EnglishMessage1 = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage1")));
            this.ItalianMessage1 = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage1")));
            this.TriesListPicker = ((Microsoft.Phone.Controls.ListPicker)(this.FindName("TriesListPicker")));
            this.SecurityActionsList = ((Microsoft.Phone.Controls.ListPicker)(this.FindName("SecurityActionsList")));
            this.EnglishMessage2 = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage2")));
            this.ItalianMessage2 = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage2")));
            this.SecurityIdleSwitch = ((Microsoft.Phone.Controls.ToggleSwitch)(this.FindName("SecurityIdleSwitch")));
            this.IdleListPicker = ((Microsoft.Phone.Controls.ListPicker)(this.FindName("IdleListPicker")));
            this.EnglishMessage3 = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage3")));
            this.ItalianMessage3 = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage3")));
            this.EnglishMessage4 = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage4")));
            this.ItalianMessage4 = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage4")));
            this.SkyDriveSwitch = ((Microsoft.Phone.Controls.ToggleSwitch)(this.FindName("SkyDriveSwitch")));
            this.EnglishMessage5 = ((System.Windows.Controls.TextBlock)(this.FindName("EnglishMessage5")));
            this.ItalianMessage5 = ((System.Windows.Controls.TextBlock)(this.FindName("ItalianMessage5")));
        }
    }
}

#pragma warning restore 1591
