// Back-office server stand-in: fingerprint captures running on the terminals, by terminal user.
using Newtonsoft.Json;

namespace ObleVex.Server;

public partial class Store
{
    [JsonIgnore] public Dictionary<long, FingerprintCapture> Captures { get; } = new();
}

public class FingerprintCapture
{
    public int Terminal { get; set; }
    public Worker Worker { get; set; }
    // 1 or 2.
    public int Finger { get; set; }
    // 0 starting, 2-5 the reader's phases, 255 done.
    public int Step { get; set; }
}
