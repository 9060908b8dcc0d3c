/*
 * Lets the user enter a new account password, optionally scramble it with random letter casing,
 * symbol and digit substitutions, and report the outcome to the calling page through the
 * application-wide state key "changePwdRes". On arrival, an authenticated account with no pending
 * login result is first sent to the login page for identity verification; a failed login there
 * sends the user straight back. The OK button hashes the typed text and changes the store password
 * to it, while Cancel and the hardware back key record failure. Callers check HasResult and then
 * GetResult, which consumes the value so it is read only once.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;
using PandorasWallet.Security;
using PandorasWallet.Resources;
using System.Threading;
using EvdaLor;

namespace PandorasWallet
{
    public partial class NewPasswordPage : PhoneApplicationPage
    {
        /// <summary>
        /// One generator shared by all the static transforms, so each press of Transform gives a
        /// fresh random outcome.
        /// </summary>
        private static Random _rnd = new Random();
        public static readonly String OkResult = "ok";
        public static readonly String FailureResult = "ko";

        public NewPasswordPage()
        {
            InitializeComponent();
        }

        private void OkButton_Click(object sender, EventArgs e)
        {
            Account curr = Accounts.Current;
            // The store keeps a hash, not the text, and OK can only be pressed with non-empty text
            // because the TextChanged handler disables it otherwise.
            curr.Store.ChangePassword(curr.Store.Password, Cipher.Hash(PasswordTextBox.Text));

            SetSuccess();
            NavigationService.GoBack();
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            SetFailure();
            MessageBox.Show(AppResources.EmptyNewPasswordErrorMessage, AppResources.WeAreSorry, MessageBoxButton.OK);
            NavigationService.GoBack();
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            base.OnNavigatedFrom(e);
            // Keeps the typed text in page state so it can be put back when the page is shown
            // again.
            State["psw"] = PasswordTextBox.Text;
        }

        protected override void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);

            if (LoginPage.HasResult)
            {
                // GetResult also removes the login result, so a later visit to this page starts
                // the verification afresh.
                if (LoginPage.GetResult() == LoginPage.FailureResult) NavigationService.GoBack();
            }
            else
            {
                if (Accounts.Current.IsAuthenticated)
                {
                    // On return, LoginPage.HasResult is true, so this branch is skipped and only
                    // the failure check runs.
                    NavigationService.Navigate(new Uri("/LoginPage.xaml?IdVerify=yes", UriKind.Relative));
                }
                else PasswordTextBox.Text = State.TryGetValue<String>("psw", String.Empty);
            }

            ApplicationBar.GetButton(0).Text = AppResources.DoneButton;
            ApplicationBar.GetButton(1).Text = AppResources.CancelButton;


            // The UI language picks which pair of help messages is shown; any language other than
            // Italian gets the English pair.
            switch (Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName)
            {
                case "it":
                    ItalianMessage1.Visibility = System.Windows.Visibility.Visible;
                    ItalianMessage2.Visibility = System.Windows.Visibility.Visible;
                    break;
                default:
                    EnglishMessage1.Visibility = System.Windows.Visibility.Visible;
                    EnglishMessage2.Visibility = System.Windows.Visibility.Visible;
                    break;
            }

            
        }

        /// <summary>
        /// The user's own text before any transform, so repeated presses start again from it
        /// instead of compounding earlier random changes; user edits clear it.
        /// </summary>
        private String _originalPwd; 
        private void TransformButton_Click(object sender, RoutedEventArgs e)
        {
            if (_originalPwd == null) _originalPwd = PasswordTextBox.Text;
            String transformed = _originalPwd;

            if (UpperLowerCasingCheckBox.IsChecked.Value)
            {
                transformed = ApplyLetterCasingTrasform(transformed);
            }

            if (SymbolsCheckBox.IsChecked.Value)
            {
                transformed = ApplySymbolsTrasform(transformed);
            }

            if (DigitsCheckBox.IsChecked.Value)
            {
                transformed = ApplyDigitsTrasform(transformed);
            }

            // The handler is detached so that setting the text from code does not clear
            // _originalPwd or count as a user edit.
            PasswordTextBox.TextChanged -= PasswordTextBox_TextChanged;
            PasswordTextBox.Text = transformed;
            PasswordTextBox.TextChanged += PasswordTextBox_TextChanged;
        }

        /// <summary>
        /// Lowercases everything, then flips a coin for each character, e.g. "Dog" becomes "dog"
        /// and may come out as "dOg" or "DoG".
        /// </summary>
        private static String ApplyLetterCasingTrasform(String text)
        {
            String result = "";
            foreach (Char c in text.ToLower())
            {
                result += _rnd.NextBoolean() ? c : Char.ToUpper(c);
            }

            return result;
        }

        private static String ApplySymbolsTrasform(String text)
        {
            Dictionary<Char, Char> symbols = GetSymbols();
            String result = "";
            
            foreach (Char c in text)
            {
                // Each mapped character is swapped with a 50% chance on its own; unmapped
                // characters pass through unchanged.
                result += _rnd.NextBoolean() ? symbols.TryGetValue(c, c) : c;
            }

            // Whole-word swaps run after the character pass and are all-or-nothing for the string,
            // e.g. "cats" may become "c@s" or "c@$".
            if (_rnd.NextBoolean()) result = result.Replace("at", "@");
            if (_rnd.NextBoolean()) result = result.Replace("and", "&");

            return result;
        }

        private static Dictionary<Char, Char> GetSymbols()
        {
            Dictionary<Char, Char> symbols = new Dictionary<char, char>();

            symbols.Add('i', '!');
            symbols.Add('s', '$');

            return symbols;
        }

        /// <summary>
        /// For each number word, one coin flip decides whether every occurrence of it is replaced,
        /// e.g. "onetwo" may become "1two", "one2" or "12".
        /// </summary>
        private static String ApplyDigitsTrasform(String text)
        {
            Dictionary<String, String> digits = GetDigits();
            String res = text;

            foreach (String word in digits.Keys)
            {
                res = _rnd.NextBoolean() ? res.Replace(word, digits[word]) : res;
            }

            return res;
        }

        private static Dictionary<String, String> GetDigits()
        {
            Dictionary<String, String> digits = new Dictionary<string, string>();

            // Number words follow the UI language; the English table also maps "ate" to 8.
            switch (Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName)
            {
                case "it":
                    digits.Add("uno", "1");
                    digits.Add("due", "2");
                    digits.Add("tre", "3");
                    digits.Add("quattro", "4");
                    digits.Add("cinque", "5");
                    digits.Add("sei", "6");
                    digits.Add("sette", "7");
                    digits.Add("otto", "8");
                    digits.Add("nove", "9");
                    digits.Add("zero", "0");
                    break;
                default:
                    digits.Add("one", "1");
                    digits.Add("two", "2");
                    digits.Add("three", "3");
                    digits.Add("four", "4");
                    digits.Add("five", "5");
                    digits.Add("six", "6");
                    digits.Add("seven", "7");
                    digits.Add("eight", "8");
                    digits.Add("nine", "9");
                    digits.Add("zero", "0");
                    digits.Add("ate", "8");
                    break;
            }

            return digits;
        }

        private void PasswordTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Any user edit makes the new text the base for the next transform.
            _originalPwd = null;
            ((Microsoft.Phone.Shell.ApplicationBarIconButton)this.ApplicationBar.Buttons[0]).IsEnabled = !String.IsNullOrEmpty(PasswordTextBox.Text);
        }

        #region Result infrastructure
        protected override void OnBackKeyPress(CancelEventArgs e)
        {
            // Leaving with the back key counts as failure, so the caller always finds a result.
            base.OnBackKeyPress(e);
            SetFailure();
        }

        private static void SetSuccess()
        {
            PhoneApplicationService.Current.State["changePwdRes"] = OkResult;
        }

        private static void SetFailure()
        {
            PhoneApplicationService.Current.State["changePwdRes"] = FailureResult;
        }

        public static bool HasResult
        {
            get { return PhoneApplicationService.Current.State.ContainsKey("changePwdRes"); }
        }

        public static String GetResult()
        {
            // Call only after HasResult is true; the key is removed right after reading so one
            // result is consumed once.
            String res = (String)PhoneApplicationService.Current.State["changePwdRes"];

            PhoneApplicationService.Current.State.Remove("changePwdRes");

            return res;
        }
        #endregion
    }
}
