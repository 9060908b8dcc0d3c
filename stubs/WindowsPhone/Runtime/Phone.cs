// Stand-in for the Windows Phone SDK: the phone itself, driven by the console phone (stubs/PhoneHost) and the tests.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.IsolatedStorage;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.ExceptionServices;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Navigation;
using System.Windows.Threading;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Marketplace;
using Microsoft.Phone.Shell;
using Microsoft.Phone.Tasks;
using Ui = System.Windows.Screen;

namespace PhoneStandIn
{
    /// <summary>The phone: starts the app and does what the user does. Each command runs on the UI thread, then
    /// the phone waits until the app is idle and returns the screen. One phone per process at a time.</summary>
    public sealed class Phone
    {
        internal static PhoneApplicationFrame Frame;
        internal static bool Light;
        internal static string PicturesFolder;
        static readonly List<string> _log = new List<string>();
        static readonly Uri External = new Uri("app://external/");
        static Box _box;
        static PhotoChooserTask _chooser;
        static bool _started, _ended, _away;
        static Exception _error;
        int _shown;

        static System.Windows.Controls.Page Current => Frame?.Content as System.Windows.Controls.Page;

        Phone() { }

        public static string DefaultPicturesFolder =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PhoneStandIn", "Pictures");

        /// <summary>Starts the app as the phone does: a new UI thread, App, Launching, the manifest's start page
        /// (with ?token=NAME as the photo hub does). fresh: factory reset, the app's isolated store emptied first.</summary>
        public static Phone Start(Assembly app, string token = null, bool light = false, string picturesDir = null, bool fresh = false)
        {
            string startPage = StartPage(app);
            var dispatcher = Dispatcher.StartNew();
            Ui.Reset();
            Frame = null;
            _box = null;
            _chooser = null;
            _ended = _away = false;
            _error = null;
            lock (_log) _log.Clear();
            Light = light;
            PicturesFolder = picturesDir ?? DefaultPicturesFolder;
            Application.Current = null;
            PhoneApplicationService.Current = null;
            LicenseInformation.Reset();
            if (fresh) Wipe();
            if (_started) ResetStatics(app);
            _started = true;
            IsolatedStorageSettings.Reload();
            var phone = new Phone();
            dispatcher.BeginInvoke(() =>
            {
                Create(app.GetTypes().Single(t => t.IsSubclassOf(typeof(Application))));
                PhoneApplicationService.Current?.RaiseLaunching();
                Frame.Navigate(new Uri("/" + startPage + (token == null ? "" : "?token=" + Uri.EscapeDataString(token)), UriKind.Relative));
            });
            phone.Idle();
            return phone;
        }

        public TimeSpan IdleTimeout { get; set; } = TimeSpan.FromSeconds(30);
        public PhoneApplicationPage Page => Frame?.Content as PhoneApplicationPage;
        public string MessageBoxText => _box == null ? null : _box.Caption + "\n" + _box.Text;
        public bool PhotoChooserOpen => _chooser != null;
        public bool Ended => _ended;
        /// <summary>The exception that ended the app, if one did.</summary>
        public Exception Error => _error;
        public IReadOnlyList<string> Log { get { lock (_log) return _log.ToArray(); } }

        /// <summary>The element at an address (x:Name, Name#k, List[row], List[row]/Name) on the current page.</summary>
        public object Find(string address) => OnUi(() => Ui.Find(Page, address));

        /// <summary>Once the app is idle: the page's class, its elements, an open message box or photo chooser, and the
        /// log lines not shown yet.</summary>
        public string Screen()
        {
            var text = new StringBuilder();
            if (_ended) text.AppendLine("app ended");
            else if (!Idle()) text.AppendLine("the app is busy");
            else
            {
                var page = Current;
                text.AppendLine("page " + page?.GetType().FullName);
                if (page != null) text.Append(OnUi(() => Ui.Describe(page)));
                if (text[text.Length - 1] != '\n') text.AppendLine();
                if (_away) text.AppendLine("the app is in the background: activate / quit");
                if (_chooser != null) text.AppendLine("photo chooser open: photo FILE / photo cancel");
                if (_box != null) text.AppendLine($"message box \"{_box.Caption}\"\n  {_box.Text}\n  [ok]" + (_box.Button == MessageBoxButton.OKCancel ? " [cancel]" : ""));
            }
            lock (_log)
                for (; _shown < _log.Count; _shown++) text.AppendLine("log: " + _log[_shown]);
            return text.ToString();
        }

        /// <summary>One command of the console phone (see Run's cases); returns the screen.</summary>
        public string Run(string command)
        {
            string rest = command.Trim();
            string Next()
            {
                rest = rest.TrimStart();
                int i = rest.IndexOf(' ');
                string word = i < 0 ? rest : rest.Substring(0, i);
                rest = i < 0 ? "" : rest.Substring(i + 1);
                return word;
            }
            switch (Next().ToLowerInvariant())
            {
                case "tap": return Tap(Next());
                case "type": { string a = Next(); return Type(a, rest); }
                case "select": { string a = Next(); return Select(a, int.Parse(Next())); }
                case "menu": { string a = Next(); return Menu(a, rest.Trim()); }
                case "drag": { string a = Next(); return Drag(a, double.Parse(Next(), CultureInfo.InvariantCulture)); }
                case "key": { string a = Next(); return Key(a, Enum.Parse<System.Windows.Input.Key>(Next(), true)); }
                case "back": return Back();
                case "appbar": return AppBar(int.Parse(Next()));
                case "appmenu": return AppMenu(int.Parse(Next()));
                case "ok": return Ok();
                case "cancel": return Cancel();
                case "photo": return rest.Trim() == "cancel" ? PhotoCancel() : Photo(rest.Trim());
                case "deactivate": return Deactivate();
                case "activate": return Activate();
                case "quit": return Quit();
                case "screen": return Screen();
                default: throw new ArgumentException("Commands: tap A, type A TEXT, select A N, menu A ITEM, drag A DX, key A KEY, back, appbar N, appmenu N, ok, cancel, photo FILE, photo cancel, deactivate, activate, quit, screen.");
            }
        }

        public string Tap(string address) => Do(address, Ui.Tap);
        public string Type(string address, string text) => Do(address, t => Ui.Type(t, text));
        public string Select(string address, int index) => Do(address, t => Ui.Select(t, index));
        public string Menu(string address, string item) => Do(address, t => Ui.Menu(t, item));
        public string Drag(string address, double dx) => Do(address, t => Ui.Drag(t, dx));
        public string Key(string address, System.Windows.Input.Key key) => Do(address, t => Ui.Key(t, key));
        public string AppBar(int index) => Do(null, _ => Ui.AppBar(Page, index));
        public string AppMenu(int index) => Do(null, _ => Ui.AppMenu(Page, index));

        /// <summary>The back key: OnBackKeyPress and BackKeyPress; not cancelled, the frame goes back (from the
        /// first page the app ends). With the photo chooser open it cancels the chooser; with the keyboard open (a
        /// text or password box has the focus) it closes the keyboard: the box loses the focus, the page stays.</summary>
        public string Back()
        {
            if (_chooser != null && !_ended) return PhotoCancel();
            Ready();
            return Act(() =>
            {
                if (System.Windows.Controls.Control.Focused is System.Windows.Controls.TextBox { IsReadOnly: false } or System.Windows.Controls.PasswordBox)
                    System.Windows.Controls.Control.Blur();
                else if (!(Frame.Content is PhoneApplicationPage page && page.RaiseBackKeyPress())) Frame.Back();
            });
        }

        public string Ok() => Answer(MessageBoxResult.OK);
        public string Cancel() => Answer(MessageBoxResult.Cancel);

        public string Photo(string file)
        {
            var task = OpenChooser();
            var photo = new MemoryStream(File.ReadAllBytes(file));
            return CloseChooser(task, new PhotoResult { TaskResult = TaskResult.OK, ChosenPhoto = photo });
        }

        public string PhotoCancel() => CloseChooser(OpenChooser(), new PhotoResult { TaskResult = TaskResult.Cancel });

        /// <summary>The user leaves the app: OnNavigatedFrom, Deactivated, settings saved; the process stays.</summary>
        public string Deactivate()
        {
            Ready();
            _away = true;
            return Act(() => LeavePage(),
                () => PhoneApplicationService.Current?.RaiseDeactivated(),
                IsolatedStorageSettings.SaveIfLoaded);
        }

        /// <summary>The user comes back: Activated, then the page's OnNavigatedTo.</summary>
        public string Activate()
        {
            if (_ended || !_away) throw new InvalidOperationException("The app is not in the background.");
            _away = false;
            return Act(() => PhoneApplicationService.Current?.RaiseActivated(), ReturnToPage);
        }

        /// <summary>The app closes: OnNavigatedFrom (unless in the background), Closing, settings saved.</summary>
        public string Quit()
        {
            if (_ended) return Screen();
            if (_box != null) throw new InvalidOperationException("A message box is open: answer it with ok or cancel.");
            bool away = _away;
            return Act(() => Close(!away));
        }

        // --- the phone's side of the SDK types ---

        internal static object Create(System.Type type)
        {
            try { return Activator.CreateInstance(type); }
            catch (TargetInvocationException e) { ExceptionDispatchInfo.Throw(e.InnerException); throw; }
        }

        internal static void Print(string line)
        {
            lock (_log) _log.Add(line);
        }

        /// <summary>An exception escaped the app's code: Application.UnhandledException; not handled, the app ends.</summary>
        internal static void Unhandled(Exception e)
        {
            bool handled = false;
            try { handled = Application.Current?.RaiseUnhandledException(e) == true; }
            catch (Exception) { }
            if (handled) return;
            _error = e;
            Print($"app ended by {e.GetType().Name}: {e.Message}");
            End();
        }

        /// <summary>The app ends as when the user backs out of its first page.</summary>
        internal static void Close(bool leavePage = true)
        {
            if (leavePage) LeavePage(NavigationMode.Back);
            PhoneApplicationService.Current?.RaiseClosing();
            IsolatedStorageSettings.SaveIfLoaded();
            Print("app closed");
            End();
        }

        internal static MessageBoxResult ShowMessageBox(string caption, string text, MessageBoxButton button)
        {
            var dispatcher = Dispatcher.Main;
            if (!dispatcher.CheckAccess()) throw new UnauthorizedAccessException("Invalid cross-thread access.");
            var box = _box = new Box { Caption = caption, Text = text, Button = button };
            dispatcher.Blocked = true;
            box.Answered.Wait();
            return box.Result;
        }

        internal static void OpenPhotoChooser(PhotoChooserTask task)
        {
            if (_chooser != null) throw new InvalidOperationException("The photo chooser is already open.");
            _chooser = task;
            Dispatcher.Main.BeginInvoke(() => LeavePage());
        }

        // --- helpers ---

        sealed class Box
        {
            public string Caption, Text;
            public MessageBoxButton Button;
            public MessageBoxResult Result;
            public readonly ManualResetEventSlim Answered = new ManualResetEventSlim();
        }

        static void End()
        {
            _ended = true;
            Dispatcher.Main.Stop();
        }

        bool Idle() => Dispatcher.Main.WaitIdle(IdleTimeout);

        void Ready()
        {
            if (_ended) throw new InvalidOperationException("The app has ended.");
            if (_box != null) throw new InvalidOperationException("A message box is open: answer it with ok or cancel.");
            if (_chooser != null) throw new InvalidOperationException("The photo chooser is open: photo FILE or photo cancel.");
            if (_away) throw new InvalidOperationException("The app is in the background: activate it first.");
        }

        /// <summary>An input the element cannot take (Screen's InputException) goes to the caller, not to the app.</summary>
        string Do(string address, Action<object> action)
        {
            Ready();
            if (Page == null) throw new InvalidOperationException("No page is shown.");
            object target = address == null ? null : Find(address) ?? throw new ArgumentException("Nothing on screen at " + address);
            Exception refused = null;
            string screen = Act(() => { try { action(target); } catch (Ui.InputException e) { refused = e; } });
            if (refused != null) ExceptionDispatchInfo.Throw(refused);
            return screen;
        }

        /// <summary>Queues each step as its own work item on the UI thread, waits for idle, returns the screen.</summary>
        string Act(params Action[] steps)
        {
            foreach (var step in steps) Dispatcher.Main.BeginInvoke(step);
            Idle();
            return Screen();
        }

        /// <summary>Runs f on the UI thread (directly when that thread waits in a message box or has stopped); its
        /// exceptions go to the caller, not to the app.</summary>
        T OnUi<T>(Func<T> f)
        {
            var dispatcher = Dispatcher.Main;
            if (_ended || dispatcher.Blocked) return f();
            T result = default;
            ExceptionDispatchInfo error = null;
            var done = new ManualResetEventSlim();
            dispatcher.BeginInvoke(() =>
            {
                try { result = f(); }
                catch (Exception e) { error = ExceptionDispatchInfo.Capture(e); }
                finally { done.Set(); }
            });
            if (!done.Wait(IdleTimeout)) throw new TimeoutException("The phone's UI thread is busy.");
            error?.Throw();
            return result;
        }

        string Answer(MessageBoxResult result)
        {
            var box = _box;
            if (_ended || box == null) throw new InvalidOperationException("No message box is open.");
            if (result == MessageBoxResult.Cancel && box.Button == MessageBoxButton.OK) throw new InvalidOperationException("This message box has only OK.");
            _box = null;
            box.Result = result;
            Dispatcher.Main.Blocked = false;
            box.Answered.Set();
            Idle();
            return Screen();
        }

        PhotoChooserTask OpenChooser()
        {
            if (_ended || _chooser == null) throw new InvalidOperationException("The photo chooser is not open.");
            return _chooser;
        }

        /// <summary>Completed with the result, then the page gets OnNavigatedTo again.</summary>
        string CloseChooser(PhotoChooserTask task, PhotoResult result)
        {
            _chooser = null;
            return Act(() => task.RaiseCompleted(result), ReturnToPage);
        }

        /// <summary>The current page is left for outside the app (the start screen, a chooser).</summary>
        static void LeavePage(NavigationMode mode = NavigationMode.New) => Current?.RaiseNavigatedFrom(new NavigationEventArgs(null, External, mode));

        /// <summary>The current page is entered again from outside the app.</summary>
        static void ReturnToPage()
        {
            if (Current is System.Windows.Controls.Page page) page.RaiseNavigatedTo(new NavigationEventArgs(page, page.Source, NavigationMode.Back));
        }

        static string StartPage(Assembly app)
        {
            using var manifest = app.GetManifestResourceStream("Properties/WMAppManifest.xml")
                ?? throw new InvalidOperationException("The app has no embedded Properties/WMAppManifest.xml.");
            return (string)System.Xml.Linq.XDocument.Load(manifest).Descendants().First(e => e.Name.LocalName == "DefaultTask").Attribute("NavigationPage");
        }

        /// <summary>Factory reset: deletes everything in the app's isolated store.</summary>
        static void Wipe()
        {
            using var store = IsolatedStorageFile.GetUserStoreForApplication();
            void Clear(string folder)
            {
                foreach (var file in store.GetFileNames(Path.Combine(folder, "*"))) store.DeleteFile(Path.Combine(folder, file));
                foreach (var dir in store.GetDirectoryNames(Path.Combine(folder, "*")))
                {
                    Clear(Path.Combine(folder, dir));
                    store.DeleteDirectory(Path.Combine(folder, dir));
                }
            }
            Clear("");
        }

        /// <summary>A new start is a new process on the phone: the static fields of the app and of its libraries
        /// that use this SDK are set back to their initial values (fields cleared, static constructor run again).</summary>
        static void ResetStatics(Assembly app)
        {
            string sdk = typeof(Phone).Assembly.GetName().Name;
            var assemblies = app.GetReferencedAssemblies().Select(Assembly.Load).Where(a => a.GetReferencedAssemblies().Any(r => r.Name == sdk)).Append(app);
            foreach (var type in assemblies.SelectMany(a => a.GetTypes()).Where(t => !t.ContainsGenericParameters))
            {
                var fields = type.GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly)
                    .Where(f => !f.IsLiteral && !f.IsInitOnly).ToList();
                if (fields.Count == 0) continue;
                fields.ForEach(f => f.SetValue(null, null));
                if (type.TypeInitializer == null) continue;
                var rerun = new DynamicMethod("Reinitialize", null, System.Type.EmptyTypes, type, true);
                var il = rerun.GetILGenerator();
                il.Emit(OpCodes.Call, type.TypeInitializer);
                il.Emit(OpCodes.Ret);
                rerun.Invoke(null, null);
            }
        }
    }
}
