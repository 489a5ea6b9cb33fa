' ZWCAD stand-in: the host program. `ZwCad.exe <plug-in dll> [drawing]` opens the drawing, loads the
' plug-in, calls Initialize on each IExtensionApplication, registers every <CommandMethod>, then runs
' the commands typed on standard input (QUIT or the end of input ends it).
Imports System.Reflection
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Runtime

Module Host

    Private ReadOnly Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: ZwCad.exe <plug-in dll> [drawing]")
            Return 2
        End If
        Dim pluginPath = IO.Path.GetFullPath(args(0))
        Dim folder = IO.Path.GetDirectoryName(pluginPath)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim candidate = IO.Path.Combine(folder, New AssemblyName(e.Name).Name & ".dll")
                Return If(IO.File.Exists(candidate), Assembly.LoadFrom(candidate), Nothing)
            End Function

        Try
            Application.DocumentManager.Open(If(args.Length > 1, args(1), ""))
        Catch ex As System.Exception
            Console.WriteLine("Cannot open the drawing: " & ex.Message)
            Return 1
        End Try

        Dim plugin = Assembly.LoadFrom(pluginPath)
        Dim types As Type()
        Try
            types = plugin.GetTypes()
        Catch ex As ReflectionTypeLoadException
            ' Types that cannot load here (the WPF windows) are left out.
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        types = types.Where(AddressOf Loads).ToArray()

        For Each t In types.Where(Function(x) GetType(IExtensionApplication).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            Try
                DirectCast(Activator.CreateInstance(t), IExtensionApplication).Initialize()
                Console.WriteLine(t.Name & ".Initialize done.")
            Catch ex As System.Exception
                Console.WriteLine(t.Name & ".Initialize stopped: " & Inner(ex).GetType().Name & ": " & Inner(ex).Message)
            End Try
        Next

        For Each t In types
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
                Try
                    For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        Commands(a.GlobalName) = m
                    Next
                Catch ex As System.Exception
                    ' A method whose signature names WPF types cannot be read here.
                End Try
            Next
        Next
        Console.WriteLine(Commands.Count & " commands registered.")

        Dim line = Console.In.ReadLine()
        While line IsNot Nothing
            If Not RunWords(line) Then Return 0
            line = Console.In.ReadLine()
        End While
        Return 0
    End Function

    ''' <summary>Runs each word of <paramref name="line"/> as a command; False once QUIT is typed.</summary>
    Private Function RunWords(line As String) As Boolean
        For Each word In line.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim name = word.TrimStart("_"c, "."c)
            If name.Equals("QUIT", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim m As MethodInfo = Nothing
            If Not Commands.TryGetValue(name, m) Then
                Console.WriteLine("Unknown command """ & name & """")
                Continue For
            End If
            Console.WriteLine("Command: " & name.ToUpperInvariant())
            Try
                m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(m.DeclaringType)), Nothing)
            Catch ex As System.Exception
                Console.WriteLine(name & " failed: " & Inner(ex).GetType().Name & ": " & Inner(ex).Message)
            End Try
            ' What the command typed through SendStringToExecute runs once it returns.
            Dim pending = Application.DocumentManager.Pending
            If pending.Length > 0 Then
                Dim typed = pending.ToString()
                pending.Clear()
                If Not RunWords(typed) Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>False for a type that cannot load under Mono (the WPF windows, what holds them).</summary>
    Private Function Loads(t As Type) As Boolean
        Try
            t.GetMethods()
            Return GetType(Object).IsAssignableFrom(t)
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    Private Function Inner(ex As System.Exception) As System.Exception
        While TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        Return ex
    End Function

End Module
