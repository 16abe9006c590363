Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Exception = Autodesk.AutoCAD.Runtime.Exception

Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication


#Region "Event Arguments"

    Public Delegate Sub ActiveHyDrawSystemUpdatedEventHandler(sender As Object, eDocument As Document)

    Public Delegate Sub CommandEndedEventHandler(sender As Object, e As CommandEventArgs)

    Public Delegate Sub CommandWillStartEventHandler(sender As Object, e As CommandEventArgs)

    Public Delegate Sub BlockEditingCommandEndedEventHandler(sender As Object, e As CommandEventArgs)

#End Region


    ''' <summary>
    ''' Collects ids of block references, polylines and single-line text appended directly to the
    ''' active document's model space while a command is running, so the ids in NewSymbols stay free
    ''' of duplicates and of erased objects. The Catch swallows only
    ''' Autodesk.AutoCAD.Runtime.Exception because of the Exception alias, so other exception types
    ''' still propagate.
    ''' </summary>
    Private Sub OnObjectAppended(sender As Object, e As ObjectEventArgs)
        Try
            ' Both conditions must hold: a non-empty command name, and a model-space id already
            ' recorded for the active window's handle.
            If ActiveDWGDocument.CommandInProgress.ToUpper <> String.Empty And
                ModelSpaceObjectIDs.ContainsKey(ActiveDWGDocument.Window.Handle) Then

                ' Objects owned by any other block table record, such as paper space or a block
                ' definition, fail this owner check and are never recorded.
                If ModelSpaceObjectIDs(ActiveDWGDocument.Window.Handle).Equals(e.DBObject.OwnerId) Then
                    If TypeOf e.DBObject Is BlockReference Then
                        ' The erased checks skip objects deleted during the same command. The
                        ' Contains check means appending the same id twice leaves only one entry.
                        If Not e.DBObject.IsErased And Not e.DBObject.ObjectId.IsEffectivelyErased And Not NewSymbols.Contains(e.DBObject.ObjectId) Then
                            If Not NewSymbols.Contains(e.DBObject.ObjectId) Then NewSymbols.Add(e.DBObject.ObjectId)

                        End If
                    ElseIf TypeOf e.DBObject Is Polyline Then
                        If Not e.DBObject.IsErased And Not e.DBObject.ObjectId.IsEffectivelyErased And Not NewSymbols.Contains(e.DBObject.ObjectId) Then
                            If Not NewSymbols.Contains(e.DBObject.ObjectId) Then NewSymbols.Add(e.DBObject.ObjectId)
                        End If
                    ElseIf TypeOf e.DBObject Is DBText Then
                        If Not e.DBObject.IsErased And Not e.DBObject.ObjectId.IsEffectivelyErased And Not NewSymbols.Contains(e.DBObject.ObjectId) Then
                            If Not NewSymbols.Contains(e.DBObject.ObjectId) Then NewSymbols.Add(e.DBObject.ObjectId)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only shows a modal message box with fixed text and changes no state.
    ''' </summary>
    Public Shared Sub TestMethod()
        MsgBox("Testing")
    End Sub

End Class
