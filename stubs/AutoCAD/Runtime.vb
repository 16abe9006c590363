' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.Runtime (errors, command and
' extension-application attributes).
Namespace Autodesk.AutoCAD.Runtime

    Public Enum ErrorStatus
        OK = 0
        NotImplementedYet = 2
        InvalidInput = 11
        NullExtents = 89
        KeyNotFound = 95
        NullObjectId = 92
        InvalidKey = 93
        NotOpenForWrite = 82
        NotOpenForRead = 81
        WasErased = 84
        DuplicateRecordName = 109
        DuplicateKey = 110
        UnknownHandle = 401
        NullHandle = 402
        WrongDatabase = 403
        NoDatabase = 404
        FileNotFound = 405
        FilerError = 406
        InvalidIndex = 407
        WrongObjectType = 408
        UserBreak = 409
        AlreadyInDb = 410
        NotInDatabase = 411
        NoActiveTransactions = 412
        InvalidDxfCode = 413
        NotApplicable = 414
        LockViolation = 415
        NoDocument = 416
        BadDxfSequence = 417
    End Enum

    ''' <summary>The host's exception; Message is the status name with an "e" in front.</summary>
    <Serializable>
    Partial Public Class Exception
        Inherits System.Exception

        Private ReadOnly mStatus As ErrorStatus

        Public Sub New()
            Me.New(ErrorStatus.NotApplicable)
        End Sub

        Public Sub New(status As ErrorStatus)
            MyBase.New("e" & status.ToString())
            mStatus = status
        End Sub

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            mStatus = status
        End Sub

        Public ReadOnly Property ErrorStatus As ErrorStatus
            Get
                Return mStatus
            End Get
        End Property
    End Class

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPerspective = 8
        NoMultiple = 16
        NoTileMode = 32
        NoPaperSpace = 64
        NoOem = 256
        Undefined = 512
        InProgress = 1024
        Defun = 2048
        NoNewStack = 65536
        NoInternalLock = 131072
        DocReadLock = 524288
        DocExclusiveLock = 1048576
        Session = 2097152
        Interruptible = 4194304
        NoHistory = 8388608
        NoUndoMarker = 16777216
        NoBlockEditor = 33554432
        ActionMacro = 67108864
        NoActionRecording = 134217728
    End Enum

    ''' <summary>Marks a method as a command; the host registers it under GlobalName.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Partial Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub

        ''' <summary>
        ''' Only these three constructors and the three properties below are offered here. The
        ''' AutoCAD attribute also has constructors that take a localized name ID, a context-menu
        ''' extension type, and a help file and topic, along with matching properties.
        ''' </summary>
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub

        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property Flags As CommandFlags
    End Class

    ''' <summary>Initialize runs when the host loads the assembly, Terminate when it quits.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

End Namespace

Namespace Autodesk.AutoCAD.BoundaryRepresentation
End Namespace
Namespace Autodesk.AutoCAD.LayerManager
End Namespace
Namespace Autodesk.AutoCAD.PlottingServices
End Namespace
Namespace Autodesk.AutoCAD.Internal.DatabaseServices
End Namespace
Namespace Autodesk.AutoCAD.Windows
End Namespace
