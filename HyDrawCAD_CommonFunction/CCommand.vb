''' <summary>
''' The selections the commands start from. Each asks the user to pick objects and keeps those of
''' the kinds asked for: symbols (block symbols that are not ports), port symbols, connection lines
''' and envelopes, as SymbolProperty and ConnectionProperties tell them apart.
''' </summary>
Public NotInheritable Class CCommand

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Asks for symbols and puts the symbols picked (port symbols included, envelopes when
    ''' IncludeEnvelopes) into SymbolIDs. False when the user cancels or picks nothing.
    ''' </summary>
    Public Shared Function SelectSymbols(ByVal acDoc As Document, ByVal SymbolIDs As ObjectIdCollection, ByVal IncludeEnvelopes As Boolean) As Boolean
        Dim picked As ObjectIdCollection = SelectKinds(acDoc, True, True, False, IncludeEnvelopes, False, String.Empty)
        If picked Is Nothing OrElse picked.Count = 0 Then Return False
        For Each id As ObjectId In picked
            If Not SymbolIDs.Contains(id) Then SymbolIDs.Add(id)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Asks for objects and returns those of the kinds asked for; Nothing when the user presses Esc,
    ''' an empty collection when nothing fitting was picked.
    ''' </summary>
    Public Shared Function SelectSymbolsPortConnectionLines(ByVal acDoc As Document, ByVal IncludeSymbols As Boolean, ByVal IncludePorts As Boolean, ByVal IncludeConnectionLines As Boolean, ByVal IncludeEnvelopes As Boolean, ByVal Prompt As String) As ObjectIdCollection
        Return SelectKinds(acDoc, IncludeSymbols, IncludePorts, IncludeConnectionLines, IncludeEnvelopes, False, Prompt)
    End Function

    ''' <summary>
    ''' As SelectSymbolsPortConnectionLines, but an envelope picked stands for everything inside its
    ''' outline: the symbols whose insertion point and the lines with an end inside it are added.
    ''' Nothing when the user presses Esc.
    ''' </summary>
    Public Shared Function SelectSymbolsPortConnectionLinesFromEnvelope(ByVal acDoc As Document, ByVal IncludeSymbols As Boolean, ByVal IncludePorts As Boolean, ByVal IncludeConnectionLines As Boolean, ByVal Prompt As String) As ObjectIdCollection
        Return SelectKinds(acDoc, IncludeSymbols, IncludePorts, IncludeConnectionLines, False, True, Prompt)
    End Function

    Private Shared Function SelectKinds(ByVal acDoc As Document, ByVal symbols As Boolean, ByVal ports As Boolean, ByVal lines As Boolean, ByVal envelopes As Boolean, ByVal expandEnvelopes As Boolean, ByVal prompt As String) As ObjectIdCollection
        Dim options As New PromptSelectionOptions()
        If Not String.IsNullOrEmpty(prompt) Then options.MessageForAdding = prompt
        Dim result As PromptSelectionResult = acDoc.Editor.GetSelection(options)
        If result.Status = PromptStatus.Cancel Then Return Nothing
        Dim picked As New ObjectIdCollection
        If result.Status <> PromptStatus.OK OrElse result.Value Is Nothing Then Return picked

        Dim symbolProps As New SymbolProperty(acDoc)
        Dim lineProps As New ConnectionProperties(acDoc)
        Using tr As Transaction = acDoc.Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In result.Value.GetObjectIds()
                Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                If ent Is Nothing Then Continue For
                If expandEnvelopes AndAlso TypeOf ent Is Polyline AndAlso symbolProps.IsEnvelope(ent) Then
                    Dim outline As Polyline = ent
                    Dim space As BlockTableRecord = tr.GetObject(outline.OwnerId, OpenMode.ForRead)
                    For Each innerID As ObjectId In space
                        If innerID.IsErased OrElse innerID = id Then Continue For
                        Dim inner As Entity = TryCast(tr.GetObject(innerID, OpenMode.ForRead), Entity)
                        If inner IsNot Nothing AndAlso IsInside(inner, outline) Then AddIfKind(picked, inner, symbolProps, lineProps, symbols, ports, lines, False)
                    Next
                Else
                    AddIfKind(picked, ent, symbolProps, lineProps, symbols, ports, lines, envelopes)
                End If
            Next
            tr.Commit()
        End Using
        Return picked
    End Function

    Private Shared Sub AddIfKind(ByVal picked As ObjectIdCollection, ByVal ent As Entity, ByVal symbolProps As SymbolProperty, ByVal lineProps As ConnectionProperties, ByVal symbols As Boolean, ByVal ports As Boolean, ByVal lines As Boolean, ByVal envelopes As Boolean)
        Dim wanted As Boolean
        If lineProps.IsValidConnectionLine(ent) Then
            wanted = lines
        ElseIf symbolProps.IsEnvelope(ent) Then
            wanted = envelopes
        ElseIf symbolProps.IsValidSymbol(ent) Then
            wanted = If(symbolProps.IsPortSymbol(ent), ports, symbols)
        End If
        If wanted AndAlso Not picked.Contains(ent.ObjectId) Then picked.Add(ent.ObjectId)
    End Sub

    ''' <summary>A block by its insertion point, a polyline by either end, inside the outline's vertices.</summary>
    Private Shared Function IsInside(ByVal ent As Entity, ByVal outline As Polyline) As Boolean
        If TypeOf ent Is BlockReference Then Return PointInOutline(CType(ent, BlockReference).Position, outline)
        If TypeOf ent Is Polyline Then
            Dim line As Polyline = ent
            Return PointInOutline(line.StartPoint, outline) OrElse PointInOutline(line.EndPoint, outline)
        End If
        Return False
    End Function

    Private Shared Function PointInOutline(ByVal p As Point3d, ByVal outline As Polyline) As Boolean
        Dim count As Integer = outline.NumberOfVertices
        Dim inside As Boolean = False
        Dim j As Integer = count - 1
        For i As Integer = 0 To count - 1
            Dim a As Point2d = outline.GetPoint2dAt(i)
            Dim b As Point2d = outline.GetPoint2dAt(j)
            If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X Then inside = Not inside
            j = i
        Next
        Return inside
    End Function

End Class
