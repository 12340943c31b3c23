''' <summary>
''' Runs one function from a VBScript file through the AxScript scripting object and prints the
''' outcome to the console. Main sets the script path, function name and parameter, calls Run, then
''' prints return values when the completion code is zero and error details otherwise.
''' </summary>
Module Module1

    Sub Main()
        ' Run Script in ActiveXperts Network Monitor directory
        ' Copy GetDirectorySize.vbs to C:\Program Files\ActiveXperts\Network Monitor

        Dim XScripting As AxScript.XScripting
        XScripting = New AxScript.XScriptingClass()

        XScripting.Clear()

        ' Enter complete path of 'GetDirectorySize.vbs' here:
        XScripting.ScriptFile = System.IO.Directory.GetCurrentDirectory() + "\Scripts\GetDirectorySize.vbs"

        XScripting.Function = "GetDirectorySizeString"

        ' Enclose parameters that contain a space with special quotes characters.
        XScripting.Parameter1 = Chr(34) & "C:\Program Files\ActiveXperts" & Chr(34)

        Dim Completion As AxScript.XCompletion
        Completion = XScripting.Run()

        Console.WriteLine("Completion Code              : {0}", Completion.CompletionCode)
        Console.WriteLine("Completion Description       : {0}", Completion.CompletionDescription)

        If Completion.CompletionCode = 0 Then
            Console.WriteLine("Return String                : {0}", Completion.FunctionReturnString)
            Console.WriteLine("Return Number                : {0}", Completion.FunctionReturnNumber)
        Else
            Console.WriteLine("Error Source                 : {0}", Completion.CompletionErrorSource)
            Console.WriteLine("Error Description            : {0}", Completion.CompletionErrorDescription)
            Console.WriteLine("Error Line                   : {0}", Completion.CompletionErrorLine)
            Console.WriteLine("Error Char                   : {0}", Completion.CompletionErrorChar)
            ' The format writes the error code as hexadecimal, right-aligned in eight characters,
            ' so 255 prints as six spaces then FF.
            Console.WriteLine("Error Code                   : {0,8:X}", Completion.CompletionErrorCode)
        End If
    End Sub

End Module
