// Stand-in for the IVI driver interfaces, and the session state that the simulated drivers of
// stubs/IviDrivers share. No IVI components, COM or instrument exist on this machine.
using System;
using System.Collections.Generic;

namespace Ivi.Driver.Interop
{
    public interface IIviDriver
    {
        IIviDriverUtility Utility { get; }
    }

    public interface IIviDriverUtility
    {
        void ErrorQuery(ref int ErrorCode, ref string ErrorMessage);
    }

    // A driver session as the driver runs it in simulate mode: its options and the instrument's
    // error queue.
    internal class SimulatedSession : IIviDriverUtility
    {
        readonly Queue<KeyValuePair<int, string>> errors = new Queue<KeyValuePair<int, string>>();

        public bool Initialized { get; private set; }
        public string Resource { get; private set; }
        public Dictionary<string, string> Options { get; private set; }

        // Reads the comma-separated Name=Value options; the pairs of a DriverSetup= part that may
        // follow are read the same way. Names are case-insensitive.
        public void Initialize(string resource, string options)
        {
            var parsed = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string part in options.Split(','))
            {
                string pair = part.Trim();
                if (pair.StartsWith("DriverSetup=", StringComparison.OrdinalIgnoreCase))
                    pair = pair.Substring("DriverSetup=".Length).Trim();
                int equals = pair.IndexOf('=');
                if (equals > 0)
                    parsed[pair.Substring(0, equals).Trim()] = pair.Substring(equals + 1).Trim();
            }
            if (!parsed.TryGetValue("Simulate", out string simulate) || !bool.TryParse(simulate, out bool on) || !on)
                throw new InvalidOperationException("No instrument can be reached at " + resource + "; initialize with Simulate=true.");
            Options = parsed;
            Resource = resource;
            Initialized = true;
        }

        public void Close()
        {
            Initialized = false;
        }

        public void Check()
        {
            if (!Initialized)
                throw new InvalidOperationException("The driver is not initialized.");
        }

        public void Error(int code, string message)
        {
            errors.Enqueue(new KeyValuePair<int, string>(code, message));
        }

        public void Clear()
        {
            errors.Clear();
        }

        public void ErrorQuery(ref int ErrorCode, ref string ErrorMessage)
        {
            var error = errors.Count > 0 ? errors.Dequeue() : new KeyValuePair<int, string>(0, "No error");
            ErrorCode = error.Key;
            ErrorMessage = error.Value;
        }
    }
}
