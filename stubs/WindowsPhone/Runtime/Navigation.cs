// Stand-in for the Windows Phone SDK: navigation, pages and the phone's frame.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Windows.Threading;
using Microsoft.Phone.Shell;

namespace System.Windows.Navigation
{
    public enum NavigationMode { New, Back, Forward, Refresh, Reset }

    public class NavigationEventArgs : EventArgs
    {
        public NavigationEventArgs(object content, Uri uri, NavigationMode mode = NavigationMode.New) { Content = content; Uri = uri; NavigationMode = mode; }
        public object Content { get; }
        public Uri Uri { get; }
        public NavigationMode NavigationMode { get; }
    }

    public delegate void NavigatedEventHandler(object sender, NavigationEventArgs e);

    public class NavigationFailedEventArgs : EventArgs
    {
        public NavigationFailedEventArgs(Uri uri, Exception error) { Uri = uri; Exception = error; }
        public Uri Uri { get; }
        public Exception Exception { get; }
        public bool Handled { get; set; }
    }

    public delegate void NavigationFailedEventHandler(object sender, NavigationFailedEventArgs e);

    /// <summary>The page's query string: url-decoded, each part split at its first '=' (no '=': empty value).</summary>
    public sealed class NavigationContext
    {
        internal NavigationContext(string query)
        {
            foreach (var part in query.Split('&', StringSplitOptions.RemoveEmptyEntries))
            {
                int i = part.IndexOf('=');
                QueryString[Uri.UnescapeDataString(i < 0 ? part : part.Substring(0, i))] = i < 0 ? "" : Uri.UnescapeDataString(part.Substring(i + 1));
            }
        }

        public IDictionary<string, string> QueryString { get; } = new Dictionary<string, string>();
    }

    public sealed class NavigationService
    {
        readonly Microsoft.Phone.Controls.PhoneApplicationFrame _frame;

        internal NavigationService(Microsoft.Phone.Controls.PhoneApplicationFrame frame) { _frame = frame; }

        public bool Navigate(Uri source) => _frame.Navigate(source);
        public void GoBack() => _frame.GoBack();
    }
}

namespace System.Windows.Controls
{
    public class Page : UserControl
    {
        internal Uri Source;

        public NavigationService NavigationService { get; internal set; }
        public NavigationContext NavigationContext { get; internal set; }

        /// <summary>
        /// This stub's Page has no OnNavigatingFrom, so a page cannot cancel a navigation here as
        /// it can on the phone.
        /// </summary>
        protected virtual void OnNavigatedTo(NavigationEventArgs e) { }
        protected virtual void OnNavigatedFrom(NavigationEventArgs e) { }

        internal void RaiseNavigatedTo(NavigationEventArgs e) => OnNavigatedTo(e);
        internal void RaiseNavigatedFrom(NavigationEventArgs e) => OnNavigatedFrom(e);
    }
}

namespace Microsoft.Phone.Controls
{
    public enum PageOrientation { None = 0, Portrait = 1, Landscape = 2, PortraitUp = 5, PortraitDown = 9, LandscapeLeft = 18, LandscapeRight = 34 }

    public enum SupportedPageOrientation { Portrait = 1, Landscape = 2, PortraitOrLandscape = 3 }

    public class OrientationChangedEventArgs : EventArgs
    {
        public OrientationChangedEventArgs(PageOrientation orientation) { Orientation = orientation; }
        public PageOrientation Orientation { get; }
    }

    public class PhoneApplicationPage : Page
    {
        public IDictionary<string, object> State { get; } = new Dictionary<string, object>();
        public IApplicationBar ApplicationBar { get; set; }
        public PageOrientation Orientation { get; set; } = PageOrientation.PortraitUp;
        public SupportedPageOrientation SupportedOrientations { get; set; }
        public event EventHandler<CancelEventArgs> BackKeyPress;

        protected virtual void OnBackKeyPress(CancelEventArgs e) { }
        /// <summary>
        /// This stub never calls it, because the page's orientation stays fixed; on the phone it
        /// runs when the device is turned.
        /// </summary>
        protected virtual void OnOrientationChanged(OrientationChangedEventArgs e) { }

        /// <summary>The back key: OnBackKeyPress, then the BackKeyPress handlers; true when cancelled.</summary>
        internal bool RaiseBackKeyPress()
        {
            var e = new CancelEventArgs();
            OnBackKeyPress(e);
            BackKeyPress?.Invoke(this, e);
            return e.Cancel;
        }
    }

    /// <summary>The phone's frame: registers with the phone; navigations run one at a time on the UI thread
    /// (one asked for during another waits in the queue); the back stack keeps the live pages.</summary>
    public class PhoneApplicationFrame : ContentControl
    {
        readonly Stack<Page> _backStack = new Stack<Page>();
        readonly NavigationService _service;

        public PhoneApplicationFrame()
        {
            _service = new NavigationService(this);
            PhoneStandIn.Phone.Frame = this;
        }

        public event NavigatedEventHandler Navigated;
        public event NavigationFailedEventHandler NavigationFailed;

        public bool Navigate(Uri source)
        {
            Dispatcher.Main.BeginInvoke(() => Go(source));
            return true;
        }

        public void GoBack() => Dispatcher.Main.BeginInvoke(Back);

        void Go(Uri uri)
        {
            string s = uri.OriginalString, path = s.Split('?')[0];
            Type type = XamlResources.ClassOf(path);
            if (type == null)
            {
                var failed = new NavigationFailedEventArgs(uri, new InvalidOperationException("No page at " + path));
                NavigationFailed?.Invoke(this, failed);
                if (failed.Handled) return;
                throw failed.Exception;
            }
            var page = (Page)PhoneStandIn.Phone.Create(type);
            page.Source = uri;
            page.NavigationService = _service;
            page.NavigationContext = new NavigationContext(s.Length > path.Length ? s.Substring(path.Length + 1) : "");
            if (Content is Page old)
            {
                old.RaiseNavigatedFrom(new NavigationEventArgs(page, uri));
                _backStack.Push(old);
            }
            Enter(page, NavigationMode.New);
        }

        /// <summary>Returns to the previous page instance; with none, the app ends.</summary>
        internal void Back()
        {
            // With an empty back stack this stub closes the app, also when the app itself calls
            // GoBack; the SDK's GoBack throws InvalidOperationException then, and only the
            // hardware back key leaves the app.
            if (_backStack.Count == 0)
            {
                PhoneStandIn.Phone.Close();
                return;
            }
            var page = _backStack.Pop();
            (Content as Page)?.RaiseNavigatedFrom(new NavigationEventArgs(page, page.Source, NavigationMode.Back));
            Enter(page, NavigationMode.Back);
        }

        void Enter(Page page, NavigationMode mode)
        {
            var e = new NavigationEventArgs(page, page.Source, mode);
            Content = page;
            Navigated?.Invoke(this, e);
            page.RaiseNavigatedTo(e);
            Screen.Show(page);
        }
    }

    public class TransitionFrame : PhoneApplicationFrame { }
}
