' Starts each Visual Basic program through its assembly's entry point, in a working folder of its
' own, with Console output captured and an empty input.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test swaps the process-wide Console streams and current directory, which is why the
''' assembly attribute above turns off parallel test runs.
''' </summary>
Public Class ProgramTests

    Private Shared Function RunProgram(assemblyName As String, workFolder As String) As String
        ' Loads the program by assembly name and takes its entry point, so the test calls Main
        ' directly instead of starting a separate process.
        Dim entry = System.Reflection.Assembly.Load(assemblyName).EntryPoint
        Dim output As New StringWriter()
        ' The global state is saved here so that the Finally block can put it back.
        Dim oldOut = Console.Out, oldIn = Console.In, oldFolder = Directory.GetCurrentDirectory()
        Console.SetOut(output)
        ' With an empty reader, any read of the console returns at once instead of waiting for
        ' input.
        Console.SetIn(New StringReader(""))
        Directory.SetCurrentDirectory(workFolder)
        Try
            ' Main may be declared with or without a String array; the parameterless form gets no
            ' arguments, and the other gets one empty array.
            entry.Invoke(Nothing, If(entry.GetParameters().Length = 0, Nothing, New Object() {New String() {}}))
        Finally
            ' Restoring in Finally keeps a throwing program from leaving later tests writing into
            ' this StringWriter or running in this folder.
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
            Directory.SetCurrentDirectory(oldFolder)
        End Try
        Return output.ToString()
    End Function

    ' A working folder holding the script that Module1 names; makeFolder also makes the folder it measures.
    Private Shared Function ScriptFolder(makeFolder As Boolean) As String
        ' Each call gets its own new temporary folder, so tests do not see each other's files.
        Dim work = Directory.CreateTempSubdirectory().FullName
        Directory.CreateDirectory(Path.Combine(work, "Scripts"))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Scripts", "GetDirectorySize.vbs"), Path.Combine(work, "Scripts", "GetDirectorySize.vbs"))
        If makeFolder Then
            Dim measured = Path.Combine(work, "C:", "Program Files", "ActiveXperts")
            Directory.CreateDirectory(Path.Combine(measured, "sub"))
            ' New Byte(99) holds 100 bytes and New Byte(1233) holds 1234, so the folder and its
            ' subfolder total 100 + 1234 = 1334 bytes, the figure the first test expects.
            File.WriteAllBytes(Path.Combine(measured, "a.bin"), New Byte(99) {})
            File.WriteAllBytes(Path.Combine(measured, "sub", "b.bin"), New Byte(1233) {})
        End If
        Return work
    End Function

    <Fact>
    Public Sub ConsoleAppPrintsTheSizeOfTheFolder()
        Dim output = RunProgram("ConsoleApp", ScriptFolder(True))
        Assert.Contains("Completion Code              : 0", output)
        Assert.Contains("Return String                : 1334", output)
        Assert.Contains("Return Number                : 1334", output)
    End Sub

    <Fact>
    Public Sub ConsoleAppReportsAMissingFolderAsARunTimeError()
        Dim output = RunProgram("ConsoleApp", ScriptFolder(False))
        Assert.DoesNotContain("Completion Code              : 0", output)
        Assert.Contains("Completion Description       : Run-time error", output)
        Assert.Contains("Error Description            : Path not found", output)
        Assert.Contains("Error Code                   : 80070003", output)
    End Sub

    <Fact>
    Public Sub ConsoleAppReportsACompileErrorAtItsPlaceInTheScript()
        Dim work = ScriptFolder(True)
        ' The replacement script leaves a parenthesis unclosed on its second line, which the test
        ' expects as the reported error line.
        File.WriteAllText(Path.Combine(work, "Scripts", "GetDirectorySize.vbs"),
                          "Function GetDirectorySizeString(strDirectory)" & vbLf & "  GetDirectorySizeString = (1" & vbLf & "End Function")
        Dim output = RunProgram("ConsoleApp", work)
        Assert.Contains("Completion Description       : Compile error", output)
        Assert.Contains("Error Line                   : 2", output)
    End Sub

    <Fact>
    Public Sub AppRunsASimulatedOscilloscopeSession()
        Dim output = RunProgram("App", Directory.CreateTempSubdirectory().FullName)
        ' Splitting on LF and trimming CR lets the checks match lines whether the output uses LF
        ' or CRLF endings.
        Dim lines = output.Split(vbLf).Select(Function(line) line.TrimEnd(vbCr)).ToList()
        Assert.Contains("Serial#          : MY00000B12", lines)
        ' Substring(13) drops the 13-character "Frequency -> " prefix, and the value is compared
        ' to 6 decimal places.
        Assert.Equal(1000, Double.Parse(lines.Single(Function(line) line.StartsWith("Frequency -> ")).Substring(13)), 6)
        Dim first = lines.IndexOf("Waveform Points:") + 1
        For i = 0 To 49
            ' Point i is expected to be 2·sin(2π·1000·i·0.00001); for i = 25 that is 2·sin(π/2) =
            ' 2. The 50 points span 0.0005 s, which is half of the 1 ms period.
            Assert.Equal(2 * Math.Sin(2 * Math.PI * 1000 * i * 0.00001), Double.Parse(lines(first + i)), 9)
        Next
        Assert.Contains("ErrorQuery       : 0, No error", lines)
        Assert.Contains("Closing initialized driver...", lines)
    End Sub

End Class
