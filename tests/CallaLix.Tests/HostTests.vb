Imports System.IO

''' <summary>
''' The start: the stand-in host run as its own process on a drawing, the plug-in loaded from the
''' test output, commands typed on standard input, the log read in the run folder.
''' </summary>
Public Class HostTests

    <Fact>
    Public Sub Host_LoadsThePluginAndRunsTheTypedCommands()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim run = Path.Combine(Path.GetTempPath(), "callalix_run_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(run)
        Try
            ' The resource files under their Windows names, as the start script lays them out.
            CopyResources(run)
            Dim drawing = Path.Combine(run, "ird.dxf")
            File.WriteAllText(drawing, Dxf(0, "SECTION", 2, "OBJECTS",
                                           0, "DICTIONARY", 5, "C", 330, "0", 100, "AcDbDictionary", 3, "IrdDscDictionary", 350, "D",
                                           0, "DICTIONARY", 5, "D", 330, "C", 100, "AcDbDictionary", 0, "ENDSEC", 0, "EOF"))

            Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}""",
                Path.Combine(bin, "ZwCad.exe"), Path.Combine(bin, "CallaLix.dll"), drawing)) With {
                .WorkingDirectory = run, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            start.EnvironmentVariables("MONO_TRACE_LISTENER") = "Console.Out"
            ' Mono keeps the registry under HOME: the options Initialize writes stay in the run folder.
            start.EnvironmentVariables("HOME") = run
            Dim output As String
            Using host = Process.Start(start)
                Dim reading = host.StandardOutput.ReadToEndAsync()
                host.StandardInput.Write("OE_MAPOD_TEST_IRD" & vbLf & "NO_SUCH_WORD" & vbLf & "QUIT" & vbLf)
                host.StandardInput.Close()
                If Not host.WaitForExit(60000) Then
                    host.Kill()
                    Assert.Fail("the host did not end within 60 s")
                End If
                output = reading.Result
            End Using

            Assert.Contains("Unknown command ""NO_SUCH_WORD""", output)
            Dim log = String.Join("", Directory.GetFiles(run, "C:\Wellevio_zw\_tmp\_log\*.txt").Select(Function(f) File.ReadAllText(f)))
            Assert.Contains("Object Data IRD détectées.", log)
        Finally
            Directory.Delete(run, True)
        End Try
    End Sub

End Class
