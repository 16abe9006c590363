' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.Internal, here the host's own
' side: where prompt answers come from, loading plug-ins, running commands with their events, and
' the host's built-in commands (ERASE, COPY, MIRROR, ATTEDIT, SAVE, OPEN, ...).
Imports System.Globalization
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.Internal

    ''' <summary>
    ''' The answers to prompts: first the lines queued here (by a test, or by SendStringToExecute),
    ''' then the lines of LineReader (the host's standard input). Nothing (no more input) is Esc,
    ''' as is the line "*Cancel*".
    ''' </summary>
    Partial Public NotInheritable Class HostInput
        Private Shared ReadOnly mQueue As New LinkedList(Of String)
        Private Shared ReadOnly mDeferred As New List(Of String)

        Private Sub New()
        End Sub

        ''' <summary>Source of further lines; returns Nothing at the end of the input.</summary>
        Public Shared Property LineReader As Func(Of String)

        ''' <summary>Print each answer after its prompt (for input that is not typed).</summary>
        Public Shared Property Echo As Boolean

        Public Shared Sub Enqueue(ParamArray lines As String())
            For Each l As String In lines
                mQueue.AddLast(l)
            Next
        End Sub

        Public Shared Sub Clear()
            mQueue.Clear()
            mDeferred.Clear()
        End Sub

        ''' <summary>Text sent to the command line: each space or line break ends one input.</summary>
        Friend Shared Sub Send(text As String)
            ' Every space ends an input in this stub, even when the prompt waiting for the text
            ' allows spaces. So a file name or attribute value containing spaces arrives as
            ' several answers. In the host, a space is kept as text at a prompt that allows
            ' spaces.
            Dim parts As New List(Of String)(text.Replace(vbCrLf, vbLf).Split(New Char() {" "c, ControlChars.Lf, ControlChars.Cr}))
            If parts.Count > 1 AndAlso parts(parts.Count - 1) = "" Then parts.RemoveAt(parts.Count - 1)
            If Host.Running Then
                mDeferred.AddRange(parts)
            Else
                For i As Integer = parts.Count - 1 To 0 Step -1
                    mQueue.AddFirst(parts(i))
                Next
            End If
        End Sub

        ''' <summary>Moves text sent during a command in front of the other input.</summary>
        Friend Shared Sub ReleaseDeferred()
            For i As Integer = mDeferred.Count - 1 To 0 Step -1
                mQueue.AddFirst(mDeferred(i))
            Next
            mDeferred.Clear()
        End Sub

        Friend Shared ReadOnly Property HasQueued As Boolean
            Get
                Return mQueue.Count > 0
            End Get
        End Property

        ''' <summary>The next line, or Nothing at the end of the input.</summary>
        Friend Shared Function NextLine() As String
            If mQueue.Count > 0 Then
                Dim l As String = mQueue.First.Value
                mQueue.RemoveFirst()
                Return l
            End If
            If LineReader Is Nothing Then Return Nothing
            Return LineReader.Invoke()
        End Function

        ''' <summary>Prints the prompt and returns the answer; Nothing for Esc.</summary>
        Friend Shared Function Ask(prompt As String) As String
            Console.Write(prompt)
            Dim answer As String = NextLine()
            If Echo OrElse answer Is Nothing Then Console.WriteLine(If(answer, "*Cancel*"))
            If answer Is Nothing OrElse answer.Trim().Equals("*Cancel*", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return answer
        End Function
    End Class

    ''' <summary>
    ''' The host: loads plug-ins (IExtensionApplication.Initialize, CommandMethod commands) and runs
    ''' commands on the current document, firing CommandWillStart and then CommandEnded, or
    ''' CommandCancelled when the command is cancelled or fails.
    ''' </summary>
    Partial Public NotInheritable Class Host
        Private Shared ReadOnly mCommands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly mExtensions As New List(Of IExtensionApplication)
        Private Shared ReadOnly mInstances As New Dictionary(Of String, Object)

        Private Sub New()
        End Sub

        Friend Shared Running As Boolean

        ''' <summary>Initializes the assembly's extension applications and registers its commands.</summary>
        Public Shared Sub LoadAssembly(asm As Assembly)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t As Type In types
                If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IExtensionApplication).IsAssignableFrom(t) Then
                    Dim app As IExtensionApplication = CType(Activator.CreateInstance(t), IExtensionApplication)
                    mExtensions.Add(app)
                    app.Initialize()
                End If
            Next
            For Each t As Type In types
                For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
                    For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        mCommands(a.GlobalName) = m
                    Next
                Next
            Next
        End Sub

        Public Shared ReadOnly Property CommandNames As IEnumerable(Of String)
            Get
                Return mCommands.Keys.ToList()
            End Get
        End Property

        ''' <summary>Calls Terminate on every extension application.</summary>
        Public Shared Sub Terminate()
            For Each app As IExtensionApplication In mExtensions
                Try
                    app.Terminate()
                Catch ex As System.Exception
                    Console.Error.WriteLine("Terminate failed: " & ex.ToString())
                End Try
            Next
            mExtensions.Clear()
        End Sub

        ''' <summary>Runs one command by name; returns False for QUIT.</summary>
        Public Shared Function Execute(commandName As String) As Boolean
            Dim name As String = commandName.Trim()
            ' An empty line does nothing in this stub, unlike the host, where Enter at the Command
            ' prompt repeats the previous command.
            If name.Length = 0 OrElse name.Equals("*Cancel*", StringComparison.OrdinalIgnoreCase) Then Return True
            Dim key As String = name.TrimStart("_"c, "."c)
            If key.Equals("QUIT", StringComparison.OrdinalIgnoreCase) OrElse key.Equals("EXIT", StringComparison.OrdinalIgnoreCase) Then
                ' QUIT and EXIT here only call Terminate on the loaded extension applications and
                ' stop. The host's QUIT first asks whether to save changes to each modified
                ' drawing, and this stub never asks.
                RunCommand("QUIT", Sub() Terminate())
                Return False
            End If
            Dim builtIn As Func(Of Boolean) = Nothing
            Select Case key.ToUpperInvariant()
                Case "ERASE" : builtIn = AddressOf CmdErase
                Case "COPY" : builtIn = AddressOf CmdCopy
                Case "MIRROR" : builtIn = AddressOf CmdMirror
                Case "ATTEDIT", "EATTEDIT" : builtIn = AddressOf CmdAttEdit
                Case "SAVE", "QSAVE" : builtIn = AddressOf CmdSave
                Case "SAVEAS" : builtIn = AddressOf CmdSaveAs
                Case "OPEN" : builtIn = AddressOf CmdOpen
                Case "NEW" : builtIn = AddressOf CmdNew
                Case "SWITCH" : builtIn = AddressOf CmdSwitch
                Case "-BEDIT" : builtIn = AddressOf CmdBEdit
                Case "BCLOSE" : builtIn = AddressOf CmdBClose
            End Select
            If builtIn IsNot Nothing Then
                RunCommand(key.ToUpperInvariant(), builtIn)
                Return True
            End If
            Dim method As MethodInfo = Nothing
            If mCommands.TryGetValue(key, method) Then
                RunCommand(key.ToUpperInvariant(), Sub() Invoke(method))
                Return True
            End If
            ' An unknown name only prints a message in this stub. The host also raises the
            ' document's UnknownCommand event, and that event is never fired here.
            Console.WriteLine("Unknown command """ & name.ToUpperInvariant() & """.")
            Return True
        End Function

        ''' <summary>Runs the commands sent to the command line (SendStringToExecute); False after QUIT.</summary>
        Public Shared Function RunSent() As Boolean
            While HostInput.HasQueued
                Dim line As String = HostInput.NextLine()
                Console.WriteLine("Command: " & line)
                If Not Execute(line) Then Return False
            End While
            Return True
        End Function

        Private Shared Sub Invoke(method As MethodInfo)
            Dim target As Object = Nothing
            If Not method.IsStatic Then
                Dim doc As Document = Application.DocumentManager.MdiActiveDocument
                Dim key As String = method.DeclaringType.FullName & "|" & If(doc Is Nothing, "", doc.Window.Handle.ToString())
                If Not mInstances.TryGetValue(key, target) Then
                    target = Activator.CreateInstance(method.DeclaringType, True)
                    mInstances(key) = target
                End If
            End If
            Try
                method.Invoke(target, Nothing)
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            End Try
        End Sub

        Private Shared Sub RunCommand(globalName As String, body As Action)
            RunCommand(globalName, Function()
                                       body()
                                       Return True
                                   End Function)
        End Sub

        ''' <summary>Fires the command events around body; body returns False when cancelled.</summary>
        Private Shared Sub RunCommand(globalName As String, body As Func(Of Boolean))
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Running = True
            Dim ok As Boolean = False
            If doc IsNot Nothing Then
                doc.mCommand = globalName
                doc.RaiseCommand("WillStart", globalName)
            End If
            Try
                ok = body()
            Catch ex As System.Exception
                Console.WriteLine("; error: " & ex.Message)
                Console.Error.WriteLine(ex.ToString())
            Finally
                Running = False
                If doc IsNot Nothing Then
                    doc.Database.FlushPending()
                    If Not ok Then Console.WriteLine("*Cancel*")
                    ' A command body that throws is reported with CommandCancelled in this stub.
                    ' The host has a separate Document.CommandFailed event for a failed command,
                    ' and that event is never raised here.
                    doc.RaiseCommand(If(ok, "Ended", "Cancelled"), globalName)
                    doc.mCommand = String.Empty
                End If
                HostInput.ReleaseDeferred()
            End Try
        End Sub

        Private Shared ReadOnly Property Doc As Document
            Get
                Return Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        Private Shared Function SelectEntities() As ObjectId()
            Dim r As PromptSelectionResult = Doc.Editor.GetSelection()
            If r.Status <> PromptStatus.OK Then Return Nothing
            Return r.Value.GetObjectIds()
        End Function

        Private Shared Function CmdErase() As Boolean
            Dim ids As ObjectId() = SelectEntities()
            If ids Is Nothing Then Return False
            Using tr As Transaction = Doc.TransactionManager.StartTransaction()
                For Each id As ObjectId In ids
                    tr.GetObject(id, OpenMode.ForWrite).Erase()
                Next
                tr.Commit()
            End Using
            Return True
        End Function

        ''' <summary>Copies made to each second point until Enter; Esc after copies is a cancel that keeps them.</summary>
        Private Shared Function CmdCopy() As Boolean
            Dim ids As ObjectId() = SelectEntities()
            If ids Is Nothing Then Return False
            Dim basePt As PromptPointResult = Doc.Editor.GetPoint(New PromptPointOptions("Specify base point: "))
            If basePt.Status <> PromptStatus.OK Then Return False
            Dim first As Boolean = True
            Do
                Dim o As New PromptPointOptions(If(first, "Specify second point: ", "Specify second point or <exit>: ")) With {.UseBasePoint = True, .BasePoint = basePt.Value, .AllowNone = True}
                Dim second As PromptPointResult = Doc.Editor.GetPoint(o)
                If second.Status = PromptStatus.None Then Return True
                If second.Status <> PromptStatus.OK Then Return False
                CopyAll(ids, Matrix3d.Displacement(basePt.Value.GetVectorTo(second.Value)), False)
                first = False
            Loop
        End Function

        Private Shared Sub CopyAll(ids As ObjectId(), transform As Matrix3d, keepTextReadable As Boolean)
            Using tr As Transaction = Doc.TransactionManager.StartTransaction()
                For Each id As ObjectId In ids
                    Dim source As Entity = CType(tr.GetObject(id, OpenMode.ForRead), Entity)
                    Dim copy As Entity = Doc.Database.CopyEntity(source)
                    copy.TransformBy(transform)
                    If keepTextReadable Then
                        KeepReadable(copy, source)
                        Dim br As BlockReference = TryCast(copy, BlockReference)
                        If br IsNot Nothing Then
                            Dim sourceAttributes As List(Of ObjectId) = CType(source, BlockReference).AttributeCollection.Ids
                            Dim copyAttributes As List(Of ObjectId) = br.AttributeCollection.Ids
                            For i As Integer = 0 To Math.Min(sourceAttributes.Count, copyAttributes.Count) - 1
                                KeepReadable(CType(copyAttributes(i).Target, Entity), CType(sourceAttributes(i).Target, Entity))
                            Next
                        End If
                    End If
                Next
                tr.Commit()
            End Using
        End Sub

        ''' <summary>With MIRRTEXT 0 a mirrored text keeps the direction and reading of its source.</summary>
        Private Shared Sub KeepReadable(copy As Entity, source As Entity)
            If TypeOf copy Is DBText Then
                Dim t As DBText = CType(copy, DBText), s As DBText = CType(source, DBText)
                Dim before As Extents3d, after As Extents3d
                Dim had As Boolean = t.AddExtents(before, Matrix3d.Identity)
                t.Props("Rotation") = s.Rotation
                t.Props("IsMirroredInX") = s.IsMirroredInX
                t.Props("IsMirroredInY") = s.IsMirroredInY
                If had AndAlso t.AddExtents(after, Matrix3d.Identity) Then
                    Dim shift As Vector3d = New Point3d((after.MinPoint.X + after.MaxPoint.X) / 2, (after.MinPoint.Y + after.MaxPoint.Y) / 2, 0).GetVectorTo(New Point3d((before.MinPoint.X + before.MaxPoint.X) / 2, (before.MinPoint.Y + before.MaxPoint.Y) / 2, 0))
                    t.Props("Position") = t.Position + shift
                    t.Props("AlignmentPoint") = t.AlignmentPoint + shift
                End If
            ElseIf TypeOf copy Is MText Then
                copy.Props("Rotation") = CType(source, MText).Rotation
            End If
        End Sub

        Private Shared Function CmdMirror() As Boolean
            Dim ids As ObjectId() = SelectEntities()
            If ids Is Nothing Then Return False
            Dim p1 As PromptPointResult = Doc.Editor.GetPoint(New PromptPointOptions("Specify first point of mirror line: "))
            If p1.Status <> PromptStatus.OK Then Return False
            Dim p2 As PromptPointResult = Doc.Editor.GetPoint(New PromptPointOptions("Specify second point of mirror line: ") With {.UseBasePoint = True, .BasePoint = p1.Value})
            If p2.Status <> PromptStatus.OK Then Return False
            Dim ko As New PromptKeywordOptions("Erase source objects?")
            ko.Keywords.Add("Yes")
            ko.Keywords.Add("No")
            ko.Keywords.Default = "No"
            Dim eraseSource As PromptResult = Doc.Editor.GetKeywords(ko)
            If eraseSource.Status <> PromptStatus.OK Then Return False
            Dim mirrText As Boolean = Convert.ToInt32(Application.GetSystemVariable("MIRRTEXT")) <> 0
            CopyAll(ids, Matrix3d.Mirroring(New Line3d(p1.Value, p2.Value)), Not mirrText)
            If eraseSource.StringResult = "Yes" Then
                Using tr As Transaction = Doc.TransactionManager.StartTransaction()
                    For Each id As ObjectId In ids
                        tr.GetObject(id, OpenMode.ForWrite).Erase()
                    Next
                    tr.Commit()
                End Using
            End If
            Return True
        End Function

        ''' <summary>Block reference (handle), attribute tag, new value.</summary>
        Private Shared Function CmdAttEdit() As Boolean
            Dim eo As New PromptEntityOptions("Select a block: ")
            eo.SetRejectMessage("That object is not a block reference.")
            eo.AddAllowedClass(GetType(BlockReference), True)
            Dim er As PromptEntityResult = Doc.Editor.GetEntity(eo)
            If er.Status <> PromptStatus.OK Then Return False
            Dim br As BlockReference = CType(er.ObjectId.Target, BlockReference)
            If br.AttributeCollection.Count = 0 Then
                Console.WriteLine("That block has no editable attributes.")
                Return False
            End If
            Dim tag As PromptResult = Doc.Editor.GetString("Enter attribute tag: ")
            If tag.Status <> PromptStatus.OK Then Return False
            Dim attId As ObjectId = br.AttributeCollection.Ids.FirstOrDefault(Function(i) String.Equals(CType(i.Target, AttributeReference).Tag, tag.StringResult.Trim(), StringComparison.OrdinalIgnoreCase))
            If attId.IsNull Then
                Console.WriteLine("No attribute " & tag.StringResult & ".")
                Return False
            End If
            Dim value As PromptResult = Doc.Editor.GetString(New PromptStringOptions("Enter new value: ") With {.AllowSpaces = True})
            If value.Status <> PromptStatus.OK Then Return False
            Using tr As Transaction = Doc.TransactionManager.StartTransaction()
                Dim att As AttributeReference = CType(tr.GetObject(attId, OpenMode.ForWrite), AttributeReference)
                att.TextString = value.StringResult
                Dim owner As BlockReference = CType(tr.GetObject(br.ObjectId, OpenMode.ForWrite), BlockReference)
                owner.AssertWriteEnabled()
                tr.Commit()
            End Using
            Return True
        End Function

        Private Shared Function SaveTo(fileName As String) As Boolean
            Doc.Database.SaveAs(fileName, DwgVersion.Current)
            Doc.mName = fileName
            Doc.Window.Text = fileName
            Console.WriteLine("Saved " & fileName)
            Return True
        End Function

        Private Shared Function CmdSave() As Boolean
            If IO.Path.IsPathRooted(Doc.Name) OrElse IO.File.Exists(Doc.Name) Then Return SaveTo(Doc.Name)
            Return CmdSaveAs()
        End Function

        Private Shared Function CmdSaveAs() As Boolean
            Dim r As PromptResult = Doc.Editor.GetString(New PromptStringOptions("Enter file name: ") With {.AllowSpaces = True})
            If r.Status <> PromptStatus.OK OrElse r.StringResult.Trim().Length = 0 Then Return False
            Return SaveTo(r.StringResult.Trim())
        End Function

        Private Shared Function CmdOpen() As Boolean
            Dim r As PromptResult = Application.DocumentManager.MdiActiveDocument.Editor.GetString(New PromptStringOptions("Enter name of drawing to open: ") With {.AllowSpaces = True})
            If r.Status <> PromptStatus.OK OrElse r.StringResult.Trim().Length = 0 Then Return False
            Application.DocumentManager.Open(r.StringResult.Trim())
            Return True
        End Function

        Private Shared Function CmdNew() As Boolean
            Application.DocumentManager.Add("")
            Console.WriteLine("New drawing " & Doc.Name)
            Return True
        End Function

        ''' <summary>Makes another open drawing current: by its number (1 = first opened) or name.</summary>
        Private Shared Function CmdSwitch() As Boolean
            Dim docs As List(Of Document) = Application.DocumentManager.Cast(Of Document)().ToList()
            For i As Integer = 0 To docs.Count - 1
                Console.WriteLine((i + 1) & ": " & docs(i).Name & If(docs(i) Is Doc, " (current)", ""))
            Next
            Dim r As PromptResult = Doc.Editor.GetString("Enter drawing number or name: ")
            If r.Status <> PromptStatus.OK Then Return False
            Dim n As Integer
            Dim target As Document = Nothing
            If Integer.TryParse(r.StringResult.Trim(), n) AndAlso n >= 1 AndAlso n <= docs.Count Then
                target = docs(n - 1)
            Else
                target = docs.FirstOrDefault(Function(d) d.Name.Equals(r.StringResult.Trim(), StringComparison.OrdinalIgnoreCase) OrElse IO.Path.GetFileName(d.Name).Equals(r.StringResult.Trim(), StringComparison.OrdinalIgnoreCase))
            End If
            If target Is Nothing Then
                Console.WriteLine("No such drawing.")
                Return False
            End If
            Application.DocumentManager.MdiActiveDocument = target
            Return True
        End Function

        ''' <summary>Block editing: the named block becomes the current space until BCLOSE.</summary>
        Private Shared Function CmdBEdit() As Boolean
            Dim r As PromptResult = Doc.Editor.GetString("Enter block name: ")
            If r.Status <> PromptStatus.OK Then Return False
            Dim bt As BlockTable = CType(Doc.Database.BlockTableId.Target, BlockTable)
            If Not bt.Has(r.StringResult.Trim()) Then
                Console.WriteLine("No block " & r.StringResult & ".")
                Return False
            End If
            Doc.Database.EditedBlock = bt(r.StringResult.Trim())
            Application.SetSystemVariable("BLOCKEDITOR", 1)
            Return True
        End Function

        Private Shared Function CmdBClose() As Boolean
            Doc.Database.EditedBlock = ObjectId.Null
            Application.SetSystemVariable("BLOCKEDITOR", 0)
            Return True
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Partial Public Class Database
        ''' <summary>The block open in the block editor (Null outside it).</summary>
        Friend EditedBlock As ObjectId
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Internal
    Partial Public NotInheritable Class Host
        ''' <summary>Gives a new document the file name that SAVE will write.</summary>
        Public Shared Sub NameDocument(doc As Document, fileName As String)
            doc.mName = fileName
            doc.Window.Text = fileName
            doc.Database.SetFilename(fileName)
        End Sub
    End Class
End Namespace
