using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Marketplace;
using Microsoft.Phone.Shell;
using PandorasWallet.Resources;
using PandorasWallet.Security;

namespace PandorasWallet
{
    public partial class App : Application
    {
        private bool _errorShown;
        public PhoneApplicationFrame RootFrame { get; private set; }
        private bool phoneApplicationInitialized;

        public App()
        {
            // Global handler for uncaught exceptions. 
            UnhandledException += Application_UnhandledException;

            // Show graphics profiling information while debugging.
            if (Debugger.IsAttached)
            {
                // Display the current frame rate counters.
                Application.Current.Host.Settings.EnableFrameRateCounter = true;
            }

            // Standard Silverlight initialization
            InitializeComponent();

            // Phone-specific initialization
            InitializePhoneApplication();
        }

        #region Application Launching/Closing/...

        // Code to execute when the application is launching (eg, from Start)
        // This code will not execute when the application is reactivated
        private void Application_Launching(object sender, LaunchingEventArgs e)
        {
        }

        // Code to execute when the application is activated (brought to foreground)
        // This code will not execute when the application is first launched
        private void Application_Activated(object sender, ActivatedEventArgs e)
        {
            // The account name is the only key used to find the open account again after the app
            // was suspended; without it the user returns logged out.
            string accountName = PhoneApplicationService.Current.State.TryGetValue<string>("CurrentAccount", null);
            if (accountName != null)
            {
                Accounts.Current = Accounts.Find(accountName);
                DateTime timestamp = PhoneApplicationService.Current.State.TryGetValue<DateTime>("Timestamp", DateTime.MinValue);

                // A missing timestamp reads as DateTime.MinValue, so the idle check is skipped and
                // the account stays open.
                if (Accounts.Current.Settings.AutoClose && timestamp > DateTime.MinValue)
                {
                    // Example: with IdleMinutes of 5, a return 6 minutes after suspension is over
                    // the limit and locks the account, while a return after exactly 5 minutes does
                    // not.
                    if ((DateTime.Now - timestamp).TotalMinutes > Accounts.Current.Settings.IdleMinutes)
                    {
                        // Locked means logged out: opening the wallet asks for its password again.
                        Accounts.Current.Logout();
                        // Removing the stored password here keeps the load step below from
                        // reopening the store that was just locked.
                        Accounts.Current = null;
                        PhoneApplicationService.Current.State.Remove("CurrentPwd");
                    }
                }

                // The password is read only after the idle check, so it is null whenever the
                // account was locked above.
                var password = PhoneApplicationService.Current.State.TryGetValue<string>("CurrentPwd", null);

                if (password != null)
                {
                    // This step reloads the store contents, which are not kept in the saved state;
                    // only the name, password and timestamp are stored.
                    Accounts.Current.Store.Load(password);
                }
            }
        }

        // Code to execute when the application is deactivated (sent to background)
        // This code will not execute when the application is closing
        private void Application_Deactivated(object sender, DeactivatedEventArgs e)
        {
            // The three values are written or removed together, so a later activation never sees a
            // timestamp or password left over from an account that has since been closed.
            if (Accounts.Current != null)
            {
                PhoneApplicationService.Current.State["CurrentAccount"] = Accounts.Current.Name;
            }
            else
            {
                PhoneApplicationService.Current.State.Remove("CurrentAccount");
            }

            if (Accounts.Current != null)
            {
                PhoneApplicationService.Current.State["CurrentPwd"] = Accounts.Current.Store.Password;
            }
            else
            {
                PhoneApplicationService.Current.State.Remove("CurrentPwd");
            }

            if (Accounts.Current != null)
            {
                // Local time is stored here and compared with DateTime.Now on activation, so both
                // sides of the idle test use the same clock.
                PhoneApplicationService.Current.State["Timestamp"] = DateTime.Now;
            }
            else
            {
                PhoneApplicationService.Current.State.Remove("Timestamp");
            }
        }

        // Code to execute when the application is closing (eg, user hit Back)
        // This code will not execute when the application is deactivated
        private void Application_Closing(object sender, ClosingEventArgs e)
        {
        }

        #endregion
        #region Logic

        // Code to execute if a navigation fails
        private void RootFrame_NavigationFailed(object sender, NavigationFailedEventArgs e)
        {
            if (Debugger.IsAttached)
            {
                // A navigation has failed; break into the debugger
                Debugger.Break();
            }
        }

        /// <summary>
        /// The list is built once on first request and the same instance is returned for the life
        /// of the process.
        /// </summary>
        private static List<DynamicIcon> _dynamicIcons;

        /// <summary>
        /// The order of the list is the order in which the icons are offered to the user.
        /// </summary>
        public static IEnumerable<DynamicIcon> GetDynamicIcons()
        {
            if (_dynamicIcons == null)
            {
                _dynamicIcons = new List<DynamicIcon>();
                _dynamicIcons.Add(new DynamicIcon("images/items/bank.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/bomb.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/bone.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/book 2.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/book.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/butterfly.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/clouds.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/coffee.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/credit card.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/diamond.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/disk.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/duck.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/facebook.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/gmail.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/google.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/home.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/item.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/mail.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/mail2.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/money.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/msn.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/myspace.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/notes.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/paperclip.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/pc.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/phone.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/picture.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/plane.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/poison.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/radiation.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/reddit.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/sim.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/snowflake.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/software.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/stop.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/tag.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/twitter 2.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/twitter.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/vault.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/web 2.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/web.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/wifi.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/yahoo.png"));
                _dynamicIcons.Add(new DynamicIcon("images/items/yield.png"));
            }
            return _dynamicIcons;
        }

        // Code to execute on Unhandled Exceptions
        private void Application_UnhandledException(object sender, ApplicationUnhandledExceptionEventArgs e)
        {
            if (Debugger.IsAttached)
            {
                // An unhandled exception has occurred; break into the debugger
                Debugger.Break();
            }

            // Only the first unhandled exception shows a message; later ones return at once so the
            // user is not shown a series of dialogs.
            if (_errorShown)
            {
                return;
            }

            _errorShown = true;

            MessageBox.Show(AppResources.GenericErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
        }

        public static bool IsTrial
        {
            get
            {
                // The license is queried again on each read, so the value can change while the app
                // runs.
                var li = new LicenseInformation();
                return li.IsTrial();
            }
        }

        #endregion
        #region Phone Initialization

        // Do not add any additional code to this method
        private void InitializePhoneApplication()
        {
            // The guard keeps a second call from creating another frame and attaching the handlers
            // twice.
            if (phoneApplicationInitialized)
                return;

            // Create the frame but don't set it as RootVisual yet; this allows the splash
            // screen to remain active until the application is ready to render.
            RootFrame = new TransitionFrame();
            // The root visual is set only after the first navigation completes, which keeps the
            // splash screen up until a page can render.
            RootFrame.Navigated += CompleteInitializePhoneApplication;

            // Handle navigation failures
            RootFrame.NavigationFailed += RootFrame_NavigationFailed;

            phoneApplicationInitialized = true;
        }

        // Do not add any additional code to this method
        private void CompleteInitializePhoneApplication(object sender, NavigationEventArgs e)
        {
            // Set the root visual to allow the application to render
            if (RootVisual != RootFrame)
            {
                RootVisual = RootFrame;

            }

            // Remove this handler since it is no longer needed
            RootFrame.Navigated -= CompleteInitializePhoneApplication;
        }
        #endregion

        public static string GetContrastColorName()
        {
            // The theme resource decides the contrast name: "white" on a dark theme and "black"
            // otherwise.
            if ((Visibility)Current.Resources["PhoneDarkThemeVisibility"] == Visibility.Visible)
                return "white";
            else
                return "black";
        }
    }
}
