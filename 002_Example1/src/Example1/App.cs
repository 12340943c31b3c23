using System;

namespace Example1
{
	public class App
	{
		[STAThread]

        public static void Main(string[] args)
        {
            // This is declared outside the try so that the finally block can close it.
            global::Agilent.Agilent33220.Interop.Agilent33220 Driver = null;

            try
            {
                //Create the driver
                Driver = new Agilent.Agilent33220.Interop.Agilent33220Class();
                
                //Print Driver Info
                String identifier = Driver.Identity.Identifier;
                // These values describe the driver itself, so they can be read before Initialize.
                // The instrument identity values are only read after it.
                Console.WriteLine("Identifier: {0}", identifier);
                String revision = Driver.Identity.Revision;
                Console.WriteLine("Revision: {0}", revision);
                String description = Driver.Identity.Description;
                Console.WriteLine("Description: {0}", description);

                //Specify the VISA resourceDescriptor
                String resourceDescriptor = "GPIB0::10::INSTR";

                //Specify the initial version of the Options parameter.
                //This string should be formatted exactly as a Name=Value pair.
                //Each Name=Value pair set should be separated with a comma.
                //The name is case-insensitive.
                String optionsString = "QueryInstrStatus=true, Simulate=true";

                //Specify the initial version of the DriverSetup parameter.
                //This string should be formatted exactly as a Name=Value pair.
                //Each Name=Value pair set should be separated with a comma.
                //The name is case-insensitive.
                //
                //The DriverSetup is an optimization that causes the driver to initialize itself
                //with an already installed instrument instead of taking the extra time to aquire
                //the instrument configuration information directly from the instrument itself.
                String driverSetupString = "DriverSetup= Model=, Trace=false";

                //Initialize the driver
                Driver.Initialize(resourceDescriptor, false, true, optionsString + "," + driverSetupString);
                Console.WriteLine("  Driver Initialized");

                //Clear the status
                Driver.Status.Clear();

                //Print instrument Info
                String model = Driver.Identity.InstrumentModel;
                // The model string decides below whether the option number is queried.
                Console.WriteLine("InstrumentModel: {0}", model);
                String firmwareRevision = Driver.Identity.InstrumentFirmwareRevision;
                Console.WriteLine("InstrumentFirmwareRevision: {0}", firmwareRevision);
                String manufacturer = Driver.Identity.InstrumentManufacturer;
                Console.WriteLine("InstrumentManufacturer: {0}\n", manufacturer);

                //Verify option installed
                String optionNumber = "000";
                // Only models containing "33210" are asked for their option number. Every other
                // model is assumed to have "002", so the arbitrary waveform block runs for it.
                if (-1 != (model.IndexOf("33210")))
                    optionNumber = Driver.System2.GetOptionNumber();
                else
                    optionNumber = "002";

                /*****************************************
                 *  AM modulated sinusoid
                 *****************************************/
                Console.Write("Defining Sinewave with AM... ");

                //Reset instrument
                Driver.Utility.Reset();

                //Configure output
                Driver.Output.Function = global::Agilent.Agilent33220.Interop.Agilent33220OutputFunctionEnum.Agilent33220OutputFunctionSine;
                Driver.Output.Frequency = 5000;
                Driver.Output.Voltage.Amplitude = 5;

                //Configure amplitude modulation
                Driver.AM.InternalFunction = global::Agilent.Agilent33220.Interop.Agilent33220AMInternalFunctionEnum.Agilent33220AMInternalFunctionSine;
                Driver.AM.InternalFrequency = 200;
                // This is a 200 Hz sine modulating the 5 kHz carrier at 80% depth.
                Driver.AM.Depth = 80;
                Driver.AM.State = true;

                //Save instrument state
                Driver.StateStorage.Save(1);
                Console.WriteLine("Saved to instrument state: 1");



                /*****************************************
                 * Pulse
                 *****************************************/
                Console.Write("Defining Pulse waveform...   ");

                //Reset instrument
                Driver.Utility.Reset();

                //Configure output
                Driver.Output.Function = global::Agilent.Agilent33220.Interop.Agilent33220OutputFunctionEnum.Agilent33220OutputFunctionPulse;
                Driver.Output.Voltage.Low = 0;
                Driver.Output.Voltage.High = 0.75;

                //Configure pulse
                Driver.Pulse.Period = 1e-3;
                // A 0.1 ms width in a 1 ms period gives a 10% duty cycle.
                Driver.Pulse.Width = 1e-4;
                Driver.Pulse.Transition = 20e-9;

                //Save instrument state
                Driver.StateStorage.Save(2);
                Console.WriteLine("Saved to instrument state: 2");



                /*****************************************
                 * Linear Sweep
                 *****************************************/
                Console.Write("Defining Linear Sweep...     ");

                //Reset instrument
                Driver.Utility.Reset();

                //Configure output
                Driver.Output.Function = global::Agilent.Agilent33220.Interop.Agilent33220OutputFunctionEnum.Agilent33220OutputFunctionSine;
                Driver.Output.Voltage.Amplitude = 1;

                //Configure sweep
                Driver.Sweep.Spacing = global::Agilent.Agilent33220.Interop.Agilent33220SweepSpacingEnum.Agilent33220SweepSpacingLinear;
                Driver.Sweep.Time = 1;
                Driver.Sweep.Frequency.Start = 100;
                // This sweeps 100 Hz to 20 kHz linearly in 1 s, about 19.9 kHz per second.
                Driver.Sweep.Frequency.Stop = 20000;
                Driver.Sweep.State = true;

                //Save instrument state
                Driver.StateStorage.Save(3);
                Console.WriteLine("Saved to instrument state: 3");



                /*****************************************
                 * Arbitrary waveform
                 *****************************************/
                if (-1 != (optionNumber.IndexOf("2")))
                {
                    Console.Write("Defining Arbitrary Pulse...  ");

                    //Create an array of doubles containing the pulse
                    int j;
                    // The 4000-point pulse rises over points 0-4 (0, 0.2 … 0.8), holds 1 on points
                    // 5-204, falls over 205-210 (1, 0.8 … 0) and is 0 from 211 on. At 5000 Hz each
                    // point is 50 ns, so the flat top lasts 200 × 50 ns = 10 µs.
                    double[] arbArray = new double[4000];
                    for (j = 0; j < 5; j++)
                        arbArray[j] = (double)j / 5;
                    for (j = 5; j < 205; j++)
                        arbArray[j] = 1;
                    for (j = 205; j < 211; j++)
                        arbArray[j] = (double)(210 - j) / 5;
                    for (j = 211; j < 4000; j++)
                        arbArray[j] = 0;

                    //Reset instrument
                    Driver.Utility.Reset();

                    //Create the arb from the array of doubles
                    Driver.ArbitraryWaveform.SetData(ref arbArray);
                    // The data must finish loading before CopyData; otherwise "PULSE" may be
                    // copied from an incomplete waveform.
                    Driver.System.WaitForOperationComplete(30000);

                    //Copy to non-volatile memory
                    Driver.ArbitraryWaveform.CopyData("PULSE");

                    //Select user-defined waveform
                    Driver.ArbitraryWaveform.User = "PULSE";

                    //Configure output
                    Driver.Output.Function = global::Agilent.Agilent33220.Interop.Agilent33220OutputFunctionEnum.Agilent33220OutputFunctionARB;
                    Driver.Output.Frequency = 5000;
                    Driver.Output.Voltage.Amplitude = 5;

                    //Save instrument state
                    Driver.StateStorage.Save(4);
                    Console.WriteLine("Saved to instrument state: 4");
                }

                //Recall and Enable Linear Sweep
                Driver.StateStorage.Recall(3);
                // Output is enabled after the recall, so it applies to the recalled sweep setup.
                Driver.Output.State = true;
                Console.WriteLine("\n State 3 Recalled and Enabled");

                /*****************************************
                 * Get any errors
                 *****************************************/
                int ErrorNumber = -1;
                String ErrorMessage = null;
                Console.WriteLine("");
                while (0 != ErrorNumber)
                {
                    Driver.Utility.ErrorQuery(ref ErrorNumber, ref ErrorMessage);
                    Console.WriteLine("ErrorQuery: {0}, {1}", ErrorNumber, ErrorMessage);
                }
            }
            //Catch any General Exceptions
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
            finally
            {
                // If the constructor or Initialize threw, there is no open session to close, so
                // Close is skipped.
                if ((null != Driver) && (Driver.Initialized))
                {
                    Driver.Close();
                    Console.WriteLine("  Driver Closed");
                }
            }
            
            Console.WriteLine("\nDone - Press Enter to Exit");
            Console.ReadLine();
        }
    }
}
