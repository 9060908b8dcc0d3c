// Stand-in for the Windows Phone SDK: Application (all but LoadComponent), theme resources, MessageBox.
using System.Collections;
using System.Collections.Generic;
using System.Windows.Interop;
using System.Windows.Media;
using PhoneStandIn;

namespace System.Windows
{
    public partial class Application
    {
        public Application()
        {
            Current = this;
            // The stub fills only these seven theme keys, while the phone supplies its full set of
            // theme resources, so a lookup of any other theme key finds nothing here.
            Resources = ThemeResources(Phone.Light);
        }

        public static Application Current { get; internal set; }
        public ResourceDictionary Resources { get; set; }
        public UIElement RootVisual { get; set; }
        public SilverlightHost Host { get; } = new SilverlightHost();
        public IList ApplicationLifetimeObjects { get; } = new List<object>();
        public event EventHandler<ApplicationUnhandledExceptionEventArgs> UnhandledException;

        internal bool RaiseUnhandledException(Exception e)
        {
            var args = new ApplicationUnhandledExceptionEventArgs(e, false);
            UnhandledException?.Invoke(this, args);
            return args.Handled;
        }

        static ResourceDictionary ThemeResources(bool light)
        {
            Color Argb(uint v) => Color.FromArgb((byte)(v >> 24), (byte)(v >> 16), (byte)(v >> 8), (byte)v);
            var r = new ResourceDictionary();
            r["PhoneDarkThemeVisibility"] = light ? Visibility.Collapsed : Visibility.Visible;
            r["PhoneLightThemeVisibility"] = light ? Visibility.Visible : Visibility.Collapsed;
            r["PhoneForegroundBrush"] = new SolidColorBrush(Argb(light ? 0xDE000000 : 0xFFFFFFFF));
            r["PhoneAccentBrush"] = new SolidColorBrush(Argb(0xFF1BA1E2));
            r["PhoneTextBoxForegroundBrush"] = new SolidColorBrush(Argb(light ? 0xDE000000 : 0xFF000000));
            r["PhoneTextBoxReadOnlyBrush"] = new SolidColorBrush(Argb(light ? 0x2E000000u : 0x77000000u));
            r["PhoneContrastBackgroundColor"] = Argb(light ? 0xDE000000 : 0xFFFFFFFF);
            return r;
        }
    }

    public class ApplicationUnhandledExceptionEventArgs : EventArgs
    {
        public ApplicationUnhandledExceptionEventArgs(Exception ex, bool handled) { ExceptionObject = ex; Handled = handled; }
        public Exception ExceptionObject { get; set; }
        public bool Handled { get; set; }
    }

    public enum MessageBoxButton { OK = 0, OKCancel = 1 }

    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }

    /// <summary>Shows the box on the phone and blocks the UI thread until the user answers (ok / cancel).</summary>
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText) => Show(messageBoxText, "", MessageBoxButton.OK);

        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button)
            => Phone.ShowMessageBox(caption, messageBoxText, button);
    }
}

namespace System.Windows.Interop
{
    public class SilverlightHost
    {
        public Settings Settings { get; } = new Settings();
    }

    public class Settings
    {
        /// <summary>
        /// The flag is only stored in this stub; on the phone, setting it shows the frame rate
        /// counters on screen.
        /// </summary>
        public bool EnableFrameRateCounter { get; set; }
    }
}
