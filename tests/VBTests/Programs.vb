Imports System.IO

''' <summary>
''' Runs a built program under Mono as a user does, with the given lines on its standard input.
''' </summary>
Module Programs

    Function Run(exe As String, arguments As String, ParamArray input As String()) As String
        Using program = Start(exe, arguments, input)
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Starts the program, gives it the lines and closes its standard input; its output is left to read.</summary>
    Function Start(exe As String, arguments As String, ParamArray input As String()) As Process
        Dim startInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim program = Process.Start(startInfo)
        For Each line In input
            program.StandardInput.WriteLine(line)
        Next
        program.StandardInput.Close()
        Return program
    End Function

    Function NewTempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Module
