// Stand-in for Plugin.Fingerprint, which no registry here serves and which reads a phone's
// fingerprint sensor. Availability is a setting of the device, and each authentication asks the
// device, which answers through CrossFingerprint.Answer ("ok", "fail" or "cancel").
using System;
using System.Threading.Tasks;
using Plugin.Fingerprint.Abstractions;

namespace Plugin.Fingerprint
{
    public sealed class CrossFingerprint
    {
        static TaskCompletionSource<FingerprintAuthenticationResult> pending;

        public static CrossFingerprint Current { get; } = new CrossFingerprint();

        /// <summary>Whether the device has a usable sensor.</summary>
        public static bool Available { get; set; } = true;

        /// <summary>Raised with the request's reason when the app asks for a fingerprint.</summary>
        public static event Action<string> Requested;

        /// <summary>Completes the waiting request with "ok", "fail" or "cancel"; false when nothing waits or the word is unknown.</summary>
        public static bool Answer(string okFailCancel)
        {
            FingerprintAuthenticationResultStatus status;
            switch (okFailCancel?.Trim().ToLowerInvariant())
            {
                case "ok": status = FingerprintAuthenticationResultStatus.Succeeded; break;
                case "fail": status = FingerprintAuthenticationResultStatus.Denied; break;
                case "cancel": status = FingerprintAuthenticationResultStatus.Canceled; break;
                default: return false;
            }
            var waiting = pending;
            pending = null;
            return waiting != null && waiting.TrySetResult(new FingerprintAuthenticationResult { Status = status });
        }

        public Task<bool> IsAvailableAsync(bool allowAlternativeAuthentication = false) => Task.FromResult(Available);

        public Task<FingerprintAvailability> GetAvailabilityAsync(bool allowAlternativeAuthentication = false) =>
            Task.FromResult(Available ? FingerprintAvailability.Available : FingerprintAvailability.NotAvailable);

        public Task<FingerprintAuthenticationResult> AuthenticateAsync(AuthenticationRequestConfiguration config)
        {
            pending?.TrySetResult(new FingerprintAuthenticationResult { Status = FingerprintAuthenticationResultStatus.Canceled });
            pending = new TaskCompletionSource<FingerprintAuthenticationResult>();
            var task = pending.Task;
            Console.WriteLine("[fingerprint] " + config.Reason + " — answer with: finger ok|fail|cancel");
            Requested?.Invoke(config.Reason);
            return task;
        }
    }
}

namespace Plugin.Fingerprint.Abstractions
{
    public class AuthenticationRequestConfiguration
    {
        public AuthenticationRequestConfiguration(string title, string reason)
        {
            Title = title;
            Reason = reason;
        }

        public string Title { get; }
        public string Reason { get; }
    }

    public class FingerprintAuthenticationResult
    {
        public FingerprintAuthenticationResultStatus Status { get; set; }
        public bool Authenticated => Status == FingerprintAuthenticationResultStatus.Succeeded;
    }

    public enum FingerprintAuthenticationResultStatus { Succeeded, Denied, Canceled, FallbackRequested }

    public enum FingerprintAvailability { Available, NotAvailable }
}
