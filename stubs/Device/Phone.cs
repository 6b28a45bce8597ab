// Phone stand-in: the driver. It plays an Android phone's host for the app: sets up Xamarin.Forms,
// creates App on its main-thread loop, shows dialogs and pages as text, and takes the user's taps,
// typing and sensor readings. The console (Program.cs) and the tests both drive the app through it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using ObleVex.Code;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using XDevice = Xamarin.Forms.Device;

namespace ObleVex.Device
{
    public sealed partial class Phone : IDisposable
    {
        /// <summary>The folder of this phone's stored data (Preferences, device id): OBLEVEX_HOME.</summary>
        public static string HomeFolder => Environment.GetEnvironmentVariable("OBLEVEX_HOME")
            ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".oblevex");

        readonly List<Dialog> dialogs = new List<Dialog>();
        MainLoop loop;
        Page shown;

        /// <param name="home">A folder for the phone's stored data; null keeps OBLEVEX_HOME or its default.</param>
        public Phone(string home = null, TextWriter output = null)
        {
            if (home != null) Environment.SetEnvironmentVariable("OBLEVEX_HOME", home);
            Output = output ?? Console.Out;
        }

        public TextWriter Output { get; }
        /// <summary>How long a command may keep the app busy before the screen is read anyway.</summary>
        public TimeSpan Timeout { get; set; } = TimeSpan.FromSeconds(20);
        public Application App { get; private set; }
        /// <summary>Exceptions that reached the main loop unhandled (async void handlers, timers).</summary>
        public List<Exception> Errors { get; } = new List<Exception>();
        public bool IsOff => loop == null;

        /// <summary>Boots the phone and starts the app as Android would: App, then its start.</summary>
        public void Start()
        {
            Directory.CreateDirectory(HomeFolder);
            Xamarin.Essentials.Preferences.Reload();
            typeof(MessagingCenter).GetMethod("ClearSubscribers", BindingFlags.Static | BindingFlags.NonPublic)?.Invoke(null, null);
            loop = new MainLoop(e => { lock (Errors) Errors.Add(e); Print("! " + e.GetType().Name + ": " + e.Message); });
            loop.AfterEach = Housekeep;
            XDevice.PlatformServices = new PhonePlatform(loop, Print, () => loop?.Enqueue(Quit));
            XDevice.Info = new PhoneInfo();
            XDevice.SetIdiom(TargetIdiom.Phone);
            DependencyService.Register<ISystemResourcesProvider, PhoneResources>();
            DependencyService.Register<IDevice, PhoneDevice>();
            MessagingCenter.Subscribe<Page, AlertArguments>(this, Page.AlertSignalName, (p, a) => AddDialog(a, AlertLines(a)));
            MessagingCenter.Subscribe<Page, ActionSheetArguments>(this, Page.ActionSheetSignalName, (p, a) => AddDialog(a, SheetLines(a)));
            MessagingCenter.Subscribe<Page, PromptArguments>(this, Page.PromptSignalName, (p, a) => AddDialog(a, PromptLines(a)));
            OnLoop(() =>
            {
                Application.Current = null;
                App = new App();
                Application.Current = App;
                App.NavigationProxy.Inner = new PhoneNavigation();
                App.PropertyChanged += (s, e) => { if (e.PropertyName == nameof(Application.MainPage)) App.NavigationProxy.Inner = new PhoneNavigation(); };
                App.SendStart();
                Housekeep();
            });
            RunUntilIdle();
        }

        /// <summary>Runs the loop until the app has nothing left to do now; false if Timeout passed first.</summary>
        public bool RunUntilIdle() => loop == null || loop.WaitIdle(Timeout, () => PendingDialog != null);

        /// <summary>Runs an action on the main thread and waits for it.</summary>
        public void OnLoop(Action action) => (loop ?? throw new InvalidOperationException("The phone is off.")).Invoke(action);
        public T OnLoop<T>(Func<T> func) { T result = default; OnLoop(() => { result = func(); }); return result; }

        void Print(string line) { lock (Output) Output.WriteLine(line); }

        /// <summary>What a platform does after each piece of work: build the shown Shell content, enable
        /// every page on screen (so its dialogs fire) and tell the shown page it appears.</summary>
        void Housekeep()
        {
            if (App?.MainPage == null) return;
            foreach (var page in new[] { App.MainPage }.Concat(App.NavigationProxy.ModalStack)) Enable(page);
            var current = CurrentPage(false);
            if (current != shown)
            {
                shown?.SendDisappearing();
                shown = current;
                current?.SendAppearing();
            }
        }

        static void Enable(Page page)
        {
            if (page == null) return;
            page.IsPlatformEnabled = true;
            switch (page)
            {
                case Shell shell:
                    var content = shell.CurrentItem?.CurrentItem?.CurrentItem;
                    if (content != null) ((IShellContentController)content).GetOrCreateContent();
                    foreach (var item in shell.Items)
                        foreach (var section in item.Items)
                        {
                            foreach (var c in section.Items) Enable(((IShellContentController)c).Page);
                            foreach (var p in section.Stack) Enable(p);
                        }
                    break;
                case NavigationPage nav: foreach (var p in nav.Navigation.NavigationStack) Enable(p); break;
                case FlyoutPage flyout: Enable(flyout.Flyout); Enable(flyout.Detail); break;
                case MultiPage<Page> multi: foreach (var p in multi.Children) Enable(p); break;
            }
        }

        /// <summary>The page the user sees: the top modal page, else the main page, down to the shown
        /// Shell, navigation or detail page; the flyout when it is open.</summary>
        public Page CurrentPage(bool withMenu = true)
        {
            var modal = App?.NavigationProxy.ModalStack;
            return Leaf(modal?.Count > 0 ? modal.Last() : App?.MainPage, withMenu);
        }

        static Page Leaf(Page page, bool menu)
        {
            Page Down(Page p) => Leaf(p, menu);
            switch (page)
            {
                case Shell shell: return menu && shell.FlyoutIsPresented ? shell : Down(shell.CurrentPage);
                case NavigationPage nav: return Down(nav.CurrentPage);
                case FlyoutPage flyout: return menu && flyout.IsPresented ? flyout.Flyout : Down(flyout.Detail);
                case MultiPage<Page> multi: return Down(multi.CurrentPage);
                default: return page;
            }
        }

        // ---- dialogs ----

        sealed class Dialog { public object Args; public string[] Lines; }

        void AddDialog(object args, string[] lines)
        {
            lock (dialogs) dialogs.Add(new Dialog { Args = args, Lines = lines });
        }

        static string[] AlertLines(AlertArguments a) => new[] { "-- " + a.Title + " --", a.Message,
            a.Accept == null ? "   (yes) " + a.Cancel : "   (yes) " + a.Accept + "   (no) " + a.Cancel };
        static string[] SheetLines(ActionSheetArguments a) => new[] { "-- " + a.Title + " --" }
            .Concat((a.Buttons ?? new string[0]).Concat(new[] { a.Destruction, a.Cancel }).Where(b => b != null).Select(b => "   (answer) " + b)).ToArray();
        static string[] PromptLines(PromptArguments a) => new[] { "-- " + a.Title + " --", a.Message,
            "   (answer TEXT) " + (a.InitialValue ?? a.Placeholder) + "   (yes) " + a.Accept + "   (no) " + a.Cancel };

        /// <summary>The dialog waiting for the user's answer, as printed; null when none.</summary>
        public string PendingDialog { get { lock (dialogs) return dialogs.Count == 0 ? null : string.Join("\n", dialogs[0].Lines.Where(l => !string.IsNullOrEmpty(l))); } }

        public void Yes() => Reply("yes", null);
        public void No() => Reply("no", null);
        public void Answer(string text) => Reply("answer", text);

        void Reply(string word, string text)
        {
            Dialog dialog;
            lock (dialogs) dialog = dialogs.FirstOrDefault();
            if (dialog == null) throw new InvalidOperationException("No dialog is open.");
            bool Is(string button) => button != null && string.Equals(button.Trim(), text?.Trim(), StringComparison.OrdinalIgnoreCase);
            Action answer = dialog.Args switch
            {
                AlertArguments a when word == "answer" && (Is(a.Accept) || Is(a.Cancel)) => () => a.SetResult(Is(a.Accept)),
                AlertArguments a when word != "answer" => () => a.SetResult(word == "yes" && a.Accept != null),
                ActionSheetArguments s when word == "answer" => () => s.SetResult((s.Buttons ?? new string[0]).Concat(new[] { s.Destruction, s.Cancel }).FirstOrDefault(Is)
                    ?? throw new ArgumentException("No button \"" + text + "\".")),
                ActionSheetArguments s when word == "no" => () => s.SetResult(s.Cancel),
                PromptArguments p when word == "answer" => () => p.SetResult(text),
                PromptArguments p when word == "yes" => () => p.SetResult(p.InitialValue ?? ""),
                PromptArguments p => () => p.SetResult(null),
                _ => throw new ArgumentException("This dialog takes: " + dialog.Lines.Last().Trim()),
            };
            OnLoop(() => { answer(); lock (dialogs) dialogs.Remove(dialog); });
            RunUntilIdle();
        }

        // ---- user actions ----

        void Do(Action action)
        {
            if (PendingDialog != null) throw new InvalidOperationException("A dialog is open: answer it first.");
            OnLoop(action);
            RunUntilIdle();
        }

        public void Tap(string x) => Do(() => Activate(Find(x)));

        public void Type(string x, string text) => Do(() =>
        {
            switch (Find(x))
            {
                // Setting Text raises a single TextChanged with the whole text and no Completed
                // event, unlike typing on a phone, which changes the text key by key.
                case InputView input when input.IsEnabled: input.Text = text; break;
                case SearchBar bar: bar.Text = text; break;
                default: throw new ArgumentException("\"" + x + "\" takes no typing.");
            }
        });

        public void Pick(string x, string item) => Do(() =>
        {
            var picker = Find(x) as Picker ?? throw new ArgumentException("\"" + x + "\" is not a picker.");
            var items = picker.Items.ToList();
            var index = items.FindIndex(t => string.Equals(t, item, StringComparison.OrdinalIgnoreCase));
            if (index < 0) index = items.FindIndex(t => t != null && t.IndexOf(item, StringComparison.OrdinalIgnoreCase) >= 0);
            if (index < 0) throw new ArgumentException("No item \"" + item + "\"; the items are: " + string.Join(", ", picker.Items));
            picker.SelectedIndex = index;
        });

        public void Date(string x, DateTime date) => Do(() =>
            (Find(x) as DatePicker ?? throw new ArgumentException("\"" + x + "\" is not a date.")).Date = date.Date);

        public void Time(string x, TimeSpan time) => Do(() =>
            (Find(x) as TimePicker ?? throw new ArgumentException("\"" + x + "\" is not a time.")).Time = time);

        public void Toggle(string x) => Do(() =>
        {
            switch (Find(x))
            {
                case Switch s when s.IsEnabled: s.IsToggled = !s.IsToggled; break;
                case CheckBox c when c.IsEnabled: c.IsChecked = !c.IsChecked; break;
                default: throw new ArgumentException("\"" + x + "\" is not a switch.");
            }
        });

        /// <summary>Taps row n (from 1, across groups) of a ListView or CollectionView.</summary>
        public void Select(string list, int n) => Do(() => Activate(RowOf(list, n)));

        /// <summary>Runs the context or swipe action of row n whose text is given.</summary>
        public void Action(string list, int n, string text) => Do(() =>
        {
            var row = RowOf(list, n);
            var item = row.Actions.FirstOrDefault(m => string.Equals(m.Text, text, StringComparison.OrdinalIgnoreCase))
                ?? throw new ArgumentException("Row " + n + " has no action \"" + text + "\".");
            item.BindingContext = row.View.BindingContext;
            Activate(item);
        });

        /// <summary>The back button: closes the flyout, else the top modal page, else goes back a page.</summary>
        public void Back()
        {
            if (PendingDialog != null) { No(); return; }
            Do(() =>
        {
            var modal = App.NavigationProxy.ModalStack;
            var root = modal.Count > 0 ? modal.Last() : App.MainPage;
            if (SetFlyout(root, false)) return;
            if (root.SendBackButtonPressed()) return;
            // With nothing left to pop, this stub only prints a line, whereas on Android an
            // unhandled back press leaves the app.
            if (modal.Count > 0) App.NavigationProxy.PopModalAsync();
            else Print("(back: nothing to go back to)");
        });
        }

        /// <summary>Opens the flyout (side menu) of the shown page.</summary>
        public void Menu() => Do(() =>
        {
            var modal = App.NavigationProxy.ModalStack;
            if (!SetFlyout(modal.Count > 0 ? modal.Last() : App.MainPage, true)) throw new InvalidOperationException("This screen has no menu.");
        });

        static bool SetFlyout(Page page, bool open)
        {
            switch (page)
            {
                case Shell shell when shell.FlyoutBehavior == FlyoutBehavior.Flyout && (open || shell.FlyoutIsPresented):
                    if (open && shell.CurrentItem is TabBar) return false;
                    shell.FlyoutIsPresented = open; return true;
                case FlyoutPage f when open || f.IsPresented: f.IsPresented = open; return true;
                case NavigationPage nav: return SetFlyout(nav.CurrentPage, open);
                default: return false;
            }
        }

        // ---- sensors ----

        public void Gps(double latitude, double longitude) => Xamarin.Essentials.Geolocation.Fix = new Xamarin.Essentials.Location(latitude, longitude);
        public void GpsOff() => Xamarin.Essentials.Geolocation.Fix = null;
        public void Nfc(string hexSerial) => Sensor(() => Plugin.NFC.CrossNFC.DeliverTag(hexSerial), "No app screen is reading NFC.");
        public void Scan(string text) => Sensor(() => ZXing.Net.Mobile.Forms.ZXingScannerPage.Deliver(text), "No scanner is open.");
        public void Finger(string okFailCancel) => Sensor(() => Plugin.Fingerprint.CrossFingerprint.Answer(okFailCancel), "No fingerprint is asked for.");
        public void Photo(string path) => Sensor(() => Xamarin.Essentials.MediaPicker.Deliver(path), "No photo is asked for.");

        void Sensor(Func<bool> deliver, string unused)
        {
            if (!OnLoop(deliver)) throw new InvalidOperationException(unused);
            RunUntilIdle();
        }

        /// <summary>Sends the app to sleep and switches the phone off.</summary>
        public void Quit()
        {
            if (loop == null) return;
            try { OnLoop(() => App?.SendSleep()); } catch (InvalidOperationException) { }
            Dispose();
        }

        public void Dispose()
        {
            if (loop == null) return;
            MessagingCenter.Unsubscribe<Page, AlertArguments>(this, Page.AlertSignalName);
            MessagingCenter.Unsubscribe<Page, ActionSheetArguments>(this, Page.ActionSheetSignalName);
            MessagingCenter.Unsubscribe<Page, PromptArguments>(this, Page.PromptSignalName);
            loop.Stop();
            loop = null;
            // The app's static events outlive it: drop the handlers of this App so the next one starts alone.
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies().Where(a => a.GetName().Name.StartsWith("ObleVex") && a != GetType().Assembly))
                foreach (var field in assembly.GetTypes().Where(t => !t.ContainsGenericParameters).SelectMany(t => t.GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic)))
                    if (!field.IsLiteral && !field.IsInitOnly && field.GetValue(null) is Delegate handlers)
                        field.SetValue(null, handlers.GetInvocationList().Where(d => d.Target != App).Aggregate((Delegate)null, Delegate.Combine));
            Application.Current = null;
            GpsOff();
            Plugin.NFC.CrossNFC.SwitchOff();
            Plugin.Fingerprint.CrossFingerprint.Available = true;
        }

        // ---- the console's commands ----

        /// <summary>Runs one console command line and answers the screen (or the error) as text.</summary>
        public string Run(string line)
        {
            var words = Split(line);
            if (words.Count == 0) return Screen();
            string Arg(int i) => i < words.Count ? words[i] : throw new ArgumentException("Missing argument; see 'help'.");
            string Rest(int from) { Arg(from); return string.Join(" ", words.Skip(from)); }
            try
            {
                switch (words[0].ToLowerInvariant())
                {
                    case "show": RunUntilIdle(); break;
                    case "tap": Tap(Rest(1)); break;
                    case "type": Type(Arg(1), words.Count > 2 ? Rest(2) : ""); break;
                    case "pick": Pick(Arg(1), Rest(2)); break;
                    case "date": Date(Arg(1), DateTime.ParseExact(Arg(2), "yyyy-MM-dd", CultureInfo.InvariantCulture)); break;
                    case "time": Time(Arg(1), TimeSpan.ParseExact(Arg(2), "hh\\:mm", CultureInfo.InvariantCulture)); break;
                    case "toggle": Toggle(Rest(1)); break;
                    case "select": Select(Arg(1), int.Parse(Arg(2))); break;
                    case "action": Action(Arg(1), int.Parse(Arg(2)), Rest(3)); break;
                    case "back": Back(); break;
                    case "menu": Menu(); break;
                    case "yes": Yes(); break;
                    case "no": No(); break;
                    case "answer": Answer(words.Count > 1 ? Rest(1) : ""); break;
                    case "gps" when Arg(1).Equals("off", StringComparison.OrdinalIgnoreCase): GpsOff(); return "(gps off)";
                    case "gps": Gps(double.Parse(Arg(1), CultureInfo.InvariantCulture), double.Parse(Arg(2), CultureInfo.InvariantCulture)); return "(gps " + Arg(1) + " " + Arg(2) + ")";
                    case "nfc": Nfc(Arg(1)); break;
                    case "scan": Scan(Rest(1)); break;
                    case "finger": Finger(Arg(1)); break;
                    case "photo": Photo(Rest(1)); break;
                    case "quit": Quit(); return "(phone off)";
                    default: return Help;
                }
            }
            catch (Exception e) when (e is ArgumentException || e is InvalidOperationException || e is FormatException)
            {
                return "? " + e.Message;
            }
            return Screen();
        }

        public const string Help = "commands: show | tap X | type X TEXT | pick X ITEM | date X YYYY-MM-DD | time X HH:MM | toggle X | "
            + "select LIST N | action LIST N TEXT | back | menu | yes | no | answer TEXT | gps LAT LON | gps off | nfc HEXSERIAL | "
            + "scan TEXT | finger ok|fail|cancel | photo PATH | quit   (X: its number, x:Name or text; \"quote\" texts with spaces)";

        /// <summary>Words split at spaces; a "quoted text" is one word.</summary>
        static List<string> Split(string line)
        {
            var words = new List<string>();
            var rest = (line ?? "").Trim();
            while (rest.Length > 0)
            {
                int end;
                if (rest[0] == '"' && (end = rest.IndexOf('"', 1)) > 0) { words.Add(rest.Substring(1, end - 1)); rest = rest.Substring(end + 1).TrimStart(); continue; }
                end = rest.IndexOf(' ');
                words.Add(end < 0 ? rest : rest.Substring(0, end));
                rest = end < 0 ? "" : rest.Substring(end + 1).TrimStart();
            }
            return words;
        }
    }
}
