' Stand-in for the CAD host program. AutoCADHost.exe [drawing] opens the drawing (or a new one,
' named after the argument when that file does not exist yet), loads every plug-in assembly beside
' it (IExtensionApplication.Initialize, CommandMethod commands), then reads commands at a
' "Command: " prompt from standard input; each prompt of a command takes the next line. Commands
' run on the Windows Forms thread, so modal dialogs block and modeless ones stay open.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Internal

Public Module Program
    Private ReadOnly mLines As New BlockingCollection(Of String)()
    Private mUi As Control

    Private mPrompts As Integer

    ''' <summary>The next line of standard input for a prompt, or Nothing at its end.</summary>
    Private Function ReadLine() As String
        Dim line As String = Nothing
        Interlocked.Increment(mPrompts)
        Try
            line = mLines.Take()
        Catch ex As InvalidOperationException
            Return Nothing
        Finally
            Interlocked.Decrement(mPrompts)
        End Try
        Return line
    End Function

    ''' <summary>The next command line; a prompt that waits (a dialog's, between commands) goes first.</summary>
    Private Function ReadCommand() As String
        Dim line As String = Nothing
        Do
            If Volatile.Read(mPrompts) = 0 AndAlso mLines.TryTake(line, 0) Then Return line
            If mLines.IsCompleted Then Return Nothing
            Thread.Sleep(20)
        Loop
    End Function

    <STAThread>
    Public Sub Main(args As String())
        Dim reader As New Thread(Sub()
                                     Dim l As String = Console.ReadLine()
                                     While l IsNot Nothing
                                         mLines.Add(l)
                                         l = Console.ReadLine()
                                     End While
                                     mLines.CompleteAdding()
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        HostInput.LineReader = AddressOf ReadLine
        HostInput.Echo = Console.IsInputRedirected

        Dim drawing As String = If(args.Length > 0, args(0), Nothing)
        ' No Windows Forms synchronization context on the command thread: Mono's HTTP channel completes
        ' a synchronous service call through it, which the waiting thread never runs.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Try
            mUi = New Control()
            mUi.CreateControl()
            Dim handle As IntPtr = mUi.Handle
        Catch ex As System.Exception
            ' No display: commands run on this thread without a message loop.
            mUi = Nothing
        End Try

        If mUi Is Nothing Then
            Start(drawing)
            CommandLoop(Sub(a) a())
        Else
            mUi.BeginInvoke(New Action(Sub()
                                           Start(drawing)
                                           Dim driver As New Thread(Sub() CommandLoop(Sub(a) mUi.Invoke(a))) With {.IsBackground = True}
                                           driver.Start()
                                       End Sub))
            Application.Run()
        End If
        Environment.Exit(0)
    End Sub

    ''' <summary>Opens the drawing and loads the plug-ins.</summary>
    Private Sub Start(drawing As String)
        Dim docs As DocumentCollection = Core.Application.DocumentManager
        Try
            If drawing IsNot Nothing AndAlso File.Exists(drawing) Then
                docs.Open(Path.GetFullPath(drawing))
            Else
                docs.Add("")
                If drawing IsNot Nothing Then Host.NameDocument(docs.MdiActiveDocument, Path.GetFullPath(drawing))
            End If
        Catch ex As System.Exception
            Console.WriteLine("Cannot open " & drawing & ": " & ex.Message)
            docs.Add("")
        End Try
        Console.WriteLine("Drawing: " & docs.MdiActiveDocument.Name)
        Dim folder As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        For Each file As String In Directory.GetFiles(folder, "*.dll").OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
            If Path.GetFileName(file).Equals("AutoCAD.dll", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim asm As Assembly
            Try
                asm = Assembly.LoadFrom(file)
                If Not asm.GetReferencedAssemblies().Any(Function(n) n.Name = "AutoCAD") Then Continue For
            Catch ex As System.Exception
                Continue For
            End Try
            Try
                Host.LoadAssembly(asm)
                Console.WriteLine("Loaded " & Path.GetFileName(file))
            Catch ex As System.Exception
                Console.WriteLine("Loading " & Path.GetFileName(file) & " failed: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>Reads commands until QUIT or the end of the input; run executes on the UI thread.</summary>
    Private Sub CommandLoop(run As Action(Of Action))
        Dim going As Boolean = True
        While going
            run(Sub() going = Host.RunSent())
            If Not going Then Exit While
            If Autodesk.AutoCAD.EditorInput.Editor.MessageOpen Then Console.WriteLine()
            Autodesk.AutoCAD.EditorInput.Editor.MessageOpen = False
            Console.Write("Command: ")
            Dim line As String = ReadCommand()
            If line Is Nothing Then
                Console.WriteLine("QUIT")
                line = "QUIT"
            ElseIf HostInput.Echo Then
                Console.WriteLine(line)
            End If
            run(Sub() going = Host.Execute(line))
        End While
        Console.Out.Flush()
        If mUi IsNot Nothing Then run(Sub() Application.ExitThread())
    End Sub
End Module
