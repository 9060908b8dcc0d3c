/*
 * Asks for the current account's password and reports the outcome under the application-wide state
 * key "loginRes", which other pages read through HasResult and GetResult. The IdVerify query value
 * picks the mode: "no" or absent loads the account store with the password hash, and any other
 * value only checks the hash. Failed tries are counted on the account. Outside verify mode,
 * reaching the per-login maximum runs the configured security action: closing the page or deleting
 * the wallet.
 */
using EvdaLor;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using PandorasWallet.Resources;
using PandorasWallet.Security;
using static PandorasWallet.Security.Settings;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using System.Windows.Threading;

namespace PandorasWallet
{
    public partial class LoginPage : PhoneApplicationPage
    {
        /// <summary>
        /// Values stored under "loginRes"; callers compare what GetResult returns against these.
        /// </summary>
        public static readonly String OkResult = "ok";
        public static readonly String FailureResult = "ko";

        private DispatcherTimer _timer;

        /// <summary>
        /// Initializes a new instance of the <see cref="LoginPage"/> class.
        /// </summary>
        public LoginPage()
        {
            InitializeComponent();
        }

        private async void LoginButton_Click(object sender, EventArgs e)
        {
            LoginPasswordBox.IsEnabled = false;
            WaitBar.IsIndeterminate = true;
            WaitPopup.IsOpen = true;

            // A missing IdVerify defaults to "no". The check-only path is taken for any other
            // value, but the tries limit below is skipped only for exactly "yes".
            string idVerify = NavigationContext.QueryString.TryGetValue("IdVerify", "no");

            try
            {
                Account acc = Accounts.Current;
                // Only the hash of the typed password is passed on, and Load or VerifyPassword
                // runs on a worker task so the UI thread is not blocked; a wrong password surfaces
                // as InvalidPasswordException.
                string hash = Cipher.Hash(LoginPasswordBox.Password);

                if (idVerify == "no")
                {
                    await TaskEx.Run(() => acc.Store.Load(hash));
                }
                else
                {
                    await TaskEx.Run(() => acc.VerifyPassword(hash));
                }

                // Success resets the counter, so the next login starts from zero failures.
                Accounts.Current.LoginTries = 0;
                
                SetSuccess();
                NavigationService.GoBack();
            }
            catch (InvalidPasswordException)
            {
                WaitPopup.IsOpen = false;
                WaitBar.IsIndeterminate = false;
                LoginPasswordBox.IsEnabled = true;

                Accounts.Current.LoginTries++;

                // The failure result is recorded before any dialog or navigation, so every exit
                // from this branch reports "ko".
                SetFailure();
                
                // With MaximumTriesPerLogin 5 and DeleteEverything, the 4th failure sets
                // LoginTries to 4 and shows the deletion warning; the 5th reaches 5 and runs
                // HandleMaximumReach. With other actions, no warning comes first.
                if (idVerify != "yes" && Accounts.Current.LoginTries == Accounts.Current.Settings.MaximumTriesPerLogin - 1 && Accounts.Current.Settings.SecurityAction == SecurityActionType.DeleteEverything)
                {
                    MessageBox.Show(AppResources.LoginFailureDeletionWarningMessage, AppResources.LoginFailureDeletionWarningTitle, MessageBoxButton.OK);
                }
                else if (idVerify != "yes" && Accounts.Current.LoginTries >= Accounts.Current.Settings.MaximumTriesPerLogin)
                {
                    HandleMaximumReach();
                }
                else
                {
                    MessageBox.Show(AppResources.LoginFailureMessage, AppResources.LoginFailureTitle, MessageBoxButton.OK);

                    // In verify mode one wrong password closes the page with a failure result
                    // instead of allowing another try.
                    if (idVerify == "yes")
                    {
                        NavigationService.GoBack();
                    }
                    else
                    {
                        LoginPasswordBox.Focus();
                        LoginPasswordBox.SelectAll();
                    }
                }
            }
        }

        /// <summary>
        /// Applies the configured action once the limit is reached. PromptDeletion and unknown
        /// values throw NotSupportedException. For DeleteEverything, the wallet is deleted and
        /// Invalidate runs before the message and the back navigation.
        /// </summary>
        private void HandleMaximumReach()
        {
            switch (Accounts.Current.Settings.SecurityAction)
            {
                case SecurityActionType.CloseApplication:
                    MessageBox.Show(AppResources.LoginFailureMaximumTriesCloseAppMessage, AppResources.LoginFailureMaximumTriesTitle, MessageBoxButton.OK);
                    NavigationService.GoBack();
                    break;
                case SecurityActionType.DeleteEverything:
                    Accounts.Current.Delete();
                    Accounts.Invalidate();
                    MessageBox.Show(AppResources.LoginFailureMaximumTriesWalletDeletedMessage, AppResources.LoginFailureMaximumTriesTitle, MessageBoxButton.OK);
                    NavigationService.GoBack();
                    break;
                case SecurityActionType.PromptDeletion:
                default:
                    throw new NotSupportedException();
            }
        }

        protected override async void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            DataContext = Accounts.Current;
            ApplicationBar.GetButton(0).Text = AppResources.ConfirmButton;

            // If the limit was already reached before arrival, outside verify mode the page
            // records failure and applies the security action after 200 ms without taking any
            // password.
            if (Accounts.Current.LoginTries >= Accounts.Current.Settings.MaximumTriesPerLogin)
            {
                if (NavigationContext.QueryString.TryGetValue("IdVerify", "no") != "yes")
                {
                    await TaskEx.Delay(200);

                    SetFailure();
                    HandleMaximumReach();
                }
            }
            else
            {
                await TaskEx.Delay(200);

                // A failure to take focus is swallowed, so the page still opens.
                try
                {
                    LoginPasswordBox.Focus();
                }
                catch { }
            }
        }

        /// <summary>
        /// Stops the security timer and leaves the page.
        /// </summary>
        private void SecurityTimer_Tick(object sender, EventArgs e)
        {
            _timer.Stop();
            _timer.Tick -= SecurityTimer_Tick;
            _timer = null;

            NavigationService.GoBack();
        }

        protected override void OnBackKeyPress(System.ComponentModel.CancelEventArgs e)
        {
            // Leaving with back counts as a failed login, so the caller finds a result rather than
            // none; the tries counter is left unchanged.
            base.OnBackKeyPress(e);

            // login fails
            SetFailure();
        }

        /// <summary>
        /// Shortcut for accelerate login (pressing enter button).
        /// </summary>
        private void LoginPasswordBox_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                LoginButton_Click(sender, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Sets login page navigation parameters.
        /// </summary>
        private static void SetSuccess()
        {
            PhoneApplicationService.Current.State["loginRes"] = OkResult;
        }

        /// <summary>
        /// Sets login page navigation parameters.
        /// </summary>
        private static void SetFailure()
        {
            PhoneApplicationService.Current.State["loginRes"] = FailureResult;
        }

        /// <summary>
        /// Gets a value that indicates if login page has a result.
        /// </summary>
        public static Boolean HasResult
        {
            // Callers check this before GetResult, because GetResult reads the key with the
            // indexer, which fails when no result is stored.
            get { return PhoneApplicationService.Current.State.ContainsKey("loginRes"); }
        }

        /// <summary>
        /// Gets login result.
        /// </summary>
        public static String GetResult()
        {
            // Reading removes the entry, so each result is consumed once and a later visit starts
            // without one.
            String result = (String)PhoneApplicationService.Current.State["loginRes"];
            PhoneApplicationService.Current.State.Remove("loginRes");

            return result;
        }
        
        private void LoginPasswordBox_GotFocus(object sender, RoutedEventArgs e)
        {
            // Selecting the whole password on focus lets a retry replace it by typing.
            LoginPasswordBox.SelectAll();
        }
    }
}
