/*
 * Drives one simulated oscilloscope session from start to finish. It initializes the driver,
 * configures channel 1, acquisition and trigger, then takes a frequency measurement, a waveform
 * and the full raw waveform. It prints 50 points and saves the waveform and the raw bytes to
 * files. Instrument errors are drained after that, and the session is closed whether or not an
 * exception occurred.
 */
using System;

class U2701ADemo
{
	[STAThread]
	static void Main(string[] args)
	{
		String       resDesc  = "USB0::2391::10520::MY00000B12::0::INSTR";
		// Simulate=true lets the driver run without hardware attached.
		String       initOpts = "Simulate=true, QueryInstrStatus=true, DriverSetup= Trace=false, TraceName=TraceOut";

		// create instance of driver
		Agilent.AgilentU2701A.Interop.AgilentU2701A ivi = new Agilent.AgilentU2701A.Interop.AgilentU2701AClass();

		// do an Init (simulating)
		try
		{  
			// get identity properties
			Console.WriteLine("Description       : " + ivi.Identity.Description);
			// Driver identity is read before Initialize, while model, firmware and serial number
			// are only read after it.
			Console.WriteLine("Identifier        : " + ivi.Identity.Identifier);
			Console.WriteLine("Revision          : " + ivi.Identity.Revision);

			// The two true arguments request an identity query and a reset during initialization.
			ivi.Initialize(resDesc, true, true, initOpts);

			// get InstrumentModel property
			Console.WriteLine("InstrumentModel   : " + ivi.Identity.InstrumentModel);
			// get InstrumentFirmwareRevision property
			Console.WriteLine("FirmwareRevision  : " + ivi.Identity.InstrumentFirmwareRevision);
			// get SerialNumber property
			Console.WriteLine("Serial#           : " + ivi.System.SerialNumber);

			ivi.Channels["CHANNEL1"].Enabled = true;
			ivi.Channels["Channel1"].Range = 8.0;
			ivi.Channels["Channel1"].Offset = 0;
			ivi.Acquisition.TimePerRecord = 0.01;
			ivi.Acquisition.StartTime = 0;
			ivi.Trigger.Modifier = Agilent.AgilentU2701A.Interop.AgilentU2701ATriggerModifierEnum.AgilentU2701ATriggerModifierNone;

			// Reading a Waveform
			double[] waveDataArray = new double[1250];
			// Full waveform data
			System.Byte[] IND = new System.Byte[0];
			// The driver fills both IND and nIND through their ref arguments, replacing the empty
			// array.
			int nIND = 0;

			// Read the measurement result
			double initialX = 0;
			double xIncrement = 0;
			// The same timeout value is passed to both waveform reads.
			int readMaxTime = 2000;
			double measurementResult = 0.0;
			Agilent.AgilentU2701A.Interop.IAgilentU2701AMeasurement meas = ivi.Measurements["Channel1"];
			meas.ReadWaveformMeasurement(Agilent.AgilentU2701A.Interop.AgilentU2701AMeasurementEnum.AgilentU2701AMeasurementFrequency, readMaxTime, ref measurementResult);
			// Because the array is passed by ref, the driver may return a different array than the
			// 1250-element one allocated above; initialX and xIncrement are outputs.
			meas.ReadWaveform(readMaxTime, ref waveDataArray, ref initialX, ref xIncrement);

			// Read the full waveform
			meas.ReadFullWaveform(ref IND, ref nIND);

			// Print the measurement result
			System.Console.WriteLine("Frequency= {0}", measurementResult);

			// Read the output
			Console.WriteLine("Waveform points:");
			// This loop needs at least 50 returned points; fewer throw an
			// IndexOutOfRangeException, which the catch below reports.
			for(int i=0;i<50; i++)
				Console.WriteLine(waveDataArray[i].ToString());
           
			//  Writing the results to a file  
			writetofile("waveform_points.log", waveDataArray);
			writebinarytofile("data.bin", IND);

			// Check for any errors from the instrument.
			ReadInstrumentErrors(ivi);
		}
		catch (Exception ex)
		{
			// Execution continues after the message so the session still gets closed.
			Console.WriteLine("\nException Error:\n  " + ex.Message);
		}

		// close the session
		if (ivi.Initialized)
		{
			Console.WriteLine("\nClosing initialized driver...");
			// Initialized is checked because a failure before Initialize leaves nothing to close.
			ivi.Close();
		}

		// wait for user to press the enter key
		Console.Write("\nDone - Press Enter to Exit ");
		Console.ReadLine();
	}

	static void ReadInstrumentErrors(Ivi.Driver.Interop.IIviDriver IviDrvr) 
	{
		// Any nonzero start value makes the loop query at least once; the final code 0 is printed
		// before it stops.
		int ErrCode = 999;
		string ErrMessage = null;

		
		Console.WriteLine();			
		while (ErrCode != 0)
		{
			IviDrvr.Utility.ErrorQuery(ref ErrCode, ref ErrMessage);
			Console.WriteLine("ErrorQuery        : {0}, {1}", ErrCode, ErrMessage);				
		}
	}

	// writetofile - function to write data array to a file
	public static void writetofile(string filename, double[] data)
	{
		// An existing file is overwritten; each value goes on its own line, formatted with the
		// current culture.
		System.IO.StreamWriter sr = new System.IO.StreamWriter(filename); 
		for (int i = 0; i < data.Length; i++)
		{
			sr.WriteLine(data[i]);
		}  
		sr.Close();  
	}

	// writebinarytofile - function to write the binary data as a binary file
	public static void writebinarytofile(string filename, byte[] data)
	{
		System.IO.FileStream f1 = new System.IO.FileStream(filename,System.IO.FileMode.Create,System.IO.FileAccess.Write);
		System.IO.BinaryWriter f2 = new System.IO.BinaryWriter(f1);
		// Writes the raw bytes with no length prefix; closing the writer also closes the stream.
		f2.Write(data);
		f2.Close();
	}
}
