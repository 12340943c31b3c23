// Stand-in for the U2701A oscilloscope driver as it runs in simulate mode: no instrument or COM
// exists on this machine. Each channel sees a fixed test signal, a sine of SignalFrequency and
// SignalAmplitude.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Ivi.Driver.Interop;

namespace Agilent.AgilentU2701A.Interop
{
    public enum AgilentU2701ATriggerModifierEnum { AgilentU2701ATriggerModifierNone }

    public enum AgilentU2701AMeasurementEnum { AgilentU2701AMeasurementFrequency }

    // CoClass lets Visual Basic and C# write New AgilentU2701A() for the class.
    [ComImport, Guid("5D1E2A70-2701-4A00-9000-000000002701"), CoClass(typeof(AgilentU2701AClass))]
    public interface AgilentU2701A : IIviDriver
    {
        AgilentU2701AIdentity Identity { get; }
        AgilentU2701ASystem System { get; }
        AgilentU2701ACollection<AgilentU2701AChannel> Channels { get; }
        AgilentU2701ACollection<IAgilentU2701AMeasurement> Measurements { get; }
        AgilentU2701AAcquisition Acquisition { get; }
        AgilentU2701ATrigger Trigger { get; }
        bool Initialized { get; }
        void Initialize(string ResourceName, bool IdQuery, bool Reset, string OptionString);
        void Close();
    }

    public interface IAgilentU2701AMeasurement
    {
        void ReadWaveform(int MaxTimeMilliseconds, ref double[] WaveformArray, ref double InitialX, ref double XIncrement);
        void ReadWaveformMeasurement(AgilentU2701AMeasurementEnum MeasFunction, int MaxTimeMilliseconds, ref double Measurement);
        void ReadFullWaveform(ref byte[] Data, ref int Count);
    }

    public class AgilentU2701AClass : AgilentU2701A
    {
        internal const double SignalFrequency = 1000, SignalAmplitude = 2;
        internal const int RecordPoints = 1000;

        readonly SimulatedSession session = new SimulatedSession();

        public AgilentU2701AClass()
        {
            Identity = new AgilentU2701AIdentity(session);
            System = new AgilentU2701ASystem(session);
            Acquisition = new AgilentU2701AAcquisition(session);
            var channels = new[] { new AgilentU2701AChannel(session), new AgilentU2701AChannel(session) };
            Channels = new AgilentU2701ACollection<AgilentU2701AChannel>(channels);
            Measurements = new AgilentU2701ACollection<IAgilentU2701AMeasurement>(
                channels.Select(channel => new AgilentU2701AMeasurement(session, channel, Acquisition)));
        }

        public AgilentU2701AIdentity Identity { get; }
        public AgilentU2701ASystem System { get; }
        public AgilentU2701ACollection<AgilentU2701AChannel> Channels { get; }
        public AgilentU2701ACollection<IAgilentU2701AMeasurement> Measurements { get; }
        public AgilentU2701AAcquisition Acquisition { get; }
        public AgilentU2701ATrigger Trigger { get; } = new AgilentU2701ATrigger();
        public IIviDriverUtility Utility => session;
        public bool Initialized => session.Initialized;

        public void Initialize(string ResourceName, bool IdQuery, bool Reset, string OptionString)
        {
            // IdQuery and Reset are ignored, and only a Simulate=true session opens, whereas the
            // real driver would connect to the instrument named by ResourceName.
            session.Initialize(ResourceName, OptionString);
        }

        public void Close()
        {
            session.Close();
        }
    }

    public class AgilentU2701AIdentity
    {
        readonly SimulatedSession session;

        internal AgilentU2701AIdentity(SimulatedSession session)
        {
            this.session = session;
        }

        public string Identifier => "AgilentU2701A";
        public string Revision => "1.0 (simulation stand-in)";
        public string Description => "Simulated U2701A USB oscilloscope driver";
        public string InstrumentModel { get { session.Check(); return "U2701A"; } }
        public string InstrumentFirmwareRevision { get { session.Check(); return "Simulated"; } }
    }

    public class AgilentU2701ASystem
    {
        readonly SimulatedSession session;

        internal AgilentU2701ASystem(SimulatedSession session)
        {
            this.session = session;
        }

        // The serial number is the fourth part of a USB resource string.
        public string SerialNumber
        {
            get
            {
                session.Check();
                string[] parts = session.Resource.Split("::");
                return parts.Length > 3 ? parts[3] : "";
            }
        }
    }

    // Channels and measurements, found by their names Channel1, Channel2, ... ignoring case.
    public class AgilentU2701ACollection<T>
    {
        readonly Dictionary<string, T> items = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);

        internal AgilentU2701ACollection(IEnumerable<T> items)
        {
            foreach (T item in items)
                this.items.Add("Channel" + (this.items.Count + 1), item);
        }

        public T this[string Name] => items.TryGetValue(Name, out T item) ? item : throw new ArgumentException("Unknown name: " + Name);
    }

    public class AgilentU2701AChannel
    {
        readonly SimulatedSession session;
        double range = 8;

        internal AgilentU2701AChannel(SimulatedSession session)
        {
            this.session = session;
        }

        /// <summary>
        /// Enabled and Offset are kept without checking that the session is initialized, unlike the
        /// IVI driver, whose calls fail on a session that is not initialized.
        /// </summary>
        public bool Enabled { get; set; }
        public double Offset { get; set; }

        // The volts across the screen, centred on Offset.
        public double Range
        {
            get => range;
            set { if (value > 0) range = value; else session.Error(-222, "Data out of range; the range must be greater than 0"); }
        }
    }

    public class AgilentU2701AAcquisition
    {
        readonly SimulatedSession session;
        double timePerRecord = 0.001;

        internal AgilentU2701AAcquisition(SimulatedSession session)
        {
            this.session = session;
        }

        public double StartTime { get; set; }

        public double TimePerRecord
        {
            get => timePerRecord;
            set { if (value > 0) timePerRecord = value; else session.Error(-222, "Data out of range; the record time must be greater than 0"); }
        }
    }

    public class AgilentU2701ATrigger
    {
        public AgilentU2701ATriggerModifierEnum Modifier { get; set; }
    }

    public class AgilentU2701AMeasurement : IAgilentU2701AMeasurement
    {
        readonly SimulatedSession session;
        readonly AgilentU2701AChannel channel;
        readonly AgilentU2701AAcquisition acquisition;

        internal AgilentU2701AMeasurement(SimulatedSession session, AgilentU2701AChannel channel, AgilentU2701AAcquisition acquisition)
        {
            this.session = session;
            this.channel = channel;
            this.acquisition = acquisition;
        }

        double Interval => acquisition.TimePerRecord / AgilentU2701AClass.RecordPoints;
        double Low => channel.Offset - channel.Range / 2;

        // Samples the test signal over the record as the channel sees it, clipped at its range's edges.
        double[] Acquire()
        {
            session.Check();
            if (!channel.Enabled)
                throw new InvalidOperationException("The channel is not enabled.");
            var points = new double[AgilentU2701AClass.RecordPoints];
            for (int i = 0; i < points.Length; i++)
            {
                double time = acquisition.StartTime + i * Interval;
                double volts = AgilentU2701AClass.SignalAmplitude * Math.Sin(2 * Math.PI * AgilentU2701AClass.SignalFrequency * time);
                points[i] = Math.Clamp(volts, Low, Low + channel.Range);
            }
            return points;
        }

        /// <summary>
        /// MaxTimeMilliseconds is ignored: the record is produced at once from the fixed test
        /// signal, whereas the real driver waits up to that time for an acquisition from the
        /// instrument.
        /// </summary>
        public void ReadWaveform(int MaxTimeMilliseconds, ref double[] WaveformArray, ref double InitialX, ref double XIncrement)
        {
            WaveformArray = Acquire();
            InitialX = acquisition.StartTime;
            XIncrement = Interval;
        }

        // The frequency from the times at which the record rises through its middle level.
        public void ReadWaveformMeasurement(AgilentU2701AMeasurementEnum MeasFunction, int MaxTimeMilliseconds, ref double Measurement)
        {
            // MeasFunction is not read; the frequency is returned whatever measurement is asked
            // for.
            double[] points = Acquire();
            double level = (points.Max() + points.Min()) / 2, first = 0, last = 0;
            int crossings = 0;
            for (int i = 1; i < points.Length; i++)
            {
                if (points[i - 1] >= level || points[i] < level)
                    continue;
                last = (i - 1 + (level - points[i - 1]) / (points[i] - points[i - 1])) * Interval;
                if (crossings++ == 0)
                    first = last;
            }
            if (crossings < 2)
                throw new InvalidOperationException("The record holds less than one period; no frequency can be measured.");
            Measurement = (crossings - 1) / (last - first);
        }

        // The raw 8-bit samples: 0 at the bottom of the range, 255 at its top.
        public void ReadFullWaveform(ref byte[] Data, ref int Count)
        {
            Data = Acquire().Select(volts => (byte)Math.Round((volts - Low) / channel.Range * 255)).ToArray();
            Count = Data.Length;
        }
    }
}
