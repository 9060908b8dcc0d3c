#pragma warning disable 1591

namespace PandorasWallet {
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media.Animation;
    using Microsoft.Phone.Controls;
    
    
    public partial class MainPage : Microsoft.Phone.Controls.PhoneApplicationPage {
        
        internal System.Windows.Controls.Primitives.Popup WaitPopup;
        
        internal Microsoft.Phone.Controls.PerformanceProgressBar WaitBar;
        
        internal Microsoft.Phone.Controls.Pivot RootPivot;
        
        internal System.Windows.Controls.ScrollViewer FoldersMapScroller;
        
        internal PandorasWallet.FolderNavigator FolderMap;
        
        internal System.Windows.Controls.ListBox StoreList;
        
        internal System.Windows.Controls.TextBlock NoItemsMessage1English;
        
        internal System.Windows.Controls.TextBlock NoItemsMessage2English;
        
        internal System.Windows.Controls.TextBlock NoItemsMessage1Italian;
        
        internal System.Windows.Controls.TextBlock NoItemsMessage2Italian;
        
        internal Microsoft.Phone.Controls.PivotItem FavouritesPivot;
        
        internal System.Windows.Controls.ListBox FavouritesList;
        
        internal System.Windows.Controls.TextBlock NoFavouritesEnglish;
        
        internal System.Windows.Controls.TextBlock NoFavouritesItalian;
        
        internal Microsoft.Phone.Controls.PivotItem SearchPivot;
        
        internal System.Windows.Controls.ListBox SearchList;
        
        internal System.Windows.Controls.Grid SearchGrid;
        
        internal System.Windows.Controls.TextBox SearchTextBox;
        
        internal Microsoft.Phone.Controls.PerformanceProgressBar SearchProgressBar;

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
            System.Windows.Application.LoadComponent(this, new System.Uri("/PandorasWallet;component/MainPage.xaml", System.UriKind.Relative));
            this.WaitPopup = ((System.Windows.Controls.Primitives.Popup)(this.FindName("WaitPopup")));
            this.WaitBar = ((Microsoft.Phone.Controls.PerformanceProgressBar)(this.FindName("WaitBar")));
            this.RootPivot = ((Microsoft.Phone.Controls.Pivot)(this.FindName("RootPivot")));
            this.FoldersMapScroller = ((System.Windows.Controls.ScrollViewer)(this.FindName("FoldersMapScroller")));
            this.FolderMap = ((PandorasWallet.FolderNavigator)(this.FindName("FolderMap")));
            this.StoreList = ((System.Windows.Controls.ListBox)(this.FindName("StoreList")));
            this.NoItemsMessage1English = ((System.Windows.Controls.TextBlock)(this.FindName("NoItemsMessage1English")));
            this.NoItemsMessage2English = ((System.Windows.Controls.TextBlock)(this.FindName("NoItemsMessage2English")));
            this.NoItemsMessage1Italian = ((System.Windows.Controls.TextBlock)(this.FindName("NoItemsMessage1Italian")));
            this.NoItemsMessage2Italian = ((System.Windows.Controls.TextBlock)(this.FindName("NoItemsMessage2Italian")));
            this.FavouritesPivot = ((Microsoft.Phone.Controls.PivotItem)(this.FindName("FavouritesPivot")));
            this.FavouritesList = ((System.Windows.Controls.ListBox)(this.FindName("FavouritesList")));
            this.NoFavouritesEnglish = ((System.Windows.Controls.TextBlock)(this.FindName("NoFavouritesEnglish")));
            this.NoFavouritesItalian = ((System.Windows.Controls.TextBlock)(this.FindName("NoFavouritesItalian")));
            this.SearchPivot = ((Microsoft.Phone.Controls.PivotItem)(this.FindName("SearchPivot")));
            this.SearchList = ((System.Windows.Controls.ListBox)(this.FindName("SearchList")));
            this.SearchGrid = ((System.Windows.Controls.Grid)(this.FindName("SearchGrid")));
            this.SearchTextBox = ((System.Windows.Controls.TextBox)(this.FindName("SearchTextBox")));
            this.SearchProgressBar = ((Microsoft.Phone.Controls.PerformanceProgressBar)(this.FindName("SearchProgressBar")));
        }
    }
}

#pragma warning restore 1591
