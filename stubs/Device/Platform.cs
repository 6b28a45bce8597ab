// Phone stand-in: what an Android head gives Xamarin.Forms (platform services on the main-thread loop,
// screen facts, system styles) and the app's IDevice (device id, version, timers, distances, measures).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ObleVex.Code;
using SkiaSharp;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using XDevice = Xamarin.Forms.Device;

namespace ObleVex.Device
{
    sealed class PhonePlatform : IPlatformServices
    {
        readonly MainLoop loop;
        readonly Action<string> print;
        readonly Action quit;

        public PhonePlatform(MainLoop loop, Action<string> print, Action quit) { this.loop = loop; this.print = print; this.quit = quit; }

        public bool IsInvokeRequired => !loop.IsLoopThread;
        public string RuntimePlatform => XDevice.Android;
        /// <summary>
        /// The theme is fixed at Light in this stub, whereas Android reports the system's current
        /// light or dark setting.
        /// </summary>
        public OSAppTheme RequestedTheme => OSAppTheme.Light;
        public void BeginInvokeOnMainThread(Action action) => loop.Enqueue(action);
        public Ticker CreateTicker() => new LoopTicker(loop);
        public Assembly[] GetAssemblies() => AppDomain.CurrentDomain.GetAssemblies();
        public string GetHash(string input) => GetMD5Hash(input);
        public string GetMD5Hash(string input) => Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(input))).ToLowerInvariant();
        /// <summary>
        /// Every name gives Color.Default here, while Android's platform services resolve the named
        /// system colors they know.
        /// </summary>
        public Color GetNamedColor(string name) => Color.Default;
        public Task<Stream> GetStreamAsync(Uri uri, CancellationToken cancellationToken) => new System.Net.Http.HttpClient().GetStreamAsync(uri, cancellationToken);
        /// <summary>
        /// Any call throws in this stub, where Android gives the app's isolated storage store.
        /// </summary>
        public IIsolatedStorageFile GetUserStoreForApplication() => throw new NotSupportedException("No isolated storage on this phone.");
        /// <summary>
        /// The address is only printed, where Android would start an activity to open it.
        /// </summary>
        public void OpenUriAction(Uri uri) => print("[open] " + uri);
        public void StartTimer(TimeSpan interval, Func<bool> callback) => loop.StartTimer(interval, callback);
        public void QuitApplication() => quit();

        /// <summary>
        /// The values are fixed, and useOldSizes changes nothing here, unlike Android, which picks
        /// other sizes when it is set.
        /// </summary>
        public double GetNamedSize(NamedSize size, Type targetElementType, bool useOldSizes) => size switch
        {
            NamedSize.Micro => 10, NamedSize.Small => 14, NamedSize.Medium => 17, NamedSize.Large => 22,
            NamedSize.Body => 16, NamedSize.Header => 96, NamedSize.Title => 24, NamedSize.Subtitle => 16, NamedSize.Caption => 12,
            _ => 14,
        };

        // Rough sizes: 8 units a character of text, one 20-unit line, 40 for anything else.
        public SizeRequest GetNativeSize(VisualElement view, double widthConstraint, double heightConstraint)
        {
            // Only Label, Button and Entry text is measured, and the height constraint is ignored,
            // where Android measures the native view itself.
            var text = (view as Label)?.Text ?? (view as Button)?.Text ?? (view as InputView as Entry)?.Text;
            var size = text == null ? new Size(40, 40) : new Size(Math.Min(text.Length * 8, double.IsInfinity(widthConstraint) ? 10000 : widthConstraint), 20);
            return new SizeRequest(size);
        }

        sealed class LoopTicker : Ticker
        {
            readonly MainLoop loop;
            int run;
            public LoopTicker(MainLoop loop) => this.loop = loop;
            protected override void EnableTimer()
            {
                int mine = ++run;
                loop.StartTimer(TimeSpan.FromMilliseconds(16), () => { if (mine != run) return false; SendSignals(); return mine == run; });
            }
            protected override void DisableTimer() => run++;
        }
    }

    /// <summary>The phone's window, as Android's platform is: it holds the modal pages over the main page,
    /// and a new window (empty) comes with each new main page.</summary>
    sealed class PhoneNavigation : INavigation
    {
        readonly List<Page> modals = new List<Page>();
        public IReadOnlyList<Page> ModalStack => modals;
        public IReadOnlyList<Page> NavigationStack => new Page[0];
        public Task PushModalAsync(Page page) => PushModalAsync(page, true);
        public Task PushModalAsync(Page page, bool animated) { modals.Add(page); return Task.CompletedTask; }
        public Task<Page> PopModalAsync() => PopModalAsync(true);
        public Task<Page> PopModalAsync(bool animated)
        {
            var page = modals.Last();
            modals.Remove(page);
            return Task.FromResult(page);
        }
        static Exception Global() => new InvalidOperationException("Pages are pushed through a NavigationPage on Android.");
        public void InsertPageBefore(Page page, Page before) => throw Global();
        public Task<Page> PopAsync() => throw Global();
        public Task<Page> PopAsync(bool animated) => throw Global();
        public Task PopToRootAsync() => throw Global();
        public Task PopToRootAsync(bool animated) => throw Global();
        public Task PushAsync(Page page) => throw Global();
        public Task PushAsync(Page page, bool animated) => throw Global();
        public void RemovePage(Page page) => throw Global();
    }

    sealed class PhoneInfo : DeviceInfo
    {
        /// <summary>
        /// Orientation stays portrait and the screen is a fixed 1080×1920 at scale 3, unlike
        /// Android, which reports the real display and its rotation.
        /// </summary>
        public PhoneInfo() => CurrentOrientation = DeviceOrientation.Portrait;
        public override Size PixelScreenSize => new Size(1080, 1920);
        public override Size ScaledScreenSize => new Size(360, 640);
        public override double ScalingFactor => 3;
    }

    /// <summary>The styles Xamarin.Forms' Device.Styles look up in the system resources.</summary>
    public sealed class PhoneResources : ISystemResourcesProvider
    {
        public IResourceDictionary GetSystemResources()
        {
            var dictionary = new ResourceDictionary();
            foreach (var key in new[] { XDevice.Styles.TitleStyleKey, XDevice.Styles.SubtitleStyleKey, XDevice.Styles.BodyStyleKey,
                XDevice.Styles.ListItemTextStyleKey, XDevice.Styles.ListItemDetailTextStyleKey, XDevice.Styles.CaptionStyleKey })
                dictionary[key] = new Style(typeof(Label));
            return dictionary;
        }
    }

    /// <summary>The app's device services, as the Android head would implement them.</summary>
    public sealed class PhoneDevice : IDevice
    {
        /// <summary>A random id kept in the phone's home folder, so it stays across restarts.</summary>
        public string GetIdentifier()
        {
            var file = Path.Combine(Phone.HomeFolder, "device-id");
            if (!File.Exists(file)) File.WriteAllText(file, Guid.NewGuid().ToString("N").Substring(0, 16));
            return File.ReadAllText(file).Trim();
        }

        public string GetVersion() => typeof(App).Assembly.GetName().Version.ToString(3);

        public bool IsMockLocationEnabled() => false;

        /// <summary>Great-circle (haversine) distance in metres.</summary>
        public double GetDistancia(double P1_Latitud, double P1_Longitud, double P2_Latitud, double P2_Longitud)
        {
            double rad(double d) => d * Math.PI / 180;
            var a = Math.Pow(Math.Sin(rad(P2_Latitud - P1_Latitud) / 2), 2)
                + Math.Cos(rad(P1_Latitud)) * Math.Cos(rad(P2_Latitud)) * Math.Pow(Math.Sin(rad(P2_Longitud - P1_Longitud) / 2), 2);
            return 6371000 * 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a));
        }

        static double FontSize(Font font) => font.FontSize > 0 ? font.FontSize : 14;

        public int MeasureStringWidth(string text, double width, Font font) => (int)Math.Ceiling((text ?? "").Length * FontSize(font) * 0.55);

        public int MeasureStringHeight(string text, double width, Font font)
        {
            var lines = width > 0 ? Math.Max(1, Math.Ceiling(MeasureStringWidth(text, width, font) / width)) : 1;
            return (int)Math.Ceiling(lines * FontSize(font) * 1.3);
        }

        /// <summary>Repeats on the main thread while the callback's task answers true.</summary>
        public void StartTimer(TimeSpan interval, Func<Task<bool>> callback)
        {
            XDevice.StartTimer(interval, () => { Tick(); return false; });
            async void Tick() { if (await callback()) StartTimer(interval, callback); }
        }

        public byte[] GetResizedImage(byte[] imageData, float width, float height)
        {
            using var original = SKBitmap.Decode(imageData);
            using var resized = original.Resize(new SKImageInfo((int)width, (int)height), SKFilterQuality.Medium);
            using var image = SKImage.FromBitmap(resized);
            return image.Encode(SKEncodedImageFormat.Jpeg, 90).ToArray();
        }
    }
}
