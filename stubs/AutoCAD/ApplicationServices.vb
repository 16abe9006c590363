' Stand-in for the CAD host's .NET API: namespaces Autodesk.AutoCAD.ApplicationServices and
' .Core (the application with its system variables and dialogs, the open documents and their
' command events).
Imports System.Collections
Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The application: its documents and its system variables.</summary>
    Partial Public Class Application
        Private Shared ReadOnly mDocuments As New DocumentCollection()
        ''' <summary>
        ''' Only these variables exist in this stub, with fixed starting values; any other name
        ''' throws eInvalidInput in GetSystemVariable and SetSystemVariable, unlike AutoCAD, which
        ''' knows far more variables.
        ''' </summary>
        Private Shared ReadOnly mVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"MIRRTEXT", CShort(0)}, {"LWDISPLAY", CShort(0)}, {"CMDECHO", CShort(1)}, {"FILEDIA", CShort(1)},
            {"CMDDIA", CShort(1)}, {"OSMODE", CShort(0)}, {"ORTHOMODE", CShort(0)}, {"PICKFIRST", CShort(1)},
            {"TILEMODE", CShort(1)}, {"BLOCKEDITOR", CShort(0)}, {"REFEDITNAME", ""}, {"CLAYER", "0"},
            {"CTAB", "Model"}, {"TEXTSIZE", 2.5}, {"TEXTSTYLE", "Standard"}, {"DIMSCALE", 1.0}, {"LTSCALE", 1.0},
            {"INSUNITS", CShort(4)}, {"MEASUREMENT", CShort(1)}, {"LUNITS", CShort(2)}, {"LUPREC", CShort(4)},
            {"ACADVER", "24.0s"}, {"DBMOD", CShort(0)}, {"USERS1", ""}, {"USERI1", CShort(0)}}

        Protected Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return mDocuments
            End Get
        End Property

        Public Shared ReadOnly Property LongTransactionManager As LongTransactionManager = New LongTransactionManager()

        ''' <summary>The variable's value; DWGNAME and DWGPREFIX follow the current document.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Dim doc As Document = mDocuments.MdiActiveDocument
            Select Case name.ToUpperInvariant()
                Case "DWGNAME" : Return If(doc Is Nothing, "", IO.Path.GetFileName(doc.Name))
                Case "DWGPREFIX" : Return If(doc Is Nothing, "", IO.Path.GetDirectoryName(IO.Path.GetFullPath(doc.Name)) & IO.Path.DirectorySeparatorChar)
            End Select
            If Not mVariables.ContainsKey(name) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput: unknown system variable " & name)
            Return mVariables(name)
        End Function

        ''' <summary>Sets a known variable, keeping its type (an Integer for a Short variable is narrowed).</summary>
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            ' This stub writes any listed variable, including read-only ones such as ACADVER and
            ' DBMOD, which AutoCAD refuses to set.
            If Not mVariables.ContainsKey(name) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput: unknown system variable " & name)
            Dim old As Object = mVariables(name)
            Try
                mVariables(name) = Convert.ChangeType(value, old.GetType(), Globalization.CultureInfo.InvariantCulture)
            Catch ex As System.Exception
                Throw New Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput: " & ex.Message)
            End Try
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>
    ''' Holds the application class of this namespace. Being in a module, it gives way to
    ''' Core.Application in files that import both namespaces, which the callers do.
    ''' </summary>
    Public Module ApplicationModule

        ''' <summary>The application with its dialogs (on top of Core.Application).</summary>
        Partial Public Class Application
            Inherits Autodesk.AutoCAD.ApplicationServices.Core.Application

            Public Shared Function ShowModalDialog(formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
                Return formToShow.ShowDialog()
            End Function

            ''' <summary>
            ''' The persist argument is ignored in this stub; AutoCAD uses it to save and restore
            ''' the form's size and position.
            ''' </summary>
            Public Shared Function ShowModalDialog(owner As System.Windows.Forms.IWin32Window, formToShow As System.Windows.Forms.Form, persist As Boolean) As System.Windows.Forms.DialogResult
                Return formToShow.ShowDialog(owner)
            End Function

            ''' <summary>Shows the form and returns; it stays open while commands run.</summary>
            Public Shared Sub ShowModelessDialog(formToShow As System.Windows.Forms.Form)
                formToShow.Show()
            End Sub

            ''' <summary>
            ''' The persist argument is ignored here as well, unlike AutoCAD, which uses it to
            ''' restore the form's size and position.
            ''' </summary>
            Public Shared Sub ShowModelessDialog(owner As System.Windows.Forms.IWin32Window, formToShow As System.Windows.Forms.Form, persist As Boolean)
                formToShow.Show(owner)
            End Sub

            Public Shared Sub DoEvents()
                System.Windows.Forms.Application.DoEvents()
            End Sub
        End Class

    End Module

    Public Enum DocumentLockMode
        NotLocked = 0
        AutoWrite = 1
        Write = 2
        ProtectedAutoWrite = 4
        Read = 8
        ExclusiveWrite = 16
    End Enum

    Partial Public Class DocumentLock
        Implements IDisposable

        Private ReadOnly mDocument As Document

        ''' <summary>
        ''' The lock only raises the document's LockCount in this stub; it blocks no other access,
        ''' unlike an AutoCAD document lock.
        ''' </summary>
        Friend Sub New(document As Document)
            mDocument = document
            mDocument.LockCount += 1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mDocument.LockCount > 0 Then mDocument.LockCount -= 1
        End Sub
    End Class

    Public Delegate Sub CommandEventHandler(sender As Object, e As CommandEventArgs)

    Partial Public Class CommandEventArgs
        Inherits EventArgs

        Friend Sub New(globalCommandName As String)
            Me.GlobalCommandName = globalCommandName
        End Sub

        Public ReadOnly Property GlobalCommandName As String
    End Class

    ''' <summary>The document's window; its Handle stays the same while the document is open.</summary>
    Partial Public Class Window
        Private Shared mNext As Integer = &H10000

        Friend Sub New()
            mNext += 16
            ' The handle is a counter value in this stub, not a real window handle as in AutoCAD.
            Handle = New IntPtr(mNext)
        End Sub

        Public ReadOnly Property Handle As IntPtr
        Public Property Text As String
    End Class

    ''' <summary>An open drawing: its database, editor, window and command events.</summary>
    Partial Public Class Document
        Private ReadOnly mDatabase As Database
        Private ReadOnly mEditor As Editor
        Private ReadOnly mWindow As New Window()
        Private ReadOnly mUserData As New Hashtable()
        Friend LockCount As Integer
        Friend mName As String
        Friend mCommand As String = String.Empty
        Friend Closed As Boolean

        Public Event CommandWillStart As CommandEventHandler
        Public Event CommandEnded As CommandEventHandler
        Public Event CommandCancelled As CommandEventHandler
        Public Event CommandFailed As CommandEventHandler

        Friend Sub New(database As Database, name As String)
            mDatabase = database
            mName = name
            mEditor = New Editor(Me)
            mWindow.Text = name
        End Sub

        Public ReadOnly Property Database As Database
            Get
                Return mDatabase
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return mEditor
            End Get
        End Property

        Public ReadOnly Property Window As Window
            Get
                Return mWindow
            End Get
        End Property

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return mDatabase.TransactionManager
            End Get
        End Property

        ''' <summary>The drawing's file name (a "DrawingN.dwg" name until first saved).</summary>
        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return Application.DocumentManager.MdiActiveDocument Is Me
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                ' Always False in this stub, unlike AutoCAD, which reports whether the drawing was
                ' opened read-only.
                Return False
            End Get
        End Property

        ''' <summary>The running command's name, "" between commands.</summary>
        Public ReadOnly Property CommandInProgress As String
            Get
                Return mCommand
            End Get
        End Property

        Public ReadOnly Property UserData As Hashtable
            Get
                Return mUserData
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function

        ''' <summary>
        ''' The lock mode, command names and promptIfFails are ignored in this stub; AutoCAD takes
        ''' the lock in the requested mode.
        ''' </summary>
        Public Function LockDocument(lockMode As DocumentLockMode, globalCommandName As String, localCommandName As String, promptIfFails As Boolean) As DocumentLock
            Return New DocumentLock(Me)
        End Function

        ''' <summary>Queues the text for the command line; it runs when the current command ends.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            ' The activate, wrapUpInactiveDoc and echoCommand arguments are ignored in this stub,
            ' unlike AutoCAD, which uses them to choose how the string is run and echoed.
            Autodesk.AutoCAD.Internal.HostInput.Send(command)
        End Sub

        Friend Sub RaiseCommand(kind As String, globalName As String)
            Dim e As New CommandEventArgs(globalName)
            Select Case kind
                Case "WillStart" : Database.Fire(CommandWillStartEvent, e, "CommandWillStart", Me)
                Case "Ended" : Database.Fire(CommandEndedEvent, e, "CommandEnded", Me)
                Case "Cancelled" : Database.Fire(CommandCancelledEvent, e, "CommandCancelled", Me)
                Case "Failed" : Database.Fire(CommandFailedEvent, e, "CommandFailed", Me)
            End Select
        End Sub
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    Partial Public Class DocumentCollectionEventArgs
        Inherits EventArgs

        Friend Sub New(document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Document
    End Class

    ''' <summary>The open documents; the current one is MdiActiveDocument.</summary>
    Partial Public Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly mDocuments As New List(Of Document)
        Private mActive As Document
        Private mUntitled As Integer

        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public Event DocumentActivated As DocumentCollectionEventHandler
        Public Event DocumentToBeActivated As DocumentCollectionEventHandler
        Public Event DocumentToBeDeactivated As DocumentCollectionEventHandler
        Public Event DocumentToBeDestroyed As DocumentCollectionEventHandler
        Public Event DocumentDestroyed As DocumentCollectionEventHandler
        Public Event DocumentBecameCurrent As DocumentCollectionEventHandler

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mDocuments.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mDocuments.ToList().GetEnumerator()
        End Function

        ''' <summary>Making another document current fires ToBeDeactivated, ToBeActivated, BecameCurrent, Activated.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return mActive
            End Get
            Set(value As Document)
                If value Is mActive Then Return
                If value IsNot Nothing AndAlso Not mDocuments.Contains(value) Then Throw New Runtime.Exception(ErrorStatus.NoDocument)
                If mActive IsNot Nothing Then Raise(DocumentToBeDeactivatedEvent, mActive, "DocumentToBeDeactivated")
                If value IsNot Nothing Then Raise(DocumentToBeActivatedEvent, value, "DocumentToBeActivated")
                mActive = value
                HostApplicationServices.WorkingDatabase = If(value Is Nothing, Nothing, value.Database)
                If value IsNot Nothing Then
                    Raise(DocumentBecameCurrentEvent, value, "DocumentBecameCurrent")
                    Raise(DocumentActivatedEvent, value, "DocumentActivated")
                End If
            End Set
        End Property

        Public ReadOnly Property CurrentDocument As Document
            Get
                Return mActive
            End Get
        End Property

        Private Sub Raise(handlers As [Delegate], doc As Document, name As String)
            Database.Fire(handlers, New DocumentCollectionEventArgs(doc), name, Me)
        End Sub

        ''' <summary>Adds the document (DocumentCreated fires once it is current) and makes it current.</summary>
        Private Function AddDocument(db As Database, name As String) As Document
            Dim doc As New Document(db, name)
            mDocuments.Add(doc)
            Dim previous As Document = mActive
            If previous IsNot Nothing Then Raise(DocumentToBeDeactivatedEvent, previous, "DocumentToBeDeactivated")
            Raise(DocumentToBeActivatedEvent, doc, "DocumentToBeActivated")
            mActive = doc
            HostApplicationServices.WorkingDatabase = db
            Raise(DocumentCreatedEvent, doc, "DocumentCreated")
            Raise(DocumentBecameCurrentEvent, doc, "DocumentBecameCurrent")
            Raise(DocumentActivatedEvent, doc, "DocumentActivated")
            Return doc
        End Function

        ''' <summary>A new drawing (from the template file when one is given).</summary>
        Public Function Add(templateFileName As String) As Document
            Dim db As Database
            If String.IsNullOrEmpty(templateFileName) Then
                db = New Database(True, False)
            Else
                db = New Database(False, False)
                db.ReadDwgFile(templateFileName, IO.FileShare.Read, True, "")
            End If
            mUntitled += 1
            Dim name As String = "Drawing" & mUntitled & ".dwg"
            db.SetFilename(name)
            Return AddDocument(db, name)
        End Function

        Public Function Open(fileName As String) As Document
            Return Open(fileName, False, Nothing)
        End Function

        ''' <summary>Opens the drawing file and makes it current; eFileNotFound when it is missing.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean, password As String) As Document
            ' forReadOnly is ignored in this stub, so the drawing is never opened read-only as
            ' AutoCAD would open it.
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, password)
            Return AddDocument(db, fileName)
        End Function

        ''' <summary>Closes the document (DocumentToBeDestroyed first) and makes the next one current.</summary>
        Friend Sub CloseDocument(doc As Document)
            Raise(DocumentToBeDestroyedEvent, doc, "DocumentToBeDestroyed")
            Dim wasActive As Boolean = doc Is mActive
            If wasActive Then Raise(DocumentToBeDeactivatedEvent, doc, "DocumentToBeDeactivated")
            mDocuments.Remove(doc)
            doc.Closed = True
            Raise(DocumentDestroyedEvent, doc, "DocumentDestroyed")
            If wasActive Then
                mActive = Nothing
                HostApplicationServices.WorkingDatabase = Nothing
                If mDocuments.Count > 0 Then MdiActiveDocument = mDocuments(mDocuments.Count - 1)
            End If
        End Sub
    End Class

    ''' <summary>Closing a document, as extension methods.</summary>
    Public Module DocumentExtension
        <Extension>
        Public Sub CloseAndDiscard(doc As Document)
            Application.DocumentManager.CloseDocument(doc)
        End Sub

        <Extension>
        Public Sub CloseAndSave(doc As Document, fileName As String)
            doc.Database.SaveAs(fileName, DwgVersion.Current)
            Application.DocumentManager.CloseDocument(doc)
        End Sub
    End Module

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A reference edit in progress; OriginBlock is the edited block.</summary>
    Partial Public Class LongTransaction
        Inherits DBObject

        Friend Sub New()
        End Sub

        Public ReadOnly Property OriginBlock As ObjectId
            Get
                Return GetVal(Of ObjectId)("OriginBlock")
            End Get
        End Property
    End Class

    ''' <summary>The host runs no reference edits here, so there is never a current one.</summary>
    Partial Public Class LongTransactionManager
        Friend Sub New()
        End Sub

        Public Function CurrentLongTransactionFor(document As Object) As ObjectId
            ' Always Null in this stub, unlike AutoCAD, which gives the long transaction of a
            ' reference edit in progress in the document.
            Return ObjectId.Null
        End Function
    End Class

End Namespace
