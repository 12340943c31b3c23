// Starts each C# program through its assembly's entry point, in a working folder of its own, with
// Console output captured and an empty input.
using System;
using System.IO;
using System.Linq;
using System.Reflection;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// These runs swap Console.Out, Console.In and the current directory, which the whole process
/// shares, so the assembly attribute keeps these tests from running in parallel.
/// </summary>
public class ProgramTests
{
    /// <summary>
    /// This calls Main with an empty argument array, or with none when Main takes no parameters. It
    /// restores the console and the folder in finally even when the program throws, so that
    /// exception reaches the test wrapped in a TargetInvocationException. Output is split on \n
    /// with any trailing \r dropped, so both line-ending styles compare alike.
    /// </summary>
    static string[] RunProgram(string assemblyName, string workFolder)
    {
        MethodInfo entry = Assembly.Load(assemblyName).EntryPoint;
        var output = new StringWriter();
        TextWriter oldOut = Console.Out;
        TextReader oldIn = Console.In;
        string oldFolder = Directory.GetCurrentDirectory();
        Console.SetOut(output);
        Console.SetIn(new StringReader(""));
        Directory.SetCurrentDirectory(workFolder);
        try
        {
            entry.Invoke(null, entry.GetParameters().Length == 0 ? null : new object[] { new string[0] });
        }
        finally
        {
            Console.SetOut(oldOut);
            Console.SetIn(oldIn);
            Directory.SetCurrentDirectory(oldFolder);
        }
        return output.ToString().Split('\n').Select(line => line.TrimEnd('\r')).ToArray();
    }

    [Fact]
    public void U2701ADemoRunsASimulatedOscilloscopeSessionAndSavesTheWaveform()
    {
        string work = Directory.CreateTempSubdirectory().FullName;
        string[] lines = RunProgram("U2701ADemo", work);
        Assert.Contains("Serial#           : MY00000B12", lines);
        // Substring(11) skips the 11 characters of "Frequency= ", and the value must match 1000 to
        // 6 decimal places.
        Assert.Equal(1000, double.Parse(lines.Single(line => line.StartsWith("Frequency= ")).Substring(11)), 6);
        int first = Array.IndexOf(lines, "Waveform points:") + 1;
        // The first 50 printed points must follow a 2 V, 1 kHz sine sampled every 1e-5 s, to 9
        // decimal places.
        for (int i = 0; i < 50; i++)
            Assert.Equal(2 * Math.Sin(2 * Math.PI * 1000 * i * 1e-5), double.Parse(lines[first + i]), 9);
        Assert.Contains("ErrorQuery        : 0, No error", lines);
        Assert.Contains("Closing initialized driver...", lines);
        Assert.Equal(1000, File.ReadAllLines(Path.Combine(work, "waveform_points.log")).Length);
        byte[] raw = File.ReadAllBytes(Path.Combine(work, "data.bin"));
        Assert.Equal(1000, raw.Length);
        // With a zero offset and the first sample at 0 V, the raw value is (0 + Range/2) / Range *
        // 255 = 127.5, which Math.Round rounds to the even 128.
        Assert.Equal(128, raw[0]);
    }

    [Fact]
    public void Example1RunsASimulatedFunctionGeneratorSession()
    {
        string[] lines = RunProgram("Example1", Directory.CreateTempSubdirectory().FullName);
        for (int state = 1; state <= 4; state++)
            Assert.Contains(lines, line => line.EndsWith("Saved to instrument state: " + state));
        Assert.Contains(" State 3 Recalled and Enabled", lines);
        // No instrument error was queued on the way.
        Assert.Equal("ErrorQuery: 0, No error", lines.Single(line => line.StartsWith("ErrorQuery")));
        Assert.Contains("  Driver Closed", lines);
    }
}
