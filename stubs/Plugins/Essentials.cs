// Stand-in for the device APIs of Xamarin.Essentials that the app calls: on netstandard that
// package is only a reference assembly whose calls throw, and the phone is not here. Preferences
// really persist, in preferences.json in the folder named by OBLEVEX_HOME (default ~/.oblevex);
// the location is the device's fix (Geolocation.Fix); permissions are granted; the photo picker
// asks the device for a file path (MediaPicker.Deliver); opening an address prints it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Xamarin.Forms;

namespace Xamarin.Essentials
{
    public static class Preferences
    {
        static readonly object gate = new object();
        static Dictionary<string, string> values;

        static string FilePath
        {
            get
            {
                string home = Environment.GetEnvironmentVariable("OBLEVEX_HOME");
                if (string.IsNullOrEmpty(home))
                    home = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".oblevex");
                return Path.Combine(home, "preferences.json");
            }
        }

        /// <summary>Reads the stored preferences again from the folder OBLEVEX_HOME names now.</summary>
        public static void Reload()
        {
            lock (gate)
            {
                string path = FilePath;
                values = File.Exists(path)
                    ? JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(path)) ?? new Dictionary<string, string>()
                    : new Dictionary<string, string>();
            }
        }

        static string Read(string key)
        {
            lock (gate)
            {
                if (values == null) Reload();
                return values.TryGetValue(key, out string value) ? value : null;
            }
        }

        static void Write(string key, string value)
        {
            lock (gate)
            {
                if (values == null) Reload();
                values[key] = value;
                string path = FilePath;
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, JsonConvert.SerializeObject(values, Formatting.Indented));
            }
        }

        public static string Get(string key, string defaultValue) => Read(key) ?? defaultValue;
        public static int Get(string key, int defaultValue) => Read(key) is string s ? int.Parse(s, CultureInfo.InvariantCulture) : defaultValue;
        public static bool Get(string key, bool defaultValue) => Read(key) is string s ? bool.Parse(s) : defaultValue;
        public static DateTime Get(string key, DateTime defaultValue) =>
            Read(key) is string s ? DateTime.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind) : defaultValue;

        public static void Set(string key, string value) => Write(key, value);
        public static void Set(string key, int value) => Write(key, value.ToString(CultureInfo.InvariantCulture));
        public static void Set(string key, bool value) => Write(key, value.ToString());
        public static void Set(string key, DateTime value) => Write(key, value.ToString("o", CultureInfo.InvariantCulture));
    }

    public class Location
    {
        public Location(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        public double Latitude { get; }
        public double Longitude { get; }
    }

    /// <summary>
    /// Only Medium exists in this stub, while Xamarin.Essentials offers levels from Lowest to Best.
    /// </summary>
    public enum GeolocationAccuracy { Medium }

    /// <summary>The fix is there at once or not at all, so accuracy and timeout change nothing.</summary>
    public class GeolocationRequest
    {
        public GeolocationRequest(GeolocationAccuracy desiredAccuracy) { }

        public GeolocationRequest(GeolocationAccuracy desiredAccuracy, TimeSpan timeout) { }
    }

    public static class Geolocation
    {
        /// <summary>The device's current fix; null while the GPS is off.</summary>
        public static Location Fix { get; set; }

        public static Task<Location> GetLastKnownLocationAsync() => Task.FromResult(Fix);

        public static Task<Location> GetLocationAsync(GeolocationRequest request)
        {
            var fix = Fix;
            return fix != null ? Task.FromResult(fix) : Task.FromException<Location>(new FeatureNotEnabledException("Location services are not enabled on the device."));
        }
    }

    /// <summary>
    /// Only Granted exists here, as every check and request grants; Xamarin.Essentials also has
    /// Unknown, Denied, Disabled and Restricted.
    /// </summary>
    public enum PermissionStatus { Granted }

    public static class Permissions
    {
        public class LocationWhenInUse { }

        public static Task<PermissionStatus> CheckStatusAsync<TPermission>() where TPermission : new() => Task.FromResult(PermissionStatus.Granted);

        public static Task<PermissionStatus> RequestAsync<TPermission>() where TPermission : new() => Task.FromResult(PermissionStatus.Granted);
    }

    public static class MainThread
    {
        /// <summary>
        /// The action is always queued, even when called on the main thread, whereas
        /// Xamarin.Essentials runs it at once in that case.
        /// </summary>
        public static void BeginInvokeOnMainThread(Action action) => Device.BeginInvokeOnMainThread(action);
    }

    public class MediaPickerOptions
    {
        public string Title { get; set; }
    }

    public class FileResult
    {
        public FileResult(string fullPath)
        {
            FullPath = fullPath;
            FileName = Path.GetFileName(fullPath);
            switch (Path.GetExtension(fullPath).ToLowerInvariant())
            {
                case ".jpg": case ".jpeg": ContentType = "image/jpeg"; break;
                case ".png": ContentType = "image/png"; break;
                case ".gif": ContentType = "image/gif"; break;
                case ".bmp": ContentType = "image/bmp"; break;
                default: ContentType = "application/octet-stream"; break;
            }
        }

        public string FullPath { get; }
        public string FileName { get; }
        public string ContentType { get; }
    }

    public static class MediaPicker
    {
        static TaskCompletionSource<FileResult> pending;

        /// <summary>Raised with the picker's title (null for the camera) when the app asks for a photo.</summary>
        public static event Action<string> Requested;

        /// <summary>Answers the waiting request with a file path, or null to cancel; false when nothing waits.</summary>
        public static bool Deliver(string path)
        {
            var waiting = pending;
            pending = null;
            return waiting != null && waiting.TrySetResult(path == null ? null : new FileResult(Path.GetFullPath(path)));
        }

        public static Task<FileResult> CapturePhotoAsync(MediaPickerOptions options = null) => Ask(options?.Title);

        public static Task<FileResult> PickPhotoAsync(MediaPickerOptions options = null) => Ask(options?.Title);

        static Task<FileResult> Ask(string title)
        {
            pending?.TrySetResult(null);
            pending = new TaskCompletionSource<FileResult>();
            var task = pending.Task;
            Console.WriteLine("[photo] answer with: photo PATH");
            Requested?.Invoke(title);
            return task;
        }
    }

    public static class Launcher
    {
        public static Task OpenAsync(Uri uri)
        {
            Console.WriteLine("[open] " + uri);
            return Task.CompletedTask;
        }
    }

    public static class Browser
    {
        public static Task OpenAsync(string uri)
        {
            Console.WriteLine("[open] " + uri);
            return Task.CompletedTask;
        }
    }

    public class FeatureNotSupportedException : Exception { }

    public class FeatureNotEnabledException : Exception
    {
        public FeatureNotEnabledException(string message) : base(message) { }
    }

    public class PermissionException : Exception { }
}
