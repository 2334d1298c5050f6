' Stand-in for AutoCAD's command line (AutoCAD can't be had here): the program's start. It loads
' the plug-in, calls its IExtensionApplication.Initialize, then reads typed commands from standard
' input and runs the CommandMethod of that name. AutoLISP is not evaluated.
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.ApplicationServices
    Public NotInheritable Class CommandLine
        ' Lines queued by SendStringToExecute, not yet run.
        Private Shared ReadOnly queued As New Queue(Of String)
        ' Lines of queued text being run: read as typed input before Console.In.
        Private Shared ReadOnly pending As New Queue(Of String)

        Public Shared Sub Main(args As String())
            If args.Length < 1 Then
                Console.Error.WriteLine("usage: acad.exe <plug-in.dll>")
                Environment.ExitCode = 2
                Return
            End If
            Run(args(0))
        End Sub

        ''' <summary>Loads the plug-in and runs typed commands until the end of Console.In.</summary>
        Public Shared Sub Run(pluginPath As String)
            queued.Clear()
            pending.Clear()
            ' A plug-in already loaded from that file (e.g. by a test) is used as it is.
            Dim full As String = IO.Path.GetFullPath(pluginPath)
            Dim asm As Assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(
                Function(a) Not a.IsDynamic AndAlso String.Equals(a.Location, full, StringComparison.OrdinalIgnoreCase))
            If asm Is Nothing Then asm = Assembly.LoadFrom(full)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            Dim apps As New List(Of IExtensionApplication)
            Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
            For Each t As Type In types
                If GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso t.IsClass AndAlso Not t.IsAbstract Then
                    apps.Add(CType(Activator.CreateInstance(t), IExtensionApplication))
                End If
                For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                    For Each attr As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        commands(attr.GlobalName) = m
                    Next
                Next
            Next
            For Each app In apps
                app.Initialize()
            Next

            Do
                If pending.Count = 0 AndAlso queued.Count > 0 Then
                    ' Queued text is echoed, then its lines are read as if typed.
                    Dim text As String = queued.Dequeue()
                    Console.Out.WriteLine("Command: " & text.TrimEnd())
                    Dim parts = text.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None).ToList()
                    If parts.Count > 1 AndAlso parts.Last() = "" Then parts.RemoveAt(parts.Count - 1)
                    parts.ForEach(AddressOf pending.Enqueue)
                ElseIf pending.Count = 0 Then
                    Console.Out.Write("Command: ")
                    Console.Out.Flush()
                End If
                Dim line As String = ReadLine()
                If line Is Nothing Then Exit Do
                line = line.Trim()
                If line = "" Then Continue Do
                If line.StartsWith("(") Then
                    Console.Out.WriteLine("AutoLISP is not evaluated by this stand-in; not run.")
                    Continue Do
                End If
                Dim name As String = line.TrimStart("_"c, "."c)
                Dim method As MethodInfo = Nothing
                If Not commands.TryGetValue(name, method) Then
                    Console.Out.WriteLine("Unknown command """ & line & """.")
                    Continue Do
                End If
                Try
                    Dim target As Object = If(method.IsStatic, Nothing, Activator.CreateInstance(method.DeclaringType, True))
                    method.Invoke(target, Nothing)
                Catch ex As TargetInvocationException
                    Console.Out.WriteLine()
                    Console.Out.WriteLine("Unhandled exception in " & name & ": " & ex.InnerException.GetType().FullName & ": " & ex.InnerException.Message)
                End Try
            Loop
            Console.Out.WriteLine()
            For Each app In apps
                app.Terminate()
            Next
        End Sub

        Friend Shared Sub Queue(text As String)
            queued.Enqueue(text)
        End Sub

        ''' <summary>The next input line: queued text being run first, then Console.In (Nothing at its end).</summary>
        Friend Shared Function ReadLine() As String
            If pending.Count > 0 Then Return pending.Dequeue()
            Return Console.In.ReadLine()
        End Function
    End Class
End Namespace
