// Stand-in for Plugin.NFC, which no registry here serves and which drives a phone's NFC reader.
// The reader is always present and on; listening only sets a flag, and a tag that the device
// presents through CrossNFC.DeliverTag reaches the listeners while they listen.
using System;

namespace Plugin.NFC
{
    public sealed class CrossNFC
    {
        public static bool IsSupported => true;

        public static CrossNFC Current { get; } = new CrossNFC();

        /// <summary>Presents a tag with this serial number; false when nobody is listening.</summary>
        public static bool DeliverTag(string serialNumber)
        {
            if (!Current.listening) return false;
            var tag = new TagInfo(serialNumber);
            Current.OnTagDiscovered?.Invoke(tag, false);
            Current.OnMessageReceived?.Invoke(tag);
            return true;
        }

        /// <summary>The phone switches off: the reader stops and the app's handlers are gone.</summary>
        public static void SwitchOff()
        {
            Current.listening = false;
            Current.OnMessageReceived = null;
            Current.OnTagDiscovered = null;
            Current.OnTagListeningStatusChanged = null;
        }

        bool listening;

        public bool IsEnabled => true;
        public bool IsAvailable => true;

        public event Action<ITagInfo> OnMessageReceived;
        /// <summary>Nothing writes to tags here, so this never fires.</summary>
        public event Action<ITagInfo> OnMessagePublished { add { } remove { } }
        public event Action<ITagInfo, bool> OnTagDiscovered;
        public event Action<bool> OnTagListeningStatusChanged;

        /// <summary>The messages are texts of a phone's own NFC sheet, which this reader has not.</summary>
        public void SetConfiguration(NfcConfiguration configuration) { }

        public void StartListening() => SetListening(true);

        public void StopListening() => SetListening(false);

        void SetListening(bool value)
        {
            listening = value;
            OnTagListeningStatusChanged?.Invoke(value);
        }

        sealed class TagInfo : ITagInfo
        {
            public TagInfo(string serialNumber) => SerialNumber = serialNumber;
            public string SerialNumber { get; }
        }
    }

    public interface ITagInfo
    {
        string SerialNumber { get; }
    }

    public class NfcConfiguration
    {
        public UserDefinedMessages Messages { get; set; }
    }

    public class UserDefinedMessages
    {
        public string NFCSessionInvalidated { get; set; }
        public string NFCSessionInvalidatedButton { get; set; }
        public string NFCWritingNotSupported { get; set; }
        public string NFCDialogAlertMessage { get; set; }
        public string NFCErrorRead { get; set; }
        public string NFCErrorEmptyTag { get; set; }
        public string NFCErrorReadOnlyTag { get; set; }
        public string NFCErrorCapacityTag { get; set; }
        public string NFCErrorMissingTag { get; set; }
        public string NFCErrorMissingTagInfo { get; set; }
        public string NFCErrorNotSupportedTag { get; set; }
        public string NFCErrorNotCompliantTag { get; set; }
        public string NFCErrorWrite { get; set; }
        public string NFCSuccessRead { get; set; }
        public string NFCSuccessWrite { get; set; }
        public string NFCSuccessClear { get; set; }
    }
}
