Imports System.Diagnostics
Imports System.IO

''' <summary>Runs the start (the host program) as a user would, in a settings folder of its own.</summary>
Public Module Host

    ''' <summary>
    ''' Runs SeltaDexHost.exe under mono from the test output folder, with XDG_CONFIG_HOME set to
    ''' configHome. It returns everything the program wrote to standard output once it has exited.
    ''' </summary>
    Public Function Run(configHome As String, ParamArray args As String()) As String
        ' Each argument is wrapped in quotes so that arguments containing spaces stay whole.
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {"SeltaDexHost.exe"}.Concat(args).Select(Function(arg) $"""{arg}""")))
        info.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardInput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("XDG_CONFIG_HOME") = configHome
        Using process = System.Diagnostics.Process.Start(info)
            ' Closing input at once means any read of standard input by the host sees end of input
            ' instead of waiting.
            process.StandardInput.Close()
            ' Output is read to the end before WaitForExit, so a full output pipe cannot block the
            ' child before it exits.
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return output
        End Using
    End Function

    Public Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Module
