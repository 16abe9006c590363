' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.DatabaseServices, the drawing
' database, its transactions (nested, open-close; Abort and Dispose without Commit roll back) and
' its object events.
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DwgVersion
        AC1015 = 23
        AC1018 = 25
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
        Current = 33
        Newest = 33
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndReadShare = 1
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
        OpenTryForReadShare = 4
    End Enum

    Partial Public NotInheritable Class HostApplicationServices
        Private Sub New()
        End Sub

        Private Shared mWorking As Database

        ''' <summary>The database commands work on: the current document's.</summary>
        Public Shared Property WorkingDatabase As Database
            Get
                Return mWorking
            End Get
            Set(value As Database)
                mWorking = value
            End Set
        End Property
    End Class

    Partial Public Class Database
        Implements IDisposable

        Friend ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Friend NextHandle As Long = 1
        Friend BlockTableHandle As Long
        Friend TextStyleTableHandle As Long
        Friend RegAppTableHandle As Long
        Friend NamedObjectsHandle As Long
        Friend TableStyleDictionaryHandle As Long
        Private ReadOnly mPending As New List(Of DBObject)
        Private mTransactionManager As TransactionManager
        Private mFilename As String = String.Empty

        Public Event ObjectAppended As ObjectEventHandler
        Public Event ObjectReappended As ObjectEventHandler
        Public Event ObjectUnappended As ObjectEventHandler
        Public Event ObjectModified As ObjectEventHandler
        Public Event ObjectErased As ObjectErasedEventHandler

        ''' <summary>
        ''' buildDefaultDrawing gives the block table with *Model_Space and *Paper_Space, the text
        ''' style, regapp and table style tables and the named objects dictionary.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            ' noDocument is ignored here. The host uses it to decide whether the new database is
            ' tied to the current document.
            mTransactionManager = New TransactionManager(Me)
            If buildDefaultDrawing Then BuildDefault()
        End Sub

        ''' <summary>
        ''' A default drawing here holds only the block, text style and regapp tables and two
        ''' dictionaries. The host's default drawing also has layer, linetype and other symbol
        ''' tables, including layer 0.
        ''' </summary>
        Friend Sub BuildDefault()
            Dim bt As New BlockTable()
            BlockTableHandle = AddObject(bt, ObjectId.Null, False).HandleValue
            Dim ts As New TextStyleTable()
            TextStyleTableHandle = AddObject(ts, ObjectId.Null, False).HandleValue
            Dim ra As New RegAppTable()
            RegAppTableHandle = AddObject(ra, ObjectId.Null, False).HandleValue
            Dim nod As New DBDictionary()
            NamedObjectsHandle = AddObject(nod, ObjectId.Null, False).HandleValue
            Dim tsd As New DBDictionary()
            TableStyleDictionaryHandle = AddObject(tsd, nod.ObjectId, False).HandleValue
            nod.Entries.Add("ACAD_TABLESTYLE", tsd.ObjectId)
            For Each name As String In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                Dim r As New BlockTableRecord()
                r.Props("Name") = name
                bt.AddRecordInternal(r)
            Next
            Dim st As New TextStyleTableRecord()
            st.Props("Name") = "Standard"
            ts.AddRecordInternal(st)
            Dim acad As New RegAppTableRecord()
            acad.Props("Name") = "ACAD"
            ra.AddRecordInternal(acad)
            Dim standard As New TableStyle()
            standard.Props("Name") = "Standard"
            AddObject(standard, tsd.ObjectId, False)
            tsd.Entries.Add("Standard", standard.ObjectId)
            CloseAll()
        End Sub

        ''' <summary>Closes every object (as after the last transaction).</summary>
        Friend Sub CloseAll()
            For Each o As DBObject In Objects.Values
                o.WriteOpen = False
                o.OpenedIn = Nothing
            Next
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return mTransactionManager
            End Get
        End Property

        Public ReadOnly Property Filename As String
            Get
                Return mFilename
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return New ObjectId(Me, BlockTableHandle)
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return New ObjectId(Me, TextStyleTableHandle)
            End Get
        End Property

        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return New ObjectId(Me, RegAppTableHandle)
            End Get
        End Property

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return New ObjectId(Me, NamedObjectsHandle)
            End Get
        End Property

        Public ReadOnly Property TableStyleDictionaryId As ObjectId
            Get
                Return New ObjectId(Me, TableStyleDictionaryHandle)
            End Get
        End Property

        ''' <summary>Model space, or the block open in the block editor.</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                If Not EditedBlock.IsNull AndAlso Not EditedBlock.IsErased Then Return EditedBlock
                ' Paper space is never returned here. The host gives the paper space record when a
                ' layout is current.
                Return ModelSpace.ObjectId
            End Get
        End Property

        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Dim bt As BlockTable = CType(New ObjectId(Me, BlockTableHandle).Target, BlockTable)
                Return CType(bt(BlockTableRecord.ModelSpace).Target, BlockTableRecord)
            End Get
        End Property

        Friend Function HasRegApp(name As String) As Boolean
            Dim ra As RegAppTable = TryCast(New ObjectId(Me, RegAppTableHandle).Target, RegAppTable)
            Return ra IsNot Nothing AndAlso ra.Has(name)
        End Function

        ''' <summary>The object with that handle; eUnknownHandle when there is none.</summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            If objHandle.Value = 0 Then Throw New Runtime.Exception(ErrorStatus.NullHandle)
            If Objects.ContainsKey(objHandle.Value) OrElse createIfNotFound Then Return New ObjectId(Me, objHandle.Value)
            Throw New Runtime.Exception(ErrorStatus.UnknownHandle)
        End Function

        ''' <summary>Makes obj resident with the next handle; raises ObjectAppended when asked.</summary>
        Friend Function AddObject(obj As DBObject, owner As ObjectId, raise As Boolean) As ObjectId
            If obj.Db IsNot Nothing Then Throw New Runtime.Exception(ErrorStatus.AlreadyInDb)
            obj.Db = Me
            obj.HandleValue = NextHandle
            NextHandle += 1
            obj.Owner = owner
            obj.WriteOpen = True
            Objects(obj.HandleValue) = obj
            Dim tr As Transaction = mTransactionManager.TopTransaction
            If tr IsNot Nothing Then
                tr.Appended.Add(obj)
                tr.NoteOpened(obj)
            End If
            If raise Then Fire(ObjectAppendedEvent, New ObjectEventArgs(obj), "ObjectAppended")
            Return obj.ObjectId
        End Function

        ''' <summary>Takes an appended object out again (a rolled-back append).</summary>
        Friend Sub RemoveObject(obj As DBObject)
            Fire(ObjectUnappendedEvent, New ObjectEventArgs(obj), "ObjectUnappended")
            Objects.Remove(obj.HandleValue)
            obj.Db = Nothing
            obj.WriteOpen = False
        End Sub

        Friend Function OpenObject(id As ObjectId, mode As OpenMode, openErased As Boolean, tr As Transaction) As DBObject
            Dim obj As DBObject = id.Target
            If obj Is Nothing Then Throw New Runtime.Exception(If(id.HandleValue = 0, ErrorStatus.NullObjectId, ErrorStatus.WasErased))
            If obj.ErasedFlag AndAlso Not openErased Then Throw New Runtime.Exception(ErrorStatus.WasErased)
            If mode = OpenMode.ForWrite Then
                obj.WriteOpen = True
                If tr IsNot Nothing AndAlso tr.IsOpenClose Then obj.OpenedIn = tr
            End If
            If tr IsNot Nothing Then tr.NoteOpened(obj)
            Return obj
        End Function

        Friend Sub NoteOpen(obj As DBObject)
            Dim tr As Transaction = mTransactionManager.TopTransaction
            If tr IsNot Nothing Then tr.NoteOpened(obj)
        End Sub

        ''' <summary>Records, before a change, the object's state in the transaction it is open in.</summary>
        Friend Sub NoteWrite(obj As DBObject, modified As Boolean)
            Dim tr As Transaction = obj.OpenedIn
            If tr Is Nothing OrElse tr.Done Then tr = mTransactionManager.TopTransaction
            If tr Is Nothing Then
                If modified AndAlso Not mPending.Contains(obj) Then mPending.Add(obj)
                Return
            End If
            tr.Note(obj, modified)
        End Sub

        ''' <summary>Raises ObjectModified for objects changed outside any transaction.</summary>
        Friend Sub FlushPending()
            If mPending.Count = 0 Then Return
            Dim list As New List(Of DBObject)(mPending)
            mPending.Clear()
            For Each o As DBObject In list
                If o.Db Is Me Then RaiseModified(o)
            Next
        End Sub

        Friend Sub RaiseModified(obj As DBObject)
            Fire(ObjectModifiedEvent, New ObjectEventArgs(obj), "ObjectModified")
        End Sub

        Friend Sub RaiseErased(obj As DBObject, erased As Boolean)
            Fire(ObjectErasedEvent, New ObjectErasedEventArgs(obj, erased), "ObjectErased")
        End Sub

        ''' <summary>Calls each handler; a handler's exception is reported and the rest still run.</summary>
        Friend Shared Sub Fire(handlers As [Delegate], e As EventArgs, name As String, Optional sender As Object = Nothing)
            If handlers Is Nothing Then Return
            For Each d As [Delegate] In handlers.GetInvocationList()
                Try
                    d.DynamicInvoke(sender, e)
                Catch ex As System.Reflection.TargetInvocationException
                    Console.Error.WriteLine("Unhandled exception in " & name & " handler: " & ex.InnerException.ToString())
                End Try
            Next
        End Sub

        Friend Sub SetFilename(name As String)
            mFilename = name
        End Sub

        ''' <summary>
        ''' Dispose does nothing here, whereas the host releases the database's native objects.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class TransactionManager
        Friend ReadOnly Db As Database
        Friend ReadOnly Stack As New List(Of Transaction)

        Friend Sub New(db As Database)
            Me.Db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Db.FlushPending()
            Dim tr As New Transaction(Me, TopTransaction, False)
            Stack.Add(tr)
            Return tr
        End Function

        Public Function StartOpenCloseTransaction() As OpenCloseTransaction
            Db.FlushPending()
            Return New OpenCloseTransaction(Me)
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                If Stack.Count = 0 Then Return Nothing
                Return Stack(Stack.Count - 1)
            End Get
        End Property

        Public ReadOnly Property NumberOfActiveTransactions As Integer
            Get
                Return Stack.Count
            End Get
        End Property

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            If TopTransaction Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoActiveTransactions)
            Return TopTransaction.GetObject(id, mode, openErased)
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If TopTransaction Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoActiveTransactions)
            TopTransaction.AddNewlyCreatedDBObject(obj, add)
        End Sub
    End Class

    Partial Friend Class ObjectSnapshot
        Public Props As Dictionary(Of String, Object)
        Public Erased As Boolean
    End Class

    Partial Public Class Transaction
        Implements IDisposable

        Friend ReadOnly Manager As TransactionManager
        Friend ReadOnly Parent As Transaction
        Friend ReadOnly IsOpenClose As Boolean
        Friend ReadOnly Snapshots As New Dictionary(Of DBObject, ObjectSnapshot)
        Friend ReadOnly ModifiedOrder As New List(Of DBObject)
        Private ReadOnly mModifiedSet As New HashSet(Of DBObject)
        Friend ReadOnly Appended As New List(Of DBObject)
        Friend ReadOnly Opened As New HashSet(Of DBObject)
        Friend Done As Boolean

        Friend Sub New(manager As TransactionManager, parent As Transaction, isOpenClose As Boolean)
            Me.Manager = manager
            Me.Parent = parent
            Me.IsOpenClose = isOpenClose
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Manager
            End Get
        End Property

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            If id.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            Return id.Db.OpenObject(id, mode, openErased, Me)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            ' forceOpenOnLockedLayer is ignored and no layer lock is checked here. The host
            ' refuses with eOnLockedLayer to open an entity for write on a locked layer unless
            ' this argument is True.
            Return GetObject(id, mode, openErased)
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If Not add OrElse obj.Db Is Nothing Then Return
            obj.WriteOpen = True
            NoteOpened(obj)
        End Sub

        Friend Sub NoteOpened(obj As DBObject)
            Opened.Add(obj)
        End Sub

        Friend Sub Note(obj As DBObject, modified As Boolean)
            If Not Snapshots.ContainsKey(obj) Then
                Snapshots(obj) = New ObjectSnapshot With {.Props = DwgValues.CloneProps(obj.Props), .Erased = obj.ErasedFlag}
            End If
            Opened.Add(obj)
            If modified AndAlso mModifiedSet.Add(obj) Then ModifiedOrder.Add(obj)
        End Sub

        Public Overridable Sub Commit()
            If Done Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "eNotApplicable: transaction already ended")
            Done = True
            Manager.Stack.Remove(Me)
            If Parent IsNot Nothing AndAlso Not Parent.Done Then
                For Each kv As KeyValuePair(Of DBObject, ObjectSnapshot) In Snapshots
                    If Not Parent.Snapshots.ContainsKey(kv.Key) Then Parent.Snapshots(kv.Key) = kv.Value
                Next
                For Each o As DBObject In ModifiedOrder
                    Parent.Note(o, True)
                Next
                Parent.Appended.AddRange(Appended)
                Parent.Opened.UnionWith(Opened)
                Return
            End If
            Close()
            Dim appendedSet As New HashSet(Of DBObject)(Appended)
            For Each o As DBObject In ModifiedOrder
                If Not appendedSet.Contains(o) AndAlso o.Db IsNot Nothing Then o.Db.RaiseModified(o)
            Next
        End Sub

        Public Overridable Sub Abort()
            If Done Then Return
            Done = True
            Manager.Stack.Remove(Me)
            Dim appendedSet As New HashSet(Of DBObject)(Appended)
            For Each kv As KeyValuePair(Of DBObject, ObjectSnapshot) In Snapshots
                Dim o As DBObject = kv.Key
                Dim wasErased As Boolean = o.ErasedFlag
                o.Props = DwgValues.CloneProps(kv.Value.Props)
                o.ErasedFlag = kv.Value.Erased
                If wasErased <> o.ErasedFlag AndAlso Not appendedSet.Contains(o) AndAlso o.Db IsNot Nothing Then o.Db.RaiseErased(o, o.ErasedFlag)
            Next
            For i As Integer = Appended.Count - 1 To 0 Step -1
                If Appended(i).Db IsNot Nothing Then Appended(i).Db.RemoveObject(Appended(i))
            Next
            If Parent Is Nothing OrElse Parent.Done Then
                Close()
            Else
                Parent.Opened.UnionWith(Opened)
            End If
        End Sub

        ''' <summary>Ends write access of the objects opened in this transaction.</summary>
        Private Sub Close()
            For Each o As DBObject In Opened
                If o.OpenedIn Is Nothing OrElse o.OpenedIn Is Me OrElse o.OpenedIn.Done Then
                    o.WriteOpen = False
                    o.OpenedIn = Nothing
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Done Then Abort()
        End Sub
    End Class

    ''' <summary>A transaction outside the stack of the transaction manager.</summary>
    Partial Public Class OpenCloseTransaction
        Inherits Transaction

        Friend Sub New(manager As TransactionManager)
            MyBase.New(manager, Nothing, True)
        End Sub
    End Class

End Namespace
