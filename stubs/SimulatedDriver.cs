// Plain stand-in for the vendor's IVI-COM driver and an 81150-class instrument, written from what
// these programs call. It reaches no bus: Initialize opens a session only with Simulate=true, on a
// simulated instrument that keeps its settings and error queue per resource name for the process.
using System;
using System.Collections.Generic;
using Ivi.Driver.Interop;
using Ivi.Fgen.Interop;

namespace Ivi.Driver.Interop
{
	/// <summary>
	/// Imitates the IVI-COM driver interfaces that these programs use for an 81150-class generator.
	/// The driver object opens a session on a simulated Instrument that is shared per resource
	/// name. Identity, Utility, System and Channels reach that instrument through the session, so
	/// they throw until Initialize has run.
	/// </summary>
	public interface IIviDriver
	{
		DriverUtility Utility { get; }
	}

	public class DriverUtility
	{
		readonly Func<Agilent.Agilent81150.Interop.Instrument> instrument;
		internal DriverUtility(Func<Agilent.Agilent81150.Interop.Instrument> instrument) { this.instrument = instrument; }

		// Takes the oldest queued error off, or gives 0, "No error" when none is left.
		public void ErrorQuery(ref int errorCode, ref string errorMessage)
		{
			var errors = instrument().Errors;
			(errorCode, errorMessage) = errors.Count > 0 ? errors.Dequeue() : (0, "No error");
		}
	}
}

namespace Ivi.Fgen.Interop
{
	public enum IviFgenWaveformEnum { IviFgenWaveformSine = 1 }
	public enum IviFgenAMInternalWaveformEnum { IviFgenAMInternalWaveformSine = 1 }
}

namespace Agilent.Agilent81150.Interop
{
	public enum Agilent81150OutputFunctionEnum { Agilent81150OutputFunctionSquare = 1, Agilent81150OutputFunctionPulse = 2 }
	public enum Agilent81150PWMInternalFunctionEnum { Agilent81150PWMInternalFunctionSine = 1, Agilent81150PWMInternalFunctionTriangle = 2 }
	public enum Agilent81150PWMSourceEnum { Agilent81150PWMSourceInternal = 1 }

	public interface Agilent81150 : IIviDriver
	{
		DriverIdentity Identity { get; }
		bool Initialized { get; }
		Channels Channels { get; }
		void Initialize(string resourceName, bool idQuery, bool reset, string optionString);
		void Close();
	}

	public interface IAgilent81150Channel
	{
		Output Output { get; }
		Pulse Pulse { get; }
		PWM PWM { get; }
	}

	public interface IAgilent81150Channel2 : IAgilent81150Channel
	{
		StandardWaveform StandardWaveform { get; }
		AM AM { get; }
	}

	public class Agilent81150Class : Agilent81150
	{
		Instrument session;

		public Agilent81150Class()
		{
			Identity = new DriverIdentity(Open);
			Utility = new DriverUtility(Open);
			System = new DriverSystem(Open);
		}

		public DriverIdentity Identity { get; }
		public DriverUtility Utility { get; }
		public DriverSystem System { get; }
		public bool Initialized => session != null;
		public Channels Channels => new Channels(Open());
		public Channels Channels2 => Channels;

		/// <summary>
		/// idQuery is ignored here, and only Simulate in the option string is read. An IVI driver
		/// given idQuery true checks that the instrument identifies as a supported model.
		/// </summary>
		public void Initialize(string resourceName, bool idQuery, bool reset, string optionString)
		{
			bool simulate = false;
			foreach (var option in optionString.Split(','))
			{
				var pair = option.Split('=', 2);
				if (pair.Length == 2 && pair[0].Trim().Equals("Simulate", StringComparison.OrdinalIgnoreCase))
					bool.TryParse(pair[1].Trim(), out simulate);
			}
			if (!simulate)
				throw new InvalidOperationException($"No instrument can be reached at {resourceName}: this stand-in driver only simulates (Simulate=true).");
			session = Instrument.At(resourceName, reset);
		}

		public void Close() => session = null;

		Instrument Open() => session ?? throw new InvalidOperationException("No session is open: call Initialize first.");
	}

	public class DriverIdentity
	{
		readonly Func<Instrument> instrument;
		internal DriverIdentity(Func<Instrument> instrument) { this.instrument = instrument; }

		/// <summary>
		/// These three values are fixed text here, whereas a real driver reports its own
		/// identifier, revision and description.
		/// </summary>
		public string Identifier => "SimulatedDriver";
		public string Revision => "1.0";
		public string Description => "Stand-in driver for an 81150-class pulse/function generator (simulation only)";
		public string InstrumentModel => instrument().Model;
		public string InstrumentFirmwareRevision => instrument().FirmwareRevision;
	}

	public class DriverSystem
	{
		readonly Func<Instrument> instrument;
		internal DriverSystem(Func<Instrument> instrument) { this.instrument = instrument; }

		public string SerialNumber => instrument().SerialNumber;
	}

	// The simulated instrument: one per resource name, living as long as the process.
	public class Instrument
	{
		static readonly Dictionary<string, Instrument> instruments = new Dictionary<string, Instrument>();

		internal readonly Queue<(int, string)> Errors = new Queue<(int, string)>();
		internal readonly Dictionary<string, Channel> Channels = new Dictionary<string, Channel>();
		internal string Model => "SIM81150";
		internal string FirmwareRevision => "1.0";
		internal string SerialNumber { get; }

		Instrument(string resourceName)
		{
			SerialNumber = "SIM-" + resourceName;
			Channels["Channel1"] = new Channel(this);
			Channels["Channel2"] = new Channel(this);
		}

		// reset puts the instrument back to its power-on state.
		internal static Instrument At(string resourceName, bool reset)
		{
			if (reset || !instruments.TryGetValue(resourceName, out var instrument))
				instruments[resourceName] = instrument = new Instrument(resourceName);
			return instrument;
		}

		internal Channel Channel(string name) =>
			Channels.TryGetValue(name, out var channel) ? channel : throw new ArgumentException($"Unknown channel name: {name}");

		// A value the instrument can't take is not stored: it queues -222 instead.
		internal void Set<T>(ref T setting, T value, bool inRange)
		{
			if (inRange)
				setting = value;
			else
				Errors.Enqueue((-222, "Data out of range"));
		}

		internal static bool Percent(double value) => value >= 0 && value <= 100;
	}

	public class Channels
	{
		readonly Instrument instrument;
		internal Channels(Instrument instrument) { this.instrument = instrument; }
		public IAgilent81150Channel this[string name] => instrument.Channel(name);
		public IAgilent81150Channel2 Item2(string name) => instrument.Channel(name);
	}

	public class Channel : IAgilent81150Channel2
	{
		internal Channel(Instrument instrument)
		{
			Output = new Output(instrument);
			Pulse = new Pulse(instrument);
			PWM = new PWM(instrument);
			StandardWaveform = new StandardWaveform(instrument);
			AM = new AM(instrument);
		}

		public Output Output { get; }
		public Pulse Pulse { get; }
		public PWM PWM { get; }
		public StandardWaveform StandardWaveform { get; }
		public AM AM { get; }
	}

	public class Output
	{
		readonly Instrument instrument;
		double frequency;
		internal Output(Instrument instrument) { this.instrument = instrument; }

		public double Load { get; set; }
		public double Impedance { get; set; }
		public Agilent81150OutputFunctionEnum Function { get; set; }
		public double Frequency { get => frequency; set => instrument.Set(ref frequency, value, value > 0); }
		public Voltage Voltage { get; } = new Voltage();
		public bool Enabled { get; set; }
	}

	public class Voltage
	{
		public double Amplitude { get; set; }
		public double Low { get; set; }
		public double High { get; set; }
	}

	public class Pulse
	{
		readonly Instrument instrument;
		double dutyCycle;
		internal Pulse(Instrument instrument) { this.instrument = instrument; }

		public double DutyCycle { get => dutyCycle; set => instrument.Set(ref dutyCycle, value, Instrument.Percent(value)); }
	}

	public class PWM
	{
		readonly Instrument instrument;
		double internalFrequency, deviationDutyCycles;
		internal PWM(Instrument instrument) { this.instrument = instrument; }

		public Agilent81150PWMInternalFunctionEnum InternalFunction { get; set; }
		public double InternalFrequency { get => internalFrequency; set => instrument.Set(ref internalFrequency, value, value > 0); }
		public double DeviationDutyCycles { get => deviationDutyCycles; set => instrument.Set(ref deviationDutyCycles, value, Instrument.Percent(value)); }
		public Agilent81150PWMSourceEnum Source { get; set; }
		public bool Enabled { get; set; }
	}

	public class StandardWaveform
	{
		readonly Instrument instrument;
		double frequency;
		internal StandardWaveform(Instrument instrument) { this.instrument = instrument; }

		public IviFgenWaveformEnum Waveform { get; set; }
		public double Frequency { get => frequency; set => instrument.Set(ref frequency, value, value > 0); }
		public double Amplitude { get; set; }
	}

	public class AM
	{
		readonly Instrument instrument;
		double internalFrequency, internalDepth;
		internal AM(Instrument instrument) { this.instrument = instrument; }

		public IviFgenAMInternalWaveformEnum InternalWaveform { get; set; }
		public double InternalFrequency { get => internalFrequency; set => instrument.Set(ref internalFrequency, value, value > 0); }
		public double InternalDepth { get => internalDepth; set => instrument.Set(ref internalDepth, value, Instrument.Percent(value)); }
		public bool Enabled { get; set; }
	}
}
