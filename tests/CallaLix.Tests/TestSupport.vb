Imports System.IO
Imports ZwSoft.ZwCAD.ApplicationServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the start command does for a run, done for the tests: the plug-in's resource files laid out
''' under their Windows names in the working folder, a drawing opened as the active document, and
''' the plug-in's log, Debug output and command line read back.
''' </summary>
Public Module TestSupport

    Private _laidOut As Boolean

    ''' <summary>Makes each file of Wellevio_zw\ appear as C:\Wellevio_zw\... in the working folder.</summary>
    Public Sub LayOutResources()
        If _laidOut Then Return
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        CopyResources(".")
        For Each d In {"C:\Wellevio_zw\_tmp\_log\", "C:\Wellevio_zw\_tmp\_Ign tiles"}
            Directory.CreateDirectory(d)
        Next
        _laidOut = True
    End Sub

    ''' <summary>Copies each file of Wellevio_zw\ into <paramref name="folder"/> as C:\Wellevio_zw\...</summary>
    Public Sub CopyResources(folder As String)
        Dim source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Wellevio_zw")
        For Each f In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            File.Copy(f, Path.Combine(folder, "C:\Wellevio_zw\" & f.Substring(source.Length + 1).Replace("/", "\")), True)
        Next
    End Sub

    ''' <summary>Writes <paramref name="dxf"/> to a new file (when given) and opens it as the active document.</summary>
    Public Function OpenDrawing(Optional dxf As String = Nothing, Optional ext As String = ".dxf") As Document
        LayOutResources()
        ClearLog()
        If dxf Is Nothing Then Return Application.DocumentManager.Open("")
        Dim file = Path.Combine(Path.GetTempPath(), "callalix_" & Guid.NewGuid().ToString("N") & ext)
        IO.File.WriteAllText(file, dxf)
        Return Application.DocumentManager.Open(file)
    End Function

    ''' <summary>A DXF text from group code / value pairs.</summary>
    Public Function Dxf(ParamArray pairs As Object()) As String
        Dim sb As New Text.StringBuilder()
        For i = 0 To pairs.Length - 1 Step 2
            sb.Append(CStr(pairs(i)).PadLeft(3)).Append(vbCrLf).Append(CStr(pairs(i + 1))).Append(vbCrLf)
        Next
        Return sb.ToString()
    End Function

    Private Function LogFiles() As String()
        Return Directory.GetFiles(".", "C:\Wellevio_zw\_tmp\_log\*.txt")
    End Function

    Public Sub ClearLog()
        For Each f In LogFiles()
            File.Delete(f)
        Next
    End Sub

    ''' <summary>What the plug-in wrote to its log file since the last ClearLog.</summary>
    Public Function ReadLog() As String
        Return String.Join("", LogFiles().Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>Runs <paramref name="action"/> with <paramref name="input"/> typed on the command line; gives what it printed (command line and Debug output).</summary>
    Public Function Run(action As Action, Optional input As String = "") As String
        Dim out As New StringWriter()
        Dim listener As New TextWriterTraceListener(out)
        Dim oldOut = Console.Out, oldIn = Console.In
        Console.SetOut(out)
        Console.SetIn(New StringReader(input))
        Trace.Listeners.Add(listener)
        Try
            action()
        Finally
            Trace.Listeners.Remove(listener)
            listener.Flush()
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Return out.ToString()
    End Function

End Module
