' Stand-in for AutoCAD's own program, not AutoCAD: the host's part and no more. It opens a new
' drawing, loads the plug-in assembly named on its command line, starts it through the class its
' ExtensionApplication attribute names, then runs the commands typed on standard input, one a
' line, on the window thread: the plug-in's by their global names, and the host's own
' -LAYOUT (New, Copy, Rename, Delete, Set), -TABLE text, NEW, CLOSE and QUIT.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Public Module Host
    Private ReadOnly PluginCommands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Private Plugin As IExtensionApplication

    Public Sub Main(args As String())
        Start(args(0))
        Dim line As String
        Do
            line = If(Console.ReadLine(), "QUIT")
            Try
                Run(line)
            Catch ex As Exception
                Console.WriteLine("; error: " & ex.GetBaseException().Message)
            End Try
        Loop Until line.Trim().Equals("QUIT", StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>Starts the window thread, opens a drawing and loads the plug-in.</summary>
    Public Sub Start(pluginPath As String)
        Dim ready As New ManualResetEvent(False)
        Dim windowThread As New Thread(Sub()
                                           AddHandler System.Windows.Forms.Application.ThreadException, Sub(sender, e) Console.WriteLine("; error: " & e.Exception.Message)
                                           Core.Application.MainWindow = New Form With {.Text = "AutoCAD stand-in"}
                                           ' Making its handle now lets other threads hand it commands.
                                           Core.Application.MainWindow.Handle.ToString()
                                           ' Commands are handed on once the window thread's loop runs.
                                           AddHandler System.Windows.Forms.Application.Idle, Sub() ready.Set()
                                           System.Windows.Forms.Application.Run()
                                       End Sub) With {.IsBackground = True}
        windowThread.SetApartmentState(ApartmentState.STA)
        windowThread.Start()
        ready.WaitOne()
        OnWindowThread(Sub() Load(pluginPath))
    End Sub

    Public Sub OnWindowThread(action As Action)
        Core.Application.MainWindow.Invoke(action)
    End Sub

    ''' <summary>Runs one typed command on the window thread.</summary>
    Public Sub Run(commandLine As String)
        OnWindowThread(Sub() Execute(commandLine.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)))
    End Sub

    Private Sub Load(pluginPath As String)
        Core.Application.DocumentManager.Add()
        Dim assembly = System.Reflection.Assembly.LoadFrom(pluginPath)
        For Each method In assembly.GetTypes().SelectMany(Function(type) type.GetMethods())
            Dim command = method.GetCustomAttribute(Of CommandMethodAttribute)()
            If command IsNot Nothing Then PluginCommands(command.GlobalName) = method
        Next
        Plugin = CType(Activator.CreateInstance(assembly.GetCustomAttribute(Of ExtensionApplicationAttribute)().Type), IExtensionApplication)
        Plugin.Initialize()
    End Sub

    Private Sub Execute(words As String())
        If words.Length = 0 Then Exit Sub
        Console.Write(vbLf & "Command: " & String.Join(" ", words) & vbLf)
        Dim layouts = LayoutManager.Current
        Dim documents = Core.Application.DocumentManager
        Select Case words(0).ToUpperInvariant()
            Case "-LAYOUT"
                Select Case words(1).ToUpperInvariant()
                    Case "NEW"
                        layouts.CreateLayout(words(2))
                    Case "COPY"
                        layouts.CloneLayout(words(2), words(3), layouts.LayoutCount)
                    Case "RENAME"
                        layouts.RenameLayout(words(2), words(3))
                    Case "DELETE"
                        layouts.DeleteLayout(words(2))
                    Case "SET"
                        layouts.CurrentLayout = words(2)
                    Case Else
                        Throw New ArgumentException("Unknown -LAYOUT option: " & words(1))
                End Select
            Case "-TABLE"
                Dim db = HostApplicationServices.WorkingDatabase
                db.CurrentLayout.Block.Entities.Add(db.Append(New Table({{String.Join(" ", words.Skip(1))}})))
            Case "NEW"
                documents.Add()
            Case "CLOSE"
                documents.Close(documents.MdiActiveDocument)
            Case "QUIT"
                Plugin.Terminate()
                Exit Sub
            Case Else
                Dim command As MethodInfo = Nothing
                If Not PluginCommands.TryGetValue(words(0), command) Then Throw New ArgumentException("Unknown command: " & words(0))
                command.Invoke(Nothing, Nothing)
                Exit Sub
        End Select
        ShowLayouts()
    End Sub

    ''' <summary>Prints the active drawing's layouts in tab order, the current one in brackets.</summary>
    Private Sub ShowLayouts()
        Dim db = HostApplicationServices.WorkingDatabase
        If db Is Nothing Then
            Console.WriteLine("No drawing is open.")
        Else
            Console.WriteLine("Layouts: " & String.Join(", ", db.LayoutsInTabOrder().Select(Function(item) If(item Is db.CurrentLayout, "[" & item.LayoutName & "]", item.LayoutName))))
        End If
    End Sub
End Module
