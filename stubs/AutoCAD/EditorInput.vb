' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.EditorInput (the command line:
' prompts answered from the host's input, selections, jigs).
Imports System.Collections
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' Imitates the CAD editor's command-line input on the console: each prompt builds its text
    ''' from the options' message and keywords, reads one line through HostInput.Ask, and turns it
    ''' into a point, number, keyword, string, entity handle or selection, repeating on unreadable
    ''' answers where the method loops. Results carry a PromptStatus, with Cancel for a Nothing
    ''' answer and None or a default for an empty one. Entities are found by hexadecimal handle in
    ''' the document's database, selections are narrowed by SelectionFilter's DXF-code tests, and
    ''' Drag runs a jig's sampler on one answer before drawing it at most once.
    ''' </summary>
    Public Enum PromptStatus
        None = 5000
        Modeless = 5027
        Other = 5028
        OK = 5100
        Keyword = -5005
        Cancel = -5002
        [Error] = -5001
    End Enum

    <Flags>
    Public Enum UserInputControls
        GovernedByOrthoMode = 1
        NullResponseAccepted = 2
        DontEchoCancelForCtrlC = 4
        DontUpdateLastPoint = 8
        NoDwgLimitsChecking = 16
        NoZeroResponseAccepted = 32
        NoNegativeResponseAccepted = 64
        Accept3dCoordinates = 128
        AcceptMouseUpAsPoint = 256
        AnyBlankTerminatesInput = 512
        InitialBlankTerminatesInput = 1024
        AcceptOtherInputString = 2048
        GovernedByUCSDetect = 4096
        NoZDirectionOrtho = 8192
        UseBasePointElevation = 16384
    End Enum

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Partial Public Class Keyword
        Friend Sub New(globalName As String, localName As String, displayName As String)
            Me.GlobalName = globalName
            Me.LocalName = localName
            Me.DisplayName = displayName
        End Sub

        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property LocalName As String
        Public ReadOnly Property DisplayName As String
    End Class

    Partial Public Class KeywordCollection
        Implements IEnumerable

        Private ReadOnly mItems As New List(Of Keyword)

        Public Sub Add(globalName As String)
            Add(globalName, globalName, globalName)
        End Sub

        Public Sub Add(globalName As String, localName As String)
            Add(globalName, localName, localName)
        End Sub

        Public Sub Add(globalName As String, localName As String, displayName As String)
            mItems.Add(New Keyword(globalName, localName, displayName))
        End Sub

        Public Property [Default] As String

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Keyword
            Get
                Return mItems(index)
            End Get
        End Property

        ''' <summary>"[A/B] &lt;A&gt;" for the prompt.</summary>
        Public Function GetDisplayString(showNoDefault As Boolean) As String
            If mItems.Count = 0 Then Return String.Empty
            Dim s As String = " [" & String.Join("/", mItems.Select(Function(k) k.DisplayName)) & "]"
            If Not String.IsNullOrEmpty([Default]) Then s &= " <" & [Default] & ">"
            Return s
        End Function

        ''' <summary>The keyword the answer names (whole name or a unique start), or Nothing.</summary>
        Friend Function Match(answer As String) As Keyword
            Dim a As String = answer.Trim()
            If a.Length = 0 Then Return Nothing
            For Each k As Keyword In mItems
                If String.Equals(k.LocalName, a, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k.GlobalName, a, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k.GlobalName, a.TrimStart("_"c), StringComparison.OrdinalIgnoreCase) Then Return k
            Next
            Dim starts As List(Of Keyword) = mItems.Where(Function(k) k.LocalName.StartsWith(a, StringComparison.OrdinalIgnoreCase)).ToList()
            If starts.Count = 1 Then Return starts(0)
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Partial Public MustInherit Class PromptOptions
        Private ReadOnly mKeywords As New KeywordCollection()

        Protected Sub New(message As String)
            Me.Message = message
            AppendKeywordsToMessage = True
        End Sub

        Public Property Message As String
        Public Property AppendKeywordsToMessage As Boolean

        Public ReadOnly Property Keywords As KeywordCollection
            Get
                Return mKeywords
            End Get
        End Property

        ''' <summary>The message with "[A/B]" and keywords taken from it: "Message [A/B]" and "A B".</summary>
        Public Sub SetMessageAndKeywords(messageAndKeywords As String, globalKeywords As String)
            Dim i As Integer = messageAndKeywords.IndexOf("["c)
            Message = If(i >= 0, messageAndKeywords.Substring(0, i).TrimEnd(), messageAndKeywords)
            AppendKeywordsToMessage = True
            Dim locals As String() = If(i >= 0, messageAndKeywords.Substring(i + 1).Split("]"c)(0).Split("/"c), New String() {})
            Dim globals As String() = globalKeywords.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            For k As Integer = 0 To globals.Length - 1
                Keywords.Add(globals(k), If(k < locals.Length, locals(k), globals(k)))
            Next
        End Sub

        Friend Function PromptText() As String
            Dim m As String = If(Message, String.Empty).Replace(vbCr, "").TrimStart(ControlChars.Lf)
            If AppendKeywordsToMessage Then
                Dim kw As String = Keywords.GetDisplayString(True)
                If kw.Length > 0 Then m = m.TrimEnd(" "c, ":"c) & kw & ": "
            End If
            Return m
        End Function
    End Class

    Partial Public Class PromptPointOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Property UseDashedLine As Boolean
    End Class

    Partial Public Class PromptCornerOptions
        Inherits PromptOptions

        Public Sub New(message As String, basePoint As Point3d)
            MyBase.New(message)
            Me.BasePoint = basePoint
        End Sub

        Public Property BasePoint As Point3d
        Public Property AllowNone As Boolean
    End Class

    Partial Public Class PromptKeywordOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(messageAndKeywords As String, globalKeywords As String)
            MyBase.New(messageAndKeywords)
            SetMessageAndKeywords(messageAndKeywords, globalKeywords)
        End Sub

        Public Property AllowNone As Boolean
        Public Property AllowArbitraryInput As Boolean
    End Class

    Partial Public Class PromptDoubleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
            AllowNegative = True
            AllowZero = True
        End Sub

        Public Property AllowNone As Boolean
        Public Property AllowNegative As Boolean
        Public Property AllowZero As Boolean
        Public Property DefaultValue As Double
        Public Property UseDefaultValue As Boolean
    End Class

    Partial Public Class PromptIntegerOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
            AllowNegative = True
            AllowZero = True
        End Sub

        Public Property AllowNone As Boolean
        Public Property AllowNegative As Boolean
        Public Property AllowZero As Boolean
        Public Property DefaultValue As Integer
        Public Property UseDefaultValue As Boolean
        Public Property LowerLimit As Integer = Integer.MinValue
        Public Property UpperLimit As Integer = Integer.MaxValue
    End Class

    Partial Public Class PromptStringOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowSpaces As Boolean
        Public Property DefaultValue As String
        Public Property UseDefaultValue As Boolean
    End Class

    Partial Public Class PromptEntityOptions
        Inherits PromptOptions

        Private ReadOnly mAllowed As New List(Of KeyValuePair(Of Type, Boolean))
        Private mReject As String = "Invalid selection."

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean

        Public Sub SetRejectMessage(message As String)
            mReject = message
        End Sub

        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            ' No check is made here that SetRejectMessage came first, unlike AutoCAD, which throws
            ' when AddAllowedClass is called before a reject message has been set.
            mAllowed.Add(New KeyValuePair(Of Type, Boolean)(type, exactMatch))
        End Sub

        Friend ReadOnly Property RejectMessage As String
            Get
                Return mReject
            End Get
        End Property

        Friend Function Allows(o As Object) As Boolean
            If mAllowed.Count = 0 Then Return True
            Return mAllowed.Any(Function(kv) If(kv.Value, o.GetType() Is kv.Key, kv.Key.IsInstanceOfType(o)))
        End Function
    End Class

    Partial Public Class PromptSelectionOptions
        Private ReadOnly mKeywords As New KeywordCollection()

        Public Property MessageForAdding As String
        Public Property MessageForRemoval As String
        Public Property SingleOnly As Boolean
        Public Property AllowDuplicates As Boolean

        Public ReadOnly Property Keywords As KeywordCollection
            Get
                Return mKeywords
            End Get
        End Property
    End Class

    Partial Public Class PromptResult
        Friend Sub New(status As PromptStatus, stringResult As String)
            Me.Status = status
            Me.StringResult = If(stringResult, String.Empty)
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
    End Class

    Partial Public Class PromptPointResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, value As Point3d)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Point3d
    End Class

    Partial Public Class PromptDoubleResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, value As Double)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Double
    End Class

    Partial Public Class PromptIntegerResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, value As Integer)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Integer
    End Class

    Partial Public Class PromptEntityResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, id As ObjectId, picked As Point3d)
            MyBase.New(status, stringResult)
            ObjectId = id
            PickedPoint = picked
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property PickedPoint As Point3d
    End Class

    Partial Public Class PromptSelectionResult
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
    End Class

    Partial Public Class SelectedObject
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
    End Class

    Partial Public Class SelectionSet
        Implements IEnumerable

        Private ReadOnly mIds As List(Of ObjectId)

        Friend Sub New(ids As List(Of ObjectId))
            mIds = ids
        End Sub

        Public Function GetObjectIds() As ObjectId()
            Return mIds.ToArray()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mIds.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(mIds(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mIds.Select(Function(i) New SelectedObject(i)).GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Conditions on DXF codes, all of which must hold: 0 entity type, 2 block name, 8 layer, 1001
    ''' extended data application (wildcards * ? and comma lists); -4 with "&lt;OR" ... "OR&gt;",
    ''' "&lt;AND" ... "AND&gt;", "&lt;NOT" ... "NOT&gt;".
    ''' </summary>
    Partial Public Class SelectionFilter
        Private ReadOnly mValues As TypedValue()

        Public Sub New(value As TypedValue())
            mValues = value
        End Sub

        Public Function GetFilter() As TypedValue()
            Return mValues
        End Function

        Friend Function Matches(e As Entity) As Boolean
            Dim i As Integer = 0
            Return EvalGroup(e, i, "AND", Nothing)
        End Function

        Private Function EvalGroup(e As Entity, ByRef i As Integer, op As String, closing As String) As Boolean
            Dim results As New List(Of Boolean)
            While i < mValues.Length
                Dim tv As TypedValue = mValues(i)
                i += 1
                If tv.TypeCode = -4 Then
                    Dim s As String = CStr(tv.Value).Trim().ToUpperInvariant()
                    If s.StartsWith("<") Then
                        Dim inner As String = s.Substring(1)
                        results.Add(EvalGroup(e, i, inner, inner & ">"))
                        Continue While
                    End If
                    If s = closing Then Exit While
                    ' A -4 value that neither opens a group nor closes the current one is skipped,
                    ' so relational tests such as "<=" or ">" are not evaluated here, unlike
                    ' AutoCAD, where -4 also compares numbers and points.
                    Continue While
                End If
                results.Add(Condition(e, tv))
            End While
            Select Case op
                Case "OR" : Return results.Any(Function(b) b)
                ' NOT here is true when at least one condition in the group fails, whatever the
                ' number of conditions; AutoCAD's NOT group takes a single operand.
                Case "NOT" : Return Not results.All(Function(b) b)
                Case "XOR" : Return results.Where(Function(b) b).Count() = 1
            End Select
            Return results.All(Function(b) b)
        End Function

        Private Shared Function Wild(value As String, pattern As String) As Boolean
            For Each p As String In pattern.Split(","c)
                ' The pattern goes through VB Like, so * ? # and [ ] follow VB's rules; AutoCAD
                ' wildcards such as @, . and a leading ~ have no special meaning here.
                If value.ToUpperInvariant() Like p.Trim().ToUpperInvariant() Then Return True
            Next
            Return False
        End Function

        Private Shared Function Condition(e As Entity, tv As TypedValue) As Boolean
            Dim pattern As String = If(tv.Value Is Nothing, "", tv.Value.ToString())
            Select Case tv.TypeCode
                Case 0 : Return Wild(RXClass.GetClass(e.GetType()).DxfName, pattern)
                Case 2
                    Dim br As BlockReference = TryCast(e, BlockReference)
                    Return br IsNot Nothing AndAlso Wild(br.Name, pattern)
                Case 8 : Return Wild(e.Layer, pattern)
                Case 1001
                    Dim xd As List(Of TypedValue) = e.GetVal(Of List(Of TypedValue))("XData")
                    If xd Is Nothing Then Return False
                    Return xd.Any(Function(x) x.TypeCode = 1001 AndAlso Wild(CStr(x.Value), pattern))
            End Select
            ' Any DXF code other than 0, 2, 8 and 1001 fails the test here, unlike AutoCAD, whose
            ' selection filters accept many more group codes, such as colour, linetype and
            ' coordinates.
            Return False
        End Function
    End Class

    Partial Public Class PointMonitorEventArgs
        Inherits EventArgs

        Friend Sub New()
        End Sub

        Public ReadOnly Property Context As New InputPointContext()
    End Class

    Partial Public Class InputPointContext
        Friend Sub New()
        End Sub

        Public ReadOnly Property DrawContext As New Autodesk.AutoCAD.GraphicsInterface.ViewportDraw()
    End Class

    ''' <summary>Base of the drag helpers passed to Editor.Drag.</summary>
    Partial Public MustInherit Class Jig
        Friend MustOverride Function RunSampler(prompts As JigPrompts) As SamplerStatus
        Friend MustOverride Sub RunDraw()
    End Class

    ''' <summary>A jig that draws whatever it likes in WorldDraw.</summary>
    Partial Public MustInherit Class DrawJig
        Inherits Jig

        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected MustOverride Function WorldDraw(draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean

        Friend Overrides Function RunSampler(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function

        Friend Overrides Sub RunDraw()
            WorldDraw(New Autodesk.AutoCAD.GraphicsInterface.WorldDraw())
        End Sub
    End Class

    ''' <summary>A jig that moves one entity; Update applies the sampled input to it.</summary>
    Partial Public MustInherit Class EntityJig
        Inherits Jig

        Private ReadOnly mEntity As Entity

        Protected Sub New(entity As Entity)
            mEntity = entity
        End Sub

        Public ReadOnly Property Entity As Entity
            Get
                Return mEntity
            End Get
        End Property

        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected MustOverride Function Update() As Boolean

        Friend Overrides Function RunSampler(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function

        Friend Overrides Sub RunDraw()
            Update()
        End Sub
    End Class

    Partial Public Class JigPromptPointOptions
        Inherits PromptOptions

        Public Sub New()
            MyBase.New(String.Empty)
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property UserInputControls As UserInputControls
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
    End Class

    ''' <summary>Each AcquirePoint takes the next answer from the host's input.</summary>
    Partial Public Class JigPrompts
        Private ReadOnly mEditor As Editor
        Friend LastResult As PromptPointResult

        Friend Sub New(editor As Editor)
            mEditor = editor
        End Sub

        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            LastResult = mEditor.AskPoint(options, options.UseBasePoint, options.BasePoint, (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0)
            Return LastResult
        End Function

        Public Function AcquirePoint(message As String) As PromptPointResult
            Return AcquirePoint(New JigPromptPointOptions(message))
        End Function
    End Class

    ''' <summary>
    ''' The command line of one document. Every prompt prints its message and takes the next line
    ''' of the host's input (see Internal.HostInput): a point "x,y[,z]" (or "@dx,dy" from the base
    ''' point), a number, a keyword by name, a handle for an entity, ALL or handles for a selection;
    ''' an empty line is Enter, "*Cancel*" or the end of the input is Esc.
    ''' </summary>
    Partial Public Class Editor
        Private ReadOnly mDocument As Document
        Private mImplied As New List(Of ObjectId)
        Private mLastPoint As Point3d

        Friend Sub New(document As Document)
            mDocument = document
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return mDocument
            End Get
        End Property

        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            ' Text goes to the console instead of the CAD command line.
            Console.Write(message)
            If message <> "" Then MessageOpen = Not message.EndsWith(vbLf)
        End Sub

        ''' <summary>True while the last message has not ended its line (the host's prompt then starts a new one).</summary>
        Public Shared Property MessageOpen As Boolean

        ''' <summary>
        ''' Does nothing in this stub, unlike AutoCAD, which regenerates the drawing display.
        ''' </summary>
        Public Sub Regen()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike AutoCAD, which redraws the screen.
        ''' </summary>
        Public Sub UpdateScreen()
        End Sub

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>Reads a point; relative "@dx,dy" starts at the base point (or the last point).</summary>
        Private Function ParsePoint(s As String, useBase As Boolean, basePoint As Point3d, ByRef p As Point3d) As Boolean
            Dim t As String = s.Trim()
            Dim relative As Boolean = t.StartsWith("@")
            If relative Then t = t.Substring(1)
            Dim parts As String() = t.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim v(2) As Double
            For i As Integer = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i).Trim(), NumberStyles.Float, Inv, v(i)) Then Return False
            Next
            p = New Point3d(v(0), v(1), v(2))
            If relative Then
                Dim origin As Point3d = If(useBase, basePoint, mLastPoint)
                p = New Point3d(origin.X + v(0), origin.Y + v(1), origin.Z + v(2))
            End If
            Return True
        End Function

        Friend Function AskPoint(options As PromptOptions, useBase As Boolean, basePoint As Point3d, allowNone As Boolean) As PromptPointResult
            Do
                Dim answer As String = HostInput.Ask(options.PromptText())
                If answer Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, Nothing, Point3d.Origin)
                If answer.Trim().Length = 0 Then
                    ' Enter: None when a null response is allowed, otherwise the default keyword.
                    If Not allowNone AndAlso Not String.IsNullOrEmpty(options.Keywords.Default) Then Return New PromptPointResult(PromptStatus.Keyword, options.Keywords.Default, Point3d.Origin)
                    Return New PromptPointResult(PromptStatus.None, Nothing, Point3d.Origin)
                End If
                Dim p As Point3d
                If ParsePoint(answer, useBase, basePoint, p) Then
                    mLastPoint = p
                    Return New PromptPointResult(PromptStatus.OK, Nothing, p)
                End If
                Dim k As Keyword = options.Keywords.Match(answer)
                If k IsNot Nothing Then Return New PromptPointResult(PromptStatus.Keyword, k.GlobalName, Point3d.Origin)
                Console.WriteLine("Point or option keyword required.")
            Loop
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Return AskPoint(options, options.UseBasePoint, options.BasePoint, options.AllowNone)
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function

        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Return AskPoint(options, True, options.BasePoint, options.AllowNone)
        End Function

        Public Function GetCorner(message As String, basePoint As Point3d) As PromptPointResult
            Return GetCorner(New PromptCornerOptions(message, basePoint))
        End Function

        ''' <summary>Enter gives the default keyword when there is one.</summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Do
                Dim answer As String = HostInput.Ask(options.PromptText())
                If answer Is Nothing Then Return New PromptResult(PromptStatus.Cancel, Nothing)
                If answer.Trim().Length = 0 Then
                    If Not String.IsNullOrEmpty(options.Keywords.Default) Then Return New PromptResult(PromptStatus.OK, options.Keywords.Default)
                    If options.AllowNone Then Return New PromptResult(PromptStatus.None, Nothing)
                    Console.WriteLine("Invalid option keyword.")
                    Continue Do
                End If
                Dim k As Keyword = options.Keywords.Match(answer)
                If k IsNot Nothing Then Return New PromptResult(PromptStatus.OK, k.GlobalName)
                If options.AllowArbitraryInput Then Return New PromptResult(PromptStatus.OK, answer.Trim())
                Console.WriteLine("Invalid option keyword.")
            Loop
        End Function

        Public Function GetKeywords(message As String, ParamArray globalKeywords As String()) As PromptResult
            Dim o As New PromptKeywordOptions(message)
            For Each k As String In globalKeywords
                o.Keywords.Add(k)
            Next
            Return GetKeywords(o)
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Do
                Dim answer As String = HostInput.Ask(options.PromptText())
                If answer Is Nothing Then Return New PromptDoubleResult(PromptStatus.Cancel, Nothing, 0)
                If answer.Trim().Length = 0 Then
                    If options.UseDefaultValue Then Return New PromptDoubleResult(PromptStatus.OK, Nothing, options.DefaultValue)
                    Return New PromptDoubleResult(PromptStatus.None, Nothing, 0)
                End If
                Dim v As Double
                If Double.TryParse(answer.Trim(), NumberStyles.Float, Inv, v) Then
                    If (v < 0 AndAlso Not options.AllowNegative) OrElse (v = 0 AndAlso Not options.AllowZero) Then
                        Console.WriteLine("Value out of range.")
                        Continue Do
                    End If
                    Return New PromptDoubleResult(PromptStatus.OK, Nothing, v)
                End If
                Dim k As Keyword = options.Keywords.Match(answer)
                If k IsNot Nothing Then Return New PromptDoubleResult(PromptStatus.Keyword, k.GlobalName, 0)
                Console.WriteLine("Requires numeric value.")
            Loop
        End Function

        Public Function GetDouble(message As String) As PromptDoubleResult
            Return GetDouble(New PromptDoubleOptions(message))
        End Function

        Public Function GetInteger(options As PromptIntegerOptions) As PromptIntegerResult
            Do
                Dim answer As String = HostInput.Ask(options.PromptText())
                If answer Is Nothing Then Return New PromptIntegerResult(PromptStatus.Cancel, Nothing, 0)
                If answer.Trim().Length = 0 Then
                    If options.UseDefaultValue Then Return New PromptIntegerResult(PromptStatus.OK, Nothing, options.DefaultValue)
                    Return New PromptIntegerResult(PromptStatus.None, Nothing, 0)
                End If
                Dim v As Integer
                If Integer.TryParse(answer.Trim(), NumberStyles.Integer, Inv, v) Then
                    If (v < 0 AndAlso Not options.AllowNegative) OrElse (v = 0 AndAlso Not options.AllowZero) OrElse v < options.LowerLimit OrElse v > options.UpperLimit Then
                        Console.WriteLine("Value out of range.")
                        Continue Do
                    End If
                    Return New PromptIntegerResult(PromptStatus.OK, Nothing, v)
                End If
                Dim k As Keyword = options.Keywords.Match(answer)
                If k IsNot Nothing Then Return New PromptIntegerResult(PromptStatus.Keyword, k.GlobalName, 0)
                Console.WriteLine("Requires an integer value.")
            Loop
        End Function

        Public Function GetInteger(message As String) As PromptIntegerResult
            Return GetInteger(New PromptIntegerOptions(message))
        End Function

        Public Function GetString(options As PromptStringOptions) As PromptResult
            ' AllowSpaces is ignored and the whole line is returned, unlike AutoCAD, where a space
            ' ends the input unless AllowSpaces is set.
            Dim answer As String = HostInput.Ask(options.PromptText())
            If answer Is Nothing Then Return New PromptResult(PromptStatus.Cancel, Nothing)
            If answer.Length = 0 AndAlso options.UseDefaultValue Then Return New PromptResult(PromptStatus.OK, options.DefaultValue)
            Return New PromptResult(PromptStatus.OK, answer)
        End Function

        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function

        ''' <summary>An entity given by its handle (hexadecimal).</summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim answer As String = HostInput.Ask(options.PromptText())
                If answer Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, Nothing, ObjectId.Null, Point3d.Origin)
                If answer.Trim().Length = 0 Then Return New PromptEntityResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Error), Nothing, ObjectId.Null, Point3d.Origin)
                Dim k As Keyword = options.Keywords.Match(answer)
                If k IsNot Nothing Then Return New PromptEntityResult(PromptStatus.Keyword, k.GlobalName, ObjectId.Null, Point3d.Origin)
                Dim id As ObjectId = FindEntity(answer.Trim().Split(","c)(0))
                If id.IsNull Then
                    Console.WriteLine("No object found.")
                    Continue Do
                End If
                If Not options.Allows(id.Target) Then
                    Console.WriteLine(options.RejectMessage.Trim())
                    Continue Do
                End If
                Dim picked As Point3d = Point3d.Origin
                Try
                    ' The picked point is the lower corner of the entity's extents, or the origin
                    ' if these cannot be computed, not the point the user clicked as in AutoCAD.
                    picked = CType(id.Target, Entity).GeometricExtents.MinPoint
                Catch ex As Runtime.Exception
                End Try
                Return New PromptEntityResult(PromptStatus.OK, Nothing, id, picked)
            Loop
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function

        ''' <summary>The entity (not erased) with that hexadecimal handle in this drawing, or Null.</summary>
        Private Function FindEntity(handleText As String) As ObjectId
            Dim h As Long
            If Not Long.TryParse(handleText.Trim(), NumberStyles.HexNumber, Inv, h) Then Return ObjectId.Null
            Dim o As DBObject = Nothing
            If Not mDocument.Database.Objects.TryGetValue(h, o) OrElse o.ErasedFlag OrElse Not TypeOf o Is Entity Then Return ObjectId.Null
            Return o.ObjectId
        End Function

        ''' <summary>The entities (not erased) of the current space that pass the filter.</summary>
        Private Function CurrentSpaceIds(filter As SelectionFilter) As List(Of ObjectId)
            Dim space As BlockTableRecord = CType(mDocument.Database.CurrentSpaceId.Target, BlockTableRecord)
            Return space.EntityIds.Where(Function(i) filter Is Nothing OrElse filter.Matches(CType(i.Target, Entity))).ToList()
        End Function

        Private Shared Function Result(ids As List(Of ObjectId)) As PromptSelectionResult
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Function SelectAll() As PromptSelectionResult
            Return Result(CurrentSpaceIds(Nothing))
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return Result(CurrentSpaceIds(filter))
        End Function

        Public Function SelectImplied() As PromptSelectionResult
            Return Result(mImplied.Where(Function(i) Not i.IsErased).ToList())
        End Function

        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            mImplied = New List(Of ObjectId)(selectedObjects)
        End Sub

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function

        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), filter)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ''' <summary>ALL, or handles separated by spaces or commas; objects the filter refuses are left out.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim message As String = If(String.IsNullOrEmpty(options.MessageForAdding), "Select objects: ", options.MessageForAdding.TrimStart(ControlChars.Lf))
            Dim answer As String = HostInput.Ask(message)
            If answer Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            If answer.Trim().Equals("ALL", StringComparison.OrdinalIgnoreCase) Then Return Result(CurrentSpaceIds(filter))
            Dim ids As New List(Of ObjectId)
            For Each token As String In answer.Split(New Char() {" "c, ","c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim id As ObjectId = FindEntity(token)
                If id.IsNull Then
                    Console.WriteLine(token & " not found.")
                ElseIf (filter Is Nothing OrElse filter.Matches(CType(id.Target, Entity))) AndAlso (options.AllowDuplicates OrElse Not ids.Contains(id)) Then
                    ids.Add(id)
                End If
                If options.SingleOnly AndAlso ids.Count = 1 Then Exit For
            Next
            Console.WriteLine(ids.Count & " found")
            Return Result(ids)
        End Function

        ''' <summary>
        ''' Runs the jig on the answers: each answer is sampled (and drawn); a point ends the drag
        ''' with OK, a keyword with Keyword, Enter with None, Esc with Cancel.
        ''' </summary>
        Public Function Drag(jig As Jig) As PromptResult
            Dim prompts As New JigPrompts(Me)
            ' The sampler runs once on a single answer, unlike AutoCAD, which calls it again on
            ' every cursor move and redraws after each change until the user clicks, enters a
            ' keyword or cancels.
            jig.RunSampler(prompts)
            Dim r As PromptPointResult = prompts.LastResult
            If r Is Nothing Then Return New PromptResult(PromptStatus.Cancel, Nothing)
            ' Drawing happens at most once and only for OK or Keyword, which for an EntityJig
            ' means Update is called once on the final sample.
            If r.Status = PromptStatus.OK OrElse r.Status = PromptStatus.Keyword Then jig.RunDraw()
            Return New PromptPointResult(r.Status, r.StringResult, r.Value)
        End Function
    End Class

End Namespace
