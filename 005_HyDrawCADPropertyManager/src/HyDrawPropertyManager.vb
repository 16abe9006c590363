Imports Autodesk.AutoCAD.DatabaseServices
Imports HyDrawCAD_ObjectsManager

' The tests reach the port size list and the port dialog's controls.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Tests")>

''' <summary>
''' Brings the model of the active drawing (HyDrawObjectsManager.ActiveHydrawSystem) up to date after
''' data were written to the drawing, so the model, the property grid and the parts list show the
''' new values.
''' </summary>
Public Class HyDrawPropertyManager

    ''' <summary>
    ''' Re-reads the symbol SymbolID (component, envelope, port or connection) into the model, which
    ''' also rewrites its rows in the parts list. A drawing whose model was never read is read whole.
    ''' </summary>
    Public Shared Sub UpdateSymbolProperty(ByVal SymbolID As ObjectId)
        If SymbolID.IsNull Then Exit Sub
        If HyDrawObjectsManager.ActiveHydrawSystem Is Nothing Then
            HyDrawObjectsManager.IntialiseObjectManager()
        Else
            HyDrawObjectsManager.UpdateActiveHyDrawSystem(SymbolID)
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the system accessories stored in the drawing into the model and rewrites their rows
    ''' in the parts list.
    ''' </summary>
    Public Shared Sub UpdateSystemAccessories()
        If HyDrawObjectsManager.ActiveHydrawSystem Is Nothing Then
            HyDrawObjectsManager.IntialiseObjectManager()
            Exit Sub
        End If
        Dim noSymbols As New ObjectIdCollection()
        HyDrawObjectsManager.UpdateActiveHyDrawSystem(noSymbols, True)
        HyDrawObjectsManager.UpdatePartListTableforActiveSystem(noSymbols, True)
    End Sub

End Class
