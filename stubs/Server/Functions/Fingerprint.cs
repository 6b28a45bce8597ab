// Back-office server stand-in: fingerprint enrolment on a terminal — terminals (F020), a worker's
// fingers (F021), starting a capture (F026) and its steps (F027). The terminal's reader is not
// here: each status call moves the capture one phase on, and the last phase registers the finger.
namespace ObleVex.Server;

public static class Fingerprint
{
    static readonly Dictionary<int, string> Steps = new()
    {
        [2] = "Ponga el dedo en el lector",
        [3] = "Retire el dedo",
        [4] = "Vuelva a poner el dedo en el lector",
        [5] = "Retire el dedo",
        [255] = "Huella registrada",
    };

    public static void Register()
    {
        Functions.Register(20, Terminals);
        Functions.Register(21, Fingers);
        Functions.Register(26, Capture);
        Functions.Register(27, Status);
    }

    // Datos[0] = reader types "202,203": <terminal>id|name|readerType</terminal>#
    static AppResult Terminals(Store store, AppArguments args, Session session)
    {
        var types = (args.Datos?.FirstOrDefault() ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries).Select(t => t.Trim()).ToList();
        return Functions.List("terminal", store.Terminals.Where(t => types.Count == 0 || types.Contains(t.ReaderType.ToString()))
            .Select(t => new object[] { t.Id, t.Name, t.ReaderType }));
    }

    // Empresa, Trabajador: <medios>f1|f2</medios>, "1" registered, "0" not.
    static AppResult Fingers(Store store, AppArguments args, Session session)
    {
        var worker = store.FindWorker(args.Empresa, args.Trabajador);
        if (worker == null) return Functions.Error("Trabajador no encontrado");
        var fingers = Enumerable.Range(0, 2).Select(i => i < worker.Fingerprints.Count && worker.Fingerprints[i] ? "1" : "0");
        return Functions.Ok($"<medios>{string.Join("|", fingers)}</medios>");
    }

    // Datos[0] = Zip("terminal|readerType|userTerminal|finger").
    static AppResult Capture(Store store, AppArguments args, Session session)
    {
        var f = Functions.Unzip(args.Datos?.FirstOrDefault() ?? "").Split('|');
        if (f.Length < 4 || !int.TryParse(f[0], out var terminal) || !long.TryParse(f[2], out var userTerminal) || !int.TryParse(f[3], out var finger))
            return Functions.Error("Captura no reconocida");
        if (!store.Terminals.Any(t => t.Id == terminal)) return Functions.Error("Terminal no encontrado");
        var worker = store.Workers.FirstOrDefault(w => w.UserTerminal == userTerminal);
        if (worker == null) return Functions.Error("Trabajador no encontrado en el terminal");
        if (finger is not (1 or 2)) return Functions.Error("Huella no valida");
        store.Captures[userTerminal] = new FingerprintCapture { Terminal = terminal, Worker = worker, Finger = finger, Step = 0 };
        return Functions.Ok();
    }

    // Empresa = userTerminal: Zip("step|info|message|finished").
    static AppResult Status(Store store, AppArguments args, Session session)
    {
        if (!store.Captures.TryGetValue(args.Empresa, out var capture))
            return Functions.Ok("254|0|No hay ninguna captura en curso|1");
        capture.Step = capture.Step switch { 0 => 2, 5 => 255, var step => step + 1 };
        if (capture.Step == 255)
        {
            while (capture.Worker.Fingerprints.Count < capture.Finger) capture.Worker.Fingerprints.Add(false);
            capture.Worker.Fingerprints[capture.Finger - 1] = true;
            store.Captures.Remove(args.Empresa);
        }
        return Functions.Ok($"{capture.Step}|1|{Steps[capture.Step]}|{(capture.Step == 255 ? "1" : "0")}");
    }
}
