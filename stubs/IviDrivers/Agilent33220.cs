// Stand-in for the 33220 function generator driver as it runs in simulate mode: no instrument or
// COM exists on this machine. The instrument's settings are kept by name, with their power-on
// values until they are set.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Ivi.Driver.Interop;

namespace Agilent.Agilent33220.Interop
{
    public enum Agilent33220OutputFunctionEnum { Agilent33220OutputFunctionSine, Agilent33220OutputFunctionPulse, Agilent33220OutputFunctionARB }

    public enum Agilent33220AMInternalFunctionEnum { Agilent33220AMInternalFunctionSine }

    public enum Agilent33220SweepSpacingEnum { Agilent33220SweepSpacingLinear }

    public interface Agilent33220
    {
        Agilent33220Identity Identity { get; }
        Agilent33220Status Status { get; }
        Agilent33220System System { get; }
        Agilent33220System2 System2 { get; }
        Agilent33220Utility Utility { get; }
        Agilent33220Output Output { get; }
        Agilent33220AM AM { get; }
        Agilent33220Pulse Pulse { get; }
        Agilent33220Sweep Sweep { get; }
        Agilent33220ArbitraryWaveform ArbitraryWaveform { get; }
        Agilent33220StateStorage StateStorage { get; }
        bool Initialized { get; }
        void Initialize(string ResourceName, bool IdQuery, bool Reset, string OptionString);
        void Close();
    }

    public class Agilent33220Class : Agilent33220
    {
        internal readonly SimulatedSession Session = new SimulatedSession();
        internal readonly Dictionary<string, object> Settings = new Dictionary<string, object>();
        internal readonly Dictionary<int, Dictionary<string, object>> States = new Dictionary<int, Dictionary<string, object>>();
        // Waveform memory: the points last loaded, and the copies stored by name.
        internal double[] Loaded;
        internal readonly Dictionary<string, double[]> Waveforms = new Dictionary<string, double[]>(StringComparer.OrdinalIgnoreCase);

        public Agilent33220Identity Identity => new Agilent33220Identity { Instrument = this };
        public Agilent33220Status Status => new Agilent33220Status { Instrument = this };
        public Agilent33220System System => new Agilent33220System { Instrument = this };
        public Agilent33220System2 System2 => new Agilent33220System2 { Instrument = this };
        public Agilent33220Utility Utility => new Agilent33220Utility { Instrument = this };
        public Agilent33220Output Output => new Agilent33220Output { Instrument = this };
        public Agilent33220AM AM => new Agilent33220AM { Instrument = this };
        public Agilent33220Pulse Pulse => new Agilent33220Pulse { Instrument = this };
        public Agilent33220Sweep Sweep => new Agilent33220Sweep { Instrument = this };
        public Agilent33220ArbitraryWaveform ArbitraryWaveform => new Agilent33220ArbitraryWaveform { Instrument = this };
        public Agilent33220StateStorage StateStorage => new Agilent33220StateStorage { Instrument = this };
        public bool Initialized => Session.Initialized;

        /// <summary>
        /// IdQuery is ignored, and only a session opened with Simulate=true succeeds; the real
        /// driver would connect to the instrument at ResourceName. Reset here only clears the kept
        /// settings, so every setting reads back its power-on value.
        /// </summary>
        public void Initialize(string ResourceName, bool IdQuery, bool Reset, string OptionString)
        {
            Session.Initialize(ResourceName, OptionString);
            if (Reset)
                Settings.Clear();
        }

        public void Close()
        {
            Session.Close();
        }
    }

    // A part of the instrument; its settings are kept with the instrument's others under the
    // part's and the setting's name.
    public abstract class Agilent33220Part
    {
        internal Agilent33220Class Instrument;

        protected T Get<T>(T powerOn, [CallerMemberName] string name = null)
        {
            Instrument.Session.Check();
            return Instrument.Settings.TryGetValue(GetType().Name + "." + name, out object value) ? (T)value : powerOn;
        }

        protected void Set(object value, [CallerMemberName] string name = null)
        {
            Instrument.Session.Check();
            Instrument.Settings[GetType().Name + "." + name] = value;
        }

        internal void Error(int code, string message)
        {
            Instrument.Session.Error(code, message);
        }
    }

    public class Agilent33220Identity : Agilent33220Part
    {
        public string Identifier => "Agilent33220";
        /// <summary>
        /// This is a fixed string, whereas the real driver reports its own revision.
        /// </summary>
        public string Revision => "1.0 (simulation stand-in)";
        public string Description => "Simulated 33220A function generator driver";
        public string InstrumentManufacturer { get { Instrument.Session.Check(); return "Agilent Technologies"; } }
        public string InstrumentFirmwareRevision { get { Instrument.Session.Check(); return "Simulated"; } }

        // The model that DriverSetup names; an empty Model= means the driver's own.
        public string InstrumentModel
        {
            get
            {
                Instrument.Session.Check();
                return Instrument.Session.Options.TryGetValue("Model", out string model) && model != "" ? model : "33220A";
            }
        }
    }

    public class Agilent33220Status : Agilent33220Part
    {
        public void Clear() { Instrument.Session.Check(); Instrument.Session.Clear(); }
    }

    public class Agilent33220System : Agilent33220Part
    {
        // The simulated instrument completes each operation as it is sent.
        public void WaitForOperationComplete(int MaxTimeMilliseconds) { Instrument.Session.Check(); }
    }

    public class Agilent33220System2 : Agilent33220Part
    {
        /// <summary>
        /// This always returns "002", whatever instrument or model the session names.
        /// </summary>
        public string GetOptionNumber() { Instrument.Session.Check(); return "002"; }
    }

    public class Agilent33220Utility : Agilent33220Part
    {
        public void Reset() { Instrument.Session.Check(); Instrument.Settings.Clear(); }

        public void ErrorQuery(ref int ErrorCode, ref string ErrorMessage)
        {
            Instrument.Session.ErrorQuery(ref ErrorCode, ref ErrorMessage);
        }
    }

    public class Agilent33220Output : Agilent33220Part
    {
        public Agilent33220OutputFunctionEnum Function { get => Get(Agilent33220OutputFunctionEnum.Agilent33220OutputFunctionSine); set => Set(value); }
        public double Frequency { get => Get(1000.0); set => Set(value); }
        public bool State { get => Get(false); set => Set(value); }
        public Agilent33220OutputVoltage Voltage => new Agilent33220OutputVoltage { Instrument = Instrument };
    }

    // The output's low and high levels; the amplitude between them keeps their middle.
    public class Agilent33220OutputVoltage : Agilent33220Part
    {
        public double Low { get => Get(-0.05); set => Set(value); }
        public double High { get => Get(0.05); set => Set(value); }

        public double Amplitude
        {
            get => High - Low;
            set { double middle = (High + Low) / 2; Low = middle - value / 2; High = middle + value / 2; }
        }
    }

    public class Agilent33220AM : Agilent33220Part
    {
        public Agilent33220AMInternalFunctionEnum InternalFunction { get => Get(Agilent33220AMInternalFunctionEnum.Agilent33220AMInternalFunctionSine); set => Set(value); }
        public double InternalFrequency { get => Get(100.0); set => Set(value); }
        public double Depth { get => Get(100.0); set => Set(value); }
        public bool State { get => Get(false); set => Set(value); }
    }

    public class Agilent33220Pulse : Agilent33220Part
    {
        public double Period { get => Get(1e-3); set => Set(value); }
        public double Width { get => Get(1e-4); set => Set(value); }
        public double Transition { get => Get(5e-9); set => Set(value); }
    }

    public class Agilent33220Sweep : Agilent33220Part
    {
        public Agilent33220SweepSpacingEnum Spacing { get => Get(Agilent33220SweepSpacingEnum.Agilent33220SweepSpacingLinear); set => Set(value); }
        public double Time { get => Get(1.0); set => Set(value); }
        public bool State { get => Get(false); set => Set(value); }
        public Agilent33220SweepFrequency Frequency => new Agilent33220SweepFrequency { Instrument = Instrument };
    }

    public class Agilent33220SweepFrequency : Agilent33220Part
    {
        public double Start { get => Get(100.0); set => Set(value); }
        public double Stop { get => Get(1000.0); set => Set(value); }
    }

    public class Agilent33220ArbitraryWaveform : Agilent33220Part
    {
        // Loads the points, each from -1 to 1, into volatile memory.
        public void SetData(ref double[] Data)
        {
            Instrument.Session.Check();
            if (Data.Any(point => point < -1 || point > 1))
                Error(-222, "Data out of range; waveform points must lie from -1 to 1");
            else
                Instrument.Loaded = (double[])Data.Clone();
        }

        public void CopyData(string Name)
        {
            Instrument.Session.Check();
            if (Instrument.Loaded == null)
                Error(-221, "Settings conflict; no waveform has been loaded");
            else
                Instrument.Waveforms[Name] = Instrument.Loaded;
        }

        // The stored waveform that the ARB function plays.
        public string User
        {
            get => Get("");
            set { if (Instrument.Waveforms.ContainsKey(value)) Set(value); else Error(-221, "Settings conflict; no waveform is stored as " + value); }
        }
    }

    public class Agilent33220StateStorage : Agilent33220Part
    {
        public void Save(int Number)
        {
            Instrument.Session.Check();
            Instrument.States[Number] = new Dictionary<string, object>(Instrument.Settings);
        }

        public void Recall(int Number)
        {
            Instrument.Session.Check();
            if (!Instrument.States.TryGetValue(Number, out Dictionary<string, object> state))
            {
                Error(-221, "Settings conflict; state " + Number + " has not been stored");
                return;
            }
            Instrument.Settings.Clear();
            foreach (var setting in state)
                Instrument.Settings.Add(setting.Key, setting.Value);
        }
    }
}
