' Runs one oscilloscope session from start to close. It prints driver identity before Initialize
' and instrument details after it, then sets up Channel1, reads a waveform and its frequency, and
' drains the error queue. An exception anywhere in that sequence skips the remaining steps and
' only its message is printed. The session is then closed only if it reports being initialized.
Imports Ivi.Driver.Interop
Imports Agilent.AgilentU2701A.Interop

Namespace Example1
Module Module1

	Sub Main()

		Dim Session As New AgilentU2701A()
		Dim FirstMeasure As Double

		Try

			' These driver identity values are read before Initialize, while the instrument model,
			' firmware and serial number are read only after it.
			Console.WriteLine("Identifier       : {0}", Session.Identity.Identifier)
			Console.WriteLine("Revision         : {0}", Session.Identity.Revision)
			Console.WriteLine("Description      : {0}", Session.Identity.Description)

			'Initialize with Simulate mode = true, so no hardware is needed.
			'You can also add other options, for example "Cal=false, TraceDriver=true, CacheValues=false"

			Session.Initialize("USB0::2391::10520::MY00000B12::0::INSTR", True, True, "Simulate=true")

			Console.WriteLine("InstrumentModel  : {0}", Session.Identity.InstrumentModel)
			Console.WriteLine("FirmwareRevision : {0}", Session.Identity.InstrumentFirmwareRevision)
			Console.WriteLine("Serial#          : {0}", Session.System.SerialNumber)


			'Next we enable the Channel, set the Offset and the Range, and the Acquisition timing.
			Session.Channels.Item("Channel1").Enabled = True
			Session.Channels.Item("Channel1").Offset = 0.0
			Session.Channels.Item("Channel1").Range = 8
			Session.Acquisition.TimePerRecord = 0.01
			Session.Acquisition.StartTime = 0

			'Now we read a 1000 point waveform on Channel 1 - this also makes a measurement for Frequency.
			Dim xIncrement As Double
			Dim initialX As Double
			' The upper bound of 1250 gives 1251 elements, more than the 1000 points requested, so
			' indexes 0 through 49 printed below are within the array.
			Dim data(1250) As Double
			With Session.Measurements.Item("Channel1")
				.ReadWaveform(1000, data, initialX, xIncrement)
				.ReadWaveformMeasurement(AgilentU2701AMeasurementEnum.AgilentU2701AMeasurementFrequency, 1000, FirstMeasure)

			End With
			'We can also retrieve after the waveform is read.
			Console.WriteLine("Frequency -> " + FirstMeasure.ToString())
			Console.WriteLine("Waveform Points:")
			' An Int16 counter is enough for 0 to 49, so only the first fifty points are printed.
			Dim k As Int16
			For k = 0 To 49
				Console.WriteLine(data(k))
			Next

			ReadInstrumentError(Session)

		Catch Ex As Exception
			Console.WriteLine()
			Console.WriteLine("Exception Error:")
			Console.WriteLine("  " & Ex.Message)
		End Try

		'Before exiting the Sub, we test the connection of Session to hardware.
		'Given the Session is initialized with Simulation = true, Session.Initialized will equal true.

		If Session.Initialized = True Then
			Console.WriteLine()
			Console.WriteLine("Closing initialized driver...")
			Session.Close()
		End If

		Console.WriteLine()
		Console.Write("Done - Press Enter to Exit ")
		Console.ReadLine()

	End Sub

	''' <summary>
	''' ErrorNumber starts at 999 so the loop runs at least once, and it stops when ErrorQuery
	''' returns 0.
	''' </summary>
	Public Sub ReadInstrumentError(ByVal agDrvr As IIviDriver)

		Dim ErrorNumber As Object
		Dim ErrorMessage As Object

		'Check for errors
		ErrorNumber = 999
		ErrorMessage = vbNullString

		Console.WriteLine()

		'Loop until ErrNum = SUCCESS
		Do While ErrorNumber <> 0

			'Read Error Queue
			agDrvr.Utility.ErrorQuery(ErrorNumber, ErrorMessage)

			' The line is printed after every query, so the final entry with error number 0 is
			' shown as well.
			Console.WriteLine("ErrorQuery       : {0}, {1}", ErrorNumber, ErrorMessage)

		Loop 'Do While ErrorNumber

	End Sub 'ReadInstrumentError

End Module
End Namespace
